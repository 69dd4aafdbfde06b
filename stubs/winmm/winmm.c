/*
 * Stand-in for Windows' winmm.dll (the sound card) under Mono on Linux.
 * Build: gcc -shared -fPIC -O2 -o libwinmm.so winmm.c -lpthread -ldl
 * Mono loads libwinmm.so for winmm.dll when it lies beside OpenShack.exe (or on LD_LIBRARY_PATH).
 *
 * Wave-out: one device (WAVE_MAPPER or 0). Queued buffers are consumed in real time by a clock
 * thread at 44100 frames/s; finished buffers get WHDR_DONE and the caller is told through its
 * event (CALLBACK_EVENT, signalled through the Mono runtime) or function (CALLBACK_FUNCTION).
 * What all open outputs played, mixed to mono 16-bit 44100 Hz, is written to the WAV file named
 * by OPENSHACK_WAVEOUT_FILE (while at least one output is open).
 * Wave-in: one device that records the WAV file named by OPENSHACK_WAVEIN_FILE, in real time,
 * then silence.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define RATE 44100
#define MAXDEV 32
#define WHDR_DONE 0x01
#define WHDR_PREPARED 0x02
#define WHDR_INQUEUE 0x10
#define CALLBACK_TYPEMASK 0x70000
#define CALLBACK_FUNCTION 0x30000
#define CALLBACK_EVENT 0x50000
#define WOM_OPEN 0x3BB
#define WOM_CLOSE 0x3BC
#define WOM_DONE 0x3BD
#define WIM_OPEN 0x3BE
#define WIM_CLOSE 0x3BF
#define WIM_DATA 0x3C0
#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_INVALHANDLE 5
#define WAVERR_BADFORMAT 32
#define TIME_BYTES 4

typedef struct wavehdr {
    char *lpData;
    uint32_t dwBufferLength, dwBytesRecorded;
    uintptr_t dwUser;
    uint32_t dwFlags, dwLoops;
    struct wavehdr *lpNext;
    uintptr_t reserved;
} WAVEHDR;

typedef struct {
    uint16_t wFormatTag, nChannels;
    uint32_t nSamplesPerSec, nAvgBytesPerSec;
    uint16_t nBlockAlign, wBitsPerSample, cbSize, wValidBits;
    uint32_t dwChannelMask;
    uint16_t subFormat;
} WAVEFORMATEX;

typedef struct {
    uint32_t wType;
    uint32_t u[2];
} MMTIME;

typedef void (*WAVECALLBACK)(void *h, uint32_t msg, uintptr_t instance, uintptr_t p1, uintptr_t p2);

typedef struct {
    int used, input, paused, started;
    int tag, channels, bits, block;
    uint32_t rate;
    uint32_t flags;
    uintptr_t callback, instance;
    WAVEHDR *head, *tail;
    uint32_t offset;       /* bytes of head already played or recorded */
    double due;            /* source frames owed to the clock */
    uint64_t bytes;        /* bytes played or recorded, for the position */
} DEVICE;

typedef struct { DEVICE *dev; uint32_t msg; WAVEHDR *hdr; } NOTE;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_once_t once = PTHREAD_ONCE_INIT;
static DEVICE devices[MAXDEV];
static FILE *wavOut;
static uint32_t wavOutBytes;
static float *inSamples;   /* the input file, mono */
static size_t inCount, inPosition;
static uint32_t inRate = RATE;

/* ---- signalling a managed EventWaitHandle through the Mono runtime ---- */
static void *(*p_root_domain)(void);
static void *(*p_thread_attach)(void *);
static void *(*p_get_corlib)(void);
static void *(*p_class_from_name)(void *, const char *, const char *);
static void *(*p_method_from_name)(void *, const char *, int);
static void *(*p_runtime_invoke)(void *, void *, void **, void **);
static void (*p_thread_detach)(void *);
static void *setEventMethod;

typedef struct { NOTE *notes; int count; } BATCH;

/* Tells the caller about opened, finished and closed buffers. The event of a closing device is
 * already closed by then, so only a function hears of the close. */
static void *notify_batch(void *arg) {
    BATCH *b = arg;
    for (int i = 0; i < b->count; i++) {
        DEVICE *d = b->notes[i].dev;
        uintptr_t handle = d->callback;
        void *value = &handle;
        if ((d->flags & CALLBACK_TYPEMASK) == CALLBACK_EVENT && setEventMethod && b->notes[i].msg != WOM_CLOSE && b->notes[i].msg != WIM_CLOSE)
            p_runtime_invoke(setEventMethod, NULL, &value, NULL);
        else if ((d->flags & CALLBACK_TYPEMASK) == CALLBACK_FUNCTION && d->callback)
            ((WAVECALLBACK)d->callback)(d, b->notes[i].msg, d->instance, (uintptr_t)b->notes[i].hdr, 0);
    }
    return NULL;
}

/* The clock thread (own) hands the calls to a short thread that joins the runtime and leaves it
 * again, so no thread of ours holds the program open; the caller's threads are the runtime's. */
static void *notify_own(void *arg) {
    void *thread = p_thread_attach(p_root_domain());
    notify_batch(arg);
    p_thread_detach(thread);
    return NULL;
}

static void notify_all(NOTE *notes, int count, int own) {
    BATCH b = { notes, count };
    if (!count) return;
    if (!own || !setEventMethod) { notify_batch(&b); return; }
    pthread_t t;
    if (pthread_create(&t, NULL, notify_own, &b) == 0) pthread_join(t, NULL);
}

/* ---- sample conversion ---- */
static float read_sample(const DEVICE *d, const char *p) {
    if (d->tag == 3) return *(const float *)p;
    if (d->bits == 16) return *(const int16_t *)p / 32768.0f;
    if (d->bits == 8) return ((uint8_t)*p - 128) / 128.0f;
    if (d->bits == 24) return (((int32_t)((uint8_t)p[0] << 8 | (uint8_t)p[1] << 16 | (uint32_t)(uint8_t)p[2] << 24)) >> 8) / 8388608.0f;
    return *(const int32_t *)p / 2147483648.0f;
}

static void write_sample(const DEVICE *d, char *p, float v) {
    if (v > 1) v = 1;
    if (v < -1) v = -1;
    if (d->tag == 3) *(float *)p = v;
    else if (d->bits == 16) *(int16_t *)p = (int16_t)(v * 32767);
    else if (d->bits == 8) *(uint8_t *)p = (uint8_t)(v * 127 + 128);
    else if (d->bits == 32) *(int32_t *)p = (int32_t)(v * 2147483647.0);
    else memset(p, 0, d->bits / 8);
}

static void wav_header(FILE *f, uint32_t dataBytes) {
    uint32_t riff = 36 + dataBytes, fmtSize = 16, rate = RATE, avg = RATE * 2;
    uint16_t pcm = 1, mono = 1, align = 2, bits = 16;
    fseek(f, 0, SEEK_SET);
    fwrite("RIFF", 1, 4, f); fwrite(&riff, 4, 1, f); fwrite("WAVEfmt ", 1, 8, f);
    fwrite(&fmtSize, 4, 1, f); fwrite(&pcm, 2, 1, f); fwrite(&mono, 2, 1, f);
    fwrite(&rate, 4, 1, f); fwrite(&avg, 4, 1, f); fwrite(&align, 2, 1, f); fwrite(&bits, 2, 1, f);
    fwrite("data", 1, 4, f); fwrite(&dataBytes, 4, 1, f);
    fseek(f, 0, SEEK_END);
}

/* Reads a PCM or float WAV file into mono samples. */
static void load_input(const char *path) {
    FILE *f = fopen(path, "rb");
    if (!f) return;
    char id[4]; uint32_t size; uint16_t tag = 1, channels = 1, bits = 16;
    fseek(f, 12, SEEK_SET);
    while (fread(id, 1, 4, f) == 4 && fread(&size, 4, 1, f) == 1) {
        if (!memcmp(id, "fmt ", 4)) {
            uint16_t fmt[8];
            if (fread(fmt, 1, 16, f) != 16) break;
            tag = fmt[0]; channels = fmt[1]; inRate = fmt[2] | (uint32_t)fmt[3] << 16; bits = fmt[7];
            fseek(f, size - 16 + (size & 1), SEEK_CUR);
        } else if (!memcmp(id, "data", 4)) {
            char *data = malloc(size);
            size_t got = fread(data, 1, size, f);
            DEVICE fmtOf = { .tag = tag == 0xFFFE && bits == 32 ? 3 : tag, .bits = bits };
            int block = channels * bits / 8;
            inCount = block ? got / block : 0;
            inSamples = malloc(sizeof(float) * (inCount + 1));
            for (size_t i = 0; i < inCount; i++) {
                float sum = 0;
                for (int c = 0; c < channels; c++) sum += read_sample(&fmtOf, data + i * block + c * bits / 8);
                inSamples[i] = sum / channels;
            }
            free(data);
            break;
        } else fseek(f, size + (size & 1), SEEK_CUR);
    }
    fclose(f);
}

/* Takes the finished head buffer off a device's queue. */
static void finish_head(DEVICE *d, NOTE *notes, int *count) {
    WAVEHDR *h = d->head;
    d->head = h->lpNext;
    if (!d->head) d->tail = NULL;
    h->lpNext = NULL;
    if (d->input) h->dwBytesRecorded = d->offset;
    d->offset = 0;
    h->dwFlags = (h->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
    if (*count < 256) notes[(*count)++] = (NOTE){ d, d->input ? WIM_DATA : WOM_DONE, h };
}

/* Moves frames of real time: outputs play into the mix, inputs record the input file. */
static void advance(int frames, NOTE *notes, int *count) {
    static float mix[RATE];
    int anyOutput = 0;
    memset(mix, 0, sizeof(float) * frames);
    for (int i = 0; i < MAXDEV; i++) {
        DEVICE *d = &devices[i];
        if (!d->used) continue;
        if (!d->input) anyOutput = 1;
        if (d->paused || (d->input && !d->started)) continue;
        d->due += (double)frames * d->rate / RATE;
        int own = (int)d->due, used = 0;
        d->due -= own;
        /* Output frame k plays the device frame that falls on it (nearest, for other rates). */
        for (int k = 0; k < (d->input ? own : frames) && d->head; k++) {
            char *p = d->head->lpData + d->offset;
            if (d->input) {
                size_t src = (size_t)(inPosition++ * (double)inRate / d->rate);
                for (int c = 0; c < d->channels; c++) write_sample(d, p + c * d->bits / 8, src < inCount ? inSamples[src] : 0);
            } else {
                for (int c = 0; c < d->channels; c++) mix[k] += read_sample(d, p + c * d->bits / 8) / d->channels;
            }
            int target = d->input ? k + 1 : (int)((int64_t)(k + 1) * own / frames);
            while (used < target && d->head) {
                used++;
                d->offset += d->block;
                d->bytes += d->block;
                if (d->offset + d->block > d->head->dwBufferLength) finish_head(d, notes, count);
            }
        }
    }
    if (wavOut && anyOutput) {
        int16_t pcm[RATE];
        for (int k = 0; k < frames; k++) {
            float v = mix[k] > 1 ? 1 : mix[k] < -1 ? -1 : mix[k];
            pcm[k] = (int16_t)(v * 32767);
        }
        fwrite(pcm, 2, frames, wavOut);
        wavOutBytes += frames * 2;
        wav_header(wavOut, wavOutBytes);
        fflush(wavOut);
    }
}

static void *clock_thread(void *unused) {
    struct timespec start, now;
    clock_gettime(CLOCK_MONOTONIC, &start);
    uint64_t done = 0;
    NOTE notes[256];
    for (;;) {
        usleep(5000);
        clock_gettime(CLOCK_MONOTONIC, &now);
        uint64_t due = (uint64_t)((now.tv_sec - start.tv_sec) * (double)RATE + (now.tv_nsec - start.tv_nsec) * (RATE / 1e9));
        int count = 0;
        pthread_mutex_lock(&lock);
        while (done < due) {
            int frames = due - done > RATE / 10 ? RATE / 10 : (int)(due - done);
            advance(frames, notes, &count);
            done += frames;
        }
        pthread_mutex_unlock(&lock);
        notify_all(notes, count, 1);
    }
    return unused;
}

static void init(void) {
    p_root_domain = dlsym(RTLD_DEFAULT, "mono_get_root_domain");
    p_thread_attach = dlsym(RTLD_DEFAULT, "mono_thread_attach");
    p_get_corlib = dlsym(RTLD_DEFAULT, "mono_get_corlib");
    p_class_from_name = dlsym(RTLD_DEFAULT, "mono_class_from_name");
    p_method_from_name = dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    p_runtime_invoke = dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    p_thread_detach = dlsym(RTLD_DEFAULT, "mono_thread_detach");
    if (p_thread_detach && p_root_domain && p_thread_attach && p_get_corlib && p_class_from_name && p_method_from_name && p_runtime_invoke) {
        void *cls = p_class_from_name(p_get_corlib(), "System.Threading", "NativeEventCalls");
        if (cls) setEventMethod = p_method_from_name(cls, "SetEvent_internal", 1);
    }
    const char *out = getenv("OPENSHACK_WAVEOUT_FILE");
    if (out && *out && (wavOut = fopen(out, "wb"))) wav_header(wavOut, 0);
    const char *in = getenv("OPENSHACK_WAVEIN_FILE");
    if (in && *in) load_input(in);
    pthread_t t;
    pthread_create(&t, NULL, clock_thread, NULL);
    pthread_detach(t);
}

/* ---- the winmm API ---- */
static DEVICE *device_of(void *h, int input) {
    DEVICE *d = h;
    return d >= devices && d < devices + MAXDEV && d->used && d->input == input ? d : NULL;
}

static uint32_t open_device(void **handle, uint32_t id, const WAVEFORMATEX *f, uintptr_t callback, uintptr_t instance, uint32_t flags, int input) {
    pthread_once(&once, init);
    if (id != 0 && id != 0xFFFFFFFFu) return MMSYSERR_BADDEVICEID;
    int tag = f->wFormatTag == 0xFFFE ? f->subFormat : f->wFormatTag;
    if (!(tag == 1 || (tag == 3 && f->wBitsPerSample == 32)) || !f->nChannels || !f->nSamplesPerSec || f->nSamplesPerSec > 4 * RATE)
        return WAVERR_BADFORMAT;
    if (flags & 1) return 0; /* WAVE_FORMAT_QUERY */
    pthread_mutex_lock(&lock);
    DEVICE *d = NULL;
    for (int i = 0; i < MAXDEV && !d; i++) if (!devices[i].used) d = &devices[i];
    if (d) *d = (DEVICE){ .used = 1, .input = input, .tag = tag, .channels = f->nChannels, .bits = f->wBitsPerSample,
                          .block = f->nBlockAlign, .rate = f->nSamplesPerSec, .flags = flags, .callback = callback, .instance = instance };
    pthread_mutex_unlock(&lock);
    if (!d) return 4; /* MMSYSERR_ALLOCATED */
    *handle = d;
    NOTE n = { d, input ? WIM_OPEN : WOM_OPEN, NULL };
    notify_all(&n, 1, 0);
    return 0;
}

/* Hands back every queued buffer as done, as waveOutReset and waveInReset do. */
static uint32_t reset_device(void *h, int input) {
    NOTE notes[256];
    int count = 0;
    pthread_mutex_lock(&lock);
    DEVICE *d = device_of(h, input);
    if (!d) { pthread_mutex_unlock(&lock); return MMSYSERR_INVALHANDLE; }
    while (d->head) finish_head(d, notes, &count);
    d->started = 0;
    pthread_mutex_unlock(&lock);
    notify_all(notes, count, 0);
    return 0;
}

/* Closing drops what is still queued: the caller frees those buffers next. */
static uint32_t close_device(void *h, int input) {
    pthread_mutex_lock(&lock);
    DEVICE *d = device_of(h, input);
    if (!d) { pthread_mutex_unlock(&lock); return MMSYSERR_INVALHANDLE; }
    DEVICE copy = *d;
    d->used = 0;
    pthread_mutex_unlock(&lock);
    NOTE n = { &copy, input ? WIM_CLOSE : WOM_CLOSE, NULL };
    notify_all(&n, 1, 0);
    return 0;
}

static uint32_t queue_buffer(void *h, WAVEHDR *hdr, int input) {
    pthread_mutex_lock(&lock);
    DEVICE *d = device_of(h, input);
    if (!d) { pthread_mutex_unlock(&lock); return MMSYSERR_INVALHANDLE; }
    hdr->dwFlags = (hdr->dwFlags & ~WHDR_DONE) | WHDR_INQUEUE;
    hdr->lpNext = NULL;
    hdr->dwBytesRecorded = 0;
    if (d->tail) d->tail->lpNext = hdr; else d->head = hdr;
    d->tail = hdr;
    pthread_mutex_unlock(&lock);
    return 0;
}

static uint32_t position(void *h, MMTIME *t, int input) {
    pthread_mutex_lock(&lock);
    DEVICE *d = device_of(h, input);
    if (d) { t->wType = TIME_BYTES; t->u[0] = (uint32_t)d->bytes; }
    pthread_mutex_unlock(&lock);
    return d ? 0 : MMSYSERR_INVALHANDLE;
}

static uint32_t set_paused(void *h, int input, int paused, int started) {
    pthread_mutex_lock(&lock);
    DEVICE *d = device_of(h, input);
    if (d) { d->paused = paused; d->started = started; }
    pthread_mutex_unlock(&lock);
    return d ? 0 : MMSYSERR_INVALHANDLE;
}

static uint32_t caps(void *p, uint32_t size, const char *name) {
    memset(p, 0, size);
    uint16_t *w = p;
    w[0] = 1; w[1] = 1;
    char *n = (char *)p + 8;
    int wide = size == 84 || size == 80 || size >= 132; /* the W forms of WAVEOUTCAPS/WAVEINCAPS(2) */
    for (int i = 0; name[i] && i < 31; i++) n[wide ? 2 * i : i] = name[i];
    char *rest = n + (wide ? 64 : 32);
    *(uint32_t *)rest = 0xFFFFF; /* every WAVE_FORMAT_* */
    *(uint16_t *)(rest + 4) = 2;
    return 0;
}

uint32_t waveOutGetNumDevs(void) { return 1; }
uint32_t waveOutGetDevCapsW(uintptr_t id, void *p, uint32_t size) { return caps(p, size, "OpenShack stand-in output"); }
uint32_t waveOutGetDevCapsA(uintptr_t id, void *p, uint32_t size) { return caps(p, size, "OpenShack stand-in output"); }
uint32_t waveOutGetDevCaps(uintptr_t id, void *p, uint32_t size) { return caps(p, size, "OpenShack stand-in output"); }
uint32_t waveOutOpen(void **h, uint32_t id, const WAVEFORMATEX *f, uintptr_t cb, uintptr_t inst, uint32_t flags) { return open_device(h, id, f, cb, inst, flags, 0); }
uint32_t waveOutPrepareHeader(void *h, WAVEHDR *hdr, uint32_t size) { hdr->dwFlags |= WHDR_PREPARED; return 0; }
uint32_t waveOutUnprepareHeader(void *h, WAVEHDR *hdr, uint32_t size) { hdr->dwFlags &= ~WHDR_PREPARED; return 0; }
uint32_t waveOutWrite(void *h, WAVEHDR *hdr, uint32_t size) { return queue_buffer(h, hdr, 0); }
uint32_t waveOutPause(void *h) { return set_paused(h, 0, 1, 1); }
uint32_t waveOutRestart(void *h) { return set_paused(h, 0, 0, 1); }
uint32_t waveOutReset(void *h) { return reset_device(h, 0); }
uint32_t waveOutClose(void *h) { return close_device(h, 0); }
uint32_t waveOutGetPosition(void *h, MMTIME *t, uint32_t size) { return position(h, t, 0); }
uint32_t waveOutSetVolume(void *h, uint32_t volume) { return 0; }
uint32_t waveOutGetVolume(void *h, uint32_t *volume) { *volume = 0xFFFFFFFFu; return 0; }

uint32_t waveInGetNumDevs(void) { return 1; }
uint32_t waveInGetDevCapsW(uintptr_t id, void *p, uint32_t size) { return caps(p, size, "OpenShack stand-in input"); }
uint32_t waveInGetDevCapsA(uintptr_t id, void *p, uint32_t size) { return caps(p, size, "OpenShack stand-in input"); }
uint32_t waveInGetDevCaps(uintptr_t id, void *p, uint32_t size) { return caps(p, size, "OpenShack stand-in input"); }
uint32_t waveInOpen(void **h, uint32_t id, const WAVEFORMATEX *f, uintptr_t cb, uintptr_t inst, uint32_t flags) { return open_device(h, id, f, cb, inst, flags, 1); }
uint32_t waveInPrepareHeader(void *h, WAVEHDR *hdr, uint32_t size) { hdr->dwFlags |= WHDR_PREPARED; return 0; }
uint32_t waveInUnprepareHeader(void *h, WAVEHDR *hdr, uint32_t size) { hdr->dwFlags &= ~WHDR_PREPARED; return 0; }
uint32_t waveInAddBuffer(void *h, WAVEHDR *hdr, uint32_t size) { return queue_buffer(h, hdr, 1); }
uint32_t waveInStart(void *h) { return set_paused(h, 1, 0, 1); }
uint32_t waveInStop(void *h) { return set_paused(h, 1, 0, 0); }
uint32_t waveInReset(void *h) { return reset_device(h, 1); }
uint32_t waveInClose(void *h) { return close_device(h, 1); }
uint32_t waveInGetPosition(void *h, MMTIME *t, uint32_t size) { return position(h, t, 1); }

uint32_t timeBeginPeriod(uint32_t ms) { return 0; }
uint32_t timeEndPeriod(uint32_t ms) { return 0; }
