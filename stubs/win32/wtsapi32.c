/* A stand-in for Windows' wtsapi32.dll under Mono (built as libwtsapi32.so beside AldaRix.exe):
 * session notifications are taken; no session change ever comes. */
#include "common.h"

EXPORT BOOL WTSRegisterSessionNotification(uintptr_t hwnd, DWORD flags) { (void)hwnd; (void)flags; return TRUE; }
EXPORT BOOL WTSUnRegisterSessionNotification(uintptr_t hwnd) { (void)hwnd; return TRUE; }
