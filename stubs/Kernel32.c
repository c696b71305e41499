/*
 * Stand-in for Windows' Kernel32 performance counter, built as libKernel32.so: a monotonic
 * clock counting 100 ns units, at a frequency of 10,000,000 a second.
 */
#include <stdint.h>
#include <time.h>

int QueryPerformanceFrequency(int64_t *frequency)
{
    *frequency = 10000000;
    return 1;
}

int QueryPerformanceCounter(int64_t *count)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    *count = (int64_t)ts.tv_sec * 10000000 + ts.tv_nsec / 100;
    return 1;
}
