/* Stand-in for Windows' kernel32 Sleep, which ZalvaTix declares with Lib "kernel32":
   under Mono that name is looked up as libkernel32.so. Sleeps the given milliseconds,
   going on after a signal (such as SIGCHLD) as Windows' Sleep does. */
#include <errno.h>
#include <time.h>

void Sleep(int milliseconds)
{
    struct timespec t = { milliseconds / 1000, (milliseconds % 1000) * 1000000L };
    while (nanosleep(&t, &t) == -1 && errno == EINTR)
        ;
}
