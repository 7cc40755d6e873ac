/* Stands in for the modem lines of a real serial adapter (RS-232 DTR/RTS/CTS/DSR/CD), which a
 * pseudo-terminal does not have. Mono's SerialPort reads and sets them with TIOCMGET/TIOCMSET/
 * TIOCMBIS/TIOCMBIC ioctls while opening and closing a port; on a pty those fail with ENOTTY
 * ("Inappropriate ioctl for device") and Open throws. Loaded with LD_PRELOAD, this wrapper lets
 * those four requests succeed on a pty: the lines set are kept per descriptor and read back, and
 * CTS, DSR and CD read as on. Every other ioctl, and these ones on real serial ports, go to libc.
 * Build: gcc -shared -fPIC -O2 -o stubs/ptyshim/libptyshim.so stubs/ptyshim/ptyshim.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

#define MAX_FDS 1024
static int lines[MAX_FDS];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int rc, *p;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc == 0 || (errno != ENOTTY && errno != EINVAL) || fd < 0 || fd >= MAX_FDS)
        return rc;
    p = (int *)arg;
    switch (request) {
    case TIOCMGET:
        *p = lines[fd] | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
        return 0;
    case TIOCMSET:
        lines[fd] = *p;
        return 0;
    case TIOCMBIS:
        lines[fd] |= *p;
        return 0;
    case TIOCMBIC:
        lines[fd] &= ~*p;
        return 0;
    }
    return rc;
}
