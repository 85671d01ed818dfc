/* Stand-in for BRAudio5.dll: durations of audio files and the convertor to WAV. There is no Media
   Foundation here, so only RIFF WAVE files are read: their duration comes from the header, and a
   16-bit PCM WAV is converted to 16-bit PCM at the asked rate and channels (channels mixed or
   copied, rate changed by linear interpolation). Any other source reports an unsupported format. */
#include <stdlib.h>
#include "wavinfo.h"

enum { BR_NO_ERROR, BR_IO_ERROR, BR_UNKNOWN_ERROR, BR_UNSUPPORTED_CHANNELS, BR_UNSUPPORTED_SAMPLERATE,
       BR_UNSUPPORTED_FREQUENCY, BR_UNSUPPORTED_FORMAT, BR_INVALID_CONVERTOR, BR_NO_CONVERTORS_AVAILABLE };
enum { acsClosed, acsIdle, acsConverting, acsConverted, acsError };

#define MAX_CONVERTORS 16
static int states[MAX_CONVERTORS + 1];
static double progress[MAX_CONVERTORS + 1];

int BRAUD5_GetDuration(const char *filename, float *durationSeconds)
{
    WavInfo info;
    FILE *file = fopen(filename, "rb");
    int result;
    if (!file) return BR_IO_ERROR;
    result = ReadWavInfo(file, &info) ? BR_UNSUPPORTED_FORMAT : BR_NO_ERROR;
    fclose(file);
    if (result == BR_NO_ERROR) *durationSeconds = (float)info.dataSize / info.byteRate;
    return result;
}

int BRAUD5_CreateConvertor(void)
{
    int handle;
    for (handle = 1; handle <= MAX_CONVERTORS; handle++)
        if (states[handle] == acsClosed) { states[handle] = acsIdle; progress[handle] = 0; return handle; }
    return 0;
}

int BRAUD5_CloseConvertor(int handle)
{
    if (handle < 1 || handle > MAX_CONVERTORS) return BR_INVALID_CONVERTOR;
    states[handle] = acsClosed;
    return BR_NO_ERROR;
}

int BRAUD5_GetState(int handle, int *state)
{
    if (handle < 1 || handle > MAX_CONVERTORS) return BR_INVALID_CONVERTOR;
    *state = states[handle];
    return BR_NO_ERROR;
}

int BRAUD5_GetProgress(int handle, double *percentDone)
{
    if (handle < 1 || handle > MAX_CONVERTORS) return BR_INVALID_CONVERTOR;
    *percentDone = progress[handle];
    return BR_NO_ERROR;
}

static void PutLittleEndian(unsigned char *to, uint32_t value, int bytes)
{
    int i;
    for (i = 0; i < bytes; i++) to[i] = (unsigned char)(value >> (8 * i));
}

static int Convert(const char *source, const char *destination, int rate, int channels)
{
    WavInfo info;
    FILE *in = fopen(source, "rb"), *out;
    short *samples;
    long frames, outFrames, f;
    unsigned char header[44];
    int c;
    if (!in) return BR_IO_ERROR;
    if (ReadWavInfo(in, &info) || info.formatTag != 1 || info.bitsPerSample != 16) { fclose(in); return BR_UNSUPPORTED_FORMAT; }
    if (channels < 1 || channels > 2) { fclose(in); return BR_UNSUPPORTED_CHANNELS; }
    if (rate < 8000 || rate > 96000) { fclose(in); return BR_UNSUPPORTED_SAMPLERATE; }
    frames = info.dataSize / info.blockAlign;
    samples = malloc((size_t)(frames * info.channels + 1) * sizeof(short));
    fseek(in, info.dataOffset, SEEK_SET);
    frames = (long)fread(samples, (size_t)info.blockAlign, (size_t)frames, in);
    fclose(in);
    out = fopen(destination, "wb");
    if (!out) { free(samples); return BR_IO_ERROR; }
    outFrames = (long)((double)frames * rate / info.sampleRate);
    memcpy(header, "RIFF\0\0\0\0WAVEfmt \x10\0\0\0\x01\0", 22);
    PutLittleEndian(header + 4, (uint32_t)(36 + outFrames * channels * 2), 4);
    PutLittleEndian(header + 22, (uint32_t)channels, 2);
    PutLittleEndian(header + 24, (uint32_t)rate, 4);
    PutLittleEndian(header + 28, (uint32_t)(rate * channels * 2), 4);
    PutLittleEndian(header + 32, (uint32_t)(channels * 2), 2);
    PutLittleEndian(header + 34, 16, 2);
    memcpy(header + 36, "data", 4);
    PutLittleEndian(header + 40, (uint32_t)(outFrames * channels * 2), 4);
    fwrite(header, 1, 44, out);
    for (f = 0; f < outFrames; f++) {
        double position = (double)f * info.sampleRate / rate;
        long first = (long)position, second = first + 1 < frames ? first + 1 : first;
        double weight = position - first;
        for (c = 0; c < channels; c++) {
            double a, b;
            if (channels == 1 && info.channels == 2) {
                a = (samples[first * 2] + samples[first * 2 + 1]) / 2.0;
                b = (samples[second * 2] + samples[second * 2 + 1]) / 2.0;
            } else {
                a = samples[first * info.channels + c % info.channels];
                b = samples[second * info.channels + c % info.channels];
            }
            short value = (short)(a + (b - a) * weight);
            fwrite(&value, sizeof value, 1, out);
        }
    }
    fclose(out);
    free(samples);
    return BR_NO_ERROR;
}

int BRAUD5_ConvertFile(int handle, const char *source, const char *destination, int fileFormat,
                       int sampleRate, int bitsPerSample, short channels)
{
    int result;
    if (handle < 1 || handle > MAX_CONVERTORS || states[handle] == acsClosed) return BR_INVALID_CONVERTOR;
    if (fileFormat != 0 || bitsPerSample != 16) return BR_UNSUPPORTED_FORMAT;
    states[handle] = acsConverting;
    result = Convert(source, destination, sampleRate, channels);
    states[handle] = result == BR_NO_ERROR ? acsConverted : acsError;
    progress[handle] = 100;
    return result;
}
