/*
 * The native part of the serial port's stand-in (stubs/seriale/Seriale.vb has socat make a pty and
 * bridge it to a register stand-in over TCP). Preloaded (LD_PRELOAD) into the test run, it gives
 * the slave side of a pty what Mono's SerialPort needs of a serial port:
 * - The modem-line ioctls (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC), which a pty refuses with
 *   ENOTTY, succeed: the lines set are kept per descriptor and TIOCMGET reads them back.
 * - A poll of one pty for input without time limit, with nothing pending, answers at once that
 *   the pty is readable: Mono's ReadExisting, with ReadTimeout left infinite, then reads 0 bytes
 *   and returns "", as it does on .NET Framework. A poll with a time limit waits as before.
 * Every other descriptor and call goes straight to the C library.
 * Build: gcc -shared -fPIC -o libseriale.so seriale.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <poll.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

static int linee[1024];

/* True for the slave side of a Unix98 pty (device majors 136 to 143). */
static int pty(int fd)
{
    struct stat st;
    return fstat(fd, &st) == 0 && S_ISCHR(st.st_mode) && major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143;
}

int ioctl(int fd, unsigned long richiesta, ...)
{
    static int (*vera)(int, unsigned long, ...);
    va_list argomenti;
    int r, *valore;
    va_start(argomenti, richiesta);
    valore = va_arg(argomenti, int *);
    va_end(argomenti);
    if (!vera) vera = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    r = vera(fd, richiesta, valore);
    if (r != -1 || errno != ENOTTY || fd < 0 || fd >= 1024 || !pty(fd)) return r;
    switch (richiesta) {
    case TIOCMGET: *valore = linee[fd]; return 0;
    case TIOCMSET: linee[fd] = *valore; return 0;
    case TIOCMBIS: linee[fd] |= *valore; return 0;
    case TIOCMBIC: linee[fd] &= ~*valore; return 0;
    }
    return r;
}

int poll(struct pollfd *fds, nfds_t n, int timeout)
{
    static int (*vera)(struct pollfd *, nfds_t, int);
    if (!vera) vera = (int (*)(struct pollfd *, nfds_t, int))dlsym(RTLD_NEXT, "poll");
    if (n == 1 && timeout < 0 && (fds->events & POLLIN) && pty(fds->fd) && vera(fds, 1, 0) == 0) {
        fds->revents = POLLIN;
        return 1;
    }
    return vera(fds, n, timeout);
}
