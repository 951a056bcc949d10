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

/* --- For PelneVex.WinAPIs (ZendaTec MELRADEXPathInfo, SyncLockStatus Globals): Linux has no Windows
   network, so no provider knows a path, no enumeration of connections opens, and no name is
   connected. --- */
#define ERROR_INVALID_HANDLE 6
#define ERROR_NO_NETWORK 1222

int32_t WNetGetResourceInformationW(void *netResource, void *buffer, int32_t *size, void **system) {
    (void)netResource; (void)buffer; (void)size;
    if (system) *system = 0;
    return ERROR_NO_NETWORK;
}

int32_t WNetGetProviderNameW(int32_t netType, uint16_t *provider, int32_t *size) {
    (void)netType; (void)provider; (void)size;
    return ERROR_NO_NETWORK;
}

int32_t WNetOpenEnumW(int32_t scope, int32_t type, int32_t usage, void *netResource, void **handle) {
    (void)scope; (void)type; (void)usage; (void)netResource;
    *handle = 0;
    return ERROR_NO_NETWORK;
}

int32_t WNetEnumResourceW(void *handle, int32_t *count, void *buffer, int32_t *size) {
    (void)handle; (void)buffer; (void)size;
    *count = 0;
    return ERROR_INVALID_HANDLE;
}

int32_t WNetCloseEnum(void *handle) {
    (void)handle;
    return ERROR_INVALID_HANDLE;
}

int32_t WNetGetUserW(const uint16_t *name, uint16_t *user, int32_t *size) {
    (void)name; (void)user; (void)size;
    return ERROR_NOT_CONNECTED;
}
