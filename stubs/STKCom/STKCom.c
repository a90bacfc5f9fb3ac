/* Stand-in for STKCom.dll, the driver library of the RF USB stick (a CC1101 868 MHz radio behind a USB virtual COM
   port): the STK_* functions that 020's STKCom2Dll calls on the way of 015 dalbevio52 and dalbevio5 (finding and
   opening the stick, its registers and power table, sending a frame and waiting for the answer, receiving, cancelling).
   There is no stick and no radio here: the air is UDP on 127.0.0.1, where the simulated locks (stubs/LockSimulator)
   listen on the port that the setting STKCOM_RADIO_PORT names (47120 when it is not set). Each frame goes out as one
   datagram, the stick's sync word (registers 4 and 5, high byte first) and then the frame (its length byte first);
   like the radio, the stick takes only frames sent on the sync word it is set to. While it receives it tells the air
   so, with a datagram of the sync word alone, and an empty one when it stops. PHY acknowledgements are not simulated.
   gcc builds it into libSTKCom.so beside STKCom2.dll, where Mono finds it for DllImport("STKCom.dll"). */
#include <arpa/inet.h>
#include <netinet/in.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

#define RESULT_CANCELLED 0x20000005u /* what dalbevio52 takes for a cancelled receive */
#define RESULT_TIMEOUT 0x20000006u   /* and for a receive that timed out */
#define RESULT_NO_RADIO 0x20000007u
#define REGISTER_COUNT 47

static uint8_t registers[REGISTER_COUNT];
static uint8_t pa_table[8];
static int radio = -1;
static struct sockaddr_in air;
static pthread_mutex_t receiver = PTHREAD_MUTEX_INITIALIZER;
static volatile int receiving, cancelled;

uint32_t STK_Init(int hWnd, const char *szFileName)
{
    return 0;
}

uint32_t STK_Exit(void)
{
    return 0;
}

/* The CC1101 after a reset: its sync word is D391. */
uint32_t STK_reset(void)
{
    memset(registers, 0, sizeof registers);
    registers[4] = 0xD3;
    registers[5] = 0x91;
    return 0;
}

/* Any port that the caller could open is the stick's: the radio behind it is the UDP air. */
uint32_t STK_OpenVCP(const char *szPortName, uint32_t dwBaudRate, uint8_t Parity, uint8_t ByteSize, uint8_t StopBits)
{
    if (radio < 0)
    {
        const char *port = getenv("STKCOM_RADIO_PORT");
        struct sockaddr_in self = {0};
        self.sin_family = air.sin_family = AF_INET;
        self.sin_addr.s_addr = air.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
        air.sin_port = htons(port ? atoi(port) : 47120);
        radio = socket(AF_INET, SOCK_DGRAM, 0);
        if (radio < 0 || bind(radio, (struct sockaddr *)&self, sizeof self) != 0) return RESULT_NO_RADIO;
    }
    return STK_reset();
}

uint32_t STK_CloseVCP(void)
{
    return 0;
}

uint32_t STK_getRegisterCC1101(uint8_t *bRegAddress, uint8_t *bRegContent)
{
    *bRegContent = *bRegAddress < REGISTER_COUNT ? registers[*bRegAddress] : 0;
    return 0;
}

uint32_t STK_setRegisterCC1101(uint8_t bRegAddress, uint8_t bRegValue)
{
    if (bRegAddress < REGISTER_COUNT) registers[bRegAddress] = bRegValue;
    return 0;
}

uint32_t STK_setAllRegistersCC1101(const uint8_t *pRegisterSet0)
{
    memcpy(registers, pRegisterSet0, REGISTER_COUNT);
    return 0;
}

uint32_t STK_setPATABLECC1101(const uint8_t *pData0, uint16_t wLength)
{
    memcpy(pa_table, pData0, wLength < 8 ? wLength : 8);
    return 0;
}

/* The packet the stick sends next; the probe that finds the stick queues one and resets the stick before it goes. */
uint32_t STK_setNextRFPacket(const uint8_t *pData0, uint16_t wLength)
{
    return wLength > 0 && wLength <= 256 ? 0 : RESULT_NO_RADIO;
}

uint32_t STK_GetAutoSetNextReceive(int *AutoSetNextReceive)
{
    *AutoSetNextReceive = 0;
    return 0;
}

static void transmit(const uint8_t *frame, int length)
{
    uint8_t datagram[2 + 256];
    memcpy(datagram, registers + 4, 2);
    memcpy(datagram + 2, frame, length);
    sendto(radio, datagram, 2 + length, 0, (struct sockaddr *)&air, sizeof air);
}

static int64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

/* Waits for a frame on the stick's sync word; the caller holds the receiver lock. */
static uint32_t receive(uint32_t dwMilliseconds, uint8_t *pRecvData0)
{
    uint8_t datagram[2 + 256];
    int64_t end = now_ms() + dwMilliseconds;
    if (radio < 0) return RESULT_NO_RADIO;
    while (!cancelled)
    {
        struct pollfd wait = {radio, POLLIN, 0};
        if (now_ms() >= end) return RESULT_TIMEOUT;
        if (poll(&wait, 1, 20) <= 0) continue;
        ssize_t length = recv(radio, datagram, sizeof datagram, 0);
        if (length >= 3 && memcmp(datagram, registers + 4, 2) == 0 && datagram[2] + 3 <= length)
        {
            memcpy(pRecvData0, datagram + 2, datagram[2] + 1);
            return 0;
        }
    }
    return RESULT_CANCELLED;
}

uint32_t STK_startReceiveAndWait(uint32_t dwMilliseconds, uint8_t *pRecvData0)
{
    pthread_mutex_lock(&receiver);
    cancelled = 0;
    receiving = 1;
    if (radio >= 0) sendto(radio, registers + 4, 2, 0, (struct sockaddr *)&air, sizeof air);
    uint32_t result = receive(dwMilliseconds, pRecvData0);
    if (radio >= 0) sendto(radio, "", 0, 0, (struct sockaddr *)&air, sizeof air);
    receiving = 0;
    pthread_mutex_unlock(&receiver);
    return result;
}

uint32_t STK_CancelReceive(void)
{
    if (receiving) cancelled = 1;
    return 0;
}

/* Sends the frame (pData0[0] is its length) and waits for the answer; a running receive is cancelled first, as the
   stick cannot send and receive at once. */
uint32_t STK_SetRFPacketAndSendAndWait(const uint8_t *pData0, uint16_t wLength, uint32_t dwMilliseconds, uint8_t *pRecvData0,
                                       int WaitForPhyAck, int SetNextReceiveOk)
{
    STK_CancelReceive();
    pthread_mutex_lock(&receiver);
    cancelled = 0;
    uint32_t result = RESULT_NO_RADIO;
    if (radio >= 0 && wLength <= 256)
    {
        transmit(pData0, wLength);
        result = receive(dwMilliseconds, pRecvData0);
    }
    pthread_mutex_unlock(&receiver);
    return result;
}
