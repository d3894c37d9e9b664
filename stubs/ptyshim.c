/*
 * Stands in for the modem-control lines of a real serial port (an FTDI USB radio) where the port is
 * a pseudo-terminal made by socat. Mono's System.IO.Ports.SerialPort reads and sets DTR/RTS with
 * the ioctls TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC, which fail on a pseudo-terminal with ENOTTY, so
 * Open() throws "Inappropriate ioctl for device".
 *
 * Loaded with LD_PRELOAD into the mono process that opens the port. For a descriptor that is a
 * terminal, these four requests keep the line state in a small table per descriptor: SET/BIS/BIC
 * change it and GET returns it, with DSR and CTS always raised (the radio is powered and ready),
 * as a powered FTDI cable reports. Every other call goes to the real ioctl unchanged.
 *
 * Build: gcc -shared -fPIC -O2 -o libptyshim.so ptyshim.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

#define MAX_FDS 1024

static int (*real_ioctl)(int, unsigned long, ...);
static int lines[MAX_FDS];

int ioctl(int fd, unsigned long request, ...)
{
    va_list ap;
    void *arg;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);

    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    if ((request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)
        && fd >= 0 && fd < MAX_FDS) {
        int r = real_ioctl(fd, request, arg);
        if (r == 0 || errno != ENOTTY || !isatty(fd))
            return r;
        if (!arg) {
            errno = EFAULT;
            return -1;
        }
        switch (request) {
        case TIOCMGET:
            *(int *)arg = lines[fd] | TIOCM_DSR | TIOCM_CTS;
            break;
        case TIOCMSET:
            lines[fd] = *(int *)arg;
            break;
        case TIOCMBIS:
            lines[fd] |= *(int *)arg;
            break;
        case TIOCMBIC:
            lines[fd] &= ~*(int *)arg;
            break;
        }
        errno = 0;
        return 0;
    }
    return real_ioctl(fd, request, arg);
}
