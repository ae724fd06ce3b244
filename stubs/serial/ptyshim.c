/* Stand-in for a real serial port's modem lines (DTR, RTS, ...): loaded with LD_PRELOAD, it
 * answers the modem-line ioctls (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) that a pseudo-terminal
 * refuses, keeping the line bits itself, so that Mono's SerialPort can open the reader stand-in's
 * pty. Every other call, and every call the kernel accepts, passes through unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

#define MAX_FD 1024
static int line_bits[MAX_FD];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int ret;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    ret = real_ioctl(fd, request, arg);
    if (ret == -1 && (errno == ENOTTY || errno == EINVAL) && fd >= 0 && fd < MAX_FD && arg) {
        int *bits = (int *)arg;
        switch (request) {
        case TIOCMGET: *bits = line_bits[fd]; return 0;
        case TIOCMSET: line_bits[fd] = *bits; return 0;
        case TIOCMBIS: line_bits[fd] |= *bits; return 0;
        case TIOCMBIC: line_bits[fd] &= ~*bits; return 0;
        }
    }
    return ret;
}
