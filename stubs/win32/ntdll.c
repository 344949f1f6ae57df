/* A stand-in for Windows' ntdll.dll under Mono (built as libntdll.so beside AldaRix.exe):
 * RtlGetVersion reports Windows 10 (10.0.19045, NT platform). */
#include "common.h"

EXPORT int RtlGetVersion(void *info)
{
    if (!info) return (int)0xC000000D;
    uint32_t size;
    memcpy(&size, info, 4);
    uint32_t v[5] = { size ? size : 276, 10, 0, 19045, 2 };
    memcpy(info, v, sizeof v);
    if (size >= 276 || size == 0) memset((char *)info + 20, 0, 256);   /* szCSDVersion empty */
    return 0;
}
