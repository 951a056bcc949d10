/* Stand-in for the Windows mpr.dll (network drive connections). Linux has no drive letters mapped
   to network shares, so a drive is never connected, and no provider has an extended error. */
#include <errno.h>
#include <stdint.h>

#define ERROR_NOT_CONNECTED 2250

int32_t WNetGetConnectionW(const uint16_t *localName, uint16_t *remoteName, int32_t *size) {
    (void)localName; (void)remoteName; (void)size;
    errno = ERROR_NOT_CONNECTED;
    return ERROR_NOT_CONNECTED;
}

int32_t WNetGetLastError(int32_t *error, char *errorBuf, int32_t errorSize, char *nameBuf, int32_t nameSize) {
    *error = 0;
    if (errorSize > 0) errorBuf[0] = 0;
    if (nameSize > 0) nameBuf[0] = 0;
    return 0;
}
