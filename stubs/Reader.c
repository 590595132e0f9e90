/* Stand-in, not the real thing: replaces the native Reader.Dll (the reader's Windows driver library)
 * and the reader itself, for 003_QuaroFenMultiIsoReader and 004_ReaderDllWrapper. With sim_reader.c
 * it exports the functions that their HID_Reader_Dll classes declare, over the simulated reader there.
 * Handles are the addresses of the simulated port and reader; a call with any other handle, or
 * with the handle of a closed port or reader, finds nothing. Built into libReader.Dll.so by
 * stubs.targets. */
#include <stdint.h>
#include <string.h>
#include "sim_reader.h"

#define COMM(h) ((h) == (intptr_t)&simPort && simPort.open)
#define READER(h) ((h) == (intptr_t)&simReader && simReader.open)
#define FAILED 254

/* 1 ok, 0 failed; the handles are written through hComm and hReader where they are not null. */
unsigned char RDR_OpenSingle(intptr_t *hComm, intptr_t *hReader, const char *commDevice, unsigned char autodetect,
                             short knownReader, presetSettings *settings)
{
    int ok = sim_open_comm(commDevice, autodetect, settings) && sim_open_reader(simReader.config.stationID);
    if (hComm)
        *hComm = ok ? (intptr_t)&simPort : 0;
    if (hReader)
        *hReader = ok ? (intptr_t)&simReader : 0;
    return ok;
}

char RDR_DetectSerialPort(char *buffer, int64_t retBuf) { sim_detect_ports(buffer, (long)retBuf); return '1'; }

intptr_t RDR_OpenComm(const char *device, unsigned char autodetect, presetSettings *settings)
{
    return sim_open_comm(device, autodetect, settings) ? (intptr_t)&simPort : 0;
}

void RDR_CommExtFunction(intptr_t hComm, int function) { if (COMM(hComm)) sim_comm_ext(function); }
void RDR_CloseComm(intptr_t hComm) { if (COMM(hComm)) sim_close_comm(); }
void RDR_SleepComm(intptr_t hComm) { if (COMM(hComm)) sim_sleep(); }
char RDR_WakeupComm(intptr_t hComm) { return COMM(hComm) ? sim_wakeup() : '0'; }
void RDR_EmptyCommRcvBuffer(intptr_t hComm) { if (COMM(hComm)) simReader.pending = 0; }
void RDR_AbortContinuousRead(intptr_t hComm) { if (COMM(hComm)) simPort.contRcv = 0; }
void RDR_AbortContinuousReadExt(intptr_t hReader) { if (READER(hReader)) simPort.contRcv = 0; }
void RDR_SetCommProtocol(intptr_t hComm, unsigned char protocol) { if (COMM(hComm)) simPort.protocol = protocol; }
unsigned char RDR_GetCommProtocol(intptr_t hComm) { return COMM(hComm) ? simPort.protocol : 0; }
void RDR_SetCommBaudRate(intptr_t hComm, int bdRate) { if (COMM(hComm)) sim_set_baud(bdRate); }
int RDR_GetCommBaudRate(intptr_t hComm) { return COMM(hComm) ? simPort.baudRate : 0; }
void RDR_SetCommContRcv(intptr_t hComm, unsigned char mode) { if (COMM(hComm)) simPort.contRcv = mode; }
unsigned char RDR_GetCommContRcv(intptr_t hComm) { return COMM(hComm) ? simPort.contRcv : 0; }
void RDR_SetCommTimeout(intptr_t hComm, int timeout) { if (COMM(hComm)) simPort.timeout = timeout; }
int RDR_GetCommTimeout(intptr_t hComm) { return COMM(hComm) ? simPort.timeout : 0; }

/* 0 and the device ID[16] with the firmware version[12] when a reader answers on the port. */
unsigned char RDR_DetectReader(intptr_t hComm, char *buffer)
{
    const char *found = COMM(hComm) ? SIM_DEVICE_ID SIM_FIRMWARE_VERSION : "";
    sim_put(buffer, found, strlen(found));
    return !COMM(hComm);
}

intptr_t RDR_OpenReader(intptr_t hComm, unsigned char id, short knownReader)
{
    return COMM(hComm) && sim_open_reader(id) ? (intptr_t)&simReader : 0;
}

void RDR_CloseReader(intptr_t hReader) { if (READER(hReader)) sim_close_reader(); }
void RDR_ResetReader(intptr_t hReader) { if (READER(hReader)) simReader.pending = 0; }

/* 0 success, 1 failed */
int RDR_SendCommand(intptr_t hReader, const char *command, const unsigned char *data)
{
    return !(READER(hReader) && sim_send(command, data));
}

intptr_t RDR_GetData(intptr_t hReader, unsigned char *buffer)
{
    if (READER(hReader))
        sim_get_data(buffer);
    else
        sim_put(buffer, "", 0);
    return (intptr_t)buffer;
}

intptr_t RDR_SendCommandGetData(intptr_t hReader, const char *command, const unsigned char *data,
                                unsigned char *buffer)
{
    RDR_SendCommand(hReader, command, data);
    return RDR_GetData(hReader, buffer);
}

intptr_t RDR_GetDataTimeout(intptr_t hReader, unsigned char *buffer, int timeout) { return RDR_GetData(hReader, buffer); }

intptr_t RDR_SendCommandGetDataTimeout(intptr_t hReader, const char *command, const unsigned char *data,
                                       unsigned char *buffer, int timeout)
{
    return RDR_SendCommandGetData(hReader, command, data, buffer);
}

void RDR_SetReaderConfig(intptr_t hReader, readerConfig *settings) { if (READER(hReader)) simReader.config = *settings; }

readerConfig RDR_GetReaderConfig(intptr_t hReader)
{
    readerConfig none = { 0 };
    return READER(hReader) ? simReader.config : none;
}

intptr_t RDR_GetReaderType(intptr_t hReader, char *buffer)
{
    sim_copy(buffer, READER(hReader) ? SIM_READER_TYPE : "");
    return (intptr_t)buffer;
}

unsigned char RDR_GetStationID(intptr_t hReader) { return READER(hReader) ? simReader.config.stationID : 0; }

/* 1 available, 2 not available, 0 no reader */
unsigned char RDR_IsCommandAvailable(intptr_t hReader, const char *command)
{
    return READER(hReader) ? (strcmp(command, "select") == 0 ? 1 : 2) : 0;
}

intptr_t RDR_GetDeviceID(intptr_t hReader, char *buffer)
{
    sim_copy(buffer, READER(hReader) ? SIM_DEVICE_ID : "");
    return (intptr_t)buffer;
}

void RDR_SetBroadcast(intptr_t hReader, unsigned char broadcast) { if (READER(hReader)) simReader.broadcast = broadcast; }
unsigned char RDR_GetBroadcast(intptr_t hReader) { return READER(hReader) ? simReader.broadcast : 0; }

intptr_t RDR_GetDLLVersionStr(char *buffer)
{
    memcpy(buffer, "Reader.Dll stand-in 1.0\0", sizeof "Reader.Dll stand-in 1.0\0");
    return (intptr_t)buffer;
}

void RDR_SetDebugOutputState(intptr_t hReader, unsigned char state) { if (READER(hReader)) simReader.debug = state; }
unsigned char RDR_GetDebugOutputState(intptr_t hReader) { return READER(hReader) ? simReader.debug : 0; }

intptr_t RDR_GetDebugOutput(intptr_t hReader, char *buffer)
{
    if (READER(hReader))
        sim_get_debug(buffer);
    else
        sim_put(buffer, "", 0);
    return (intptr_t)buffer;
}

void RDR_StartTimer(intptr_t hReader) { if (READER(hReader)) sim_start_timer(); }

/* Milliseconds, as the bits of a float that RDR_IntToFloat turns back. */
int RDR_GetTiming(intptr_t hReader) { return READER(hReader) ? sim_timing(1000) : 0; }

unsigned char RDR_GetBinFlag(intptr_t hReader) { return READER(hReader) && simBinFlag; }
unsigned char RDR_GetBinProtocol(intptr_t hReader) { return READER(hReader) && simReader.config.protocol == 1; }

int RDR_LoadFirmware(intptr_t hReader, const unsigned char *data, int length, const char *password, unsigned char option)
{
    return READER(hReader) ? sim_load_firmware(data, length) : 0;
}

/* 0 continue, 1 finish, 254 error */
unsigned char RDR_UpdateFirmware(intptr_t hReader)
{
    int state = READER(hReader) ? sim_update_firmware() : -1;
    return state < 0 ? FAILED : state;
}

intptr_t RDR_DESFire(intptr_t hReader, unsigned char command, const char *data, char *output)
{
    if (READER(hReader))
        sim_desfire(command, data, output);
    else
        sim_put(output, "", 0);
    return (intptr_t)output;
}
