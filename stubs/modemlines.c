/* Stand-in for a serial port's modem lines (DTR, RTS, CTS, ...) on a pseudo-terminal.
 * A pty has no modem lines: TIOCMGET and TIOCMSET fail with ENOTTY, so Mono's SerialPort.Open,
 * which sets DTR and RTS through them, throws. Preloaded (LD_PRELOAD), this library answers
 * TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC from a bit set kept per file descriptor wherever
 * the real ioctl fails with ENOTTY or EINVAL, and passes every other call on. The reader at the
 * far end is powered through RTS and raises CTS (power good) while it has power: TIOCMGET reports
 * CTS set exactly while the stored RTS bit is set, never from the stored bits. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static unsigned int lines[1024];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int rc = real_ioctl(fd, request, arg);
    if (rc != -1 || (errno != ENOTTY && errno != EINVAL) || fd < 0 || fd >= 1024)
        return rc;
    unsigned int *bits = arg;
    switch (request) {
    case TIOCMGET: *bits = (lines[fd] & ~TIOCM_CTS) | (lines[fd] & TIOCM_RTS ? TIOCM_CTS : 0); return 0;
    case TIOCMSET: lines[fd] = *bits; return 0;
    case TIOCMBIS: lines[fd] |= *bits; return 0;
    case TIOCMBIC: lines[fd] &= ~*bits; return 0;
    }
    return rc;
}
