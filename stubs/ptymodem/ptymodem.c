/*
 * ptymodem: lets a serial pseudo-terminal take the modem-line calls.
 *
 * A stand-in for the serial port hardware this machine lacks. Mono's SerialPort sets the
 * DTR and RTS lines on every open; a pseudo-terminal (socat pty) has no modem lines and
 * refuses those ioctl calls (ENOTTY), so the port cannot be opened. Loaded with
 * LD_PRELOAD, this library answers TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC on a
 * pseudo-terminal as a port whose lines read low and take any setting; every other call
 * goes through unchanged.
 *
 * Build: gcc -shared -fPIC -o libptymodem.so ptymodem.c -ldl
 * Use:   LD_PRELOAD=/path/to/libptymodem.so mono ...
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = 0;
        errno = 0;
        return 0;
    }
    return result;
}
