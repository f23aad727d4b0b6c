/* Stand-in for TeldaLorHIDtoUART.dll, the native HID-to-UART bridge library that
 * SiliconLabHIDConnection calls. Built by gcc as an ELF shared object under that file name.
 *
 * Behind the last bridge sits a meter, straight on the wire or through a Bluetooth dongle,
 * played from a text file: the path in TELDALOR_METER, else meter.txt in the current folder
 * (no file, no bridge). The file is read again whenever the bridges are counted while none is
 * open; the meter's own writes (0x32 memory words, 0x33 clock) are appended to it as "word" and
 * "clock" lines, so they last. Lines:
 *   bridges N                 bridges found (1)
 *   baud N                    the meter's rate; it hears nothing at another (19200)
 *   checksum 0|1              plain 7-byte or 8-byte checksum frames (1)
 *   model N / variant N       memory words 0x88 and 0x8A (2015 = TI)
 *   serial HEX16              words 0xCA..0xD0, each word high byte first
 *   clock Y/M/D H:M            (2000/1/1 0:00)
 *   record Y/M/D H:M glucose V | record Y/M/D H:M pressure SYS DIA PULSE   (newest first)
 *   word ADDR VALUE           a memory word, in hex, applied after the records
 *   badsum CC                 replies to command CC (hex) carry a wrong checksum
 *   split N                   a read returns at most N bytes, as when a reply comes in pieces
 *   dongle ADDR...            a dongle sits between bridge and meter; its inquiry finds these */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define HID_UART_SUCCESS 0x00
#define HID_UART_DEVICE_NOT_FOUND 0x01
#define HID_UART_INVALID_HANDLE 0x02
#define HID_UART_READ_TIMED_OUT 0x12
#define HID_UART_DEVICE_ACCESS_ERROR 0x15
#define MAX_BRIDGES 8
#define MAX_RECORDS 1024
#define DONGLE_BAUD 19200

typedef struct { int opened; unsigned baud, readTimeout, writeTimeout; } Bridge;

static Bridge bridges[MAX_BRIDGES];
static int bridgeCount;
static unsigned char mem[0x10000];
static unsigned char tiRecords[MAX_RECORDS][8], oldRecords[MAX_RECORDS][4];
static int recordCount, isTI;
static unsigned char clockBytes[4];
static unsigned meterBaud;
static int hasChecksum, badSumCommand, splitSize;
static char macs[16][13];
static int macCount, dataMode, escapeMatched, lineLength;
static char line[256];
static unsigned char rxQueue[0x10000], frame[8];
static int rxLength, frameLength;

static const char *meterPath(void)
{
    const char *path = getenv("TELDALOR_METER");
    return path ? path : "meter.txt";
}

static void putWord(int address, int value)
{
    mem[address & 0xFFFF] = value & 0xFF;
    mem[(address + 1) & 0xFFFF] = (value >> 8) & 0xFF;
}

/* Day and month as the meter's clock packs them: see Td4222.SetDateTime. */
static void packDate(unsigned char *b, int y, int mo, int d)
{
    b[0] = ((mo & 7) << 5) | d;
    b[1] = ((y - 2000) << 1) | (mo >> 3);
}

static void load(void)
{
    char text[512], key[16], kind[16];
    int words[4096][2], wordCount = 0, y, mo, d, h, mi, a, b, c, n, i;
    FILE *f = fopen(meterPath(), "r");
    memset(mem, 0xFF, sizeof mem);
    memset(clockBytes, 0, sizeof clockBytes);
    packDate(clockBytes, 2000, 1, 1);
    bridgeCount = f ? 1 : 0;
    meterBaud = 19200;
    hasChecksum = 1;
    badSumCommand = -1;
    splitSize = 0;
    recordCount = macCount = dataMode = escapeMatched = lineLength = 0;
    while (f && fgets(text, sizeof text, f)) {
        char *rest;
        if (sscanf(text, "%15s %n", key, &n) != 1 || key[0] == '#') continue;
        rest = text + n;
        if (!strcmp(key, "bridges")) bridgeCount = atoi(rest) < MAX_BRIDGES ? atoi(rest) : MAX_BRIDGES;
        else if (!strcmp(key, "baud")) meterBaud = (unsigned)atoi(rest);
        else if (!strcmp(key, "checksum")) hasChecksum = atoi(rest);
        else if (!strcmp(key, "model")) putWord(0x88, atoi(rest));
        else if (!strcmp(key, "variant")) putWord(0x8A, atoi(rest));
        else if (!strcmp(key, "badsum")) badSumCommand = (int)strtol(rest, NULL, 16);
        else if (!strcmp(key, "split")) splitSize = atoi(rest);
        else if (!strcmp(key, "serial")) {
            for (i = 0; i < 8 && sscanf(rest + 2 * i, "%2x", &a) == 1; i++) mem[0xCA + (i ^ 1)] = a;
        } else if (!strcmp(key, "clock") && sscanf(rest, "%d/%d/%d %d:%d", &y, &mo, &d, &h, &mi) == 5) {
            packDate(clockBytes, y, mo, d);
            clockBytes[2] = mi;
            clockBytes[3] = h;
        } else if (!strcmp(key, "word") && sscanf(rest, "%x %x", &a, &b) == 2 && wordCount < 4096) {
            words[wordCount][0] = a;
            words[wordCount++][1] = b;
        } else if (!strcmp(key, "dongle")) {
            while (macCount < 16 && sscanf(rest, "%12s %n", macs[macCount], &n) == 1) {
                macCount++;
                rest += n;
            }
        } else if (!strcmp(key, "record") && recordCount < MAX_RECORDS &&
                   sscanf(rest, "%d/%d/%d %d:%d %15s %d %d %d", &y, &mo, &d, &h, &mi, kind, &a, &b, &c) >= 7) {
            unsigned char *t = tiRecords[recordCount], *o = oldRecords[recordCount++];
            memset(t, 0, 8);
            packDate(t, y, mo, d);
            packDate(o, y, mo, d);
            t[2] = mi | (strcmp(kind, "pressure") ? 0 : 0x80);
            t[3] = h;
            t[4] = a & 0xFF;
            t[5] = (a >> 8) & 0xFF;
            t[6] = b;
            t[7] = c;
            o[2] = h | ((a >> 8) << 5);
            o[3] = a & 0xFF;
        }
    }
    if (f) fclose(f);
    isTI = mem[0x8A] + 256 * mem[0x8B] == 2015;
    /* The older model keeps 4-byte records from 256 with the newest last. */
    for (i = 0; i < recordCount; i++) memcpy(mem + 256 + 4 * (recordCount - 1 - i), oldRecords[i], 4);
    putWord(0xFC, recordCount ? recordCount - 1 : 0xFFFF);
    putWord(0xFE, recordCount ? recordCount - 1 : 0xFFFF);
    for (i = 0; i < wordCount; i++) putWord(words[i][0], words[i][1]);
}

static void push(const void *data, int length)
{
    if (rxLength + length > (int)sizeof rxQueue) return;
    memcpy(rxQueue + rxLength, data, length);
    rxLength += length;
}

static void meterReply(int command, int d0, int d1, int d2, int d3)
{
    unsigned char r[8] = { 0x51, (unsigned char)command, (unsigned char)d0, (unsigned char)d1,
                           (unsigned char)d2, (unsigned char)d3, 0xA5, 0 };
    int i;
    for (i = 0; i < 7; i++) r[7] += r[i];
    r[7] += command == badSumCommand;
    push(r, hasChecksum ? 8 : 7);
}

static void appendLine(const char *format, int a, int b, int c, int d, int e)
{
    FILE *f = fopen(meterPath(), "a");
    if (!f) return;
    fprintf(f, format, a, b, c, d, e);
    fclose(f);
}

static void meterFrame(const unsigned char *f)
{
    int address = f[2] | (f[3] << 8), last = mem[0xFE] | (mem[0xFF] << 8);
    int count = last == 0xFFFF ? 0 : last + 1;
    static const unsigned char blank[8];
    const unsigned char *rec = address < recordCount ? tiRecords[address] : blank;
    switch (f[1]) {
    case 0x22:
        meterReply(f[1], f[2], f[3], mem[address], mem[(address + 1) & 0xFFFF]);
        break;
    case 0x32:
        putWord(address, f[4] | (f[5] << 8));
        appendLine("word %04X %04X\n", address, f[4] | (f[5] << 8), 0, 0, 0);
        meterReply(f[1], f[2], f[3], f[4], f[5]);
        break;
    case 0x23:
        meterReply(f[1], clockBytes[0], clockBytes[1], clockBytes[2], clockBytes[3]);
        break;
    case 0x33:
        memcpy(clockBytes, f + 2, 4);
        appendLine("clock %d/%d/%d %d:%d\n", (f[3] >> 1) + 2000, (f[2] >> 5) | ((f[3] & 1) << 3), f[2] & 0x1F, f[5], f[4]);
        meterReply(f[1], f[2], f[3], f[4], f[5]);
        break;
    case 0x2B:
        if (isTI) meterReply(f[1], count & 0xFF, count >> 8, 0, 0);
        break;
    case 0x25:
    case 0x26:
        if (isTI) meterReply(f[1], rec[(f[1] - 0x25) * 4], rec[(f[1] - 0x25) * 4 + 1], rec[(f[1] - 0x25) * 4 + 2], rec[(f[1] - 0x25) * 4 + 3]);
        break;
    case 0x27:
        if (isTI) meterReply(f[1], mem[0xD0], mem[0xD1], mem[0xCE], mem[0xCF]);
        break;
    case 0x28:
        if (isTI) meterReply(f[1], mem[0xCC], mem[0xCD], mem[0xCA], mem[0xCB]);
        break;
    }
}

/* A frame starts at 0x51 and ends with 0xA3 (and the checksum); anything else is dropped up to
 * the next 0x51, so a frame of the wrong length costs only that frame. */
static void meterByte(unsigned char c)
{
    int length = hasChecksum ? 8 : 7, i, sum = 0;
    if (frameLength == 0 && c != 0x51) return;
    frame[frameLength++] = c;
    if (frameLength < length) return;
    for (i = 0; i < 7; i++) sum += frame[i];
    if (frame[6] == 0xA3 && (!hasChecksum || frame[7] == (sum & 0xFF))) {
        meterFrame(frame);
        frameLength = 0;
        return;
    }
    for (i = 1; i < frameLength && frame[i] != 0x51; i++) ;
    memmove(frame, frame + i, frameLength - i);
    frameLength -= i;
}

static void pushText(const char *a, const char *b, const char *c)
{
    push(a, strlen(a));
    push(b, strlen(b));
    push(c, strlen(c));
}

static void dongleCommand(const char *command)
{
    int i;
    if (!*command) return;
    if (!strcmp(command, "AT") || !strncmp(command, "ATS", 3)) pushText("\r\nOK\r\n", "", "");
    else if (!strncmp(command, "AT+BINQ", 7)) {
        for (i = 0; i < macCount; i++) pushText("\r\n+BINQ:", macs[i], ",1F00");
        pushText("\r\nOK\r\n", "", "");
    } else if (!strncmp(command, "ATD ", 4)) {
        for (i = 0; i < macCount && strcmp(macs[i], command + 4); i++) ;
        dataMode = i < macCount;
        pushText("\r\n", dataMode ? "CONNECT " : "NO CARRIER", dataMode ? macs[i] : "");
        pushText("\r\n", "", "");
    } else if (!strcmp(command, "ATH")) pushText("\r\nNO CARRIER\r\n", "", "");
    else pushText("\r\nERROR\r\n", "", "");
}

/* In command mode lines end with CR; once connected, bytes go to the meter until "+++AT". */
static void dongleByte(unsigned char c)
{
    static const char escape[] = "+++AT";
    if (dataMode) {
        escapeMatched = c == escape[escapeMatched] ? escapeMatched + 1 : (c == '+');
        if (escapeMatched == 5) {
            dataMode = escapeMatched = lineLength = 0;
            pushText("\r\nOK\r\n", "", "");
        } else meterByte(c);
    } else if (c == '\r') {
        line[lineLength] = 0;
        dongleCommand(line);
        lineLength = 0;
    } else if (c != '\n' && lineLength < (int)sizeof line - 1) line[lineLength++] = c;
}

static Bridge *bridge(void *device)
{
    Bridge *b = (Bridge *)device;
    return b >= bridges && b < bridges + bridgeCount && b->opened ? b : NULL;
}

static int anyOpen(void)
{
    int i;
    for (i = 0; i < MAX_BRIDGES; i++) if (bridges[i].opened) return 1;
    return 0;
}

int HidUart_GetNumDevices(unsigned *numDevices, unsigned short vid, unsigned short pid)
{
    if (!anyOpen()) load();
    *numDevices = bridgeCount;
    return HID_UART_SUCCESS;
}

int HidUart_Open(void **device, unsigned deviceNum, unsigned short vid, unsigned short pid)
{
    if (deviceNum >= (unsigned)bridgeCount) return HID_UART_DEVICE_NOT_FOUND;
    if (bridges[deviceNum].opened) return HID_UART_DEVICE_ACCESS_ERROR;
    bridges[deviceNum].opened = 1;
    rxLength = frameLength = 0;
    *device = &bridges[deviceNum];
    return HID_UART_SUCCESS;
}

int HidUart_Close(void *device)
{
    Bridge *b = bridge(device);
    if (!b) return HID_UART_INVALID_HANDLE;
    b->opened = 0;
    return HID_UART_SUCCESS;
}

int HidUart_IsOpened(void *device, int *opened)
{
    Bridge *b = (Bridge *)device;
    if (b < bridges || b >= bridges + MAX_BRIDGES) return HID_UART_INVALID_HANDLE;
    *opened = b->opened;
    return HID_UART_SUCCESS;
}

int HidUart_SetUartEnable(void *device, int enable)
{
    return bridge(device) ? HID_UART_SUCCESS : HID_UART_INVALID_HANDLE;
}

int HidUart_Reset(void *device)
{
    return HidUart_SetUartEnable(device, 1);
}

/* Returns what has arrived, at most numBytesToRead, with the timeout code when it is short. */
int HidUart_Read(void *device, unsigned char *buffer, unsigned numBytesToRead, unsigned *numBytesRead)
{
    unsigned n = (unsigned)rxLength < numBytesToRead ? (unsigned)rxLength : numBytesToRead;
    if (!bridge(device)) return HID_UART_INVALID_HANDLE;
    if (splitSize > 0 && n > (unsigned)splitSize) n = splitSize;
    memcpy(buffer, rxQueue, n);
    memmove(rxQueue, rxQueue + n, rxLength - n);
    rxLength -= n;
    *numBytesRead = n;
    return n < numBytesToRead ? HID_UART_READ_TIMED_OUT : HID_UART_SUCCESS;
}

int HidUart_Write(void *device, unsigned char *buffer, unsigned numBytesToWrite, unsigned *numBytesWritten)
{
    Bridge *b = bridge(device);
    unsigned i;
    if (!b) return HID_UART_INVALID_HANDLE;
    for (i = 0; b == &bridges[bridgeCount - 1] && i < numBytesToWrite; i++) {
        if (macCount && b->baud == DONGLE_BAUD) dongleByte(buffer[i]);
        else if (!macCount && b->baud == meterBaud) meterByte(buffer[i]);
    }
    *numBytesWritten = numBytesToWrite;
    return HID_UART_SUCCESS;
}

int HidUart_FlushBuffers(void *device, int flushTransmit, int flushReceive)
{
    if (!bridge(device)) return HID_UART_INVALID_HANDLE;
    if (flushReceive) rxLength = 0;
    return HID_UART_SUCCESS;
}

int HidUart_SetTimeouts(void *device, unsigned readTimeout, unsigned writeTimeout)
{
    Bridge *b = bridge(device);
    if (!b) return HID_UART_INVALID_HANDLE;
    b->readTimeout = readTimeout;
    b->writeTimeout = writeTimeout;
    return HID_UART_SUCCESS;
}

int HidUart_SetUartConfig(void *device, unsigned baudRate, unsigned char dataBits, unsigned char parity,
                          unsigned char stopBits, unsigned char flowControl)
{
    Bridge *b = bridge(device);
    if (!b) return HID_UART_INVALID_HANDLE;
    b->baud = baudRate;
    return HID_UART_SUCCESS;
}
