/* Stand-in for the ISSC Bluetooth dongle that ISSCDongleConnection drives on a serial port.
 * Usage: isscdongle PATH ADDR...
 * It opens a pseudo-terminal, links it at PATH (upper case, since the connection upper-cases the
 * port name) and answers the dongle's frames from its own state until it is killed. ADDR are the
 * 12-digit addresses that its discovery finds and that it will link to.
 * Commands 01 OP FD LEN ...; events 04 EC LEN ...; AT frames 02 + 6 header bytes + text + CR LF,
 * answered by 02 and text ending in CR LF. */
#define _XOPEN_SOURCE 600
#define _DEFAULT_SOURCE
#include <ctype.h>
#include <fcntl.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <termios.h>
#include <unistd.h>

static int master, addressCount, linked = -1, connected;
static char addresses[16][13];
static const char *linkPath;
static unsigned char eeprom[0x10000];

static int readByte(void)
{
    unsigned char c;
    while (read(master, &c, 1) != 1) usleep(1000);
    return c;
}

static void event(int code, const unsigned char *parameters, int length)
{
    unsigned char frame[3 + 255] = { 0x04, (unsigned char)code, (unsigned char)length };
    memcpy(frame + 3, parameters, length);
    write(master, frame, 3 + length);
}

static void commandComplete(int op, int status)
{
    unsigned char p[2] = { (unsigned char)op, (unsigned char)status };
    event(0xC0, p, 2);
}

static void linkNotice(int state)
{
    unsigned char p[2] = { 0, (unsigned char)state };
    event(0xC1, p, 2);
}

static void atReply(const char *text)
{
    char frame[600];
    frame[0] = 0x02;
    strcpy(frame + 1, text);
    write(master, frame, 1 + strlen(text));
}

/* Addresses travel last byte first: 55 44 33 22 11 00 is "001122334455". */
static void command(int op, const unsigned char *p, int length)
{
    unsigned char found[6 * 16];
    char address[13];
    int i, j;
    switch (op) {
    case 0x24:
        linkNotice(connected ? 0x80 : 0x00);
        break;
    case 0x12:
        if (length > 0 && p[0] == 0) {
            commandComplete(op, 0);
            break;
        }
        for (i = 0; i < addressCount; i++)
            for (j = 0; j < 6; j++) sscanf(addresses[i] + 2 * (5 - j), "%2hhx", &found[6 * i + j]);
        event(0xC2, found, 6 * addressCount);
        break;
    case 0x10:
        for (j = 5; j >= 0 && length >= 7; j--) sprintf(address + 2 * (5 - j), "%02X", p[1 + j]);
        for (i = 0; i < addressCount && (length < 7 || strcmp(addresses[i], address)); i++) ;
        linked = i < addressCount ? i : -1;
        commandComplete(op, linked < 0);
        break;
    case 0x11:
        connected = linked >= 0;
        linkNotice(connected ? 0x80 : 0x81);
        break;
    case 0x13:
        connected = 0;
        linkNotice(0x00);
        break;
    }
}

static void atCommand(const char *text)
{
    unsigned address, length, i, value;
    char reply[600];
    if (sscanf(text, "+ISSC_W_EEP:%4x%2x", &address, &length) == 2) {
        for (i = 0; i < length && sscanf(text + 18 + 2 * i, "%2x", &value) == 1; i++) eeprom[(address + i) & 0xFFFF] = value;
        atReply("OK\r\n");
    } else if (sscanf(text, "+ISSC_R_EEP:%4x%2x", &address, &length) == 2) {
        sprintf(reply, "OK:%02X", length);
        for (i = 0; i < length; i++) sprintf(reply + 5 + 2 * i, "%02X", eeprom[(address + i) & 0xFFFF]);
        strcat(reply, "\r\n");
        atReply(reply);
    } else if (!strncmp(text, "+ISSC_BYPASS:", 13)) atReply(connected ? "OK\r\n" : "ERROR\r\n");
    else atReply("ERROR\r\n");
}

static void stop(int signal)
{
    unlink(linkPath);
    _exit(0);
}

int main(int argc, char **argv)
{
    struct termios raw;
    unsigned char p[255];
    char text[512];
    int i, slave, type, op, length;
    if (argc < 2) {
        fprintf(stderr, "usage: isscdongle PATH ADDR...\n");
        return 2;
    }
    linkPath = argv[1];
    for (i = 2; i < argc && addressCount < 16; i++) {
        snprintf(addresses[addressCount], 13, "%s", argv[i]);
        for (op = 0; addresses[addressCount][op]; op++) addresses[addressCount][op] = toupper(addresses[addressCount][op]);
        addressCount++;
    }
    master = posix_openpt(O_RDWR | O_NOCTTY);
    if (master < 0 || grantpt(master) || unlockpt(master)) return perror("pty"), 1;
    /* The stand-in holds the other side open too, so its reads go on while the program's port is closed. */
    slave = open(ptsname(master), O_RDWR | O_NOCTTY);
    tcgetattr(slave, &raw);
    cfmakeraw(&raw);
    tcsetattr(slave, TCSANOW, &raw);
    unlink(linkPath);
    if (symlink(ptsname(master), linkPath)) return perror("symlink"), 1;
    signal(SIGTERM, stop);
    signal(SIGINT, stop);
    printf("%s -> %s\n", linkPath, ptsname(master));
    fflush(stdout);
    for (;;) {
        type = readByte();
        if (type == 0x01) {
            op = readByte();
            readByte();
            length = readByte();
            for (i = 0; i < length; i++) p[i] = readByte();
            command(op, p, length);
        } else if (type == 0x02) {
            for (i = 0; i < 6; i++) readByte();
            for (i = 0; (op = readByte()) != 0x0D;) if (op && i < (int)sizeof text - 1) text[i++] = op;
            text[i] = 0;
            readByte();
            atCommand(text);
        }
    }
}
