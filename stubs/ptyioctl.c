/* Stand-in helper, loaded with LD_PRELOAD into the process that runs OpticsDevice: Mono's
   SerialPort.Open fails on a pseudo-terminal, which answers the modem-line ioctls with ENOTTY.
   Where the real ioctl fails so, TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC succeed instead,
   with TIOCMGET reporting no lines set. Every other request goes to the real ioctl.
   Build: gcc -shared -fPIC -o stubs/ptyioctl.so stubs/ptyioctl.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET
            || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
