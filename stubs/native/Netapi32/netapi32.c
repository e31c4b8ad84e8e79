/* Stands in for Windows' netapi32.dll: NetShareAdd, the call 005 (AD_ShareUtil) makes to share its Exchange temp
 * folder, and the Exchange stand-in's WMI Win32_Share.Create. A share \\server\name is made reachable the way
 * Mono's MONO_IOMAP=all reads such a path: as /server/name, a symbolic link to the shared folder.
 * Built by stubs/native/Native.targets as libNetapi32.so, the name Mono looks for [DllImport("Netapi32.dll")] by.
 * Levels 2 and 502 (same leading fields); the strings are UTF-16 as Windows passes them. */
#include <errno.h>
#include <limits.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define NERR_Success 0
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_LEVEL 124
#define ERROR_INVALID_PARAMETER 87
#define NERR_UnknownDevDir 2116
#define NERR_DuplicateShare 2118

typedef struct {
    const uint16_t *netname;
    uint32_t type;
    const uint16_t *remark;
    int32_t permissions, max_uses, current_uses;
    const uint16_t *path;
} SHARE_INFO_2_HEAD;

/* UTF-16 to UTF-8, backslashes turned to slashes; 0 when it does not fit. */
static int to_path(const uint16_t *w, char *out, size_t size)
{
    size_t n = 0;
    if (!w) { out[0] = 0; return 1; }
    for (; *w; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (w[1] - 0xDC00); w++; }
        if (c == '\\') c = '/';
        if (n + 4 >= size) return 0;
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = 0xC0 | (c >> 6); out[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[n++] = 0xE0 | (c >> 12); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xF0 | (c >> 18); out[n++] = 0x80 | ((c >> 12) & 0x3F); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    while (n > 1 && out[n - 1] == '/') n--;
    out[n] = 0;
    return 1;
}

int NetShareAdd(const uint16_t *server, uint32_t level, const void *buf, uint32_t *parm_err)
{
    char host[256], name[256], folder[PATH_MAX], dir[PATH_MAX], link[PATH_MAX], old[PATH_MAX];
    const SHARE_INFO_2_HEAD *info = (const SHARE_INFO_2_HEAD *)buf;
    struct stat st;
    const char *h;
    ssize_t len;

    if (parm_err) *parm_err = 0;
    if (level != 2 && level != 502) return ERROR_INVALID_LEVEL;
    if (!info || !info->netname || !info->path) return ERROR_INVALID_PARAMETER;
    if (!to_path(server, host, sizeof host) || !to_path(info->netname, name, sizeof name)
        || !to_path(info->path, folder, sizeof folder) || strchr(name, '/') || !name[0])
        return ERROR_INVALID_PARAMETER;
    for (h = host; *h == '/'; h++) {}
    if (!*h) h = "localhost";
    if (stat(folder, &st) != 0 || !S_ISDIR(st.st_mode)) return NERR_UnknownDevDir;

    snprintf(dir, sizeof dir, "/%s", h);
    snprintf(link, sizeof link, "/%s/%s", h, name);
    if (mkdir(dir, 0755) != 0 && errno != EEXIST) return ERROR_ACCESS_DENIED;
    if (lstat(link, &st) == 0) {
        if (!S_ISLNK(st.st_mode)) return NERR_DuplicateShare;
        len = readlink(link, old, sizeof old - 1);
        if (len >= 0) { old[len] = 0; if (strcmp(old, folder) == 0) return NERR_DuplicateShare; }
        /* A share of this name left for another folder: its removal goes through WMI, which Mono lacks,
         * so the name is given to the folder now asked for. */
        if (unlink(link) != 0) return ERROR_ACCESS_DENIED;
    }
    return symlink(folder, link) == 0 ? NERR_Success : ERROR_ACCESS_DENIED;
}
