/* Stand-in for the two kernel32 calls of ModADS (DllImport "kernel32", wide-character),
   built as libkernel32.so. Paths come in Windows form as UTF-16; a backslash is read as a
   folder separator, as MONO_IOMAP does. */
#include <iconv.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

static char *unix_path(const unsigned short *name) {
    size_t n = 0;
    while (name[n]) n++;
    size_t inleft = n * 2, outleft = n * 3 + 1;
    char *p = calloc(outleft, 1), *in = (char *)name, *out = p;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE");
    iconv(cd, &in, &inleft, &out, &outleft);
    iconv_close(cd);
    for (char *c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

/* The attributes of an existing path (0x10 folder, 0x80 normal file), -1 for a missing one. */
int GetFileAttributesW(const unsigned short *name) {
    struct stat st;
    char *p = unix_path(name);
    int r = stat(p, &st) == 0 ? (S_ISDIR(st.st_mode) ? 0x10 : 0x80) : -1;
    free(p);
    return r;
}

/* Removes the file; nonzero (true) on success. */
int DeleteFileW(const unsigned short *name) {
    char *p = unix_path(name);
    int r = unlink(p) == 0;
    free(p);
    return r;
}
