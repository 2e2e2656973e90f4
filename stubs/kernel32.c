/* Stand-in for the two Kernel32.dll calls that counter_c (002_Logn) makes and Mono lacks:
   QueryPerformanceCounter on the monotonic clock in nanoseconds, at a frequency of 1e9.
   Built as libkernel32.so and loaded with LD_PRELOAD (run.sh does both). */
#include <stdint.h>
#include <time.h>

int QueryPerformanceCounter(int64_t *count)
{
    struct timespec now;
    if (clock_gettime(CLOCK_MONOTONIC, &now) != 0)
        return 0;
    *count = (int64_t)now.tv_sec * 1000000000 + now.tv_nsec;
    return 1;
}

int QueryPerformanceFrequency(int64_t *frequency)
{
    *frequency = 1000000000;
    return 1;
}
