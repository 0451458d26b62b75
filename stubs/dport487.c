/*
 * Stand-in for the DocketPORT 487 sheet-fed scanner and its driver library DPORT487.DLL,
 * which these machines lack. It exports the entry points the sample programs call (cdecl)
 * with the driver's native layout and result codes, and simulates the scanner from a page
 * image: the environment variable DPORT487_PAGE names a binary PGM or PPM file taken as
 * scanned at 600 dpi. Paper is in the feeder while that file exists.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

enum {
    SIR_SUCCESS = 0x0, SIR_UNKNOWN_MODEL_NAME = 0xA, SIR_SCANNER_NOT_READY = 0xB,
    SIR_BAD_PARAMETER = 0xE, SIR_ALREADY_OPEN = 0xF, SIR_INTERFACE_NOT_OPEN = 0x11,
    SIR_SCANNER_BUSY = 0x13, SIR_ENDOFDATA = 0x14, SIR_NOT_SCANNING = 0x15,
    SIR_USER_CANCELLED = 0x804, SIR_PROPERTY_UNSUPPORTED = 0x900,
    SIR_PROPERTY_INVALID_VALUE = 0x901, SIR_PROPERTY_READONLY = 0x902
};
enum { SICON_SINGLE = 0, SICON_RANGE = 1, SICON_LIST = 2 };
enum { SI_INT32 = 1, SIACC_READONLY = 0, SIACC_READWRITE = 1 };
enum { SIP_XRESOLUTION = 4, SIP_BITS_PER_PIXEL = 7, SIP_SCAN_MODE = 8, SIP_SCAN_WIDTH_IN_PIXELS = 14,
       SIP_SCAN_LENGTH_IN_LINES = 15, SIP_CHANNEL_ORDER = 17, SIP_LINE_WIDTH_IN_BYTES = 19 };
enum { MODE_BW = 0, MODE_GRAY = 1, MODE_COLOR = 2, ORDER_RGB = 0, ORDER_BGR = 1 };
#define OPTICAL_DPI 600

typedef union { int32_t iVal; float fVal; char *strVal; int32_t *piVal; void *p; } SIValue;
typedef struct { SIValue current, def; } SISingle;
typedef struct { SIValue minimum, maximum, stepSize, def, current; } SIRange;
typedef struct { int32_t numItems; SIValue current, def, items; } SIList;
typedef struct {
    uint16_t propertyID, containerType, itemType, access;
    union { SISingle single; SIRange range; SIList list; } u;
} SIProperty;
typedef uint32_t (*ProgressCallback)(uint32_t percentCompleted);

static int32_t s_modes[] = { MODE_BW, MODE_GRAY, MODE_COLOR };
static int32_t s_resolutions[] = { 150, 300, 600 };
static int32_t s_orders[] = { ORDER_RGB, ORDER_BGR };

static int s_open, s_calibrated, s_scanning;
static int32_t s_mode = MODE_GRAY, s_resolution = 300, s_order = ORDER_RGB;
static int32_t s_width = -1, s_length = -1;   /* scan window, -1 while it is the whole page */
static uint32_t s_lastError;

/* the page being scanned: 1 (gray) or 3 (RGB) bytes a pixel */
static unsigned char *s_page;
static int s_pageWidth, s_pageHeight, s_channels, s_nextLine;

static uint32_t fail(uint32_t result) { s_lastError = result; return result; }

static const char *errorText(uint32_t result)
{
    switch (result) {
    case SIR_SUCCESS: return "The API call completed successfully.";
    case SIR_UNKNOWN_MODEL_NAME: return "The specified name was not recognized as a supported device model.";
    case SIR_SCANNER_NOT_READY: return "A communications error occurred or the scanner is set incorrectly.";
    case SIR_BAD_PARAMETER: return "One or more input parameters (such as pointers or enumerations) is incorrect.";
    case SIR_ALREADY_OPEN: return "The interface has already been opened by this application.";
    case SIR_INTERFACE_NOT_OPEN: return "The specified operation could not be performed because Interface Open() was not called.";
    case SIR_SCANNER_BUSY: return "The scanner cannot currently perform the requested operation because a scan is in progress.";
    case SIR_ENDOFDATA: return "During a scan, there are no more data to acquire at this time.";
    case SIR_NOT_SCANNING: return "The API call performed an action that requires an active scan but no scan is in progress.";
    case SIR_USER_CANCELLED: return "The user cancelled the current operation.";
    case SIR_PROPERTY_UNSUPPORTED: return "The specified property operation is not supported.";
    case SIR_PROPERTY_INVALID_VALUE: return "The value is invalid for this property.";
    case SIR_PROPERTY_READONLY: return "You attempted to set a value on a read-only property.";
    default: return "Unknown error.";
    }
}

static const char *pagePath(void) { return getenv("DPORT487_PAGE"); }

static int paperIn(void) { const char *path = pagePath(); return path && access(path, R_OK) == 0; }

static int readNumber(FILE *f)
{
    int c = fgetc(f), n = 0;
    while (c == '#' || c == ' ' || c == '\t' || c == '\r' || c == '\n') {
        if (c == '#') while (c != '\n' && c != EOF) c = fgetc(f);
        c = fgetc(f);
    }
    if (c < '0' || c > '9') return -1;
    for (; c >= '0' && c <= '9'; c = fgetc(f)) n = n * 10 + (c - '0');
    return n;
}

/* Reads the header of the page image; with pixels set, its pixels too. */
static int loadPage(int pixels)
{
    FILE *f = pagePath() ? fopen(pagePath(), "rb") : NULL;
    char magic[2];
    int ok = 0;
    if (!f) return 0;
    if (fread(magic, 1, 2, f) == 2 && magic[0] == 'P' && (magic[1] == '5' || magic[1] == '6')) {
        s_channels = magic[1] == '5' ? 1 : 3;
        s_pageWidth = readNumber(f);
        s_pageHeight = readNumber(f);
        ok = s_pageWidth > 0 && s_pageHeight > 0 && readNumber(f) == 255;
        if (ok && pixels) {
            size_t size = (size_t)s_pageWidth * s_pageHeight * s_channels;
            free(s_page);
            s_page = malloc(size);
            ok = s_page && fread(s_page, 1, size, f) == size;
        }
    }
    fclose(f);
    if (!ok) s_pageWidth = s_pageHeight = 0;
    return ok;
}

static int step(void) { return OPTICAL_DPI / s_resolution; }
/* while scanning, the page loaded by SI_StartScan; otherwise the page in the feeder now */
static int havePage(void) { return s_scanning || loadPage(0); }
static int32_t maxWidth(void) { return havePage() ? s_pageWidth / step() : 0; }
static int32_t maxLength(void) { return havePage() ? s_pageHeight / step() : 0; }
static int32_t current(int32_t window, int32_t max) { return window < 0 || window > max ? max : window; }
static int32_t bitsPerPixel(void) { return s_mode == MODE_BW ? 1 : s_mode == MODE_GRAY ? 8 : 24; }
static int32_t lineWidthInBytes(void) { return (current(s_width, maxWidth()) * bitsPerPixel() + 7) / 8; }

static void fillList(SIProperty *prop, int32_t *items, int32_t count, int32_t value, int32_t def)
{
    prop->containerType = SICON_LIST;
    prop->access = SIACC_READWRITE;
    prop->u.list.numItems = count;
    prop->u.list.current.iVal = value;
    prop->u.list.def.iVal = def;
    prop->u.list.items.piVal = items;
}

static void fillRange(SIProperty *prop, int32_t value, int32_t max)
{
    prop->containerType = SICON_RANGE;
    prop->access = SIACC_READWRITE;
    prop->u.range.minimum.iVal = 0;
    prop->u.range.maximum.iVal = max;
    prop->u.range.stepSize.iVal = 1;
    prop->u.range.def.iVal = max;
    prop->u.range.current.iVal = current(value, max);
}

static void fillSingle(SIProperty *prop, int32_t value)
{
    prop->containerType = SICON_SINGLE;
    prop->access = SIACC_READONLY;
    prop->u.single.current.iVal = value;
    prop->u.single.def.iVal = value;
}

uint32_t SI_OpenInterface(const char *name)
{
    if (s_open) return fail(SIR_ALREADY_OPEN);
    if (!name || strcmp(name, "DocketPORT487") != 0) return fail(SIR_UNKNOWN_MODEL_NAME);
    s_open = 1;
    return SIR_SUCCESS;
}

uint32_t SI_CloseInterface(void)
{
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    s_open = s_scanning = 0;
    free(s_page);
    s_page = NULL;
    return SIR_SUCCESS;
}

/* The text is newly allocated: the caller's marshaller frees it. */
uint32_t SI_GetLastErrorText(char **text)
{
    if (!text) return fail(SIR_BAD_PARAMETER);
    *text = strdup(errorText(s_lastError));
    return SIR_SUCCESS;
}

uint32_t SI_GetProperty(SIProperty *prop)
{
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    prop->itemType = SI_INT32;
    switch (prop->propertyID) {
    case SIP_SCAN_MODE: fillList(prop, s_modes, 3, s_mode, MODE_GRAY); break;
    case SIP_XRESOLUTION: fillList(prop, s_resolutions, 3, s_resolution, 300); break;
    case SIP_CHANNEL_ORDER: fillList(prop, s_orders, 2, s_order, ORDER_RGB); break;
    case SIP_SCAN_WIDTH_IN_PIXELS: fillRange(prop, s_width, maxWidth()); break;
    case SIP_SCAN_LENGTH_IN_LINES: fillRange(prop, s_length, maxLength()); break;
    case SIP_BITS_PER_PIXEL: fillSingle(prop, bitsPerPixel()); break;
    case SIP_LINE_WIDTH_IN_BYTES: fillSingle(prop, lineWidthInBytes()); break;
    default: return fail(SIR_PROPERTY_UNSUPPORTED);
    }
    return SIR_SUCCESS;
}

static int listed(const int32_t *items, int count, int32_t value)
{
    for (int i = 0; i < count; i++) if (items[i] == value) return 1;
    return 0;
}

uint32_t SI_SetProperty(const SIProperty *prop)
{
    int32_t value = prop->u.list.current.iVal, rangeValue = prop->u.range.current.iVal;
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    if (s_scanning) return fail(SIR_SCANNER_BUSY);
    switch (prop->propertyID) {
    case SIP_SCAN_MODE:
        if (!listed(s_modes, 3, value)) return fail(SIR_PROPERTY_INVALID_VALUE);
        s_mode = value;
        break;
    case SIP_XRESOLUTION:
        if (!listed(s_resolutions, 3, value)) return fail(SIR_PROPERTY_INVALID_VALUE);
        if (value != s_resolution) s_width = s_length = -1;
        s_resolution = value;
        break;
    case SIP_CHANNEL_ORDER:
        if (!listed(s_orders, 2, value)) return fail(SIR_PROPERTY_INVALID_VALUE);
        s_order = value;
        break;
    case SIP_SCAN_WIDTH_IN_PIXELS:
        if (rangeValue < 0 || rangeValue > maxWidth()) return fail(SIR_PROPERTY_INVALID_VALUE);
        s_width = rangeValue;
        break;
    case SIP_SCAN_LENGTH_IN_LINES:
        if (rangeValue < 0 || rangeValue > maxLength()) return fail(SIR_PROPERTY_INVALID_VALUE);
        s_length = rangeValue;
        break;
    case SIP_BITS_PER_PIXEL:
    case SIP_LINE_WIDTH_IN_BYTES:
        return fail(SIR_PROPERTY_READONLY);
    default:
        return fail(SIR_PROPERTY_UNSUPPORTED);
    }
    return SIR_SUCCESS;
}

uint32_t SI_IsCalibrated(uint32_t *state)
{
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    *state = s_calibrated;
    return SIR_SUCCESS;
}

/* Reports progress 0..100; the callback's CANCEL (0) stops the calibration. */
uint32_t SI_Calibrate(uint32_t target, ProgressCallback progress)
{
    (void)target;
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    if (s_scanning) return fail(SIR_SCANNER_BUSY);
    for (uint32_t percent = 0; percent <= 100; percent += 5) {
        if (progress && progress(percent) == 0) return fail(SIR_USER_CANCELLED);
        usleep(10000);
    }
    s_calibrated = 1;
    return SIR_SUCCESS;
}

uint32_t SI_GetPaperStatus(int32_t *status)
{
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    *status = paperIn();
    return SIR_SUCCESS;
}

uint32_t SI_StartScan(void)
{
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    if (s_scanning) return fail(SIR_SCANNER_BUSY);
    if (!loadPage(1)) return fail(SIR_SCANNER_NOT_READY);
    s_scanning = 1;
    s_nextLine = 0;
    return SIR_SUCCESS;
}

/* Writes one scan line at the set mode, resolution, window and channel order. */
static void scanLine(unsigned char *out, int line)
{
    int32_t width = current(s_width, maxWidth());
    const unsigned char *row = s_page + (size_t)line * step() * s_pageWidth * s_channels;
    memset(out, 0, (size_t)lineWidthInBytes());
    for (int x = 0; x < width; x++) {
        const unsigned char *px = row + (size_t)x * step() * s_channels;
        unsigned char r = px[0], g = px[s_channels == 3], b = px[(s_channels == 3) * 2];
        unsigned char gray = s_channels == 1 ? px[0] : (unsigned char)((299 * r + 587 * g + 114 * b + 500) / 1000);
        if (s_mode == MODE_BW) {
            if (gray >= 128) out[x / 8] |= (unsigned char)(0x80 >> (x % 8));
        } else if (s_mode == MODE_GRAY) {
            out[x] = gray;
        } else {
            out[x * 3] = s_order == ORDER_BGR ? b : r;
            out[x * 3 + 1] = g;
            out[x * 3 + 2] = s_order == ORDER_BGR ? r : b;
        }
    }
}

uint32_t SI_ReadImageData(unsigned char *buffer, int32_t lines, int32_t page, uint32_t *linesReturned)
{
    int32_t length = current(s_length, maxLength()), count = 0;
    (void)page;
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    if (!s_scanning) return fail(SIR_NOT_SCANNING);
    for (; count < lines && s_nextLine < length; count++, s_nextLine++)
        scanLine(buffer + (size_t)count * lineWidthInBytes(), s_nextLine);
    *linesReturned = (uint32_t)count;
    return count > 0 ? SIR_SUCCESS : SIR_ENDOFDATA;
}

uint32_t SI_EndScan(void)
{
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    if (!s_scanning) return fail(SIR_NOT_SCANNING);
    s_scanning = 0;
    free(s_page);
    s_page = NULL;
    return SIR_SUCCESS;
}

/* Feeds the sheet out of the transport; the page file stays where it is. */
uint32_t SI_FeedPaperOut(void)
{
    if (!s_open) return fail(SIR_INTERFACE_NOT_OPEN);
    return s_scanning ? fail(SIR_SCANNER_BUSY) : SIR_SUCCESS;
}
