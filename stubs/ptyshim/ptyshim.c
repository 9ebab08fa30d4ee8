/* Stand-in for a serial device's modem lines (DTR, RTS, CTS...): a pty has none, so Mono's
   SerialPort fails when it reads or sets them. Preloaded (LD_PRELOAD), it lets TIOCMGET,
   TIOCMSET, TIOCMBIS and TIOCMBIC succeed on a terminal, TIOCMGET reading 0, and hands every
   other ioctl on to the C library. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    if ((request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)
        && isatty(fd)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return real_ioctl(fd, request, arg);
}
