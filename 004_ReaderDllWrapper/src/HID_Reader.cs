using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;


namespace ReaderDllWrapper
{
    /// <summary>
    /// Raw P/Invoke declarations for the functions exported by Reader.Dll, plus the two byte/text
    /// conversion helpers used by the HID_Reader wrapper. Each declaration must match the native
    /// signature exactly, including argument order and types. A mismatch corrupts the stack or the
    /// data without any managed error.
    /// </summary>
    class HID_Reader_Dll
    {
        /*
         * description: initializes a single reader
         * 
         * params:
         * hComm: returning communication handle (see RDR_OpenComm)
         * hReader: returning Reader-Handle
         * commDevice: COM3 .. COM99, USB, LAN, AUTODETECT (RDR_OpenComm is skipped in that case), SIMULATION
         * autodetect: see DLL documentation
         * knownReader: see RDR_OpenSingle in DLL documentation
         * settings: see presetSettings type
         * 
         * return: RDR_RESULT_SUCCESS or RDR_RESULT_FAILED
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_OpenSingle(ref IntPtr hComm, ref IntPtr hReader, byte[] commDevice,
            byte autodetect, Int16 knownReader, ref HID_Reader.presetSettings settings);

        /*
         * description: serial port detection for serial readers
         * 
         * params:
         * buffer: buffer to store port names
         * retBufferLen: length of buffer
         * 
         * return: device ID or 1 if no device was found
         */
        [DllImport("Reader.Dll")]
        public static extern char RDR_DetectSerialPort(byte[] buffer, long retBuf);

        /*
         * description: open Com-port
         * 
         * params:
         * device: COM1 .. COM99, USB, LAN
         * autodetect: 0x00: only open COM port but do not set baudrate, 0x01: additionally detect baud rate
         * settings: see presetSettings type
         * 
         * return: communication handle
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_OpenComm(byte[] device, byte autodetect, 
            ref HID_Reader.presetSettings settings);

        /*
         * description: extended communication function
         * 
         * params:
         * hComm: communication handle (see RDR_OpenComm)
         * function: function parameter
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_CommExtFunction(IntPtr hComm, int function);

        /*
         * description: close comport
         * 
         * params:
         * hComm: communication handle (see RDR_OpenComm)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_CloseComm(IntPtr hComm);

        /*
         * description: sets communication port in sleep mode, in this mode no data or commands
         * can be send to the reader, is only supported for highspeed readers with combined 
         * LAN/RS232 interface
         * 
         * params:
         * hComm: communication handle (see RDR_OpenComm)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SleepComm(IntPtr hComm);

        /*
         * description: wakes port up, can then be used afters
         * 
         * params:
         * hComm: communication handle (see RDR_OpenComm)
         * 
         * return: RDR_RESULT_SUCCESS or RDR_RESULT_FAILED
         */
        [DllImport("Reader.Dll")]
        public static extern char RDR_WakeupComm(IntPtr hComm);

        /*
         * description: empties reception buffer of communication port
         * 
         * params:
         * hComm: communication handle (see RDR_OpenComm)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_EmptyCommRcvBuffer(IntPtr hComm);

        /*
         * description: some readers can continuously return information about
         * card presents (e.g. OEM3X), it can be stopped with this function
         * communication must be in serial and continuous receive mode (see additional functions)
         * 
         * params:
         * hComm: communication handle (see RDR_OpenComm)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_AbortContinuousRead(IntPtr hComm);

        /// <summary>
        /// Same as RDR_AbortContinuousRead, but the wrapper passes a reader handle here rather than
        /// a communication handle.
        /// </summary>
        [DllImport("Reader.Dll")]
        public static extern void RDR_AbortContinuousReadExt(IntPtr hComm);

        /*
         * description: sets communication protocol
         * 
         * params:
         * protocol: 0x00: RS232, 0x01: USB (Note: USB protocol cannot be used over COM port, so
         * specify connected USB port eg. "COM3")
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetCommProtocol(IntPtr hComm, byte protocol);

        /*
         * description: reads the currently used communication protocol
         * 
         * return: 0x00 RS232 (Serial Port), 0x01 USB (USB Port)
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetCommProtocol(IntPtr hCom);

        /*
         * description: sets COM port baud rate
         * 
         * params:
         * bdRate: Baud rate, legal values are: 9600, 19200, 38400, 57600, 115200, 230400, 460800, 921600
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetCommBaudRate(IntPtr hComm, int bdRate);

        /*
         * description: reads currently set baud rate of COM port
         * 
         * return: Baud rate
         */
        [DllImport("Reader.Dll")]
        public static extern int RDR_GetCommBaudRate(IntPtr hComm);

        /*
         * description: sets continuous receive mode of port
         * 
         * params:
         * contReceiveMode: 0x00: Disabled, 0x01 continuously receiving, which is default for 
         * serial communication, audible indicators and LEDs do not react anymore to serial communication
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetCommContRcv(IntPtr hComm, byte contReceiveMode);

        /*
         * description: reads currently set continuous receive port mode
         * 
         * return: 0x00: Disabled, 0x01 continuously receiving
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetCommContRcv(IntPtr hComm);

        /*
         * description: sets timeout for RDR_ResetReader, inspects COM ports/LANs for existing HID readers
         * LANs are not supported
         * 
         * params:
         * timeout: Timeout
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetCommTimeout(IntPtr hComm, int timeout);

        /*
         * description: reads currently set timeout value for RDR_ResetReader
         * 
         */
        [DllImport("Reader.Dll")]
        public static extern int RDR_GetCommTimeout(IntPtr hComm);

        /*
         * description: inspects a comm port on which readers are connected
         * 
         * params:
         * hComm: communication handle (see RDR_OpenComm, for USB use RDR_UsbIds and RDR_UsbIdsCnt)
         * buffer: for COM ports: string containing all reachable ports on which a reader was found, 
         * it has to be assured that unused readers are removed from the port before calling RDR_DetectReader
         * 
         * return: 0x00: success
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_DetectReader(IntPtr hComm, byte[] buffer);

        /*
         * description:
         * opens communication with a readerm condition for opening: this method must be called before using
         * an additional command, but it is not required for a simple read command
         * 
         * params:
         * hComm: handle to communication port, see also RDR_OpenComm
         * id: communication address of reader on the comm port, see RDR_DetectReader 
         * knownReader: if there is only a certain reader available then identify the type here, see 
         * documnetation at the end of this paper for further info
         * 
         * return: Handle for comm with reader
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_OpenReader(IntPtr hComm, byte id, Int16 knownReader);

        /*
         * description: close connection to reader, hReader is not valid anymore, to use it
         * again RDR_OpenReader must be called
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_CloseReader(IntPtr hReader);

        /*
         * description: resets reader hardware
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_ResetReader(IntPtr hReader);

        /*
         * description: sends command to reader
         * (for a list of available commands see documentation)
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * command: command that is sent to OEM module, see list of commands in RDMsg.ccp
         * data: data that belongs to the command, can also be empty, but must be terminated with 0x00
         * 
         * return: 0x00 RDR_RESULT_SUCCESS, 0x01 RDR_RESULT_FAILED
         * 
         */
        [DllImport("Reader.Dll")]
        public static extern int RDR_SendCommand(IntPtr hReader, byte[] command, byte[] data);

        /*
         * description: gets the answer of the OEM module after a command has been
         * sent, RDR_SendCommand then RDR_GetData
         * if RDR_SendCommandGetData is used the command afterwards
         * does not have to be called
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * buffer: reception buffer for data from OEM module
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_GetData(IntPtr hReader, byte[] buffer);

        /*
         * description: this is a combined function of RDR_SendCommand and
         * RDR_GetData, see documentation there
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * command: command that is sent to OEM module, see list of commands in RDMsg.ccp
         * data: data that belongs to the command, can also be empty, but must be terminated with 0x00
         * buffer: data that was returned by the OEM module
         * 
         * return:: // Response state (may contain information about an encountered error)
         * RDR_RSTATE_ACTIVE	    1	// OEM device sent status answer with active RF circuit
         * RDR_RSTATE_PASSIVE	  2	// OEM device sent status answer with passive RF circuit
         * RDR_RSTATE_OVERCURRENT  0x22	// RF circuit is powered but overcurrent prevented
         * RDR_RSTATE_CUSTOM1	    0x80	// OEM3X: Standard Comm: Board in p-mode or system error or check sum error
         * RDR_RSTATE_CUSTOM2	    0x81	// OEM3X: Standard Comm: an error occurred: no acknowledge
         * RDR_RSTATE_CUSTOM3	    0x82	// OEM3X: Standard Comm: bounce Parity or framing error
         * RDR_RSTATE_CUSTOM4	    0x83	// OEM3X: fast comm: no valid preamble received or checksum error
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_SendCommandGetData(IntPtr hReader, byte[] command,
            byte[] data, byte[] buffer);

        /*
         * description: gets the answer of the OEM module after a command has been
         * sent to a terminal, with special timeout, see documentation for RDR_GetData
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * buffer: reception buffer for data from OEM module
         * timeout: special timeout
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_GetDataTimeout(IntPtr hReader, byte[] buffer, int timeout);

        /*
         * description: combined function of RDR_SendCommand and
         * RDR_GetData, with special timeout (i.e. for TFT displays, 
         * touch calibration or photo test), see documentation there
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * command: command that is sent to OEM module, see list of commands in RDMsg.ccp
         * data: data that belongs to the command, can also be empty, but must be terminated with 0x00
         * buffer: data that was returned by the OEM module
         * timeout: special timeout
         * 
         * return: result of communication
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_SendCommandGetDataTimeout(IntPtr hReader, byte[] command,
            byte[] data, byte[] buffer, int timeout);

        /*
         * description: configures the reader with transmitted config
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * settings: new reader configuration
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetReaderConfig(IntPtr hReader, ref HID_Reader.readerConfig settings);

        /*
         * description: reads the current reader configuration
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * settings: current reader configuration
         */
        [DllImport("Reader.Dll")]
        public static extern HID_Reader.readerConfig RDR_GetReaderConfig(IntPtr hReader);

        /*
         * description: reads the reader type connected to hReader.
         * since this value can change when a new reader is opened, this
         * method has to be called prior to GetStationID, if work with
         * an additional Mgt-Module is planed
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * buffer: omnikey specific reader type
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_GetReaderType(IntPtr hReader, byte[] buffer);

        /*
         * description: reads the current station id
         * the current reader type has to be fetched first by using RDR_GetReaderType
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * 
         * return: station id
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetStationID(IntPtr hReader);

        /*
         * description: determines if an enhanced command is supported by an additional Mgt-Module
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * command: command that is sent to OEM module, see list of commands in RDMsg.ccp
         * 
         * return: 0x00: Command disabled, 0x01 Mgt command, 0x02 local enhanced command
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_IsCommandAvailable(IntPtr hReader, byte[] buffer);

        /*
         * description: reads the device variant (omnikey specific information)
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * buffer: omnikey specific device variant information
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_GetDeviceID(IntPtr hReader, byte[] buffer);

        /*
         * description: enables/disables broadcast commands (communication address 0xFF)
         * so all modules in a system can be addressed (so called multidrop operation)
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * broadcast: 0x00 disable, 0x01 enable
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetBroadcast(IntPtr hReader, byte broadcast);

        /*
         * description: reads the current state of broadcast support
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * 
         * return: 0x00 disabled, 0x01 enabled
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetBroadcast(IntPtr hReader);

        /*
         * description: reads the current version of the OEM DLL
         * 
         * return: current OEM DLL version
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_GetDLLVersionStr(byte[] buffer);

        /*
         * description: enables/disables OEM DLL debug output
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetDebugOutputState(IntPtr hReader, byte state);

        /*
         * description: reads the current state of OEM DLL debug output
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * 
         * return: current state of the debug output 0x00 disabled, 0x01 enabled 
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetDebugOutputState(IntPtr hReader);

        /*
         * description: reads the debugging-string
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * buffer: current debug output
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_GetDebugOutput(IntPtr hReader, byte[] buffer);

        /*
         * description: triggers start of the counter (it uses time ticks from the OS, 
         * what can be only progressed in milliseconds, what has to be considered). the 
         * counter measure the length of specific commands.
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_StartTimer(IntPtr hReader);

        /*
         * params:
         * description: reads the time elapsed since the last call of RDR_StartTimer
         * 
         * hReader: handle to reader (see RDR_OpenReader)
         */
        [DllImport("Reader.Dll")]
        public static extern int RDR_GetTiming(IntPtr hReader);

        /*
         * description: reads the current binary flag of the selected reader
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetBinFlag(IntPtr hReader);

        /*
         * description: reads the current binary protocol of the selected reader
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetBinProtocol(IntPtr hReader);

        /*
         * description: sends the selected firmware to the terminal, RDR_InitUpdateFirmware has
         * to be run first
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         * data: image of firmware, i.e. file contents of a firmware
         * length: length of firmware
         * password: firmware reload needs bootloader password
         * option: reload behavior: 0x00 automatic, 0x01: manual reload
         * 
         * return: 0x00 no error, 0x01 unexpected answer, 0x02 reader in bootloader, baudrate to high
         * 0x03 parameter error, 0x04 timeout
         */
        [DllImport("Reader.Dll")]
        public static extern int RDR_LoadFirmware(IntPtr hReader, byte[] data, int length, byte[] password, byte option);

        /*
         * description: inform the firmware loader
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_InitUpdateFirmware();

        /*
         * description: run the firmware loader for prior selected data
         * 
         * params:
         * hReader: handle to reader (see RDR_OpenReader)
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_UpdateFirmware(IntPtr hReader);

        /*
         * description: encrypts a key with DES method
         * 
         * params:
         * options: Bit	7	    6	    5	    4	    3	    2	    1	    0
         *          Name 	CLK1	MUL1	STEP1	DIV1	CLK0	MUL0	STEP0	DIV0
         * key: data that shall be encrypted
         * data: data that is used for the encryption
         * length: length of the data
         * output: encrypted key
         * 
         * return: encrypted key
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_DESEncrypt(byte options, byte[] key, byte[] data,
            int length, byte[] output);

        /*
         * description: decrypts a key with DES method
         * 
         * params:
         * options: Bit	7	    6	    5	    4	    3	    2	    1	    0
         *          Name 	CLK1	MUL1	STEP1	DIV1	CLK0	MUL0	STEP0	DIV0
         * key: data that shall be decrypted
         * data: data that is used for the decryption
         * length: length of the data
         * output: decrypted key
         * 
         * return: decrypted key
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_DESDecrypt(byte options, byte[] key, byte[] data,
            int length, byte[] output);

        /*
         * description: allows the operation with MIFARE DESFire cards, if a Mgt-Module and a DESFire Mgt-Plugin 
         * is found in the system, this method can be used
         * 
         * params:
         * hReader:     reader handle (see RDR_OpenReader)
         * command:     command byte, see homepage of Omnikey GmbH, chapter development for list of commands available
         * data:        input data for chosen function 
         * output:      output data from chosen function
         * 
         * return:      result of dll call
         */
        [DllImport("Reader.Dll")]
        public static extern IntPtr RDR_DESFire(IntPtr hReader, byte command, byte[] data, byte[] output);

        /*
         * description: set DESFire SAM timeout
         * 
         * params:
         * timeout: timeout in seconds (1 ... 255)
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetDESFireSAMTimeout(byte timeout);

        /*
         * description: reads current timeout for transactions on DESFire SAMs located in 4321/5321
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetDESFireSAMTimeout();

        /*
         * description: converts an integer value to a float value
         * 
         * params:
         * dest: float destination
         * src:  int source
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_IntToFloat(ref float dest, int src);

        /*
         * description: enables/disables baudrates of 460800 and 921600 manually (or loads firmware when baudrate is too high)
         * 
         * params:
         * enable: 0x00: disable, 0x01: enable
         */
        [DllImport("Reader.Dll")]
        public static extern void RDR_SetHighBaudrates(byte enable);

        /*
         * description: reads how high baudrates are set
         */
        [DllImport("Reader.Dll")]
        public static extern byte RDR_GetHighBaudrates();


        /// <summary>
        /// Turns a zero-terminated byte buffer filled by the native library into text. Each byte
        /// becomes lowercase hex with no zero padding, followed by a space. For example, { 0x41,
        /// 0x0A, 0xFF, 0x00, 0x05 } gives "41 a ff ". Callers therefore get hex text rather than
        /// the characters the bytes encode.
        /// </summary>
        public static string ByteToString(byte[] input)
        {
            StringBuilder ret = new StringBuilder();
            int count = 0;

            // Reading stops at the first 0x00 byte or at the end of the array, whichever comes
            // first. Bytes after the terminator are never read. If the first byte is zero, the
            // result is an empty string.
            while (count < input.GetLength(0) && input[count] != 0x00)
            {
                // The "x" format does not pad, so 0x05 and 0x50 become "5" and "50". Parsing this
                // text back into bytes has to split on the spaces rather than taking two
                // characters at a time.
                ret.Append(input[count].ToString("x"));
                ret.Append(" ");
                count++;
            }

            // The result ends with a trailing space whenever at least one byte was read.
            return ret.ToString();
        }

        /// <summary>
        /// Builds the zero-terminated byte form that the native functions expect for device names,
        /// commands and data. The array is one byte longer than the string, with the last byte set
        /// to 0x00. For example, "COM3" gives { 0x43, 0x4F, 0x4D, 0x33, 0x00 }.
        /// </summary>
        public static byte[] StringToByte(string input)
        {
            int len = input.Length;
            // The returned array is sized from the string alone, so its length is always the
            // string length plus one, whatever buffer the caller had before.
            byte[] ret = new byte[len+1];

            for (int i = 0; i < len; i++)
                ret[i] = (byte)input[i];

            // The native side reads up to this terminator. A 0x00 character inside the input ends
            // the data there for the native code.
            ret[len] = 0x00;

            return ret;
        }
    }

    /// <summary>
    /// Instance wrapper over HID_Reader_Dll. It converts strings to zero-terminated byte arrays
    /// before each native call and turns the returned buffers into space-separated hex text.
    /// Handles from RDR_OpenComm and RDR_OpenReader are passed through unchanged, and the caller
    /// owns them and closes them.
    /// </summary>
    public class HID_Reader
    {
        /// <summary>
        /// Marshalled by reference into RDR_OpenComm and RDR_OpenSingle. Field order and types
        /// define the native layout, so reordering or retyping these fields changes what the
        /// library reads.
        /// </summary>
        public struct presetSettings
        {
            public int baudRate;
            public int protocol;
        }

        /// <summary>
        /// Layout passed to and returned from the native reader-configuration functions. The int
        /// followed by two bytes must keep this order and these types to match the native struct.
        /// </summary>
        public struct readerConfig
        {
            public int baudRate;
            public byte protocol;
            public byte stationID;
        }


        /*
         * description:     initializes one single reader
         * 
         * parameter:
         * hComm:           return value: handle to communication port (see RDR_OpenComm)
         * hReader:         return value: reader handle
         * commDevice:      COM1 .. COM99, USB, LAN, AUTODETECT (ignores the ocmmunication handle, so RDR_OpenComm is skipped in that case), SIMULATION
         * autodetect:      see RDR_OpenComm documentation
         * settings:        see RDR_OpenComm documentation
         * knownReader:     see RDR_OpenSingle in DLL documentation
         *                  
         * return:          result of function
         */
        public byte RDR_OpenSingle(ref IntPtr hComm, ref IntPtr hReader, string commDevice, byte autodetect,
            Int16 knownReader, presetSettings settings)
        {
            // The returned array from StringToByte replaces this buffer, so the device name's own
            // length plus the terminator is what reaches the native call.
            byte[] device = new byte[15];
            device[0] = 0x00;
            device = HID_Reader_Dll.StringToByte(commDevice);
            // settings is a by-value copy, so any values the native side writes into it are not
            // visible to the caller.
            return HID_Reader_Dll.RDR_OpenSingle(ref hComm, ref hReader, device, autodetect, knownReader, ref settings);
        }

        /*
         * description:     serial port detection
         * 
         * parameter:
         * buffer:          return buffer for port names
         * retBufferLen:    length of buffer
         *                  
         * return:          always '1'
         */
        public char RDR_DetectSerialPort(ref string buffer, long retBufferLen)
        {
            // 514 bytes is the buffer actually handed to the native call, whatever retBufferLen
            // says, so the length forwarded is at most 514.
            byte[] ret = new byte[514];
            ret[0] = 0x00;
            HID_Reader_Dll.RDR_DetectSerialPort(ret, Math.Min(retBufferLen, ret.Length));
            // Port names come back as hex text of their bytes, cut at the first zero byte.
            buffer = HID_Reader_Dll.ByteToString(ret);
            // The native result is discarded, so this always returns '1', regardless of what was
            // detected.
            return '1';
        }

        /*
         * description:     opens communication port
         * 
         * parameter:
         * device:          SIMULATION (all following communication-commands work as usual, but always returrn RDR_RESULT _SUCCESS
         *                              readers in simulation mode are
         *                                  (1) OEM841 V2
         *                                  (2) OEM2113 V1
         *                              readername is: SIMULATION NO-1 or SIMULATION NO-2
         *                                  
         *                  COM1 .. COM99: Serial ports 1..99, when "Autodetect" is set, then the baudrate is also
         *                  
         *                  all options and special syntaxes that are available in the "OMNINKEY HID-reader command set"
         *                  document, are accessible with the "Device"-parameter
         * 
         * autodetect:      0x00: only open COM port but do not set baudrate, 0x01: additionally detect baud rate
         * settings:        see presetSettings struct
         *                  
         * return:          communication handle (=number of port)
         */
        public IntPtr RDR_OpenComm(string device, byte autodetect, presetSettings settings)
        {
            // The device string, such as "COM3", "USB", "LAN" or "SIMULATION", is sent as its
            // zero-terminated byte form produced by StringToByte.
            byte[] tmp = new byte[15];
            tmp[0] = 0x00;
            tmp = HID_Reader_Dll.StringToByte(device);
            // As with RDR_OpenSingle, settings travels by reference only as far as this local
            // copy.
            return HID_Reader_Dll.RDR_OpenComm(tmp, autodetect, ref settings);
        }

        /*
         * description:     close comport 
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_CloseComm(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_CloseComm(hComm);
        }

        /*
         * description:     currently unknown
         * 
         * parameter:
         * hComm:           handle to communication port (see RDR_OpenComm)
         * function:        function parameter
         */
        public void RDR_CommExtFunction(IntPtr hComm, int function){
            HID_Reader_Dll.RDR_CommExtFunction(hComm, function);
        }

        /*
         * description:     sets communication port in sleep mode, in this mode no data or commands
         *                  can be send to the reader, is only supported for highspeed readers with combined 
         *                  LAN/RS232 interface
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SleepComm(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_SleepComm(hComm);
        }

        /*
         * description:     wakes port up, can then be used again
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         *                  
         * return:          result of function
         */
        public char RDR_WakeupComm(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_WakeupComm(hComm);
        }

        /*
         * description:     empties reception buffer of communication port
         * 
         * parameter:
         * hComm:           handle to communication port (see RDR_OpenComm)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_EmptyCommRcvBuffer(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_EmptyCommRcvBuffer(hComm);
        }

        /*
         * description:     some readers can continuously return information about
         *                  card presents (e.g. OEM3X), it can be stopped with this function
         *                  this method must not be called if not active
         *                  communication must be in serial and continuous receive mode (see _SetCommContRcv _GetCommContRcv)
         *                  this method can cause a timeout with next response
         * 
         * parameter:
         * hComm:           handle to communication port (see RDR_OpenComm)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_AbortContinuousRead(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_AbortContinuousRead(hComm);
        }

        /*
         * description:     some readers can continuously return information about
         *                  card presents (e.g. OEM3X), it can be stopped with this function
         *                  communication must be in serial and continuous receive mode (see _SetCommContRcv _GetCommContRcv)
         *                  
         * parameter:
         * hReader:         handle to communication port (see RDR_OpenReader)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_AbortContinuousReadExt(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_AbortContinuousReadExt(hReader);
        }

        /*
         * description:     sets communication protocol
         * 
         * parameter:
         * hComm:           handle to communication port (see RDR_OpenComm)
         * protocol:        0x00: RS232, 0x01: USB (Note: USB protocol cannot be used over COM port, so specify connected USB port eg. "COM3")
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetCommProtocol(IntPtr hComm, byte protocol)
        {
            HID_Reader_Dll.RDR_SetCommProtocol(hComm, protocol);
        }

        /*
         * description:     reads the currently used communication protocol
         * 
         * parameter:
         * hComm:           handle to communication port (see RDR_OpenComm)
         *                  
         * return:          0x00 RS232 (Serial Port), 0x01 USB (USB Port)
         */
        public byte RDR_GetCommProtocol(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommProtocol(hComm);
        }

        /*
         * description:     sets COM port baud rate
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         * bdRate:          Baud rate, legal values are: 9600, 19200, 38400, 57600, 115200, 230400, 460800, 921600 (but not all readers support all bdRates)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetCommBaudRate(IntPtr hComm, int bdRate)
        {
            HID_Reader_Dll.RDR_SetCommBaudRate(hComm, bdRate);
        }

        /*
         * description:     reads currently set baud rate of COM port
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         *                  
         * return:          Baud rate
         */
        public int RDR_GetCommBaudRate(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommBaudRate(hComm);
        }

        /*
         * description:     sets continuous receive mode of port
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         * contReceiveMode: 0x00: Disabled, 0x01: continuous receiving, which is default for serial communication, audible indicators and LEDs 
         *                  do not react anymore to serial communication
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetCommContRcv(IntPtr hComm, byte contReceiveMode)
        {
            HID_Reader_Dll.RDR_SetCommContRcv(hComm, contReceiveMode);
        }

        /*
         * description:     reads currently set continuous receive port mode
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         *                  
         * return:          0x00: Disabled, 0x01: continuously receiving (default setting)
         */
        public byte RDR_GetCommContRcv(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommContRcv(hComm);
        }

        /*
         * description:     sets timeout for _ResetReader, inspects COM ports/LANs for existing HID readers
         *                  LANs are not supported
         *                  
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         * timeout:         Timeout
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetCommTimeout(IntPtr hComm, int timeout)
        {
            HID_Reader_Dll.RDR_SetCommTimeout(hComm, timeout);
        }

        /*
         * description:     reads currently set timeout value for RDR_ResetReader
         *                  
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         *                  
         * return:          timeout value
         */
        public int RDR_GetCommTimeout(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommTimeout(hComm);
        }

        /*
         * description:     inspects a comm port on which readers are connected
         * 
         * parameter:
         * hComm:           communication handle (see RDR_OpenComm)
         *                  for USB use RDR_UsbIds and RDR_UsbIdsCnt
         *                  it has to be assured that unused readers are removed from the port before calling _DetectReader
         *                  
         * return:          for COM ports: string containing all reachable ports on which a reader was found
         */
        public string RDR_DetectReader(IntPtr hComm)
        {
            // The native call fills a fixed 50-byte buffer. ByteToString reads only up to its
            // first zero byte.
            byte[] buffer = new byte[50];
            HID_Reader_Dll.RDR_DetectReader(hComm, buffer);
            // The status byte returned by the native call is dropped. The caller only sees the hex
            // text of the buffer.
            return HID_Reader_Dll.ByteToString(buffer);
        }

        /*
         * description:     opens communication with a reader
         *                  condition for opening: this method must be called before using
         *                  an additional command, but it is not required for a simple read command

         * parameter:
         * hComm:           handle to communication port (see RDR_OpenComm)
         * id:              communication address of reader on the com port (see _DetectReader)
         * knownReader:     if there is only a certain reader available then identify the type here, see 
         *                  documnetation at the end of this paper for further info
         * 
         * return:          handle for comm with reader
         */
        public IntPtr RDR_OpenReader(IntPtr hComm, byte id, Int16 knownReader)
        {
            return HID_Reader_Dll.RDR_OpenReader(hComm, id, knownReader);
        }

        /*
         * description:     close connection to reader, hReader is not valid anymore, to use it
         *                  again RDR_OpenReader must be called

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_CloseReader(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_CloseReader(hReader);
        }

        /*
         * description:     resets reader hardware
         * 
         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_ResetReader(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_ResetReader(hReader);
        }

        /*
         * description:     sends command to reader (for a list of available commands see documentation)

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * command:         command that shall be sent to the reader
         * data:            data parameter that belongs to the command, can also be empty, but must be terminated with 0x00
         *                  
         * return:          0x00 RDR_RESULT_SUCCESS, 0x01 RDR_RESULT_FAILED
         */
        public int RDR_SendCommand(IntPtr hReader, string command, string data)
        {
            // Only the arrays built by StringToByte below are passed to the native call. Each is
            // sized to its string plus the terminator.
            byte[] ret1 = new byte[514];
            byte[] ret2 = new byte[514];
            ret1[0] = 0x00;
            ret2[0] = 0x00;
            ret1 = HID_Reader_Dll.StringToByte(command);
            ret2 = HID_Reader_Dll.StringToByte(data);
            return HID_Reader_Dll.RDR_SendCommand(hReader, ret1, ret2);
        }

        /*
         * description:     gets the answer of a command, that was sent with _SendCommand

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * buffer:          reception buffer for data from reader
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_GetData(IntPtr hReader, ref string buffer)
        {
            // The reply buffer is 514 bytes. The first byte is set to zero so that an unfilled
            // buffer converts to an empty string.
            byte[] ret = new byte[514];
            ret[0] = 0x00;
            HID_Reader_Dll.RDR_GetData(hReader, ret);
            // A reply containing a 0x00 byte is cut short at that byte in the returned text.
            buffer = HID_Reader_Dll.ByteToString(ret);
        }

        /*
         * description:     this is a combined function of RDR_SendCommand and
         *                  RDR_GetData

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * command:         command that shall be sent to the reader, see documentation in RDR_SendCommand
         * data:            data that belongs to the command, can also be empty, but must be terminated with 0x00
         * buffer:          data that was returned by reader
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SendCommandGetData(IntPtr hReader, string command, string data, ref string buffer)
        {
            byte[] ret1 = new byte[514];
            byte[] ret2 = new byte[514];
            // The reply buffer stays at 514 bytes. The command and data buffers are replaced by
            // their exact-size terminated forms.
            byte[] ret3 = new byte[514];
            ret1[0] = 0x00;
            ret2[0] = 0x00;
            ret3[0] = 0x00;
            ret1 = HID_Reader_Dll.StringToByte(command);
            ret2 = HID_Reader_Dll.StringToByte(data);
            // The response state, such as active, passive or overcurrent, is not passed on. Only
            // the reply bytes reach the caller, as hex text.
            HID_Reader_Dll.RDR_SendCommandGetData(hReader, ret1, ret2, ret3);
            buffer = HID_Reader_Dll.ByteToString(ret3);
        }

        /*
         * description:     gets the answer of the OEM module after a command has been
         *                  sent to a terminal, with special timeout, see documentation for RDR_GetData
         *                  
         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * buffer:          reception buffer for data from reader
         * timeout:         specific timeout
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_GetDataTimeout(IntPtr hReader, ref string buffer, int timeout)
        {
            byte[] ret = new byte[514];
            ret[0] = 0x00;
            // The timeout is passed through unchanged. Its unit is whatever the native library
            // uses.
            HID_Reader_Dll.RDR_GetDataTimeout(hReader, ret, timeout);
            buffer = HID_Reader_Dll.ByteToString(ret);
        }

        /*
         * description:     combined function of RDR_SendCommand and
         *                  RDR_GetData, with special timeout (i.e. for TFT displays, 
         *                  touch calibration or photo test), see documentation in _SendCommand and _GetData
         * 
         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * command:         command that is sent to reader, see documentation for _SendCommand
         * data:            data that belongs to the command, can also be empty, but must be terminated with 0x00
         * buffer:          data that was returned by the OEM module
         * timeout:         specific timeout
         * 
         * return:          no explicit result value is returned
         */
        public void RDR_SendCommandGetDataTimeout(IntPtr hReader, string command, string data,
            ref string buffer, int timeout)
        {
            byte[] ret1 = new byte[514];
            byte[] ret2 = new byte[514];
            // Same layout as RDR_SendCommandGetData, with the extra timeout forwarded to the
            // native call.
            byte[] ret3 = new byte[514];
            ret1[0] = 0x00;
            ret2[0] = 0x00;
            ret3[0] = 0x00;
            ret1 = HID_Reader_Dll.StringToByte(command);
            ret2 = HID_Reader_Dll.StringToByte(data);
            HID_Reader_Dll.RDR_SendCommandGetDataTimeout(hReader, ret1, ret2, ret3, timeout);
            buffer = HID_Reader_Dll.ByteToString(ret3);
        }

        /*
         * description:     configures the reader with a special configuration

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * settings:        reader configuration
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetReaderConfig(IntPtr hReader, ref readerConfig settings)
        {
            // The configuration is passed by reference, so the caller's struct is what the native
            // function sees.
            HID_Reader_Dll.RDR_SetReaderConfig(hReader, ref settings);
        }

        /*
         * description:     reads the current reader configuration

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          the current reader configuration
         */
        public readerConfig RDR_GetReaderConfig(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetReaderConfig(hReader);
        }

        /*
         * description:     reads the reader type connected to hReader.
         *                  since this value can change when a new reader is opened, this
         *                  method has to be called prior to RDR_GetStationID, if work with
         *                  an additional Mgt-Module is planed

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * buffer:          omnikey specific reader type
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_GetReaderType(IntPtr hReader, ref string buffer)
        {
            // The reader type is read into a 100-byte buffer and returned as hex text up to the
            // first zero byte.
            byte[] ret = new byte[100];
            ret[0] = 0x00;
            // This must be called before RDR_GetStationID, because the station ID depends on the
            // reader type fetched here.
            HID_Reader_Dll.RDR_GetReaderType(hReader, ret);
            buffer = HID_Reader_Dll.ByteToString(ret);
        }

        /*
         * description:     reads the current station id
         *                  the current reader type has to be fetched first by using RDR_GetReaderType

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          station id
         */
        public byte RDR_GetStationID(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetStationID(hReader);
        }

        /*
         * description:     determines if an enhanced command is supported by an additional Mgt-Module

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * command:         command that is sent to reader, see list of commands in RDMsg.ccp
         *                  
         * return:          0x00: Command disabled, 0x01 Mgt command, 0x02 local enhanced command
         */
        public byte RDR_IsCommandAvailable(IntPtr hReader, string command)
        {
            byte[] ret = new byte[514];
            ret[0] = 0x00;
            // The command is sent as its terminated byte form. The returned byte means 0 for
            // disabled, 1 for a Mgt command, and 2 for a local enhanced command.
            ret = HID_Reader_Dll.StringToByte(command);
            return HID_Reader_Dll.RDR_IsCommandAvailable(hReader, ret);
        }

        /*
         * description:     reads the device variant (omnikey specific information)

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * buffer:          omnikey specific device variant information
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_GetDeviceID(IntPtr hReader, ref string buffer)
        {
            // The device variant is read into a 20-byte buffer.
            byte[] ret = new byte[20];
            ret[0] = 0x00;
            HID_Reader_Dll.RDR_GetDeviceID(hReader, ret);
            buffer = HID_Reader_Dll.ByteToString(ret);
        }

        /*
         * description:     enables/disables broadcast commands (communication address 0xFF)
         *                  so all modules in a system can be addressed (so called multidrop operation)

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * broadcast:       0x00: disable, 0x01: enable
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetBroadcast(IntPtr hReader, byte broadcast)
        {
            HID_Reader_Dll.RDR_SetBroadcast(hReader, broadcast);
        }

        /*
         * description:     reads the current state of broadcast support

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          0x00: disabled, 0x01: enabled
         */
        public byte RDR_GetBroadcast(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetBroadcast(hReader);
        }

        /*
         * description:     reads the current version of the OEM DLL
         * 
         * return:          no explicit result value is returned
         */
        public void RDR_GetDLLVersionStr(ref string buffer)
        {
            // The version text comes back as hex bytes, not as readable characters.
            byte[] ret = new byte[100];
            ret[0] = 0x00;
            HID_Reader_Dll.RDR_GetDLLVersionStr(ret);
            buffer = HID_Reader_Dll.ByteToString(ret);
        }

        /*
         * description:     enables/disables OEM DLL debug output
         * 
         * return:          no explicit result value is returned
         */
        public void RDR_SetDebugOutputState(IntPtr hReader, byte state)
        {
            HID_Reader_Dll.RDR_SetDebugOutputState(hReader, state);
        }

        /*
         * description:     reads the current state of OEM DLL debug output

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          current state of the debug output 0x00: disabled, 0x01: enabled 
         */
        public byte RDR_GetDebugOutputState(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetDebugOutputState(hReader);
        }

        /*
         * description:     reads the debugging-string

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * buffer:          current debug output
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_GetDebugOutput(IntPtr hReader, ref string buffer)
        {
            // The debug text uses the largest buffer in this class, at 2048 bytes, and is also
            // returned as hex text.
            byte[] ret = new byte[2048];
            ret[0] = 0x00;
            HID_Reader_Dll.RDR_GetDebugOutput(hReader, ret);
            buffer = HID_Reader_Dll.ByteToString(ret);
        }

        /*
         * description:     triggers start of the counter (it uses time ticks from the OS, 
         *                  what can be only progressed in milliseconds, what has to be considered). the 
         *                  counter measure the length of specific commands.

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_StartTimer(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_StartTimer(hReader);
        }

        /*
         * description:     reads the time elapsed since the last call of StartTimer

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          time since last triggering of timer
         */
        public float RDR_GetTiming(IntPtr hReader)
        {
            // The elapsed time comes back from the library as an int, and the library itself
            // converts it to float. The value therefore keeps the millisecond tick granularity
            // described above.
            float ret = 0;
            int t = 0;
            t = HID_Reader_Dll.RDR_GetTiming(hReader);
            // ret is passed by reference, so the native conversion writes the float into it
            // directly.
            HID_Reader_Dll.RDR_IntToFloat(ref ret, t);
            return ret;
        }

        /*
         * description:     reads the current binary flag of the selected reader

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          binary flag
         */
        public byte RDR_GetBinFlag(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetBinFlag(hReader);
        }

        /*
         * description:     reads the current binary protocol of the selected reader

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          binary protocol
         */
        public byte RDR_GetBinProtocol(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetBinProtocol(hReader);
        }

        /*
         * description:     sends the selected firmware to the terminal, RDR_InitUpdateFirmware has
         *                  to be used first

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * data:            image of firmware, i.e. file contents of a firmware
         * length:          length of firmware
         * password:        firmware reload needs bootloader password
         * option:          reload behavior, 0x00: automatic, 0x01: manual reload
         *                  
         * return:          0x00: no error, 0x01: unexpected answer, 0x02: reader in bootloader, baudrate to high
         *                  0x03: parameter error, 0x04: timeoue
         */
        public int RDR_LoadFirmware(IntPtr hReader, string data, int length, string password, byte option)
        {
            // length sizes this array, but the array is replaced by StringToByte(data), which
            // holds data.Length + 1 bytes. The length argument is still forwarded unchanged to the
            // native call. Firmware bytes pass through StringToByte, so each character is cut to
            // its low 8 bits.
            byte[] ret1 = new byte[length];
            byte[] ret2 = new byte[16];
            ret1[0] = 0x00;
            ret2[0] = 0x00;
            ret1 = HID_Reader_Dll.StringToByte(data);
            ret2 = HID_Reader_Dll.StringToByte(password);
            // The result codes are 0 for no error, 1 for an unexpected answer, 2 when the reader
            // is in the bootloader, 3 for a parameter error, and 4 for a timeout.
            return HID_Reader_Dll.RDR_LoadFirmware(hReader, ret1, length, ret2, option);
        }

        /*
         * description:     inform for new firmware to be loaded

         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_InitUpdateFirmware()
        {
            // Per the native description, this must come before RDR_LoadFirmware or
            // RDR_UpdateFirmware.
            HID_Reader_Dll.RDR_InitUpdateFirmware();
        }

        /*
         * description:     run the firmware loader for prior selected data

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         *                  
         * return:          return code
         */
        public byte RDR_UpdateFirmware(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_UpdateFirmware(hReader);
        }

        /*
         * description:     encrypts a key with DES method

         * parameter:
         * options:         DES encryption options, constructed follows:
                                Bit	7	    6	    5	    4	    3	    2	    1	    0
                                Name 	CLK1	MUL1	STEP1	DIV1	CLK0	MUL0	STEP0	DIV0
         * key:             input data that shall be encrypted (always 16 bytes)
         * data:            data that is used for the encryption (always 16 bytes)
         * length:          length of the data
         * output:          encrypted output data
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_DESEncrypt(byte options, string key, string data, int length, ref string output)
        {
            // The key and data arrays below are replaced by their terminated string forms. Only
            // the output array keeps the size given by length.
            byte[] ret1 = new byte[16];
            byte[] ret2 = new byte[length];
            byte[] ret3 = new byte[length];

            ret1[0] = 0x00;
            ret2[0] = 0x00;
            ret3[0] = 0x00;

            ret1 = HID_Reader_Dll.StringToByte(key);
            ret2 = HID_Reader_Dll.StringToByte(data);

            // The native function writes its result into ret3, which holds exactly length bytes.
            HID_Reader_Dll.RDR_DESEncrypt(options, ret1, ret2, length, ret3);
            // Every one of the length bytes is given, zeros included, in ByteToString's form.
            output = string.Concat(Array.ConvertAll(ret3, b => b.ToString("x") + " "));
        }

        /*
         * description:     decrypts a key with DES method

         * parameter:
         * options:         DES encryption options, constructed follows:
                                Bit	7	    6	    5	    4	    3	    2	    1	    0
                                Name 	CLK1	MUL1	STEP1	DIV1	CLK0	MUL0	STEP0	DIV0
         * key:             input data that shall be decrypted (always 16 bytes)
         * data:            data that is used for the decryption (always 16 bytes)
         * length:          length of the data
         * output:          decrypted output data
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_DESDecrypt(byte options, string key, string data, int length, ref string output)
        {
            // Same buffer handling as RDR_DESEncrypt. Only ret3 keeps the caller's length.
            byte[] ret1 = new byte[16];
            byte[] ret2 = new byte[length];
            byte[] ret3 = new byte[length];

            ret1[0] = 0x00;
            ret2[0] = 0x00;
            ret3[0] = 0x00;

            ret1 = HID_Reader_Dll.StringToByte(key);
            ret2 = HID_Reader_Dll.StringToByte(data);

            HID_Reader_Dll.RDR_DESDecrypt(options, ret1, ret2, length, ret3);
            // Every one of the length bytes is given, zeros included, as in RDR_DESEncrypt.
            output = string.Concat(Array.ConvertAll(ret3, b => b.ToString("x") + " "));
        }

        /*
         * description:     allows the operation with MIFARE DESFire cards, if a Mgt-Module and a DESFire Mgt-Plugin 
         *                  is found in the system, this method can be used

         * parameter:
         * hReader:         handle to reader (see RDR_OpenReader)
         * command:         command byte, see homepage of Omnikey GmbH
         * data:            input data for chosen function, "both" slot is 8 bytes, "slot" 13 bytes
         * output:          output data from chosen function, both slot is 9 bytes, "slot 13"
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_DESFire(IntPtr hReader, byte command, string data, ref string output)
        {
            // The output buffer is 514 bytes, and the input is replaced by its terminated string
            // form.
            byte[] ret1 = new byte[514];
            byte[] ret2 = new byte[514];
            ret1[0] = 0x00;
            ret2[0] = 0x00;
            ret1 = HID_Reader_Dll.StringToByte(data);
            // The command byte selects the DESFire function. The native result is not returned.
            HID_Reader_Dll.RDR_DESFire(hReader, command, ret1, ret2);
            output = HID_Reader_Dll.ByteToString(ret2);
        }

        /*
         * description:     set DESFire SAM timeout

         * parameter:
         * timeout:         timeout in seconds (1 ... 255)
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetDESFireSAMTimeout(byte timeout)
        {
            // The native description gives the valid range as 1 to 255 seconds. The value is
            // forwarded without any check.
            HID_Reader_Dll.RDR_SetDESFireSAMTimeout(timeout);
        }

        /*
         * description:     reads current timeout for transactions on DESFire SAMs located in 4321/5321

         *                  
         * return:          DESFire SAM timeout in seconds (1 ... 255)
         */
        public byte RDR_GetDESFireSAMTimeout()
        {
            return HID_Reader_Dll.RDR_GetDESFireSAMTimeout();
        }

        /*
         * description:     enables/disables baudrates of 460800 and 921600 manually (or loads firmware when baudrate is too high)
         * 
         * parameter:
         * enable:          0x00: disable, 0x01: enable
         *                  
         * return:          no explicit result value is returned
         */
        public void RDR_SetHighBaudrates(byte enable)
        {
            // This is a global setting for the library, taking no handle, and it applies to baud
            // rates 460800 and 921600.
            HID_Reader_Dll.RDR_SetHighBaudrates(enable);
        }

        /*
         * description:     reads how high baudrates are set
         *                  
         * return:          0x00: disabled, 0x01: enabled
         */
        public byte RDR_GetHighBaudrates()
        {
            return HID_Reader_Dll.RDR_GetHighBaudrates();
        }
    }
}
