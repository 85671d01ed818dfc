/* Part of the native stand-ins: reads the format and data chunk of a RIFF WAVE file. */
#include <stdio.h>
#include <stdint.h>
#include <string.h>

typedef struct {
    int formatTag, channels, sampleRate, byteRate, blockAlign, bitsPerSample;
    long dataOffset, dataSize;
} WavInfo;

/* Returns 0 when the file is a RIFF WAVE file with a format and a data chunk. */
static int ReadWavInfo(FILE *file, WavInfo *info)
{
    unsigned char header[12], chunk[8], fmt[16];
    int haveFormat = 0;
    memset(info, 0, sizeof *info);
    if (fread(header, 1, 12, file) != 12 || memcmp(header, "RIFF", 4) || memcmp(header + 8, "WAVE", 4)) return -1;
    while (fread(chunk, 1, 8, file) == 8) {
        long size = (long)((uint32_t)chunk[4] | (uint32_t)chunk[5] << 8 | (uint32_t)chunk[6] << 16 | (uint32_t)chunk[7] << 24);
        long start = ftell(file);
        if (!memcmp(chunk, "fmt ", 4) && size >= 16 && fread(fmt, 1, 16, file) == 16) {
            info->formatTag = fmt[0] | fmt[1] << 8;
            info->channels = fmt[2] | fmt[3] << 8;
            info->sampleRate = fmt[4] | fmt[5] << 8 | fmt[6] << 16 | fmt[7] << 24;
            info->byteRate = fmt[8] | fmt[9] << 8 | fmt[10] << 16 | fmt[11] << 24;
            info->blockAlign = fmt[12] | fmt[13] << 8;
            info->bitsPerSample = fmt[14] | fmt[15] << 8;
            haveFormat = 1;
        } else if (!memcmp(chunk, "data", 4)) {
            info->dataOffset = start;
            info->dataSize = size;
            return haveFormat && info->byteRate > 0 ? 0 : -1;
        }
        fseek(file, start + size + (size & 1), SEEK_SET);
    }
    return -1;
}
