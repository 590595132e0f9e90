/* Stand-in, not the real thing: replaces the native CFReader.dll (the reader's Windows driver
 * library) and the reader itself, for 002_QuaroFenMultiIsoCFReader. With sim_reader.c it exports the
 * functions that HID_CFReader_Dll declares, over the simulated reader there. Built into
 * libCFReader.dll.so by stubs.targets. */
#include <stdint.h>
#include <string.h>
#include "sim_reader.h"

#define OKAY 1

unsigned char RDR_OpenSingle(const char *commDevice, unsigned char autodetect, short knownReader,
                             presetSettings *settings)
{
    return sim_open_comm(commDevice, autodetect, settings) && sim_open_reader(simReader.config.stationID)
        ? OKAY : 0;
}

intptr_t RDR_DetectSerialPort(char *buffer) { sim_detect_ports(buffer, 512); return (intptr_t)buffer; }
unsigned char RDR_GetResumeState(void) { return OKAY; }

unsigned char RDR_OpenComm(const char *device, unsigned char autodetect, presetSettings *settings)
{
    return sim_open_comm(device, autodetect, settings) ? OKAY : 0;
}

void RDR_CommExtFunction(int function) { sim_comm_ext(function); }
void RDR_CloseComm(void) { sim_close_comm(); }
void RDR_SleepComm(void) { sim_sleep(); }
char RDR_WakeupComm(void) { return sim_wakeup(); }
void RDR_EmptyCommRcvBuffer(void) { simReader.pending = 0; }
void RDR_AbortContinuousRead(void) { simPort.contRcv = 0; }
void RDR_AbortContinuousReadExt(void) { simPort.contRcv = 0; }
void RDR_SetCommProtocol(unsigned char protocol) { simPort.protocol = protocol; }
unsigned char RDR_GetCommProtocol(void) { return simPort.protocol; }
void RDR_SetCommBaudRate(int bdRate) { sim_set_baud(bdRate); }
int RDR_GetCommBaudRate(void) { return simPort.baudRate; }
void RDR_SetCommContRcv(unsigned char contReceiveMode) { simPort.contRcv = contReceiveMode; }
unsigned char RDR_GetCommContRcv(void) { return simPort.contRcv; }
void RDR_SetCommTimeout(int timeout) { simPort.timeout = timeout; }
int RDR_GetCommTimeout(void) { return simPort.timeout; }

unsigned char RDR_DetectReader(void) { return simPort.open ? OKAY : 0; }
unsigned char RDR_OpenReader(unsigned char id, short knownReader) { return sim_open_reader(id) ? OKAY : 0; }
void RDR_CloseReader(void) { sim_close_reader(); }
void RDR_ResetReader(void) { simReader.pending = 0; }
int RDR_SendCommand(const char *command, const unsigned char *data) { return sim_send(command, data) ? OKAY : 0; }
intptr_t RDR_GetData(unsigned char *buffer) { sim_get_data(buffer); return (intptr_t)buffer; }

intptr_t RDR_SendCommandGetData(const char *command, const unsigned char *data, unsigned char *buffer)
{
    sim_send(command, data);
    return RDR_GetData(buffer);
}

intptr_t RDR_GetDataTimeout(unsigned char *buffer, int timeout) { return RDR_GetData(buffer); }

intptr_t RDR_SendCommandGetDataTimeout(const char *command, const unsigned char *data, unsigned char *buffer,
                                       int timeout)
{
    return RDR_SendCommandGetData(command, data, buffer);
}

void RDR_SetReaderConfig(readerConfig *settings) { simReader.config = *settings; }
readerConfig RDR_GetReaderConfig(void) { return simReader.config; }
intptr_t RDR_GetReaderType(char *buffer) { sim_copy(buffer, SIM_READER_TYPE); return (intptr_t)buffer; }
unsigned char RDR_GetStationID(void) { return simReader.config.stationID; }

unsigned char RDR_IsCommandAvailable(const char *command)
{
    return simReader.open && strcmp(command, "select") == 0;
}

intptr_t RDR_GetDeviceID(char *buffer) { sim_copy(buffer, SIM_DEVICE_ID); return (intptr_t)buffer; }
void RDR_SetBroadcast(unsigned char broadcast) { simReader.broadcast = broadcast; }
unsigned char RDR_GetBroadcast(void) { return simReader.broadcast; }

intptr_t RDR_GetDLLVersionStr(char *buffer)
{
    memcpy(buffer, "CFReader.dll stand-in 1.0\0", sizeof "CFReader.dll stand-in 1.0\0");
    return (intptr_t)buffer;
}

void RDR_SetDebugOutputState(unsigned char state) { simReader.debug = state; }
unsigned char RDR_GetDebugOutputState(void) { return simReader.debug; }
intptr_t RDR_GetDebugOutput(char *buffer) { sim_get_debug(buffer); return (intptr_t)buffer; }
void RDR_StartTimer(void) { sim_start_timer(); }

/* Seconds, as the bits of a float that RDR_IntToFloat turns back. */
int RDR_GetTiming(void) { return sim_timing(1); }


unsigned char RDR_GetBinFlag(void) { return simBinFlag; }
unsigned char RDR_GetBinProtocol(void) { return simReader.open && simReader.config.protocol == 1; }

int RDR_LoadFirmware(const unsigned char *data, int length, const char *password, unsigned char option)
{
    return sim_load_firmware(data, length);
}

/* 0 continue, 255 (-1) finish, 254 (-2) error */
unsigned char RDR_UpdateFirmware(void)
{
    int state = sim_update_firmware();
    return state < 0 ? 254 : state ? 255 : 0;
}

intptr_t RDR_DESFire(unsigned char command, const char *data, char *output)
{
    sim_desfire(command, data, output);
    return (intptr_t)output;
}
