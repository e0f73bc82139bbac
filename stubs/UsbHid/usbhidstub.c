/* Stands in for the Windows DLLs that 003_UsbHidAppNameSpace calls (kernel32.dll, hid.dll,
 * setupapi.dll, user32.dll: only the functions it calls) and for the one HID board behind them,
 * vendor 0x04D8, product 0x2116. The board answers each packet written to it (report id 0, start
 * byte, command, data length, CRC-16/ARC from 0 over those 4 bytes and the data, then the data)
 * whose CRC checks with a reply read back: start byte 2, the same command, the same data, the CRC.
 * Built with gcc into libusbhidstub.so; UsbHidAppNameSpace.dll.config maps the DLL names to it. */
#include <stdint.h>
#include <string.h>
#include <unistd.h>

#define REPORT 65
#define BOARD_PATH "\\\\?\\hid#vid_04d8&pid_2116#1#{4d1e55b2-f16f-11cf-88cb-001111000030}"

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { uint32_t cbSize; GUID InterfaceClassGuid; uint32_t Flags; uintptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { uint32_t Size; uint16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;

static const GUID hid_guid = { 0x4d1e55b2, 0xf16f, 0x11cf, { 0x88, 0xcb, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 } };
static uint8_t reply[REPORT];
static int reply_ready;
static intptr_t next_handle = 0x100;

static uint16_t crc16(uint16_t crc, const uint8_t *p, unsigned n)
{
    while (n--) {
        crc ^= *p++;
        for (int bit = 0; bit < 8; bit++)
            crc = (crc & 1) ? (crc >> 1) ^ 0xA001 : crc >> 1;
    }
    return crc;
}

/* kernel32.dll */
void Sleep(uint32_t ms) { usleep(ms * 1000); }
int CancelIo(void *h) { return 1; }
int CloseHandle(void *h) { return 1; }

void *CreateFileW(const uint16_t *name, uint32_t access, uint32_t share, void *sa, uint32_t disposition, uint32_t flags, void *tmpl)
{
    const char *p = BOARD_PATH;
    while (*p && *name == (uint8_t)*p) { p++; name++; }
    if (*p || *name)
        return (void *)(intptr_t)-1;
    return (void *)next_handle++;
}

int WriteFile(void *h, const uint8_t *buf, uint32_t n, uint32_t *written, void *overlapped)
{
    uint16_t len = buf[3] | buf[4] << 8;
    uint16_t crc = crc16(crc16(0, buf + 1, 4), buf + 7, len);
    *written = n;
    if (n != REPORT || len > REPORT - 7 || crc != (buf[5] | buf[6] << 8))
        return 1; /* the board ignores a packet that does not check */
    memset(reply, 0, REPORT);
    reply[1] = 2;
    memcpy(reply + 2, buf + 2, 3);
    memcpy(reply + 7, buf + 7, len);
    crc = crc16(crc16(0, reply + 1, 4), reply + 7, len);
    reply[5] = crc & 0xFF;
    reply[6] = crc >> 8;
    reply_ready = 1;
    return 1;
}

int ReadFile(void *h, uint8_t *buf, uint32_t n, uint32_t *read, void *overlapped)
{
    *read = 0;
    if (!reply_ready || n < REPORT)
        return 0;
    memcpy(buf, reply, REPORT);
    reply_ready = 0;
    *read = REPORT;
    return 1;
}

/* hid.dll */
void HidD_GetHidGuid(GUID *guid) { *guid = hid_guid; }

uint8_t HidD_GetAttributes(void *h, HIDD_ATTRIBUTES *attributes)
{
    attributes->VendorID = 0x04D8;
    attributes->ProductID = 0x2116;
    attributes->VersionNumber = 1;
    return 1;
}

/* setupapi.dll: one device set holding the board's one HID interface */
void *SetupDiGetClassDevsW(const GUID *guid, const uint16_t *enumerator, void *parent, uint32_t flags) { return (void *)1; }
int SetupDiDestroyDeviceInfoList(void *set) { return 1; }

int SetupDiEnumDeviceInterfaces(void *set, void *info, const GUID *guid, uint32_t index, SP_DEVICE_INTERFACE_DATA *data)
{
    if (index > 0 || memcmp(guid, &hid_guid, sizeof(GUID)))
        return 0;
    data->InterfaceClassGuid = hid_guid;
    data->Flags = 1;
    return 1;
}

int SetupDiGetDeviceInterfaceDetailW(void *set, SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail, uint32_t size, uint32_t *required, void *info)
{
    uint32_t need = 4 + 2 * sizeof BOARD_PATH;
    if (required)
        *required = need;
    if (!detail || size < need)
        return 0;
    for (unsigned i = 0; i < sizeof BOARD_PATH; i++) {
        detail[4 + 2 * i] = BOARD_PATH[i];
        detail[5 + 2 * i] = 0;
    }
    return 1;
}

/* user32.dll */
void *RegisterDeviceNotificationW(void *recipient, void *filter, uint32_t flags) { return (void *)1; }
