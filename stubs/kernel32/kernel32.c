/* Stand-in for Windows' kernel32.dll on this machine: GetTickCount, the one function that 016 talteria's xcomm
   imports (for xTimer1). Milliseconds since the system started, from the monotonic clock, in 32 bits that wrap
   as the Windows count does. gcc builds it into libkernel32.so beside talteria.dll, where Mono finds it for
   DllImport("kernel32"). */
#include <stdint.h>
#include <time.h>

uint32_t GetTickCount(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (uint32_t)((uint64_t)now.tv_sec * 1000 + now.tv_nsec / 1000000);
}
