/* Stand-in for TMGIOLUSBIF20.DLL, driver of USB IO-Link masters, and for its masters: the names in
 * TMGIOL_DEVICES (comma separated; IOLUSB1 when unset), each with ports 0 and 1, kept while the library
 * is loaded. IOL_GetUSBDevices writes a 64 byte entry (ENTRY_SIZE) a master, its name. Calls return OK
 * (0) or an ERR_ code below. A port starts in MODE_INACTIVE; its device speaks COM2 and returns its
 * outputs as inputs, PD_VALID in MODE_OPERATE alone. */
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
enum { DS_UPLOAD = 1, DS_DOWNLOAD };
#define ENTRY_SIZE 64
#define MAX_MASTERS (1984 / ENTRY_SIZE)
#define PORTS 2
#define PD_SIZE 576
#define LOG_STEP_MS 10
#define MAX_PARAMS 32
#define MAX_EVENTS 64
#define IOLINK(mode) ((mode) == MODE_PREOPERATE || (mode) == MODE_OPERATE)

typedef struct { char Version[13]; uint8_t Major, Minor, Build, MajorRevisionIOLStack, MinorRevisionIOLStack, BuildRevisionIOLStack; } TMasterInfo;
typedef struct { char Build[20], Datum[20], Version[20]; } TDllInfo;
typedef struct { uint32_t InfoVersion, PowerSource, PowerLevel; } THardwareInfo;
typedef struct { uint8_t PortModeDetails, TargetMode, CRID, DSConfigure, Synchronisation, FunctionID[2], InspectionLevel, VendorID[2], DeviceID[3], SerialNumber[16], InputLength, OutputLength; } TPortConfiguration;
typedef struct { char COM[10]; uint8_t DirectParameterPage[16], ActualMode, DeviceStatus, CurrentBaudrate; } TInfoEx;
typedef struct { uint8_t Result[256]; uint16_t Index; uint8_t SubIndex, Length, ErrorCode, AdditionalCode; } TParameter;
typedef struct { uint16_t Number, Port, EventCode; uint8_t Instance, Mode, Type, PDValid, LocalGenerated; } TEvent;
typedef struct { uint32_t TPowerDown1, TRecover1, InitiateWakeup, TWakeup, TransmissionFlags, Baudrate, StartPatternLength, TMinWait, TWaitReturn, ReturnPatternLength, TPowerDown2; uint8_t StartPattern[16], ReturnPattern[32]; } TTransparentParameter;

typedef struct { int count; TParameter param[MAX_PARAMS]; } Parameters;
typedef struct { TPortConfiguration config; uint8_t mode, pd[PD_SIZE]; uint32_t pdlen; Parameters device, storage; TTransparentParameter transparent; } PortState;
typedef struct { char name[ENTRY_SIZE]; int open; PortState port[PORTS]; TEvent events[MAX_EVENTS]; int nevents, last_event; uint8_t customer[16]; PortState *logged; FILE *log; pthread_t logger; volatile uint32_t sample_ms; } Master;

static Master masters[MAX_MASTERS];
static int nmasters = -1;
static pthread_mutex_t pd_lock = PTHREAD_MUTEX_INITIALIZER;

static void init(void) {
	if (nmasters >= 0) return;
	char list[MAX_MASTERS * ENTRY_SIZE] = "IOLUSB1";
	if (getenv("TMGIOL_DEVICES")) strncpy(list, getenv("TMGIOL_DEVICES"), sizeof list - 1);
	nmasters = 0;
	for (char *s = strtok(list, ","); s && nmasters < MAX_MASTERS; s = strtok(NULL, ","))
		strncpy(masters[nmasters++].name, s, ENTRY_SIZE - 1);
}

/* A master's handle is its place in the list, from 1, while it is open. */
static Master *find(int handle) {
	return handle > 0 && handle <= nmasters && masters[handle - 1].open ? &masters[handle - 1] : NULL;
}
#define MASTER Master *m = find(Handle); if (!m) return ERR_HANDLE;
#define PORT MASTER if (Port >= PORTS) return ERR_PORT; PortState *p = &m->port[Port];

/* Queues EventCode 0xFF21 when the port's IO-Link communication starts, 0xFF22 when it ends;
 * a full queue takes no more. */
static void set_mode(Master *m, PortState *p, uint8_t mode) {
	int started = IOLINK(mode);
	if (IOLINK(p->mode) != started && m->nevents < MAX_EVENTS)
		m->events[m->nevents++] = (TEvent){ ++m->last_event, p - m->port, started ? 0xFF21 : 0xFF22, 0, 1, 1, mode == MODE_OPERATE, 1 };
	p->mode = mode;
}

int IOL_GetUSBDevices(char *pDeviceList, int MaxNumberOfEntries) {
	init();
	for (int i = 0; i < nmasters && i < MaxNumberOfEntries; i++)
		memcpy(pDeviceList + i * ENTRY_SIZE, masters[i].name, ENTRY_SIZE);
	return nmasters;
}

int IOL_Create(const char *Device) {
	init();
	for (int i = 0; i < nmasters; i++)
		if (!strcmp(masters[i].name, Device)) return masters[i].open = 1, i + 1;
	return 0;
}

int IOL_Destroy(int Handle) {
	MASTER
	m->open = 0;
	return OK;
}

int IOL_GetDLLInfo(TDllInfo *DllInfo) {
	*DllInfo = (TDllInfo){ "stub build 7", "15.12.2026", "0.3.0-stand-in" };
	return OK;
}

int IOL_GetMasterInfo(int Handle, TMasterInfo *pMasterInfo) {
	MASTER
	*pMasterInfo = (TMasterInfo){ "STAND-IN-2.5b", 2, 5, 11, 1, 13, 77 };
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
	set_mode(m, p, pPortConfig->TargetMode);
	return OK;
}

int IOL_SetCommand(int Handle, uint32_t Port, uint32_t Command) {
	PORT
	if (Command != MODE_PREOPERATE && Command != MODE_OPERATE) return ERR_ARG;
	set_mode(m, p, Command);
	return OK;
}

int IOL_GetModeEx(int Handle, uint32_t Port, TInfoEx *pInfo, int OnlyStatus) {
	PORT
	if (!OnlyStatus) {
		*pInfo = (TInfoEx){ "" };
		if (IOLINK(p->mode)) {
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
	while (m->sample_ms) {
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
	pthread_create(&m->logger, NULL, log_inputs, m);
	return OK;
}

int IOL_StopDataLogging(int Handle) {
	MASTER
	if (!m->log) return ERR_EMPTY;
	m->sample_ms = 0;
	pthread_join(m->logger, NULL);
	fclose(m->log);
	m->log = NULL;
	return OK;
}

static TParameter *find_parameter(Parameters *d, const TParameter *q) {
	for (int i = 0; i < d->count; i++)
		if (d->param[i].Index == q->Index && d->param[i].SubIndex == q->SubIndex) return &d->param[i];
	return NULL;
}

int IOL_WriteReq(int Handle, uint32_t Port, TParameter *pParameter) {
	PORT
	TParameter *kept = find_parameter(&p->device, pParameter);
	if (!kept && p->device.count == MAX_PARAMS) return ERR_ARG;
	*(kept ? kept : &p->device.param[p->device.count++]) = *pParameter;
	return OK;
}

/* An index never written answers IO-Link's 'index not available'. */
int IOL_ReadReq(int Handle, uint32_t Port, TParameter *pParameter) {
	PORT
	TParameter *kept = find_parameter(&p->device, pParameter);
	pParameter->Length = kept ? kept->Length : 0;
	if (kept) memcpy(pParameter->Result, kept->Result, kept->Length);
	pParameter->ErrorCode = kept ? 0 : 0x80;
	pParameter->AdditionalCode = kept ? 0 : 0x11;
	return OK;
}

int IOL_ReadEvent(int Handle, TEvent *pEvent, uint32_t *Status) {
	MASTER
	*Status = 0;
	if (!m->nevents) return ERR_EMPTY;
	*pEvent = m->events[0];
	memmove(m->events, m->events + 1, (*Status = --m->nevents) * sizeof(TEvent));
	return OK;
}

int IOL_DS_Command(int Handle, uint32_t Port, uint32_t DSCommand) {
	PORT
	if (DSCommand == DS_UPLOAD) p->storage = p->device;
	else if (DSCommand == DS_DOWNLOAD) p->device = p->storage;
	else return ERR_ARG;
	return OK;
}

int IOL_SetTransparentModeExt(int Handle, uint32_t Port, TTransparentParameter *pParameter) {
	PORT
	if (pParameter->StartPatternLength > 16 || pParameter->ReturnPatternLength > 32) return ERR_ARG;
	p->transparent = *pParameter;
	set_mode(m, p, MODE_TRANSPARENT);
	return OK;
}

int IOL_SetTransparentMode(int Handle, TTransparentParameter *pParameter) {
	return IOL_SetTransparentModeExt(Handle, 0, pParameter);
}

int IOL_SetCustomerData(int Handle, const uint8_t *pCustomerData) {
	MASTER
	memcpy(m->customer, pCustomerData, 16);
	return OK;
}

int IOL_GetCustomerData(int Handle, uint8_t *pCustomerData) {
	MASTER
	memcpy(pCustomerData, m->customer, 16);
	return OK;
}
