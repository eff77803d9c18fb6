/*
 * Stand-in for the modem-control lines of a serial port, on a pseudo-terminal (the socat pair
 * that stands in for a serial line). A pseudo-terminal refuses TIOCMBIS, TIOCMBIC, TIOCMSET and
 * TIOCMGET ("Inappropriate ioctl for device"), which Mono's SerialPort.Open uses to set DTR and
 * RTS. Loaded with LD_PRELOAD, this library answers those four on any terminal that refuses them
 * by keeping the line bits itself, one set per file descriptor; every other call is the real one.
 * Build: gcc -shared -fPIC -o libptyioctl.so ptyioctl.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int lines[4096];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int rc;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc == 0 || (errno != ENOTTY && errno != EINVAL) || fd < 0 || fd >= 4096 || !isatty(fd))
        return rc;
    switch (request) {
    case TIOCMGET: *(int *)arg = lines[fd]; break;
    case TIOCMSET: lines[fd] = *(int *)arg; break;
    case TIOCMBIS: lines[fd] |= *(int *)arg; break;
    case TIOCMBIC: lines[fd] &= ~*(int *)arg; break;
    default: return rc;
    }
    errno = 0;
    return 0;
}
