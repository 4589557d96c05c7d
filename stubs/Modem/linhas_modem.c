/* Stand-in for a serial port's modem-control lines (DTR, RTS) on a pseudo-terminal, loaded with
   LD_PRELOAD: where ioctl TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC fails with ENOTTY it answers success,
   so Mono's SerialPort opens the pty like a serial port. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long pedido, ...)
{
    static int (*original)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int r;

    va_start(args, pedido);
    arg = va_arg(args, void *);
    va_end(args);
    if (!original) original = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    r = original(fd, pedido, arg);
    if (r == -1 && errno == ENOTTY &&
        (pedido == TIOCMGET || pedido == TIOCMSET || pedido == TIOCMBIS || pedido == TIOCMBIC)) {
        if (pedido == TIOCMGET) *(int *)arg = 0;
        return 0;
    }
    return r;
}
