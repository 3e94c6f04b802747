/* Stand-in for the Windows DLL functions that the library calls, for Mono on Linux, where no
   kernel32 or user32 exists. Built as libkernel32.so, libuser32.so and libUser32.so (README.md).
   A waitable timer is a due time on the monotonic clock that MsgWaitForMultipleObjects really
   sleeps for; SendMessageA answers 0, since Mono's controls have no native window to message. */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <time.h>

#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 258
/* 100-nanosecond units from 1601-01-01 to 1970-01-01, for an absolute FILETIME */
#define FILETIME_UNIX_EPOCH 116444736000000000LL

typedef struct {
    int set;
    int64_t due_ns;
} waitable_timer;

static int64_t now_ns(clockid_t clock) {
    struct timespec ts;
    clock_gettime(clock, &ts);
    return (int64_t)ts.tv_sec * 1000000000 + ts.tv_nsec;
}

void *CreateWaitableTimerA(void *attributes, int manual_reset, const char *name) {
    void *timer = calloc(1, sizeof(waitable_timer));
    errno = 0; /* read as the last error: not ERROR_ALREADY_EXISTS */
    return timer;
}

/* due_time < 0 is relative, in 100-nanosecond units; otherwise an absolute FILETIME. */
int SetWaitableTimer(waitable_timer *timer, const int64_t *due_time, int period, void *routine,
                     void *argument, int resume) {
    if (*due_time < 0)
        timer->due_ns = now_ns(CLOCK_MONOTONIC) - *due_time * 100;
    else
        timer->due_ns = now_ns(CLOCK_MONOTONIC) - now_ns(CLOCK_REALTIME) +
                        (*due_time - FILETIME_UNIX_EPOCH) * 100;
    timer->set = 1;
    return 1;
}

/* Waits until the first of the timers is due, at most milliseconds. */
unsigned MsgWaitForMultipleObjects(unsigned count, waitable_timer **handles, int wait_all,
                                   unsigned milliseconds, unsigned wake_mask) {
    int64_t wake = now_ns(CLOCK_MONOTONIC) + (int64_t)milliseconds * 1000000;
    for (unsigned i = 0; i < count; i++)
        if (handles[i]->set && handles[i]->due_ns < wake)
            wake = handles[i]->due_ns;
    struct timespec until = {wake / 1000000000, wake % 1000000000};
    while (clock_nanosleep(CLOCK_MONOTONIC, TIMER_ABSTIME, &until, NULL) == EINTR) {
    }
    int64_t now = now_ns(CLOCK_MONOTONIC);
    for (unsigned i = 0; i < count; i++)
        if (handles[i]->set && handles[i]->due_ns <= now)
            return WAIT_OBJECT_0 + i;
    return WAIT_TIMEOUT;
}

int CloseHandle(void *handle) {
    free(handle);
    return 1;
}

intptr_t SendMessageA(void *window, int message, intptr_t wparam, intptr_t lparam) {
    return 0;
}
