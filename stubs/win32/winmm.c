/* A stand-in for Windows' winmm.dll under Mono (built as libwinmm.so beside AldaRix.exe):
 * MCI answers every command with success and an empty reply, and knows no device. */
#include "common.h"

EXPORT uint32_t mciSendStringW(const WCHAR *cmd, WCHAR *ret, uint32_t len, uintptr_t cb)
{
    (void)cmd; (void)cb;
    if (ret && len) ret[0] = 0;
    return 0;
}
EXPORT uint32_t mciGetDeviceIDW(const WCHAR *name) { (void)name; return 0; }
