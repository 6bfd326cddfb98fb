/*
 * Stand-in for PosCrw.dll, the driver of the point-card reader/writer: a Windows DLL that cannot
 * be had here. It is not the device; it keeps a plain model of it, so that the managers' own code
 * runs. Only the 20 functions the managers call are here.
 *
 * POSCRW_DEVICES lists the readers present (comma-separated names: a port such as COM1, or a
 * serial number). POSCRW_CARD is the path of a text file that stands for the card in the slot:
 * the slot is empty when the file does not exist, and an empty file is a blank card. The file
 * holds the stripe's data on its first line and the printed face after it, one printed item a
 * line: x, y and text, separated by tabs.
 *
 * Command functions return non-zero when refused; else they do their work at once and give a
 * function handle whose result CRWResultFunction reports (0: done).
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_READERS 16
#define MAX_FUNCTIONS 64
#define HANDLE_BASE 0x5100
#define ERROR_INVALID_HANDLE 6
#define RESULT_NO_CARD 6

typedef struct {
    int32_t DCBlength, BaudRate, fBitFields;
    int16_t wReserved, XonLim, XoffLim;
    uint8_t ByteSize, Parity, StopBits, XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    int16_t wReserved1;
} CRW_DCB;

static struct { char name[64]; CRW_DCB dcb; } readers[MAX_READERS];
static int reader_count;
static int open_reader = -1;

static struct { int handle; int result; } functions[MAX_FUNCTIONS];
static int last_function;

static char read_data[4096];
static int read_size;
static char set_data[4096];
static int set_size;
static int verify_result;
static char *print_buffer;

/* Reads the card file: the stripe (without its line end) and a copy of the face. Returns 0 when
   the slot is empty. */
static int card_load(char *stripe, size_t stripe_size, char **face)
{
    const char *path = getenv("POSCRW_CARD");
    FILE *file = path ? fopen(path, "rb") : NULL;
    char *text = NULL, *line_end;
    long length;

    if (!file)
        return 0;
    fseek(file, 0, SEEK_END);
    length = ftell(file);
    rewind(file);
    text = calloc(1, length + 1);
    length = (long)fread(text, 1, length, file);
    fclose(file);
    line_end = strchr(text, '\n');
    if (line_end)
        *line_end = '\0';
    snprintf(stripe, stripe_size, "%s", text);
    *face = strdup(line_end ? line_end + 1 : "");
    free(text);
    return 1;
}

static void card_save(const char *stripe, const char *face)
{
    FILE *file = fopen(getenv("POSCRW_CARD"), "wb");

    if (!file)
        return;
    fprintf(file, "%s\n%s", stripe, face);
    fclose(file);
}

static int card_present(void)
{
    char stripe[4096], *face;

    if (!card_load(stripe, sizeof stripe, &face))
        return 0;
    free(face);
    return 1;
}

static int device_valid(int hDev)
{
    return open_reader >= 0 && hDev == HANDLE_BASE + open_reader;
}

static int reader_present(const char *name)
{
    const char *list = getenv("POSCRW_DEVICES");
    size_t length = strlen(name);

    while (list && *list) {
        const char *end = strchr(list, ',');
        size_t item = end ? (size_t)(end - list) : strlen(list);
        if (item == length && length > 0 && strncmp(list, name, length) == 0)
            return 1;
        list = end ? end + 1 : NULL;
    }
    return 0;
}

/* Refuses the command on a bad handle, or when it needs a card and the slot is empty. Commands
   that read the card file anyway check the slot by loading it. */
static int refused(int hDev, int needs_card)
{
    return !device_valid(hDev) || (needs_card && !card_present());
}

static int function_known(int hDev, int hFunction)
{
    return device_valid(hDev) && hFunction > 0 && functions[hFunction % MAX_FUNCTIONS].handle == hFunction;
}

static int function_start(int *lpdwRet, int *lphFunction, int result)
{
    int handle = ++last_function;

    functions[handle % MAX_FUNCTIONS].handle = handle;
    functions[handle % MAX_FUNCTIONS].result = result;
    *lpdwRet = 0;
    *lphFunction = handle;
    return 0;
}

int CRWOpenDevice(const char *lpszDevice)
{
    int i;

    if (!lpszDevice || !reader_present(lpszDevice))
        return -1;
    for (i = 0; i < reader_count && strcmp(readers[i].name, lpszDevice) != 0; i++)
        ;
    if (i == reader_count) {
        if (reader_count == MAX_READERS)
            return -1;
        snprintf(readers[i].name, sizeof readers[i].name, "%s", lpszDevice);
        readers[i].dcb = (CRW_DCB){ .DCBlength = sizeof(CRW_DCB), .BaudRate = 9600, .fBitFields = 1, .ByteSize = 8 };
        reader_count++;
    }
    open_reader = i;
    return 0;
}

int CRWGetDeviceHandle(int dwNumber)
{
    (void)dwNumber;
    return open_reader >= 0 ? HANDLE_BASE + open_reader : 0;
}

int CRWCloseDevice(int hDev)
{
    if (!device_valid(hDev))
        return -1;
    open_reader = -1;
    return 0;
}

int CRWGetCommDCBState(int hDev, CRW_DCB *lpDCB)
{
    if (!device_valid(hDev))
        return 0;
    *lpDCB = readers[open_reader].dcb;
    return 1;
}

int CRWSetCommDCBState(int hDev, const CRW_DCB *lpDCB)
{
    if (!device_valid(hDev))
        return 0;
    readers[open_reader].dcb = *lpDCB;
    return 1;
}

int CRWInitial(int hDev, int *lpdwRet, int *lphFunction, int dwMode)
{
    (void)dwMode;
    if (refused(hDev, 0))
        return 1;
    read_size = set_size = verify_result = 0;
    free(print_buffer);
    print_buffer = NULL;
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWResultFunction(int hDev, int hFunction, int *lpdwWinErr)
{
    if (!function_known(hDev, hFunction)) {
        *lpdwWinErr = ERROR_INVALID_HANDLE;
        return ERROR_INVALID_HANDLE;
    }
    *lpdwWinErr = 0;
    return functions[hFunction % MAX_FUNCTIONS].result;
}

int CRWCloseFunction(int hDev, int hFunction)
{
    if (!function_known(hDev, hFunction))
        return 1;
    functions[hFunction % MAX_FUNCTIONS].handle = 0;
    return 0;
}

int CRWWaitForCard(int hDev, int *lpdwRet, int *lphFunction)
{
    if (refused(hDev, 0))
        return 1;
    return function_start(lpdwRet, lphFunction, card_present() ? 0 : RESULT_NO_CARD);
}

int CRWCardOut(int hDev, int *lpdwRet, int *lphFunction, int dwMode)
{
    (void)dwMode;
    if (refused(hDev, 1))
        return 1;
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWReadMSData(int hDev, int *lpdwRet, int *lphFunction, int *dwTrack, int *dwMove)
{
    char *face;

    (void)dwTrack;
    (void)dwMove;
    if (!device_valid(hDev) || !card_load(read_data, sizeof read_data, &face))
        return 1;
    free(face);
    read_size = (int)strlen(read_data);
    return function_start(lpdwRet, lphFunction, 0);
}

/* lpbdata is the caller's buffer address as a 32-bit Integer, as the x86 library passes it. */
int CRWGetMSData(int hDev, int *lpdwRet, int *lphFunction, int *dwTrack, int *dwDataSize, int lpbdata)
{
    (void)dwTrack;
    if (refused(hDev, 1))
        return 1;
    memcpy((void *)(uintptr_t)(uint32_t)lpbdata, read_data, read_size);
    *dwDataSize = read_size;
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWSetMSData(int hDev, int *lpdwRet, int *lphFunction, int dwTrack, int dwDataSize, const char *lpbdata)
{
    size_t length = lpbdata ? strlen(lpbdata) : 0;

    (void)dwTrack;
    if (refused(hDev, 1) || dwDataSize < 0)
        return 1;
    if (length > (size_t)dwDataSize)
        length = dwDataSize;
    if (length >= sizeof set_data)
        length = sizeof set_data - 1;
    memcpy(set_data, lpbdata ? lpbdata : "", length);
    set_data[length] = '\0';
    set_size = (int)length;
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWWriteMSData(int hDev, int *lpdwRet, int *lphFunction, int *lpdwProgress)
{
    char stripe[4096], *face;

    (void)lpdwProgress;
    if (!device_valid(hDev) || !card_load(stripe, sizeof stripe, &face))
        return 1;
    card_save(set_data, face);
    free(face);
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWMSDataVerify(int hDev, int *lpdwRet, int *lphFunction, int *lpdwProgress)
{
    char stripe[4096], *face;

    (void)lpdwProgress;
    if (!device_valid(hDev) || !card_load(stripe, sizeof stripe, &face))
        return 1;
    free(face);
    verify_result = (int)strlen(stripe) != set_size || memcmp(stripe, set_data, set_size) != 0;
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWMSResultVerify(int hDev, int *lpdwRet, int *lphFunction, int *lpdwISO1, int *lpdwISO2, int *lpdwISO3, int *lpdwJIS2)
{
    if (refused(hDev, 1))
        return 1;
    *lpdwISO1 = verify_result;
    *lpdwISO2 = *lpdwISO3 = *lpdwJIS2 = 0;
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWErasePrint(int hDev, int *lpdwRet, int *lphFunction)
{
    char stripe[4096], *face;

    if (!device_valid(hDev) || !card_load(stripe, sizeof stripe, &face))
        return 1;
    card_save(stripe, "");
    free(face);
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWPrintBufferClear(int hDev, int *lpdwRet, int *lphFunction)
{
    if (refused(hDev, 1))
        return 1;
    free(print_buffer);
    print_buffer = NULL;
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWPrintData(int hDev, int *lpdwRet, int *lphFunction, int dwPosX, int dwPosY, int dwStyle, const char *lpszString)
{
    size_t used = print_buffer ? strlen(print_buffer) : 0;
    const char *text = lpszString ? lpszString : "";
    char *grown;

    (void)dwStyle;
    if (refused(hDev, 1))
        return 1;
    grown = realloc(print_buffer, used + strlen(text) + 32);
    if (!grown)
        return 1;
    print_buffer = grown;
    sprintf(print_buffer + used, "%d\t%d\t%s\n", dwPosX, dwPosY, text);
    return function_start(lpdwRet, lphFunction, 0);
}

int CRWPrint(int hDev, int *lpdwRet, int *lphFunction, int *lpdwProgress)
{
    char stripe[4096], *face, *printed;

    (void)lpdwProgress;
    if (!device_valid(hDev) || !card_load(stripe, sizeof stripe, &face))
        return 1;
    printed = malloc(strlen(face) + (print_buffer ? strlen(print_buffer) : 0) + 1);
    strcpy(printed, face);
    strcat(printed, print_buffer ? print_buffer : "");
    card_save(stripe, printed);
    free(printed);
    free(face);
    return function_start(lpdwRet, lphFunction, 0);
}
