/* Stand-in for Windows' setupapi.dll, for Rx888Detection on Linux: a native library that lists
 * the USB devices named in RX888_STUB_USB (VID:PID hex pairs, comma separated), the same ones
 * the CyUSB stand-in lists. Strings are UTF-16; the last error goes out through errno. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_DATA 13
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_INVALID_USER_BUFFER 1784
#define SPDRP_DEVICEDESC 0

typedef struct {
    uint32_t cbSize;
    uint8_t classGuid[16];
    uint32_t devInst;
    uintptr_t reserved;
} SpDevInfoData;

typedef struct {
    int count;
    unsigned vid[64];
    unsigned pid[64];
} DeviceList;

static DeviceList *as_list(void *set) { return (DeviceList *)set; }

void *SetupDiGetClassDevs(void *classGuid, const uint16_t *enumerator, void *hwndParent, uint32_t flags)
{
    DeviceList *list = calloc(1, sizeof(DeviceList));
    if (list == NULL) {
        errno = 8; /* ERROR_NOT_ENOUGH_MEMORY */
        return (void *)(intptr_t)-1;
    }
    const char *attached = getenv("RX888_STUB_USB");
    while (attached != NULL && *attached != '\0' && list->count < 64) {
        unsigned vid, pid;
        if (sscanf(attached, " %x:%x", &vid, &pid) == 2) {
            list->vid[list->count] = vid;
            list->pid[list->count] = pid;
            list->count++;
        }
        attached = strchr(attached, ',');
        if (attached != NULL) attached++;
    }
    return list;
}

int SetupDiEnumDeviceInfo(void *set, uint32_t memberIndex, SpDevInfoData *data)
{
    if (data->cbSize != sizeof(SpDevInfoData)) {
        errno = ERROR_INVALID_USER_BUFFER;
        return 0;
    }
    if (memberIndex >= (uint32_t)as_list(set)->count) {
        errno = ERROR_NO_MORE_ITEMS;
        return 0;
    }
    memset(data->classGuid, 0, sizeof(data->classGuid));
    data->devInst = memberIndex + 1; /* the entry's position in the list */
    data->reserved = 0;
    return 1;
}

/* Copies an ASCII string into a UTF-16 buffer of size units, with its terminator. */
static int put_utf16(const char *text, uint16_t *buffer, uint32_t size, uint32_t *required)
{
    uint32_t length = (uint32_t)strlen(text) + 1;
    if (required != NULL) *required = length;
    if (size < length) {
        errno = ERROR_INSUFFICIENT_BUFFER;
        return 0;
    }
    for (uint32_t i = 0; i < length; i++) buffer[i] = (uint8_t)text[i];
    return 1;
}

int SetupDiGetDeviceInstanceId(void *set, SpDevInfoData *data, uint16_t *id, uint32_t idSize, uint32_t *requiredSize)
{
    DeviceList *list = as_list(set);
    uint32_t index = data->devInst - 1;
    char text[64];
    snprintf(text, sizeof(text), "USB\\VID_%04X&PID_%04X\\%u", list->vid[index], list->pid[index], data->devInst);
    return put_utf16(text, id, idSize, requiredSize);
}

int SetupDiGetDeviceRegistryProperty(void *set, SpDevInfoData *data, uint32_t property, uint32_t *regDataType,
                                     uint8_t *buffer, uint32_t bufferSize, uint32_t *requiredSize)
{
    DeviceList *list = as_list(set);
    uint32_t index = data->devInst - 1;
    if (property != SPDRP_DEVICEDESC) {
        /* Only the description is held; the friendly name and the rest are missing. */
        errno = ERROR_INVALID_DATA;
        return 0;
    }
    char text[80];
    snprintf(text, sizeof(text), "setupapi stand-in USB device %04X:%04X", list->vid[index], list->pid[index]);
    if (regDataType != NULL) *regDataType = 1; /* REG_SZ */
    uint32_t units = 0;
    int done = put_utf16(text, (uint16_t *)buffer, bufferSize / 2, &units);
    if (requiredSize != NULL) *requiredSize = units * 2;
    return done;
}

int SetupDiDestroyDeviceInfoList(void *set)
{
    free(set);
    return 1;
}
