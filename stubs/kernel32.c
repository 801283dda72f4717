/* Stand-in for the two kernel32 calls of ModADS (DllImport "kernel32"), built as libkernel32.so.
   Paths come in Windows form; a backslash is read as a folder separator, as MONO_IOMAP does. */
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

static char *unix_path(const char *name) {
    char *p = strdup(name);
    for (char *c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

/* The attributes of an existing path (0x10 folder, 0x80 normal file), -1 for a missing one. */
int GetFileAttributes(const char *name) {
    struct stat st;
    char *p = unix_path(name);
    int r = stat(p, &st) == 0 ? (S_ISDIR(st.st_mode) ? 0x10 : 0x80) : -1;
    free(p);
    return r;
}

/* Removes the file; nonzero (true) on success. */
int DeleteFile(const char *name) {
    char *p = unix_path(name);
    int r = unlink(p) == 0;
    free(p);
    return r;
}
