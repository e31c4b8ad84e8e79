/* Stands in for Windows' kernel32.dll locale calls (GetLocaleInfoA with LOCALE_SSHORTDATE, GetDateFormatA),
 * as 006 daldelio's modFormatDateTime declares them: the short-date format of this machine's culture, that
 * is the C library's date format (D_FMT) of the locale the environment names (LC_ALL, LC_TIME, LANG;
 * glibc's LOCPATH is honoured), written as a Windows date picture ("%d/%m/%Y" gives "dd/MM/yyyy"), and
 * dates formatted with such a picture. Strings are the ANSI (here UTF-8) buffers Mono passes. */
#define _GNU_SOURCE
#include <langinfo.h>
#include <locale.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

#define LOCALE_SSHORTDATE 0x1F
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_FLAGS 1004

typedef struct { int16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds; } SYSTEMTIME;

/* The C library's time conventions of the culture the environment names (C where it names none known). */
static locale_t culture(void)
{
    static locale_t c;
    locale_t l = newlocale(LC_TIME_MASK, "", (locale_t)0);
    if (l) return l;
    if (!c) c = newlocale(LC_TIME_MASK, "C", (locale_t)0);
    return duplocale(c);
}

static int put(char *out, int size, int n, const char *s)
{
    for (; *s; s++, n++) if (n < size - 1) out[n] = *s;
    return n;
}

/* strftime date format -> Windows date picture */
static void picture_of(const char *fmt, char *pic, int size)
{
    int n = 0, quoted = 0;
    for (const char *p = fmt; *p; p++) {
        const char *tok = NULL;
        if (*p == '%' && p[1]) {
            p++;
            if (*p == 'E' || *p == 'O') p++;
            switch (*p) {
            case 'd': tok = "dd"; break;
            case 'e': tok = "d"; break;
            case 'm': tok = "MM"; break;
            case 'y': tok = "yy"; break;
            case 'Y': tok = "yyyy"; break;
            case 'b': case 'h': tok = "MMM"; break;
            case 'B': tok = "MMMM"; break;
            case 'a': tok = "ddd"; break;
            case 'A': tok = "dddd"; break;
            case 'D': tok = "MM/dd/yy"; break;
            case 'F': tok = "yyyy-MM-dd"; break;
            case '%': tok = "%"; break;
            default: continue;
            }
            if (quoted) { n = put(pic, size, n, "'"); quoted = 0; }
            n = put(pic, size, n, tok);
        } else {
            char lit[2] = { *p, 0 };
            int letter = (*p >= 'a' && *p <= 'z') || (*p >= 'A' && *p <= 'Z') || *p == '\'';
            if (letter && !quoted) { n = put(pic, size, n, "'"); quoted = 1; }
            if (!letter && quoted) { n = put(pic, size, n, "'"); quoted = 0; }
            n = put(pic, size, n, *p == '\'' ? "''" : lit);
        }
    }
    if (quoted) n = put(pic, size, n, "'");
    pic[n < size ? n : size - 1] = 0;
}

/* Copies s with its terminating null into out (size cch); with cch 0 returns the size needed. */
static int answer(const char *s, char *out, int cch)
{
    int len = (int)strlen(s) + 1;
    if (cch == 0) return len;
    if (len > cch) return 0;
    memcpy(out, s, len);
    return len;
}

int GetLocaleInfoA(int locale, int lcType, char *lpLCData, int cchData)
{
    char pic[128];
    (void)locale;
    if ((lcType & 0xFFFF) != LOCALE_SSHORTDATE) return 0;
    locale_t l = culture();
    picture_of(nl_langinfo_l(D_FMT, l), pic, sizeof pic);
    freelocale(l);
    return answer(pic, lpLCData, cchData);
}

int GetDateFormatA(int locale, int dwFlags, const SYSTEMTIME *lpDate, const char *lpFormat, char *lpDateStr, int cchDate)
{
    char out[512], num[16], pic[128];
    int n = 0;
    (void)locale; (void)dwFlags;
    locale_t l = culture();
    struct tm t = { 0 };
    if (lpDate) {
        t.tm_year = lpDate->wYear - 1900; t.tm_mon = lpDate->wMonth - 1; t.tm_mday = lpDate->wDay; t.tm_hour = 12;
    } else {
        time_t now = time(NULL);
        localtime_r(&now, &t);
    }
    if (lpDate && (lpDate->wMonth < 1 || lpDate->wMonth > 12 || lpDate->wDay < 1 || lpDate->wDay > 31)) { freelocale(l); return 0; }
    timegm(&t); /* sets tm_wday */
    if (!lpFormat || !*lpFormat) { picture_of(nl_langinfo_l(D_FMT, l), pic, sizeof pic); lpFormat = pic; }
    for (const char *p = lpFormat; *p; ) {
        char c = *p;
        int run = 1;
        if (c == '\'') {
            for (p++; *p; p++) {
                if (*p == '\'') { if (p[1] == '\'') { p++; } else { p++; break; } }
                char lit[2] = { *p, 0 };
                n = put(out, sizeof out, n, lit);
            }
            continue;
        }
        while (p[run] == c) run++;
        if (c == 'd') {
            if (run == 1) snprintf(num, sizeof num, "%d", t.tm_mday), n = put(out, sizeof out, n, num);
            else if (run == 2) snprintf(num, sizeof num, "%02d", t.tm_mday), n = put(out, sizeof out, n, num);
            else n = put(out, sizeof out, n, nl_langinfo_l((run == 3 ? ABDAY_1 : DAY_1) + t.tm_wday, l));
        } else if (c == 'M') {
            if (run == 1) snprintf(num, sizeof num, "%d", t.tm_mon + 1), n = put(out, sizeof out, n, num);
            else if (run == 2) snprintf(num, sizeof num, "%02d", t.tm_mon + 1), n = put(out, sizeof out, n, num);
            else n = put(out, sizeof out, n, nl_langinfo_l((run == 3 ? ABMON_1 : MON_1) + t.tm_mon, l));
        } else if (c == 'y') {
            int y = t.tm_year + 1900;
            if (run == 1) snprintf(num, sizeof num, "%d", y % 100);
            else if (run == 2) snprintf(num, sizeof num, "%02d", y % 100);
            else snprintf(num, sizeof num, "%d", y);
            n = put(out, sizeof out, n, num);
        } else if (c == 'g') {
            /* era: none in the Gregorian calendar's short form */
        } else {
            char lit[2] = { c, 0 };
            run = 1;
            n = put(out, sizeof out, n, lit);
        }
        p += run;
    }
    out[n < (int)sizeof out ? n : (int)sizeof out - 1] = 0;
    freelocale(l);
    return answer(out, lpDateStr, cchDate);
}
