/* Stand-in help for tests and tries only, never for a real serial port: an LD_PRELOAD library.
 * Mono's SerialPort.Open reads and sets the modem lines (TIOCMGET, TIOCMSET); on a pseudo-terminal,
 * which the C51 stand-in sits behind, the kernel answers those with ENOTTY and Mono gives up with
 * "Inappropriate ioctl for device". Here those two succeed on a terminal (TIOCMGET gives 0: no
 * lines up); every other call goes to the real ioctl unchanged.
 * Built by stubs/with-ptyfix: gcc -shared -fPIC -o ptyfix.so ptyfix.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int result;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET) && isatty(fd)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
