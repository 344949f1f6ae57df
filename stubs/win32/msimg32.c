/* A stand-in for Windows' msimg32.dll under Mono (built as libmsimg32.so beside AldaRix.exe):
 * AlphaBlend draws nothing, as no device contexts exist here. */
#include "common.h"

EXPORT BOOL AlphaBlend(void *dst, int x, int y, int w, int h, void *src, int xs, int ys, int ws, int hs, uint32_t blend)
{ (void)dst; (void)x; (void)y; (void)w; (void)h; (void)src; (void)xs; (void)ys; (void)ws; (void)hs; (void)blend; return TRUE; }
