#!/bin/sh
# Stand-in for a Windows user profile in Mono's registry ($HOME/.mono/registry, key names in lower
# case): creates the HKCU keys that every Windows profile has and DialogRegistry opens.
reg="$HOME/.mono/registry/CurrentUser/software"
mkdir -p "$reg/classes" "$reg/microsoft/windows/currentversion/explorer/fileexts"
