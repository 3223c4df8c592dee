/*
 * Stand-in for FTD2XX.DLL, FTChipID.DLL and kernel32's Sleep on Mono, written from the Declares in
 * src/Mftdi.vb; no USB device or driver is behind it. src/App.config maps the three libraries here.
 * Devices come from FTD2XX_DEVICES, "serial=description;serial=description"; unset, there are none.
 * All state (EEPROM settings, user area, EEPROM words, loopback line, comm state) lives in memory.
 * A handle is the device index + 1.
 */
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

enum { FT_OK, FT_INVALID_HANDLE, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_INVALID_PARAMETER = 6 };
#define FT_LIST_BY_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_SERIAL_NUMBER 1
#define FT_OPEN_BY_DESCRIPTION 2
#define MAX_DEVICES 8
#define UA_SIZE 64
#define EE_WORDS 64
#define LINE_SIZE 4096

typedef struct {
    int32_t signature1, signature2, version;
    int16_t VendorId, ProductId;
    int32_t Manufacturer, ManufacturerId, Description, SerialNumber;
    int16_t MaxPower, PnP, SelfPowered, RemoteWakeup;
    uint8_t Rev4, IsoIn, IsoOut, PullDownEnable, SerNumEnable, USBVersionEnable;
    int16_t USBVersion;
    uint8_t Rev5, IsoInA, IsoInB, IsoOutA, IsoOutB, PullDownEnable5, SerNumEnable5, USBVersionEnable5;
    int16_t USBVersion5;
    uint8_t AlsHighCurrent, BlsHighCurrent, IFAlsFifo, IFAlsFifoTar, IFAlsFastSer, AlsVCP, IFBlsFifo,
        IFBlsFifoTar, IFBlsFastSer, BlsVCP, UseExtOSC, HighDriveIOs, EndPointSize, PullDownEnableR,
        SerNumEnableR, InvertTXD, InvertRXD, InvertRTS, InvertCTS, InvertDTR, InvertDSR, InvertDCD,
        InvertRI, Cbus0, Cbus1, Cbus2, Cbus3, Cbus4, RIsVCP;
} FT_PROGRAM_DATA;
typedef struct {
    int32_t DCBlength, BaudRate, Flags;
    int16_t wReserved, XonLim, XoffLim;
    uint8_t ByteSize, Parity, StopBits, XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    int16_t wReserved1;
} FTDCB;
typedef struct { int32_t Internal, InternalHigh, Offset, OffsetHigh, hEvent; } lpOverlapped;

typedef struct {
    char serial[16], description[64];
    int open, fill;
    FTDCB dcb;
    FT_PROGRAM_DATA settings;
    char ua[UA_SIZE];
    uint16_t words[EE_WORDS];
    char line[LINE_SIZE];
} device;

static device devices[MAX_DEVICES];
static int count = -1;

static int device_count(void)
{
    if (count < 0) {
        const char *set = getenv("FTD2XX_DEVICES");
        char *list = strdup(set ? set : ""), *rest = list, *item;
        count = 0;
        while ((item = strsep(&rest, ";")) && count < MAX_DEVICES) {
            char *description = strchr(item, '=');
            if (!*item) continue;
            if (description) *description++ = 0;
            device *d = &devices[count++];
            strncpy(d->serial, item, sizeof d->serial - 1);
            strncpy(d->description, description ? description : "", sizeof d->description - 1);
            d->dcb.BaudRate = 9600;
            d->dcb.ByteSize = 8;
            memset(d->words, 0xFF, sizeof d->words);
        }
        free(list);
    }
    return count;
}

/* The listed device at an index, or NULL. */
static device *listed(int32_t index)
{
    return index >= 0 && index < device_count() ? &devices[index] : NULL;
}

/* The open device behind a handle, or NULL. */
static device *opened(int32_t handle)
{
    device *d = listed(handle - 1);
    return d && d->open ? d : NULL;
}

/* Copies text into a caller's buffer of length bytes, terminator included. */
static int put(char *buffer, int length, const char *text)
{
    if (!buffer || length <= (int)strlen(text)) return FT_INVALID_PARAMETER;
    strcpy(buffer, text);
    return FT_OK;
}

/* A device's serial number or description, as the FT_OPEN_BY_ flags choose; NULL for neither. */
static const char *name_of(const device *d, uint32_t flags)
{
    return flags & FT_OPEN_BY_SERIAL_NUMBER ? d->serial : flags & FT_OPEN_BY_DESCRIPTION ? d->description : NULL;
}

int FT_ListDevices(void *arg1, char *arg2, uint32_t flags)
{
    device *d;
    if (flags & FT_LIST_BY_NUMBER_ONLY) {
        if (!arg1) return FT_INVALID_PARAMETER;
        *(int32_t *)arg1 = device_count();
        return FT_OK;
    }
    if (!(flags & FT_LIST_BY_INDEX) || !arg2 || !name_of(devices, flags)) return FT_INVALID_PARAMETER;
    if (!(d = listed((int32_t)(intptr_t)arg1))) return FT_DEVICE_NOT_FOUND;
    strcpy(arg2, name_of(d, flags));
    return FT_OK;
}

int FT_Open(int16_t number, int32_t *handle)
{
    device *d = listed(number);
    if (!d) return FT_DEVICE_NOT_FOUND;
    if (d->open) return FT_DEVICE_NOT_OPENED;
    d->open = 1;
    *handle = number + 1;
    return FT_OK;
}

int FT_Close(int32_t handle)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    d->open = 0;
    return FT_OK;
}

int FT_EE_Program(int32_t handle, FT_PROGRAM_DATA *data)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    d->settings = *data;
    return FT_OK;
}

int FT_EE_Read(int32_t handle, FT_PROGRAM_DATA *data)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    *data = d->settings;
    return FT_OK;
}

int FT_EE_UASize(int32_t handle, int32_t *size)
{
    if (!opened(handle)) return FT_INVALID_HANDLE;
    *size = UA_SIZE;
    return FT_OK;
}

int FT_EE_UAWrite(int32_t handle, const char *data, int32_t length)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    if (length < 0 || length > UA_SIZE) return FT_INVALID_PARAMETER;
    memcpy(d->ua, data, length);
    return FT_OK;
}

int FT_EE_UARead(int32_t handle, char *data, int32_t length, int32_t *read)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    if (length < 0) return FT_INVALID_PARAMETER;
    *read = length < UA_SIZE ? length : UA_SIZE;
    memcpy(data, d->ua, *read);
    return FT_OK;
}

int FT_ReadEE(int32_t handle, int32_t address, int32_t *data)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    if (address < 0 || address >= EE_WORDS) return FT_INVALID_PARAMETER;
    *data = d->words[address];
    return FT_OK;
}

int FT_WriteEE(int32_t handle, int32_t address, int32_t data)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    if (address < 0 || address >= EE_WORDS) return FT_INVALID_PARAMETER;
    d->words[address] = (uint16_t)data;
    return FT_OK;
}

int FT_EraseEE(int32_t handle)
{
    device *d = opened(handle);
    if (!d) return FT_INVALID_HANDLE;
    memset(d->words, 0xFF, sizeof d->words);
    return FT_OK;
}

/* The FT_W32_ calls answer as Win32 does: a handle or -1, else nonzero for success and 0 for failure. */
int32_t FT_W32_CreateFile(const char *name, int32_t access, int32_t share, void *security, int32_t create,
                          int32_t flags, int32_t template_)
{
    int32_t handle;
    if (!name || !name_of(devices, flags)) return -1;
    for (int16_t i = 0; i < device_count(); i++)
        if (!strcmp(name, name_of(&devices[i], flags)))
            return FT_Open(i, &handle) == FT_OK ? handle : -1;
    return -1;
}

int FT_W32_CloseHandle(int32_t handle)
{
    return FT_Close(handle) == FT_OK;
}

int FT_W32_WriteFile(int32_t handle, const char *buffer, int32_t size, int32_t *written, lpOverlapped *overlapped)
{
    device *d = opened(handle);
    if (!d || size < 0) return 0;
    *written = size < LINE_SIZE - d->fill ? size : LINE_SIZE - d->fill;
    memcpy(d->line + d->fill, buffer, *written);
    d->fill += *written;
    if (overlapped) overlapped->Internal = 0, overlapped->InternalHigh = *written;
    return 1;
}

int FT_W32_ReadFile(int32_t handle, char *buffer, int32_t size, int32_t *read, lpOverlapped *overlapped)
{
    device *d = opened(handle);
    if (!d || size < 0) return 0;
    *read = size < d->fill ? size : d->fill;
    memcpy(buffer, d->line, *read);
    memmove(d->line, d->line + *read, d->fill -= *read);
    if (overlapped) overlapped->Internal = 0, overlapped->InternalHigh = *read;
    return 1;
}

int FT_W32_GetOverlappedResult(int32_t handle, lpOverlapped *overlapped, int32_t *transferred, int32_t wait)
{
    if (!opened(handle) || !overlapped) return 0;
    *transferred = overlapped->InternalHigh;
    return 1;
}

int FT_W32_GetCommState(int32_t handle, FTDCB *dcb)
{
    device *d = opened(handle);
    if (!d) return 0;
    *dcb = d->dcb;
    dcb->DCBlength = sizeof *dcb;
    return 1;
}

int FT_W32_SetCommState(int32_t handle, FTDCB *dcb)
{
    device *d = opened(handle);
    if (!d) return 0;
    d->dcb = *dcb;
    return 1;
}

int FTID_GetNumDevices(int32_t *number)
{
    *number = device_count();
    return FT_OK;
}

int FTID_GetDeviceSerialNumber(int32_t index, char *buffer, int32_t length)
{
    device *d = listed(index);
    return d ? put(buffer, length, d->serial) : FT_DEVICE_NOT_FOUND;
}

int FTID_GetDeviceDescription(int32_t index, char *buffer, int32_t length)
{
    device *d = listed(index);
    return d ? put(buffer, length, d->description) : FT_DEVICE_NOT_FOUND;
}

/* The USB port that the device sits on: its place in the list. */
int FTID_GetDeviceLocationID(int32_t index, int32_t *location)
{
    if (!listed(index)) return FT_DEVICE_NOT_FOUND;
    *location = index + 1;
    return FT_OK;
}

/* A chip ID derived from the serial number (FNV-1a), the same for a device on every run. */
int FTID_GetDeviceChipID(int32_t index, int32_t *chip)
{
    device *d = listed(index);
    uint32_t hash = 2166136261u;
    if (!d) return FT_DEVICE_NOT_FOUND;
    for (const char *c = d->serial; *c; c++) hash = (hash ^ (uint8_t)*c) * 16777619u;
    *chip = (int32_t)hash;
    return FT_OK;
}

int FTID_GetDllVersion(char *buffer, int32_t length)
{
    return put(buffer, length, "stand-in 1.0");
}

static const char *errors[] = {
    "OK", "Invalid handle", "Device not found", "Device not opened", "IO error", "Insufficient resources",
    "Invalid parameter", "Invalid baud rate", "Device not opened for erase", "Device not opened for write",
    "Failed to write device", "EEPROM read failed", "EEPROM write failed", "EEPROM erase failed",
    "EEPROM not present", "EEPROM not programmed", "Invalid arguments", "Other error"};

int FTID_GetErrorCodeString(const char *language, int32_t code, char *buffer, int32_t length)
{
    if (code < 0 || code >= (int)(sizeof errors / sizeof *errors)) return FT_INVALID_PARAMETER;
    return put(buffer, length, errors[code]);
}

void Sleep(int32_t milliseconds)
{
    struct timespec wait = {milliseconds / 1000, milliseconds % 1000 * 1000000L};
    while (nanosleep(&wait, &wait) == -1 && errno == EINTR) /* Mono's signals cut a sleep short */;
}
