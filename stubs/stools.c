/* Stand-in for stools.dll, the Windows sound library that SoundTools.vb declares; that library
 * can't be had here. It plays no sound: it keeps, for each channel, the data handed to it, its
 * volume, pitch, pan and position, and whether it is playing, so the program's sound code runs.
 * Only the functions SoundTools.vb declares are here. Built into libstools.so beside Game.exe;
 * Game.exe.config maps "stools.dll" to it. */
#include <stdlib.h>
#include <string.h>
#include <stdio.h>

#define CHANNELS 1024
enum { OK = 0, NOT_INITIALIZED = -1, INVALID_HANDLE = -2, FILE_NOT_FOUND = -4, INVALID_PARAMETER = -6 };

typedef struct {
    unsigned char *data; int size;
    int volume, pitch, pan, position, playing, looping;
} channel;

static channel channels[CHANNELS];
static int initialized;

static channel *get(int ch) { return (initialized && ch >= 0 && ch < CHANNELS) ? &channels[ch] : NULL; }

static int keep(int ch, const unsigned char *src, int size) {
    channel *c = get(ch);
    if (!c) return initialized ? INVALID_HANDLE : NOT_INITIALIZED;
    if (!src || size < 0) return INVALID_PARAMETER;
    free(c->data);
    c->data = malloc(size ? size : 1);
    memcpy(c->data, src, size);
    c->size = size; c->position = 0; c->playing = 0; c->looping = 0;
    return OK;
}

/* A RIFF (wave) image tells its own length; other data is kept by the length given. */
static int riff_size(const unsigned char *p) {
    if (memcmp(p, "RIFF", 4) != 0) return -1;
    return 8 + (p[4] | p[5] << 8 | p[6] << 16 | p[7] << 24);
}

static int keep_file(int ch, const char *path) {
    FILE *f = fopen(path, "rb");
    if (!f) return FILE_NOT_FOUND;
    fseek(f, 0, SEEK_END); long n = ftell(f); fseek(f, 0, SEEK_SET);
    unsigned char *buf = malloc(n ? n : 1);
    n = (long)fread(buf, 1, n, f); fclose(f);
    int r = keep(ch, buf, (int)n); free(buf);
    return r;
}

int STInit(int window, int flags) {
    (void)window; (void)flags;
    for (int i = 0; i < CHANNELS; i++) channels[i].volume = 100, channels[i].pitch = 100;
    initialized = 1;
    return OK;
}
int STEnd(void) {
    for (int i = 0; i < CHANNELS; i++) { free(channels[i].data); memset(&channels[i], 0, sizeof(channel)); }
    initialized = 0;
    return OK;
}
int STReadFile(int ch, const char *path, int flags) { (void)flags; return keep_file(ch, path); }
int STReadBytes(int ch, const unsigned char *data, int flags) {
    (void)flags;
    if (!data) return INVALID_PARAMETER;
    int n = riff_size(data);
    return keep(ch, data, n < 0 ? 0 : n);
}
int STReadMP3File(int ch, const char *path, int flags) { (void)flags; return keep_file(ch, path); }
int STReadMP3Bytes(int ch, const unsigned char *data, int size, int flags) { (void)flags; return keep(ch, data, size); }
int STReadOggFile(int ch, const char *path, int flags) { (void)flags; return keep_file(ch, path); }
int STReadOggBytes(int ch, const unsigned char *data, int size, int flags) { (void)flags; return keep(ch, data, size); }

static int start(int ch, int looping) {
    channel *c = get(ch);
    if (!c) return initialized ? INVALID_HANDLE : NOT_INITIALIZED;
    c->playing = 1; c->looping = looping; c->position = 0;
    return OK;
}
int STPlay(int ch) { return start(ch, 0); }
int STLoop(int ch) { return start(ch, 1); }
int STPlayEx(int ch, int volume, int pan, int pitch) {
    channel *c = get(ch);
    if (!c) return initialized ? INVALID_HANDLE : NOT_INITIALIZED;
    c->volume = volume; c->pan = pan; c->pitch = pitch;
    return start(ch, 0);
}
int STStop(int ch, int flags) {
    (void)flags;
    channel *c = get(ch);
    if (!c) return initialized ? INVALID_HANDLE : NOT_INITIALIZED;
    c->playing = 0; c->looping = 0;
    return OK;
}
int STNumPlaying(int ch) { channel *c = get(ch); return c ? c->playing : 0; }

#define SETTER(NAME, FIELD) int NAME(int ch, int v) { channel *c = get(ch); if (!c) return INVALID_HANDLE; c->FIELD = v; return OK; }
SETTER(STPitch, pitch) SETTER(STSetPitch, pitch) SETTER(STPan, pan) SETTER(STSetPan, pan)
SETTER(STVolume, volume) SETTER(STSetVolume, volume) SETTER(STSetPosition, position)
int STGetPitch(int ch) { channel *c = get(ch); return c ? c->pitch : INVALID_HANDLE; }
int STGetPosition(int ch) { channel *c = get(ch); return c ? c->position : INVALID_HANDLE; }
int STGetPosition2(int ch, int flags, int *position, int *size) {
    (void)flags;
    channel *c = get(ch);
    if (!c) return INVALID_HANDLE;
    if (position) *position = c->position;
    if (size) *size = c->size;
    return OK;
}
int STGetBufferSize(int ch) { channel *c = get(ch); return c ? c->size : INVALID_HANDLE; }
int STCreateBuffer(int ch, int size, int a, int b, int c2, int d, int e) {
    (void)a; (void)b; (void)c2; (void)d; (void)e;
    channel *c = get(ch);
    if (!c) return initialized ? INVALID_HANDLE : NOT_INITIALIZED;
    if (size < 0) return INVALID_PARAMETER;
    free(c->data); c->data = calloc(size ? size : 1, 1); c->size = size; c->position = 0; c->playing = 0;
    return OK;
}
int STDeleteBuffer(int ch) {
    channel *c = get(ch);
    if (!c) return INVALID_HANDLE;
    free(c->data); c->data = NULL; c->size = 0; c->playing = 0; c->position = 0;
    return OK;
}
