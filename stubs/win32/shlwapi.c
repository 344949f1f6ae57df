/* A stand-in for Windows' shlwapi.dll under Mono (built as libshlwapi.so beside AldaRix.exe).
 * Real work: StrCmpLogicalW, the "natural" order of names (blind to case, runs of digits taken
 * as numbers, punctuation before digits before letters). IsOS answers FALSE and indirect strings
 * ("@file,-id") cannot be loaded here. */
#include "common.h"

static int cls(uint32_t c)
{
    if (c >= '0' && c <= '9') return 1;
    if (iswalpha_l((wint_t)c, w_loc()) || c >= 0x80) return 2;
    return 0;
}
static int isdig(WCHAR c) { return c >= '0' && c <= '9'; }

EXPORT int StrCmpLogicalW(const WCHAR *a, const WCHAR *b)
{
    if (!a || !b) return a == b ? 0 : (a ? 1 : -1);
    int zeros = 0;   /* leading zeros decide only between otherwise equal names */
    while (*a && *b) {
        if (isdig(*a) && isdig(*b)) {
            const WCHAR *x = a, *y = b;
            while (*x == '0') x++;
            while (*y == '0') y++;
            int za = (int)(x - a), zb = (int)(y - b);
            const WCHAR *ex = x, *ey = y;
            while (isdig(*ex)) ex++;
            while (isdig(*ey)) ey++;
            long lx = ex - x, ly = ey - y;
            if (lx != ly) return lx < ly ? -1 : 1;
            for (long i = 0; i < lx; i++) if (x[i] != y[i]) return x[i] < y[i] ? -1 : 1;
            if (!zeros && za != zb) zeros = za > zb ? -1 : 1;
            a = ex; b = ey;
            continue;
        }
        uint32_t ca = *a, cb = *b;
        int ka = cls(ca), kb = cls(cb);
        if (ka != kb) return ka < kb ? -1 : 1;
        uint32_t fa = fold(ca), fb = fold(cb);
        if (fa != fb) return fa < fb ? -1 : 1;
        a++; b++;
    }
    if (*a || *b) return *a ? 1 : -1;
    return zeros;
}

EXPORT BOOL IsOS(DWORD os) { (void)os; return FALSE; }

EXPORT int SHLoadIndirectString(const WCHAR *src, WCHAR *out, uint32_t size, void *reserved)
{
    (void)src; (void)reserved;
    if (out && size) out[0] = 0;
    return (int)0x80004005;
}
