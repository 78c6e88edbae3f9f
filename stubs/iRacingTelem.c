/* Stand-in for the iRacing simulator's telemetry DLL (iRacingTelem.dll), not the simulator itself.
   The simulator runs while the file named by IRACING_SAMPLES exists; each whole line appended to it
   is one sample: gear rpm maxRpm revLimiterEngaged fuelKgRemaining fuelKgMax pitSpeedLimiter */
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

enum { kNoStateInfo, kDriverInput, kGaugeData, kTypes };
typedef struct { int gear; } DriverInput;
typedef struct { float rpm, maxRpm; int revLimiterEngaged; float fuelKgRemaining, fuelKgMax; int pitSpeedLimiter; } GaugeData;

static FILE *samples;
static char line[256];
static int used, held, requested[kTypes];
static DriverInput driverInput;
static GaugeData gaugeData;

static const char *path(void) { return getenv("IRACING_SAMPLES"); }

int AppBegin(const char *name, void *hWnd) {
    if (!path() || !(samples = fopen(path(), "r"))) return 0;
    used = held = 0;
    printf("iRacingTelem: connected to %s\n", name);
    fflush(stdout);
    return 1;
}

void AppEnd(void) {
    if (samples) fclose(samples);
    samples = NULL;
    puts("iRacingTelem: AppEnd");
    fflush(stdout);
}

int AppCheckIfSimActiveQ(void) { return path() && access(path(), F_OK) == 0; }

int AppRequestDataItems(int count, const int *items) {
    for (int i = 0; i < kTypes; i++) requested[i] = 0;
    for (int i = 0; i < count; i++) if (items[i] >= 0 && items[i] < kTypes) requested[items[i]] = 1;
    return 1;
}

int AppRequestDataAtPhysicsRate(int enable) { return 1; }
int AppEnableSampling(int enable) { return 1; }

/* Waits up to timeOutMs for the next whole line; the sample type stays as the caller set it. */
int AppWaitForNewSample(int *sampleType, int timeOutMs) {
    for (int waited = 0; samples && waited <= timeOutMs;) {
        int c = getc(samples);
        if (c == EOF) { clearerr(samples); usleep(10000); waited += 10; continue; }
        if (c != '\n') { if (used < (int)sizeof line - 1) line[used++] = c; continue; }
        line[used] = 0;
        used = 0;
        if (sscanf(line, "%d %f %f %d %f %f %d", &driverInput.gear, &gaugeData.rpm, &gaugeData.maxRpm,
                   &gaugeData.revLimiterEngaged, &gaugeData.fuelKgRemaining, &gaugeData.fuelKgMax,
                   &gaugeData.pitSpeedLimiter) == 7)
            return held = 1;
    }
    return 0;
}

void *AppGetSimData(int sampleType) {
    if (held && sampleType == kDriverInput && requested[kDriverInput]) return &driverInput;
    if (held && sampleType == kGaugeData && requested[kGaugeData]) return &gaugeData;
    return NULL;
}

void AppClearSample(void) { held = 0; }
int AppCheckIfSimDataOverrunQ(void) { return 0; }
void AppClearSimDataOverrun(void) {}
