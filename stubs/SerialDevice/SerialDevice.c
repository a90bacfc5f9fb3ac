/* Stand-in for the modem lines (DTR, RTS, CTS, DSR, CD) of the stand-in serial device. That device is a
   pseudo-terminal pair made with socat, one end linked as "COM<n>" in the working directory, where Mono's
   SerialPort opens the port name that 016 talteria's xcomm gives it; the program on the other end plays the device.
   A pseudo-terminal has no modem lines, and Mono's SerialPort fails to open one when it sets DTR and RTS. Loaded
   with LD_PRELOAD, this library answers the modem-line requests that a terminal refuses from lines it keeps, all
   set at the start, and hands every other request on unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int lines = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;

int ioctl(int fd, unsigned long request, ...)
{
    static int (*next)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    int *arg = va_arg(args, int *);
    va_end(args);

    if (!next) next = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = next(fd, request, arg);
    int modem = request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC;
    if (result == -1 && modem && (errno == ENOTTY || errno == EINVAL) && isatty(fd))
    {
        if (request == TIOCMGET) *arg = lines;
        else if (request == TIOCMSET) lines = *arg;
        else if (request == TIOCMBIS) lines |= *arg;
        else lines &= ~*arg;
        return 0;
    }
    return result;
}
