/* Stand-in for the modem-control lines of a serial port, for a pseudo-terminal, which has none.
   Mono's SerialPort sets DTR and RTS through TIOCMGET/TIOCMSET when it opens a port, and a
   pseudo-terminal refuses both (ENOTTY), so the port never opens. Loaded with LD_PRELOAD into the
   TalleVik tests (TalleVik.Tests.csproj), it keeps the line bits that a refused call would set and
   gives them back; every other call goes to the C library unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

static int lines = TIOCM_CTS | TIOCM_DSR | TIOCM_CD;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    int *arg, r;
    va_start(ap, request);
    arg = va_arg(ap, int *);
    va_end(ap);
    if (!real)
        real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    r = real(fd, request, arg);
    if (r != -1 || errno != ENOTTY || !arg)
        return r;
    switch (request) {
    case TIOCMGET: *arg = lines; return 0;
    case TIOCMSET: lines = *arg; return 0;
    }
    return r;
}
