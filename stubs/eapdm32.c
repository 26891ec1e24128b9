/* Stand-in for the receipt printer driver's DevMode API (EAPDM32.dll), which is Windows-only and
 * cannot be had here. Built as libEAPDM32.so beside Program13.exe, where Mono loads it in place of
 * EAPDM32.dll. It answers from a plain printer list: the file that EAPDM32_PRINTERS names, else
 * PRINTERS_FILE, set at build time to stubs/printers.txt. Where EAPDM32_LOG names a file, each
 * paper source that APDDM_SetData sets is appended to it as "printer<TAB>value". Functions and
 * signatures follow the declarations in src/APDDM.vb; each returns 0 on success, else an error. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define SUCCESS 0
#define ERR_PRINTER 1   /* printer not listed, or the list is missing or unreadable */
#define ERR_HANDLE 2
#define ERR_COMMAND 3
#define ERR_PARAM 4

#define APD_DM_ATTRIBUTE_ENUM_STRING 0x1000
#define APD_DM_PAPER_BIN 15
#define APD_OPEN_SYSTEM_DEFAULT 1
#define DM_DEFAULTSOURCE 0x200

#define MAX_HANDLES 16
#define MAX_SOURCES 32
#define NAME_SLOT 48    /* bytes of UTF-16 text a source name, as Form1 reads them */

typedef struct {
    uint16_t dmDeviceName[32];
    uint16_t dmSpecVersion, dmDriverVersion, dmSize, dmDriverExtra;
    uint32_t dmFields;
    int16_t dmOrientation, dmPaperSize, dmPaperLength, dmPaperWidth, dmScale, dmCopies;
    int16_t dmDefaultSource, dmPrintQuality, dmColor, dmDuplex, dmYResolution, dmTTOption, dmCollate;
    uint16_t dmFormName[32];
    uint16_t dmLogPixels;
    uint32_t dmBitsPerPel, dmPelsWidth, dmPelsHeight, dmDisplayFlags, dmDisplayFrequency;
    uint32_t dmICMMethod, dmICMIntent, dmMediaType, dmDitherType, dmReserved1, dmReserved2;
    uint32_t dmPanningWidth, dmPanningHeight;
} DEVMODEW;

typedef struct {
    int used, width, count;
    uint16_t device[32];
    unsigned char values[MAX_SOURCES * 4];
    unsigned char names[MAX_SOURCES * NAME_SLOT];
    unsigned char current[4];
} Session;

static Session sessions[MAX_HANDLES];

static long get_value(const unsigned char *p, int width)
{
    int16_t s;
    int32_t l;
    if (width == 1)
        return *p;
    if (width == 2)
        return memcpy(&s, p, 2), s;
    return memcpy(&l, p, 4), l;
}

static void put_value(unsigned char *p, int width, long v)
{
    int16_t s = (int16_t)v;
    int32_t l = (int32_t)v;
    if (width == 1)
        *p = (unsigned char)v;
    else if (width == 2)
        memcpy(p, &s, 2);
    else
        memcpy(p, &l, 4);
}

static int find_value(const Session *s, long v)
{
    for (int i = 0; i < s->count; i++)
        if (get_value(s->values + i * s->width, s->width) == v)
            return i;
    return -1;
}

/* The printer name as UTF-8, for comparison with the list. */
static void to_utf8(const uint16_t *w, char *out, size_t cap)
{
    size_t n = 0;
    for (; *w && n + 4 < cap; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++w - 0xDC00);
        if (c < 0x80) {
            out[n++] = (char)c;
        } else if (c < 0x800) {
            out[n++] = (char)(0xC0 | c >> 6);
            out[n++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            out[n++] = (char)(0xE0 | c >> 12);
            out[n++] = (char)(0x80 | ((c >> 6) & 0x3F));
            out[n++] = (char)(0x80 | (c & 0x3F));
        } else {
            out[n++] = (char)(0xF0 | c >> 18);
            out[n++] = (char)(0x80 | ((c >> 12) & 0x3F));
            out[n++] = (char)(0x80 | ((c >> 6) & 0x3F));
            out[n++] = (char)(0x80 | (c & 0x3F));
        }
    }
    out[n] = 0;
}

/* A source name from the list into its zero-padded slot of UTF-16 text (characters of the
 * basic plane; longer names are cut at the slot's end). */
static void to_slot(const char *s, unsigned char *slot)
{
    const unsigned char *p = (const unsigned char *)s;
    uint16_t c;
    memset(slot, 0, NAME_SLOT);
    for (int n = 0; *p && n < NAME_SLOT / 2; n++) {
        if (*p < 0x80)
            c = *p++;
        else if ((*p & 0xE0) == 0xC0 && p[1])
            c = (uint16_t)((p[0] & 0x1F) << 6 | (p[1] & 0x3F)), p += 2;
        else if ((*p & 0xF0) == 0xE0 && p[1] && p[2])
            c = (uint16_t)((p[0] & 0x0F) << 12 | (p[1] & 0x3F) << 6 | (p[2] & 0x3F)), p += 3;
        else
            c = '?', p++;
        memcpy(slot + n * 2, &c, 2);
    }
}

/* Fills s from the list's entry for name; returns 0 when it is there and well formed. */
static int load_printer(const char *name, Session *s)
{
    const char *path = getenv("EAPDM32_PRINTERS");
    char line[512];
    int found = 0, have_current = 0;
    long current = 0;
    FILE *f = fopen(path && *path ? path : PRINTERS_FILE, "r");
    if (!f)
        return ERR_PRINTER;
    s->width = 0;
    s->count = 0;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '[') {
            char *end = strrchr(line, ']');
            if (found)
                break;
            found = end && (size_t)(end - line - 1) == strlen(name) && !strncmp(line + 1, name, strlen(name));
        } else if (found && !strncmp(line, "width=", 6)) {
            s->width = atoi(line + 6);
        } else if (found && !strncmp(line, "current=", 8)) {
            current = strtol(line + 8, NULL, 10);
            have_current = 1;
        } else if (found && !strncmp(line, "source=", 7)) {
            char *rest;
            long v = strtol(line + 7, &rest, 10);
            if (s->count == MAX_SOURCES || (s->width != 1 && s->width != 2 && s->width != 4)) {
                found = -1;
                break;
            }
            put_value(s->values + s->count * s->width, s->width, v);
            to_slot(rest + strspn(rest, " \t"), s->names + s->count * NAME_SLOT);
            s->count++;
        }
    }
    fclose(f);
    if (found != 1 || !have_current || (s->count && find_value(s, current) < 0))
        return ERR_PRINTER;
    put_value(s->current, s->width, current);
    return SUCCESS;
}

static Session *session(intptr_t hDev)
{
    if (hDev < 1 || hDev > MAX_HANDLES || !sessions[hDev - 1].used)
        return NULL;
    return &sessions[hDev - 1];
}

int APDDM_OpenW(const uint16_t *lpwDevName, int dwType, void *lpDM, intptr_t *phDev)
{
    char name[256];
    int slot = 0, ret;
    (void)lpDM;
    if (!lpwDevName || !phDev || dwType != APD_OPEN_SYSTEM_DEFAULT)
        return ERR_PARAM;
    while (slot < MAX_HANDLES && sessions[slot].used)
        slot++;
    if (slot == MAX_HANDLES)
        return ERR_HANDLE;
    to_utf8(lpwDevName, name, sizeof name);
    ret = load_printer(name, &sessions[slot]);
    if (ret != SUCCESS)
        return ret;
    memset(sessions[slot].device, 0, sizeof sessions[slot].device);
    for (int i = 0; i < 31 && lpwDevName[i]; i++)
        sessions[slot].device[i] = lpwDevName[i];
    sessions[slot].used = 1;
    *phDev = slot + 1;
    return SUCCESS;
}

int APDDM_Close(intptr_t hDev)
{
    Session *s = session(hDev);
    if (!s)
        return ERR_HANDLE;
    s->used = 0;
    return SUCCESS;
}

int APDDM_GetRange(intptr_t hDev, int nCommand, void **lpParam, int *dwCount, int *pdwSize)
{
    Session *s = session(hDev);
    if (!s)
        return ERR_HANDLE;
    if (nCommand == APD_DM_PAPER_BIN) {
        *lpParam = s->values;
        *pdwSize = s->count * s->width;
    } else if (nCommand == (APD_DM_ATTRIBUTE_ENUM_STRING | APD_DM_PAPER_BIN)) {
        *lpParam = s->names;
        *pdwSize = s->count * NAME_SLOT;
    } else {
        return ERR_COMMAND;
    }
    *dwCount = s->count;
    return SUCCESS;
}

int APDDM_GetData(intptr_t hDev, int nCommand, void **lpParam, int *pdwSize)
{
    Session *s = session(hDev);
    if (!s)
        return ERR_HANDLE;
    if (nCommand != APD_DM_PAPER_BIN)
        return ERR_COMMAND;
    *lpParam = s->current;
    *pdwSize = s->width;
    return SUCCESS;
}

int APDDM_SetData(intptr_t hDev, int nCommand, const int32_t *lpParam, int pdwSize)
{
    Session *s = session(hDev);
    const char *log;
    FILE *f;
    if (!s)
        return ERR_HANDLE;
    if (nCommand != APD_DM_PAPER_BIN)
        return ERR_COMMAND;
    if (!lpParam || pdwSize != 4 || find_value(s, *lpParam) < 0)
        return ERR_PARAM;
    put_value(s->current, s->width, *lpParam);
    if ((log = getenv("EAPDM32_LOG")) && *log && (f = fopen(log, "a"))) {
        char name[256];
        to_utf8(s->device, name, sizeof name);
        fprintf(f, "%s\t%d\n", name, (int)*lpParam);
        fclose(f);
    }
    return SUCCESS;
}

int APDDM_GetDevModeW(intptr_t hDev, DEVMODEW *lpDM, int *pdwSize)
{
    Session *s = session(hDev);
    if (!s)
        return ERR_HANDLE;
    if (!lpDM) {
        *pdwSize = sizeof(DEVMODEW);
        return SUCCESS;
    }
    if (*pdwSize < (int)sizeof(DEVMODEW))
        return ERR_PARAM;
    memset(lpDM, 0, sizeof(DEVMODEW));
    memcpy(lpDM->dmDeviceName, s->device, sizeof s->device);
    lpDM->dmSpecVersion = 0x0401;
    lpDM->dmSize = sizeof(DEVMODEW);
    lpDM->dmFields = DM_DEFAULTSOURCE;
    lpDM->dmDefaultSource = (int16_t)get_value(s->current, s->width);
    return SUCCESS;
}
