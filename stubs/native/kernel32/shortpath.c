/*
 * Stands in for GetShortPathNameW of kernel32.dll, which ZALBEREX (modGeneralStringFunctions.vb,
 * GetShortFileName) calls on the chosen source image. Linux has no 8.3 short names, so the short
 * name of an existing file is its own path; a missing file answers 0. ZALBEREX.exe.config maps
 * "kernel32.dll" to this libkernel32.so (Mono's own config sends kernel32 elsewhere).
 * The program's Declare passes both strings as LPTStr, which Mono marshals as UTF-8 here.
 */
#include <stdint.h>
#include <string.h>
#include <sys/stat.h>

/* Returns the length written, the size needed (with the terminator) when the buffer is too small,
 * or 0 when the file does not exist. */
uint32_t GetShortPathNameW(const char *longPath, char *shortPath, uint32_t bufferSize)
{
    struct stat st;
    size_t len;
    if (!longPath || stat(longPath, &st) != 0) return 0;
    len = strlen(longPath);
    if (!shortPath || len + 1 > bufferSize) return (uint32_t)(len + 1);
    memcpy(shortPath, longPath, len + 1);
    return (uint32_t)len;
}
