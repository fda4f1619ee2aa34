/* Stand-in for a real serial port's modem-control lines: an LD_PRELOAD shim that lets Mono's
   SerialPort open a pseudo-terminal. Mono sets DTR/RTS (TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC) and
   serial-driver options when it opens a port; a pty answers those with ENOTTY/EINVAL. Here such
   calls succeed and do nothing, every other ioctl goes to libc unchanged.
   Build: gcc -shared -fPIC -O2 -o ptyshim.so ptyshim.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

int ioctl(int fd, unsigned long req, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...) = 0;
    va_list ap;
    void *arg;
    int rc;

    va_start(ap, req);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, req, arg);
    if (rc == -1 && (errno == ENOTTY || errno == EINVAL || errno == EIO) &&
        (req == TIOCMGET || req == TIOCMSET || req == TIOCMBIS || req == TIOCMBIC ||
         req == TIOCGSERIAL || req == TIOCSSERIAL || req == TIOCMIWAIT || req == TIOCGICOUNT))
    {
        if (req == TIOCMGET && arg)
            *(int *)arg = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR;
        errno = 0;
        return 0;
    }
    return rc;
}
