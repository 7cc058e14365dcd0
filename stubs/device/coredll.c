/* Stand-in for the Windows CE device's coredll: only the functions that the project calls,
   so its code runs off the device. The clock is the machine's UTC time plus an offset that
   SetSystemTime keeps for the life of the process; the machine's clock is never touched. */
#include <stdio.h>
#include <stdint.h>
#include <time.h>
#include <sys/time.h>

typedef struct {
    uint16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

#define IOCTL_HAL_REBOOT 0x0101003C

static int64_t offset_ms = 0;
static int clean_reboot = 0;

static int64_t now_ms(void)
{
    struct timeval tv;
    gettimeofday(&tv, NULL);
    return (int64_t)tv.tv_sec * 1000 + tv.tv_usec / 1000;
}

void GetSystemTime(SYSTEMTIME *st)
{
    int64_t ms = now_ms() + offset_ms;
    time_t secs = (time_t)(ms / 1000);
    struct tm t;
    gmtime_r(&secs, &t);
    st->wYear = t.tm_year + 1900;
    st->wMonth = t.tm_mon + 1;
    st->wDayOfWeek = t.tm_wday;
    st->wDay = t.tm_mday;
    st->wHour = t.tm_hour;
    st->wMinute = t.tm_min;
    st->wSecond = t.tm_sec;
    st->wMilliseconds = ms % 1000;
}

unsigned int SetSystemTime(const SYSTEMTIME *st)
{
    struct tm t = {0};
    t.tm_year = st->wYear - 1900;
    t.tm_mon = st->wMonth - 1;
    t.tm_mday = st->wDay;
    t.tm_hour = st->wHour;
    t.tm_min = st->wMinute;
    t.tm_sec = st->wSecond;
    offset_ms = (int64_t)timegm(&t) * 1000 + st->wMilliseconds - now_ms();
    return 1;
}

void *GetForegroundWindow(void)
{
    return (void *)1;
}

void SetCleanRebootFlag(void)
{
    clean_reboot = 1;
}

int KernelIoControl(int code, void *in, int in_size, void *out, int out_size, int returned)
{
    if (code != IOCTL_HAL_REBOOT)
        return 0;
    fprintf(stderr, "coredll: the device reboots%s\n", clean_reboot ? " (clean reboot)" : "");
    return 1;
}
