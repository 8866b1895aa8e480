/*
 * Stand-in for the card's driver libraries (USB5631.DLL and USB5631E.DLL), which need the card,
 * a device this machine lacks. Written from the bindings in src/ alone: it exports the functions
 * they declare, with their signatures and struct layouts, and computes its answers from the calls
 * it gets. No device is reached and no socket is opened.
 *
 * Built once per library: -DPFX=USB5631 for the USB card, -DPFX=USB5631E -DETHERNET for the
 * Ethernet card (see stubs.targets). A card's stored state lasts for the process.
 */
#define _GNU_SOURCE
#include <arpa/inet.h>
#include <fcntl.h>
#include <math.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

#define JOIN2(a, b) a##_##b
#define JOIN(a, b) JOIN2(a, b)
#define API(type, name) __attribute__((visibility("default"))) type JOIN(PFX, name)

typedef uint32_t U32;
typedef int BOOL;
#define TRUE 1
#define FALSE 0

#ifdef ETHERNET
typedef double TRIG_LEVEL;
#else
typedef float TRIG_LEVEL;
#endif

/* Struct layouts, field for field as the C# structs of the binding. */
typedef struct { U32 nChannel, nSampleGain, nRefGround, nReserved[3]; } AI_CH_PARAM;
typedef struct {
    U32 nSampChanCount;
    AI_CH_PARAM CHParam[32];
    U32 nChanScanMode, nGroupLoops, nGroupInterval, nSampleSignal, nSampleRange, nSampleMode, nSampsPerChan;
    double fSampleRate;
    U32 nClockSource, bClockOutput, nReserved0, nReserved1;
    U32 bDTriggerEn, nDTriggerDir, nDTrigChannel, bATriggerEn, nATriggerDir;
    TRIG_LEVEL fTriggerLevel;
    U32 nTriggerSens, nDelaySamps, nReserved2[6];
} AI_PARAM;
typedef struct { U32 bChannelEn, nSampleRange, nReserved[4]; } AO_CH_PARAM;
typedef struct {
    AO_CH_PARAM CHParam[2];
    U32 nSampleMode, nSampsPerChan;
    double fSampleRate;
    U32 nClockSource, bClockOutput, bRegenModeEn, nReserved0;
    U32 bDTriggerEn, nDTriggerDir, nDTrigChannel, bATriggerEn, nATriggerDir;
    TRIG_LEVEL fTriggerLevel;
    U32 nTriggerSens, nDelaySamps, nReserved1[5];
} AO_PARAM;
/* AI_MAIN_INFO has 15 uints, AO_MAIN_INFO 14: only the first ten are written. */
typedef struct {
    U32 nChannelCount, nSampRangeCount, nSampGainCount, nCouplingCount, nImpedanceCount, nDepthOfMemory;
    U32 nSampResolution, nSampCodeCount, nTrigLvlResolution, nTrigLvlCodeCount;
} MAIN_INFO;
typedef struct { double fMaxRate, fMinRate, fTimerBase; U32 nDivideMode, nRateType, nReserved[2]; } RATE_INFO;
/* The AI and AO status share their first 72 bytes, the part written here. */
typedef struct {
    U32 bTaskDone, bTriggered, nTaskState, nAvailSampsPerChan, nMaxAvailSampsPerChan, nBufSampsPerChan;
    int64_t nSampsPerChanAcquired;
    U32 nFlowCnt[2], nInitTaskCnt, nReleaseTaskCnt, nStartTaskCnt, nStopTaskCnt, nTransRate, nReserved[3];
} STATUS;
typedef struct { U32 nSampleGain, nReserved0; double fAmpFactor; char strDesc[16]; U32 nReserved[4]; } GAIN_INFO;
typedef struct {
    U32 nSampleRange, nReserved0;
    double fMaxVolt, fMinVolt, fAmplitude, fHalfOfAmp, fCodeWidth, fOffsetVolt, fOffsetCode;
    char strDesc[16];
    U32 nPolarity, nCodeCount;
    int32_t nMaxCode, nMinCode;
    U32 nReserved[4];
} RANGE_INFO;
typedef struct { U32 nGateMode, nInitValue, nReserved[4]; } CTR_PARAM;
typedef struct { U32 nFunction[8], nDIODir[8], nDIOVal[8]; } PORT_CH_PARAM;
typedef struct { PORT_CH_PARAM CHParam[2]; } PORT_PARAM;
typedef struct { char strIP[16], strSubnetMask[16], strGateway[16], strMAC[20]; } NET_INFO_A;
typedef struct { char strIP[16], strSubnetMask[16], strGateway[16], strMAC[21]; } NET_INFO_W;

/* The card's ranges, in the order of the binding's SAMPRANGE constants. */
static const double AI_RANGES[5][2] = {{-10, 10}, {-5, 5}, {-2.5, 2.5}, {0, 10}, {0, 5}};
static const double AO_RANGES[6][2] = {{0, 5}, {0, 10}, {-5, 5}, {-10, 10}, {-2.5, 2.5}, {-2.5, 7.5}};
static const double SIGNALS[4] = {0, 0, 2.5, 5}; /* AI (nothing wired), 0 V, 2.5 V, 5 V */
static const char *UNIT_NAMES[7] = {"ns", "us", "ms", "s", "m", "h", "d"};
static const double UNIT_NS[7] = {1, 1e3, 1e6, 1e9, 60e9, 3600e9, 86400e9};
#define AI_MAX_RATE 250000.0
#define AO_MAX_RATE 500000.0
#define MIN_RATE 1.0
#define BUFFER_DEPTH 65536

typedef struct {
    U32 inited, started, triggered, finite, wanted; /* wanted: samples a channel of a finite AI task */
    int64_t done;                  /* samples a channel delivered (AI) or put out (AO) */
    U32 nInit, nStart, nStop, nRelease;
} TASK;

typedef struct {
    U32 addr, physIdx, userPID, calEnabled;
    NET_INFO_W net;
    PORT_PARAM portCfg, portSaved;
    U32 hasPortSaved, level[2][8];
    AI_PARAM aiParam, aiSaved;
    U32 hasAiSaved;
    TASK ai;
    AO_PARAM aoParam, aoSaved;
    U32 hasAoSaved, aoRange[2];
    TASK ao;
    double aoOut[2], aoPending[2];
    U32 aoQueued; /* samples a channel written and not yet put out */
    U32 ctrOn[2], ctr[2];
    uint16_t calOffset[2][6], calGain[2][6];
} CARD;

typedef struct { CARD *card; } HANDLE;

static CARD *cards[16];

static CARD *card_at(U32 addr)
{
    for (int i = 0; i < 16; i++) {
        if (!cards[i]) {
            cards[i] = calloc(1, sizeof(CARD));
            cards[i]->addr = addr;
            cards[i]->aoRange[0] = cards[i]->aoRange[1] = 3; /* +/-10 V */
            return cards[i];
        }
        if (cards[i]->addr == addr)
            return cards[i];
    }
    return NULL;
}

static void *open_handle(CARD *card)
{
    if (!card)
        return NULL;
    HANDLE *h = malloc(sizeof(HANDLE));
    h->card = card;
    return h;
}

#define CARD_OF(h) (((HANDLE *)(h))->card)

static void fill_range(RANGE_INFO *r, U32 range, const double lim[2])
{
    memset(r, 0, sizeof(*r));
    r->nSampleRange = range;
    r->fMinVolt = lim[0];
    r->fMaxVolt = lim[1];
    r->fAmplitude = lim[1] - lim[0];
    r->fHalfOfAmp = r->fAmplitude / 2;
    r->fCodeWidth = r->fAmplitude / 65536;
    snprintf(r->strDesc, sizeof(r->strDesc), "%gV~%gV", lim[0], lim[1]);
    r->nPolarity = lim[0] < 0 ? 0 : 1;
    r->nCodeCount = 65536;
    r->nMaxCode = 65535;
    r->nMinCode = 0;
}

static int32_t to_code(const RANGE_INFO *r, double volt)
{
    double code = round((volt - r->fMinVolt) / r->fCodeWidth);
    return code < r->nMinCode ? r->nMinCode : code > r->nMaxCode ? r->nMaxCode : (int32_t)code;
}

static double to_volt(const RANGE_INFO *r, int32_t code) { return r->fMinVolt + code * r->fCodeWidth; }

static void fill_main(MAIN_INFO *m, U32 channels, U32 ranges, U32 gains, U32 depth)
{
    memset(m, 0, sizeof(*m));
    m->nChannelCount = channels;
    m->nSampRangeCount = ranges;
    m->nSampGainCount = gains;
    m->nDepthOfMemory = depth;
    m->nSampResolution = 16;
    m->nSampCodeCount = 65536;
}

static void fill_rate(RATE_INFO *r, double max)
{
    memset(r, 0, sizeof(*r));
    r->fMaxRate = max;
    r->fMinRate = MIN_RATE;
    r->fTimerBase = 1e-6;
}

static void fill_status(STATUS *s, const TASK *t, U32 avail)
{
    memset(s, 0, sizeof(*s));
    s->bTaskDone = t->finite && t->triggered;
    s->bTriggered = t->triggered;
    s->nTaskState = t->started;
    s->nAvailSampsPerChan = avail;
    s->nSampsPerChanAcquired = t->done;
    s->nInitTaskCnt = t->nInit;
    s->nReleaseTaskCnt = t->nRelease;
    s->nStartTaskCnt = t->nStart;
    s->nStopTaskCnt = t->nStop;
}

static BOOL valid_timing(U32 mode, U32 clock, double rate, double maxRate, U32 samps)
{
    return (mode == 0 || mode == 2 || mode == 3) && clock <= 8 && rate >= MIN_RATE && rate <= maxRate &&
           !(mode == 2 && samps == 0);
}

static void init_task(TASK *t)
{
    t->inited = 1;
    t->started = t->triggered = 0;
    t->done = 0;
    t->nInit++;
}

/* A task is triggered at start, unless a digital or analog trigger is enabled: then on SendSoftTrig. */
static void start_task(TASK *t, U32 trigEn, U32 mode, U32 samps)
{
    t->started = 1;
    t->triggered = !trigEn;
    t->finite = mode == 2;
    t->wanted = samps;
    t->done = 0;
    t->nStart++;
}

static BOOL soft_trig(TASK *t)
{
    if (!t->started)
        return FALSE;
    t->triggered = 1;
    return TRUE;
}

static BOOL stop_task(TASK *t)
{
    t->started = 0;
    t->nStop++;
    return TRUE;
}

static BOOL release_task(TASK *t)
{
    t->inited = t->started = 0;
    t->nRelease++;
    return TRUE;
}

static double now_ns(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1e9 + ts.tv_nsec;
}

/* Waits up to fTimeout seconds for the task to be triggered (by SendSoftTrig from another thread). */
static BOOL wait_triggered(const volatile TASK *t, double fTimeout)
{
    double end = now_ns() + fTimeout * 1e9;
    while (!t->triggered && now_ns() < end)
        usleep(1000);
    return t->triggered;
}

static BOOL wait_done(const TASK *t, double fTimeout) { return t->started && t->finite && wait_triggered(t, fTimeout); }

/* ---------------------------------------------------------------- device */
#ifdef ETHERNET
static BOOL parse_ip(const char *s, U32 *addr)
{
    struct in_addr a;
    if (!s || inet_pton(AF_INET, s, &a) != 1)
        return FALSE;
    *addr = ntohl(a.s_addr);
    return TRUE;
}

static void *create(const char *ip)
{
    U32 addr;
    if (!parse_ip(ip, &addr))
        return NULL;
    CARD *card = card_at(addr);
    if (card && !card->net.strIP[0]) { /* opened for the first time */
        NET_INFO_W *n = &card->net;
        snprintf(n->strIP, 16, "%u.%u.%u.%u", addr >> 24, addr >> 16 & 255, addr >> 8 & 255, addr & 255);
        strcpy(n->strSubnetMask, "255.255.255.0");
        snprintf(n->strGateway, 16, "%u.%u.%u.1", addr >> 24, addr >> 16 & 255, addr >> 8 & 255);
        snprintf(n->strMAC, 20, "02-00-%02X-%02X-%02X-%02X", addr >> 24, addr >> 16 & 255, addr >> 8 & 255, addr & 255);
    }
    return open_handle(card);
}

API(void *, DEV_CreateA)(const char *strIPAddr, int nSendTimeout, int nRecvTimeout) { return create(strIPAddr); }

/* The wide call gets UTF-16; an address is plain ASCII, so anything else or longer is no card. */
API(void *, DEV_CreateW)(const uint16_t *strIPAddr, int nSendTimeout, int nRecvTimeout)
{
    char ip[16] = {0};
    for (size_t i = 0; strIPAddr && strIPAddr[i]; i++) {
        if (i == sizeof(ip) - 1 || strIPAddr[i] > 127)
            return NULL;
        ip[i] = (char)strIPAddr[i];
    }
    return create(ip);
}

static void get_net(void *hDevice, char *ip, char *mask, char *gw, char *mac, size_t macSize)
{
    NET_INFO_W *n = &CARD_OF(hDevice)->net;
    memcpy(ip, n->strIP, 16);
    memcpy(mask, n->strSubnetMask, 16);
    memcpy(gw, n->strGateway, 16);
    memcpy(mac, n->strMAC, macSize);
    mac[macSize - 1] = 0;
}

static BOOL set_net(void *hDevice, const char *ip, const char *mask, const char *gw, const char *mac, size_t macSize)
{
    char s[3][17] = {{0}};
    U32 addr, other;
    memcpy(s[0], ip, 16);
    memcpy(s[1], mask, 16);
    memcpy(s[2], gw, 16);
    if (!parse_ip(s[0], &addr) || !parse_ip(s[1], &other) || !parse_ip(s[2], &other))
        return FALSE;
    CARD *card = CARD_OF(hDevice);
    card->addr = addr;
    memcpy(card->net.strIP, s[0], 16);
    memcpy(card->net.strSubnetMask, s[1], 16);
    memcpy(card->net.strGateway, s[2], 16);
    memset(card->net.strMAC, 0, sizeof(card->net.strMAC));
    memcpy(card->net.strMAC, mac, macSize - 1);
    return TRUE;
}

API(BOOL, GetNetCfgA)(void *h, NET_INFO_A *p) { get_net(h, p->strIP, p->strSubnetMask, p->strGateway, p->strMAC, 20); return TRUE; }
API(BOOL, GetNetCfgW)(void *h, NET_INFO_W *p) { get_net(h, p->strIP, p->strSubnetMask, p->strGateway, p->strMAC, 21); return TRUE; }
API(BOOL, SetNetCfgA)(void *h, NET_INFO_A *p) { return set_net(h, p->strIP, p->strSubnetMask, p->strGateway, p->strMAC, 20); }
API(BOOL, SetNetCfgW)(void *h, NET_INFO_W *p) { return set_net(h, p->strIP, p->strSubnetMask, p->strGateway, p->strMAC, 21); }

API(BOOL, AI_SelfCal)(void *hDevice) { return !CARD_OF(hDevice)->ai.started; }
#else
/* The one USB card: logical index 0, physical index as DEV_SetPhysIdx left it. */
API(U32, DEV_GetCount)(void) { return 1; }

API(void *, DEV_Create)(U32 nDeviceIdx, BOOL bUsePhysIdx)
{
    CARD *card = card_at(0);
    return nDeviceIdx == (bUsePhysIdx ? card->physIdx : 0) ? open_handle(card) : NULL;
}

API(BOOL, DEV_GetCurrentIdx)(void *hDevice, U32 *pLgcIdx, U32 *pPhysIdx)
{
    *pLgcIdx = 0;
    *pPhysIdx = CARD_OF(hDevice)->physIdx;
    return TRUE;
}

API(BOOL, DEV_GetSpeed)(void *hDevice, U32 *pSpeed)
{
    *pSpeed = 2; /* USB 2.0 high speed */
    return TRUE;
}
#endif

API(BOOL, DEV_Release)(void *hDevice)
{
    CARD *card = CARD_OF(hDevice);
    card->ai.inited = card->ai.started = card->ao.inited = card->ao.started = 0;
    card->ctrOn[0] = card->ctrOn[1] = 0;
    free(hDevice);
    return TRUE;
}

API(BOOL, DEV_GetPhysIdx)(void *hDevice, U32 *pPhysIdx) { *pPhysIdx = CARD_OF(hDevice)->physIdx; return TRUE; }
API(BOOL, DEV_SetPhysIdx)(void *hDevice, U32 nPhysIdx) { CARD_OF(hDevice)->physIdx = nPhysIdx; return TRUE; }
API(BOOL, DEV_GetUserPID)(void *hDevice, U32 *pUserPID) { *pUserPID = CARD_OF(hDevice)->userPID; return TRUE; }
API(BOOL, DEV_SetUserPID)(void *hDevice, U32 nUserPID) { CARD_OF(hDevice)->userPID = nUserPID; return TRUE; }

API(BOOL, DEV_GetVersion)(void *hDevice, U32 *pDllVer, U32 *pDriverVer, U32 *pFirmwareVer)
{
    *pDllVer = 0x0100;
    *pDriverVer = 0x0100;
    *pFirmwareVer = 0x0100;
    return TRUE;
}

API(BOOL, DEV_GetSerialNum)(void *hDevice, U32 *pSerialNum)
{
    *pSerialNum = 56310000u + CARD_OF(hDevice)->addr;
    return TRUE;
}

/* ---------------------------------------------------------------- ports and digital I/O */
static void port_defaults(PORT_PARAM *p) { memset(p, 0, sizeof(*p)); } /* DIO, DI, 0 */

API(BOOL, Port_ResetParam)(void *hDevice, PORT_PARAM *p) { port_defaults(p); return TRUE; }

API(BOOL, Port_Config)(void *hDevice, PORT_PARAM *p)
{
    CARD *card = CARD_OF(hDevice);
    card->portCfg = *p;
    for (int port = 0; port < 2; port++)
        for (int line = 0; line < 8; line++)
            if (p->CHParam[port].nDIODir[line])
                card->level[port][line] = p->CHParam[port].nDIOVal[line] != 0;
    return TRUE;
}

API(BOOL, Port_SaveParam)(void *hDevice, PORT_PARAM *p)
{
    CARD_OF(hDevice)->portSaved = *p;
    CARD_OF(hDevice)->hasPortSaved = 1;
    return TRUE;
}

API(BOOL, Port_LoadParam)(void *hDevice, PORT_PARAM *p)
{
    if (CARD_OF(hDevice)->hasPortSaved)
        *p = CARD_OF(hDevice)->portSaved;
    else
        port_defaults(p);
    return TRUE;
}

static BOOL is_output(CARD *card, U32 port, U32 line) { return card->portCfg.CHParam[port].nDIODir[line] != 0; }

/* A line's level: a DO line what was written, a DI line 0 (nothing is wired). */
static U32 level(CARD *card, U32 port, U32 line) { return is_output(card, port, line) && card->level[port][line]; }

API(BOOL, DIO_WriteLine)(void *hDevice, U32 nPort, U32 nLine, U32 bLineData)
{
    CARD *card = CARD_OF(hDevice);
    if (nPort >= 2 || nLine >= 8 || !is_output(card, nPort, nLine))
        return FALSE;
    card->level[nPort][nLine] = bLineData != 0;
    return TRUE;
}

API(BOOL, DIO_ReadLine)(void *hDevice, U32 nPort, U32 nLine, U32 *pLineData)
{
    if (nPort >= 2 || nLine >= 8)
        return FALSE;
    *pLineData = level(CARD_OF(hDevice), nPort, nLine);
    return TRUE;
}

/* Port and lines writes set the port's DO lines and leave its DI lines alone. */
API(BOOL, DIO_WriteLines)(void *hDevice, U32 nPort, const U32 *bLineDataArray)
{
    if (nPort >= 2)
        return FALSE;
    for (U32 line = 0; line < 8; line++)
        if (is_output(CARD_OF(hDevice), nPort, line))
            CARD_OF(hDevice)->level[nPort][line] = bLineDataArray[line] != 0;
    return TRUE;
}

API(BOOL, DIO_ReadLines)(void *hDevice, U32 nPort, U32 *bLineDataArray)
{
    if (nPort >= 2)
        return FALSE;
    for (U32 line = 0; line < 8; line++)
        bLineDataArray[line] = level(CARD_OF(hDevice), nPort, line);
    return TRUE;
}

API(BOOL, DIO_WritePort)(void *hDevice, U32 nPort, U32 nPortData)
{
    U32 lines[8];
    for (int line = 0; line < 8; line++)
        lines[line] = nPortData >> line & 1;
    return JOIN(PFX, DIO_WriteLines)(hDevice, nPort, lines);
}

API(BOOL, DIO_ReadPort)(void *hDevice, U32 nPort, U32 *pPortData)
{
    U32 lines[8];
    if (!JOIN(PFX, DIO_ReadLines)(hDevice, nPort, lines))
        return FALSE;
    *pPortData = 0;
    for (int line = 0; line < 8; line++)
        *pPortData |= lines[line] << line;
    return TRUE;
}

/* ---------------------------------------------------------------- analog input */
API(BOOL, AI_GetMainInfo)(void *hDevice, MAIN_INFO *p) { fill_main(p, 32, 5, 4, 0); return TRUE; }
API(BOOL, AI_GetRateInfo)(void *hDevice, RATE_INFO *p) { fill_rate(p, AI_MAX_RATE); return TRUE; }

API(BOOL, AI_GetVoltRangeInfo)(void *hDevice, U32 nChannel, U32 nSampleRange, RANGE_INFO *p)
{
    if (nChannel >= 32 || nSampleRange >= 5)
        return FALSE;
    fill_range(p, nSampleRange, AI_RANGES[nSampleRange]);
    return TRUE;
}

API(BOOL, AI_GetVoltGainInfo)(void *hDevice, U32 nChannel, U32 nSampleGain, GAIN_INFO *p)
{
    if (nChannel >= 32 || nSampleGain >= 4)
        return FALSE;
    memset(p, 0, sizeof(*p));
    p->nSampleGain = nSampleGain;
    p->fAmpFactor = 1 << nSampleGain;
    snprintf(p->strDesc, sizeof(p->strDesc), "x%d", 1 << nSampleGain);
    return TRUE;
}

API(BOOL, AI_VerifyParam)(void *hDevice, AI_PARAM *p)
{
    if (p->nSampChanCount == 0 || p->nSampChanCount > 32 || p->nSampleRange >= 5 || p->nSampleSignal > 5)
        return FALSE;
    for (U32 i = 0; i < p->nSampChanCount; i++)
        if (p->CHParam[i].nChannel >= 32 || p->CHParam[i].nSampleGain >= 4)
            return FALSE;
    return valid_timing(p->nSampleMode, p->nClockSource, p->fSampleRate, AI_MAX_RATE, p->nSampsPerChan);
}

API(BOOL, AI_ResetParam)(void *hDevice, AI_PARAM *p)
{
    memset(p, 0, sizeof(*p));
    p->nSampChanCount = 1;
    for (U32 i = 0; i < 32; i++)
        p->CHParam[i].nChannel = i;
    p->nSampleMode = 3;
    p->nSampsPerChan = 1024;
    p->fSampleRate = 10000;
    return TRUE;
}

API(BOOL, AI_SaveParam)(void *hDevice, AI_PARAM *p)
{
    CARD_OF(hDevice)->aiSaved = *p;
    CARD_OF(hDevice)->hasAiSaved = 1;
    return TRUE;
}

API(BOOL, AI_LoadParam)(void *hDevice, AI_PARAM *p)
{
    if (CARD_OF(hDevice)->hasAiSaved)
        *p = CARD_OF(hDevice)->aiSaved;
    else
        JOIN(PFX, AI_ResetParam)(hDevice, p);
    return TRUE;
}

API(BOOL, AI_InitTask)(void *hDevice, AI_PARAM *p, void *pSampEvent)
{
    CARD *card = CARD_OF(hDevice);
    if (!JOIN(PFX, AI_VerifyParam)(hDevice, p))
        return FALSE;
    card->aiParam = *p;
    init_task(&card->ai);
    return TRUE;
}

API(BOOL, AI_StartTask)(void *hDevice)
{
    CARD *card = CARD_OF(hDevice);
    if (!card->ai.inited)
        return FALSE;
    start_task(&card->ai, card->aiParam.bDTriggerEn || card->aiParam.bATriggerEn, card->aiParam.nSampleMode,
               card->aiParam.nSampsPerChan);
    return TRUE;
}

API(BOOL, AI_SendSoftTrig)(void *hDevice) { return soft_trig(&CARD_OF(hDevice)->ai); }

static U32 ai_avail(const TASK *t)
{
    if (!t->started || !t->triggered)
        return 0;
    return t->finite ? t->wanted - (U32)t->done : BUFFER_DEPTH;
}

API(BOOL, AI_GetStatus)(void *hDevice, STATUS *p)
{
    TASK *t = &CARD_OF(hDevice)->ai;
    fill_status(p, t, ai_avail(t));
    if (t->finite && t->triggered)
        p->nSampsPerChanAcquired = t->wanted;
    return TRUE;
}

API(BOOL, AI_WaitUntilTaskDone)(void *hDevice, double fTimeout) { return wait_done(&CARD_OF(hDevice)->ai, fTimeout); }

/* The signal each channel samples now: the selected one, clipped to the task's range. */
static int32_t ai_code(CARD *card, RANGE_INFO *r)
{
    U32 signal = card->aiParam.nSampleSignal;
    fill_range(r, card->aiParam.nSampleRange, AI_RANGES[card->aiParam.nSampleRange]);
    return to_code(r, signal >= 4 ? card->aoOut[signal - 4] : SIGNALS[signal]);
}

/* Reads channel by channel; fills at most what the task holds, FALSE when that is fewer than asked. */
static BOOL ai_read(void *hDevice, double *volts, uint16_t *codes, U32 n, U32 *pRead, U32 *pAvail, double fTimeout)
{
    CARD *card = CARD_OF(hDevice);
    RANGE_INFO r;
    if (!card->ai.started)
        return FALSE;
    wait_triggered(&card->ai, fTimeout);
    U32 avail = ai_avail(&card->ai), count = n < avail ? n : avail, chans = card->aiParam.nSampChanCount;
    int32_t code = ai_code(card, &r);
    for (U32 i = 0; i < count * chans; i++) {
        if (volts)
            volts[i] = to_volt(&r, code);
        else
            codes[i] = (uint16_t)code;
    }
    card->ai.done += count;
    *pRead = count;
    *pAvail = ai_avail(&card->ai);
    return count == n;
}

API(BOOL, AI_ReadAnalog)(void *hDevice, double *fAnlgArray, U32 nReadSampsPerChan, U32 *pSampsPerChanRead,
                         U32 *pAvailSampsPerChan, double fTimeout)
{
    return ai_read(hDevice, fAnlgArray, NULL, nReadSampsPerChan, pSampsPerChanRead, pAvailSampsPerChan, fTimeout);
}

API(BOOL, AI_ReadBinary)(void *hDevice, uint16_t *nBinArray, U32 nReadSampsPerChan, U32 *pSampsPerChanRead,
                         U32 *pAvailSampsPerChan, double fTimeout)
{
    return ai_read(hDevice, NULL, nBinArray, nReadSampsPerChan, pSampsPerChanRead, pAvailSampsPerChan, fTimeout);
}

API(BOOL, AI_StopTask)(void *hDevice) { return stop_task(&CARD_OF(hDevice)->ai); }
API(BOOL, AI_ReleaseTask)(void *hDevice) { return release_task(&CARD_OF(hDevice)->ai); }

/* The gain info, where one is given, divides the volts a code stands for. */
static void scale_to_volt(const RANGE_INFO *r, const GAIN_INFO *g, double *volts, const uint16_t *codes, U32 n,
                          U32 *pScaled)
{
    for (U32 i = 0; i < n; i++)
        volts[i] = to_volt(r, codes[i]) / (g ? g->fAmpFactor : 1);
    *pScaled = n;
}

static void scale_to_bin(const RANGE_INFO *r, const GAIN_INFO *g, uint16_t *codes, const double *volts, U32 n,
                         U32 *pScaled)
{
    for (U32 i = 0; i < n; i++)
        codes[i] = (uint16_t)to_code(r, volts[i] * (g ? g->fAmpFactor : 1));
    *pScaled = n;
}

#ifdef ETHERNET
API(BOOL, AI_ScaleBinToVolt)(RANGE_INFO *r, GAIN_INFO *g, double *volts, uint16_t *codes, U32 n, U32 *pScaled)
{
    scale_to_volt(r, g, volts, codes, n, pScaled);
    return TRUE;
}

API(BOOL, AI_ScaleVoltToBin)(RANGE_INFO *r, GAIN_INFO *g, uint16_t *codes, double *volts, U32 n, U32 *pScaled)
{
    scale_to_bin(r, g, codes, volts, n, pScaled);
    return TRUE;
}
#else
API(BOOL, AI_ScaleBinToVolt)(RANGE_INFO *r, double *volts, uint16_t *codes, U32 n, U32 *pScaled)
{
    scale_to_volt(r, NULL, volts, codes, n, pScaled);
    return TRUE;
}

API(BOOL, AI_ScaleVoltToBin)(RANGE_INFO *r, uint16_t *codes, double *volts, U32 n, U32 *pScaled)
{
    scale_to_bin(r, NULL, codes, volts, n, pScaled);
    return TRUE;
}
#endif

/* ---------------------------------------------------------------- analog output */
API(BOOL, AO_GetMainInfo)(void *hDevice, MAIN_INFO *p) { fill_main(p, 2, 6, 0, BUFFER_DEPTH); return TRUE; }
API(BOOL, AO_GetRateInfo)(void *hDevice, RATE_INFO *p) { fill_rate(p, AO_MAX_RATE); return TRUE; }

API(BOOL, AO_GetVoltRangeInfo)(void *hDevice, U32 nChannel, U32 nSampleRange, RANGE_INFO *p)
{
    if (nChannel >= 2 || nSampleRange >= 6)
        return FALSE;
    fill_range(p, nSampleRange, AO_RANGES[nSampleRange]);
    return TRUE;
}

API(BOOL, AO_ScaleBinToVolt)(RANGE_INFO *r, double *volts, uint16_t *codes, U32 n, U32 *pScaled)
{
    scale_to_volt(r, NULL, volts, codes, n, pScaled);
    return TRUE;
}

API(BOOL, AO_ScaleVoltToBin)(RANGE_INFO *r, uint16_t *codes, double *volts, U32 n, U32 *pScaled)
{
    scale_to_bin(r, NULL, codes, volts, n, pScaled);
    return TRUE;
}

API(BOOL, AO_VerifyParam)(void *hDevice, AO_PARAM *p)
{
    U32 enabled = 0;
    for (int ch = 0; ch < 2; ch++) {
        if (p->CHParam[ch].bChannelEn && p->CHParam[ch].nSampleRange >= 6)
            return FALSE;
        enabled += p->CHParam[ch].bChannelEn != 0;
    }
    return enabled && valid_timing(p->nSampleMode == 1 ? 0 : p->nSampleMode, p->nClockSource, p->fSampleRate,
                                   AO_MAX_RATE, p->nSampsPerChan);
}

API(BOOL, AO_ResetParam)(void *hDevice, AO_PARAM *p)
{
    memset(p, 0, sizeof(*p));
    for (int ch = 0; ch < 2; ch++) {
        p->CHParam[ch].bChannelEn = 1;
        p->CHParam[ch].nSampleRange = 3;
    }
    p->nSampsPerChan = 1024;
    p->fSampleRate = 10000;
    return TRUE;
}

API(BOOL, AO_SaveParam)(void *hDevice, AO_PARAM *p)
{
    CARD_OF(hDevice)->aoSaved = *p;
    CARD_OF(hDevice)->hasAoSaved = 1;
    return TRUE;
}

API(BOOL, AO_LoadParam)(void *hDevice, AO_PARAM *p)
{
    if (CARD_OF(hDevice)->hasAoSaved)
        *p = CARD_OF(hDevice)->aoSaved;
    else
        JOIN(PFX, AO_ResetParam)(hDevice, p);
    return TRUE;
}

/* The last samples written become the outputs once the task runs and is triggered (at once on demand). */
static void ao_update(CARD *card)
{
    if (card->aoParam.nSampleMode != 0 && !(card->ao.started && card->ao.triggered))
        return;
    for (int ch = 0; ch < 2; ch++)
        if (card->aoQueued && card->aoParam.CHParam[ch].bChannelEn)
            card->aoOut[ch] = card->aoPending[ch];
    card->ao.done += card->aoQueued;
    card->aoQueued = 0;
}

API(BOOL, AO_InitTask)(void *hDevice, AO_PARAM *p, void *pSampEvent)
{
    CARD *card = CARD_OF(hDevice);
    if (!JOIN(PFX, AO_VerifyParam)(hDevice, p))
        return FALSE;
    card->aoParam = *p;
    for (int ch = 0; ch < 2; ch++)
        if (p->CHParam[ch].bChannelEn)
            card->aoRange[ch] = p->CHParam[ch].nSampleRange;
    card->aoQueued = 0;
    init_task(&card->ao);
    return TRUE;
}

API(BOOL, AO_StartTask)(void *hDevice)
{
    CARD *card = CARD_OF(hDevice);
    if (!card->ao.inited)
        return FALSE;
    start_task(&card->ao, card->aoParam.bDTriggerEn || card->aoParam.bATriggerEn, card->aoParam.nSampleMode, 0);
    ao_update(card);
    return TRUE;
}

API(BOOL, AO_SendSoftTrig)(void *hDevice)
{
    if (!soft_trig(&CARD_OF(hDevice)->ao))
        return FALSE;
    ao_update(CARD_OF(hDevice));
    return TRUE;
}

API(BOOL, AO_GetStatus)(void *hDevice, STATUS *p)
{
    TASK *t = &CARD_OF(hDevice)->ao;
    fill_status(p, t, BUFFER_DEPTH - CARD_OF(hDevice)->aoQueued);
    return TRUE;
}

API(BOOL, AO_WaitUntilTaskDone)(void *hDevice, double fTimeout) { return wait_done(&CARD_OF(hDevice)->ao, fTimeout); }

/* Samples interleaved over the enabled channels, each clipped to its channel's range. */
static BOOL ao_write(void *hDevice, const double *volts, const uint16_t *codes, U32 n, U32 *pWritten, U32 *pAvail)
{
    CARD *card = CARD_OF(hDevice);
    U32 chans[2], count = 0;
    RANGE_INFO r;
    if (!card->ao.inited)
        return FALSE;
    for (U32 ch = 0; ch < 2; ch++)
        if (card->aoParam.CHParam[ch].bChannelEn)
            chans[count++] = ch;
    U32 room = BUFFER_DEPTH - card->aoQueued, take = n < room ? n : room;
    for (U32 k = 0; k < count && take; k++) {
        U32 ch = chans[k], i = (take - 1) * count + k;
        fill_range(&r, card->aoRange[ch], AO_RANGES[card->aoRange[ch]]);
        card->aoPending[ch] = to_volt(&r, codes ? codes[i] : to_code(&r, volts[i]));
    }
    card->aoQueued += take;
    ao_update(card);
    *pWritten = take;
    *pAvail = BUFFER_DEPTH - card->aoQueued;
    return take == n;
}

API(BOOL, AO_WriteAnalog)(void *hDevice, double *fAnlgArray, U32 nWriteSampsPerChan, U32 *pSampsPerChanWritten,
                          U32 *pAvailSampsPerChan, double fTimeout)
{
    return ao_write(hDevice, fAnlgArray, NULL, nWriteSampsPerChan, pSampsPerChanWritten, pAvailSampsPerChan);
}

API(BOOL, AO_WriteBinary)(void *hDevice, uint16_t *nBinArray, U32 nWriteSampsPerChan, U32 *pSampsPerChanWritten,
                          U32 *pAvailSampsPerChan, double fTimeout)
{
    return ao_write(hDevice, NULL, nBinArray, nWriteSampsPerChan, pSampsPerChanWritten, pAvailSampsPerChan);
}

API(BOOL, AO_ReadbackAnalog)(void *hDevice, double *fAnlgArray)
{
    for (int ch = 0; ch < 2; ch++)
        fAnlgArray[ch] = CARD_OF(hDevice)->aoOut[ch];
    return TRUE;
}

API(BOOL, AO_ReadbackBinary)(void *hDevice, uint16_t *nBinArray)
{
    CARD *card = CARD_OF(hDevice);
    RANGE_INFO r;
    for (int ch = 0; ch < 2; ch++) {
        fill_range(&r, card->aoRange[ch], AO_RANGES[card->aoRange[ch]]);
        nBinArray[ch] = (uint16_t)to_code(&r, card->aoOut[ch]);
    }
    return TRUE;
}

API(BOOL, AO_StopTask)(void *hDevice) { return stop_task(&CARD_OF(hDevice)->ao); }
API(BOOL, AO_ReleaseTask)(void *hDevice) { return release_task(&CARD_OF(hDevice)->ao); }

/* ---------------------------------------------------------------- AO calibration */
API(BOOL, AO_EnableCal)(void *hDevice, BOOL bEnable) { CARD_OF(hDevice)->calEnabled = bEnable != 0; return TRUE; }

API(BOOL, AO_SetCalOffset)(void *hDevice, U32 nChannel, U32 nOffset)
{
    if (nChannel >= 2)
        return FALSE;
    CARD_OF(hDevice)->calOffset[nChannel][CARD_OF(hDevice)->aoRange[nChannel]] = (uint16_t)nOffset;
    return TRUE;
}

API(BOOL, AO_SetCalGain)(void *hDevice, U32 nChannel, U32 nGain)
{
    if (nChannel >= 2)
        return FALSE;
    CARD_OF(hDevice)->calGain[nChannel][CARD_OF(hDevice)->aoRange[nChannel]] = (uint16_t)nGain;
    return TRUE;
}

/* Two bytes an entry, little-endian, one entry a range. */
API(BOOL, AO_ReadCalData)(void *hDevice, U32 nChannel, uint8_t *nOffset, uint8_t *nGain, U32 nSampRangeCount)
{
    if (nChannel >= 2 || nSampRangeCount > 6)
        return FALSE;
    for (U32 r = 0; r < nSampRangeCount; r++) {
        uint16_t off = CARD_OF(hDevice)->calOffset[nChannel][r], gain = CARD_OF(hDevice)->calGain[nChannel][r];
        nOffset[2 * r] = off & 255;
        nOffset[2 * r + 1] = off >> 8;
        nGain[2 * r] = gain & 255;
        nGain[2 * r + 1] = gain >> 8;
    }
    return TRUE;
}

API(BOOL, AO_WriteCalData)(void *hDevice, U32 nChannel, uint8_t *nOffset, uint8_t *nGain, U32 nSampRangeCount)
{
    if (nChannel >= 2 || nSampRangeCount > 6)
        return FALSE;
    for (U32 r = 0; r < nSampRangeCount; r++) {
        CARD_OF(hDevice)->calOffset[nChannel][r] = nOffset[2 * r] | nOffset[2 * r + 1] << 8;
        CARD_OF(hDevice)->calGain[nChannel][r] = nGain[2 * r] | nGain[2 * r + 1] << 8;
    }
    return TRUE;
}

/* ---------------------------------------------------------------- counters */
API(BOOL, CTR_InitTask)(void *hDevice, U32 nChannel, CTR_PARAM *p)
{
    if (nChannel >= 2)
        return FALSE;
    CARD_OF(hDevice)->ctrOn[nChannel] = 1;
    CARD_OF(hDevice)->ctr[nChannel] = p->nInitValue;
    return TRUE;
}

static BOOL ctr_ok(void *hDevice, U32 nChannel) { return nChannel < 2 && CARD_OF(hDevice)->ctrOn[nChannel]; }

API(BOOL, CTR_StartTask)(void *hDevice, U32 nChannel) { return ctr_ok(hDevice, nChannel); }
API(BOOL, CTR_StopTask)(void *hDevice, U32 nChannel) { return ctr_ok(hDevice, nChannel); }

/* No pulses reach the stand-in, so the count stays at its initial value. */
API(BOOL, CTR_ReadCounter)(void *hDevice, U32 nChannel, U32 *pCountVal)
{
    if (!ctr_ok(hDevice, nChannel))
        return FALSE;
    *pCountVal = CARD_OF(hDevice)->ctr[nChannel];
    return TRUE;
}

API(BOOL, CTR_ReleaseTask)(void *hDevice, U32 nChannel)
{
    if (!ctr_ok(hDevice, nChannel))
        return FALSE;
    CARD_OF(hDevice)->ctrOn[nChannel] = 0;
    return TRUE;
}

/* ---------------------------------------------------------------- files; a handle is the descriptor plus one */
API(void *, FILE_Create)(const char *strFileName, int nOptMode)
{
    static const int FLAGS[5] = {-1, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT};
    if (nOptMode < 1 || nOptMode > 4)
        return NULL;
    int fd = open(strFileName, O_RDWR | FLAGS[nOptMode], 0644);
    return fd < 0 ? NULL : (void *)(intptr_t)(fd + 1);
}

#define FD(h) ((int)(intptr_t)(h)-1)

API(U32, FILE_Read)(void *hFile, void *pDataBuffer, U32 nSizeBytes)
{
    ssize_t n = read(FD(hFile), pDataBuffer, nSizeBytes);
    return n < 0 ? 0 : (U32)n;
}

API(U32, FILE_Write)(void *hFile, const void *pDataBuffer, U32 nSizeBytes)
{
    ssize_t n = write(FD(hFile), pDataBuffer, nSizeBytes);
    return n < 0 ? 0 : (U32)n;
}

API(uint64_t, FILE_GetLength)(void *hFile)
{
    struct stat st;
    return fstat(FD(hFile), &st) ? 0 : (uint64_t)st.st_size;
}

API(BOOL, FILE_SetOffset)(void *hFile, int64_t nOffsetBytes, int nBaseMode)
{
    static const int WHENCE[3] = {SEEK_SET, SEEK_CUR, SEEK_END};
    return nBaseMode >= 0 && nBaseMode <= 2 && lseek(FD(hFile), nOffsetBytes, WHENCE[nBaseMode]) >= 0;
}

API(uint64_t, FILE_GetDiskFreeBytes)(const char *strDiskName)
{
    struct statvfs st;
    return statvfs(strDiskName, &st) ? 0 : (uint64_t)st.f_bavail * st.f_frsize;
}

API(BOOL, FILE_Release)(void *hFile) { return close(FD(hFile)) == 0; }

/* ---------------------------------------------------------------- aux */
/* On a terminal, keys are taken one at a time and not echoed while kbhit or getch looks. */
static int raw_begin(struct termios *saved)
{
    struct termios raw;
    if (!isatty(0) || tcgetattr(0, saved))
        return 0;
    raw = *saved;
    raw.c_lflag &= ~(ICANON | ECHO);
    tcsetattr(0, TCSANOW, &raw);
    return 1;
}

API(BOOL, AUX_kbhit)(void)
{
    struct termios saved;
    struct pollfd p = {0, POLLIN, 0};
    int raw = raw_begin(&saved);
    int ready = poll(&p, 1, 0) > 0 && (p.revents & POLLIN);
    if (raw)
        tcsetattr(0, TCSANOW, &saved);
    return ready;
}

API(signed char, AUX_getch)(void)
{
    struct termios saved;
    char c = 0;
    int raw = raw_begin(&saved);
    if (read(0, &c, 1) != 1)
        c = 0;
    if (raw)
        tcsetattr(0, TCSANOW, &saved);
    return (signed char)c;
}

API(BOOL, AUX_DelayTime)(U32 nMicrosecond)
{
    struct timespec ts = {nMicrosecond / 1000000, (long)(nMicrosecond % 1000000) * 1000};
    while (nanosleep(&ts, &ts))
        ;
    return TRUE;
}

/* A monotonic clock in the unit asked; AUTO takes the largest unit in which it is at least 1. */
static double cpu_time(int nUnitType, int *pRetUnitType)
{
    double ns = now_ns();
    int unit = nUnitType;
    if (unit < 0 || unit > 6)
        for (unit = 6; unit > 0 && ns < UNIT_NS[unit]; unit--)
            ;
    *pRetUnitType = unit;
    return ns / UNIT_NS[unit];
}

#ifdef ETHERNET
API(double, AUX_GetCPUTime)
#else
API(double, USB5631_AUX_GetCPUTime)
#endif
(int nUnitType, int *pRetUnitType, char *strUnitType)
{
    double t = cpu_time(nUnitType, pRetUnitType);
    strcpy(strUnitType, UNIT_NAMES[*pRetUnitType]);
    return t;
}
