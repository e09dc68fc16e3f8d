/* Stand-in for the three kernel32.dll functions that nsMicroTimer and nsCapture call, for Mono
 * on Linux, where kernel32.dll cannot be had. Each assembly's .dll.config maps kernel32.dll here
 * on non-Windows systems only; on Windows the real kernel32 is used.
 * The counter is the system's monotonic clock in nanoseconds, so its frequency is 1e9 a second. */
#include <stdint.h>
#include <string.h>
#include <time.h>

int QueryPerformanceFrequency(uint64_t *lpFrequency)
{
    *lpFrequency = 1000000000ULL;
    return 1;
}

int QueryPerformanceCounter(uint64_t *lpPerformanceCount)
{
    struct timespec ts;

    if (clock_gettime(CLOCK_MONOTONIC, &ts) != 0)
        return 0;
    *lpPerformanceCount = (uint64_t)ts.tv_sec * 1000000000ULL + (uint64_t)ts.tv_nsec;
    return 1;
}

void RtlMoveMemory(void *pDestination, const void *pSource, int Length)
{
    memmove(pDestination, pSource, (size_t)Length);
}
