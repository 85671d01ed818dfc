/* Stand-in for winmm.dll (Windows multimedia devices): this machine has no wave devices, so the
   device counts are zero and asking for a device's capabilities reports a bad device id. */
#define MMSYSERR_BADDEVICEID 2

int waveOutGetNumDevs(void) { return 0; }
int waveInGetNumDevs(void) { return 0; }
int waveOutGetDevCaps(int device, void *caps, int size) { return MMSYSERR_BADDEVICEID; }
int waveInGetDevCaps(int device, void *caps, int size) { return MMSYSERR_BADDEVICEID; }
int waveOutGetDevCapsA(int device, void *caps, int size) { return MMSYSERR_BADDEVICEID; }
int waveInGetDevCapsA(int device, void *caps, int size) { return MMSYSERR_BADDEVICEID; }
