/* Stand-in for a serial port's modem lines, which a pseudo terminal lacks: Mono's SerialPort.Open
 * sets DTR and RTS with TIOCMGET/TIOCMSET, which a pty refuses with ENOTTY. Preloaded with
 * LD_PRELOAD, this keeps the lines of such a port itself and passes every other ioctl through. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

#define MAXFD 1024
static int lines[MAXFD];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list ap;
    void *arg;
    int res;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    res = real_ioctl(fd, request, arg);
    if (res == 0 || errno != ENOTTY || fd < 0 || fd >= MAXFD)
        return res;
    switch (request) {
    case TIOCMGET: *(int *)arg = lines[fd]; return 0;
    case TIOCMSET: lines[fd] = *(int *)arg; return 0;
    }
    return res;
}
