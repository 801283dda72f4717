/* Stand-in for shell32's SHChangeNotify (DialogRegistry), built as libshell32.so. It is the
   shell's "associations changed" notice; nothing here listens for it, so it returns. */
void SHChangeNotify(int eventId, int flags, void *item1, void *item2) {
    (void)eventId; (void)flags; (void)item1; (void)item2;
}
