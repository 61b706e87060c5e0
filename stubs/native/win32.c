/* Stand-in for the parts of kernel32.dll, user32.dll and shell32.dll that FastFind (C# Windows
   Forms) calls, so that it runs under Mono on Linux. Built as libkernel32.so, libuser32.so and
   libshell32.so beside FastFind.exe. Folder listing is real; the volume read (MFT scan) always
   fails, as without an NTFS volume, so the builder walks; no icons are given. */
#include <dirent.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

typedef uint16_t wchar16;

typedef struct {
    uint32_t attributes;
    uint32_t times[6];
    uint32_t size_high, size_low, reserved0, reserved1;
    wchar16 name[260];
    wchar16 alternate[14];
} find_data;

typedef struct {
    DIR *dir;
    char path[4096];
} find_handle;

#define INVALID ((void *)(intptr_t)-1)

/* UTF-16 to UTF-8; backslashes become slashes. */
static void to_utf8(const wchar16 *in, char *out, size_t size) {
    size_t o = 0;
    for (; *in && o + 4 < size; in++) {
        uint32_t c = *in;
        if (c >= 0xD800 && c < 0xDC00 && in[1] >= 0xDC00 && in[1] < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*++in - 0xDC00);
        if (c == '\\') c = '/';
        if (c < 0x80) out[o++] = (char)c;
        else if (c < 0x800) { out[o++] = 0xC0 | (c >> 6); out[o++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[o++] = 0xE0 | (c >> 12); out[o++] = 0x80 | ((c >> 6) & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
        else { out[o++] = 0xF0 | (c >> 18); out[o++] = 0x80 | ((c >> 12) & 0x3F); out[o++] = 0x80 | ((c >> 6) & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
    }
    out[o] = 0;
}

/* UTF-8 to UTF-16, at most 259 units and a terminator. */
static void to_utf16(const char *in, wchar16 *out) {
    const unsigned char *s = (const unsigned char *)in;
    int o = 0;
    while (*s && o < 258) {
        uint32_t c = *s++;
        if (c >= 0xF0) { c = ((c & 7) << 18) | ((s[0] & 0x3F) << 12) | ((s[1] & 0x3F) << 6) | (s[2] & 0x3F); s += 3; }
        else if (c >= 0xE0) { c = ((c & 15) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0) { c = ((c & 31) << 6) | (s[0] & 0x3F); s += 1; }
        if (c >= 0x10000) { c -= 0x10000; out[o++] = 0xD800 + (c >> 10); out[o++] = 0xDC00 + (c & 0x3FF); }
        else out[o++] = (wchar16)c;
    }
    out[o] = 0;
}

static int next_entry(find_handle *h, find_data *data) {
    struct dirent *e = readdir(h->dir);
    if (!e) { errno = 18; return 0; } /* ERROR_NO_MORE_FILES */
    char full[8192];
    struct stat st, target;
    memset(data, 0, sizeof *data);
    snprintf(full, sizeof full, "%s/%s", h->path, e->d_name);
    if (lstat(full, &st) == 0) {
        if (S_ISLNK(st.st_mode)) {
            data->attributes |= 0x400; /* FILE_ATTRIBUTE_REPARSE_POINT */
            if (stat(full, &target) == 0 && S_ISDIR(target.st_mode)) data->attributes |= 0x10;
        } else if (S_ISDIR(st.st_mode)) data->attributes |= 0x10;
        else {
            data->size_high = (uint32_t)((uint64_t)st.st_size >> 32);
            data->size_low = (uint32_t)st.st_size;
        }
    }
    if (!data->attributes) data->attributes = 0x80; /* FILE_ATTRIBUTE_NORMAL */
    to_utf16(e->d_name, data->name);
    return 1;
}

/* "\\?\C:\dir\*" style names: the prefix and the trailing "\*" are dropped, "\" becomes "/". */
void *FindFirstFileExW(const wchar16 *name, int level, find_data *data, int op, void *filter, int flags) {
    find_handle *h = calloc(1, sizeof *h);
    char *p = h->path;
    to_utf8(name, p, sizeof h->path);
    if (strncmp(p, "//?/", 4) == 0) memmove(p, p + 4, strlen(p + 4) + 1);
    size_t n = strlen(p);
    if (n >= 2 && strcmp(p + n - 2, "/*") == 0) p[n - 2] = 0;
    if (!*p) strcpy(p, "/");
    h->dir = opendir(p);
    if (!h->dir) { free(h); errno = 3; return INVALID; } /* ERROR_PATH_NOT_FOUND */
    if (!next_entry(h, data)) { closedir(h->dir); free(h); errno = 2; return INVALID; }
    return h;
}

int FindNextFileW(find_handle *h, find_data *data) { return next_entry(h, data); }

int FindClose(find_handle *h) {
    closedir(h->dir);
    free(h);
    return 1;
}

/* No raw volume can be opened here. */
void *CreateFileW(const wchar16 *name, uint32_t access, uint32_t share, void *security, uint32_t disposition, uint32_t flags, void *template_file) {
    errno = 5; /* ERROR_ACCESS_DENIED */
    return INVALID;
}

int DeviceIoControl(void *h, uint32_t code, void *in, int in_size, void *out, int out_size, uint32_t *returned, void *overlapped) {
    if (returned) *returned = 0;
    errno = 1; /* ERROR_INVALID_FUNCTION */
    return 0;
}

typedef struct { void *icon; int index; uint32_t attributes; wchar16 display[260]; wchar16 type[80]; } shfileinfo;

void *SHGetFileInfoW(const wchar16 *path, uint32_t attributes, shfileinfo *info, int size, uint32_t flags) {
    memset(info, 0, sizeof *info);
    return 0;
}

int SetProcessDPIAware(void) { return 1; }

int DestroyIcon(void *icon) { return 1; }
