/* Stand-in for a serial port's modem lines (DTR, RTS, ...), loaded with LD_PRELOAD.
   A pseudo-terminal refuses TIOCMGET and TIOCMSET, which Mono's SerialPort uses to set
   DtrEnable and RtsEnable; for such a descriptor the bits are kept here instead. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int lines[1024];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    va_start(args, request);
    int *bits = va_arg(args, int *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, bits);
    if (result == -1 && errno == ENOTTY && fd >= 0 && fd < 1024) {
        switch (request) {
        case TIOCMGET: *bits = lines[fd]; return 0;
        case TIOCMSET: lines[fd] = *bits; return 0;
        }
    }
    return result;
}
