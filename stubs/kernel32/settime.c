/*
 * Stand-in for Windows' KERNEL32 SetSystemTime, for running the suite under Mono.
 * Mono's dllmap in each program's .exe.config sends the call here. It leaves this machine's
 * clock alone: it appends the UTC time it was asked to set, as "yyyy-MM-dd HH:mm:ss.fff", to the
 * file named by ATZ_SETTIME_LOG (default /tmp/ATZ_SetSystemTime.log) and answers success.
 */
#include <stdio.h>
#include <stdlib.h>

typedef struct {
    short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

int SetSystemTime(const SYSTEMTIME *st)
{
    const char *path = getenv("ATZ_SETTIME_LOG");
    FILE *f = fopen(path && *path ? path : "/tmp/ATZ_SetSystemTime.log", "a");
    if (!f)
        return 0;
    fprintf(f, "%04d-%02d-%02d %02d:%02d:%02d.%03d\n", st->wYear, st->wMonth, st->wDay,
            st->wHour, st->wMinute, st->wSecond, st->wMilliseconds);
    fclose(f);
    return 1;
}
