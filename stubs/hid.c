/* Stand-in for Windows' hid.dll, setupapi.dll and kernel32.dll, and for the drawers behind them,
   so that clsHid runs off Windows: only the functions that clsHid declares. stubs/hid.targets
   builds it as hid.dll.so and links setupapi.dll.so and kernel32.dll.so to it.
   The drawers are the lines of drawers.txt in the working directory, one a drawer:
     SERIAL ID STATUS [FRAME]
   SERIAL is 16 hex digits, ID and STATUS a hex byte each, FRAME the last frame written, in hex.
   No file means no drawers. Every drawer answers with clsHid's vendor and product ID. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define VENDOR_ID 0x1234
#define PRODUCT_ID 0x5678
#define MAX_DRAWERS 128
#define FRAME_LEN 10

typedef struct { char serial[17]; unsigned id, status; char frame[2 * FRAME_LEN + 1]; } drawer;
typedef struct { uint32_t cbSize; uint8_t guid[16]; uint32_t flags; uintptr_t reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { uint32_t size; uint16_t vendor, product, version; } HIDD_ATTRIBUTES;

static drawer drawers[MAX_DRAWERS];
static int count;

static int load(void) {
    char line[256];
    FILE *f = fopen("drawers.txt", "r");
    count = 0;
    if (!f) return 0;
    while (count < MAX_DRAWERS && fgets(line, sizeof line, f)) {
        drawer *d = &drawers[count];
        d->frame[0] = 0;
        if (sscanf(line, "%16s %x %x %20s", d->serial, &d->id, &d->status, d->frame) >= 3) count++;
    }
    fclose(f);
    return count;
}

static void save(void) {
    FILE *f = fopen("drawers.txt", "w");
    for (int i = 0; i < count; i++)
        fprintf(f, "%s %02X %02X%s%s\n", drawers[i].serial, drawers[i].id, drawers[i].status,
                drawers[i].frame[0] ? " " : "", drawers[i].frame);
    fclose(f);
}

/* A handle is the drawer's index plus one; the drawer must still be in the file. */
static int drawer_of(void *h) {
    intptr_t i = (intptr_t)h - 1;
    return i >= 0 && i < load() ? (int)i : -1;
}

void HidD_GetHidGuid(uint8_t *guid) {
    static const uint8_t hid[16] = {0xB2, 0x55, 0x1E, 0x4D, 0x6F, 0xF1, 0xCF, 0x11,
                                    0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30};
    memcpy(guid, hid, 16);
}

int HidD_GetAttributes(void *h, HIDD_ATTRIBUTES *a) {
    if (drawer_of(h) < 0) return 0;
    a->vendor = VENDOR_ID;
    a->product = PRODUCT_ID;
    a->version = 1;
    return 1;
}

void *SetupDiGetClassDevsA(const void *guid, const char *enumerator, void *hwnd, uint32_t flags) {
    return drawers;
}

int SetupDiEnumDeviceInterfaces(void *set, void *info, const void *guid, uint32_t index, SP_DEVICE_INTERFACE_DATA *d) {
    if (index >= (uint32_t)load()) return 0;
    d->reserved = index;
    return 1;
}

int SetupDiGetDeviceInterfaceDetailA(void *set, SP_DEVICE_INTERFACE_DATA *d, char *detail, uint32_t size, uint32_t *required, void *info) {
    char path[64];
    uint32_t need = 4 + snprintf(path, sizeof path, "\\\\?\\hid#vid_%04x&pid_%04x#%u", VENDOR_ID, PRODUCT_ID, (unsigned)d->reserved) + 1;
    if (required) *required = need;
    if (!detail || size < need) return 0;
    strcpy(detail + 4, path);
    return 1;
}

int SetupDiDestroyDeviceInfoList(void *set) { return 1; }

void *CreateFileA(const char *name, uint32_t access, uint32_t share, void *security, uint32_t disposition, uint32_t flags, void *tmpl) {
    const char *index = strrchr(name, '#');
    unsigned i;
    if (index && sscanf(index + 1, "%u", &i) == 1 && (int)i < load()) return (void *)(intptr_t)(i + 1);
    return (void *)(intptr_t)-1;
}

int CloseHandle(void *h) { return 1; }

/* A report is report ID 0 and a frame: command byte 0 sets the ID to byte 9, command 1 opens the
   drawer (status 1). The frame is kept as the drawer's last. */
int WriteFile(void *h, const uint8_t *buf, uint32_t len, uint32_t *written, void *overlapped) {
    int i = drawer_of(h);
    if (i < 0 || len < 1 + FRAME_LEN) return 0;
    for (int k = 0; k < FRAME_LEN; k++) sprintf(drawers[i].frame + 2 * k, "%02X", buf[1 + k]);
    if (buf[1] == 0) drawers[i].id = buf[1 + 9];
    if (buf[1] == 1) drawers[i].status = 1;
    save();
    *written = len;
    return 1;
}

/* A report read is report ID 0, the status, the 8 serial bytes and the ID. */
int ReadFile(void *h, uint8_t *buf, uint32_t len, uint32_t *read, void *overlapped) {
    uint8_t report[11] = {0};
    int i = drawer_of(h);
    if (i < 0) return 0;
    report[1] = drawers[i].status;
    for (int k = 0; k < 8; k++) sscanf(drawers[i].serial + 2 * k, "%2hhx", &report[2 + k]);
    report[10] = drawers[i].id;
    *read = len < sizeof report ? len : sizeof report;
    memcpy(buf, report, *read);
    return 1;
}
