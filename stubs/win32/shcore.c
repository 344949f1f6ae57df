/* A stand-in for Windows' shcore.dll under Mono (built as libshcore.so beside AldaRix.exe):
 * DPI awareness is taken and changes nothing (the screen is 96 DPI). */
#include "common.h"

EXPORT int SetProcessDpiAwareness(int value) { (void)value; return 0; }
