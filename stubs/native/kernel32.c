/* Stand-in for the kernel32.dll functions that the VB code reaches (Lib "kernel32"):
   GetComputerNameA and GetSystemInfo (modConfig.vb GetNodeName, GetNumCPUs) and the FILETIME /
   SYSTEMTIME conversions of modTime.vb (LocalToUTC, UTCToLocal), done with the C library.
   The find-file functions, FindFirstFileExA and RtlMoveMemory are declared in the VB code but
   no code path calls them, so they are not here. */
#include <stdint.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include "common.h"

typedef struct { uint32_t low, high; } FILETIME;
typedef struct { short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds; } SYSTEMTIME;
/* The layout modConfig.vb declares: the two addresses and the processor mask are pointer-sized. */
typedef struct {
    int dwOemID, dwPageSize;
    intptr_t lpMinimumApplicationAddress, lpMaximumApplicationAddress, dwActiveProcessorMask;
    int dwNumberOfProcessors, dwProcessorType, dwAllocationGranularity, dwReserved;
} SYSTEM_INFO;

#define TICKS 10000000LL                 /* 100 ns ticks in a second */
#define EPOCH_DIFF 11644473600LL         /* seconds from 1601-01-01 to 1970-01-01 */

static int64_t ft_get(const FILETIME *ft) { return (int64_t)(((uint64_t)ft->high << 32) | ft->low); }
static void ft_set(FILETIME *ft, int64_t v) { ft->low = (uint32_t)v; ft->high = (uint32_t)((uint64_t)v >> 32); }

API int GetComputerNameA(char *lpBuffer, int *nSize)
{
    char name[256];
    size_t n;

    if (gethostname(name, sizeof name) != 0) return 0;
    name[sizeof name - 1] = 0;
    name[strcspn(name, ".")] = 0;
    n = strlen(name);
    if ((int)n + 1 > *nSize) {
        *nSize = (int)n + 1;
        return 0;
    }
    memcpy(lpBuffer, name, n + 1);
    *nSize = (int)n;
    return 1;
}

API void GetSystemInfo(SYSTEM_INFO *si)
{
    long cpus = sysconf(_SC_NPROCESSORS_ONLN);

    memset(si, 0, sizeof *si);
    si->dwOemID = sizeof(void *) == 8 ? 9 : 0;   /* PROCESSOR_ARCHITECTURE_AMD64 / _INTEL */
    si->dwPageSize = (int)sysconf(_SC_PAGESIZE);
    si->lpMinimumApplicationAddress = 0x10000;
    si->lpMaximumApplicationAddress = 0x7FFEFFFF;
    si->dwActiveProcessorMask = cpus >= 32 ? -1 : (int)((1L << cpus) - 1);
    si->dwNumberOfProcessors = (int)cpus;
    si->dwProcessorType = sizeof(void *) == 8 ? 8664 : 586;
    si->dwAllocationGranularity = 65536;
}

API int SystemTimeToFileTime(const SYSTEMTIME *st, FILETIME *ft)
{
    struct tm tm = {0};

    if (st->wYear < 1601 || st->wMonth < 1 || st->wMonth > 12 || st->wDay < 1 || st->wDay > 31 ||
        st->wHour < 0 || st->wHour > 23 || st->wMinute < 0 || st->wMinute > 59 ||
        st->wSecond < 0 || st->wSecond > 59 || st->wMilliseconds < 0 || st->wMilliseconds > 999)
        return 0;
    tm.tm_year = st->wYear - 1900;
    tm.tm_mon = st->wMonth - 1;
    tm.tm_mday = st->wDay;
    tm.tm_hour = st->wHour;
    tm.tm_min = st->wMinute;
    tm.tm_sec = st->wSecond;
    ft_set(ft, ((int64_t)timegm(&tm) + EPOCH_DIFF) * TICKS + st->wMilliseconds * 10000LL);
    return 1;
}

API int FileTimeToSystemTime(const FILETIME *ft, SYSTEMTIME *st)
{
    int64_t v = ft_get(ft);
    time_t t = (time_t)(v / TICKS - EPOCH_DIFF);
    struct tm tm;

    if (v < 0 || !gmtime_r(&t, &tm)) return 0;
    st->wYear = (short)(tm.tm_year + 1900);
    st->wMonth = (short)(tm.tm_mon + 1);
    st->wDayOfWeek = (short)tm.tm_wday;
    st->wDay = (short)tm.tm_mday;
    st->wHour = (short)tm.tm_hour;
    st->wMinute = (short)tm.tm_min;
    st->wSecond = (short)tm.tm_sec;
    st->wMilliseconds = (short)((v / 10000) % 1000);
    return 1;
}

/* Shifts by this machine's UTC offset at that instant (TZ rules of the C library). */
API int FileTimeToLocalFileTime(const FILETIME *ft, FILETIME *local)
{
    int64_t v = ft_get(ft);
    time_t t = (time_t)(v / TICKS - EPOCH_DIFF);
    struct tm tm;

    if (!localtime_r(&t, &tm)) return 0;
    ft_set(local, v + (int64_t)tm.tm_gmtoff * TICKS);
    return 1;
}

API int LocalFileTimeToFileTime(const FILETIME *local, FILETIME *ft)
{
    int64_t v = ft_get(local);
    time_t t = (time_t)(v / TICKS - EPOCH_DIFF), utc;
    struct tm tm;

    if (!gmtime_r(&t, &tm)) return 0;
    tm.tm_isdst = -1;
    utc = mktime(&tm);
    ft_set(ft, v + ((int64_t)utc - (int64_t)t) * TICKS);
    return 1;
}
