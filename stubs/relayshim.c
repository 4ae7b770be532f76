/*
 * Part of the USB relay stand-in (see relay.sh). Preloaded into the program (LD_PRELOAD), it lets
 * the modem-line ioctls that Mono's SerialPort.Open makes succeed on the stand-in's
 * pseudo-terminal, which refuses them ("Inappropriate ioctl for device"). Every other call, and
 * these calls on a real serial port, go to the C library unchanged.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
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
            memset(arg, 0, sizeof(int));
        return 0;
    }
    return result;
}
