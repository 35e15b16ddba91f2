/*
 * Stand-in for a serial port's modem lines, preloaded (LD_PRELOAD) into the program only when it
 * runs against the device stand-in on a pseudo-terminal. A pseudo-terminal answers the modem-line
 * ioctls with ENOTTY, which Mono's SerialPort takes for a failure; a real serial port has those
 * lines. Where the real call fails so, TIOCMGET reports no lines set and TIOCMSET, TIOCMBIS and
 * TIOCMBIC succeed. Every other call is passed on unchanged.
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
