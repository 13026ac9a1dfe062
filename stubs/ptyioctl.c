/* Stand-in for a real serial line, used with socat's pseudo-terminals: Mono's SerialPort sets the
 * modem lines (DTR, RTS) and a pseudo-terminal answers those ioctls with ENOTTY, so Open() fails.
 * Preloaded, this answers TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC as done (no lines set) for a
 * descriptor that gives ENOTTY; every other call goes on to the C library as it is. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    void *arg;
    int ret;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    ret = real_ioctl(fd, request, arg);
    if (ret == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return ret;
}
