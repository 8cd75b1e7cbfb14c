/*
 * Stand-in for the SDRplay RSP receiver and its API library (mir_sdr_api), which cannot be had
 * here. It exports, with the parameter types of SDRPlay.vb's Declare lines, only the calls that
 * SDRPlay.vb makes. mir_sdr_ReadPacket gives a synthetic antenna signal, paced to real time (a
 * reader more than 50 ms behind loses the samples it missed, as from a full device buffer):
 * for each offset in MIR_SDR_TONES (comma-separated, Hz from the tuned frequency; unset: one
 * tone at +SampleRate/8) a complex tone of amplitude 1000, or the offsets in MIR_SDR_TONES_B
 * (unset: none) while antenna B is selected, plus uniform noise of at most MIR_SDR_NOISE counts
 * (default 20). MIR_SDR_HWVER gives the hardware version (1 = RSP1, 2 = RSP2, 255 = RSP1A;
 * default 1). The real API's other calls, errors and gain behaviour are not imitated.
 */
#include <math.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define SUCCESS 0
#define SAMPLES_PER_PACKET 252
#define ANTENNA_B 6
#define MAX_TONES 32
#define BUFFER_SECONDS 0.05             /* how far a reader may fall behind before samples are lost */

static double fs = 2e6;                 /* sample rate, Hz */
static double noise;                    /* most counts of noise */
static unsigned long long count;        /* samples given since Init */
static double start;                    /* when sample 0 was due, s */
static int antenna;
static int ntones[2];
static double tones[2][MAX_TONES];

static double now(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec * 1e-9;
}

static int tonelist(const char *name, double *t, int deflt)
{
    const char *s = getenv(name);
    char *end;
    int n = 0;
    if (s == NULL) {
        if (deflt) t[n++] = fs / 8;
        return n;
    }
    while (*s && n < MAX_TONES) {
        t[n] = strtod(s, &end);
        if (end == s) break;
        n++;
        s = end + strspn(end, ", ");
    }
    return n;
}

int mir_sdr_ApiVersion(float *version) { *version = 2.13f; return SUCCESS; }
int mir_sdr_DebugEnable(unsigned int enable) { return SUCCESS; }
int mir_sdr_SetParam(int id, int value) { return SUCCESS; }
int mir_sdr_SetDcMode(int dcCal, int speedup) { return SUCCESS; }
int mir_sdr_SetDcTrackTime(int trackTime) { return SUCCESS; }
int mir_sdr_AmPortSelect(int port) { return SUCCESS; }
int mir_sdr_RSPII_BiasTControl(unsigned int enable) { return SUCCESS; }
int mir_sdr_rsp1a_BiasT(unsigned int enable) { return SUCCESS; }
int mir_sdr_rsp1a_DabNotch(unsigned int enable) { return SUCCESS; }
int mir_sdr_rsp1a_BroadcastNotch(unsigned int enable) { return SUCCESS; }
int mir_sdr_RSPII_RfNotchEnable(unsigned int enable) { return SUCCESS; }
int mir_sdr_Uninit(void) { return SUCCESS; }

int mir_sdr_GetHwVersion(unsigned char *ver)
{
    const char *s = getenv("MIR_SDR_HWVER");
    *ver = s ? (unsigned char)atoi(s) : 1;
    return SUCCESS;
}

int mir_sdr_RSPII_AntennaControl(int select) { antenna = select; return SUCCESS; }

int mir_sdr_SetGrAltMode(int *gRidx, int LNAstate, int *gRdBsystem, int grDbsystem, int syncUpdate)
{
    *gRdBsystem = *gRidx;
    return SUCCESS;
}

int mir_sdr_Init(int gRdB, double fsMHz, double rfMHz, int bwType, int ifType, int *samplesPerPacket)
{
    fs = fsMHz * 1e6;
    *samplesPerPacket = SAMPLES_PER_PACKET;
    ntones[0] = tonelist("MIR_SDR_TONES", tones[0], 1);
    ntones[1] = tonelist("MIR_SDR_TONES_B", tones[1], 0);
    noise = getenv("MIR_SDR_NOISE") ? atof(getenv("MIR_SDR_NOISE")) : 20;
    count = 0;
    start = now();
    return SUCCESS;
}

int mir_sdr_ReadPacket(short *xi, short *xq, unsigned int *firstSampleNum, int *grChanged, int *rfChanged, int *fsChanged)
{
    int b = antenna == ANTENNA_B, i, k;
    double due;
    struct timespec t;

    for (i = 0; i < SAMPLES_PER_PACKET; i++) {
        double re = noise * (2.0 * rand() / RAND_MAX - 1), im = noise * (2.0 * rand() / RAND_MAX - 1);
        for (k = 0; k < ntones[b]; k++) {
            double phase = 2 * M_PI * fmod(tones[b][k] * (double)(count + i) / fs, 1.0);
            re += 1000 * cos(phase);
            im += 1000 * sin(phase);
        }
        xi[i] = (short)lrint(re);
        xq[i] = (short)lrint(im);
    }
    *firstSampleNum = (unsigned int)count;
    *grChanged = *rfChanged = *fsChanged = 0;
    count += SAMPLES_PER_PACKET;

    /* Returns when the packet's last sample is due. A reader that fell behind by more than the
       device's buffer has lost those samples, and the stream goes on from now. */
    due = now();
    if (due - (start + count / fs) > BUFFER_SECONDS) start = due - count / fs;
    due = start + count / fs;
    t.tv_sec = (time_t)due;
    t.tv_nsec = (long)((due - t.tv_sec) * 1e9);
    clock_nanosleep(CLOCK_MONOTONIC, TIMER_ABSTIME, &t, NULL);
    return SUCCESS;
}
