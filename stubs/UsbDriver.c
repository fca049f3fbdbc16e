/* UsbDriver.c - stand-in for UsbDriver.dll, the USB driver of the MT8855 audio test set.
 * It is not the real driver and drives no device: it simulates one test set, written only from
 * the library's own P/Invoke declarations (MT8855xDriverAPI.vb) and from how the library uses
 * each call. This file holds identity, the timed event queue that ReadEvents serves, settings,
 * Bluetooth inquiry and DUT connection, options, manufacturing, flash and debug-log calls;
 * UsbDriverMeasure.c holds the measurement rounds and their results.
 * DUTs in range: MT8855_STUB_DUTS="0002EE112233=Headset;0002EE445566=Speaker" (address in hex as
 * NAP UAP LAP, then the friendly name); unset means no DUT is in range. MT8855_STUB_DUT_REQUEST (12 hex
 * digits) names one of them that asks to connect while DUT-initiated connections are allowed. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include "UsbDriver.h"

#define PASSWORD "MANUFACTURING-PASSWORD"   /* the one the library itself passes (MT8855.7.vb) */
#define MAX_BATCH 4                          /* events handed out per ReadEvents */
#define QMAX 512
#define MAX_DUTS 16

TestSet S = { .mu = PTHREAD_MUTEX_INITIALIZER };

typedef struct { int id, status, arg; int64_t due; } Pending;
static Pending q[QMAX];
static int qn;

typedef struct { BtAddr addr; char name[21]; } Dut;
static Dut inq[MAX_DUTS];                    /* devices found by the last inquiry */
static int inqN, addrFifo[MAX_DUTS], addrHead, addrTail, nameFifo[MAX_DUTS], nameHead, nameTail;
static BtAddr lastAddr;
static Dut connDut;                          /* the DUT of the last connection; name slot MAX_DUTS */
static BtAddr reqAddr;                       /* the DUT whose connection request was reported */

__attribute__((constructor)) static void init(void)
{
    pthread_condattr_t a;
    pthread_condattr_init(&a);
    pthread_condattr_setclock(&a, CLOCK_MONOTONIC);
    pthread_cond_init(&S.cv, &a);
    strcpy(S.model, "MT8855A");
    strcpy(S.serial, "0000001");
    strcpy(S.sysVer, "V1.29.19_R");
    strcpy(S.bootVer, "B1.03");
    S.inputType = 2; S.audioType = 2; S.rangeAuto = 1; S.range = 1; S.outputType = 2;
    S.speakermV = 1000; S.lineOutmV = 1000; S.btPeak = -300; S.fsLineInmV = 1000; S.lcdContrast = 5;
    S.maxInq = 1; S.inqNames = 1; S.inqTimeout = 16; S.pagingTimeout = 8; S.connTimeout = 32;
    S.refFreq = 1000; S.mode = 1; S.shots = 1; S.outRange = 1; S.lcdState = 2;
}

int64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

/* Queue an event that becomes due after delayMs; the queue stays ordered by due time. */
void post(int id, int status, int delayMs, int arg)
{
    int64_t due = now_ms() + delayMs;
    int i = qn;
    if (qn == QMAX)
        return;
    while (i > 0 && q[i - 1].due > due) {
        q[i] = q[i - 1];
        i--;
    }
    q[i] = (Pending){ id, status, arg, due };
    qn++;
    pthread_cond_broadcast(&S.cv);
}

/* Remove every pending event with this id. */
void drop(int id)
{
    int i, j = 0;
    for (i = 0; i < qn; i++)
        if (q[i].id != id)
            q[j++] = q[i];
    qn = j;
}

void logf_(const char *fmt, ...)
{
    char line[160];
    va_list ap;
    int n, cut = 0;
    if (!S.debugOn)
        return;
    va_start(ap, fmt);
    n = vsnprintf(line, sizeof line, fmt, ap);
    va_end(ap);
    if (n >= (int)sizeof line)
        n = sizeof line - 1;
    if (S.logLen + n > (int)sizeof S.log) {   /* bounded: drop the oldest whole lines */
        int need = S.logLen + n - (int)sizeof S.log;
        char *nl = memchr(S.log + need - 1, '\n', S.logLen - need + 1);
        cut = nl ? nl - S.log + 1 : S.logLen;
        memmove(S.log, S.log + cut, S.logLen - cut);
        S.logLen -= cut;
    }
    memcpy(S.log + S.logLen, line, n);
    S.logLen += n;
}

/* Lock the set and say whether it is connected. */
st_t begin(void)
{
    pthread_mutex_lock(&S.mu);
    return S.connected ? OK : NOT_CONNECTED;
}

st_t begin_pw(const char *password)
{
    st_t st = begin();
    if (st == OK && (!password || strncmp(password, PASSWORD, sizeof PASSWORD) != 0))
        st = BAD_PASSWORD;
    return st;
}

/* Log the call while the debug log is on, keep a failure for GetStoredCommsError, unlock. */
st_t leave(const char *fn, st_t st)
{
    if (st != RX_TIMEOUT || (S.debugFilter & 8))
        logf_("%lld %s %u\n", (long long)now_ms(), fn, st);
    if (st != OK && st != RX_TIMEOUT)
        S.lastErr = st;
    pthread_mutex_unlock(&S.mu);
    return st;
}

/* Copy a string into a fixed char buffer of the declared size, always NUL-terminated. */
static void put(char *dst, int size, const char *src)
{
    if (!dst)
        return;
    memset(dst, 0, size);
    memcpy(dst, src, strnlen(src, size - 1));
}

/* Store a string the library passed, cut to the size of the stored field. */
static void take(char *dst, int size, const char *src)
{
    memset(dst, 0, size);
    if (src)
        memcpy(dst, src, strnlen(src, size - 1));
}

/* Calls that only answer: Success while connected. */
#define ANSWER(name, ...) \
    API st_t name(uint8_t ts, ##__VA_ARGS__) { return leave(#name, begin()); }

/* Calls that answer and queue one event for later. */
#define POSTER(name, id, status, delayMs, ...) \
    API st_t name(uint8_t ts, ##__VA_ARGS__) { st_t st = begin(); if (st == OK) post(id, status, delayMs, 0); return leave(#name, st); }

/* ---------------------------------------------------------------- identity and connection */

API uint32_t GetStoredSystemError(void)
{
    uint32_t e;
    pthread_mutex_lock(&S.mu);
    e = S.sysErr;
    pthread_mutex_unlock(&S.mu);
    return e;
}

API st_t GetStoredCommsError(void)
{
    st_t e;
    pthread_mutex_lock(&S.mu);
    e = S.lastErr;
    pthread_mutex_unlock(&S.mu);
    return e;
}

API void GetDllVersion(char *version)
{
    put(version, 19, "1.0.0 stand-in");
}

API st_t LookForTestSets(uint32_t *count, DevIdInfo *sets)
{
    pthread_mutex_lock(&S.mu);
    SET(count, 1);
    if (sets) {
        memset(sets, 0, 25 * sizeof *sets);
        sets[0].valid = 1;
        memcpy(sets[0].product, S.model, sizeof S.model);
        memcpy(sets[0].serial, S.serial, sizeof S.serial);
        sets[0].codeType = 'M';
    }
    return leave("LookForTestSets", OK);
}

API st_t ConnectToAudioTestSet(uint8_t ts)
{
    pthread_mutex_lock(&S.mu);
    S.connected = 1;
    S.sysErr = 0;
    S.measuring = S.inquiring = S.dutConnected = 0;
    qn = addrHead = addrTail = nameHead = nameTail = 0;
    return leave("ConnectToAudioTestSet", OK);
}

API st_t DisconnectFromAudioTestSet(uint8_t ts)
{
    st_t st = begin();
    if (st == OK) {
        S.connected = S.measuring = S.inquiring = S.dutConnected = 0;
        qn = 0;
        pthread_cond_broadcast(&S.cv);
    }
    return leave("DisconnectFromAudioTestSet", st);
}

API st_t ReadTestSetId(uint8_t ts, char *model, char *serial, char *sysVer, char *armVer, char *radioVer, char *btAddr)
{
    st_t st = begin();
    if (st == OK) {
        put(model, 8, S.model);
        put(serial, 8, S.serial);
        put(sysVer, 19, S.sysVer);
        put(armVer, 19, "A1.29.19");
        put(radioVer, 19, "R22.1");
        put(btAddr, 15, "0002EE8855A0");
    }
    return leave("ReadTestSetId", st);
}

/* Any class library version the library sends is compatible; the numbers are left as sent. */
API st_t CheckClassLibCompatibility(uint8_t ts, int32_t *compatible, uint16_t *major, uint16_t *minor, uint16_t *release)
{
    st_t st = begin();
    if (st == OK)
        SET(compatible, 1);
    return leave("CheckClassLibCompatibility", st);
}

/* ---------------------------------------------------------------- event queue */

static void deliver(const Pending *p)
{
    switch (p->id) {
    case EV_INQUIRY:
        if (p->status == 1 && addrTail < MAX_DUTS)
            addrFifo[addrTail++] = p->arg;
        else if (p->status == 2) {
            if (nameHead == nameTail)
                nameHead = nameTail = 0;      /* every name read: the queue starts again */
            if (nameTail < MAX_DUTS)
                nameFifo[nameTail++] = p->arg;
        } else if ((p->status == 3 && !p->arg) || p->status == 5)
            S.inquiring = 0;
        break;
    case EV_CONNECTED:
        S.dutConnected = p->status == 1;
        break;
    case EV_DUT_REQUEST:
        lastAddr = reqAddr;                   /* ReadInqAddr gives the requesting DUT */
        break;
    case EV_DISCONNECTED:
        S.dutConnected = 0;
        break;
    case EV_MEAS_DATA:
        record_delivered(p->arg);
        break;
    case EV_ROUND_DONE:
        S.round++;
        if (S.measuring) {
            if (S.mode == 1 && S.round >= (S.shots ? S.shots : 1)) {
                S.measuring = 0;
                post(EV_MEAS_STOPPED, 0, 20, 0);
            } else {
                start_round(100);
            }
        }
        break;
    }
}

/* Waits up to 100 ms for a due event; after DisconnectFromAudioTestSet it answers SystemError
 * with stored system error 995 (operation aborted), which ends the library's event worker. */
API st_t ReadEvents(uint8_t ts, uint8_t *numEvents, Event *events)
{
    int n = 0;
    int64_t deadline = now_ms() + 100, t;
    struct timespec w;
    pthread_mutex_lock(&S.mu);
    while (S.connected && (t = now_ms()) < deadline && (qn == 0 || q[0].due > t)) {
        int64_t until = (qn && q[0].due < deadline) ? q[0].due : deadline;
        clock_gettime(CLOCK_MONOTONIC, &w);
        w.tv_sec += (until - t) / 1000;
        w.tv_nsec += ((until - t) % 1000) * 1000000;
        if (w.tv_nsec >= 1000000000) {
            w.tv_sec++;
            w.tv_nsec -= 1000000000;
        }
        pthread_cond_timedwait(&S.cv, &S.mu, &w);
    }
    if (!S.connected) {
        S.sysErr = 995;
        SET(numEvents, 0);
        return leave("ReadEvents", SYS_ERROR);
    }
    t = now_ms();
    while (n < MAX_BATCH && qn && q[0].due <= t) {
        Pending p = q[0];
        memmove(q, q + 1, --qn * sizeof *q);
        if (events) {
            events[n].id = p.id;
            events[n].status = p.status;
        }
        n++;
        deliver(&p);
    }
    SET(numEvents, n);
    return leave("ReadEvents", n ? OK : RX_TIMEOUT);
}

/* ---------------------------------------------------------------- options: a licence check, nothing is enabled */

static int option_known(int32_t id)
{
    return id == 0x20 || id == 0x21;   /* PesqMeasurement, AstsFiles */
}

API st_t EnableOption(uint8_t ts, int32_t id, uint32_t code, int32_t *opStatus)
{
    st_t st = begin();
    if (st == OK) {
        SET(opStatus, option_known(id) ? 2 : 1);   /* InvalidOptionEnableCode / InvalidOptionId */
        st = FAILURE;
    }
    return leave("EnableOption", st);
}

API st_t DisableOption(uint8_t ts, int32_t id, int32_t *opStatus)
{
    st_t st = begin();
    if (st == OK) {
        SET(opStatus, option_known(id) ? 4 : 1);   /* OptionAlreadyDisabled / InvalidOptionId */
        st = FAILURE;
    }
    return leave("DisableOption", st);
}

ANSWER(DisableAllOptions)

API st_t ReadOptionState(uint8_t ts, int32_t id, int32_t *opStatus, int32_t *enabled)
{
    st_t st = begin();
    if (st == OK) {
        SET(enabled, 0);
        SET(opStatus, option_known(id) ? 0 : 1);
        if (!option_known(id))
            st = FAILURE;
    }
    return leave("ReadOptionState", st);
}

/* ---------------------------------------------------------------- audio routing and levels */

API st_t UseAnalogueAudioOnly(uint8_t ts)
{
    st_t st = begin();
    if (st == OK)
        S.btMode = 0;
    return leave("UseAnalogueAudioOnly", st);
}

API st_t UseBluetoothConnection(uint8_t ts)
{
    st_t st = begin();
    if (st == OK)
        S.btMode = 1;
    return leave("UseBluetoothConnection", st);
}

SETTER(SetAnalogueAudioInput, int32_t, inputType)
SETTER(SetAnalogueAudioSamplingFrequency, int32_t, analogueFs)
SETTER(SetAnalogueAudioType, int32_t, audioType)
SETTER(SetPhantomPowerSupplyState, int32_t, phantom)
SETTER(SetDigitalFullScaleLineInLevel, uint16_t, fsLineInmV)
SETTER(SetAnalogueAudioOutput, int32_t, outputType)
SETTER(SetSpeakerOutputVolume, uint16_t, speakermV)
SETTER(SetBluetoothDigitalOutputPeakLevel, int16_t, btPeak)
SETTER(SetLineOutLevel, uint16_t, lineOutmV)
SETTER(SetBluetoothPowerLevel, int32_t, btPower)
SETTER(SetMonitorSpkrSrc, int32_t, monitorSrc)
SETTER(SetMonitorSpkrVolume, uint8_t, monitorVol)
SETTER(SetLcdContrast, uint8_t, lcdContrast)
SETTER(SetPassThroughState, int32_t, passThrough)

API st_t SetAnalogueInputRange(uint8_t ts, int32_t rangingType, uint8_t range)
{
    st_t st = begin();
    if (st == OK) {
        S.rangeAuto = rangingType == 1;
        S.range = range;
    }
    return leave("SetAnalogueInputRange", st);
}

API st_t SetSpeakerMicrophoneCalibrationEnabled(uint8_t ts, int32_t calType, int32_t enabled)
{
    st_t st = begin();
    if (st == OK)
        S.calEnabled[calType & 1] = enabled != 0;
    return leave("SetSpeakerMicrophoneCalibrationEnabled", st);
}

API st_t GetLcdContrast(uint8_t ts, uint8_t *contrast)
{
    st_t st = begin();
    if (st == OK)
        SET(contrast, S.lcdContrast);
    return leave("GetLcdContrast", st);
}

API st_t SetCalData(uint8_t ts, int32_t calType, int32_t numRecords, const CalData *data)
{
    st_t st = begin();
    if (st == OK && (numRecords < 0 || (numRecords > 0 && !data)))
        st = FAILURE;
    if (st == OK)
        S.calRecords[calType & 1] = numRecords;
    return leave("SetCalData", st);
}

/* ---------------------------------------------------------------- Bluetooth settings */

SETTER(SetInqFriendlyNameState, int32_t, inqNames)
SETTER(SetMaxInqResp, uint8_t, maxInq)
SETTER(SetInqTimeout, uint8_t, inqTimeout)
SETTER(SetInqFilter, int32_t, inqFilter)
SETTER(SetDutAddress, BtAddr, dutAddr)
SETTER(SetBluetoothProfile, int32_t, profile)
SETTER(SetA2dpRole, int32_t, a2dpRole)
SETTER(SetA2dpSamplingFreq, int32_t, a2dpFs)
SETTER(SetHspHfpRole, int32_t, hsRole)
SETTER(SetRingRequiredState, int32_t, ring)
SETTER(SetDutInput, int32_t, dutPart)
SETTER(SetPairingState, int32_t, pairing)
SETTER(SetPagingTimeout, uint8_t, pagingTimeout)
SETTER(SetConnectionTimeout, uint8_t, connTimeout)

API st_t SetScoType(uint8_t ts, int32_t pktType, int32_t voiceSetting)
{
    st_t st = begin();
    if (st == OK) {
        S.scoPkt = pktType;
        S.scoVoice = voiceSetting;
    }
    return leave("SetScoType", st);
}

/* The last call of a profile update: the set reports the profile configured. */
API st_t SetAudioTestSetFn(uint8_t ts, int32_t fn)
{
    st_t st = begin();
    if (st == OK) {
        S.tsFn = fn;
        post(EV_PROFILE_DONE, 0, 50, 0);
    }
    return leave("SetAudioTestSetFn", st);
}

API st_t SetPairingPassKey(uint8_t ts, uint8_t length, const char *passkey)
{
    st_t st = begin();
    if (st == OK) {
        memset(S.passKey, 0, sizeof S.passKey);
        if (passkey)
            memcpy(S.passKey, passkey, length < 16 ? length : 16);
    }
    return leave("SetPairingPassKey", st);
}

/* ---------------------------------------------------------------- inquiry and DUT connection */

/* Parse MT8855_STUB_DUTS: entries "NNNNUULLLLLL=Name" separated by ';'. */
static int load_duts(Dut *d, int max)
{
    const char *s = getenv("MT8855_STUB_DUTS");
    int n = 0;
    while (s && *s && n < max) {
        const char *end = strchr(s, ';');
        size_t len = end ? (size_t)(end - s) : strlen(s), i;
        unsigned long long v = 0;
        int ok = len >= 12 && (len == 12 || s[12] == '=');
        for (i = 0; ok && i < 12; i++) {
            char c = s[i];
            int h = c >= '0' && c <= '9' ? c - '0' : c >= 'a' && c <= 'f' ? c - 'a' + 10 : c >= 'A' && c <= 'F' ? c - 'A' + 10 : -1;
            ok = h >= 0;
            v = v << 4 | (unsigned)h;
        }
        if (ok) {
            size_t nameLen = len > 13 ? len - 13 : 0;
            d[n].addr = (BtAddr){ .lap = v & 0xFFFFFF, .uap = v >> 24 & 0xFF, .nap = v >> 32 };
            memset(d[n].name, 0, sizeof d[n].name);
            memcpy(d[n].name, s + 13 * (len > 12), nameLen < 20 ? nameLen : 20);
            n++;
        }
        s = end ? end + 1 : NULL;
    }
    return n;
}

/* Whether a DUT at this address is in range; found (when not NULL) gets it. */
static int find_dut(BtAddr a, Dut *found)
{
    Dut d[MAX_DUTS];
    int i, n = load_duts(d, MAX_DUTS);
    for (i = 0; i < n; i++)
        if (d[i].addr.lap == (a.lap & 0xFFFFFF) && d[i].addr.uap == a.uap && d[i].addr.nap == a.nap) {
            *found = d[i];
            return 1;
        }
    return 0;
}

static int timeout_ms(int units)   /* paging timeout units of 0.625 s */
{
    return (units ? units : 8) * 625;
}

API st_t PerformInquiry(uint8_t ts)
{
    st_t st = begin();
    if (st == OK) {
        int i, t = 0;
        drop(EV_INQUIRY);
        inqN = load_duts(inq, MAX_DUTS);
        if (S.maxInq && inqN > S.maxInq)
            inqN = S.maxInq;
        addrHead = addrTail = nameHead = nameTail = 0;
        S.inquiring = 1;
        for (i = 0; i < inqN; i++)
            post(EV_INQUIRY, 1, t += 300, i);
        post(EV_INQUIRY, 3, t += 200, S.inqNames);    /* arg: name discovery follows */
        if (S.inqNames) {                              /* started, one name per device, complete */
            post(EV_INQUIRY, 4, t += 100, 0);
            for (i = 0; i < inqN; i++)
                post(EV_INQUIRY, 2, t += 200, i);
            post(EV_INQUIRY, 5, t + 200, 0);
        }
    }
    return leave("PerformInquiry", st);
}

API st_t ReadInqAddr(uint8_t ts, BtAddr *addr)
{
    st_t st = begin();
    if (st == OK) {
        if (addrHead < addrTail)
            lastAddr = inq[addrFifo[addrHead++]].addr;
        SET(addr, lastAddr);
    }
    return leave("ReadInqAddr", st);
}

API st_t ReadInqName(uint8_t ts, BtAddr *addr, char *friendlyName)
{
    st_t st = begin();
    if (st == OK) {
        int k = nameHead < nameTail ? nameFifo[nameHead++] : -1;
        const Dut *d = k < 0 ? NULL : k == MAX_DUTS ? &connDut : &inq[k];
        SET(addr, d ? d->addr : lastAddr);
        put(friendlyName, 21, d ? d->name : "");
    }
    return leave("ReadInqName", st);
}

API st_t CancelInquiry(uint8_t ts)
{
    st_t st = begin();
    if (st == OK && S.inquiring) {
        drop(EV_INQUIRY);
        S.inquiring = 0;
        post(EV_INQUIRY, 7, 50, 0);
    }
    return leave("CancelInquiry", st);
}

POSTER(PerformPassThroughCalibration, EV_PASS_CAL, 0, 500)
/* MT8855_STUB_DUT_REQUEST="0002EE112233" names a DUT in range that asks to connect: while
 * DUT-initiated connections are allowed, its request is reported; accepting connects to it. */
API st_t SetAllowDutInitiatedConnectionState(uint8_t ts, int32_t allow)
{
    st_t st = begin();
    if (st == OK) {
        const char *req = getenv("MT8855_STUB_DUT_REQUEST");
        unsigned long long v = req && strlen(req) == 12 ? strtoull(req, NULL, 16) : 0;
        S.allowDutConn = allow;
        if (allow && v) {
            reqAddr = (BtAddr){ .lap = v & 0xFFFFFF, .uap = v >> 24 & 0xFF, .nap = v >> 32 };
            post(EV_DUT_REQUEST, 0, 300, 0);
        }
    }
    return leave("SetAllowDutInitiatedConnectionState", st);
}

API st_t AcceptDutInitiatedConnection(uint8_t ts, int32_t state)
{
    st_t st = begin();
    if (st == OK && state && find_dut(reqAddr, &connDut)) {
        post(EV_CONNECTED, 1, 600, 0);
        post(EV_INQUIRY, 2, 700, MAX_DUTS);
    }
    return leave("AcceptDutInitiatedConnection", st);
}

/* Connects with audio to the DUT set by SetDutAddress when it is in range and then reports its
 * name (an inquiry name event while connected), else pages until the paging timeout and reports
 * a page timeout. */
API st_t ConnectToDut(uint8_t ts)
{
    st_t st = begin();
    if (st == OK) {
        if (find_dut(S.dutAddr, &connDut)) {
            post(EV_CONNECTED, 1, 600, 0);
            post(EV_INQUIRY, 2, 700, MAX_DUTS);
        } else
            post(EV_CONNECTED, 10, timeout_ms(S.pagingTimeout), 0);
    }
    return leave("ConnectToDut", st);
}

API st_t DisconnectFromDut(uint8_t ts)
{
    st_t st = begin();
    if (st == OK) {
        drop(EV_CONNECTED);
        post(EV_DISCONNECTED, 0, 200, 0);
    }
    return leave("DisconnectFromDut", st);
}

/* The command text is not read: the library may pass it without a terminating NUL. */
API st_t SendAtCommandToDut(uint8_t ts, const char *cmd)
{
    st_t st = begin();
    if (st == OK)
        post(EV_AT_CMD, S.dutConnected ? 0 : 0xFFFF, 100, 0);
    return leave("SendAtCommandToDut", st);
}

/* ---------------------------------------------------------------- PESQ and audio streaming: behind the PESQ option */

ANSWER(SendPesqMeasurementComplete)
ANSWER(StopPesqAutoCalibration)
ANSWER(StopPesqManualCalibration)
ANSWER(StartAudioStreaming)
/* The PESQ option is not enabled, so a calibration stops at once. */
POSTER(StartPesqAutoCalibration, EV_PESQ_AUTO_STOPPED, 0, 100)
POSTER(StartPesqManualCalibration, EV_PESQ_MANUAL_STOPPED, 0, 100, uint16_t fullScaleVoltage)

/* No calibration ever completes, so there is no result to read. */
static st_t no_cal_result(const char *fn, void *r, size_t size)
{
    st_t st = begin();
    if (st == OK) {
        if (r)
            memset(r, 0, size);
        st = FAILURE;
    }
    return leave(fn, st);
}

API st_t ReadPesqAutoCalibrationResults(uint8_t ts, PesqAutoCal *r) { return no_cal_result("ReadPesqAutoCalibrationResults", r, sizeof *r); }
API st_t ReadPesqManualCalibrationResults(uint8_t ts, PesqManualCal *r) { return no_cal_result("ReadPesqManualCalibrationResults", r, sizeof *r); }

API st_t ReadPesqLockCode(uint8_t ts, uint32_t *lockCode)
{
    st_t st = begin();
    if (st == OK)
        SET(lockCode, 0);
    return leave("ReadPesqLockCode", st);
}

API st_t SendAudioSamples(uint8_t ts, int32_t type, uint32_t numSamples, const int16_t *data)
{
    st_t st = begin();
    if (st == OK && numSamples && !data)
        st = FAILURE;
    return leave("SendAudioSamples", st);
}

/* No audio path is simulated: the samples read back are silence. */
API st_t ReadAudioSamples(uint8_t ts, uint32_t numSamples, int16_t *data)
{
    st_t st = begin();
    if (st == OK && numSamples && !data)
        st = FAILURE;
    if (st == OK && data)
        memset(data, 0, numSamples * sizeof *data);
    return leave("ReadAudioSamples", st);
}

/* ---------------------------------------------------------------- flash */

API st_t ReadBootloaderVersion(uint8_t ts, char *version)
{
    st_t st = begin();
    if (st == OK)
        put(version, 19, S.bootVer);
    return leave("ReadBootloaderVersion", st);
}

/* Accepts records of at most 16 data bytes; a NULL record array is fine for the control records. */
API st_t Bootload(uint8_t ts, BootInfo info, uint16_t numRecords, const BootData *data)
{
    st_t st = begin();
    int i;
    if (st == OK && info.type >= 0 && info.type <= 7) {
        for (i = 0; data && i < numRecords; i++) {
            if (data[i].length > 16)
                st = FAILURE;
            else
                S.flashBytes += data[i].length;
        }
        if (!data && numRecords)
            st = FAILURE;
    } else if (st == OK) {
        st = FAILURE;
    }
    return leave("Bootload", st);
}

/* Type 0 (ArmErase) starts the erase and returns the total; type 1 (ArmEraseStatus) the progress. */
API st_t EraseArmFlash(uint8_t ts, uint8_t type, uint8_t *sectors)
{
    st_t st = begin();
    if (st == OK && type == 0) {
        S.eraseTotal = 16;
        S.eraseDone = 0;
        SET(sectors, S.eraseTotal);
    } else if (st == OK && type == 1) {
        S.eraseDone += S.eraseDone < S.eraseTotal ? 2 : 0;
        SET(sectors, S.eraseDone);
    } else if (st == OK) {
        st = FAILURE;
    }
    return leave("EraseArmFlash", st);
}

API st_t Bc05DataComplete(uint8_t ts, uint8_t *timeRemaining)
{
    st_t st = begin();
    if (st == OK)
        SET(timeRemaining, 0);
    return leave("Bc05DataComplete", st);
}

/* ---------------------------------------------------------------- manufacturing: password checked */

API st_t CheckPassword(const char *password)
{
    pthread_mutex_lock(&S.mu);
    return leave("CheckPassword", password && strncmp(password, PASSWORD, sizeof PASSWORD) == 0 ? OK : BAD_PASSWORD);
}

static st_t identity(const char *fn, const char *password, char *field, int size, const char *value)
{
    st_t st = begin_pw(password);
    if (st == OK)
        take(field, size, value);
    return leave(fn, st);
}

API st_t SetSerialNum(uint8_t ts, const char *password, const char *v) { return identity("SetSerialNum", password, S.serial, sizeof S.serial, v); }
API st_t SetModelType(uint8_t ts, const char *password, const char *v) { return identity("SetModelType", password, S.model, sizeof S.model, v); }
API st_t SetSystemVersion(uint8_t ts, const char *password, const char *v) { return identity("SetSystemVersion", password, S.sysVer, sizeof S.sysVer, v); }

/* Password-checked setters: store the value and answer Success for the right password. */
#define PW_SETTER(name, T, field) \
    API st_t name(uint8_t ts, const char *password, T v) { st_t st = begin_pw(password); if (st == OK) S.field = v; return leave(#name, st); }

PW_SETTER(SetManualOutputRangingState, int32_t, manualRanging)
PW_SETTER(SetManualOutputRange, uint8_t, outRange)
PW_SETTER(SetManualOutputDacAttenuation, uint16_t, dacAtten)
PW_SETTER(SetLcdContrastDac, uint16_t, lcdDac)

static st_t rf_atten(const char *fn, const char *password, uint16_t dac, int32_t level)
{
    st_t st = begin_pw(password);
    if (st == OK)
        S.rfAtten[level & 1] = dac;
    return leave(fn, st);
}

API st_t SetRfAtten(uint8_t ts, const char *password, uint16_t dac, int32_t level) { return rf_atten("SetRfAtten", password, dac, level); }
API st_t StoreRfAtten(uint8_t ts, const char *password, uint16_t dac, int32_t level) { return rf_atten("StoreRfAtten", password, dac, level); }

static st_t radio_test(const char *fn, const char *password, int on)
{
    st_t st = begin_pw(password);
    if (st == OK)
        S.radioTest = on;
    return leave(fn, st);
}

API st_t EnterBluetoothRadioTestMode(uint8_t ts, const char *password) { return radio_test("EnterBluetoothRadioTestMode", password, 1); }
API st_t LeaveBluetoothRadioTestMode(uint8_t ts, const char *password) { return radio_test("LeaveBluetoothRadioTestMode", password, 0); }

/* Per channel: the stored output range and DAC attenuation; the resonator gain is fixed at 1.0. */
API st_t ReadCurrentOutputRangeSettings(uint8_t ts, const char *password, uint8_t *range, uint16_t *atten, uint32_t *gain)
{
    st_t st = begin_pw(password);
    int ch;
    for (ch = 0; st == OK && ch < 2; ch++) {
        if (range)
            range[ch] = S.outRange;
        if (atten)
            atten[ch] = S.dacAtten;
        if (gain)
            gain[ch] = 1000000;
    }
    return leave("ReadCurrentOutputRangeSettings", st);
}

API st_t StoreLcdContrastDacCalValue(uint8_t ts, const char *password, int32_t point, uint16_t dac)
{
    st_t st = begin_pw(password);
    if (st == OK && (point < 0 || point > 2))
        st = FAILURE;
    if (st == OK)
        S.lcdCal[point] = dac;
    return leave("StoreLcdContrastDacCalValue", st);
}

API st_t ReadLcdContrastDacCalValue(uint8_t ts, const char *password, int32_t point, uint16_t *dac)
{
    st_t st = begin_pw(password);
    if (st == OK && (point < 0 || point > 2))
        st = FAILURE;
    if (st == OK)
        SET(dac, S.lcdCal[point]);
    return leave("ReadLcdContrastDacCalValue", st);
}

static st_t lcd_state(const char *fn, const char *password, int state)
{
    st_t st = begin_pw(password);
    if (st == OK)
        S.lcdState = state;
    return leave(fn, st);
}

API st_t TurnAllLcdPixelsOn(uint8_t ts, const char *password) { return lcd_state("TurnAllLcdPixelsOn", password, 0); }
API st_t TurnAllLcdPixelsOff(uint8_t ts, const char *password) { return lcd_state("TurnAllLcdPixelsOff", password, 1); }
API st_t RestoreLcd(uint8_t ts, const char *password) { return lcd_state("RestoreLcd", password, 2); }

/* ---------------------------------------------------------------- debug log */

API int32_t ReadDebugStatusState(uint8_t ts)
{
    int32_t on;
    pthread_mutex_lock(&S.mu);
    on = S.debugOn;
    pthread_mutex_unlock(&S.mu);
    return on;
}

API uint16_t ReadDebugStatusFilter(uint8_t ts)
{
    uint16_t f;
    pthread_mutex_lock(&S.mu);
    f = S.debugFilter;
    pthread_mutex_unlock(&S.mu);
    return f;
}

API uint16_t ClearDebugLog(uint8_t ts)
{
    pthread_mutex_lock(&S.mu);
    S.logLen = 0;
    pthread_mutex_unlock(&S.mu);
    return OK;
}

API uint16_t ReadDebugLogSize(uint8_t ts)
{
    uint16_t n;
    pthread_mutex_lock(&S.mu);
    n = S.logLen;
    pthread_mutex_unlock(&S.mu);
    return n;
}

API st_t SetDebugStatusState(uint8_t ts, int32_t state)
{
    pthread_mutex_lock(&S.mu);
    S.debugOn = state != 0;
    return leave("SetDebugStatusState", OK);
}

API st_t SetDebugStatusFilter(uint8_t ts, uint16_t filter)
{
    pthread_mutex_lock(&S.mu);
    S.debugFilter = filter;
    return leave("SetDebugStatusFilter", OK);
}

API uint16_t ReadDebugLogBlock(uint8_t ts, uint16_t start, uint16_t length, uint8_t *buffer)
{
    int n = 0;
    pthread_mutex_lock(&S.mu);
    if (buffer && start < S.logLen) {
        n = S.logLen - start < length ? S.logLen - start : length;
        memcpy(buffer, S.log + start, n);
    }
    pthread_mutex_unlock(&S.mu);
    return n;
}
