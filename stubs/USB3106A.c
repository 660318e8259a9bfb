/* Stand-in for USB3106A.dll, the Windows driver of the USB3106A data-acquisition board, and for the
   board itself: neither can be had on these machines. Built by gcc into an ELF shared object under the
   driver's file name, it is what the Declares of src/ bind to. It simulates two boards in memory as
   ../shared/board.md describes; C only because a Declare binds to nothing but a native library. */
#include <errno.h>
#include <fcntl.h>
#include <math.h>
#include <poll.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

typedef uint32_t U32;
typedef int BOOL;
#define INVALID_HANDLE_VALUE ((void *)-1)
#define ERROR_NO_AVAILABLE_SAMPS ((int)0xE0000001)
#define ERROR_TASK_FAIL ((int)0xE0000002)
#define ERROR_RATE_OVER_RANGE ((int)0xE0000003)
#define MODE_ONE_DEMAND 0
#define MODE_FINITE 2
#define MODE_CONTINUOUS 3
#define TRIGDIR_CHANGE 2
#define DEPTH 65536 /* samples of task memory */

typedef struct { U32 nChannel, nSampleGain, nRefGround, nReserved[3]; } AI_CH_PARAM;
typedef struct {
    U32 nSampChanCount;
    AI_CH_PARAM CHParam[16];
    U32 nSampleSignal, nSampleRange, nReserved0, nSampleMode, nSampsPerChan;
    double fSampleRate;
    U32 nClockSource, bClockOutput, nReserved1, nReserved2;
    U32 bDTriggerEn, nDTriggerDir, bATriggerEn, nATriggerDir, nATrigChannel;
    float fTriggerLevel;
    U32 nTriggerSens, nDelaySamps, nReserved3[6];
} AI_PARAM;
typedef struct { U32 bChannelEn, nSampleRange, nReserved[4]; } AO_CH_PARAM;
typedef struct {
    AO_CH_PARAM CHParam[2];
    U32 nSampleMode, nSampsPerChan;
    double fSampleRate;
    U32 nClockSource, bClockOutput, bRegenModeEn, nReserved0;
    U32 bDTriggerEn, nDTriggerDir, nTriggerSens, nDelaySamps, nReserved1[6];
} AO_PARAM;
typedef struct {
    U32 nChannelCount, nSampRangeCount, nSampGainCount, nCouplingCount, nImpedanceCount, nDepthOfMemory,
        nSampResolution, nSampCodeCount, nTrigLvlResolution, nTrigLvlCodeCount, nReserved[4];
} MAIN_INFO;
typedef struct { double fMaxRate, fMinRate, fTimerBase; U32 nDivideMode, nRateType, nReserved[2]; } RATE_INFO;
typedef struct {
    U32 bTaskDone, bTriggered, nTaskState, nAvailSampsPerChan, nMaxAvailSampsPerChan, nBufSampsPerChan;
    int64_t nSampsPerChanAcquired;
    U32 nHardFlowCnt, nSoftFlowCnt, nInitTaskCnt, nReleaseTaskCnt, nStartTaskCnt, nStopTaskCnt, nTransRate, nReserved[5];
} STATUS;
typedef struct {
    U32 nSampleRange, nReserved0;
    double fMaxVolt, fMinVolt, fAmplitude, fHalfOfAmp, fCodeWidth, fOffsetVolt, fOffsetCode;
    char strDesc[16];
    U32 nPolarity, nCodeCount;
    int32_t nMaxCode, nMinCode;
    U32 nReserved[4];
} RANGE_INFO;
typedef struct { U32 nPulseDir, bInitReset, bFullReset, nReserved[3]; } CTR_PARAM;
typedef struct { uint8_t bOutputEn[8]; U32 nReserved[3]; } DIO_PARAM;

/* An analog input or output task. Scan s belongs to [t0 + s / rate, t0 + (s + 1) / rate). */
typedef struct {
    int inited, started, triggered, stopped;
    double t0;
    U32 chans, cap; /* samples a scan; scans the buffer holds */
    int16_t *buf;
    uint64_t count, read; /* AI: scans acquired and read; AO: scans written */
} TASK;

typedef struct {
    void *h;
    U32 phys, pid, aiCaled, aoCaled;
    AI_PARAM aip, aiSaved;
    AO_PARAM aop, aoSaved;
    int aiHave, aoHave;
    TASK ai, ao;
    int16_t aout[2]; /* output codes held while no timed task drives them */
    int dioOn[2];
    DIO_PARAM dio[2];
    U32 wire; /* what the last driver of each wire wrote */
    CTR_PARAM ctr[2];
    int ctrOn[2], ctrRun[2];
    U32 ctrCount[2];
} BOARD;

static BOARD boards[2] = {[1].phys = 1};
static intptr_t lastHandle;
static const RATE_INFO aiRate = {250000, 1, 40e6}, aoRate = {200000, 1, 40e6};

static double now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}
static BOOL fail(int e) { errno = e; return 0; }
static void ai_sync(BOARD *b);
static BOARD *dev(void *h) {
    for (int i = 0; i < 2; i++)
        if (h && boards[i].h == h) { ai_sync(&boards[i]); return &boards[i]; }
    return NULL;
}

/* ---- devices ---- */
void *USB3106A_DEV_Create(U32 nDeviceIdx, int bUsePhysIdx) {
    for (U32 i = 0; i < 2; i++)
        if ((bUsePhysIdx ? boards[i].phys : i) == nDeviceIdx) {
            if (!boards[i].h) boards[i].h = (void *)++lastHandle;
            return boards[i].h;
        }
    return INVALID_HANDLE_VALUE;
}
U32 USB3106A_DEV_GetCount(void) { return 2; }
BOOL USB3106A_DEV_Find(int *lgc, int *phys, int *used, U32 nDemandCnt, U32 *pFoundCnt) {
    U32 i;
    for (i = 0; i < 2 && i < nDemandCnt; i++) { lgc[i] = i; phys[i] = boards[i].phys; used[i] = boards[i].h != NULL; }
    *pFoundCnt = i;
    return 1;
}
BOOL USB3106A_DEV_GetCurrentIdx(void *h, U32 *pLgcIdx, U32 *pPhysIdx) {
    BOARD *b = dev(h);
    if (!b) return 0;
    *pLgcIdx = b - boards;
    *pPhysIdx = b->phys;
    return 1;
}
BOOL USB3106A_DEV_GetSpeed(void *h, U32 *pSpeed) { return dev(h) ? (*pSpeed = 1, 1) : 0; }
BOOL USB3106A_DEV_Release(void *h) {
    BOARD *b = dev(h);
    return b ? (b->h = NULL, 1) : 0;
}
BOOL USB3106A_DEV_ConfigDialog(void *h) { return dev(h) != NULL; }
BOOL USB3106A_DEV_GetPhysIdx(void *h, U32 *pPhysIdx) {
    BOARD *b = dev(h);
    return b ? (*pPhysIdx = b->phys, 1) : 0;
}
BOOL USB3106A_DEV_SetPhysIdx(void *h, U32 nPhysIdx) {
    BOARD *b = dev(h);
    return b ? (b->phys = nPhysIdx, 1) : 0;
}
BOOL USB3106A_DEV_GetVersion(void *h, U32 *pDllVer, U32 *pDriverVer, U32 *pFirmwareVer) {
    if (!dev(h)) return 0;
    *pDllVer = 0x0100;
    *pDriverVer = 0x0100;
    *pFirmwareVer = 0x0102;
    return 1;
}
BOOL USB3106A_DEV_GetSerialNum(void *h, U32 *pSerialNum) {
    BOARD *b = dev(h);
    return b ? (*pSerialNum = 0x31060001 + (U32)(b - boards), 1) : 0;
}
BOOL USB3106A_DEV_GetUserPID(void *h, U32 *pUserPID) {
    BOARD *b = dev(h);
    return b ? (*pUserPID = b->pid, 1) : 0;
}
BOOL USB3106A_DEV_SetUserPID(void *h, U32 nUserPID) {
    BOARD *b = dev(h);
    return b ? (b->pid = nUserPID, 1) : 0;
}
BOOL USB3106A_DEV_GetPowerMode(void *h, U32 *pPowerMode) { return dev(h) ? (*pPowerMode = 0, 1) : 0; }
BOOL USB3106A_AI_IsCaled(void *h, int *pCaled) {
    BOARD *b = dev(h);
    return b ? (*pCaled = b->aiCaled, 1) : 0;
}
BOOL USB3106A_AI_SelfCal(void *h) {
    BOARD *b = dev(h);
    return b ? (b->aiCaled = 1) : 0;
}
BOOL USB3106A_AO_IsCaled(void *h, int *pCaled) {
    BOARD *b = dev(h);
    return b ? (*pCaled = b->aoCaled, 1) : 0;
}
BOOL USB3106A_AO_SelfCal(void *h) {
    BOARD *b = dev(h);
    return b ? (b->aoCaled = 1) : 0;
}

/* ---- ranges and scaling: volts = fOffsetVolt + code * fCodeWidth ---- */
static void range_info(U32 r, RANGE_INFO *p) {
    static const double lo[] = {-10, -5, -2.5, 0}, hi[] = {10, 5, 2.5, 10};
    static const char *desc[] = {"-10V ~ +10V", "-5V ~ +5V", "-2.5V ~ +2.5V", "0V ~ +10V"};
    memset(p, 0, sizeof *p);
    p->nSampleRange = r;
    p->fMaxVolt = hi[r];
    p->fMinVolt = lo[r];
    p->fAmplitude = hi[r] - lo[r];
    p->fHalfOfAmp = p->fAmplitude / 2;
    p->fCodeWidth = p->fAmplitude / 65536;
    p->fOffsetVolt = (hi[r] + lo[r]) / 2;
    p->fOffsetCode = -p->fOffsetVolt / p->fCodeWidth; /* the code of 0 V */
    strcpy(p->strDesc, desc[r]);
    p->nPolarity = lo[r] < 0 ? 0 : 1;
    p->nCodeCount = 65536;
    p->nMaxCode = 32767;
    p->nMinCode = -32768;
}
static double clip(const RANGE_INFO *p, double c) { return c > p->nMaxCode ? p->nMaxCode : c < p->nMinCode ? p->nMinCode : c; }
static int16_t v2b(const RANGE_INFO *p, double v) { return clip(p, round((v - p->fOffsetVolt) / p->fCodeWidth)); }
static double b2v(const RANGE_INFO *p, int16_t c) { return p->fOffsetVolt + clip(p, c) * p->fCodeWidth; }
static BOOL scale(const RANGE_INFO *p, double *volt, int16_t *bin, int toVolt, U32 n, U32 *pSampsScaled) {
    for (U32 i = 0; i < n; i++)
        if (toVolt) volt[i] = b2v(p, bin[i]);
        else bin[i] = v2b(p, volt[i]);
    *pSampsScaled = n;
    return 1;
}
BOOL USB3106A_AI_ScaleBinToVolt(RANGE_INFO *p, void *pGainInfo, double *fVolt, int16_t *nBin, U32 n, U32 *pScaled) {
    return scale(p, fVolt, nBin, 1, n, pScaled);
}
BOOL USB3106A_AI_ScaleVoltToBin(RANGE_INFO *p, void *pGainInfo, int16_t *nBin, double *fVolt, U32 n, U32 *pScaled) {
    return scale(p, fVolt, nBin, 0, n, pScaled);
}
BOOL USB3106A_AO_ScaleBinToVolt(RANGE_INFO *p, double *fVolt, int16_t *nBin, U32 n, U32 *pScaled) {
    return scale(p, fVolt, nBin, 1, n, pScaled);
}
BOOL USB3106A_AO_ScaleVoltToBin(RANGE_INFO *p, int16_t *nBin, double *fVolt, U32 n, U32 *pScaled) {
    return scale(p, fVolt, nBin, 0, n, pScaled);
}
static BOOL main_info(void *h, MAIN_INFO *p, U32 chans, U32 ranges, U32 gains) {
    if (!dev(h)) return 0;
    *p = (MAIN_INFO){chans, ranges, gains, 1, 1, DEPTH, 16, 65536};
    return 1;
}
BOOL USB3106A_AI_GetMainInfo(void *h, MAIN_INFO *p) { return main_info(h, p, 22, 4, 4); }
BOOL USB3106A_AO_GetMainInfo(void *h, MAIN_INFO *p) { return main_info(h, p, 2, 1, 1); }
BOOL USB3106A_AI_GetRateInfo(void *h, RATE_INFO *p) { return dev(h) ? (*p = aiRate, 1) : 0; }
BOOL USB3106A_AO_GetRateInfo(void *h, RATE_INFO *p) { return dev(h) ? (*p = aoRate, 1) : 0; }
BOOL USB3106A_AI_GetVoltRangeInfo(void *h, U32 nChannel, U32 nSampleRange, RANGE_INFO *p) {
    if (!dev(h) || nChannel >= 22 || nSampleRange > 3) return 0;
    range_info(nSampleRange, p);
    return 1;
}
BOOL USB3106A_AO_GetVoltRangeInfo(void *h, U32 nChannel, U32 nSampleRange, RANGE_INFO *p) {
    if (!dev(h) || nChannel >= 2 || nSampleRange != 0) return 0;
    range_info(0, p);
    return 1;
}

/* ---- timed tasks ---- */
static uint64_t due(TASK *k, double rate, double t) {
    return k->started && k->triggered && t > k->t0 ? (uint64_t)((t - k->t0) * rate) : 0;
}
static void task_init(TASK *k, U32 chans, U32 cap) {
    free(k->buf);
    *k = (TASK){1, .chans = chans, .cap = cap, .buf = malloc(sizeof(int16_t) * chans * cap)};
}
static void task_start(TASK *k, int trigger) {
    k->started = 1;
    k->stopped = 0;
    k->triggered = !trigger;
    k->t0 = now();
}
/* The soft trigger: scans begin now if the started task waits for a trigger. */
static BOOL task_trigger(TASK *k) {
    if (k->started && !k->triggered) {
        k->triggered = 1;
        k->t0 = now();
    }
    return 1;
}
static BOOL task_release(TASK *k) {
    free(k->buf);
    *k = (TASK){0};
    return 1;
}

/* The code an analog output gives at time t. */
static int16_t ao_code(BOARD *b, int ch, double t) {
    TASK *k = &b->ao;
    AO_PARAM *p = &b->aop;
    if (!k->started || !k->triggered || !k->count || !p->CHParam[ch].bChannelEn) return b->aout[ch];
    uint64_t s = due(k, p->fSampleRate, t);
    s = p->nSampleMode == MODE_CONTINUOUS && p->bRegenModeEn ? s % k->count : s < k->count ? s : k->count - 1;
    return k->buf[s * k->chans + (ch && p->CHParam[0].bChannelEn)];
}
static void ao_hold(BOARD *b) {
    double t = now();
    int16_t c0 = ao_code(b, 0, t), c1 = ao_code(b, 1, t);
    b->aout[0] = c0;
    b->aout[1] = c1;
    b->ao.started = 0;
}
static int ao_done(BOARD *b) {
    return b->ao.stopped || (b->aop.nSampleMode == MODE_FINITE && due(&b->ao, b->aop.fSampleRate, now()) >= b->aop.nSampsPerChan);
}

static double signal(BOARD *b, U32 sig, double t) {
    if (sig == 2 || sig == 3) return sig == 2 ? 2.5 : -2.5;
    if (sig < 4) return 0; /* the terminals float at 0 V; the 0 V reference */
    RANGE_INFO r;
    range_info(0, &r);
    double v = b2v(&r, ao_code(b, (sig - 4) / 2, t));
    return sig & 1 ? -v : v;
}
static void ai_scan(BOARD *b, double t, int16_t *out) {
    RANGE_INFO r;
    range_info(b->aip.nSampleRange, &r);
    for (U32 j = 0; j < b->ai.chans; j++)
        out[j] = v2b(&r, signal(b, b->aip.nSampleSignal, t) * (1 << b->aip.CHParam[j].nSampleGain));
}
/* Acquires the scans that are due by now into the task's ring buffer. */
static void ai_sync(BOARD *b) {
    TASK *k = &b->ai;
    AI_PARAM *p = &b->aip;
    if (!k->started || p->nSampleMode == MODE_ONE_DEMAND) return;
    uint64_t n = due(k, p->fSampleRate, now());
    if (p->nSampleMode == MODE_FINITE && n > p->nSampsPerChan) n = p->nSampsPerChan;
    for (uint64_t s = n - k->count > k->cap ? n - k->cap : k->count; s < n; s++)
        ai_scan(b, k->t0 + (s + 1) / p->fSampleRate, k->buf + s % k->cap * k->chans);
    if (n > k->count) k->count = n;
    if (k->count - k->read > k->cap) k->read = k->count - k->cap;
}
static int ai_done(BOARD *b) {
    return b->ai.stopped || (b->ai.started && b->aip.nSampleMode == MODE_FINITE && b->ai.count >= b->aip.nSampsPerChan);
}

static BOOL ai_verify(AI_PARAM *p) {
    if (p->nSampChanCount < 1 || p->nSampChanCount > 16 || p->nSampleSignal > 7 || p->nSampleRange > 3 ||
        p->nSampleMode == 1 || p->nSampleMode > 3 || p->nClockSource > 1 || p->nDTriggerDir > 2 ||
        p->nATriggerDir > 2 || p->nATrigChannel >= 22)
        return 0;
    for (U32 j = 0; j < p->nSampChanCount; j++)
        if (p->CHParam[j].nChannel >= 22 || p->CHParam[j].nSampleGain > 3 || p->CHParam[j].nRefGround > 2) return 0;
    if (!(p->fSampleRate >= aiRate.fMinRate && p->fSampleRate <= aiRate.fMaxRate)) return fail(ERROR_RATE_OVER_RANGE);
    return 1;
}
static BOOL ao_verify(AO_PARAM *p) {
    for (int c = 0; c < 2; c++)
        if (p->CHParam[c].nSampleRange != 0) return 0;
    if (!p->CHParam[0].bChannelEn && !p->CHParam[1].bChannelEn) return 0;
    if (p->nSampleMode > 3 || p->nClockSource > 1 || p->nDTriggerDir > 2) return 0;
    if (!(p->fSampleRate >= aoRate.fMinRate && p->fSampleRate <= aoRate.fMaxRate)) return fail(ERROR_RATE_OVER_RANGE);
    return 1;
}
static void ai_reset(AI_PARAM *p) {
    memset(p, 0, sizeof *p);
    p->nSampChanCount = 1;
    for (U32 j = 0; j < 16; j++) p->CHParam[j].nChannel = j;
    p->nSampleMode = MODE_FINITE;
    p->nSampsPerChan = 1024;
    p->fSampleRate = 10000;
}
static void ao_reset(AO_PARAM *p) {
    memset(p, 0, sizeof *p);
    p->CHParam[0].bChannelEn = p->CHParam[1].bChannelEn = 1;
    p->nSampleMode = MODE_FINITE;
    p->nSampsPerChan = 1024;
    p->fSampleRate = 10000;
}
static BOOL status(TASK *k, int done, uint64_t sent, STATUS *p) {
    memset(p, 0, sizeof *p);
    p->bTaskDone = done;
    p->bTriggered = k->started && k->triggered;
    p->nAvailSampsPerChan = k->count - k->read;
    p->nMaxAvailSampsPerChan = p->nBufSampsPerChan = k->cap;
    p->nSampsPerChanAcquired = sent;
    return 1;
}
/* Waits up to fTimeout seconds for the task to be done; ao chooses the task. */
static BOARD *ai_task(void *h), *ao_task(void *h);
static BOOL wait_done(void *h, int ao, double fTimeout) {
    BOARD *b = ao ? ao_task(h) : ai_task(h);
    if (!b) return 0;
    for (double end = now() + fTimeout; !(ao ? ao_done(b) : ai_done(b)); ai_sync(b)) {
        if (now() >= end) return 0;
        usleep(1000);
    }
    return 1;
}

/* ---- analog input ---- */
static BOARD *ai_task(void *h) {
    BOARD *b = dev(h);
    if (b && !b->ai.inited) fail(ERROR_TASK_FAIL);
    return b && b->ai.inited ? b : NULL;
}
BOOL USB3106A_AI_InitTask(void *h, AI_PARAM *p, void **pSampEvent) {
    BOARD *b = dev(h);
    if (!b || !ai_verify(p)) return 0;
    b->aip = *p;
    task_init(&b->ai, p->nSampChanCount, p->nSampleMode == MODE_FINITE ? p->nSampsPerChan : DEPTH / p->nSampChanCount);
    return 1;
}
BOOL USB3106A_AI_StartTask(void *h) {
    BOARD *b = ai_task(h);
    if (!b) return 0;
    b->ai.count = b->ai.read = 0;
    task_start(&b->ai, b->aip.bDTriggerEn || b->aip.bATriggerEn);
    return 1;
}
BOOL USB3106A_AI_SendSoftTrig(void *h) {
    BOARD *b = ai_task(h);
    return b ? task_trigger(&b->ai) : 0;
}
BOOL USB3106A_AI_GetStatus(void *h, STATUS *p) {
    BOARD *b = ai_task(h);
    return b ? status(&b->ai, ai_done(b), b->ai.count, p) : 0;
}
BOOL USB3106A_AI_WaitUntilTaskDone(void *h, double fTimeout) { return wait_done(h, 0, fTimeout); }
/* Reads n scans into volts (v) or codes (c), waiting up to fTimeout seconds for them. */
static BOOL ai_read(void *h, double *v, int16_t *c, U32 n, U32 *pRead, U32 *pAvail, double fTimeout) {
    BOARD *b = ai_task(h);
    if (!b) return 0;
    TASK *k = &b->ai;
    int demand = b->aip.nSampleMode == MODE_ONE_DEMAND;
    for (double end = now() + fTimeout; !demand && k->count - k->read < n && now() < end; ai_sync(b)) usleep(1000);
    U32 m = demand || k->count - k->read >= n ? n : k->count - k->read;
    RANGE_INFO r;
    range_info(b->aip.nSampleRange, &r);
    double t = now();
    for (U32 s = 0; s < m; s++) {
        int16_t one[16], *scan = one;
        if (demand) ai_scan(b, t, one);
        else scan = k->buf + k->read++ % k->cap * k->chans;
        for (U32 j = 0; j < k->chans; j++)
            if (c) c[s * k->chans + j] = scan[j];
            else v[s * k->chans + j] = b2v(&r, scan[j]) / (1 << b->aip.CHParam[j].nSampleGain);
    }
    *pRead = m;
    *pAvail = k->count - k->read;
    return m == n ? 1 : fail(ERROR_NO_AVAILABLE_SAMPS);
}
BOOL USB3106A_AI_ReadAnalog(void *h, double *fAnlg, U32 n, U32 *pRead, U32 *pAvail, double fTimeout) {
    return ai_read(h, fAnlg, NULL, n, pRead, pAvail, fTimeout);
}
BOOL USB3106A_AI_ReadBinary(void *h, int16_t *nBin, U32 n, U32 *pRead, U32 *pAvail, double fTimeout) {
    return ai_read(h, NULL, nBin, n, pRead, pAvail, fTimeout);
}
BOOL USB3106A_AI_StopTask(void *h) {
    BOARD *b = ai_task(h);
    return b ? (b->ai.started = 0, b->ai.stopped = 1) : 0;
}
BOOL USB3106A_AI_ReleaseTask(void *h) {
    BOARD *b = ai_task(h);
    return b ? task_release(&b->ai) : 0;
}
BOOL USB3106A_AI_VerifyParam(void *h, AI_PARAM *p) { return dev(h) ? ai_verify(p) : 0; }
BOOL USB3106A_AI_LoadParam(void *h, AI_PARAM *p) {
    BOARD *b = dev(h);
    if (!b) return 0;
    if (b->aiHave) *p = b->aiSaved;
    else ai_reset(p);
    return 1;
}
BOOL USB3106A_AI_SaveParam(void *h, AI_PARAM *p) {
    BOARD *b = dev(h);
    return b ? (b->aiSaved = *p, b->aiHave = 1) : 0;
}
BOOL USB3106A_AI_ResetParam(void *h, AI_PARAM *p) { return dev(h) ? (ai_reset(p), 1) : 0; }

/* ---- analog output ---- */
static BOARD *ao_task(void *h) {
    BOARD *b = dev(h);
    if (b && !b->ao.inited) fail(ERROR_TASK_FAIL);
    return b && b->ao.inited ? b : NULL;
}
BOOL USB3106A_AO_InitTask(void *h, AO_PARAM *p, void **pSampEvent) {
    BOARD *b = dev(h);
    if (!b || !ao_verify(p)) return 0;
    ao_hold(b);
    b->aop = *p;
    U32 chans = (p->CHParam[0].bChannelEn != 0) + (p->CHParam[1].bChannelEn != 0);
    task_init(&b->ao, chans, p->nSampleMode == MODE_FINITE ? p->nSampsPerChan : DEPTH / chans);
    return 1;
}
BOOL USB3106A_AO_StartTask(void *h) {
    BOARD *b = ao_task(h);
    return b ? (task_start(&b->ao, b->aop.bDTriggerEn), 1) : 0;
}
BOOL USB3106A_AO_SendSoftTrig(void *h) {
    BOARD *b = ao_task(h);
    return b ? task_trigger(&b->ao) : 0;
}
BOOL USB3106A_AO_GetStatus(void *h, STATUS *p) {
    BOARD *b = ao_task(h);
    if (!b) return 0;
    uint64_t sent = due(&b->ao, b->aop.fSampleRate, now());
    if (b->aop.nSampleMode == MODE_FINITE && sent > b->aop.nSampsPerChan) sent = b->aop.nSampsPerChan;
    status(&b->ao, ao_done(b), sent, p);
    p->nAvailSampsPerChan = b->ao.cap - b->ao.count; /* room left in the buffer */
    return 1;
}
BOOL USB3106A_AO_WaitUntilTaskDone(void *h, double fTimeout) { return wait_done(h, 1, fTimeout); }
/* Writes n scans of volts (v) or codes (c): at once in the on-demand modes, else into the buffer. */
static BOOL ao_write(void *h, double *v, int16_t *c, U32 n, U32 *pWritten, U32 *pAvail) {
    BOARD *b = ao_task(h);
    if (!b) return 0;
    TASK *k = &b->ao;
    RANGE_INFO r;
    range_info(0, &r);
    int demand = b->aop.nSampleMode < MODE_FINITE;
    U32 m = demand || n <= k->cap - k->count ? n : k->cap - k->count;
    for (U32 i = demand && n ? (n - 1) * k->chans : 0; i < m * k->chans; i++) {
        int16_t code = c ? c[i] : v2b(&r, v[i]);
        if (demand) b->aout[i % k->chans ? 1 : !b->aop.CHParam[0].bChannelEn] = code;
        else k->buf[k->count * k->chans + i] = code;
    }
    if (!demand) k->count += m;
    *pWritten = m;
    *pAvail = k->cap - k->count;
    return m == n;
}
BOOL USB3106A_AO_WriteAnalog(void *h, double *fAnlg, U32 n, U32 *pWritten, U32 *pAvail, double fTimeout) {
    return ao_write(h, fAnlg, NULL, n, pWritten, pAvail);
}
BOOL USB3106A_AO_WriteBinary(void *h, int16_t *nBin, U32 n, U32 *pWritten, U32 *pAvail, double fTimeout) {
    return ao_write(h, NULL, nBin, n, pWritten, pAvail);
}
BOOL USB3106A_AO_ReadbackAnalog(void *h, double *fAnlg) {
    BOARD *b = dev(h);
    if (!b) return 0;
    RANGE_INFO r;
    range_info(0, &r);
    double t = now();
    for (int ch = 0; ch < 2; ch++) fAnlg[ch] = b2v(&r, ao_code(b, ch, t));
    return 1;
}
BOOL USB3106A_AO_ReadbackBinary(void *h, int16_t *nBin) {
    BOARD *b = dev(h);
    if (!b) return 0;
    double t = now();
    for (int ch = 0; ch < 2; ch++) nBin[ch] = ao_code(b, ch, t);
    return 1;
}
BOOL USB3106A_AO_StopTask(void *h) {
    BOARD *b = ao_task(h);
    return b ? (ao_hold(b), b->ao.stopped = 1) : 0;
}
BOOL USB3106A_AO_ReleaseTask(void *h) {
    BOARD *b = ao_task(h);
    return b ? (ao_hold(b), task_release(&b->ao)) : 0;
}
BOOL USB3106A_AO_VerifyParam(void *h, AO_PARAM *p) { return dev(h) ? ao_verify(p) : 0; }
BOOL USB3106A_AO_LoadParam(void *h, AO_PARAM *p) {
    BOARD *b = dev(h);
    if (!b) return 0;
    if (b->aoHave) *p = b->aoSaved;
    else ao_reset(p);
    return 1;
}
BOOL USB3106A_AO_SaveParam(void *h, AO_PARAM *p) {
    BOARD *b = dev(h);
    return b ? (b->aoSaved = *p, b->aoHave = 1) : 0;
}
BOOL USB3106A_AO_ResetParam(void *h, AO_PARAM *p) { return dev(h) ? (ao_reset(p), 1) : 0; }

/* ---- digital I/O and counters: line k of port 0 and of port 1 are wire k ---- */
static U32 out_mask(BOARD *b, U32 port) {
    U32 m = 0;
    for (int k = 0; k < 8; k++) m |= (b->dioOn[port] && b->dio[port].bOutputEn[k]) << k;
    return m;
}
static U32 levels(BOARD *b) { return b->wire & (out_mask(b, 0) | out_mask(b, 1)); }
/* Counts the edges on wires 0 and 1 between the levels before and now. */
static BOOL edges(BOARD *b, U32 before) {
    U32 after = levels(b);
    for (int n = 0; n < 2; n++) {
        U32 was = before >> n & 1, is = after >> n & 1;
        if (b->ctrRun[n] && was != is && (b->ctr[n].nPulseDir == TRIGDIR_CHANGE || b->ctr[n].nPulseDir == is)) b->ctrCount[n]++;
    }
    return 1;
}
static BOARD *port_task(void *h, U32 port) {
    BOARD *b = dev(h);
    return b && port < 2 && b->dioOn[port] ? b : NULL;
}
BOOL USB3106A_DIO_InitTask(void *h, U32 nPort, DIO_PARAM *p) {
    BOARD *b = dev(h);
    if (!b || nPort > 1) return 0;
    U32 before = levels(b);
    b->dio[nPort] = *p;
    b->dioOn[nPort] = 1;
    return edges(b, before);
}
BOOL USB3106A_DIO_GetParam(void *h, U32 nPort, DIO_PARAM *p) {
    BOARD *b = port_task(h, nPort);
    return b ? (*p = b->dio[nPort], 1) : 0;
}
BOOL USB3106A_DIO_ReadPort(void *h, U32 nPort, U32 *pPortData) {
    BOARD *b = port_task(h, nPort);
    return b ? (*pPortData = levels(b), 1) : 0;
}
/* Drives the port's output lines among those in lines to the bits given. */
static BOOL dio_write(void *h, U32 port, U32 bits, U32 lines) {
    BOARD *b = port_task(h, port);
    if (!b) return 0;
    U32 before = levels(b), m = out_mask(b, port) & lines;
    b->wire = (b->wire & ~m) | (bits & m);
    return edges(b, before);
}
BOOL USB3106A_DIO_WritePort(void *h, U32 nPort, U32 nPortData) { return dio_write(h, nPort, nPortData, 0xFF); }
BOOL USB3106A_DIO_ReadLines(void *h, U32 nPort, U32 *bLineData) {
    BOARD *b = port_task(h, nPort);
    if (!b) return 0;
    for (int k = 0; k < 8; k++) bLineData[k] = levels(b) >> k & 1;
    return 1;
}
BOOL USB3106A_DIO_WriteLines(void *h, U32 nPort, U32 *bLineData) {
    U32 bits = 0;
    for (int k = 0; k < 8; k++) bits |= (bLineData[k] != 0) << k;
    return dio_write(h, nPort, bits, 0xFF);
}
BOOL USB3106A_DIO_ReadLine(void *h, U32 nPort, U32 nLine, U32 *pLineData) {
    BOARD *b = port_task(h, nPort);
    return b && nLine < 8 ? (*pLineData = levels(b) >> nLine & 1, 1) : 0;
}
BOOL USB3106A_DIO_WriteLine(void *h, U32 nPort, U32 nLine, U32 bLineData) {
    return nLine < 8 && dio_write(h, nPort, (bLineData != 0) << nLine, 1u << nLine);
}
BOOL USB3106A_DIO_ReleaseTask(void *h, U32 nPort) {
    BOARD *b = port_task(h, nPort);
    if (!b) return 0;
    U32 before = levels(b);
    b->dioOn[nPort] = 0;
    return edges(b, before);
}
static BOARD *ctr_task(void *h, U32 n) {
    BOARD *b = dev(h);
    return b && n < 2 && b->ctrOn[n] ? b : NULL;
}
BOOL USB3106A_CTR_InitTask(void *h, U32 nChannel, CTR_PARAM *p) {
    BOARD *b = dev(h);
    if (!b || nChannel > 1 || p->nPulseDir > 2) return 0;
    b->ctr[nChannel] = *p;
    b->ctrOn[nChannel] = 1;
    b->ctrRun[nChannel] = 0;
    if (p->bInitReset) b->ctrCount[nChannel] = 0;
    return 1;
}
BOOL USB3106A_CTR_StartTask(void *h, U32 nChannel) {
    BOARD *b = ctr_task(h, nChannel);
    return b ? (b->ctrRun[nChannel] = 1) : 0;
}
BOOL USB3106A_CTR_ReadCounter(void *h, U32 nChannel, U32 *pCountVal) {
    BOARD *b = ctr_task(h, nChannel);
    return b ? (*pCountVal = b->ctrCount[nChannel], 1) : 0;
}
BOOL USB3106A_CTR_StopTask(void *h, U32 nChannel) {
    BOARD *b = ctr_task(h, nChannel);
    return b ? (b->ctrRun[nChannel] = 0, 1) : 0;
}
BOOL USB3106A_CTR_ReleaseTask(void *h, U32 nChannel) {
    BOARD *b = ctr_task(h, nChannel);
    return b ? (b->ctrOn[nChannel] = b->ctrRun[nChannel] = 0, 1) : 0;
}

/* ---- files: a handle is the file descriptor ---- */
void *USB3106A_FILE_Create(char *strFileName, int nOptMode) {
    static const int flags[] = {0, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT};
    int fd = nOptMode >= 1 && nOptMode <= 4 ? open(strFileName, O_RDWR | flags[nOptMode], 0644) : -1;
    return fd < 0 ? INVALID_HANDLE_VALUE : (void *)(intptr_t)fd;
}
U32 USB3106A_FILE_Read(void *hFile, void *pDataBuffer, U32 nSizeBytes) {
    ssize_t n = read((intptr_t)hFile, pDataBuffer, nSizeBytes);
    return n < 0 ? 0 : n;
}
U32 USB3106A_FILE_Write(void *hFile, void *pDataBuffer, U32 nSizeBytes) {
    ssize_t n = write((intptr_t)hFile, pDataBuffer, nSizeBytes);
    return n < 0 ? 0 : n;
}
uint64_t USB3106A_FILE_GetLength(void *hFile) {
    struct stat st;
    return fstat((intptr_t)hFile, &st) ? 0 : st.st_size;
}
BOOL USB3106A_FILE_SetOffset(void *hFile, int64_t nOffsetBytes, int nBaseMode) {
    static const int whence[] = {SEEK_SET, SEEK_CUR, SEEK_END};
    return nBaseMode >= 0 && nBaseMode <= 2 && lseek((intptr_t)hFile, nOffsetBytes, whence[nBaseMode]) >= 0;
}
uint64_t USB3106A_FILE_GetDiskFreeBytes(char *strDiskName) {
    struct statvfs st;
    return statvfs(strDiskName, &st) ? 0 : (uint64_t)st.f_bavail * st.f_frsize;
}
BOOL USB3106A_FILE_Release(void *hFile) { return close((intptr_t)hFile) == 0; }

/* ---- console and timing ---- */
/* On a terminal, turns off line buffering and echo; gives whether old must be restored. */
static int raw_input(struct termios *old) {
    if (!isatty(0) || tcgetattr(0, old)) return 0;
    struct termios t = *old;
    t.c_lflag &= ~(ICANON | ECHO);
    t.c_cc[VMIN] = 1;
    t.c_cc[VTIME] = 0;
    return tcsetattr(0, TCSANOW, &t) == 0;
}
BOOL USB3106A_AUX_kbhit(void) {
    struct termios old;
    int restore = raw_input(&old);
    struct pollfd p = {0, POLLIN};
    int hit = poll(&p, 1, 0) > 0;
    if (restore) tcsetattr(0, TCSANOW, &old);
    return hit;
}
unsigned char USB3106A_AUX_getch(void) {
    struct termios old;
    int restore = raw_input(&old);
    unsigned char c = 0;
    if (read(0, &c, 1) != 1) c = 0;
    if (restore) tcsetattr(0, TCSANOW, &old);
    return c;
}
BOOL USB3106A_AUX_DelayTime(U32 nMicrosecond) {
    struct timespec t = {nMicrosecond / 1000000, nMicrosecond % 1000000 * 1000L};
    while (nanosleep(&t, &t) && errno == EINTR) {}
    return 1;
}
double USB3106A_AUX_GetCPUTime(int nUnitType, int *pRetUnitType, char *strUnitType) {
    static const double ns[] = {1, 1e3, 1e6, 1e9, 60e9, 3600e9, 86400e9};
    static const char *names[] = {"ns", "us", "ms", "s", "m", "h", "d"};
    double t = now() * 1e9;
    int u = nUnitType;
    if (u < 0 || u > 6)
        for (u = 6; u > 0 && t < ns[u]; u--) {}
    *pRetUnitType = u;
    strcpy(strUnitType, names[u]);
    return t / ns[u];
}
