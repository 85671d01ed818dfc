/* Stand-in for pcxtl2np.dll (the Digigram sound board driver's tool library, a device): one board
   with four outputs (two stereo pairs); pipes carry up to eight file streams, each keeping its state
   and play position by the clock at the pipe's speed. No sound is rendered, so the meters read
   silence (-110 dB). Calls return non-zero on success, as the driver's do. */
#include <stdlib.h>
#include <time.h>
#include "../BRAudio5/wavinfo.h"

#define MAX_PIPES 16
#define MAX_STREAMS 8
#define OUTPUTS 4
typedef struct { int open, playing, frames, rate; double baseMs, startedAt, lengthMs; } Stream;
typedef struct { int used; float speed, stretch; Stream streams[MAX_STREAMS]; } Pipe;
static Pipe pipes[MAX_PIPES + 1];
static int registered, timeUnit;
static short lastError;

static double NowMs(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return now.tv_sec * 1000.0 + now.tv_nsec / 1e6;
}

static Pipe *GetPipe(int handle) { return handle >= 1 && handle <= MAX_PIPES && pipes[handle].used ? &pipes[handle] : NULL; }
static int Fail(short error) { lastError = error; return 0; }

static double Elapsed(Pipe *p, Stream *s)
{
    double ms = s->baseMs + (s->playing ? (NowMs() - s->startedAt) * p->speed : 0);
    if (ms >= s->lengthMs) { ms = s->lengthMs; s->playing = 0; s->baseMs = ms; }
    return ms;
}

int TOOLRegister(int window, const char *name, short publicPrivate, int askFreeMessage) { registered = 1; return 1; }
int TOOLSetTimeUnit(short unit) { timeUnit = unit; return 1; }
short TOOLGetLastError(int displayOnScreen, int writeOnStderr) { return lastError; }
int TOOLDisplayError(short error, const char *text, int displayOnScreen, int writeOnStderr) { return 1; }
int TOOLHowManyTotalOutputs(short *outputs) { *outputs = OUTPUTS; return 1; }

int TOOLGetBoardName(short channel, short inOut, short sizeMax, char *name)
{
    if (channel < 1 || channel > OUTPUTS || !name || sizeMax <= 0) return Fail(1);
    strncpy(name, "Stand-in board", (size_t)sizeMax - 1);
    name[sizeMax - 1] = 0;
    return 1;
}

int TOOLAllocatePipe(short mode, short *physicalChannel, short streams, short inOut, short formats, int maxBitRate, int *pipe)
{
    int handle;
    if (!registered) return Fail(2);
    if (*physicalChannel < 1 || *physicalChannel > OUTPUTS || streams > MAX_STREAMS) return Fail(3);
    for (handle = 1; handle <= MAX_PIPES; handle++)
        if (!pipes[handle].used) {
            memset(&pipes[handle], 0, sizeof pipes[handle]);
            pipes[handle].used = 1;
            pipes[handle].speed = pipes[handle].stretch = 1;
            *pipe = handle;
            return 1;
        }
    return Fail(4);
}

int TOOLReleasePipe(int pipeOut, int pipeIn)
{
    Pipe *p = GetPipe(pipeOut);
    if (!p) return Fail(5);
    p->used = 0;
    return 1;
}

int TOOLPipeGetSpeed(int pipe, float *speed) { Pipe *p = GetPipe(pipe); if (!p) return Fail(5); *speed = p->speed; return 1; }
int TOOLPipeGetStretch(int pipe, float *stretch) { Pipe *p = GetPipe(pipe); if (!p) return Fail(5); *stretch = p->stretch; return 1; }
int TOOLPipeSetStretch(int pipe, float stretch) { Pipe *p = GetPipe(pipe); if (!p || stretch <= 0) return Fail(5); p->stretch = stretch; return 1; }

int TOOLPipeSetSpeed(int pipe, float speed)
{
    Pipe *p = GetPipe(pipe);
    int i;
    if (!p || speed <= 0) return Fail(5);
    for (i = 0; i < MAX_STREAMS; i++) {   /* keep each position while the speed changes */
        p->streams[i].baseMs = Elapsed(p, &p->streams[i]);
        p->streams[i].startedAt = NowMs();
    }
    p->speed = speed;
    return 1;
}

/* Calls each stream in the mask (bit n is stream n + 1). */
#define FOR_STREAMS(p, mask, s) for (int i_ = 0; i_ < MAX_STREAMS; i_++) if (((mask) >> i_) & 1) for (Stream *s = &(p)->streams[i_]; s; s = NULL)

int TOOLPlayFile(int pipe, int mask, const char *file, short startCondition, int reference, int lowOffset, int hiOffset,
                 short unit, int startPos, int loopPos, int endPos, short loopFlag, int fadeIn, int fadeOut, float level, short curb)
{
    Pipe *p = GetPipe(pipe);
    WavInfo info;
    FILE *f;
    if (!p) return Fail(5);
    if (!(f = fopen(file, "rb"))) return Fail(6);
    if (ReadWavInfo(f, &info)) { fclose(f); return Fail(7); }
    fclose(f);
    FOR_STREAMS(p, mask, s) {
        s->open = 1; s->playing = 0; s->baseMs = 0;
        s->rate = info.sampleRate;
        s->frames = (int)(info.dataSize / info.blockAlign);
        s->lengthMs = info.dataSize * 1000.0 / info.byteRate;
    }
    return 1;
}

int TOOLStreamStart(int pipeOut, int pipeIn, int mask)
{
    Pipe *p = GetPipe(pipeOut);
    if (!p) return Fail(5);
    FOR_STREAMS(p, mask, s) if (s->open) { s->playing = 1; s->startedAt = NowMs(); }
    return 1;
}

int TOOLStreamPause(int pipeOut, int pipeIn, int mask, int pause)
{
    Pipe *p = GetPipe(pipeOut);
    if (!p) return Fail(5);
    FOR_STREAMS(p, mask, s) if (s->open) {
        s->baseMs = Elapsed(p, s);
        s->playing = !pause;
        s->startedAt = NowMs();
    }
    return 1;
}

int TOOLStreamStop(int pipeOut, int pipeIn, int mask, int fadeOut)
{
    Pipe *p = GetPipe(pipeOut);
    if (!p) return Fail(5);
    FOR_STREAMS(p, mask, s) memset(s, 0, sizeof *s);
    return 1;
}

/* Elapsed and remaining time in the current unit: 0 milliseconds, 1 samples. */
int TOOLStreamGetPosition(int pipe, short inOut, int mask, int *elapsed, int *remain)
{
    Pipe *p = GetPipe(pipe);
    if (!p) return Fail(5);
    FOR_STREAMS(p, mask, s) {
        double ms;
        if (!s->open) return Fail(8);
        ms = Elapsed(p, s);
        *elapsed = timeUnit == 1 ? (int)(ms * s->rate / 1000) : (int)ms;
        *remain = timeUnit == 1 ? s->frames - *elapsed : (int)(s->lengthMs - ms);
        return 1;
    }
    return Fail(8);
}

int TOOLStreamGetVuMeter(int pipe, short inOut, int mask, float *vuLeft, float *vuRight, float *peakLeft, float *peakRight, int *saturLeft, int *saturRight)
{
    if (!GetPipe(pipe)) return Fail(5);
    *vuLeft = *vuRight = *peakLeft = *peakRight = -110;
    *saturLeft = *saturRight = 0;
    return 1;
}

int TOOLStreamSetPanLevel(int pipe, int mask, float leftToLeft, float leftToRight, float rightToLeft, float rightToRight)
{
    return GetPipe(pipe) ? 1 : Fail(5);
}
