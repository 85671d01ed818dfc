/* Stand-in for psAudio.dll (SmoothStream core scans): level scans over interleaved 16-bit sample
   buffers. bufLen and volStep are in bytes; every (volStep / 2)th sample is looked at. Levels are
   percentages of full scale. */
#include <stdlib.h>

#define FULL_SCALE 32767.0f

/* Raises *maxLeft and *maxRight (never lowers them) and returns the larger; -1 for a step of zero
   or less, -2 for a step that is not a whole number of 4-byte stereo frames. */
float AudioScanBufferForMaxLevel(const short *buffer, int bufLen, short channels,
                                 float *maxLeft, float *maxRight, short volStep)
{
    int count = bufLen / 2, step = volStep / 2, i;
    if (volStep <= 0) return -1.0f;
    if (volStep % 4 != 0) return -2.0f;
    for (i = 0; i + (channels > 1 ? 1 : 0) < count; i += step) {
        float left = abs(buffer[i]) * 100.0f / FULL_SCALE;
        float right = channels > 1 ? abs(buffer[i + 1]) * 100.0f / FULL_SCALE : left;
        if (left > *maxLeft) *maxLeft = left;
        if (right > *maxRight) *maxRight = right;
    }
    return *maxLeft > *maxRight ? *maxLeft : *maxRight;
}

/* Returns the index (in samples) of the first frame, or with getLastSample the last frame, in
   which a channel reaches triggerLevel percent; -1 when none does. */
int AudioScanBufferForSampleAboveThreshold(const short *buffer, int bufLen, short channels,
                                           float triggerLevel, short volStep, int getLastSample)
{
    int count = bufLen / 2, ch = channels > 0 ? channels : 1, step = volStep / 2, found = -1, i, c;
    if (step < ch) step = ch;
    step -= step % ch;
    for (i = 0; i + ch <= count; i += step)
        for (c = 0; c < ch; c++)
            if (abs(buffer[i + c]) * 100.0f / FULL_SCALE >= triggerLevel) {
                if (!getLastSample) return i;
                found = i;
                break;
            }
    return found;
}
