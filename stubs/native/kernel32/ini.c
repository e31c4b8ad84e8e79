/* Stands in for Windows' kernel32.dll INI-file calls GetPrivateProfileString and WritePrivateProfileString
 * (plain, A and W entry points), as 007, 010, 012 and 016 declare them, with Windows' rules: sections and keys
 * match without regard to case, a value loses its blanks and enclosing quotes, a missing key gives the default,
 * a null section lists the sections and a null key the keys (each ended by a null, the list by another), a
 * value too long is cut to the buffer; a null key deletes the section, a null value the key. The file is read
 * and written as UTF-8 text (the W entry points take Windows' UTF-16 strings); a path joined with '\' is
 * turned into the '/' path of this system, each part matched without regard to case where it exists.
 * Also GetCurrentThreadId (010's hooks). */
#define _GNU_SOURCE
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/syscall.h>
#include <unistd.h>

typedef uint16_t wchar16;

uint32_t GetCurrentThreadId(void) { return (uint32_t)syscall(SYS_gettid); }

/* ---- paths ---- */
static void unix_path(const char *in, char *out, size_t size)
{
    char tmp[4096], built[4096] = "";
    struct stat st;
    size_t i;
    snprintf(tmp, sizeof tmp, "%s", in);
    for (i = 0; tmp[i]; i++) if (tmp[i] == '\\') tmp[i] = '/';
    if (stat(tmp, &st) == 0 || !strchr(tmp, '/')) { snprintf(out, size, "%s", tmp); return; }
    /* match each part without regard to case, as Windows does */
    char *save = NULL, *part = strtok_r(tmp, "/", &save);
    if (in[0] == '/' || in[0] == '\\') strcpy(built, "/");
    while (part) {
        char cand[4096];
        snprintf(cand, sizeof cand, "%s%s%s", built, (built[0] && built[strlen(built) - 1] != '/') ? "/" : "", part);
        if (stat(cand, &st) != 0) {
            DIR *d = opendir(built[0] ? built : ".");
            struct dirent *e;
            if (d) {
                while ((e = readdir(d)))
                    if (strcasecmp(e->d_name, part) == 0) {
                        snprintf(cand, sizeof cand, "%s%s%s", built, (built[0] && built[strlen(built) - 1] != '/') ? "/" : "", e->d_name);
                        break;
                    }
                closedir(d);
            }
        }
        snprintf(built, sizeof built, "%s", cand);
        part = strtok_r(NULL, "/", &save);
    }
    snprintf(out, size, "%s", built);
}

/* ---- the file as lines ---- */
typedef struct { char **line; int count; } Ini;

static void ini_load(const char *file, Ini *ini)
{
    char path[4096];
    ini->line = NULL; ini->count = 0;
    unix_path(file, path, sizeof path);
    FILE *f = fopen(path, "rb");
    if (!f) return;
    char *buf = NULL;
    size_t cap = 0;
    ssize_t len;
    while ((len = getline(&buf, &cap, f)) >= 0) {
        while (len > 0 && (buf[len - 1] == '\n' || buf[len - 1] == '\r')) buf[--len] = 0;
        ini->line = realloc(ini->line, sizeof(char *) * (ini->count + 1));
        ini->line[ini->count++] = strdup(buf);
    }
    free(buf);
    fclose(f);
}

static int ini_save(const char *file, Ini *ini)
{
    char path[4096];
    unix_path(file, path, sizeof path);
    FILE *f = fopen(path, "wb");
    if (!f) return 0;
    for (int i = 0; i < ini->count; i++) fprintf(f, "%s\r\n", ini->line[i]);
    return fclose(f) == 0;
}

static void ini_free(Ini *ini)
{
    for (int i = 0; i < ini->count; i++) free(ini->line[i]);
    free(ini->line);
}

static const char *skip_blank(const char *s) { while (*s == ' ' || *s == '\t') s++; return s; }

/* The section name of a "[name]" line (into name), or 0 */
static int section_of(const char *line, char *name, size_t size)
{
    const char *s = skip_blank(line), *end;
    if (*s != '[' || !(end = strchr(s, ']'))) return 0;
    s = skip_blank(s + 1);
    while (end > s && (end[-1] == ' ' || end[-1] == '\t')) end--;
    snprintf(name, size, "%.*s", (int)(end - s), s);
    return 1;
}

/* The key of a "key=value" line (into key) and where its value starts, or NULL */
static const char *key_of(const char *line, char *key, size_t size)
{
    const char *s = skip_blank(line), *eq = strchr(s, '='), *end;
    if (!eq || *s == ';') return NULL;
    end = eq;
    while (end > s && (end[-1] == ' ' || end[-1] == '\t')) end--;
    snprintf(key, size, "%.*s", (int)(end - s), s);
    return eq + 1;
}

static int find_section(Ini *ini, const char *app)
{
    char name[1024];
    for (int i = 0; i < ini->count; i++)
        if (section_of(ini->line[i], name, sizeof name) && strcasecmp(name, app) == 0) return i;
    return -1;
}

static int section_end(Ini *ini, int start)
{
    char name[1024];
    int i = start + 1;
    while (i < ini->count && !section_of(ini->line[i], name, sizeof name)) i++;
    return i;
}

static int find_key(Ini *ini, int start, int end, const char *key)
{
    char k[1024];
    for (int i = start + 1; i < end; i++)
        if (key_of(ini->line[i], k, sizeof k) && strcasecmp(k, key) == 0) return i;
    return -1;
}

/* What a read asks for, as UTF-8: one string, or a list of strings each followed by '\0' (length in *len) */
static char *ini_read(const char *app, const char *key, const char *def, const char *file, int *list, size_t *len)
{
    Ini ini;
    char name[1024], *out = NULL;
    size_t n = 0;
    ini_load(file, &ini);
    *list = app == NULL || key == NULL;
    if (app == NULL) {
        for (int i = 0; i < ini.count; i++)
            if (section_of(ini.line[i], name, sizeof name)) {
                out = realloc(out, n + strlen(name) + 1);
                memcpy(out + n, name, strlen(name) + 1); n += strlen(name) + 1;
            }
    } else if (key == NULL) {
        int s = find_section(&ini, app);
        if (s >= 0)
            for (int i = s + 1, e = section_end(&ini, s); i < e; i++)
                if (key_of(ini.line[i], name, sizeof name)) {
                    out = realloc(out, n + strlen(name) + 1);
                    memcpy(out + n, name, strlen(name) + 1); n += strlen(name) + 1;
                }
    } else {
        int s = find_section(&ini, app), k = s >= 0 ? find_key(&ini, s, section_end(&ini, s), key) : -1;
        const char *v;
        if (k >= 0) {
            v = skip_blank(key_of(ini.line[k], name, sizeof name));
            n = strlen(v);
            while (n > 0 && (v[n - 1] == ' ' || v[n - 1] == '\t')) n--;
            if (n >= 2 && (v[0] == '"' || v[0] == '\'') && v[n - 1] == v[0]) { v++; n -= 2; }
        } else {
            v = def ? def : "";
            n = strlen(v);
            while (n > 0 && v[n - 1] == ' ') n--;
        }
        out = malloc(n + 1);
        memcpy(out, v, n); out[n] = 0;
    }
    ini_free(&ini);
    if (!out) out = calloc(1, 1);
    *len = n;
    return out;
}

static int ini_write(const char *app, const char *key, const char *value, const char *file)
{
    Ini ini;
    int ok, s;
    if (!app || !file) return 0;
    ini_load(file, &ini);
    s = find_section(&ini, app);
    if (key == NULL) {
        if (s >= 0) {
            int e = section_end(&ini, s);
            for (int i = s; i < e; i++) free(ini.line[i]);
            memmove(ini.line + s, ini.line + e, sizeof(char *) * (ini.count - e));
            ini.count -= e - s;
        }
    } else {
        char line[8192];
        snprintf(line, sizeof line, "%s=%s", key, value ? value : "");
        if (s < 0 && value) {
            char head[1100];
            snprintf(head, sizeof head, "[%s]", app);
            ini.line = realloc(ini.line, sizeof(char *) * (ini.count + 2));
            ini.line[ini.count++] = strdup(head);
            ini.line[ini.count++] = strdup(line);
        } else if (s >= 0) {
            int e = section_end(&ini, s), k = find_key(&ini, s, e, key);
            if (k >= 0 && value) { free(ini.line[k]); ini.line[k] = strdup(line); }
            else if (k >= 0) { free(ini.line[k]); memmove(ini.line + k, ini.line + k + 1, sizeof(char *) * (ini.count - k - 1)); ini.count--; }
            else if (value) {
                int at = e;
                while (at > s + 1 && *skip_blank(ini.line[at - 1]) == 0) at--;
                ini.line = realloc(ini.line, sizeof(char *) * (ini.count + 1));
                memmove(ini.line + at + 1, ini.line + at, sizeof(char *) * (ini.count - at));
                ini.line[at] = strdup(line);
                ini.count++;
            }
        }
    }
    ok = ini_save(file, &ini);
    ini_free(&ini);
    return ok;
}

/* ---- ANSI (here UTF-8) entry points ---- */
static int copy_out8(const char *r, size_t len, int list, char *buf, int size)
{
    if (!buf || size <= 0) return 0;
    if (!list) {
        size_t n = len < (size_t)size - 1 ? len : (size_t)size - 1;
        memcpy(buf, r, n); buf[n] = 0;
        return (int)n;
    }
    if (len + 1 <= (size_t)size) { memcpy(buf, r, len); buf[len] = 0; return (int)len; }
    if (size < 2) { buf[0] = 0; return 0; }
    memcpy(buf, r, size - 2); buf[size - 2] = 0; buf[size - 1] = 0;
    return size - 2;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    int list; size_t len;
    char *r = ini_read(app, key, def, file, &list, &len);
    int n = copy_out8(r, len, list, ret, size);
    free(r);
    return n;
}

int GetPrivateProfileString(const char *app, const char *key, const char *def, char *ret, int size, const char *file)
{
    return GetPrivateProfileStringA(app, key, def, ret, size, file);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value, const char *file)
{
    return ini_write(app, key, value, file);
}

int WritePrivateProfileString(const char *app, const char *key, const char *value, const char *file)
{
    return ini_write(app, key, value, file);
}

/* ---- UTF-16 entry points ---- */
static char *from16(const wchar16 *s)
{
    if (!s) return NULL;
    size_t n = 0, cap = 16;
    char *out = malloc(cap);
    for (; *s; s++) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (s[1] - 0xDC00); s++; }
        if (n + 5 > cap) out = realloc(out, cap *= 2);
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = 0xC0 | (c >> 6); out[n++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { out[n++] = 0xE0 | (c >> 12); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xF0 | (c >> 18); out[n++] = 0x80 | ((c >> 12) & 0x3F); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
    return out;
}

/* UTF-8 bytes (len, nulls kept) to UTF-16 units; returns the count */
static size_t to16(const char *s, size_t len, wchar16 *out)
{
    size_t n = 0;
    const unsigned char *p = (const unsigned char *)s, *end = p + len;
    while (p < end) {
        uint32_t c = *p++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= (0x3F >> more);
        while (more-- > 0 && p < end) c = (c << 6) | (*p++ & 0x3F);
        if (c >= 0x10000) { c -= 0x10000; out[n++] = 0xD800 + (c >> 10); out[n++] = 0xDC00 + (c & 0x3FF); }
        else out[n++] = (wchar16)c;
    }
    return n;
}

int GetPrivateProfileStringW(const wchar16 *app, const wchar16 *key, const wchar16 *def, wchar16 *ret, int size, const wchar16 *file)
{
    char *a = from16(app), *k = from16(key), *d = from16(def), *f = from16(file);
    int list; size_t len, units, n;
    char *r = ini_read(a, k, d, f ? f : "", &list, &len);
    wchar16 *w = malloc(sizeof(wchar16) * (len + 1));
    units = to16(r, len, w);
    if (!ret || size <= 0) n = 0;
    else if (!list) { n = units < (size_t)size - 1 ? units : (size_t)size - 1; memcpy(ret, w, n * 2); ret[n] = 0; }
    else if (units + 1 <= (size_t)size) { memcpy(ret, w, units * 2); ret[units] = 0; n = units; }
    else if (size < 2) { ret[0] = 0; n = 0; }
    else { memcpy(ret, w, (size - 2) * 2); ret[size - 2] = 0; ret[size - 1] = 0; n = size - 2; }
    free(w); free(r); free(a); free(k); free(d); free(f);
    return (int)n;
}

int WritePrivateProfileStringW(const wchar16 *app, const wchar16 *key, const wchar16 *value, const wchar16 *file)
{
    char *a = from16(app), *k = from16(key), *v = from16(value), *f = from16(file);
    int ok = ini_write(a, k, v, f);
    free(a); free(k); free(v); free(f);
    return ok;
}
