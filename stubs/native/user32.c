/* Stand-in for the Windows user32.dll: MsgWaitForMultipleObjectsEx. A process here has no window
   message queue and the back end passes no handles, so the wait runs its full time and ends as
   a Windows wait ends when nothing arrives. */
#include <errno.h>
#include <stdint.h>
#include <time.h>

#define WAIT_TIMEOUT 258
#define ERROR_INVALID_HANDLE 6

int32_t MsgWaitForMultipleObjectsEx(int32_t count, void **handles, int32_t ms, int32_t wakeMask, int32_t flags) {
    struct timespec ts;
    (void)handles; (void)wakeMask; (void)flags;
    if (count != 0) { errno = ERROR_INVALID_HANDLE; return -1; } /* WAIT_FAILED */
    ts.tv_sec = ms / 1000;
    ts.tv_nsec = (long)(ms % 1000) * 1000000L;
    while (nanosleep(&ts, &ts) != 0 && errno == EINTR) {}
    return WAIT_TIMEOUT;
}
