/* A stand-in for Windows' oleaut32.dll under Mono (built as liboleaut32.so beside AldaRix.exe):
 * Mono's Marshal.GetHRForException calls SetErrorInfo in it; no error object is kept. */
#include "common.h"

EXPORT int32_t SetErrorInfo(uint32_t reserved, void *info) { (void)reserved; (void)info; return 0; }
EXPORT int32_t GetErrorInfo(uint32_t reserved, void **info) { (void)reserved; if (info) *info = 0; return 1; }
