/* Stand-in for the SetupAPI.dll, AdvApi32.dll and User32.dll calls that DeviceList makes. It knows
   one device class, Ports, whose present devices are the entries named COM1 to COM99 in the
   working folder (the analyzer stand-in's pseudo-terminals), each with a COM port interface.
   Built as libSetupAPI.so, with libAdvApi32.so and libUser32.so as links to it. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
#pragma pack(push, 1)
typedef struct { uint32_t cbSize; GUID ClassGuid; uint32_t DevInst; void *Reserved; } SP_DEVINFO_DATA;
typedef struct { uint32_t cbSize; GUID InterfaceClassGuid; uint32_t Flags; void *Reserved; } SP_DEVICE_INTERFACE_DATA;
#pragma pack(pop)
typedef struct { uint32_t cbSize; uint16_t DevicePath[1]; } SP_DEVICE_INTERFACE_DETAIL_DATA;

static const GUID PORTS = {0x4d36e978, 0xe325, 0x11ce, {0xbf, 0xc1, 0x08, 0x00, 0x2b, 0xe1, 0x03, 0x18}};
static const GUID COMPORT = {0x86e0d1e0, 0x8089, 0x11d0, {0x9c, 0xe4, 0x08, 0x00, 0x3e, 0x30, 0x1f, 0x73}};

#define DIGCF_DEVICEINTERFACE 0x10
#define SPINT_ACTIVE 1
#define REG_SZ 1
#define REG_MULTI_SZ 7
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_FILE_NOT_FOUND 2

/* A device information set: the numbers of the ports present when it was made. */
typedef struct { int count; int ports[99]; } DEVICE_SET;

static int same_guid(const GUID *a, const GUID *b)
{
    return memcmp(a, b, sizeof(GUID)) == 0;
}

/* Writes text as UTF-16 with its terminator(s) if it fits; returns the size in UTF-16 units.
   A text with '\n' in it is a multi-string: each '\n' ends one string, and one more ends the list. */
static uint32_t put_text(const char *text, uint16_t *buffer, uint32_t units)
{
    uint32_t length = strlen(text) + 1, i;
    int multi = strchr(text, '\n') != NULL;
    if (multi) length++;
    if (buffer && units >= length) {
        for (i = 0; text[i]; i++) buffer[i] = text[i] == '\n' ? 0 : (unsigned char)text[i];
        buffer[i] = 0;
        if (multi) buffer[i + 1] = 0;
    }
    return length;
}

/* Fills the buffer, whose size counts in UTF-16 units, or fails saying what it needs. */
static int give_text(const char *text, uint16_t *buffer, uint32_t units, uint32_t *required)
{
    uint32_t length = put_text(text, buffer, units);
    if (required) *required = length;
    if (!buffer || units < length) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    return 1;
}

int SetupDiBuildClassInfoList(uint32_t flags, GUID *list, uint32_t size, uint32_t *required)
{
    *required = 1;
    if (!list || size < 1) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    list[0] = PORTS;
    return 1;
}

int SetupDiClassNameFromGuid(const GUID *guid, uint16_t *name, uint32_t size, uint32_t *required)
{
    if (!same_guid(guid, &PORTS)) { *required = 0; errno = ERROR_FILE_NOT_FOUND; return 0; }
    return give_text("Ports", name, size, required);
}

int SetupDiGetClassDescription(const GUID *guid, uint16_t *description, uint32_t size, uint32_t *required)
{
    if (!same_guid(guid, &PORTS)) { *required = 0; errno = ERROR_FILE_NOT_FOUND; return 0; }
    return give_text("Ports (COM & LPT)", description, size, required);
}

void *SetupDiGetClassDevs(const GUID *guid, const uint16_t *enumerator, void *parent, uint32_t flags)
{
    DEVICE_SET *set = calloc(1, sizeof(DEVICE_SET));
    const GUID *wanted = (flags & DIGCF_DEVICEINTERFACE) ? &COMPORT : &PORTS;
    char name[8];
    int n;
    if (set && same_guid(guid, wanted)) {
        for (n = 1; n <= 99; n++) {
            snprintf(name, sizeof name, "COM%d", n);
            if (access(name, F_OK) == 0) set->ports[set->count++] = n;
        }
    }
    return set;
}

int SetupDiDestroyDeviceInfoList(void *set)
{
    free(set);
    return 1;
}

int SetupDiEnumDeviceInfo(DEVICE_SET *set, uint32_t index, SP_DEVINFO_DATA *data)
{
    if (index >= (uint32_t)set->count) { errno = ERROR_NO_MORE_ITEMS; return 0; }
    data->ClassGuid = PORTS;
    data->DevInst = set->ports[index];
    data->Reserved = NULL;
    return 1;
}

int SetupDiGetDeviceInstanceId(DEVICE_SET *set, SP_DEVINFO_DATA *data, uint16_t *id, uint32_t size, uint32_t *required)
{
    char text[64];
    snprintf(text, sizeof text, "STUB\\ANALYZER\\COM%u", data->DevInst);
    return give_text(text, id, size, required);
}

int SetupDiGetDeviceRegistryProperty(DEVICE_SET *set, SP_DEVINFO_DATA *data, uint32_t property, uint32_t *type,
                                     uint8_t *buffer, uint32_t size, uint32_t *required)
{
    char text[128];
    int ok;
    unsigned n = data->DevInst;
    switch (property) {
    case 0: snprintf(text, sizeof text, "Analyzer stand-in port"); break;
    case 1: snprintf(text, sizeof text, "STUB\\ANALYZER\n"); break;
    case 9: snprintf(text, sizeof text, "{4d36e978-e325-11ce-bfc1-08002be10318}\\%04u", n); break;
    case 11: snprintf(text, sizeof text, "(Stand-in ports)"); break;
    case 12: snprintf(text, sizeof text, "Analyzer stand-in port (COM%u)", n); break;
    case 14: snprintf(text, sizeof text, "\\Device\\StandIn%u", n); break;
    default: *required = 0; errno = 13; return 0;
    }
    if (type) *type = strchr(text, '\n') ? REG_MULTI_SZ : REG_SZ;
    ok = give_text(text, (uint16_t *)buffer, size / 2, required);
    *required *= 2;
    return ok;
}

/* The key of a device is its port number. */
intptr_t SetupDiOpenDevRegKey(DEVICE_SET *set, SP_DEVINFO_DATA *data, uint32_t scope, uint32_t profile, uint32_t type, uint32_t access)
{
    return data->DevInst;
}

int RegQueryValueEx(intptr_t key, const uint16_t *name, void *reserved, uint32_t *type, uint8_t *data, uint32_t *size)
{
    static const char PortName[] = "PortName";
    char text[8];
    uint32_t i, length;
    for (i = 0; PortName[i] && name[i] == (uint16_t)PortName[i]; i++);
    if (PortName[i] || name[i]) return ERROR_FILE_NOT_FOUND;
    snprintf(text, sizeof text, "COM%d", (int)key);
    length = put_text(text, (uint16_t *)data, data ? *size / 2 : 0) * 2;
    if (type) *type = REG_SZ;
    if (data && *size < length) { *size = length; return ERROR_MORE_DATA; }
    *size = length;
    return 0;
}

int RegCloseKey(intptr_t key)
{
    return 0;
}

int SetupDiEnumDeviceInterfaces(DEVICE_SET *set, SP_DEVINFO_DATA *device, const GUID *guid, uint32_t index, SP_DEVICE_INTERFACE_DATA *data)
{
    if (index > 0 || !same_guid(guid, &COMPORT)) { errno = ERROR_NO_MORE_ITEMS; return 0; }
    data->InterfaceClassGuid = COMPORT;
    data->Flags = SPINT_ACTIVE;
    data->Reserved = (void *)(intptr_t)device->DevInst;
    return 1;
}

int SetupDiGetDeviceInterfaceDetail(DEVICE_SET *set, SP_DEVICE_INTERFACE_DATA *data, SP_DEVICE_INTERFACE_DETAIL_DATA *detail,
                                    uint32_t size, uint32_t *required, SP_DEVINFO_DATA *device)
{
    char path[128];
    uint32_t units;
    int n = (int)(intptr_t)data->Reserved;
    snprintf(path, sizeof path, "\\\\?\\STUB#ANALYZER#COM%d#{86e0d1e0-8089-11d0-9ce4-08003e301f73}", n);
    units = put_text(path, NULL, 0);
    if (required) *required = 4 + 2 * units;
    if (device) { device->ClassGuid = PORTS; device->DevInst = n; }
    if (!detail || size < 4 + 2 * units) { errno = ERROR_INSUFFICIENT_BUFFER; return 0; }
    put_text(path, detail->DevicePath, units);
    return 1;
}

/* Nothing is plugged in or out here, so there is nothing to tell. */
void *RegisterDeviceNotification(void *window, void *filter, uint32_t flags)
{
    return (void *)1;
}

int UnregisterDeviceNotification(void *notification)
{
    return 1;
}
