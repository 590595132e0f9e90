/* Stand-in, not the real thing: the one simulated serial card reader that both stand-ins of the
 * native driver libraries (CFReader.c for CFReader.dll, Reader.c for Reader.Dll) are built from.
 * Neither the Windows drivers nor the reader can be had here. */
#ifndef SIM_READER_H
#define SIM_READER_H

#include <stddef.h>
#include <time.h>

/* Layouts of the wrappers' presetSettings and readerConfig structs. */
typedef struct { int baudRate; int protocol; } presetSettings;
typedef struct { int baudRate; unsigned char protocol; unsigned char stationID; } readerConfig;

/* The one port that has a reader: "SIMULATION", or "SIMULATION:<hex>" with a card of that UID. */
typedef struct {
    int open, baudRate, timeout, rts, dtr, uidLen;
    unsigned char protocol, contRcv, uid[32];
} SimPort;

typedef struct {
    int open, pending, replyLen;
    unsigned char broadcast, debug;
    readerConfig config;            /* the reader's own baud rate, its protocol and station ID */
    unsigned char reply[512];
    char log[1024];
    struct timespec timer;
} SimReader;

extern SimPort simPort;
extern SimReader simReader;
extern unsigned char simBinFlag;

#define SIM_READER_TYPE "SIMULATION NO-1"
#define SIM_DEVICE_ID "SIMULATION-00001"
#define SIM_FIRMWARE_VERSION "FW 1.00.0000"

int sim_open_comm(const char *device, unsigned char autodetect, const presetSettings *settings);
int sim_open_reader(unsigned char id);
void sim_close_reader(void);
void sim_close_comm(void);
void sim_detect_ports(char *buffer, long size);
void sim_set_baud(int rate);
void sim_comm_ext(int function);
void sim_sleep(void);
char sim_wakeup(void);
int sim_send(const char *command, const unsigned char *data);
void sim_put(void *buffer, const void *bytes, size_t length);
void sim_get_data(unsigned char *buffer);
void sim_copy(char *buffer, const char *text);
void sim_get_debug(char *buffer);
void sim_start_timer(void);
int sim_timing(double unitsPerSecond);
int sim_load_firmware(const unsigned char *data, int length);
int sim_update_firmware(void);
void sim_desfire(unsigned char command, const char *data, char *output);

#endif
