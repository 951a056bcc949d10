/* Stand-in for the Windows kernel32.dll: the functions the back end declares from it, doing the
   same work with POSIX calls. What Linux has no counterpart for (the system message tables, a Windows version)
   fails with the Windows error code that says so. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <langinfo.h>
#include <limits.h>
#include <locale.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define ERROR_MOD_NOT_FOUND 126
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_FLAGS 1004
#define ERROR_MR_MID_NOT_FOUND 317
#define ERROR_NOT_SUPPORTED 50

static int64_t monotonic_ns(void) {
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (int64_t)ts.tv_sec * 1000000000LL + ts.tv_nsec;
}

int32_t GetTickCount(void) { return (int32_t)(monotonic_ns() / 1000000LL); }

int32_t QueryPerformanceCounter(int64_t *count) { *count = monotonic_ns(); return 1; }

int32_t QueryPerformanceFrequency(int64_t *freq) { *freq = 1000000000LL; return 1; }

int32_t GetCurrentProcessId(void) { return (int32_t)getpid(); }

int32_t GetLastError(void) { return errno; }

int32_t SleepEx(int32_t ms, int32_t alertable) {
    struct timespec ts = { ms / 1000, (long)(ms % 1000) * 1000000L };
    (void)alertable;
    while (nanosleep(&ts, &ts) != 0 && errno == EINTR) {}
    return 0;
}

void RtlMoveMemory(void *dest, const void *src, int32_t len) { memmove(dest, src, (size_t)len); }

void RtlZeroMemory(void *dest, int32_t len) { memset(dest, 0, (size_t)len); }

int32_t LocalFree(void *mem) { free(mem); return 0; }

/* A module is found only when it is already loaded in the process. */
void *GetModuleHandle(const char *name) {
    void *h = dlopen(name, RTLD_LAZY | RTLD_NOLOAD);
    if (!h) errno = ERROR_MOD_NOT_FOUND;
    return h;
}

/* Linux has no system message tables: no message text for any number. */
int32_t FormatMessage(int32_t flags, void *source, int32_t id, int32_t lang, void *buf, int32_t size, int32_t *args) {
    (void)flags; (void)source; (void)id; (void)lang; (void)buf; (void)size; (void)args;
    errno = ERROR_MR_MID_NOT_FOUND;
    return 0;
}

/* GetVersionEx: Linux has no Windows version to report, so the call fails and leaves the structure as it was. */
int32_t GetVersionEx(void *versionInfo) {
    (void)versionInfo;
    errno = ERROR_NOT_SUPPORTED;
    return 0;
}

/* TIME_ZONE_INFORMATION from the C library's time zone. */
typedef struct { int16_t f[8]; } SYSTEMTIME;
typedef struct {
    int32_t bias;
    uint16_t standardName[32];
    SYSTEMTIME standardDate;
    int32_t standardBias;
    uint16_t daylightName[32];
    SYSTEMTIME daylightDate;
    int32_t daylightBias;
} TIME_ZONE_INFORMATION;

static void to_utf16(uint16_t *dst, const char *src, int n) {
    int i;
    for (i = 0; i < n - 1 && src[i]; i++) dst[i] = (unsigned char)src[i];
    dst[i] = 0;
}

int32_t GetTimeZoneInformation(TIME_ZONE_INFORMATION *tz) {
    time_t now = time(NULL);
    struct tm lt;
    tzset();
    localtime_r(&now, &lt);
    memset(tz, 0, sizeof *tz);
    tz->bias = (int32_t)(timezone / 60);
    to_utf16(tz->standardName, tzname[0], 32);
    to_utf16(tz->daylightName, tzname[1], 32);
    if (!daylight) return 0;                 /* TIME_ZONE_ID_UNKNOWN */
    tz->daylightBias = -60;
    return lt.tm_isdst > 0 ? 2 : 1;          /* TIME_ZONE_ID_DAYLIGHT : TIME_ZONE_ID_STANDARD */
}

/* GetLocaleInfoA for the values the back end reads, from the C library's locale. */
static const struct { const char *code; int id; } langs[] = {
    {"en", 0x09}, {"de", 0x07}, {"fr", 0x0C}, {"es", 0x0A}, {"it", 0x10}, {"ja", 0x11},
    {"nl", 0x13}, {"pt", 0x16}, {"sv", 0x1D}, {"zh", 0x04}, {"ru", 0x19}, {"C", 0x09}, {"POSIX", 0x09}};

int32_t GetLocaleInfoA(int32_t locale, int32_t type, char *data, int32_t size) {
    char val[64] = "";
    const char *loc, *fmt;
    struct lconv *lc;
    int i;
    (void)locale;
    setlocale(LC_ALL, "");
    lc = localeconv();
    type &= 0x7FFFFFFF;                      /* LOCALE_NOUSEROVERRIDE */
    switch (type) {
    case 1: /* LOCALE_ILANGUAGE */
        loc = setlocale(LC_MESSAGES, NULL);
        for (i = 0; i < (int)(sizeof langs / sizeof langs[0]); i++)
            if (strncmp(loc, langs[i].code, strlen(langs[i].code)) == 0) {
                snprintf(val, sizeof val, "%04X", 0x400 | langs[i].id);
                break;
            }
        if (!val[0]) snprintf(val, sizeof val, "0409");
        break;
    case 35: /* LOCALE_ITIME: 1 for a 24-hour clock */
        fmt = nl_langinfo(T_FMT);
        snprintf(val, sizeof val, "%d", strstr(fmt, "%I") || strstr(fmt, "%r") ? 0 : 1);
        break;
    case 30: /* LOCALE_STIME */
        fmt = nl_langinfo(T_FMT);
        if (strstr(fmt, "%T") || strstr(fmt, "%R") || strstr(fmt, "%r")) snprintf(val, sizeof val, ":");
        else for (i = 0; fmt[i]; i++) if (fmt[i] == '%' && fmt[i + 1]) { if (fmt[i + 2] && fmt[i + 2] != '%') val[0] = fmt[i + 2]; break; }
        break;
    case 15: snprintf(val, sizeof val, "%s", lc->thousands_sep); break;            /* LOCALE_STHOUSAND */
    case 14: snprintf(val, sizeof val, "%s", lc->decimal_point); break;            /* LOCALE_SDECIMAL */
    case 17: /* LOCALE_IDIGITS */
    case 25: /* LOCALE_ICURRDIGITS */
        snprintf(val, sizeof val, "%d", lc->frac_digits == CHAR_MAX ? 2 : lc->frac_digits); break;
    case 18: snprintf(val, sizeof val, "1"); break;                                /* LOCALE_ILZERO */
    case 0x1010: snprintf(val, sizeof val, "1"); break;                            /* LOCALE_INEGNUMBER: -1.1 */
    case 28: /* LOCALE_INEGCURR, from where the sign and symbol stand */
        snprintf(val, sizeof val, "%d", lc->n_sign_posn == 0 ? 0 : (lc->n_cs_precedes == 0 ? 5 : 1)); break;
    case 0x100C: /* LOCALE_IFIRSTDAYOFWEEK: 0 is Monday; the C library counts from 1 = Sunday */
        snprintf(val, sizeof val, "%d", ((unsigned char)*nl_langinfo(_NL_TIME_FIRST_WEEKDAY) + 5) % 7); break;
    default:
        if (type >= 49 && type <= 55) { /* LOCALE_SABBREVDAYNAME1 (Monday) .. 7 (Sunday) */
            snprintf(val, sizeof val, "%s", nl_langinfo(ABDAY_1 + (type - 48) % 7));
            break;
        }
        errno = ERROR_INVALID_FLAGS;
        return 0;
    }
    if (size == 0) return (int32_t)strlen(val) + 1;
    if ((int32_t)strlen(val) + 1 > size) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    strcpy(data, val);
    return (int32_t)strlen(val) + 1;
}
