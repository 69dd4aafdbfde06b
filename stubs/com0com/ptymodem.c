/* Stand-in for com0com's virtual null-modem lines (stubs/com0com): socat's
 * pseudo-terminal pairs carry the bytes but have no modem-control lines, so
 * Mono's SerialPort fails on DTR/RTS (ioctl TIOCMGET/TIOCMSET give ENOTTY).
 * Preloaded into the program, this answers those ioctls on a pseudo-terminal
 * as a null-modem would: the lines set are kept per descriptor and read back. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int lines[4096];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl) real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int rc = real_ioctl(fd, request, arg);
    if (rc == 0 || errno != ENOTTY || fd < 0 || fd >= 4096 || arg == 0) return rc;
    int *value = (int *)arg;
    switch (request) {
    case TIOCMGET: *value = lines[fd] | TIOCM_CTS | TIOCM_DSR | TIOCM_CAR; return 0;
    case TIOCMSET: lines[fd] = *value; return 0;
    case TIOCMBIS: lines[fd] |= *value; return 0;
    case TIOCMBIC: lines[fd] &= ~*value; return 0;
    }
    return rc;
}
