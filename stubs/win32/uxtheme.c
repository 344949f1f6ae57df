/* A stand-in for Windows' uxtheme.dll under Mono (built as libuxtheme.so beside AldaRix.exe):
 * themes count as active; window theme attributes change nothing. */
#include "common.h"

EXPORT BOOL IsThemeActive(void) { return TRUE; }
EXPORT int SetWindowThemeAttribute(uintptr_t hwnd, int type, void *opts, uint32_t size) { (void)hwnd; (void)type; (void)opts; (void)size; return 0; }
