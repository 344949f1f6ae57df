/* A stand-in for Windows' dwmapi.dll under Mono (built as libdwmapi.so beside AldaRix.exe):
 * desktop composition is off here, so no colorization colour, blur or glass frame. */
#include "common.h"
#define DWM_E_COMPOSITIONDISABLED ((int)0x80263001)

EXPORT int DwmIsCompositionEnabled(BOOL *enabled) { if (enabled) *enabled = FALSE; return 0; }
EXPORT int DwmGetColorizationColor(uint32_t *color, BOOL *opaque) { (void)color; (void)opaque; return DWM_E_COMPOSITIONDISABLED; }
EXPORT int DwmEnableBlurBehindWindow(uintptr_t hwnd, void *bb) { (void)hwnd; (void)bb; return DWM_E_COMPOSITIONDISABLED; }
EXPORT int DwmExtendFrameIntoClientArea(uintptr_t hwnd, void *margins) { (void)hwnd; (void)margins; return DWM_E_COMPOSITIONDISABLED; }
EXPORT int DwmSetWindowAttribute(uintptr_t hwnd, int attr, void *value, int size) { (void)hwnd; (void)attr; (void)value; (void)size; return 0; }
