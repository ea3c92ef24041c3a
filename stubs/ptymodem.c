/*
 * Part of the stand-in for a serial GPS receiver (see gps-receiver.sh). A pseudo-terminal has no
 * modem lines, so Mono's SerialPort.Open fails on it when it sets RTS and DTR (TIOCMGET and
 * TIOCMSET give ENOTTY). Preloaded (LD_PRELOAD) into the program that opens the port, this ioctl
 * calls the real one and, only when one of those two fails with ENOTTY, answers as a port with
 * modem lines would: TIOCMGET reports no lines set, TIOCMSET succeeds.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, void *);
    va_list args;
    void *arg;
    int result;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real)
        real = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    result = real(fd, request, arg);
    if (result == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
