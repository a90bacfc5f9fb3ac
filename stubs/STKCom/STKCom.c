/* Stand-in for STKCom.dll, the driver library of the RF USB stick, as far as this build's jobs reach it: STK_Init
   and STK_Exit, which 020's STKCom2Dll calls when it is created and cleaned up (015 dalbevio52 creates one also for
   its serial and USB jobs). There is no stick here; the radio functions come with the RF stick stand-in. gcc builds
   it into libSTKCom.so beside STKCom2.dll, where Mono finds it for DllImport("STKCom.dll"). */
#include <stdint.h>

uint32_t STK_Init(int hWnd, const char *szFileName)
{
    return 0;
}

uint32_t STK_Exit(void)
{
    return 0;
}
