/* Shared helpers of the Windows stand-in under Mono: the small pieces (UTF-16 strings, Windows
 * paths to POSIX paths, FILETIME, error codes through errno) that the lib<dll>.so files of
 * stubs/win32 use. Every library gets its own copy (static functions). */
#ifndef W32_COMMON_H
#define W32_COMMON_H
#pragma GCC diagnostic ignored "-Wunused-function"
#define _GNU_SOURCE
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <errno.h>
#include <dirent.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/types.h>
#include <wctype.h>
#include <locale.h>
#include <ctype.h>
#include <stdio.h>

typedef int32_t BOOL;
typedef uint32_t DWORD;
typedef uint16_t WCHAR;
typedef void *HANDLE;
#define TRUE 1
#define FALSE 0
#define INVALID_HANDLE ((HANDLE)(intptr_t)-1)
#define EXPORT __attribute__((visibility("default")))

/* Mono reads errno as the last Win32 error after a call declared with SetLastError (every VB
 * Declare is), so the stand-in puts the Windows error code there. */
#define SET_ERR(code) (errno = (code))
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_NO_MORE_FILES 18
#define ERROR_INVALID_PARAMETER 87
#define ERROR_ALREADY_EXISTS 183

static size_t w_len(const WCHAR *s) { size_t n = 0; if (s) while (s[n]) n++; return n; }

/* UTF-16 (n units, or to NUL when n < 0) to a malloc'd UTF-8 string. */
static char *w_to_utf8n(const WCHAR *s, long n)
{
    if (!s) return NULL;
    if (n < 0) n = (long)w_len(s);
    char *o = malloc(n * 3 + 1), *p = o;
    for (long i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000) {
            c = 0x10000 + ((c - 0xD800) << 10) + (s[i + 1] - 0xDC00); i++;
        }
        if (c < 0x80) *p++ = c;
        else if (c < 0x800) { *p++ = 0xC0 | c >> 6; *p++ = 0x80 | (c & 63); }
        else if (c < 0x10000) { *p++ = 0xE0 | c >> 12; *p++ = 0x80 | ((c >> 6) & 63); *p++ = 0x80 | (c & 63); }
        else { *p++ = 0xF0 | c >> 18; *p++ = 0x80 | ((c >> 12) & 63); *p++ = 0x80 | ((c >> 6) & 63); *p++ = 0x80 | (c & 63); }
    }
    *p = 0;
    return o;
}
static char *w_to_utf8(const WCHAR *s) { return w_to_utf8n(s, -1); }

/* UTF-8 to UTF-16 into out (cap units, NUL included); returns the units written without NUL. */
static size_t utf8_to_w(const char *s, WCHAR *out, size_t cap)
{
    size_t n = 0;
    if (!cap) return 0;
    const unsigned char *p = (const unsigned char *)s;
    while (*p && n + 1 < cap) {
        uint32_t c = *p++;
        if (c >= 0xF0 && p[0] && p[1] && p[2]) { c = ((c & 7) << 18) | ((p[0] & 63) << 12) | ((p[1] & 63) << 6) | (p[2] & 63); p += 3; }
        else if (c >= 0xE0 && p[0] && p[1]) { c = ((c & 15) << 12) | ((p[0] & 63) << 6) | (p[1] & 63); p += 2; }
        else if (c >= 0xC0 && p[0]) { c = ((c & 31) << 6) | (p[0] & 63); p += 1; }
        if (c >= 0x10000) {
            if (n + 2 >= cap) break;
            c -= 0x10000; out[n++] = 0xD800 | (c >> 10); out[n++] = 0xDC00 | (c & 0x3FF);
        } else out[n++] = c;
    }
    out[n] = 0;
    return n;
}
static WCHAR *utf8_to_w_alloc(const char *s)
{
    size_t cap = strlen(s) + 1;
    WCHAR *w = malloc(cap * sizeof(WCHAR));
    utf8_to_w(s, w, cap);
    return w;
}

/* Case folding without touching the process locale. */
static locale_t w_loc(void)
{
    static locale_t l;
    if (!l) { l = newlocale(LC_CTYPE_MASK, "C.UTF-8", (locale_t)0); if (!l) l = newlocale(LC_CTYPE_MASK, "C", (locale_t)0); }
    return l;
}
static uint32_t fold(uint32_t c) { return c < 128 ? (uint32_t)tolower((int)c) : (uint32_t)towlower_l((wint_t)c, w_loc()); }

/* Next code point of a UTF-8 string. */
static uint32_t u8next(const char **ps)
{
    const unsigned char *p = (const unsigned char *)*ps;
    uint32_t c = *p++;
    if (c >= 0xF0 && p[0] && p[1] && p[2]) { c = ((c & 7) << 18) | ((p[0] & 63) << 12) | ((p[1] & 63) << 6) | (p[2] & 63); p += 3; }
    else if (c >= 0xE0 && p[0] && p[1]) { c = ((c & 15) << 12) | ((p[0] & 63) << 6) | (p[1] & 63); p += 2; }
    else if (c >= 0xC0 && p[0]) { c = ((c & 31) << 6) | (p[0] & 63); p += 1; }
    *ps = (const char *)p;
    return c;
}
/* Case-blind equality of two UTF-8 strings. */
static int u8_caseeq(const char *a, const char *b)
{
    while (*a && *b) if (fold(u8next(&a)) != fold(u8next(&b))) return 0;
    return !*a && !*b;
}
/* Windows wildcard match, blind to case: '*' any run, '?' one character; "*.*" and "*" match all. */
static int wild_match(const char *pat, const char *name)
{
    if (!strcmp(pat, "*") || !strcmp(pat, "*.*")) return 1;
    uint32_t P[1024], N[1024];
    size_t np = 0, nn = 0;
    while (*pat && np < 1023) P[np++] = fold(u8next(&pat));
    while (*name && nn < 1023) N[nn++] = fold(u8next(&name));
    /* a trailing ".*" also matches a name without a dot, as on Windows */
    if (np >= 2 && P[np - 1] == '*' && P[np - 2] == '.') { int dot = 0; for (size_t i = 0; i < nn; i++) if (N[i] == '.') dot = 1; if (!dot) np -= 2; }
    size_t p = 0, n = 0, sp = (size_t)-1, sn = 0;
    while (n < nn) {
        if (p < np && P[p] == '*') { sp = ++p; sn = n; continue; }
        if (p < np && (P[p] == '?' || P[p] == N[n])) { p++; n++; continue; }
        if (sp != (size_t)-1) { p = sp; n = ++sn; continue; }
        return 0;
    }
    while (p < np && P[p] == '*') p++;
    return p == np;
}

/* Resolves a POSIX path whose parts may differ in case from the real names (as MONO_IOMAP
 * does for managed code). Returns a malloc'd path; the input when nothing better is found. */
static char *resolve_case(const char *path)
{
    struct stat st;
    if (!*path || lstat(path, &st) == 0) return strdup(path);
    size_t L = strlen(path);
    char *out = malloc(L + 2), *work = strdup(path);
    out[0] = 0;
    char *save = NULL, *part = strtok_r(work, "/", &save);
    int ok = 1;
    if (path[0] == '/') strcpy(out, "/");
    while (part) {
        size_t ol = strlen(out);
        char *cand = malloc(ol + strlen(part) + 2);
        sprintf(cand, "%s%s%s", out, (ol && out[ol - 1] != '/') ? "/" : "", part);
        if (ok && lstat(cand, &st) != 0) {
            DIR *d = opendir(ol ? out : ".");
            int found = 0;
            if (d) {
                struct dirent *e;
                while ((e = readdir(d))) if (u8_caseeq(e->d_name, part)) {
                    sprintf(cand, "%s%s%s", out, (ol && out[ol - 1] != '/') ? "/" : "", e->d_name); found = 1; break;
                }
                closedir(d);
            }
            if (!found) ok = 0;
        }
        char *n2 = realloc(out, strlen(cand) + 2); out = n2; strcpy(out, cand); free(cand);
        part = strtok_r(NULL, "/", &save);
    }
    free(work);
    if (L > 1 && path[L - 1] == '/') strcat(out, "/");
    return out;
}

/* A Windows path (UTF-16) as a POSIX path: "\\?\" and "\\?\UNC\" prefixes and a drive letter
 * dropped, '\' turned into '/', parts matched without case. malloc'd; NULL for NULL. */
static char *w_path(const WCHAR *w)
{
    if (!w) return NULL;
    char *s = w_to_utf8(w), *p = s;
    for (char *q = s; *q; q++) if (*q == '\\') *q = '/';
    if (!strncmp(p, "//?/UNC/", 8)) { p += 6; p[0] = '/'; p[1] = '/'; }
    else if (!strncmp(p, "//?/", 4) || !strncmp(p, "//./", 4)) p += 4;
    if (((p[0] | 32) >= 'a' && (p[0] | 32) <= 'z') && p[1] == ':') p += 2;
    /* collapse doubled slashes, except a leading "//" */
    char *o = malloc(strlen(p) + 2), *d = o;
    for (const char *q = p; *q; q++) { if (*q == '/' && d > o + 1 && d[-1] == '/') continue; *d++ = *q; }
    *d = 0;
    if (!*o) strcpy(o, "/");
    free(s);
    char *r = resolve_case(o);
    free(o);
    return r;
}

/* POSIX time to FILETIME (100 ns since 1601). */
static uint64_t to_filetime(time_t sec, long nsec) { return ((uint64_t)sec + 11644473600ULL) * 10000000ULL + (uint64_t)nsec / 100; }

#endif
