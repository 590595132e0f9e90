using System;
using System.Text;

namespace QuaroFen.MultiIso.Reader
{
    /// <summary>
    /// Instance wrapper over HID_Reader_Dll that converts between .NET strings and native byte
    /// buffers. It also remembers whether the last reader opened through it uses the binary
    /// protocol, and that decides how later command data is framed and how replies are formatted.
    /// </summary>
    public class HID_Reader
    {
        /// <summary>
        /// Format used by ByteToString for info-type replies (device ID, reader type, debug output,
        /// DES results). Only "char" and "hexa" produce output, and any other value yields empty
        /// strings. Command and data replies ignore this setting.
        /// </summary>
        private String m_format = "char";
        /// <summary>
        /// Set only by RDR_OpenSingle and by a successful RDR_OpenReader. It is shared by every
        /// handle used with this instance, so opening a second reader changes the framing for the
        /// first one too.
        /// </summary>
        private bool m_IsBinaryProtocol = false;

        /// <summary>
        /// Passed by reference to the native open functions, so its field order and types form the
        /// layout the DLL reads.
        /// </summary>
        public struct presetSettings
        {
            public int             baudRate;
            public int             protocol;
        }

        public String OutputFormat
        {
            get { return m_format; }
            set { m_format = value; }
        }

        /**
          * <summary>opens communication with reader</summary>
          * <param name="hComm">reference to communication handle</param>
          * <param name="hReader">reference to reader handle</param>
          * <param name="commDevice">com port name</param>
          * <param name="autodetect">0=off, 1=auto detect</param>
          * <param name="knownReader">if autodetect=1, detection is done only for readerID specified here</param>
          * <param name="settings">preset settings of com port</param>
          * <returns>1=ok, 0=failed</returns> 
          */
        public Byte RDR_OpenSingle(ref System.IntPtr hComm, ref System.IntPtr hReader, String commDevice, byte autodetect,
                                     short knownReader, presetSettings settings)
        {
            byte[] inputString1 = new byte[15];
            inputString1[0] = 0x00;

            inputString1 = HID_Reader_Dll.StringToByte(commDevice);
            // settings is a by-value copy, so anything the native call writes into it through the
            // reference never reaches the caller's struct.
            if (HID_Reader_Dll.RDR_OpenSingle(ref hComm, ref hReader, inputString1, autodetect, knownReader, ref settings) == 1)
            {
                // The protocol is read back from the opened reader rather than from the settings,
                // because autodetect can settle on a different one.
                if (Convert.ToBoolean(HID_Reader_Dll.RDR_GetBinProtocol(hReader)))
                {
                    m_IsBinaryProtocol = true;
                }
                else
                {
                    m_IsBinaryProtocol = false;
                }
                // Returns 1 only when the native call returned exactly 1. Any other native value
                // maps to 0, and the binary-protocol flag then keeps its earlier value.
                return (1);
            }
            return (0);
        }

        /**
         * <summary>detect serial ports installed in the system</summary>
         * <param name="buffer">buffer for serial ports: Null delimited, double null terminated list</param>
         * <returns>'1'</returns> 
         */
        public Char RDR_DetectSerialPort(ref String buffer, Int64 retBufferLen)
        {
            //get com port name
            byte[] outputData = new byte[1024];
            // Zero-initialised so an empty reply formats as "" instead of stale data.
            outputData[0] = 0x00;

            // The native call fills a null-delimited, double-null-terminated list. ByteToString in
            // char format turns it into space-separated names and stops at the double null. The
            // native return value is discarded, and this method always reports '1'.
            HID_Reader_Dll.RDR_DetectSerialPort(outputData, Math.Min(retBufferLen, outputData.Length));

            // The list is formatted with OutputFormat, so in "hexa" mode the names arrive as hex
            // with "00" separators.
            buffer = HID_Reader_Dll.ByteToString(outputData, m_format);
            return ('1');
        }

        /**
         * <summary>opens communication with reader</summary>
         * <param name="device">generally COM port</param>
         * <param name="autodetect">0=off, 1=on</param>
         * <returns>'0' if communication failes</returns> 
         */
        public IntPtr RDR_OpenComm(String device, byte autodetect, presetSettings settings)
        {
            //get com port name
            byte[] inputString = new byte[15];
            // The 15-byte array is replaced on the next line. The buffer that reaches native code
            // is sized by the device name plus its terminator.
            inputString[0] = 0x00;

            inputString = HID_Reader_Dll.StringToByte(device);

            // settings is copied in by value, so native changes to it are not returned to the
            // caller. This call does not update the binary-protocol flag, unlike RDR_OpenSingle
            // and RDR_OpenReader.
            return HID_Reader_Dll.RDR_OpenComm(inputString, autodetect, ref settings);
        }

        /**
         * <summary>closes the communication of reader</summary>
         * <param name="hComm">handle to comm</param>
         */
        public void RDR_CloseComm(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_CloseComm(hComm);
        }

        public void RDR_CommExtFunction(IntPtr hComm, int function)
        {
            HID_Reader_Dll.RDR_CommExtFunction(hComm, function);
        }

        /**
          * <summary>sets the reader in sleep mode: COM port DTR RTS set inactive for power saving</summary>
          * <param name="hComm">handle to reader</param>
          */
        public void RDR_SleepComm(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_SleepComm(hComm);
        }

        /**
          * <summary>wakes up the reader from sleep mode by toggling COM port DTR and RTS</summary>
          * <param name="hComm">handle to reader</param>
          * <returns>'1' success '0' error</returns>
          */
        public char RDR_WakeupComm(IntPtr hComm)
        {
            return (HID_Reader_Dll.RDR_WakeupComm(hComm));
        }

        /**
         * <summary>empty the receive buffer</summary>
         * <param name="hComm">handle to comm</param>
         */
        public void RDR_EmptyCommRcvBuffer(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_EmptyCommRcvBuffer(hComm);
        }

        /**
         * <summary>abort a continous read request</summary>
         * <param name="hComm">handle to comm</param>
         */
        public void RDR_AbortContinuousRead(IntPtr hComm)
        {
            HID_Reader_Dll.RDR_AbortContinuousRead(hComm);
        }

        public void RDR_AbortContinuousReadExt(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_AbortContinuousReadExt(hReader);
        }

        /**
          * <summary>Set communication protocol for next reader connection. Default protocol is ASCII.</summary>
          * <param name="hComm">handle to comm</param>
          * <param name="protocol">interface protocol: ASCII=0.</param>
          */
        public void RDR_SetCommProtocol(IntPtr hComm, byte protocol)
        {
            HID_Reader_Dll.RDR_SetCommProtocol(hComm, protocol);
        }

        /**
          * <summary>Get communication protocol.</summary>
          * <param name="hComm">handle to comm</param>
          * <returns>interface protocl: ASCII=0</returns>
          */
        public byte RDR_GetCommProtocol(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommProtocol(hComm);
        }

        /**
          * <summary>Set communication baud rate for next reader connection. Default baudrate is 115200 Baud.</summary>
          * <param name="hComm">handle to comm</param>
          * <param name="bdRate">interface baud rate in Baud</param>
          */
        public void RDR_SetCommBaudRate(IntPtr hComm, Int32 bdRate)
        {
            HID_Reader_Dll.RDR_SetCommBaudRate(hComm, bdRate);
        }

        /**
          * <summary>Get communication baud rate.</summary>
          * <param name="hComm">handle to comm</param>
          * <returns>interface baud rate in Baud</returns>
          */
        public Int32 RDR_GetCommBaudRate(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommBaudRate(hComm);
        }

        /**
          * <summary>Set communication continous read mode</summary>
          * <param name="hComm">handle to comm</param>
          * <param name="contReceiveMode">mode: 0=normal, 1=receive all data detected</param>
          */
        public void RDR_SetCommContRcv(IntPtr hComm, byte contReceiveMode)
        {
            HID_Reader_Dll.RDR_SetCommContRcv(hComm, contReceiveMode);
        }

        /**
          * <summary>Get communication continous read mode</summary>
          * <param name="hComm">handle to comm</param>
          * <returns>mode: 0=normal, 1=receive all data detected</returns>
          */
        public byte RDR_GetCommContRcv(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommContRcv(hComm);
        }

        /**
          * <summary>Set communication timeout</summary>
          * <param name="hComm">handle to comm</param>
          * <param name="timeout">timeout in milliseconds</param>
          */
        public void RDR_SetCommTimeout(IntPtr hComm, Int32 timeout)
        {
            HID_Reader_Dll.RDR_SetCommTimeout(hComm, timeout);
        }

        /**
          * <summary>Get communication timeout.</summary>
          * <param name="hComm">handle to comm</param>
          * <returns>timeout in milliseconds</returns>
          */
        public Int32 RDR_GetCommTimeout(IntPtr hComm)
        {
            return HID_Reader_Dll.RDR_GetCommTimeout(hComm);
        }

        /**
         * <summary>detect reader type</summary> 
         * <param name="hComm">handle to reader</param>
         * <returns>device id[16] + firmware version[12]</returns> 
         */
        public String RDR_DetectReader(IntPtr hComm)
        {
            // Room for the documented 16-byte device ID plus 12-byte firmware version. The detect
            // result code is discarded, so a failed detection shows up only as an empty or shorter
            // string.
            byte[] outputData = new byte[50];
            HID_Reader_Dll.RDR_DetectReader(hComm, outputData);

            return HID_Reader_Dll.ByteToString(outputData, m_format);
        }

        /**
          * <summary>opens communication channel to specified reader</summary>
          * <param name="hComm">handle to comm</param>
          * <param name="id">identify reader: HID_RDR_ID_IF_01, HID_RDR_ID_IF_42, HID_RDR_ID_IF_410, HID_RDR_ID_IF_BX4</param>
          * <param name="knownReader">reader id communication test has to be done for</param>
          * <returns>Pointer to Reader. Null if communication fails.</returns>
          */
        public IntPtr RDR_OpenReader(IntPtr hComm, byte id, Int16 knownReader)
        {
            // A zero handle means the open failed. In that case the binary-protocol flag is left
            // as it was.
            IntPtr result = HID_Reader_Dll.RDR_OpenReader(hComm, id, knownReader);

            if (result != IntPtr.Zero)
            {
                // Updating the flag here makes every later send and receive on this instance use
                // the new reader's framing.
                if (Convert.ToBoolean(HID_Reader_Dll.RDR_GetBinProtocol(result)))
                {
                    m_IsBinaryProtocol = true;
                }
                else
                {
                    m_IsBinaryProtocol = false;
                }
            }

            return (result);
        }

        /**
         * <summary>close the communication to reader</summary> 
         * <param name="hReader">handle to reader</param>
         */
        public void RDR_CloseReader(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_CloseReader(hReader);
        }

        /**
         * <summary>reset the reader</summary>
         * <param name="hReader">handle to reader</param>
         */
        public void RDR_ResetReader(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_ResetReader(hReader);
        }

        /**
          * <summary>sends a command to the reader</summary>
          * <param name="hReader">handle to reader</param>
          * <param name="command">HW-API-command</param>
          * <param name="data">data buffer. NULL if no data required for sent command</param>
          */
        public void RDR_SendCommand(IntPtr hReader, String command, String data)
        {
            // The command goes out as a zero-terminated ASCII byte string. Chars above 0xFF keep
            // only their low 8 bits.
            byte[] inputString = HID_Reader_Dll.StringToByte(command);
            // Replaced by HexStringToByte below. The data buffer handed to native code is sized
            // from data, not 1024 bytes.
            byte[] output = new byte[1024];
            byte[] byteData;

            // In binary mode data must already be hex text. It gets a one-byte length prefix
            // counting bytes, not digits: "A1B2C3" becomes "03A1B2C3". More than 510 hex digits
            // (over 255 bytes) makes Convert.ToByte throw OverflowException. A null data string
            // is sent as no data, like an empty one.
            if (m_IsBinaryProtocol && !String.IsNullOrEmpty(data))
                data = Convert.ToByte(data.Length / 2).ToString("X2") + data;
            else
            {
                // ASCII mode, and binary mode with empty data: the text is hex-encoded here so the
                // shared HexStringToByte call below restores the same ASCII bytes plus a
                // terminator. "AB" becomes "4142" and then { 0x41, 0x42, 0x00 }. Non-ASCII chars
                // become '?' through Encoding.ASCII.
                byteData = System.Text.Encoding.ASCII.GetBytes(data ?? "");
                data = "";
                foreach (Byte endByte in byteData)
                    data += endByte.ToString("X2");
            }

            // The result always ends in 0x00, which native code can use to find the end of the
            // data.
            output = HID_Reader_Dll.HexStringToByte(data);

            // The native status value is discarded, so callers get no indication of a failed send.
            HID_Reader_Dll.RDR_SendCommand(hReader, inputString, output);
        }

        /**
          * <summary>request data from reader (without sending a command). A request is sent to reader.</summary>
          * <param name="hReader">handle to reader</param>
          * <param name="buffer">buffer for response data</param>
          */
        public void RDR_GetData(IntPtr hReader, ref String buffer)
        {
            byte[] outputData = new byte[1024];
            // Zero-initialised so a reply that writes nothing formats as an empty string.
            outputData[0] = 0x00;

            HID_Reader_Dll.RDR_GetData(hReader, outputData);

            // This choice follows the last opened reader, not hReader. Binary replies are always
            // shown in hex and ASCII replies always as text, whatever OutputFormat is.
            if (m_IsBinaryProtocol)
            {
                // Shifts the buffer left by one so the first reply byte is not shown. The last
                // slot keeps its old value, which is zero unless the reply filled all 1024 bytes.
                System.Array.Copy(outputData, 1, outputData, 0, outputData.Length - 1);
                // The shifted data still stops at the first two consecutive zero bytes, so a
                // binary reply that contains 00 00 is cut short at that point.
                buffer = HID_Reader_Dll.ByteToString(outputData, "hexa");
            }
            else
                buffer = HID_Reader_Dll.ByteToString(outputData, "char");
        }

        /**
         * <summary>sends a command to the reader</summary>
         * <param name="hReader">handle to reader</param>
         * <param name="command">API-command</param>
         * <param name="data">data buffer. NULL if no data required for sent command</param>
         * <param name="buffer">response data buffer</param> 
         */
        public void RDR_SendCommandGetData(IntPtr hReader, String command, String data, ref String buffer)
        {
            // Same command encoding as RDR_SendCommand: a zero-terminated 8-bit byte string.
            byte[] inputString = HID_Reader_Dll.StringToByte(command);
            byte[] inputData = null;
            byte[] outputData = new byte[1024];
            byte[] byteData;

            // Same framing as RDR_SendCommand: a hex byte-count prefix in binary mode, with the
            // same 255-byte limit, and null data is sent as no data.
            if (m_IsBinaryProtocol && !String.IsNullOrEmpty(data))
                data = Convert.ToByte(data.Length / 2).ToString("X2") + data;
            else
            {
                // ASCII text, or empty binary data, goes out as its ASCII bytes through the hex
                // round trip below.
                byteData = System.Text.Encoding.ASCII.GetBytes(data ?? "");
                data = "";
                foreach (Byte endByte in byteData)
                    data += endByte.ToString("X2");
            }
            inputData = HID_Reader_Dll.HexStringToByte(data);

            // Reply status is discarded, so a timeout or error shows up as an empty or partial
            // string in buffer.
            HID_Reader_Dll.RDR_SendCommandGetData(hReader, inputString, inputData, outputData);

            // outputData is a fixed 1024-byte array, so only m_IsBinaryProtocol decides the
            // branch.
            if (m_IsBinaryProtocol && outputData.Length > 0)
            {
                // Same as RDR_GetData: the first reply byte is dropped before hex formatting.
                System.Array.Copy(outputData, 1, outputData, 0, outputData.Length - 1);
                buffer = HID_Reader_Dll.ByteToString(outputData, "hexa");
            }
            else
                buffer = HID_Reader_Dll.ByteToString(outputData, "char");
        }

        /**
          * <summary>get data from reader with specified timeout</summary>
          * <param name="hReader">handle to reader</param>
          * <param name="buffer">response data buffer</param>
          * <param name="timeout">timeout in milliseconds</param>
          */
        public void RDR_GetDataTimeout(IntPtr hReader, ref String buffer, Int32 timeout)
        {
            byte[] outputData = new byte[1024];
            // Cleared so a timed-out read gives an empty string.
            outputData[0] = 0x00;

            // timeout is in milliseconds and applies to this call. The native return value is
            // discarded.
            HID_Reader_Dll.RDR_GetDataTimeout(hReader, outputData, timeout);

            // Same formatting rule as RDR_GetData. Binary replies lose their first byte and are
            // shown as hex.
            if (m_IsBinaryProtocol && outputData.Length > 0)
            {
                System.Array.Copy(outputData, 1, outputData, 0, outputData.Length - 1);
                buffer = HID_Reader_Dll.ByteToString(outputData, "hexa");
            }
            else
                buffer = HID_Reader_Dll.ByteToString(outputData, "char");
        }

        /**
         * <summary>sends a command to the reader and get response data with specified timeout</summary>
         * <param name="hReader">handle to reader</param>
         * <param name="command">API-command</param>
         * <param name="data">data buffer. NULL if no data required for sent command</param>
         * <param name="buffer">response data buffer</param>
         * <param name="timeout">timeout in milliseconds</param> 
         */
        public void RDR_SendCommandGetDataTimeout(IntPtr hReader, String command, String data, ref String buffer, Int32 timeout)
        {
            // Same encoding and framing as RDR_SendCommandGetData. Only the explicit timeout
            // differs.
            byte[] inputString = HID_Reader_Dll.StringToByte(command);
            byte[] inputData = null;
            byte[] outputData = new byte[1024];
            byte[] byteData;

            // Hex length prefix in binary mode; data over 255 bytes throws OverflowException.
            if (m_IsBinaryProtocol && !String.IsNullOrEmpty(data))
                data = Convert.ToByte(data.Length / 2).ToString("X2") + data;
            else
            {
                byteData = System.Text.Encoding.ASCII.GetBytes(data ?? "");
                data = "";
                foreach (Byte endByte in byteData)
                    data += endByte.ToString("X2");
            }

            inputData = HID_Reader_Dll.HexStringToByte(data);

            // The reply is read into a 1024-byte buffer, so longer replies must fit in 1024 bytes.
            HID_Reader_Dll.RDR_SendCommandGetDataTimeout(hReader, inputString, inputData, outputData, timeout);

            if (m_IsBinaryProtocol && outputData.Length > 0)
            {
                // The first reply byte is dropped before hex formatting, as in the other receive
                // methods.
                System.Array.Copy(outputData, 1, outputData, 0, outputData.Length - 1);
                buffer = HID_Reader_Dll.ByteToString(outputData, "hexa");
            }
            else
                buffer = HID_Reader_Dll.ByteToString(outputData, "char");
        }

        /// <summary>
        /// Passed by reference to the native setter and returned by value from the native getter.
        /// Field order and types are the layout both sides share.
        /// </summary>
        public struct readerConfig
        {
            public Int32 baudRate;
            public byte protocol;
            public byte stationID;
        }

        /**
          * <summary>Set reader configuration.</summary>
          */
        public void RDR_SetReaderConfig(IntPtr hReader, ref readerConfig settings)
        {
            // settings is passed by ref, so any change the native side makes to it is visible to
            // the caller.
            HID_Reader_Dll.RDR_SetReaderConfig(hReader, ref settings);
        }

        /**
          * <summary>Get reader configuration.</summary>
          */
        public readerConfig RDR_GetReaderConfig(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetReaderConfig(hReader);
        }

        /**
         * <summary>get the reader type</summary> 
         * <param name="hReader">handle to reader</param>
         * <param name="buffer">buffer to get reader ID information</param>  
         */
        public void RDR_GetReaderType(IntPtr hReader, ref String buffer)
        {
            // The reader type text must fit in 100 bytes.
            byte[] outputData = new byte[100];
            outputData[0] = 0x00;
            // The returned pointer is ignored, and the buffer contents are what is used.
            HID_Reader_Dll.RDR_GetReaderType(hReader, outputData);

            buffer = HID_Reader_Dll.ByteToString(outputData, m_format);
        }

        /**
          * <summary>gets the device station ID</summary>
          * <param name="hReader">handle to reader</param>
          * <returns>station ID</returns>
          */
        public byte RDR_GetStationID(IntPtr hReader)
        {
            // Reads the station ID from the reader handle, not from a readerConfig passed in.
            return HID_Reader_Dll.RDR_GetStationID(hReader);
        }

        /**
         * <summary>is the specified command supported by the reader</summary> 
         * <param name="hReader">handle to reader</param>
         * <param name="command">HW-API-command</param>
         * <returns>'0' communication failed; '1' command is available; '2' command is not available</returns> 
         */
        public byte RDR_IsCommandAvailable(IntPtr hReader, String command)
        {
            // Replaced on the next line by the zero-terminated command string, so only the command
            // bytes plus the terminator are sent.
            byte[] outputData = new byte[1024];
            outputData[0] = 0x00;
            outputData = HID_Reader_Dll.StringToByte(command);

            // The documented results are 0 (no communication), 1 (available) and 2 (not
            // available), so the result is not a boolean.
            return HID_Reader_Dll.RDR_IsCommandAvailable(hReader, outputData);
        }

        /**
         * <summary>gets the id that is saved in the reader</summary> 
         * <param name="hReader">handle to reader</param>
         * <param name="buffer">buffer to get device ID information</param>  
         */
        public void RDR_GetDeviceID(IntPtr hReader, ref String buffer)
        {
            // The device ID must fit in 20 bytes, which leaves room for the documented 16-byte ID
            // and its terminator.
            byte[] outputData = new byte[20];
            outputData[0] = 0x00;
            HID_Reader_Dll.RDR_GetDeviceID(hReader, outputData);

            buffer = HID_Reader_Dll.ByteToString(outputData, m_format);
        }

        /**
          * <summary>sets the broadcast flag</summary>
          * <param name="hReader">handle to reader</param>
          * <param name="broadcast">0=broadcast unchecked, 1=broadcast checked</param>
          */
        public void RDR_SetBroadcast(IntPtr hReader, byte broadcast)
        {
            HID_Reader_Dll.RDR_SetBroadcast(hReader, broadcast);
        }

        /**
          * <summary>gets the broadcast flag</summary>
          * <param name="hReader">handle to reader</param>
          * <returns>0=broadcast unchecked, 1=broadcast checked</returns>
          */
        public byte RDR_GetBroadcast(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetBroadcast(hReader);
        }

        /**
         * <summary>gets the version of the DLL</summary>
         * <param name="buffer">buffer to get version information</param>  
         */
        public void RDR_GetDLLVersionStr(ref String buffer)
        {
            // Filled without a reader handle, so this works before any connection is open.
            byte[] outputData = new byte[100];
            outputData[0] = 0x00;
            HID_Reader_Dll.RDR_GetDLLVersionStr(outputData);

            buffer = HID_Reader_Dll.ByteToString(outputData, m_format);
        }

        /**
          * <summary>sets the debug state of the reader</summary>
          * <param name="hReader">handle to reader</param>
          * <param name="state">0=debug off, 1=debug on</param> 
          */
        public void RDR_SetDebugOutputState(IntPtr hReader, byte state)
        {
            HID_Reader_Dll.RDR_SetDebugOutputState(hReader, state);
        }

        /**
          * <summary>gets the debug state of the reader</summary>
          * <param name="hReader">handle to reader</param>
          * <returns>0=debug off, 1=debug on</returns> 
          */
        public byte RDR_GetDebugOutputState(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetDebugOutputState(hReader);
        }

        /**
          * <summary>fill debug output buffer</summary>
          * <param name="hReader">handle to reader</param>
          * <param name="buffer">output string buffer</param> 
          */
        public void RDR_GetDebugOutput(IntPtr hReader, ref String buffer)
        {
            // Debug output is cut at the first pair of zero bytes when ByteToString formats it.
            byte[] outputData = new byte[2048];
            outputData[0] = 0x00;
            HID_Reader_Dll.RDR_GetDebugOutput(hReader, outputData);

            buffer = HID_Reader_Dll.ByteToString(outputData, m_format);
        }

        /**
          * <summary>start a timer for timing measurements</summary>
          * <param name="hReader">handle to reader</param>
          */
        public void RDR_StartTimer(IntPtr hReader)
        {
            HID_Reader_Dll.RDR_StartTimer(hReader);
        }

        /**
          * <summary>read the timer for timing measurements</summary>
          * <param name="hReader">handle to reader</param>
          * <returns>timing in milliseconds</returns>
          */
        public System.Single RDR_GetTiming(IntPtr hReader)
        {
            // The native timer returns the bits of a float packed into an int. RDR_IntToFloat
            // reinterprets those bits rather than converting the numeric value.
            float result = 0;
            // Only meaningful after RDR_StartTimer on the same handle.
            Int32 input = HID_Reader_Dll.RDR_GetTiming(hReader);
            HID_Reader_Dll.RDR_IntToFloat(ref result, input);
            return (result);
        }


        /**
          * <summary>Get binary state of reader</summary>
          * <param name="hReader">handle to reader</param>
          * <returns>1=binary flag on, 0=binary flag off</returns>
          */
        public byte RDR_GetBinFlag(IntPtr hReader)
        {
            return HID_Reader_Dll.RDR_GetBinFlag(hReader);
        }

        /**
          * <summary>Get binary state of reader</summary>
          * <param name="hReader">handle to reader</param>
          * <returns>1=reader uses binary comm only, 0=reader uses ASCII comm only</returns>
          */
        public byte RDR_GetBinProtocol(IntPtr hReader)
        {
            // Reads the reader's protocol straight from native code. It does not change the
            // m_IsBinaryProtocol flag used for framing.
            return HID_Reader_Dll.RDR_GetBinProtocol(hReader);
        }

        /**
          * <summary>Load firmware image from hex file</summary>
          * <param name="hReader">handle to reader</param>
          * <param name="data">data array containing firmware data</param>
          * <param name="length">array length</param>
          * <param name="password">device password (16 characters)</param>
          * <param name="option">1 = reboot at the end of update</param>
          * <returns>0x80000000 of too few memory available, image length if successful</returns>
          */
        public Int32 RDR_LoadFirmware(IntPtr hReader, String data, Int32 length, String password, byte option)
        {
            // Replaced by StringToByte(data) below. The array passed to native code has
            // data.Length + 1 bytes, and length is passed separately as the size to use.
            byte[] outputData = new byte[length];
            byte[] passwordData = new byte[16];
            outputData[0] = 0x00;
            passwordData[0] = 0x00;
            outputData = HID_Reader_Dll.StringToByte(data);
            // The password is sent as a zero-terminated byte string of its own length; the
            // documented form is 16 characters.
            passwordData = HID_Reader_Dll.StringToByte(password);
            // Per the documentation, the result is the image length on success, or 0x80000000
            // (int.MinValue) when memory is short.
            return HID_Reader_Dll.RDR_LoadFirmware(hReader, outputData, length, passwordData, option);
        }

        /**
          * <summary>Init firmware update</summary>
          */
        public void RDR_InitUpdateFirmware()
        {
            // Call this before the RDR_UpdateFirmware step loop. It takes no handle, so the state
            // it sets up is not tied to a reader handle.
            HID_Reader_Dll.RDR_InitUpdateFirmware();
        }

        /**
          * <summary>Update firmware in steps until return code = 1 or error for reader</summary>
          * <summary>Can be improved by setting a shorter receive timeout with each call</summary>
          * <param name="hReader">handle to reader</param>
          * <returns>update step state</returns>
          */
        public byte RDR_UpdateFirmware(IntPtr hReader)
        {
            // Call repeatedly until it returns 1 or an error code, and use the same handle for
            // every step.
            return HID_Reader_Dll.RDR_UpdateFirmware(hReader);
        }

        /**
          * <summary>DES encrypt data</summary>
          */
        public void RDR_DESEncrypt(byte options, String key, String data, Int32 length, ref String output)
{
            // key and data are replaced by StringToByte results, so their sizes follow the input
            // strings plus a terminator. Only outputData keeps the caller's length.
            byte[] keyData = new byte[16];
            byte[] inputData = new byte[length];
            byte[] outputData = new byte[length];
            keyData[0] = 0x00;
            inputData[0] = 0x00;
            outputData[0] = 0x00;
            keyData = HID_Reader_Dll.StringToByte(key);
            inputData = HID_Reader_Dll.StringToByte(data);
            // The native call writes length bytes into outputData.
            HID_Reader_Dll.RDR_DESEncrypt(options, keyData, inputData, length, outputData);
            // All length bytes of the cipher are formatted, zeros included: as hex digits in
            // "hexa" mode, else as the chars of the same codes.
            output = m_format == "hexa" ? BitConverter.ToString(outputData).Replace("-", "")
                : new String(Array.ConvertAll(outputData, Convert.ToChar));
        }

        /**
          * <summary>DES decrypt data</summary>
          */
        public void RDR_DESDecrypt(byte options, String key, String data, Int32 length, ref String output)
{
            // Same buffer handling as RDR_DESEncrypt. The native call reads length bytes of input
            // and writes length bytes of output.
            byte[] keyData = new byte[16];
            byte[] inputData = new byte[length];
            byte[] outputData = new byte[length];
            keyData[0] = 0x00;
            inputData[0] = 0x00;
            outputData[0] = 0x00;
            keyData = HID_Reader_Dll.StringToByte(key); 
            inputData = HID_Reader_Dll.StringToByte(data);
            // The data passed in is the string's 8-bit char codes, so ciphertext must be given as
            // chars, not hex text.
            HID_Reader_Dll.RDR_DESDecrypt(options, keyData, inputData, length, outputData);
            // All length bytes are formatted, as with encryption.
            output = m_format == "hexa" ? BitConverter.ToString(outputData).Replace("-", "")
                : new String(Array.ConvertAll(outputData, Convert.ToChar));
        }

        /**
          * <summary>execute a DESFire command</summary>
          */
        public void RDR_DESFire(IntPtr hReader, byte command, String data, ref String output)
        {
            // Replaced by the zero-terminated data string below. Only outputData keeps the
            // 1024-byte size for the reply.
            byte[] inputData = new byte[1024];
            byte[] outputData = new byte[1024];
            inputData[0] = 0x00;
            outputData[0] = 0x00;
            inputData = HID_Reader_Dll.StringToByte(data);
            // The DESFire reply must fit in 1024 bytes. The returned pointer is ignored.
            HID_Reader_Dll.RDR_DESFire(hReader, command, inputData, outputData);
            output = HID_Reader_Dll.ByteToString(outputData, m_format);
        }

        /**
          * <summary>Set DESFire SAM timeout</summary>
          * <param name="timeout">timeout: 9 (~4s), 10 (~7s), 11 (~15s), 12 (~30s), 13 (~60s), 14 (~2min), 15 (~4min), 16 (~8min)</param>
          */
        public void RDR_SetDESFireSAMTimeout(byte timeout)
        {
            // The value is a code from 9 to 16, not seconds. Each step roughly doubles the wait,
            // as the table above shows. It takes no handle, so it is not set per reader.
            HID_Reader_Dll.RDR_SetDESFireSAMTimeout(timeout);
        }

        /**
          * <summary>Get DESFire SAM timeout</summary>
          * <returns>timeout: 9 (~4s), 10 (~7s), 11 (~15s), 12 (~30s), 13 (~60s), 14 (~2min), 15 (~4min), 16 (~8min)</returns>
          */
        public byte RDR_GetDESFireSAMTimeout()
        {
            return HID_Reader_Dll.RDR_GetDESFireSAMTimeout();
        }

        /*
          * <summary>Set high baudrates enable</summary>
          * <param name="enable">0=disable, 1=enable high baudrate support</param>
          */
        public void RDR_SetHighBaudrates(byte enable)
        {
            // Takes no handle, so it is not set per reader.
            HID_Reader_Dll.RDR_SetHighBaudrates(enable);
        }

        /*
          * <summary>Get high baudrates state</summary>
          * <returns>0=disable, 1=enable high baudrate support</returns>
          */
        public byte RDR_GetHighBaudrates()
        {
            return HID_Reader_Dll.RDR_GetHighBaudrates();
        }
    }
}
