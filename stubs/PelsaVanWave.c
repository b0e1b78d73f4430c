/*
 * Plain stand-in for the analyzer's audio out PelsaVanWave.dll: the device is not here.
 * It writes what is played into a 16-bit mono WAV file at the rate of PelsaVanWinc.c's demod
 * blocks: the file PELSAVAN_WAVE_FILE names, else PelsaVanWave.wav in the working directory.
 * The first shOpenAudio in a process creates it; later ones append.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define AUDIO_RATE 48000
#define ERR_AUDIO_CLOSED 5 /* its message comes from PelsaVanWinc.c's shGetLastError */

static FILE *wave;
static char *path;
static int volume = 100;

static void put_le(uint8_t *p, uint32_t v, int n) {
    for (; n--; v >>= 8) *p++ = (uint8_t)v;
}

int shOpenAudio(void) {
    if (wave) return 0;
    if (!path) {
        const char *name = getenv("PELSAVAN_WAVE_FILE");
        path = strdup(name ? name : "PelsaVanWave.wav");
        wave = fopen(path, "w+b");
        if (wave) fseek(wave, 44, SEEK_SET);
    } else if ((wave = fopen(path, "r+b")))
        fseek(wave, 0, SEEK_END);
    return wave ? 0 : ERR_AUDIO_CLOSED;
}

int shSetVolume(short percent) {
    volume = percent;
    return 0;
}

int shPlayAudioData(const uint8_t *data, short count) {
    if (!wave) return ERR_AUDIO_CLOSED;
    for (int i = 0; i < count; i++) {
        uint8_t sample[2];
        put_le(sample, (uint16_t)((int16_t)(data[2 * i] | data[2 * i + 1] << 8) * volume / 100), 2);
        fwrite(sample, 1, 2, wave);
    }
    return 0;
}

/* Writes the 44-byte header for all that the file holds, and closes it. */
int shCloseAudio(void) {
    if (!wave) return ERR_AUDIO_CLOSED;
    fseek(wave, 0, SEEK_END);
    uint32_t size = (uint32_t)ftell(wave);
    uint8_t h[44];
    memcpy(h, "RIFF", 4);
    put_le(h + 4, size - 8, 4);
    memcpy(h + 8, "WAVEfmt ", 8);
    put_le(h + 16, 16, 4);
    put_le(h + 20, 1, 2); /* PCM, mono */
    put_le(h + 22, 1, 2);
    put_le(h + 24, AUDIO_RATE, 4);
    put_le(h + 28, AUDIO_RATE * 2, 4);
    put_le(h + 32, 2, 2); /* 16 bits */
    put_le(h + 34, 16, 2);
    memcpy(h + 36, "data", 4);
    put_le(h + 40, size - 44, 4);
    fseek(wave, 0, SEEK_SET);
    fwrite(h, 1, 44, wave);
    fclose(wave);
    wave = NULL;
    return 0;
}
