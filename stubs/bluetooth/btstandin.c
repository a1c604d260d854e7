/* Stand-in for the Bluetooth radio (stubs/, not the product's code). These machines have no radio
 * and no Windows: this library answers the Win32 calls that InTheHand.Net.Bluetooth makes
 * (bthprops.cpl, kernel32, ws2_32.dll, mapped here by InTheHand.Net.Bluetooth.dll.config), from a
 * plain text file named by BTSTANDIN_FILE, read afresh at each search. Its lines:
 *   radio  <address> <off|connectable|discoverable> <name>
 *   device <address> <class of device, hex> <states: paired,connected,inrange or -> <name>
 * Addresses are hex, colons allowed; names are UTF-8 and run to the end of the line; # starts a
 * comment. Layouts are those Mono marshals the package's structs to. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define API __attribute__((visibility("default")))
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_NOT_FOUND 1168
#define NAME_LEN 248

typedef struct { uint16_t year, month, dayOfWeek, day, hour, minute, second, millisecond; } SYSTEMTIME;

typedef struct {
    uint32_t dwSize;
    uint64_t address;
    uint16_t szName[NAME_LEN];
    uint32_t ulClassofDevice;
    uint16_t lmpSubversion, manufacturer;
} BLUETOOTH_RADIO_INFO;

typedef struct {
    uint32_t dwSize;
    int32_t fReturnAuthenticated, fReturnRemembered, fReturnUnknown, fReturnConnected, fIssueInquiry;
    uint8_t cTimeoutMultiplier;
    void *hRadio;
} BLUETOOTH_DEVICE_SEARCH_PARAMS;

typedef struct {
    uint32_t dwSize;
    uint64_t Address;
    uint32_t ulClassofDevice;
    int32_t fConnected, fRemembered, fAuthenticated;
    SYSTEMTIME stLastSeen, stLastUsed;
    uint16_t szName[NAME_LEN];
} BLUETOOTH_DEVICE_INFO;

typedef struct {
    uint64_t address;
    uint32_t cod;
    int paired, connected, inrange, mode;
    char name[4 * NAME_LEN];
} entry;

/* A device search: the devices that matched, and the next one to hand out. */
typedef struct { entry *items; int count, next; } search;

static const char *modes[] = {"off", "connectable", "discoverable"};

static uint64_t parse_address(const char *text)
{
    char hex[32];
    int n = 0;
    for (; *text && n < 31; text++)
        if (*text != ':') hex[n++] = *text;
    hex[n] = 0;
    return strtoull(hex, NULL, 16);
}

/* Reads the entries of one kind ("radio" or "device") from the file; returns how many. */
static int read_entries(const char *kind, entry **out)
{
    const char *path = getenv("BTSTANDIN_FILE");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[1024], word[16], address[32], third[32], states[64];
    int count = 0, used;
    *out = NULL;
    if (!file) return 0;
    while (fgets(line, sizeof line, file)) {
        line[strcspn(line, "\r\n")] = 0;
        if (sscanf(line, "%15s", word) != 1 || strcmp(word, kind) != 0) continue;
        entry e = {0};
        if (strcmp(kind, "radio") == 0) {
            if (sscanf(line, "%15s %31s %31s %n", word, address, third, &used) != 3) continue;
            for (int m = 0; m < 3; m++)
                if (strcmp(third, modes[m]) == 0) e.mode = m;
        } else {
            if (sscanf(line, "%15s %31s %31s %63s %n", word, address, third, states, &used) != 4) continue;
            e.cod = (uint32_t)strtoul(third, NULL, 16);
            e.paired = strstr(states, "paired") != NULL;
            e.connected = strstr(states, "connected") != NULL;
            e.inrange = strstr(states, "inrange") != NULL;
        }
        e.address = parse_address(address);
        strncpy(e.name, line + used, sizeof e.name - 1);
        *out = realloc(*out, (count + 1) * sizeof(entry));
        (*out)[count++] = e;
    }
    fclose(file);
    return count;
}

/* UTF-8 to the UTF-16 the package reads. */
static void copy_name(uint16_t *to, const char *from)
{
    const unsigned char *s = (const unsigned char *)from;
    int n = 0;
    memset(to, 0, NAME_LEN * sizeof(uint16_t));
    while (*s && n < NAME_LEN - 2) {
        uint32_t c = *s++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        for (; more && (*s & 0xC0) == 0x80; more--) c = (c << 6) | (*s++ & 0x3F);
        if (c >= 0x10000) {
            to[n++] = (uint16_t)(0xD800 + ((c - 0x10000) >> 10));
            c = 0xDC00 + (c & 0x3FF);
        }
        to[n++] = (uint16_t)c;
    }
}

static void fill_device(BLUETOOTH_DEVICE_INFO *info, const entry *e)
{
    time_t seen = time(NULL) - (e->inrange ? 0 : 24 * 60 * 60);
    struct tm t;
    localtime_r(&seen, &t);
    SYSTEMTIME st = {t.tm_year + 1900, t.tm_mon + 1, t.tm_wday, t.tm_mday, t.tm_hour, t.tm_min, t.tm_sec, 0};
    info->Address = e->address;
    info->ulClassofDevice = e->cod;
    info->fConnected = e->connected;
    info->fRemembered = e->paired;
    info->fAuthenticated = e->paired;
    info->stLastSeen = st;
    info->stLastUsed = st;
    copy_name(info->szName, e->name);
}

/* Reads the file's first radio into *radio; returns 0 when there is none. */
static int first_radio(entry *radio)
{
    entry *radios;
    int count = read_entries("radio", &radios);
    if (count) *radio = radios[0];
    free(radios);
    return count > 0;
}

API void *BluetoothFindFirstRadio(void *params, void **phRadio)
{
    entry radio;
    (void)params;
    *phRadio = first_radio(&radio) ? (void *)1 : NULL;
    if (!*phRadio) errno = ERROR_NO_MORE_ITEMS;
    return *phRadio;
}

API int BluetoothFindRadioClose(void *hFind) { (void)hFind; return 1; }

API uint32_t BluetoothGetRadioInfo(void *hRadio, BLUETOOTH_RADIO_INFO *info)
{
    entry radio;
    (void)hRadio;
    if (!first_radio(&radio)) return ERROR_NOT_FOUND;
    info->address = radio.address;
    copy_name(info->szName, radio.name);
    return 0;
}

API int BluetoothIsDiscoverable(void *hRadio)
{
    entry radio;
    (void)hRadio;
    return first_radio(&radio) && radio.mode == 2;
}

API int BluetoothIsConnectable(void *hRadio)
{
    entry radio;
    (void)hRadio;
    return first_radio(&radio) && radio.mode >= 1;
}

API int BluetoothFindNextDevice(void *hFind, BLUETOOTH_DEVICE_INFO *info)
{
    search *s = hFind;
    if (!s || s->next >= s->count) {
        errno = ERROR_NO_MORE_ITEMS;
        return 0;
    }
    fill_device(info, &s->items[s->next++]);
    return 1;
}

API void *BluetoothFindFirstDevice(BLUETOOTH_DEVICE_SEARCH_PARAMS *params, BLUETOOTH_DEVICE_INFO *info)
{
    search *s = calloc(1, sizeof(search));
    int count = read_entries("device", &s->items);
    for (int i = 0; i < count; i++) {
        entry *e = &s->items[i];
        if ((params->fReturnAuthenticated && e->paired) || (params->fReturnRemembered && e->paired) ||
            (params->fReturnConnected && e->connected) || (params->fReturnUnknown && !e->paired && e->inrange))
            s->items[s->count++] = *e;
    }
    if (BluetoothFindNextDevice(s, info)) return s;
    free(s->items);
    free(s);
    errno = ERROR_NO_MORE_ITEMS;
    return NULL;
}

API int BluetoothFindDeviceClose(void *hFind)
{
    search *s = hFind;
    free(s->items);
    free(s);
    return 1;
}

API uint32_t BluetoothGetDeviceInfo(void *hRadio, BLUETOOTH_DEVICE_INFO *info)
{
    entry *devices;
    int count = read_entries("device", &devices), found = 0;
    (void)hRadio;
    for (int i = 0; i < count && !found; i++)
        if (devices[i].address == info->Address) {
            fill_device(info, &devices[i]);
            found = 1;
        }
    free(devices);
    return found ? 0 : ERROR_NOT_FOUND;
}

/* ws2_32's socket, exported under another name (see the dllmap) so that libc's stays as it is. */
API int btstandin_socket(int af, int type, int protocol) { (void)af; (void)type; (void)protocol; return 0; }

API int CloseHandle(void *handle) { (void)handle; return 1; }
