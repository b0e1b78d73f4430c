/*
 * Plain stand-in for the analyzer's driver PelsaVanWinc.dll: the device is not here.
 * It simulates one analyzer and computes every answer from its inputs:
 *   PELSAVAN_SIGNALS  the carriers its antenna receives, "frequency Hz:level dBm:audio tone Hz"
 *                     separated by ';'; unset, it sees only its noise floor.
 *   PELSAVAN_DEVICE   "none": no analyzer is attached.
 * Only the functions RalroRenCls calls, with the byte layouts RalroRenCls writes and reads:
 * whole numbers little-endian (frequencies in Hz), Single values as 4-byte floats.
 */
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define POINTS 705
#define AUDIO_RATE 48000 /* the rate PelsaVanWave.c writes */
#define DEMOD_BLOCK (AUDIO_RATE / 10)
#define NOISE_FLOOR -100.0
#define MAX_SIGNALS 32
#define ZERO_SPAN_ID 4
#define DEMOD_SIGNAL_ID 6

enum { ERR_NO_DEVICE = 1, ERR_NOT_CONNECTED, ERR_NOT_STARTED, ERR_NO_DEMOD, ERR_AUDIO_CLOSED };
static const char *messages[] = {
    "No error", "No analyzer is attached", "The connection is not open",
    "No measurement is running", "The demod signal measurement is not running",
    "The audio out is not open"};
/* Resolution bandwidth settings Bw1MHz to Bw10Hz; BwAuto and others take 1 MHz. */
static const double rbw_hz[] = {1e6, 3e5, 1e5, 3e4, 1e4, 3e3, 1e3, 300, 100, 30, 10};

typedef struct { double freq, level, tone; } Signal;
static Signal signals[MAX_SIGNALS];
static int signal_count, running, measure_id, sweep_count;
static uint32_t open_handle, last_handle;
static double center, span, half_rbw, sweep_time_ms, phase;

static uint64_t get_le(const uint8_t *p, int n) {
    uint64_t v = 0;
    while (n--) v = v << 8 | p[n];
    return v;
}

static void put_le(uint8_t *p, uint64_t v, int n) {
    for (; n--; v >>= 8) *p++ = (uint8_t)v;
}

static void put_float(uint8_t *p, float v) { memcpy(p, &v, 4); }

static int connected(const uint8_t *connection) {
    return open_handle && get_le(connection, 4) == open_handle;
}

/* The strongest carrier within half of f, or NULL. */
static const Signal *strongest(double f, double half) {
    const Signal *best = NULL;
    for (int i = 0; i < signal_count; i++)
        if (fabs(signals[i].freq - f) <= half && (!best || signals[i].level > best->level))
            best = &signals[i];
    return best;
}

int shInitialize(void) { return 0; }

int shConnectDefault(uint8_t *connection) {
    const char *device = getenv("PELSAVAN_DEVICE");
    if (device && !strcmp(device, "none")) return ERR_NO_DEVICE;
    signal_count = 0;
    for (const char *s = getenv("PELSAVAN_SIGNALS"); s && signal_count < MAX_SIGNALS;
         s = strchr(s, ';') ? strchr(s, ';') + 1 : NULL) {
        Signal *g = &signals[signal_count];
        if (sscanf(s, "%lf:%lf:%lf", &g->freq, &g->level, &g->tone) == 3) signal_count++;
    }
    open_handle = ++last_handle;
    running = 0;
    put_le(connection, open_handle, 4);
    return 0;
}

int shDisconnect(uint8_t *connection) {
    if (!connected(connection)) return ERR_NOT_CONNECTED;
    open_handle = 0;
    running = 0;
    return 0;
}

/* The 164-byte parameter block with the analyzer's defaults. */
int shSaParametersInit(uint8_t *p) {
    memset(p, 0, 164);
    put_le(p + 8, 1000000000, 8); /* centre 1 GHz; spectrum measurement, RBW and VBW 1 MHz */
    put_le(p + 16, 100000000, 8); /* span 100 MHz */
    put_le(p + 36, 1, 4);         /* preamp off, attenuator 0 dB */
    put_float(p + 60, 99);        /* occupied bandwidth 99 percent */
    put_le(p + 64, 1000000, 8);   /* channel width */
    put_le(p + 72, 1000000, 8);   /* adjacent channel width, width, spacing */
    put_le(p + 80, 1000000, 8);
    put_le(p + 88, 2000000, 8);
    put_le(p + 96, 10, 8);        /* zero span sweep time 10 ms; counters off */
    put_le(p + 160, 1, 4);        /* AM demodulation */
    return 0;
}

int shSaStart(uint8_t *connection, const uint8_t *p) {
    if (!connected(connection)) return ERR_NOT_CONNECTED;
    uint64_t rbw = get_le(p + 28, 4);
    measure_id = (int)get_le(p, 4);
    center = (double)get_le(p + 8, 8);
    span = (double)get_le(p + 16, 8);
    half_rbw = (rbw < 11 ? rbw_hz[rbw] : rbw_hz[0]) / 2;
    sweep_time_ms = (double)get_le(p + 96, 8);
    running = 1;
    sweep_count = 0;
    phase = 0;
    return 0;
}

int shSaStop(uint8_t *connection, short timeout) {
    if (!connected(connection)) return ERR_NOT_CONNECTED;
    running = 0;
    return 0;
}

/* Sweep block: id 0-3, count 4-5, flags 6-8, frequencies from 16, times from 5656, levels from 8476. */
int shSaGetData(uint8_t *connection, uint8_t *d, short timeout) {
    if (!connected(connection)) return ERR_NOT_CONNECTED;
    if (!running) return ERR_NOT_STARTED;
    memset(d, 0, 11296);
    put_le(d, measure_id, 4);
    put_le(d + 4, ++sweep_count, 2);
    double step = span / (POINTS - 1);
    const Signal *at_center = strongest(center, half_rbw); /* what zero span sees throughout */
    for (int i = 0; i < POINTS; i++) {
        const Signal *g;
        if (measure_id == ZERO_SPAN_ID) {
            put_float(d + 5656 + 4 * i, (float)(sweep_time_ms * i / (POINTS - 1)));
            g = at_center;
        } else {
            double f = center - span / 2 + step * i;
            put_le(d + 16 + 8 * i, (uint64_t)llround(f), 8);
            g = strongest(f, step / 2);
        }
        put_float(d + 8476 + 4 * i, (float)(g ? g->level : NOISE_FLOOR));
    }
    return 0;
}

/* Demod block: the 16-bit sample count in bytes 0-1, the samples from byte 2. */
int shSaGetDemodData(uint8_t *connection, uint8_t *d, short timeout) {
    if (!connected(connection)) return ERR_NOT_CONNECTED;
    if (!running || measure_id != DEMOD_SIGNAL_ID) return ERR_NO_DEMOD;
    const Signal *g = strongest(center, span / 2);
    double amplitude = g ? fmin(32767, 32767 * pow(10, g->level / 20)) : 0;
    put_le(d, DEMOD_BLOCK, 2);
    for (int i = 0; i < DEMOD_BLOCK; i++) {
        put_le(d + 2 + 2 * i, (uint16_t)(int16_t)lround(amplitude * sin(phase)), 2);
        if (g) phase = fmod(phase + 2 * M_PI * g->tone / AUDIO_RATE, 2 * M_PI);
    }
    return 0;
}

/* Error block: the code in bytes 0-3, its message NUL-terminated from byte 4 (256 bytes). */
int shGetLastError(uint8_t *e) {
    uint64_t code = get_le(e, 4);
    if (code < sizeof messages / sizeof *messages)
        snprintf((char *)e + 4, 256, "%s", messages[code]);
    else
        snprintf((char *)e + 4, 256, "Unknown error %llu", (unsigned long long)code);
    return 0;
}
