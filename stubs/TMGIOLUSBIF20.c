/* Stand-in for TMGIOLUSBIF20.DLL, the Windows driver DLL of a USB IO-Link master, and for the masters
 * that it drives: no hardware, written from the declarations in src/clsTMGIOLUSBIF20_DLL.vb.
 * stubs/stub.targets builds it into libTMGIOLUSBIF20.DLL.so beside the program.
 * Return codes: 0 success, ERR_HANDLE unknown handle, ERR_PORT unknown port, ERR_ARG bad argument,
 * ERR_EMPTY nothing there, ERR_FILE a file that can't be created.
 * Masters: the names in the setting TMGIOL_DEVICES (separated by commas; IOLUSB1 when unset), two
 * ports (0 and 1) each; their state lives as long as the library is loaded.
 * IOL_GetUSBDevices: one ENTRY_SIZE byte entry a master, holding its name ended by a 0 byte.
 * Port modes (TargetMode, IOL_SetCommand, ActualMode): MODE_INACTIVE (at the start), MODE_PREOPERATE
 * and MODE_OPERATE (IO-Link), MODE_TRANSPARENT. Process data Status: PD_VALID in MODE_OPERATE alone,
 * else PD_INVALID. The simulated device speaks COM2 and returns as its inputs the outputs last
 * written to it. Logging samples every LOG_STEP_MS milliseconds at the most. */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

enum { OK, ERR_HANDLE, ERR_PORT, ERR_ARG, ERR_EMPTY, ERR_FILE };
enum { MODE_INACTIVE, MODE_PREOPERATE, MODE_OPERATE, MODE_TRANSPARENT };
enum { PD_INVALID, PD_VALID };
#define ENTRY_SIZE 64
#define MAX_MASTERS (1984 / ENTRY_SIZE)
#define MAX_HANDLES 64
#define PORTS 2
#define PD_SIZE 576
#define LOG_STEP_MS 10

typedef struct { char Version[13]; uint8_t Major, Minor, Build, MajorRevisionIOLStack, MinorRevisionIOLStack, BuildRevisionIOLStack; } TMasterInfo;
typedef struct { char Build[20], Datum[20], Version[20]; } TDllInfo;
typedef struct { uint32_t InfoVersion, PowerSource, PowerLevel; } THardwareInfo;
typedef struct { uint8_t PortModeDetails, TargetMode, CRID, DSConfigure, Synchronisation, FunctionID[2], InspectionLevel, VendorID[2], DeviceID[3], SerialNumber[16], InputLength, OutputLength; } TPortConfiguration;
typedef struct { char COM[10]; uint8_t DirectParameterPage[16], ActualMode, DeviceStatus, CurrentBaudrate; } TInfoEx;

typedef struct { TPortConfiguration config; uint8_t mode, pd[PD_SIZE]; uint32_t pdlen; } PortState;
typedef struct { char name[ENTRY_SIZE]; PortState port[PORTS]; PortState *logged; FILE *log; pthread_t logger; volatile int logging; uint32_t sample_ms; } Master;

static Master masters[MAX_MASTERS];
static int nmasters = -1, last_handle;
static struct { int handle, master; } opened[MAX_HANDLES];
static pthread_mutex_t pd_lock = PTHREAD_MUTEX_INITIALIZER;

static void init(void) {
    if (nmasters >= 0) return;
    char list[MAX_MASTERS * ENTRY_SIZE] = "IOLUSB1";
    if (getenv("TMGIOL_DEVICES")) strncpy(list, getenv("TMGIOL_DEVICES"), sizeof list - 1);
    nmasters = 0;
    for (char *s = strtok(list, ","); s && nmasters < MAX_MASTERS; s = strtok(NULL, ","))
        strncpy(masters[nmasters++].name, s, ENTRY_SIZE - 1);
}

static Master *find(int handle) {
    for (int i = 0; handle && i < MAX_HANDLES; i++)
        if (opened[i].handle == handle) return &masters[opened[i].master];
    return NULL;
}
#define MASTER Master *m = find(Handle); if (!m) return ERR_HANDLE;
#define PORT MASTER if (Port >= PORTS) return ERR_PORT; PortState *p = &m->port[Port];

int IOL_GetUSBDevices(char *pDeviceList, int MaxNumberOfEntries) {
    init();
    for (int i = 0; i < nmasters && i < MaxNumberOfEntries; i++)
        memcpy(pDeviceList + i * ENTRY_SIZE, masters[i].name, ENTRY_SIZE);
    return nmasters;
}

int IOL_Create(const char *Device) {
    init();
    for (int i = 0; i < nmasters; i++)
        if (!strcmp(masters[i].name, Device))
            for (int j = 0; j < MAX_HANDLES; j++)
                if (!opened[j].handle) {
                    opened[j].master = i;
                    return opened[j].handle = ++last_handle;
                }
    return 0;
}

int IOL_Destroy(int Handle) {
    for (int i = 0; Handle && i < MAX_HANDLES; i++)
        if (opened[i].handle == Handle) return opened[i].handle = 0, OK;
    return ERR_HANDLE;
}

int IOL_GetDLLInfo(TDllInfo *DllInfo) {
    *DllInfo = (TDllInfo){ "stub build 7", "15.12.2026", "0.3.0-stand-in" };
    return OK;
}

int IOL_GetMasterInfo(int Handle, TMasterInfo *pMasterInfo) {
    MASTER
    *pMasterInfo = (TMasterInfo){ { 'S','T','A','N','D','-','I','N','-','2','.','5','b' }, 2, 5, 11, 1, 13, 77 };
    return OK;
}

int IOL_GetHWInfo(int Handle, THardwareInfo *Info) {
    MASTER
    *Info = (THardwareInfo){ 3, 1, 500 };
    return OK;
}

int IOL_SetPortConfig(int Handle, uint32_t Port, TPortConfiguration *pPortConfig) {
    PORT
    if (pPortConfig->TargetMode > MODE_TRANSPARENT) return ERR_ARG;
    p->config = *pPortConfig;
    p->mode = pPortConfig->TargetMode;
    return OK;
}

int IOL_SetCommand(int Handle, uint32_t Port, uint32_t Command) {
    PORT
    if (Command != MODE_PREOPERATE && Command != MODE_OPERATE) return ERR_ARG;
    p->mode = Command;
    return OK;
}

int IOL_GetModeEx(int Handle, uint32_t Port, TInfoEx *pInfo, int OnlyStatus) {
    PORT
    if (!OnlyStatus) {
        *pInfo = (TInfoEx){ "" };
        if (p->mode == MODE_PREOPERATE || p->mode == MODE_OPERATE) {
            strcpy(pInfo->COM, "COM2");
            pInfo->CurrentBaudrate = 2;
            memcpy(pInfo->DirectParameterPage + 7, p->config.VendorID, 2);
            memcpy(pInfo->DirectParameterPage + 9, p->config.DeviceID, 3);
            memcpy(pInfo->DirectParameterPage + 12, p->config.FunctionID, 2);
        }
    }
    pInfo->ActualMode = p->mode;
    pInfo->DeviceStatus = 0;
    return OK;
}

int IOL_WriteOutputs(int Handle, uint32_t Port, const uint8_t *pData, uint32_t Length) {
    PORT
    if (Length > PD_SIZE) return ERR_ARG;
    pthread_mutex_lock(&pd_lock);
    memcpy(p->pd, pData, p->pdlen = Length);
    pthread_mutex_unlock(&pd_lock);
    return OK;
}

int IOL_ReadOutputs(int Handle, uint32_t Port, uint8_t *pData, uint32_t *Length, uint32_t *Status) {
    PORT
    memcpy(pData, p->pd, *Length = p->pdlen);
    *Status = p->mode == MODE_OPERATE ? PD_VALID : PD_INVALID;
    return OK;
}

/* The simulated device's inputs are the outputs last written to it. */
int IOL_ReadInputs(int Handle, uint32_t Port, uint8_t *pData, uint32_t *Length, uint32_t *Status) {
    return IOL_ReadOutputs(Handle, Port, pData, Length, Status);
}

int IOL_TransferProcessData(int Handle, uint32_t Port, const uint8_t *pDataOut, uint32_t LengthOut, uint8_t *pDataIn, uint32_t *LengthIn, uint32_t *Status) {
    int result = IOL_WriteOutputs(Handle, Port, pDataOut, LengthOut);
    return result ? result : IOL_ReadInputs(Handle, Port, pDataIn, LengthIn, Status);
}

static void *log_inputs(void *arg) {
    Master *m = arg;
    struct timespec start, now;
    clock_gettime(CLOCK_MONOTONIC, &start);
    while (m->logging) {
        clock_gettime(CLOCK_MONOTONIC, &now);
        pthread_mutex_lock(&pd_lock);
        PortState *p = m->logged;
        fprintf(m->log, "%ld", (now.tv_sec - start.tv_sec) * 1000 + (now.tv_nsec - start.tv_nsec) / 1000000);
        for (uint32_t i = 0; i < p->pdlen; i++) fprintf(m->log, " %02X", p->pd[i]);
        fputc('\n', m->log);
        fflush(m->log);
        pthread_mutex_unlock(&pd_lock);
        usleep(m->sample_ms * 1000);
    }
    return NULL;
}

int IOL_StartDataLogging(int Handle, uint32_t Port, const char *pFileName, uint32_t *pSampleTimeMs) {
    PORT
    if (m->log) return ERR_ARG;
    if (*pSampleTimeMs < LOG_STEP_MS) *pSampleTimeMs = LOG_STEP_MS;
    if (!(m->log = fopen(pFileName, "w"))) return ERR_FILE;
    m->logged = p;
    m->sample_ms = *pSampleTimeMs;
    m->logging = 1;
    pthread_create(&m->logger, NULL, log_inputs, m);
    return OK;
}

int IOL_StopDataLogging(int Handle) {
    MASTER
    if (!m->log) return ERR_EMPTY;
    m->logging = 0;
    pthread_join(m->logger, NULL);
    fclose(m->log);
    m->log = NULL;
    return OK;
}
