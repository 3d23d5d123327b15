/* Stand-in for stools.dll, the Windows sound device library that SoundToolsNative.vb declares.
   There is no Linux copy and no sound device here: this library accepts the calls the game makes,
   keeps each loaded sound's handle, and remembers which handles were started and not stopped so
   that STNumPlaying answers as the device would. No audio is produced. */
#include <string.h>

#define MAX_SOUNDS 256
static int loaded[MAX_SOUNDS];
static int playing[MAX_SOUNDS];
static int volume[MAX_SOUNDS];
static int started;

static int valid(int h) { return h > 0 && h < MAX_SOUNDS && loaded[h]; }

/* The caller numbers its sounds: a read loads the data into the handle it names. */
static int load(int h) {
    if (h <= 0 || h >= MAX_SOUNDS) return -512; /* channel limit */
    loaded[h] = 1; playing[h] = 0; volume[h] = 100;
    return 0;
}

int STInit(int window, int flags) { (void)window; (void)flags; memset(loaded, 0, sizeof loaded); memset(playing, 0, sizeof playing); started = 1; return 0; }
int STEnd(void) { memset(loaded, 0, sizeof loaded); memset(playing, 0, sizeof playing); started = 0; return 0; }
int STReadBytes(int h, unsigned char *data, int flags) { (void)data; (void)flags; return load(h); }
int STReadOggBytes(int h, unsigned char *data, int loop_start, int flags) { (void)data; (void)loop_start; (void)flags; return load(h); }
int STPlayEx(int h, int volume_, int pan, int pitch) { (void)pan; (void)pitch; if (!valid(h)) return -1; volume[h] = volume_; playing[h] = 1; return 0; }
int STLoop(int h) { if (!valid(h)) return -1; playing[h] = 1; return 0; }
int STStop(int h, int fade) { (void)fade; if (!valid(h)) return -1; playing[h] = 0; return 0; }
int STSetVolume(int h, int v) { if (!valid(h)) return -1; volume[h] = v; return 0; }
int STNumPlaying(int h) { return valid(h) ? playing[h] : 0; }
