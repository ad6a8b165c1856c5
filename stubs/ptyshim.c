/* Stand-in for a real serial port's modem lines, for the virtual serial line (a pty pair made by socat).
 * Mono's SerialPort reads and sets the modem lines with ioctl TIOCMGET and TIOCMSET, which a pty refuses
 * with ENOTTY. Loaded into mono through LD_PRELOAD, this answers those two from one stored value. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int modem_lines;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    int *arg = va_arg(args, int *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY) {
        if (request == TIOCMGET) {
            *arg = modem_lines;
            return 0;
        }
        if (request == TIOCMSET) {
            modem_lines = *arg;
            return 0;
        }
    }
    return result;
}
