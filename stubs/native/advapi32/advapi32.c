/* Stands in for advapi32.dll's RegOpenKeyA, RegEnumKeyExA and RegCloseKey, the registry calls 006 daldelio's
 * AltProductID makes (with the parameter types it declares), over the registry Mono keeps: a folder per key,
 * named in lower case, under $MONO_REGISTRY_PATH (else /etc/mono/registry for HKEY_LOCAL_MACHINE and
 * HKEY_USERS, ~/.mono/registry for HKEY_CLASSES_ROOT and HKEY_CURRENT_USER). Subkeys are enumerated in
 * name order. Windows' error codes. */
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define MAX_KEYS 256
#define FIRST_HANDLE 0x100

static char *open_keys[MAX_KEYS];

/* The folder of a predefined or open key */
static int key_dir(int32_t hKey, char *dir, size_t size)
{
    const char *store = getenv("MONO_REGISTRY_PATH"), *home = getenv("HOME");
    char user[2048];
    snprintf(user, sizeof user, "%s/.mono/registry", home ? home : "");
    switch ((uint32_t)hKey) {
    case 0x80000000u: snprintf(dir, size, "%s/ClassesRoot", store ? store : user); return 1;
    case 0x80000001u: snprintf(dir, size, "%s/CurrentUser", store ? store : user); return 1;
    case 0x80000002u: snprintf(dir, size, "%s/LocalMachine", store ? store : "/etc/mono/registry"); return 1;
    case 0x80000003u: snprintf(dir, size, "%s/Users", store ? store : "/etc/mono/registry"); return 1;
    }
    if (hKey < FIRST_HANDLE || hKey >= FIRST_HANDLE + MAX_KEYS || !open_keys[hKey - FIRST_HANDLE]) return 0;
    snprintf(dir, size, "%s", open_keys[hKey - FIRST_HANDLE]);
    return 1;
}

int RegOpenKeyA(int32_t hKey, const char *lpSubKey, int32_t *phkResult)
{
    char dir[4096];
    struct stat st;
    if (!key_dir(hKey, dir, sizeof dir)) return ERROR_INVALID_HANDLE;
    size_t n = strlen(dir);
    if (lpSubKey && *lpSubKey) {
        snprintf(dir + n, sizeof dir - n, "/%s", lpSubKey);
        for (char *p = dir + n; *p; p++) *p = *p == '\\' ? '/' : (char)tolower((unsigned char)*p);
        for (n = strlen(dir); n > 1 && dir[n - 1] == '/'; ) dir[--n] = 0;
    }
    if (stat(dir, &st) != 0 || !S_ISDIR(st.st_mode)) return ERROR_FILE_NOT_FOUND;
    for (int i = 0; i < MAX_KEYS; i++)
        if (!open_keys[i]) { open_keys[i] = strdup(dir); *phkResult = FIRST_HANDLE + i; return ERROR_SUCCESS; }
    return ERROR_INVALID_HANDLE;
}

static int by_name(const struct dirent **a, const struct dirent **b) { return strcmp((*a)->d_name, (*b)->d_name); }

static int is_subkey(const struct dirent *e) { return e->d_type == DT_DIR && strcmp(e->d_name, ".") && strcmp(e->d_name, ".."); }

int RegEnumKeyExA(int32_t hKey, int32_t dwIndex, char *lpName, int32_t *lpcbName, int32_t lpReserved,
                  char *lpClass, int32_t *lpcbClass, intptr_t *lpftLastWriteTime)
{
    char dir[4096];
    struct dirent **list;
    int count, result;
    (void)lpReserved; (void)lpClass; (void)lpftLastWriteTime;
    if (!key_dir(hKey, dir, sizeof dir)) return ERROR_INVALID_HANDLE;
    count = scandir(dir, &list, is_subkey, by_name);
    if (count < 0) return ERROR_INVALID_HANDLE;
    if (dwIndex < 0 || dwIndex >= count) result = ERROR_NO_MORE_ITEMS;
    else {
        int len = (int)strlen(list[dwIndex]->d_name);
        if (len + 1 > *lpcbName) result = ERROR_MORE_DATA;
        else { memcpy(lpName, list[dwIndex]->d_name, len + 1); *lpcbName = len; result = ERROR_SUCCESS; }
        if (lpcbClass) *lpcbClass = 0;
    }
    for (int i = 0; i < count; i++) free(list[i]);
    free(list);
    return result;
}

int RegCloseKey(int32_t hKey)
{
    if (hKey < FIRST_HANDLE || hKey >= FIRST_HANDLE + MAX_KEYS || !open_keys[hKey - FIRST_HANDLE]) return ERROR_INVALID_HANDLE;
    free(open_keys[hKey - FIRST_HANDLE]);
    open_keys[hKey - FIRST_HANDLE] = NULL;
    return ERROR_SUCCESS;
}
