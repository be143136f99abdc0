/* Stand-in for the few Windows functions (kernel32, winmm) that the programs call. The Mono dllmap
   in dllmap.config points those DLL names at this library. OutputDebugStringA writes to stderr. */
#include <stdio.h>
#include <sys/time.h>
#include <time.h>
#include <unistd.h>

typedef struct {
    short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

void OutputDebugStringA(const char *text)
{
    fputs(text, stderr);
    fflush(stderr);
}

/* UTC, as on Windows */
void GetSystemTime(SYSTEMTIME *st)
{
    struct timeval now;
    struct tm utc;
    gettimeofday(&now, NULL);
    gmtime_r(&now.tv_sec, &utc);
    st->wYear = utc.tm_year + 1900;
    st->wMonth = utc.tm_mon + 1;
    st->wDayOfWeek = utc.tm_wday;
    st->wDay = utc.tm_mday;
    st->wHour = utc.tm_hour;
    st->wMinute = utc.tm_min;
    st->wSecond = utc.tm_sec;
    st->wMilliseconds = now.tv_usec / 1000;
}

void Sleep(int milliseconds)
{
    usleep(milliseconds * 1000);
}

/* Milliseconds since an unspecified start, as a 32-bit DWORD that wraps around. */
unsigned int timeGetTime(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (unsigned int)((long long)now.tv_sec * 1000 + now.tv_nsec / 1000000);
}
