/* Stand-in for the Windows winmm.dll: timeGetDevCaps, from the resolution of the monotonic clock. */
#include <stdint.h>
#include <time.h>

typedef struct { int32_t periodMin, periodMax; } TIMECAPS;

int32_t timeGetDevCaps(TIMECAPS *caps, int32_t size) {
    struct timespec res;
    if (size < (int32_t)sizeof(TIMECAPS) || clock_getres(CLOCK_MONOTONIC, &res) != 0) return 97; /* TIMERR_NOCANDO */
    caps->periodMin = (int32_t)(res.tv_sec * 1000 + res.tv_nsec / 1000000);
    if (caps->periodMin < 1) caps->periodMin = 1;
    caps->periodMax = 1000000;
    return 0; /* TIMERR_NOERROR */
}
