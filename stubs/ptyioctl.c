/* Stand-in for a serial line's modem-control lines on a pseudo-terminal, loaded with LD_PRELOAD.
 * Mono's SerialPort sets DTR and RTS with TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC when it opens a
 * port, and a pseudo-terminal refuses them with ENOTTY. Those four requests succeed here where the
 * kernel says ENOTTY; every other call is handed on unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *argp = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, argp);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)argp = 0;
        return 0;
    }
    return result;
}
