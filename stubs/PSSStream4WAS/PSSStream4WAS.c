/* Stand-in for PSSStream4WAS.dll (the SMX 4 WASAPI player library, a device): one output device
   with one stereo output pair; players open RIFF WAVE files and keep their state and play position
   by the clock (loop marks repeat, the end stops them). No sound is rendered, so the peaks are
   silence. Error codes are those of WASPlayer4ErrorEnum. */
#include <stdlib.h>
#include <time.h>
#include "../BRAudio5/wavinfo.h"

enum { Ok = 0, InvalidPath = -6, NoMorePlayers = -7, InvalidPlayer = -8, NotInitialised = -9,
       InvalidState = -11, InvalidDevice = -19 };
enum { Empty, Closed, Initialised, Open, Cued, Playing, Paused, Stopped, Terminated };
enum { psBeforeStart = 1, psDuring = 2, psAfterEnd = 3 };
enum { psNone = 0, psPlayedToEnd = 1, psExited = 2 };

#define MAX_PLAYERS 32
#define DEVICE_RATE 48000
typedef struct {
    int used, state, lengthMs, frames, volume, bufferCount, bufferSize;
    double baseMs, startedAt;
    int loopStart, loopEnd, loopRepeats, loopsDone, loopExit;
} Player;
static Player players[MAX_PLAYERS + 1];
static int initialised;

static double NowMs(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return now.tv_sec * 1000.0 + now.tv_nsec / 1e6;
}

static Player *Get(short number)
{
    return number >= 1 && number <= MAX_PLAYERS && players[number].used ? &players[number] : NULL;
}

/* Brings the position up to now: repeats the loop while repeats remain, stops at the end. */
static double Position(Player *p)
{
    double position = p->baseMs;
    if (p->state != Playing) return position;
    position += NowMs() - p->startedAt;
    while (p->loopEnd > p->loopStart && p->loopExit == psNone && position >= p->loopEnd && p->loopsDone < p->loopRepeats) {
        position = p->loopStart + (position - p->loopEnd);
        p->loopsDone++;
        p->baseMs = position;
        p->startedAt = NowMs();
    }
    if (p->loopEnd > p->loopStart && p->loopExit == psNone && position >= p->loopEnd) p->loopExit = psPlayedToEnd;
    if (position >= p->lengthMs) { p->state = Stopped; p->baseMs = position = p->lengthMs; }
    return position;
}

static void SetPosition(Player *p, double ms)
{
    p->baseMs = ms < 0 ? 0 : ms > p->lengthMs ? p->lengthMs : ms;
    p->startedAt = NowMs();
}

int InitialiseLibrary(void) { initialised = 1; return Ok; }
int TerminateLibrary(void) { initialised = 0; return Ok; }
int SetDebugMode(short mode) { return Ok; }
int GetPlaybackDeviceCount(void) { return 1; }
int GetDeviceNumOutputs(short device) { return device == 0 ? 1 : 0; }

int GetDeviceFormat(short device, int *frequency, int *bits, int *channels)
{
    if (device != 0) return InvalidDevice;
    *frequency = DEVICE_RATE; *bits = 16; *channels = 2;
    return Ok;
}

static int CopyName(char **buffer, short length, const char *text)
{
    if (!buffer || !*buffer || length <= 0) return InvalidState;
    strncpy(*buffer, text, (size_t)length - 1);
    (*buffer)[length - 1] = 0;
    return Ok;
}

int GetDeviceName(short device, char **buffer, short length)
{
    return device == 0 ? CopyName(buffer, length, "Stand-in output") : InvalidDevice;
}

int GetDeviceGUID(short device, char **buffer, short length)
{
    return device == 0 ? CopyName(buffer, length, "{00000000-0000-0000-0000-000000000001}") : InvalidDevice;
}

int GetDeviceIndex(const char *guid)
{
    return guid && !strcmp(guid, "{00000000-0000-0000-0000-000000000001}") ? 0 : InvalidDevice;
}

int CreatePlayer(void)
{
    int number;
    if (!initialised) return NotInitialised;
    for (number = 1; number <= MAX_PLAYERS; number++)
        if (!players[number].used) {
            memset(&players[number], 0, sizeof players[number]);
            players[number].used = 1;
            players[number].state = Empty;
            players[number].volume = 100;
            players[number].bufferCount = 10;
            players[number].bufferSize = 500;
            return number;
        }
    return NoMorePlayers;
}

int InitialisePlayer(short number, short device, short channelsIndex)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    if (device != 0 || channelsIndex != 0) return InvalidDevice;
    p->state = Initialised;
    return Ok;
}

int TerminatePlayer(short number)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    p->used = 0;
    p->state = Terminated;
    return Ok;
}

int OpenPlayer(short number, const char *path)
{
    Player *p = Get(number);
    WavInfo info;
    FILE *file;
    if (!p) return InvalidPlayer;
    if (p->state == Empty || p->state == Terminated) return InvalidState;
    file = fopen(path, "rb");
    if (!file) return InvalidPath;
    if (ReadWavInfo(file, &info)) { fclose(file); return InvalidPath; }
    fclose(file);
    p->frames = (int)(info.dataSize / info.blockAlign);
    p->lengthMs = (int)(info.dataSize * 1000.0 / info.byteRate);
    p->loopStart = p->loopEnd = p->loopRepeats = p->loopsDone = 0;
    p->loopExit = psNone;
    SetPosition(p, 0);
    p->state = Open;
    return Ok;
}

int ClosePlayer(short number)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    p->state = Closed;
    p->lengthMs = p->frames = 0;
    SetPosition(p, 0);
    return Ok;
}

int CuePlayer(short number)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    if (p->state < Open) return InvalidState;
    SetPosition(p, 0);
    p->loopsDone = 0;
    p->loopExit = psNone;
    p->state = Cued;
    return Ok;
}

int PlayPlayer(short number)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    if (p->state < Open || p->state == Terminated) return InvalidState;
    if (Position(p) >= p->lengthMs) return InvalidState;
    SetPosition(p, p->baseMs);
    p->state = Playing;
    return Ok;
}

static int Halt(short number, int state)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    if (p->state != Playing) return InvalidState;
    SetPosition(p, Position(p));
    if (p->state == Playing) p->state = state;
    return Ok;
}

int PausePlayer(short number) { return Halt(number, Paused); }
int StopPlayer(short number) { return Halt(number, Stopped); }

int SeekMsPlayer(short number, int milliseconds)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    if (p->state < Open) return InvalidState;
    SetPosition(p, milliseconds);
    return Ok;
}

int SetVolumePlayer(short number, short volume)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    p->volume = volume;
    return Ok;
}

static int Silence(short number, float *left, float *right)
{
    if (!Get(number)) return InvalidPlayer;
    *left = *right = 0;
    return Ok;
}

int GetPlayerDevicePeak(short number, float *left, float *right) { return Silence(number, left, right); }
int GetPlayerBufferPeak(short number, float *left, float *right) { return Silence(number, left, right); }

int GetPlayerState(short number, short *state)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    Position(p);
    *state = (short)p->state;
    return Ok;
}

int GetPlayerPositionMs(short number, int *position)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    *position = (int)Position(p);
    return Ok;
}

int GetTotalLengthPlayer(short number, int *length)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    *length = p->lengthMs;
    return Ok;
}

int GetPlayerSampleRate(short number, int *rate)
{
    if (!Get(number)) return InvalidPlayer;
    *rate = DEVICE_RATE;
    return Ok;
}

int GetPlayerNumSamples(short number, int *frames)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    *frames = p->frames;
    return Ok;
}

int SetLoopMarks(short number, int *startMs, int *endMs, int repeats)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    if (*endMs <= *startMs || repeats <= 0) return InvalidState;
    p->loopStart = *startMs; p->loopEnd = *endMs; p->loopRepeats = repeats;
    p->loopsDone = 0;
    p->loopExit = psNone;
    return Ok;
}

int ExitLoop(short number)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    if (p->loopEnd <= p->loopStart) return InvalidState;
    p->loopExit = psExited;
    return Ok;
}

int ClearLoopMarks(short number)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    p->loopStart = p->loopEnd = p->loopRepeats = p->loopsDone = 0;
    p->loopExit = psNone;
    return Ok;
}

int GetLoopInfo(short number, short *status, short *loopsDone, short *loopsRemaining, short *exitType)
{
    Player *p = Get(number);
    double position;
    if (!p) return InvalidPlayer;
    if (p->loopEnd <= p->loopStart) return InvalidState;
    position = Position(p);
    *status = (short)(p->loopExit != psNone || position >= p->loopEnd ? psAfterEnd : position < p->loopStart ? psBeforeStart : psDuring);
    *loopsDone = (short)p->loopsDone;
    *loopsRemaining = (short)(p->loopRepeats - p->loopsDone);
    *exitType = (short)p->loopExit;
    return Ok;
}

int GetPlayerBufferCount(short number, short *count)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    *count = (short)p->bufferCount;
    return Ok;
}

int SetPlayerBufferCount(short number, short count)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    p->bufferCount = count;
    return Ok;
}

int GetPlayerBufferSize(short number, int *size)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    *size = p->bufferSize;
    return Ok;
}

int SetPlayerBufferSize(short number, int size)
{
    Player *p = Get(number);
    if (!p) return InvalidPlayer;
    p->bufferSize = size;
    return Ok;
}
