/* A stand-in for Windows' gdi32.dll under Mono (built as libgdi32.so beside AldaRix.exe).
 * One screen of 96 DPI (GetDeviceCaps LOGPIXELSX/LOGPIXELSY); no device contexts or GDI objects
 * exist here, so the rest answers plainly and draws nothing. */
#include "common.h"

EXPORT int GetDeviceCaps(void *dc, int index)
{
    (void)dc;
    switch (index) {
    case 88: case 90: return 96;       /* LOGPIXELSX, LOGPIXELSY */
    case 12: return 24;                /* BITSPIXEL */
    case 14: return 1;                 /* PLANES */
    case 116: return 60;               /* VREFRESH */
    default: return 0;
    }
}
EXPORT void *CreateSolidBrush(uint32_t color) { (void)color; return (void *)(uintptr_t)0x50001; }
/* No DC: Mono's Graphics.FromHdcInternal would take it for its X display (see user32 GetDC). */
EXPORT void *CreateCompatibleDC(void *dc) { (void)dc; return NULL; }
EXPORT void *CreateCompatibleBitmap(void *dc, int cx, int cy) { (void)dc; (void)cx; (void)cy; return (void *)(uintptr_t)0x50002; }
EXPORT void *SelectObject(void *dc, void *obj) { (void)dc; (void)obj; return (void *)(uintptr_t)0x50003; }
EXPORT BOOL DeleteObject(void *obj) { (void)obj; return TRUE; }
EXPORT BOOL DeleteDC(void *dc) { (void)dc; return TRUE; }
EXPORT BOOL BitBlt(void *dst, int x, int y, int w, int h, void *src, int sx, int sy, uint32_t rop)
{ (void)dst; (void)x; (void)y; (void)w; (void)h; (void)src; (void)sx; (void)sy; (void)rop; return TRUE; }
