/* Stand-in for the Windows advapi32.dll. Linux accounts have no security identifiers (SIDs), so
   these fail with the Windows error codes for an unknown account and an invalid SID. */
#include <errno.h>
#include <stdint.h>

#define ERROR_INVALID_SID 1337
#define ERROR_NONE_MAPPED 1332

int32_t LookupAccountNameW(const uint16_t *system, const uint16_t *account, void *sid, int32_t *sidSize,
                           uint16_t *domain, int32_t *domainSize, int32_t *use) {
    (void)system; (void)account; (void)sid; (void)sidSize; (void)domain; (void)domainSize; (void)use;
    errno = ERROR_NONE_MAPPED;
    return 0;
}

int32_t ConvertSidToStringSid(void *sid, void **text) {
    (void)sid;
    *text = 0;
    errno = ERROR_INVALID_SID;
    return 0;
}
