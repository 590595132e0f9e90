using System;

namespace QuaroFen.MultiIso.CFReader
{
    /// <summary>
    /// Prototype of HID_CFReader.dll library
    /// </summary>
    public class HID_CFReader
    {
        /// <summary>
        /// These RTS and DTR codes are public instance fields, not constants. Each HID_CFReader
        /// instance holds its own copy, and callers can overwrite them.
        /// </summary>
        public byte CLRRTS = 4;
        public byte SETRTS = 3;
        public byte CLRDTR = 6;
        public byte SETDTR = 5;
        /// <summary>
        /// Preset settings for serial communication
        /// </summary>
        public struct presetSettings
        {
            /// <summary>
            /// Int baudRate
            /// </summary>
            public int baudRate;
            /// <summary>
            /// Int protocol
            /// </summary>
            public int protocol;
        }

        /// <summary>
        /// Reader configuration settings for serial communication
        /// </summary>
        public struct readerConfig
        {
            /// <summary>
            /// The Communication speed. Valid options are: MIN_BAUD_RATE=9600, MED_BAUD_RATE=38400, MAX_BAUD_RATE=115200
            /// </summary>
            public int baudRate;
            /// <summary>
            /// The Communication protocol. Valid options are: _COM_PROT_NONE (0x00), COM1_PROT_RS232 (0x00), COM1_PROT_TWO_WIRE (0x01), COM1_PROT_USB_OTG (0x02), COM2_PROT_RS232_MODBUS (0x00), COM2_PROT_RS485_MODBUS (0x01), COM2_PROT_RS232_TRANSPARENT (0x02), COM2_PROT_RS485_TRANSPARENT (0x03), COM2_PROT_RS485_WIEGAND (0x04), COM2_PROT_USB_HID (0x05), COM_PROT_IMMEDIATE (0x00), COM_PROT_FRAWXN (0x01), COM_PROT_ICODE1 (0x02), COM_PROT_FFACD_TWO_WIRE (0x03)
            /// </summary>
            public byte protocol;
            /// <summary>
            /// The StationID. Valid options are from 32 to 126 for RS485, 0-255 for RS232
            /// </summary>
            public byte stationID;
        }

        /// <summary>
        /// This function initializes the DLL using the values defined in the presetSettings structure. A physical reader is detected and initialized according to the communication settings provided in the given structure.
        /// The information regarding the active reader and the active communication parameter are updated accordingly. This function must be called before calling any other functions from the CF Reader DLL.
        /// </summary>
        /// <returns>(Byte) OKAY: Operation successful; CONNECTION: Connection attempt or communication with unit failed; NODATA: No data received;</returns>
        /// <param name="commDevice">(String) port name "COMxx", "USB_HID_COMx" (where x is number of serial port), "AUTO"</param>
        /// <param name="autodetect">(Byte) 0: disabled; non-zero: enabled</param>
        /// <param name="knownReader">(Integer) Mandatory if autodetect is off; if on, this should be GENERIC_PROX_READER</param>
        /// <param name="settings">(presetSettings) Preset communication settings</param>
        public byte RDR_OpenSingle(string commDevice, byte autodetect, short knownReader, HID_Reader.presetSettings settings)
        {
            Byte[] strByte = new Byte[15];
            strByte[0] = 0;

            strByte = HID_CFReader_Dll.StringToByte(commDevice);

            // settings reaches this method as a copy because presetSettings is a struct. Any
            // change the driver makes through ref therefore stays inside this method and never
            // reaches the caller.
            return HID_CFReader_Dll.RDR_OpenSingle(strByte, autodetect, knownReader, ref settings);
        }

        /// <summary>
        /// This function scans all the available serial ports for the presence of an RFID reader. It then returns the port name for the first found reader.
        /// </summary>
        /// <param name="buffer">(StringBuilder, char[512]) receives the name of the port with the connected reader.</param>
        public void RDR_DetectSerialPort(ref string buffer)
        {
            Byte[] strByte = new Byte[514];
            strByte[0] = 0;
            
            // The driver fills this caller-owned 514-byte buffer in place. The zero in the first
            // byte makes it an empty zero-terminated string before the call.
            HID_CFReader_Dll.RDR_DetectSerialPort(strByte);
            // buffer is replaced on every call, even when no reader was found and the driver wrote
            // nothing.
            buffer = HID_CFReader_Dll.ByteToString(strByte);
        }

        /// <summary>
        /// This function returns the Resume state of the driver. It must be checked when the driver is uninitialized after Sleep/Resume mode or when the DLL is loaded to memory.
        /// </summary>
        /// <returns>(Byte) OKAY: No suspension detected; CONNECTION: Suspension occurred and Reconnection to previous reader(s) was successful; SUSPENSION: : Suspension occurred and Reconnection to previous reader(s) failed</returns>
        public byte RDR_GetResumeState()
        {
            return HID_CFReader_Dll.RDR_GetResumeState();
        }

        /// <summary>
        /// This function initializes the DLL using the values defined in the presetSettings structure. A physical reader is detected and initialized according to the communication settings provided in the given structure.
        /// The information regarding the active reader and the active communication parameter are updated accordingly. This function must be called before calling any other functions from the CF Reader DLL.
        /// </summary>
        /// <returns>(Byte) OKAY: Operation successful; CONNECTION: Connection attempt or communication with unit failed; NODATA: No data received;</returns>
        /// <param name="device">(String) port name "COMxx", "USB_HID_COMx" (where x is number of serial port), "AUTO"</param>
        /// <param name="autodetect">(Byte) 0: disabled; non-zero: enabled</param>
        /// <param name="settings">(presetSettings) Preset communication settings</param>
        public byte RDR_OpenComm(string device, byte autodetect, HID_Reader.presetSettings settings)
        {
            Byte[] strByte = new Byte[15];
            strByte[0] = 0;

            strByte = HID_CFReader_Dll.StringToByte(device);

            // The same struct-copy rule applies here: driver updates to settings are not seen by
            // the caller.
            return HID_CFReader_Dll.RDR_OpenComm(strByte, autodetect, ref settings);
        }

        /// <summary>
        /// This function closes the communication channel established in the RDR_OpenComm() or RDR_OpenSingle() function. all opened readers are also closed.
        /// </summary>
        public void RDR_CloseComm()
        {
            // All open readers are closed here as well, not just the communication channel.
            HID_CFReader_Dll.RDR_CloseComm();
        }

        /// <summary>
        /// This function executes extended functions that modify an open COM port, which was done by RDR_OpenComm.
        /// </summary>
        /// <param name="function">(Integer) Function is the action the function carries out. There are currently 4 actions that can be used.</param>
        public void RDR_CommExtFunction(int function)
        {
            // function selects one of the driver's port actions and is passed through unchecked.
            // The port must already be open through RDR_OpenComm.
            HID_CFReader_Dll.RDR_CommExtFunction(function);
        }

        /// <summary>
        /// This function tells all readers that a sleep command is issued.
        /// </summary>
        public void RDR_SleepComm()
        {
            HID_CFReader_Dll.RDR_SleepComm();
        }

        /// <summary>
        /// This function is useful for asynchronous mode to detect presence of card.
        /// </summary>
        /// <returns>(Character) REPLY_B: Normal return for awaking a sleeping reader; TIMEOUT: No data received;</returns>
        public char RDR_WakeupComm()
        {
            // The reply is a single character, not a status byte. Compare it with the reply codes
            // rather than with the OKAY and CONNECTION values.
            return HID_CFReader_Dll.RDR_WakeupComm();
        }

        /// <summary>
        /// This function empties the receiver buffer of the reader being used prior to sending any commands to the reader.
        /// </summary>
        public void RDR_EmptyCommRcvBuffer()
        {
            HID_CFReader_Dll.RDR_EmptyCommRcvBuffer();
        }

        /// <summary>
        /// This function is an emergency abort function, which terminates a continuous read operation by clearing the continuous receive mode setting.
        /// </summary>
        public void RDR_AbortContinuousRead()
        {
            HID_CFReader_Dll.RDR_AbortContinuousRead();
        }

        /// <summary>
        /// This function is an emergency abort function, which terminates a continuous read operation by clearing the continuous retrieve mode setting.
        /// </summary>
        public void RDR_AbortContinuousReadExt()
        {
            HID_CFReader_Dll.RDR_AbortContinuousReadExt();
        }

        /// <summary>
        /// This function sets the communication protocol.
        /// </summary>
        /// <param name="protocol">(Byte) Valid options are CMD_IMMEDIATE, CMD_FRAWXN, REPLY_FRAWXN, FRAWXN2, ICODE_G1, REPLY_IMMEDIATE </param>
        public void RDR_SetCommProtocol(byte protocol)
        {
            HID_CFReader_Dll.RDR_SetCommProtocol(protocol);
        }

        /// <summary>
        /// This function retrieves the currently used RDR_COMM communication protocol.
        /// </summary>
        /// <returns>(Byte) Currently used protocol. This can be CMD_FRAWXN, CMD_IMMEDIATE, ICODE_G1</returns>
        public byte RDR_GetCommProtocol()
        {
            return HID_CFReader_Dll.RDR_GetCommProtocol();
        }

        /// <summary>
        /// This function sets the communication speed (baud rate) of the reader.
        /// </summary>
        /// <param name="bdRate">(Integer) Baud rate to be used. Valid options are 9600, 38400 and 115200</param>
        public void RDR_SetCommBaudRate(int bdRate)
        {
            HID_CFReader_Dll.RDR_SetCommBaudRate(bdRate);
        }

        /// <summary>
        /// This function retrieves the currently used communication speed (baud rate) of the reader.
        /// </summary>
        /// <returns>(Integer) BaudRate in bps.</returns>
        public int RDR_GetCommBaudRate()
        {
            return HID_CFReader_Dll.RDR_GetCommBaudRate();
        }

        /// <summary>
        /// This function sets the continuous receive mode on the reader. When the continuous receive mode is set ON, the system will collect the data from the reader and store them in a buffer.
        /// </summary>
        /// <param name="contReceiveMode">(Byte) ON or OFF.</param>
        public void RDR_SetCommContRcv(byte contReceiveMode)
        {
            // While this mode is on, the driver buffers reader data itself.
            // RDR_AbortContinuousRead clears the mode if a read has to be stopped.
            HID_CFReader_Dll.RDR_SetCommContRcv(contReceiveMode);
        }

        /// <summary>
        /// This function retrieves the currently used continuous receive mode setting from the driver.
        /// </summary>
        /// <returns>(Byte) When continuous receive mode is set, the driver will collect the data from the reader and store them in a buffer.</returns>
        public byte RDR_GetCommContRcv()
        {
            return HID_CFReader_Dll.RDR_GetCommContRcv();
        }

        /// <summary>
        /// This function sets the communication timeout to be used by the driver while waiting for data from the reader and while retrieving data from the reader when in Continuous Receive mode.
        /// </summary>
        /// <param name="timeout">(Integer) time in ms. Valid options are: 1 - 65535</param>
        public void RDR_SetCommTimeout(int timeout)
        {
            // The timeout is in milliseconds, and values from 1 to 65535 are documented. It also
            // governs retrieval while continuous receive mode is on.
            HID_CFReader_Dll.RDR_SetCommTimeout(timeout);
        }

        /// <summary>
        /// This function retrieves the currently used communication timeout setting from the driver.
        /// </summary>
        /// <returns>(Integer) time in ms.</returns>
        public int RDR_GetCommTimeout()
        {
            return HID_CFReader_Dll.RDR_GetCommTimeout();
        }

        /// <summary>
        /// This function detects the currently connected reader according to the RDR_COMM communication settings and retrieves the reader type code.
        /// </summary>
        /// <returns>(Byte) Status code.</returns>
        public byte RDR_DetectReader()
        {
            return HID_CFReader_Dll.RDR_DetectReader();
        }

        /// <summary>
        /// This function opens a reader.After initializing the communication interface, the device ID is returned.
        /// </summary>
        /// <returns>(Byte) Status code.</returns>
        /// <param name="id">(Byte) StationID. Valid options are: 32 to 126 in RS485 mode, 0-255 in RS232 mode</param>
        /// <param name="knownReader">(Integer) Reader type code</param>
        public byte RDR_OpenReader(byte id, short knownReader)
        {
            // In RS485 mode the station ID must be between 32 and 126. In RS232 mode any byte
            // value from 0 to 255 is accepted.
            return HID_CFReader_Dll.RDR_OpenReader(id, knownReader);
        }

        /// <summary>
        /// This function closes an active reader.
        /// </summary>
        public void RDR_CloseReader()
        {
            HID_CFReader_Dll.RDR_CloseReader();
        }

        /// <summary>
        /// This function executes a hardware reset of the connected reader.
        /// </summary>
        public void RDR_ResetReader()
        {
            HID_CFReader_Dll.RDR_ResetReader();
        }

        /// <summary>
        /// This function sends a command to the reader.
        /// </summary>
        /// <param name="command">(String) 2-byte command string. Valid options are CMD_AUTHENTICATE, CMD_BEEP, CMD_CF_SEARCH, CMD_DES_AUTHENTICATE, CMD_DES_ENCRYPT, CMD_DES_FIRE_AUTHENTICATE, CMD_DES_FIRE_COMMAND, CMD_DES_SAM_TIMEOUT, CMD_DES_DECRYPT, CMD_PEEK, CMD_POKE, CMD_READ, CMD_READ_BINARY, CMD_RESET, CMD_SELECT, CMD_SELECT_BINARY, CMD_SET_KEY, CMD_SYSTEM_STATUS, CMD_UPDATE_FIRMWARE, SAM_AUTHENTICATE, SAM_AUTHENTICATE_APP, SAM_CHECK_KEY, SAM_CREATE_RANDOM, SAM_GEN_DES_KEY, SAM_READ_BINARY</param>
        /// <param name="data">(String) data to be sent. Can be set to NULL if no data is required.</param>
        public void RDR_SendCommand(string command, string data)
        {
            Byte[] strByteBuf = new Byte[514];
            Byte[] strByteData = new Byte[514];
            strByteBuf[0] = 0;
            strByteData[0] = 0;

            strByteBuf = HID_CFReader_Dll.StringToByte(command);
            strByteData = HID_CFReader_Dll.StringToByte(data ?? "");

            HID_CFReader_Dll.RDR_SendCommand(strByteBuf, strByteData);
        }

        /// <summary>
        /// This function requests a reply from the reader after a previous command.
        /// </summary>
        /// <param name="buffer">(StringBuilder, char[512]) Buffer for read data. Can be set to NULL if no data.</param>
        public void RDR_GetData(ref string buffer)
        {
            Byte[] strByteBuf = new Byte[514];
            strByteBuf[0] = 0;
            
            // The reply is written into the 514-byte buffer. The first byte is set to zero
            // beforehand, so the buffer starts out as an empty string if nothing arrives.
            HID_CFReader_Dll.RDR_GetData(strByteBuf);

            buffer = HID_CFReader_Dll.ByteToString(strByteBuf);
        }

        /// <summary>
        /// This function combines a command with a reply in a single function call. If the reply doesn't reach within the specified timeout, an error code is returned.
        /// </summary>
        /// <param name="command">(String) 2-byte command string. Valid options are CMD_AUTHENTICATE, CMD_BEEP, CMD_CF_SEARCH, CMD_DES_AUTHENTICATE, CMD_DES_ENCRYPT, CMD_DES_FIRE_AUTHENTICATE, CMD_DES_FIRE_COMMAND, CMD_DES_SAM_TIMEOUT, CMD_DES_DECRYPT, CMD_PEEK, CMD_POKE, CMD_READ, CMD_READ_BINARY, CMD_RESET, CMD_SELECT, CMD_SELECT_BINARY, CMD_SET_KEY, CMD_SYSTEM_STATUS, CMD_UPDATE_FIRMWARE, SAM_AUTHENTICATE, SAM_AUTHENTICATE_APP, SAM_CHECK_KEY, SAM_CREATE_RANDOM, SAM_GEN_DES_KEY, SAM_READ_BINARY</param>
        /// <param name="data">(String) data to be sent. Can be set to NULL if no data is required.</param>
        /// <param name="buffer">(StringBuilder, char[512]) Buffer for read data. Can be set to NULL if no data.</param>
        public void RDR_SendCommandGetData(string command, string data, ref string buffer)
        {
            Byte[] strByteCmd = new Byte[514];
            Byte[] strByteData = new Byte[514];
            Byte[] strByteBuf = new Byte[514];
            strByteCmd[0] = 0;
            strByteData[0] = 0;
            strByteBuf[0] = 0;

            strByteCmd = HID_CFReader_Dll.StringToByte(command);
            strByteData = HID_CFReader_Dll.StringToByte(data ?? "");

            // One native call sends the command and fills strByteBuf with the reply. That is why
            // the reply buffer is allocated before the call and converted only afterwards.
            HID_CFReader_Dll.RDR_SendCommandGetData(strByteCmd, strByteData, strByteBuf);

            buffer = HID_CFReader_Dll.ByteToString(strByteBuf);
        }

        /// <summary>
        /// This function is the same as RDR_GetData(), except you can specify a timeout.
        /// </summary>
        /// <param name="buffer">(StringBuilder, char[512]) Buffer for read data. Can be set to NULL if no data.</param>
        /// <param name="timeout">(Integer) time out in ms. Valid options are: 1 - 65535</param>
        public void RDR_GetDataTimeout(ref string buffer, int timeout)
        {
            Byte[] strByte = new Byte[514];
            strByte[0] = 0;
            
            // The driver fills the buffer in place and gives up after timeout milliseconds. On a
            // timeout the buffer keeps whatever it held, which is at least the zero in byte 0.
            HID_CFReader_Dll.RDR_GetDataTimeout(strByte, timeout);

            buffer = HID_CFReader_Dll.ByteToString(strByte);
        }
        
        /// <summary>
        /// This function is the same as RDR_SendCommandGetData(), except you can specify a timeout.
        /// </summary>
        /// <param name="command">(String) 2-byte command string.</param>
        /// <param name="data">(String) data to be sent. Can be set to NULL if no data is required.</param>
        /// <param name="buffer">(StringBuilder, char[512]) Buffer for read data. Can be set to NULL if no data.</param>
        /// <param name="timeout">(Integer) time out in ms. Valid options are: 1 - 65535</param>
        public void RDR_SendCommandGetDataTimeout(string command, string data, ref string buffer, int timeout)
        {
            Byte[] strByteCmd = new Byte[514];
            Byte[] strByteData = new Byte[514];
            Byte[] strByteBuf = new Byte[514];
            strByteCmd[0] = 0;
            strByteData[0] = 0;
            strByteBuf[0] = 0;

            strByteCmd = HID_CFReader_Dll.StringToByte(command);
            strByteData = HID_CFReader_Dll.StringToByte(data ?? "");

            // This works like RDR_SendCommandGetData, but the driver waits at most timeout
            // milliseconds for the reply. The documented range is 1 to 65535.
            HID_CFReader_Dll.RDR_SendCommandGetDataTimeout(strByteCmd, strByteData, strByteBuf, timeout);

            buffer = HID_CFReader_Dll.ByteToString(strByteBuf);
        }

        /// <summary>
        /// This function configures a reader to communicate with the system via a serial port using the RDR_COMM communication settings.
        /// </summary>
        /// <param name="settings">(readerConfig) Reader settings</param>
        public void RDR_SetReaderConfig(ref HID_Reader.readerConfig settings)
        {
            // Here the caller's own readerConfig is passed by ref all the way through, so any
            // value the driver writes back lands in the caller's variable.
            HID_CFReader_Dll.RDR_SetReaderConfig(ref settings);
        }

        /// <summary>
        /// This function retrieves the current reader configuration
        /// </summary>
        /// <returns>(readerConfig) Communication settings</returns>
        public HID_Reader.readerConfig RDR_GetReaderConfig()
        {
            // The configuration comes back as a struct copy. Editing it changes nothing in the
            // driver until it is passed back through RDR_SetReaderConfig.
            return HID_CFReader_Dll.RDR_GetReaderConfig();
        }

        /// <summary>
        /// This function returns the reader name in a string format.
        /// </summary>
        /// <param name="buffer">(StringBuilder, char[100]) complete name </param>
        public void RDR_GetReaderType(ref string buffer)
        {
            Byte[] strByte = new Byte[100];
            strByte[0] = 0;

            // The reader name has to fit in 100 bytes including its terminator, because the driver
            // writes directly into this array.
            HID_CFReader_Dll.RDR_GetReaderType(strByte);
            buffer = HID_CFReader_Dll.ByteToString(strByte);
        }

        /// <summary>
        /// This function reads the reader station ID
        /// </summary>
        /// <returns>(Byte) Current stationID.</returns>
        public byte RDR_GetStationID()
        {
            return HID_CFReader_Dll.RDR_GetStationID();
        }

        /// <summary>
        /// This function checks if a certain command is available for the reader/reader combination being used.
        /// </summary>
        /// <returns>(Byte) 0x00 (Not available) or 0x01 (available)</returns>
        /// <param name="command">(String) command to check for</param>
        public byte RDR_IsCommandAvailable(string command)
        {
            Byte[] strByte = new Byte[514];
            strByte[0] = 0;

            strByte = HID_CFReader_Dll.StringToByte(command);

            // The command name is converted to bytes before the check. The result is 0x01 if the
            // command is available and 0x00 if it is not.
            return HID_CFReader_Dll.RDR_IsCommandAvailable(strByte);
        }

        /// <summary>
        /// This function retrieves the current deviceID being used.
        /// </summary>
        /// <param name="buffer">(StringBuilder, char[22]) Device ID</param>
        public void RDR_GetDeviceID(ref string buffer)
        {
            Byte[] strByte = new Byte[22];
            strByte[0] = 0;

            // The device ID is written into a 22-byte array, the size of the documented char[22].
            HID_CFReader_Dll.RDR_GetDeviceID(strByte);
            buffer = HID_CFReader_Dll.ByteToString(strByte);
        }

        /// <summary>
        /// This function is used to turn broadcast mode on/off.
        /// </summary>
        /// <param name="broadcast">(Byte) 1 On, 0 Off</param>
        public void RDR_SetBroadcast(byte broadcast)
        {
            HID_CFReader_Dll.RDR_SetBroadcast(broadcast);
        }

        /// <summary>
        /// This function is used to retrieve the broadcast mode.
        /// </summary>
        /// <returns>(Byte) 1 On, 0 Off</returns>
        public byte RDR_GetBroadcast()
        {
            return HID_CFReader_Dll.RDR_GetBroadcast();
        }

        /// <summary>
        /// This function returns the version string of the DLL.
        /// </summary>
        /// <param name="buffer">(StringBuilder, char[50]) Version string</param>
        public void RDR_GetDLLVersionStr(ref string buffer)
        {
            Byte[] strByte = new Byte[100];
            strByte[0] = 0;

            // The version string gets a 100-byte array, which leaves room beyond the 50 characters
            // documented for it.
            HID_CFReader_Dll.RDR_GetDLLVersionStr(strByte);
            buffer = HID_CFReader_Dll.ByteToString(strByte);
        }
        
        /// <summary>
        /// This function opens the debug output window on the display of the system, which shows every byte send to and received from the reader.
        /// </summary>
        /// <param name="state">(Byte) 1 opens Window, 0 closes Window</param>
        public void RDR_SetDebugOutputState(byte state)
        {
            HID_CFReader_Dll.RDR_SetDebugOutputState(state);
        }

        /// <summary>
        /// This function informs about the status of debug output.
        /// </summary>
        /// <returns>(Byte) 0: disabled; 1: enabled</returns>
        public byte RDR_GetDebugOutputState()
        {
            return HID_CFReader_Dll.RDR_GetDebugOutputState();
        }
        
        /// <summary>
        /// This function returns the output of debug information while serial communication was running through the reader.
        /// </summary>
        /// <param name="buffer">(StringBuilder, char[1023]) Data.</param>
        public void RDR_GetDebugOutput(ref string buffer)
        {
            // Debug output can be long, so this array is 2048 bytes. The driver writes into it
            // directly and the result is converted afterwards.
            Byte[] strByte = new Byte[2048];
            strByte[0] = 0;
            
            HID_CFReader_Dll.RDR_GetDebugOutput(strByte);
            buffer = HID_CFReader_Dll.ByteToString(strByte);
        }
        
        /// <summary>
        /// This function starts a timer. This timer will run valid. It is no stoppwatch function. The DLL needs this timer to execute several timeconsuming functions to the reader.
        /// </summary>
        public void RDR_StartTimer()
        {
            HID_CFReader_Dll.RDR_StartTimer();
        }

        /// <summary>
        /// This function returns the time between the last time function RDR_startTimer() was called.
        /// </summary>
        /// <returns>(Float) time in seconds</returns>
        public float RDR_GetTiming()
        {
            float timer = 0.0f;
            // This value only means something after RDR_StartTimer has been called. It is the raw
            // form that the next call turns into seconds.
            int temp = HID_CFReader_Dll.RDR_GetTiming();
            // The driver converts the tick value, not a C# cast. timer starts at 0.0f, so a call
            // that never writes it returns zero seconds.
            HID_CFReader_Dll.RDR_IntToFloat(ref timer, temp);

            return timer;
        }
        
        /// <summary>
        /// This function returns if the DLL sends a binary command to the firmware.
        /// </summary>
        /// <returns>(Byte) 0: live mode; 1: binary mode</returns>
        public byte RDR_GetBinFlag()
        {
            return HID_CFReader_Dll.RDR_GetBinFlag();
        }

        /// <summary>
        /// This function returns the communication protocol of the adapter.
        /// </summary>
        /// <returns>(Byte) 0: unknown, 1: binary, 2: ascii</returns>
        public byte RDR_GetBinProtocol()
        {
            return HID_CFReader_Dll.RDR_GetBinProtocol();
        }

        /// <summary>
        /// This function loads a firmware image file in binary format which is used to update the connected reader.
        /// </summary>
        /// <returns>(Integer) file length. 0 Length if data is not a valid binary firmware file </returns>
        /// <param name="data">(String) Firmware image file in binary format.</param>
        /// <param name="length">(Integer) length of data</param>
        /// <param name="password">(String) Password for firmware update</param>
        /// <param name="option">(Byte) 01 calibration data will be overwritten, 02 calibrration data will not be overwritten</param>
        public int RDR_LoadFirmware(string data, int length, string password, byte option)
        {
            // length sets the size of this array and index 0 is written straight after. So length
            // must be at least 1: zero throws IndexOutOfRangeException and a negative value throws
            // OverflowException.
            Byte[] strByteData = new Byte[length];
            // The password array is sized for 16 bytes, but it is replaced by the converted
            // password string on the following lines.
            Byte[] strBytePass = new Byte[16];
            strByteData[0] = 0;
            strBytePass[0] = 0;

            strByteData = HID_CFReader_Dll.StringToByte(data);
            strBytePass = HID_CFReader_Dll.StringToByte(password);

            // length is passed separately from the byte array. The driver relies on it rather than
            // on the array's own length, so it should match the firmware data.
            return HID_CFReader_Dll.RDR_LoadFirmware(strByteData, length, strBytePass, option);
        }

        /// <summary>
        /// This function calls reader respectively system specific part. Firmware image must already be loaded with RDR_LoadFirmware(...) function.
        /// </summary>
        public void RDR_InitUpdateFirmware()
        {
            // RDR_LoadFirmware must succeed first, because this step works on the image that was
            // already loaded.
            HID_CFReader_Dll.RDR_InitUpdateFirmware();
        }

        /// <summary>
        /// This function sends a firmware image block by block to the connected reader. The actual block which is sent is indicated by a counter which is incremented after the active block was sent. 
        /// </summary>
        /// <returns>(Byte) indicates the upload and update process: -2: Error; -1: Finish; 0: Continue; 1: Reader is trying to reconnect; 2 Close up sucessfully</returns>
        public byte RDR_UpdateFirmware()
        {
            // The return type is an unsigned byte, so if the driver's -1 (finish) and -2 (error)
            // come back in this byte they read as 255 and 254. Test for those values, not for
            // negatives.
            return HID_CFReader_Dll.RDR_UpdateFirmware();
        }
        /// <summary>
        /// This function encrypts the corresponding plain text with the given key.
        /// </summary>
        /// <param name="options">(Byte) 01: Key is in hexa, 02: Key is in ASCII</param>
        /// <param name="key">(String) DES key for encryption</param>
        /// <param name="data">(String) plain data set</param>
        /// <param name="length">(Integer) Length of the data</param>
        /// <param name="output">(String) encrypted data</param>
        public void RDR_DESEncrypt(byte options, string key, string data, int length, ref string output)
        {
            Byte[] strByteKey = new Byte[16];
            // The plain data array and the output array both take exactly length bytes, and index
            // 0 of each is written. So length must be at least 1, and whatever the driver writes
            // must fit in length bytes.
            Byte[] strByteData = new Byte[length];
            Byte[] strByteOutput = new Byte[length];
            strByteKey[0] = 0;
            strByteData[0] = 0;
            strByteOutput[0] = 0;

            strByteKey = HID_CFReader_Dll.StringToByte(key);
            strByteData = HID_CFReader_Dll.StringToByte(data);

            // The driver writes the result into strByteOutput, which this method sized. The
            // caller's output string only changes after the call returns.
            HID_CFReader_Dll.RDR_DESEncrypt(options, strByteKey, strByteData, length, strByteOutput);
            output = new String(Array.ConvertAll(strByteOutput, Convert.ToChar));
        }
        
        /// <summary>
        /// This function decrypts the corresponding encrypted text with the given key.
        /// </summary>
        /// <param name="options">(Byte) 01: Key is in hexa, 02: Key is in ASCII</param>
        /// <param name="key">(String) DES key for encryption</param>
        /// <param name="data">(String) plain data set</param>
        /// <param name="length">(Integer) Length of the data</param>
        /// <param name="output">(String) encrypted data</param>
        public void RDR_DESDecrypt(byte options, string key, string data, int length, ref string output)
        {
            Byte[] strByteKey = new Byte[16];
            // The same sizing rule applies as for encryption: length must be at least 1, and the
            // decrypted result must fit in length bytes.
            Byte[] strByteData = new Byte[length];
            Byte[] strByteOutput = new Byte[length];
            strByteKey[0] = 0;
            strByteData[0] = 0;
            strByteOutput[0] = 0;

            strByteKey = HID_CFReader_Dll.StringToByte(key);
            strByteData = HID_CFReader_Dll.StringToByte(data);

            // The decrypted bytes are written into strByteOutput and only then converted to a
            // string for the caller.
            HID_CFReader_Dll.RDR_DESDecrypt(options, strByteKey, strByteData, length, strByteOutput);
            output = new String(Array.ConvertAll(strByteOutput, Convert.ToChar));
        }

        /// <summary>
        /// This function sets CMD_DES_FIRE_AUTHENTICATE command.
        /// </summary>
        /// <param name="command">(Byte) onlz CMD_DES_FIRE_AUTHENTICATE</param>
        /// <param name="data">(String) 2 bytes for packets, 37 bytes for key</param>
        /// <param name="output">(String) 8 bytes key number + random result  R(A), 11 bytes key number + random result + random R(A)</param>
        public void RDR_DESFire(byte command, string data, ref string output)
        {
            Byte[] strByteData = new Byte[514];
            Byte[] strByteOutput = new Byte[514];
            strByteData[0] = 0;
            strByteOutput[0] = 0;

            strByteData = HID_CFReader_Dll.StringToByte(data);

            // command is passed as a raw byte, with no check in this wrapper. The driver writes
            // its result into the 514-byte output array.
            HID_CFReader_Dll.RDR_DESFire(command, strByteData, strByteOutput);
            output = HID_CFReader_Dll.ByteToString(strByteOutput);
        }

        /// <summary>
        /// This function sets the timeout for the authentication with a DES or DES Fire SAM.
        /// </summary>
        /// <param name="timeout">(Byte) 0: SAM turn OFF, xh: SAM turn ON, FFh : Command Level</param>
        public void RDR_SetDESFireSAMTimeout(byte timeout)
        {
            // 0 turns the SAM off, FFh selects command level, and any other value turns it on.
            HID_CFReader_Dll.RDR_SetDESFireSAMTimeout(timeout);
        }

        /// <summary>
        /// This function returns the timeout for the authentication with a DES or DES Fire SAM.
        /// </summary>
        /// <returns>(Byte) 0: SAM turn OFF, xh: SAM turn ON, FFh : Command Level</returns>
        public byte RDR_GetDESFireSAMTimeout()
        {
            return HID_CFReader_Dll.RDR_GetDESFireSAMTimeout();
        }

        /// <summary>
        /// This function set (enable or disable) the high baudrates attribute.
        /// </summary>
        /// <param name="enable">(Byte) 0: High baudrates are disabled, 1: High baudrates are enabled</param>
        public void RDR_SetHighBaudrates(byte enable)
        {
            HID_CFReader_Dll.RDR_SetHighBaudrates(enable);
        }

        /// <summary>
        /// This function returns the baudrates attribute as being enable (1) or disable (0).
        /// </summary>
        /// <returns>(Byte) 0: High baudrates are disabled, 1: High baudrates are enabled</returns>
        public byte RDR_GetHighBaudrates()
        {
            return HID_CFReader_Dll.RDR_GetHighBaudrates();
        }
    }
}
