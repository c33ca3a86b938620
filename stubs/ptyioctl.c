/*
 * Stand-in for a serial port's modem lines, for this machine's pseudo-terminals: Mono's
 * SerialPort.Open always sets DTR and RTS, which a pty lacks. Loaded with LD_PRELOAD, this ioctl
 * answers TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC with success where the real call fails with
 * ENOTTY (TIOCMGET then reports no line set); every other call is the real one.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int result;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
