/* UsbDriver.h - shared part of the stand-in for UsbDriver.dll, the USB driver of the MT8855 audio
 * test set. It is not the real driver: it simulates one test set and is written only from the
 * library's own P/Invoke declarations (MT8855xDriverAPI.vb) and from how the library calls them.
 * Layouts follow the declarations as Mono marshals them on Linux x86-64: no CharSet (1-byte
 * chars), Boolean = 4-byte int, enums = int32 unless declared As Byte/UInt16, ByRef = pointer. */
#ifndef USBDRIVER_H
#define USBDRIVER_H

#include <stdint.h>
#include <pthread.h>

#define API __attribute__((visibility("default")))
#define SET(p, v) do { if (p) *(p) = (v); } while (0)
/* Plain setters: store the value and answer Success while connected. */
#define SETTER(name, T, field) \
    API st_t name(uint8_t ts, T v) { st_t st = begin(); if (st == OK) S.field = v; return leave(#name, st); }

/* UsbCmdStatusCode (As UInt16) */
typedef uint16_t st_t;
enum { OK = 0, NOT_CONNECTED = 2, SYS_ERROR = 3, BAD_PASSWORD = 8, RX_TIMEOUT = 11, FAILURE = 0xFFFF };

/* UsbEventId values the stand-in raises */
enum {
    EV_INQUIRY = 0, EV_CONNECTED = 3, EV_DISCONNECTED = 4, EV_AT_CMD = 6,
    EV_MEAS_DATA = 8, EV_MEAS_STOPPED = 10, EV_PROFILE_DONE = 11, EV_DUT_REQUEST = 14, EV_ROUND_DONE = 15,
    EV_PASS_CAL = 16, EV_MEAS_STARTED = 17, EV_PESQ_AUTO_STOPPED = 23, EV_PESQ_MANUAL_STOPPED = 25
};

/* MeasId */
enum { M_LEVEL, M_THDN, M_THD, M_SINAD, M_SEP, M_PHASE, M_FREQRESP, M_FFT, M_VSLEVEL, M_VSFREQ, M_PESQ, M_COUNT };

typedef struct { uint32_t lap; uint8_t uap; uint16_t nap; } BtAddr;
typedef struct { int32_t valid; char product[23]; char serial[8]; uint8_t codeType; } DevIdInfo;
typedef struct { int32_t id, status; } Event;
typedef struct { uint16_t freq; int32_t response; } CalData;
typedef struct { int32_t measMode, freqState[4]; uint16_t freq[4]; int32_t avgState; uint8_t avgNum; } LevelCfg;
typedef struct { int32_t units, avgState; uint8_t avgNum; } ThdNCfg;
typedef struct { int32_t harmonicSelection; uint8_t numHarmonics; int32_t units, avgState; uint8_t avgNum; } ThdCfg;
typedef struct { int32_t avgState; uint8_t avgNum; } AvgCfg;  /* SinadMeasCfg, StereoPhaseMeasCfg */
typedef struct { int32_t channel, avgState; uint8_t avgNum; } SepCfg;
/* FreqRespMeasCfg, ThdPlusNVsLevelMeasCfg and ThdPlusNVsFreqMeasCfg share one layout:
 * head (measType / freq / level) @0, refFreq or units @4, avgState @8, avgNum @12, count @13, list @14 */
typedef struct { int32_t measType; uint16_t refFreq; int32_t avgState; uint8_t avgNum, numFreqs; uint16_t freqList[201]; } FreqRespCfg;
typedef struct { uint16_t head; int32_t units, avgState; uint8_t avgNum, count; uint16_t list[201]; } SweepCfg;
typedef struct { uint16_t pointNum; int32_t left, right; } GraphPoint;
typedef struct { int32_t ref, rel[4]; } LevelResult;
typedef struct { uint16_t sampleRate, size; uint32_t fullScale; } FftInfo;
typedef struct { int32_t lastDataSet; uint64_t left[128], right[128]; } FftResult;
typedef struct { uint8_t inputRange; uint16_t outputDacAtten; uint8_t outputRange; int32_t avgState; uint8_t avgNum; } PesqCfg;
typedef struct { int32_t levelDifference; uint8_t inputRange; uint16_t outputDacAtten; uint8_t outputRange; } PesqAutoCal;
typedef struct { uint8_t inputRange; uint16_t outputDacAtten; uint8_t outputRange; } PesqManualCal;
typedef struct { int32_t type; uint16_t dataSize; } BootInfo;
typedef struct { uint8_t length; uint32_t address; uint8_t data[16]; } BootData;

_Static_assert(sizeof(BtAddr) == 8 && sizeof(DevIdInfo) == 36 && sizeof(Event) == 8 && sizeof(CalData) == 8, "layout");
_Static_assert(sizeof(LevelCfg) == 36 && sizeof(ThdNCfg) == 12 && sizeof(ThdCfg) == 20 && sizeof(AvgCfg) == 8, "layout");
_Static_assert(sizeof(SepCfg) == 12 && sizeof(FreqRespCfg) == 416 && sizeof(SweepCfg) == 416, "layout");
_Static_assert(sizeof(GraphPoint) == 12 && sizeof(LevelResult) == 20 && sizeof(FftInfo) == 8, "layout");
_Static_assert(sizeof(FftResult) == 2056 && sizeof(PesqCfg) == 16 && sizeof(PesqAutoCal) == 12, "layout");
_Static_assert(sizeof(PesqManualCal) == 6 && sizeof(BootInfo) == 8 && sizeof(BootData) == 24, "layout");

/* The one simulated test set. Every field is guarded by S.mu. */
typedef struct {
    pthread_mutex_t mu;
    pthread_cond_t cv;
    int connected, sysErr, lastErr;
    char model[8], serial[8], sysVer[19], bootVer[19];
    /* audio routing and levels */
    int btMode, inputType, analogueFs, audioType, phantom, rangeAuto, range, outputType, passThrough;
    int speakermV, lineOutmV, btPeak, fsLineInmV, monitorSrc, monitorVol, lcdContrast;
    int calEnabled[2], calRecords[2];
    /* Bluetooth */
    int btPower, inqNames, maxInq, inqTimeout, inqFilter, profile, a2dpRole, a2dpFs, hsRole, ring;
    int scoPkt, scoVoice, dutPart, tsFn, pairing, pagingTimeout, connTimeout, allowDutConn;
    int inquiring, dutConnected;
    char passKey[17];
    BtAddr dutAddr;
    /* measurements */
    int measOn[M_COUNT], mode, shots, refFreq, resolution, fftMode, measuring, round;
    LevelCfg level; ThdNCfg thdn; ThdCfg thd; AvgCfg sinad, phase; SepCfg sep;
    FreqRespCfg freqResp; SweepCfg vsLevel, vsFreq; PesqCfg pesq;
    /* manufacturing, flash, debug log */
    int rfAtten[2], radioTest, manualRanging, outRange, dacAtten, lcdDac, lcdCal[3], lcdState;
    int eraseTotal, eraseDone, flashBytes, debugOn, debugFilter, logLen;
    char log[4096];
} TestSet;

extern TestSet S;

int64_t now_ms(void);
st_t begin(void);
st_t begin_pw(const char *password);
void post(int id, int status, int delayMs, int arg);
void drop(int id);
st_t leave(const char *fn, st_t st);
void logf_(const char *fmt, ...);

/* Measure.c */
int round_records(void);
void start_round(int delayMs);
void record_delivered(int record);

#endif
