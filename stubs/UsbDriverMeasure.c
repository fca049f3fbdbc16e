/* UsbDriverMeasure.c - measurement part of the stand-in for UsbDriver.dll, the USB driver of the
 * MT8855 audio test set. It is not the real driver: written only from the library's P/Invoke
 * declarations (MT8855xDriverAPI.vb) and from how the library reads the results
 * (InstrMeasurementResults.vb). Results are computed from what was configured - frequencies,
 * output level, which measurements are on, the audio routing - through a simple DUT model: a
 * band-pass response, level-dependent distortion and a fixed noise floor. */
#include <math.h>
#include <string.h>
#include "UsbDriver.h"

#define DUT_FS_V 1.0                        /* DUT full scale: 0 dBFS over Bluetooth is 1 V rms */
#define FFT_MAX_DIGITAL 4.757415831074369e18  /* the library's FFT normalisation constants */
#define FFT_MAX_ANALOGUE 4.5370252905601203e18

static int recFifo[64], recRound[64], recHead, recTail;
static int fftBlock = -1;                   /* next FFT block to hand out, -1 when none is pending */

/* ---------------------------------------------------------------- the simulated audio path */

/* 1 when the analyser measures audio received over Bluetooth (digital, dBFS), 0 when it measures
 * its analogue input (volts); the rule the library itself uses to scale the results. */
static int rx_digital(void)
{
    if (!S.btMode)
        return 0;
    if (S.profile == 0)                     /* A2DP: the test set as sink */
        return S.a2dpRole == 0;
    if (S.profile == 3)                     /* SCO/eSCO only: the test set as analyser */
        return S.tsFn == 1;
    return S.hsRole == 0 ? S.dutPart == 0 : S.tsFn == 1;   /* HSP/HFP gateway on the DUT microphone, or device as analyser */
}

static int narrowband(void)
{
    return S.btMode && S.profile != 0;
}

static double sample_rate(void)
{
    if (rx_digital())
        return narrowband() ? 8000 : S.a2dpFs ? 44100 : 48000;
    return S.analogueFs ? 44100 : 48000;
}

/* Band-pass response of the DUT: 2nd-order high-pass and low-pass, narrow for voice profiles. */
static double response(double f)
{
    double lo = narrowband() ? 300 : 50, hi = narrowband() ? 3400 : 15000;
    double x = (f / lo) * (f / lo), y = (f / hi) * (f / hi);
    if (f <= 0 || f >= sample_rate() / 2)
        return 0;
    return x / sqrt(1 + x * x) / sqrt(1 + y * y);
}

/* The stimulus in volts at the DUT: the Bluetooth peak level (dBFS * 100) when the test set
 * sends over Bluetooth, else the millivolts of the analogue output in use. */
static double stimulus(void)
{
    if (S.btMode && !rx_digital())
        return DUT_FS_V * pow(10, S.btPeak / 2000.0);
    return S.outputType == 1 ? S.speakermV / 1000.0 : S.outputType == 2 ? S.lineOutmV / 1000.0 : 0;
}

/* A level of the THD+N graphs in volts at the DUT: dBFS * 100 without its sign over Bluetooth,
 * else millivolts. */
static double sweep_level(unsigned u)
{
    return S.btMode && !rx_digital() ? DUT_FS_V * pow(10, -(double)u / 2000) : u / 1000.0;
}

static double noise(void)
{
    return rx_digital() ? (narrowband() ? 1e-3 : 3e-5) : 20e-6;
}

typedef struct { double s, n, d, thdSel, thdAll; } Tone;   /* signal, noise in volts or full-scale ratio */

/* Harmonic k of a tone at f, relative to the fundamental: falling by half per order, shaped by
 * the DUT response. */
static double harmonic(Tone t, double f, int k)
{
    return response(f) > 0 ? t.d * pow(0.5, k - 2) * response(k * f) / response(f) : 0;
}

/* One tone of stimulus v at frequency f as the analyser sees it on channel ch. */
static Tone tone(int ch, double f, double v)
{
    Tone t = { 0, noise(), 0, 0, 0 };
    double drive = v * (ch ? 0.97 : 1.0), h;
    int k, last = S.thd.harmonicSelection == 0 ? S.thd.numHarmonics + 1 : 20;
    if ((S.btMode && !S.dutConnected) || (!rx_digital() && S.inputType == 0) || response(f) <= 0)
        return t;                           /* no audio path: noise only */
    t.s = drive * response(f);
    if (rx_digital())
        t.s = fmin(t.s / DUT_FS_V, 1.0);
    t.d = 0.0003 + 0.003 * (drive / DUT_FS_V) * (drive / DUT_FS_V);
    if (drive > DUT_FS_V)
        t.d += 0.3 * (drive / DUT_FS_V - 1);
    for (k = 2; k <= 20; k++) {
        h = harmonic(t, f, k);
        t.thdAll += h * h;
        if (k <= last)
            t.thdSel += h * h;
    }
    t.thdAll = sqrt(t.thdAll);
    t.thdSel = sqrt(t.thdSel);
    return t;
}

static double rms(Tone t)
{
    return sqrt(t.s * t.s + t.n * t.n);
}

static double thdn_ratio(Tone t)
{
    double h = t.thdAll * t.s;
    return sqrt(h * h + t.n * t.n) / sqrt(t.s * t.s + h * h + t.n * t.n);
}

static double thd_ratio(Tone t)
{
    return t.s > 0 ? fmin(sqrt(t.thdSel * t.thdSel + (0.1 * t.n / t.s) * (0.1 * t.n / t.s)), 1) : 1;
}

/* Units the library divides back: dB * 100, or percent * 1000. */
static int32_t ratio_units(double r, int percent)
{
    return percent ? lround(r * 100000) : lround(2000 * log10(fmax(r, 1e-9)));
}

/* Absolute level: volts * 10000 on the analogue input, dBFS * 100 over Bluetooth. */
static int32_t level_units(double a)
{
    return rx_digital() ? lround(2000 * log10(fmax(a, 1e-7))) : lround(a * 10000);
}

static int32_t rel_units(double a, double ref)
{
    return lround(2000 * log10(fmax(a, 1e-9) / fmax(ref, 1e-9)));
}

/* Analogue input full scale in mV: the manual range, or the smallest range holding the peak. */
static double input_fs_mv(double peakV)
{
    static const double line[9] = { 4096, 1880, 1024, 512, 256, 128, 64, 32, 16 };
    static const double mic[8] = { 200, 93, 50, 25, 12.5, 6.25, 3.13, 1.56 };
    const double *t = S.inputType == 1 ? mic : line;
    int n = S.inputType == 1 ? 8 : 9, i = n - 1;
    if (!S.rangeAuto)
        return t[(S.range < 1 ? 1 : S.range > n ? n : S.range) - 1];
    while (i > 0 && t[i] < peakV * 1000)
        i--;
    return t[i];
}

static int clamp_count(int n)
{
    return n > 201 ? 201 : n;
}

static int fft_size(void)
{
    return S.resolution ? 2048 : 1024;
}

/* ---------------------------------------------------------------- rounds */

/* Data records per round: one for the single-value measurements, one per graph point. */
int round_records(void)
{
    int m, n = 0;
    for (m = M_LEVEL; m <= M_PHASE; m++)
        n |= S.measOn[m];
    n |= S.measOn[M_FFT];
    if (S.measOn[M_FREQRESP] && clamp_count(S.freqResp.numFreqs) + 1 > n)
        n = clamp_count(S.freqResp.numFreqs) + 1;
    if (S.measOn[M_VSLEVEL] && clamp_count(S.vsLevel.count) > n)
        n = clamp_count(S.vsLevel.count);
    if (S.measOn[M_VSFREQ] && clamp_count(S.vsFreq.count) > n)
        n = clamp_count(S.vsFreq.count);
    return n;
}

void start_round(int delayMs)
{
    int k, n = round_records();
    for (k = 0; k < n; k++)
        post(EV_MEAS_DATA, 0, delayMs + 10 * k, k);
    post(EV_ROUND_DONE, 0, delayMs + 10 * n + 10, 0);
}

void record_delivered(int record)
{
    if (recTail - recHead < 64) {
        recRound[recTail % 64] = S.round;
        recFifo[recTail++ % 64] = record;
    }
}

API st_t StartMeasurements(uint8_t ts)
{
    st_t st = begin();
    if (st == OK) {
        drop(EV_MEAS_DATA);
        drop(EV_ROUND_DONE);
        recHead = recTail = 0;
        fftBlock = -1;
        S.measuring = 1;
        S.round = 0;
        post(EV_MEAS_STARTED, 0, 30, 0);
        start_round(80);
    }
    return leave("StartMeasurements", st);
}

API st_t StopMeasurements(uint8_t ts)
{
    st_t st = begin();
    if (st == OK) {
        drop(EV_MEAS_DATA);
        drop(EV_ROUND_DONE);
        S.measuring = 0;
        post(EV_MEAS_STOPPED, 0, 50, 0);
    }
    return leave("StopMeasurements", st);
}

/* ---------------------------------------------------------------- settings */

SETTER(SetMeasurementMode, int32_t, mode)
SETTER(SetSingleShotMeasCount, uint8_t, shots)
SETTER(SetReferenceFrequency, uint16_t, refFreq)
SETTER(SetMeasurementResolution, int32_t, resolution)
SETTER(ConfigureMultipleFreqLevelMeas, LevelCfg, level)
SETTER(ConfigureThdPlusNMeas, ThdNCfg, thdn)
SETTER(ConfigureThdMeas, ThdCfg, thd)
SETTER(ConfigureSinadMeas, AvgCfg, sinad)
SETTER(ConfigureStereoSeparationMeas, SepCfg, sep)
SETTER(ConfigureStereoPhaseMeas, AvgCfg, phase)
SETTER(ConfigureFftMeas, int32_t, fftMode)
SETTER(ConfigureFreqResponseMeas, FreqRespCfg, freqResp)
SETTER(ConfigureThdPlusNVsLevelMeas, SweepCfg, vsLevel)
SETTER(ConfigureThdPlusNVsFreqMeas, SweepCfg, vsFreq)
SETTER(ConfigurePesqMeas, PesqCfg, pesq)

API st_t SetMeasurementState(uint8_t ts, int32_t id, int32_t state)
{
    st_t st = begin();
    if (st == OK && (id < 0 || id >= M_COUNT))
        st = FAILURE;
    if (st == OK)
        S.measOn[id] = state != 0;
    return leave("SetMeasurementState", st);
}

/* ---------------------------------------------------------------- results */

static int avg_done(int32_t avgState, int avgNum, int round)
{
    return !avgState || round + 1 >= avgNum;
}

/* One data record per MeasurementDataAvailable event, in order: record 0 carries the
 * single-value results and the FFT announcement, record k graph point k. PESQ never runs: its
 * option is not enabled. */
API st_t ReadMeasurementData(uint8_t ts,
    int32_t *levelValid, LevelResult *level, int32_t *levelAvg,
    int32_t *thdnValid, int32_t *thdn, int32_t *thdnAvg,
    int32_t *thdValid, int32_t *thd, int32_t *thdAvg,
    int32_t *sinadValid, int32_t *sinad, int32_t *sinadAvg,
    int32_t *sepValid, int32_t *sep, int32_t *sepAvg,
    int32_t *phaseValid, int32_t *phase, int32_t *phaseAvg,
    int32_t *frValid, GraphPoint *fr, int32_t *frAvg,
    int32_t *vlValid, GraphPoint *vl, int32_t *vlAvg,
    int32_t *vfValid, GraphPoint *vf, int32_t *vfAvg,
    int32_t *fftAvailable, FftInfo *fft)
{
    st_t st = begin();
    int k = -1, r = 0, ch, i, on[M_COUNT];
    double v = stimulus(), f0 = S.refFreq;
    Tone t[2];
    if (st != OK)
        return leave("ReadMeasurementData", st);
    if (recHead < recTail) {
        r = recRound[recHead % 64];
        k = recFifo[recHead++ % 64];
    }
    for (i = 0; i < M_COUNT; i++)
        on[i] = S.measOn[i] && k >= 0;
    for (i = M_LEVEL; i <= M_PHASE; i++)
        on[i] = on[i] && k == 0;
    on[M_FFT] = on[M_FFT] && k == 0;
    on[M_FREQRESP] = on[M_FREQRESP] && k <= clamp_count(S.freqResp.numFreqs);
    on[M_VSLEVEL] = on[M_VSLEVEL] && k < clamp_count(S.vsLevel.count);
    on[M_VSFREQ] = on[M_VSFREQ] && k < clamp_count(S.vsFreq.count);

    SET(levelValid, on[M_LEVEL]);
    SET(levelAvg, avg_done(S.level.avgState, S.level.avgNum, r));
    SET(thdnValid, on[M_THDN]);
    SET(thdnAvg, avg_done(S.thdn.avgState, S.thdn.avgNum, r));
    SET(thdValid, on[M_THD]);
    SET(thdAvg, avg_done(S.thd.avgState, S.thd.avgNum, r));
    SET(sinadValid, on[M_SINAD]);
    SET(sinadAvg, avg_done(S.sinad.avgState, S.sinad.avgNum, r));
    SET(sepValid, on[M_SEP]);
    SET(sepAvg, avg_done(S.sep.avgState, S.sep.avgNum, r));
    SET(phaseValid, on[M_PHASE]);
    SET(phaseAvg, avg_done(S.phase.avgState, S.phase.avgNum, r));
    SET(frValid, on[M_FREQRESP]);
    SET(frAvg, avg_done(S.freqResp.avgState, S.freqResp.avgNum, r));
    SET(vlValid, on[M_VSLEVEL]);
    SET(vlAvg, avg_done(S.vsLevel.avgState, S.vsLevel.avgNum, r));
    SET(vfValid, on[M_VSFREQ]);
    SET(vfAvg, avg_done(S.vsFreq.avgState, S.vsFreq.avgNum, r));
    SET(fftAvailable, on[M_FFT]);

    for (ch = 0; ch < 2; ch++)
        t[ch] = tone(ch, f0, v);
    if (on[M_LEVEL] && level) {
        double lv = v, tones = 1;           /* multitone shares the output between the tones */
        for (i = 0; S.level.measMode == 1 && i < 4; i++)
            tones += S.level.freqState[i] != 0;
        lv /= tones;
        for (ch = 0; ch < 2; ch++) {
            double ref = rms(tone(ch, f0, lv));
            level[ch].ref = level_units(ref);
            for (i = 0; i < 4; i++)
                level[ch].rel[i] = S.level.freqState[i] ? rel_units(rms(tone(ch, S.level.freq[i], lv)), ref) : 0;
        }
    }
    for (ch = 0; ch < 2; ch++) {
        if (on[M_THDN] && thdn)
            thdn[ch] = ratio_units(thdn_ratio(t[ch]), S.thdn.units);
        if (on[M_THD] && thd)
            thd[ch] = ratio_units(thd_ratio(t[ch]), S.thd.units);
        if (on[M_SINAD] && sinad)
            sinad[ch] = -ratio_units(thdn_ratio(t[ch]), 0);
    }
    if (on[M_SEP]) {                        /* crosstalk rising with frequency, limited by the noise */
        Tone m = t[S.sep.channel & 1];
        double ct = 0.001 * sqrt(f0 / 1000), nr = m.s > 0 ? m.n / m.s : 1;
        SET(sep, -ratio_units(fmin(sqrt(ct * ct + nr * nr), 1), 0));
    }
    if (on[M_PHASE])                        /* right channel 20 us behind the left */
        SET(phase, t[0].s > 0 ? lround(100 * (fmod(360 * f0 * 20e-6 + 180, 360) - 180)) : 0);
    if (on[M_FREQRESP] && fr) {
        double fref = S.freqResp.refFreq;
        fr->pointNum = k;
        for (ch = 0; ch < 2; ch++) {
            double ref = rms(tone(ch, fref, v)), a = k ? rms(tone(ch, S.freqResp.freqList[k - 1], v)) : ref;
            int32_t x = k == 0 ? level_units(ref) : S.freqResp.measType == 1 ? rel_units(a, ref) : rel_units(a, 1);
            if (ch)
                fr->right = x;
            else
                fr->left = x;
        }
    }
    if (on[M_VSLEVEL] && vl) {
        vl->pointNum = k;
        vl->left = ratio_units(thdn_ratio(tone(0, S.vsLevel.head, sweep_level(S.vsLevel.list[k]))), S.vsLevel.units);
        vl->right = ratio_units(thdn_ratio(tone(1, S.vsLevel.head, sweep_level(S.vsLevel.list[k]))), S.vsLevel.units);
    }
    if (on[M_VSFREQ] && vf) {
        double lv = sweep_level(S.vsFreq.head);
        vf->pointNum = k;
        vf->left = ratio_units(thdn_ratio(tone(0, S.vsFreq.list[k], lv)), S.vsFreq.units);
        vf->right = ratio_units(thdn_ratio(tone(1, S.vsFreq.list[k], lv)), S.vsFreq.units);
    }
    if (fft) {
        memset(fft, 0, sizeof *fft);
        if (on[M_FFT]) {
            fft->sampleRate = sample_rate();
            fft->size = fft_size();
            fft->fullScale = rx_digital() ? 1000000 : lround(input_fs_mv(t[0].s * M_SQRT2) * 1000);  /* read as uV */
            fftBlock = 0;
        }
    }
    return leave("ReadMeasurementData", st);
}

/* FFT bins of the current round in blocks of 128: fundamental at the reference frequency, its
 * harmonics and the noise floor, as power relative to full scale times the library's constant. */
API st_t ReadFftMeasurementData(uint8_t ts, FftResult *out)
{
    st_t st = begin();
    int n = fft_size(), blocks = n / 128, b, i, ch, k;
    double fs = sample_rate(), binHz = fs / 2 / n, f0 = S.refFreq, v = stimulus();
    double full = rx_digital() ? 1 : input_fs_mv(tone(0, f0, v).s * M_SQRT2) / 1000;
    double max = rx_digital() ? FFT_MAX_DIGITAL : FFT_MAX_ANALOGUE;
    if (st != OK || !out)
        return leave("ReadFftMeasurementData", st == OK ? FAILURE : st);
    b = fftBlock >= 0 && fftBlock < blocks ? fftBlock : blocks - 1;
    for (ch = 0; ch < 2; ch++) {
        Tone t = tone(ch, f0, v);
        uint64_t *bins = ch ? out->right : out->left;
        int b0 = lround(f0 / binHz);
        for (i = 0; i < 128; i++) {
            int bin = b * 128 + i;
            double p = t.n * t.n / n;
            k = b0 > 0 && bin % b0 == 0 ? bin / b0 : 0;
            if (k == 1)
                p += t.s * t.s;
            else if (k > 1 && k <= 20)
                p += pow(t.s * harmonic(t, f0, k), 2);
            bins[i] = (uint64_t)(max * fmin(p / (full * full), 1));
        }
    }
    out->lastDataSet = b == blocks - 1;
    fftBlock = out->lastDataSet ? -1 : b + 1;
    return leave("ReadFftMeasurementData", st);
}
