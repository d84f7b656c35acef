/* Stand-in for the modem-control lines (DTR, RTS, CTS, DSR, CD) of a serial port, which a Linux
   pseudo-terminal lacks: the pty pair made by socat stands in for the serial cable's data lines.
   Mono 6.8's SerialPort.Open sets DTR and RTS and fails on a terminal that refuses TIOCMGET and
   TIOCMSET (Linux answers ENOTTY since 5.13; mono/mono#21203). Preloaded (LD_PRELOAD) into the
   server, this answers those requests on such a terminal as a null-modem cable would: the lines
   it sets are kept, and CTS, DSR and CD read as on. Every other request goes to the C library. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int lines = TIOCM_CTS | TIOCM_DSR | TIOCM_CAR;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    int *arg = va_arg(args, int *);
    va_end(args);
    if (!real) real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int ret = real(fd, request, arg);
    if (ret == -1 && errno == ENOTTY && isatty(fd)) {
        switch (request) {
        case TIOCMGET: *arg = lines; return 0;
        case TIOCMSET: lines = *arg; return 0;
        case TIOCMBIS: lines |= *arg; return 0;
        case TIOCMBIC: lines &= ~*arg; return 0;
        }
        errno = ENOTTY;
    }
    return ret;
}
