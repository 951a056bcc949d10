/* Stand-in for the Windows wininet.dll: no Internet call is made through it here, so there is
   never a server response to report. */
#include <stdint.h>

int32_t InternetGetLastResponseInfo(int32_t *error, char *buffer, int32_t *length) {
    *error = 0;
    if (*length > 0) buffer[0] = 0;
    *length = 0;
    return 1;
}
