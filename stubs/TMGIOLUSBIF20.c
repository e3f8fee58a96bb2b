/* Stand-in for TMGIOLUSBIF20.DLL, the Windows driver DLL of a USB IO-Link master, and for the masters
 * that it drives: no hardware, written from the declarations in src/clsTMGIOLUSBIF20_DLL.vb.
 * stubs/stub.targets builds it into libTMGIOLUSBIF20.DLL.so beside the program.
 * Return codes: 0 success, ERR_HANDLE unknown handle, ERR_PORT unknown port, ERR_ARG bad argument,
 * ERR_EMPTY nothing there.
 * Masters: the names in the setting TMGIOL_DEVICES (separated by commas; IOLUSB1 when unset), two
 * ports (0 and 1) each; their state lives as long as the library is loaded.
 * IOL_GetUSBDevices: one ENTRY_SIZE byte entry a master, holding its name ended by a 0 byte. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

enum { OK, ERR_HANDLE, ERR_PORT, ERR_ARG, ERR_EMPTY };
#define ENTRY_SIZE 64
#define MAX_MASTERS (1984 / ENTRY_SIZE)
#define MAX_HANDLES 64

typedef struct { char Version[13]; uint8_t Major, Minor, Build, MajorRevisionIOLStack, MinorRevisionIOLStack, BuildRevisionIOLStack; } TMasterInfo;
typedef struct { char Build[20], Datum[20], Version[20]; } TDllInfo;
typedef struct { uint32_t InfoVersion, PowerSource, PowerLevel; } THardwareInfo;

typedef struct { char name[ENTRY_SIZE]; } Master;

static Master masters[MAX_MASTERS];
static int nmasters = -1, last_handle;
static struct { int handle, master; } opened[MAX_HANDLES];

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
