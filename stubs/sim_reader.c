/* Stand-in, not the real thing: the one simulated serial card reader behind the stand-ins of
 * CFReader.dll (CFReader.c) and Reader.Dll (Reader.c). It holds one port with one reader; a card
 * lies on it when the port is opened as "SIMULATION:<hex UID>". DES goes through libcrypto.
 * The exports that both libraries share, with one signature, stand at the end. */
#define OPENSSL_SUPPRESS_DEPRECATED
#include <openssl/des.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "sim_reader.h"

#define FIRMWARE_BLOCK 64

SimPort simPort = { .baudRate = 9600, .timeout = 1000 };
SimReader simReader = { .config = { .baudRate = 9600 } };
unsigned char simBinFlag;
static unsigned char highBaudrates, samTimeout;
static unsigned char *firmware;
static int firmwareLength, firmwareSent;

static void to_hex(char *text, const unsigned char *bytes, int length)
{
    for (int i = 0; i < length; i++)
        sprintf(text + 2 * i, "%02X", bytes[i]);
    text[2 * length] = 0;
}

/* One line of the debug log: its head ("> command" or "<"), then the bytes in hex. */
static void log_bytes(const char *head, const unsigned char *bytes, int length)
{
    char hex[2 * sizeof simReader.reply + 1];
    size_t used = strlen(simReader.log);
    if (!simReader.debug)
        return;
    to_hex(hex, bytes, length);
    snprintf(simReader.log + used, sizeof simReader.log - used, "%s %s\n", head, hex);
}

int sim_open_comm(const char *device, unsigned char autodetect, const presetSettings *settings)
{
    const char *uid = device + strlen("SIMULATION");
    if (strncmp(device, "SIMULATION", strlen("SIMULATION")) != 0 || (*uid && *uid++ != ':'))
        return 0;
    sim_close_comm();
    simPort.open = simPort.rts = simPort.dtr = 1;
    simPort.protocol = (unsigned char)settings->protocol;
    for (simPort.uidLen = 0; simPort.uidLen < (int)sizeof simPort.uid
         && sscanf(uid + 2 * simPort.uidLen, "%2hhx", &simPort.uid[simPort.uidLen]) == 1; simPort.uidLen++)
        ;
    if (autodetect)
        simPort.baudRate = simReader.config.baudRate;
    else
        sim_set_baud(settings->baudRate);
    return 1;
}

int sim_open_reader(unsigned char id)
{
    if (!simPort.open)
        return 0;
    simReader.open = 1;
    simReader.pending = 0;
    simReader.config.stationID = id;
    simReader.config.protocol = simPort.protocol;
    return 1;
}

void sim_close_reader(void)
{
    simReader.open = simReader.pending = 0;
}

void sim_close_comm(void)
{
    sim_close_reader();
    simPort.open = 0;
}

/* Ports with a reader: zero-separated, double-zero-terminated, when they fit in size bytes. */
void sim_detect_ports(char *buffer, long size)
{
    if (size >= (long)sizeof "SIMULATION\0")
        memcpy(buffer, "SIMULATION\0", sizeof "SIMULATION\0");
}

void sim_set_baud(int rate)
{
    if ((rate == 460800 || rate == 921600) && !highBaudrates)
        return;
    simPort.baudRate = rate;
}

/* 3 SETRTS, 4 CLRRTS, 5 SETDTR, 6 CLRDTR */
void sim_comm_ext(int function)
{
    if (function == 3 || function == 4)
        simPort.rts = function == 3;
    else if (function == 5 || function == 6)
        simPort.dtr = function == 5;
}

void sim_sleep(void)
{
    simPort.rts = simPort.dtr = 0;
}

char sim_wakeup(void)
{
    simPort.rts = simPort.dtr = 1;
    return simPort.open ? '1' : '0';
}

/* The reply waits in the reader until sim_get_data fetches it. In binary protocol data starts
 * with its length byte; in ASCII protocol it is zero-terminated text. */
int sim_send(const char *command, const unsigned char *data)
{
    SimReader *r = &simReader;
    int binary = r->config.protocol == 1;
    int length = binary ? data[0] + 1 : (int)strlen((const char *)data);
    if (!r->open || (!simPort.rts && !simPort.dtr))
        return 0;
    if (length > (int)sizeof r->reply)
        length = sizeof r->reply;
    char head[64];
    snprintf(head, sizeof head, "> %s", command);
    log_bytes(head, data, length);
    if (strcmp(command, "select") != 0) {
        memcpy(r->reply, data, length);
        r->replyLen = length;
    } else if (!simPort.uidLen) {
        r->replyLen = 0;
    } else if (binary) {
        r->reply[0] = (unsigned char)simPort.uidLen;
        memcpy(r->reply + 1, simPort.uid, simPort.uidLen);
        r->replyLen = simPort.uidLen + 1;
    } else {
        to_hex((char *)r->reply, simPort.uid, simPort.uidLen);
        r->replyLen = 2 * simPort.uidLen;
    }
    log_bytes("<", r->reply, r->replyLen);
    r->pending = 1;
    return 1;
}

/* Writes length bytes and two zeros after them: the double-zero-terminated form the wrappers read. */
void sim_put(void *buffer, const void *bytes, size_t length)
{
    memcpy(buffer, bytes, length);
    ((char *)buffer)[length] = ((char *)buffer)[length + 1] = 0;
}

void sim_get_data(unsigned char *buffer)
{
    sim_put(buffer, simReader.reply, simReader.pending ? simReader.replyLen : 0);
    simReader.pending = 0;
}

/* Text of the open reader; nothing when no reader is open. */
void sim_copy(char *buffer, const char *text)
{
    sim_put(buffer, text, simReader.open ? strlen(text) : 0);
}

void sim_get_debug(char *buffer)
{
    sim_put(buffer, simReader.log, strlen(simReader.log));
    simReader.log[0] = 0;
}

void sim_start_timer(void)
{
    clock_gettime(CLOCK_MONOTONIC, &simReader.timer);
}

/* The time since sim_start_timer, in units of 1/unitsPerSecond, as the bits of a float. */
int sim_timing(double unitsPerSecond)
{
    struct timespec now;
    float elapsed;
    int bits;
    clock_gettime(CLOCK_MONOTONIC, &now);
    elapsed = (float)(((now.tv_sec - simReader.timer.tv_sec) + (now.tv_nsec - simReader.timer.tv_nsec) / 1e9)
                      * unitsPerSecond);
    memcpy(&bits, &elapsed, sizeof bits);
    return bits;
}

int sim_load_firmware(const unsigned char *data, int length)
{
    free(firmware);
    firmware = NULL;
    firmwareLength = firmwareSent = 0;
    simBinFlag = 0;
    if (length <= 0 || !(firmware = malloc(length)))
        return 0;
    memcpy(firmware, data, length);
    return firmwareLength = length;
}

/* Sends one block: 0 while blocks remain, 1 when the image is sent, -1 with no image or reader. */
int sim_update_firmware(void)
{
    if (!firmwareLength || !simReader.open)
        return -1;
    simBinFlag = 1;
    firmwareSent += FIRMWARE_BLOCK;
    if (firmwareSent < firmwareLength)
        return 0;
    firmwareSent = simBinFlag = 0;
    return 1;
}

/* DES (ECB) over the whole blocks of data; the key is 16 hex digits (options 1) or 8 characters. */
static void des(int encrypt, unsigned char options, const char *key, const unsigned char *data, int length,
                unsigned char *output)
{
    DES_cblock block = { 0 };
    DES_key_schedule schedule;
    for (int i = 0; i < 8; i++)
        if (options == 1 ? sscanf(key + 2 * i, "%2hhx", &block[i]) != 1 : !(block[i] = key[i]))
            break;
    DES_set_key_unchecked(&block, &schedule);
    for (int i = 0; i + 8 <= length; i += 8)
        DES_ecb_encrypt((const_DES_cblock *)(data + i), (DES_cblock *)(output + i), &schedule,
                        encrypt ? DES_ENCRYPT : DES_DECRYPT);
}

/* The reader echoes the command byte and the data. */
void sim_desfire(unsigned char command, const char *data, char *output)
{
    output[0] = 0;
    if (simReader.open) {
        output[0] = (char)command;
        strcpy(output + 1, data);
    }
    output[strlen(output) + 1] = 0;
}

/* The exports that CFReader.dll and Reader.Dll share, with one signature. */

void RDR_InitUpdateFirmware(void)
{
    firmwareSent = 0;
    simBinFlag = firmwareLength > 0;
}

intptr_t RDR_DESEncrypt(unsigned char options, const char *key, const unsigned char *data, int length,
                        unsigned char *output)
{
    des(1, options, key, data, length, output);
    return (intptr_t)output;
}

intptr_t RDR_DESDecrypt(unsigned char options, const char *key, const unsigned char *data, int length,
                        unsigned char *output)
{
    des(0, options, key, data, length, output);
    return (intptr_t)output;
}

void RDR_SetDESFireSAMTimeout(unsigned char timeout) { samTimeout = timeout; }
unsigned char RDR_GetDESFireSAMTimeout(void) { return samTimeout; }
void RDR_SetHighBaudrates(unsigned char enable) { highBaudrates = enable; }
unsigned char RDR_GetHighBaudrates(void) { return highBaudrates; }
void RDR_IntToFloat(float *dest, int src) { memcpy(dest, &src, sizeof *dest); }
