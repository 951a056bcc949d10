/* Stand-in for the Windows netapi32.dll (share and DFS lookups for PelneVex.WinAPIs). Linux serves
   no Windows shares and no DFS, so every name is unknown and no buffer is ever handed out. */
#include <stdint.h>
#include <stdlib.h>

#define NERR_NetNameNotFound 2310
#define NERR_DfsNoSuchVolume 2662

int32_t NetShareGetInfo(const uint16_t *server, const uint16_t *netName, int32_t level, void **buffer) {
    (void)server; (void)netName; (void)level;
    *buffer = 0;
    return NERR_NetNameNotFound;
}

int32_t NetDfsGetInfo(const uint16_t *entryPath, const uint16_t *server, const uint16_t *share, int32_t level, void **buffer) {
    (void)entryPath; (void)server; (void)share; (void)level;
    *buffer = 0;
    return NERR_DfsNoSuchVolume;
}

int32_t NetApiBufferFree(void *buffer) {
    free(buffer);
    return 0;
}
