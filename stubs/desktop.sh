#!/bin/sh
# Stand-in for the Windows desktop on a virtual X display (run it under xvfb-run): starts a
# window manager, so that forms are activated as they show (Form1, FrmMain and DialogRegistry
# act in their Activated handlers), then runs the command given.
matchbox-window-manager -use_titlebar no >/dev/null 2>&1 &
wm=$!
sleep 0.5
"$@"
rc=$?
kill $wm 2>/dev/null
exit $rc
