/*
 * Wraps the native entry points in instance methods that take and return .NET strings. Outgoing
 * strings become zero-terminated byte arrays, and replies are read into fixed-size buffers and
 * converted back to text. A successful RDR_OpenSingle or RDR_OpenReader records whether the reader
 * uses the binary protocol. The send and receive methods use that flag to choose how command data
 * is encoded and how replies are formatted, so one of those opens should come first; until then
 * the flag is false and all traffic takes the text path.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace QuaroFen.MultiIso.CFReader
{
    public class HID_Reader
    {
        // In this layer an ASCIIZ string is converted to byte arrays
        // readers answers are ASCIIZ converted back to string while
        // keeping the 0x00 ending 'ASCIIZ' style
        private bool m_IsBinaryProtocol;

        //----------------------------


        public byte RDR_OpenSingle(string commDevice, byte autodetect, short knownReader, presetSettings settings)
        {
            byte[] serialDevice = new byte[15];
            serialDevice[0] = 0;

            // The zero-terminated copy is sized to the string, so the 15-byte array above does not
            // limit the device name.
            serialDevice = HID_CFReader_Dll.StringToByte(commDevice);
            
            // settings is this method's own copy of the caller's struct, so native writes into it
            // never reach the caller. Only an exact 1 counts as success; any other value returns
            // 0.
            if (HID_CFReader_Dll.RDR_OpenSingle(serialDevice, autodetect, knownReader, ref settings) == 1)
            {
                if (Convert.ToBoolean(HID_CFReader_Dll.RDR_GetBinProtocol()))
                {
                    m_IsBinaryProtocol = true;
                }
                else
                {
                    m_IsBinaryProtocol = false;
                }

                return 1;
            }
            return 0;
        }

        public void RDR_DetectSerialPort(ref string buffer) 
        {
            byte[] cBuffer = new byte[514];
            cBuffer[0] = 0;
            
            // The native return value is discarded, and the single-argument ByteToString keeps the
            // NUL terminator pair in the text returned through buffer.
            HID_CFReader_Dll.RDR_DetectSerialPort(cBuffer);
            buffer = HID_CFReader_Dll.ByteToString(cBuffer);
        }

        public byte RDR_GetResumeState() 
        {
            return HID_CFReader_Dll.RDR_GetResumeState();
        }
  
        public byte RDR_OpenComm(string device, byte autodetect, presetSettings settings)
        {
            byte[] comPort = new byte[15];
            comPort[0] = 0;

            comPort = HID_CFReader_Dll.StringToByte(device);
            
            return HID_CFReader_Dll.RDR_OpenComm(comPort, autodetect, ref settings);
        }

        public void RDR_CloseComm()
        {
            HID_CFReader_Dll.RDR_CloseComm(); 
        }
        
        public void RDR_CommExtFunction(int function)
        {
            HID_CFReader_Dll.RDR_CommExtFunction(function);
        }

        public void RDR_SleepComm()
        {
            HID_CFReader_Dll.RDR_SleepComm();
        }
    
        public char RDR_WakeupComm()
        {
            return HID_CFReader_Dll.RDR_WakeupComm();
        }
        
        public void RDR_EmptyCommRcvBuffer()
        {
            HID_CFReader_Dll.RDR_EmptyCommRcvBuffer();
        }
   
        public void RDR_AbortContinuousRead()
        {
            HID_CFReader_Dll.RDR_AbortContinuousRead(); 
        }

        public void RDR_AbortContinuousReadExt()
        {
            HID_CFReader_Dll.RDR_AbortContinuousReadExt();
        }

        public void RDR_SetCommProtocol(byte protocol)
        {
            HID_CFReader_Dll.RDR_SetCommProtocol(protocol); 
        }
        
        public byte RDR_GetCommProtocol()
        {
            return HID_CFReader_Dll.RDR_GetCommProtocol();
        }

        public void RDR_SetCommBaudRate(int bdRate)
        {
            HID_CFReader_Dll.RDR_SetCommBaudRate(bdRate);
        }
        
        public int RDR_GetCommBaudRate()
        {
            return HID_CFReader_Dll.RDR_GetCommBaudRate();
        }

        public void RDR_SetCommContRcv(byte contReceiveMode)
        {
            HID_CFReader_Dll.RDR_SetCommContRcv(contReceiveMode); 
        }
        public byte RDR_GetCommContRcv()
        {
            return HID_CFReader_Dll.RDR_GetCommContRcv(); 
        }
       
        public void RDR_SetCommTimeout(int timeout)
        {
            HID_CFReader_Dll.RDR_SetCommTimeout(timeout); 
        }

        public int RDR_GetCommTimeout()
        {
            return HID_CFReader_Dll.RDR_GetCommTimeout();
        }

        //-------------------------------

        public byte RDR_DetectReader()
        {
            return HID_CFReader_Dll.RDR_DetectReader(); 
        }

        public byte RDR_OpenReader(byte id, short knownReader)
        {
            if (HID_CFReader_Dll.RDR_OpenReader(id, knownReader) == 1)
            {
                // The flag is read only after a successful open, so after a failed open the
                // previous connection's setting stays in force.
                m_IsBinaryProtocol = Convert.ToBoolean(HID_CFReader_Dll.RDR_GetBinProtocol());
                return 1;
            }
            return 0;
        }

        public void RDR_CloseReader() 
        {
            HID_CFReader_Dll.RDR_CloseReader(); 
        }

        public void RDR_ResetReader() 
        {
            HID_CFReader_Dll.RDR_ResetReader(); 
        }

        /// <summary>
        /// Binary mode expects non-empty data to already be hex digits and adds a byte-count
        /// prefix. In text mode, or with empty data in either mode, each character is sent as its
        /// ASCII byte. Both paths build a hex string that HexStringToByte turns into bytes with a 0
        /// terminator.
        /// </summary>
        public void RDR_SendCommand(string command, string data)
        {
            byte[] cCommand = HID_CFReader_Dll.StringToByte(command);
            byte[] cData = new byte[1024];

            byte[] charValues;
            
            if (m_IsBinaryProtocol && data.Length > 0)
            {
                // The prefix is the byte count as two hex digits: "A1B2C3" holds 3 bytes, becomes
                // "03A1B2C3" and is sent as {0x03,0xA1,0xB2,0xC3,0x00}. Data of 512 or more hex
                // digits makes Convert.ToByte throw OverflowException.
                data = Convert.ToByte(data.Length / 2).ToString("X2") + data;
            }
            else
            {
                // Encoding.ASCII replaces non-ASCII characters with '?', and the hex round trip
                // gives back the same bytes: "AB" becomes "4142" and then {0x41,0x42,0x00}.
                charValues = System.Text.Encoding.ASCII.GetBytes(data);
                data = "";
                foreach (byte c in charValues)
                {
                    data += c.ToString("X2");
                }
            }
            
            cData = HID_CFReader_Dll.HexStringToByte(data);
            
            // The native int result is not passed on to the caller.
            HID_CFReader_Dll.RDR_SendCommand(cCommand, cData); 
        }

        public void RDR_GetData(ref string buffer) 
        {
            byte[] cBuffer = new byte[1024];
            cBuffer[0] = 0;

            HID_CFReader_Dll.RDR_GetData(cBuffer);
            if (m_IsBinaryProtocol)
            {
                // Shifts the reply left by one so the first byte the native call wrote is dropped;
                // Array.Copy handles the overlap within one array. Example:
                // {0x02,0xAB,0xCD,0x00,0x00} becomes {0xAB,0xCD,0x00,0x00,…}, which formats as
                // "ABCD".
                Array.Copy(cBuffer, 1, cBuffer, 0, cBuffer.Length - 1);
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "hexa");
            }
            else
            {
                // Text replies have lone zeros turned into spaces and the result trimmed, unlike
                // the ASCIIZ-style conversion used by the other buffer readers here.
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "char");
            }
        }

        /// <summary>
        /// Encodes data the same way as RDR_SendCommand and formats the reply the same way as
        /// RDR_GetData; the reply has to fit the 1024-byte buffer.
        /// </summary>
        public void RDR_SendCommandGetData(string command, string data, ref string buffer)
        {
            byte[] cCommand = HID_CFReader_Dll.StringToByte(command);
            
            byte[] cData = null;
            byte[] cBuffer = new byte[1024];

            byte[] charValues;

            if (m_IsBinaryProtocol && data.Length > 0)
            {
                data = Convert.ToByte(data.Length / 2).ToString("X2") + data;
            }
            else
            {
                charValues = System.Text.Encoding.ASCII.GetBytes(data);
                data = "";
                foreach (byte c in charValues)
                {
                    data += c.ToString("X2");
                }
            }
            
            cData = HID_CFReader_Dll.HexStringToByte(data);
            
            HID_CFReader_Dll.RDR_SendCommandGetData(cCommand, cData, cBuffer);
            
            if (m_IsBinaryProtocol && cBuffer.Length > 0)
            {
                Array.Copy(cBuffer, 1, cBuffer, 0, cBuffer.Length - 1);
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "hexa");
            }
            else
            {
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "char");
            }
        }

        /// <summary>
        /// Formats the reply the same way as RDR_GetData; timeout goes to the native call
        /// unchanged.
        /// </summary>
        public void RDR_GetDataTimeout(ref string buffer, int timeout) 
        {
            byte[] cBuffer = new byte[1024];
            cBuffer[0] = 0;

            HID_CFReader_Dll.RDR_GetDataTimeout(cBuffer, timeout);

            if (m_IsBinaryProtocol && cBuffer.Length > 0)
            {
                Array.Copy(cBuffer, 1, cBuffer, 0, cBuffer.Length - 1);
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "hexa");
            }
            else
            {
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "char");
            }
        }

        /// <summary>
        /// Combines the RDR_SendCommand encoding with the RDR_GetData reply formatting, passing
        /// timeout through unchanged.
        /// </summary>
        public void RDR_SendCommandGetDataTimeout(string command, string data, ref string buffer, int timeout)
        {
            byte[] cCommand = HID_CFReader_Dll.StringToByte(command);
            
            byte[] cData = null;
            byte[] cBuffer = new byte[1024];

            byte[] charValues;

            if (m_IsBinaryProtocol && data.Length > 0)
            {
                data = Convert.ToByte(data.Length / 2).ToString("X2") + data;
            }
            else
            {
                charValues = System.Text.Encoding.ASCII.GetBytes(data);
                data = "";
                foreach (byte c in charValues)
                {
                    data += c.ToString("X2");
                }                
            }
            
            cData = HID_CFReader_Dll.HexStringToByte(data);
            
            HID_CFReader_Dll.RDR_SendCommandGetDataTimeout(cCommand, cData, cBuffer, timeout);
            
            if (m_IsBinaryProtocol && cBuffer.Length > 0)
            {
                Array.Copy(cBuffer, 1, cBuffer, 0, cBuffer.Length - 1);
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "hexa");
            }
            else
            {
                buffer = HID_CFReader_Dll.ByteToString(cBuffer, "char");
            }
        }

        public void RDR_SetReaderConfig(ref readerConfig settings)
        {
            HID_CFReader_Dll.RDR_SetReaderConfig(ref settings); 
        }
        
        /// <summary>
        /// Built from the separate baud rate, protocol and station ID getters. C# requires every
        /// field of a local struct to be assigned before it is returned, so a field added to
        /// readerConfig must also be set here.
        /// </summary>
        public readerConfig RDR_GetReaderConfig() 
        {
            readerConfig settings;
            settings.baudRate = HID_CFReader_Dll.RDR_GetCommBaudRate();
            settings.protocol = HID_CFReader_Dll.RDR_GetCommProtocol();
            settings.stationID = HID_CFReader_Dll.RDR_GetStationID();
            return settings;
        }

        public void RDR_GetReaderType(ref string buffer) 
        { 
            // The reader type text and its terminator have to fit in these 100 bytes.
            byte[] cBuffer = new byte[100];
            cBuffer[0] = 0;
            
            HID_CFReader_Dll.RDR_GetReaderType(cBuffer);
            buffer = HID_CFReader_Dll.ByteToString(cBuffer); 
        }

        public byte RDR_GetStationID()
        {
            return HID_CFReader_Dll.RDR_GetStationID(); 
        }

        public byte RDR_IsCommandAvailable(string command) 
        {
            byte[] cBuffer = new byte[514];
            
            cBuffer[0] = 0;
            cBuffer = HID_CFReader_Dll.StringToByte(command);
            
            return HID_CFReader_Dll.RDR_IsCommandAvailable(cBuffer); 
        }

        public void RDR_GetDeviceID(ref string buffer)
        {
            // 22 bytes are reserved for the device ID and its terminator.
            byte[] cBuffer = new byte[22];
            cBuffer[0] = 0;

            HID_CFReader_Dll.RDR_GetDeviceID(cBuffer);
            buffer = HID_CFReader_Dll.ByteToString(cBuffer);
        }

        public void RDR_SetBroadcast(byte broadcast)
        {
            HID_CFReader_Dll.RDR_SetBroadcast(broadcast);
        }
        public byte RDR_GetBroadcast()
        {
            return HID_CFReader_Dll.RDR_GetBroadcast();
        }
        
        public void RDR_GetDLLVersionStr(ref string buffer)
        {
            byte[] cBuffer = new byte[100];
            cBuffer[0] = 0;

            HID_CFReader_Dll.RDR_GetDLLVersionStr(cBuffer);
            buffer = HID_CFReader_Dll.ByteToString(cBuffer); 
        }

        public void RDR_SetDebugOutputState(byte state) 
        {
            HID_CFReader_Dll.RDR_SetDebugOutputState(state); 
        }
        
        public byte RDR_GetDebugOutputState() 
        {
            return HID_CFReader_Dll.RDR_GetDebugOutputState();
        }

        public void RDR_GetDebugOutput(ref string buffer)
        {
            // At 2048 bytes, this is the largest reply buffer in the class.
            byte[] cBuffer = new byte[2048];
            cBuffer[0] = 0;

            HID_CFReader_Dll.RDR_GetDebugOutput(cBuffer);
            buffer = HID_CFReader_Dll.ByteToString(cBuffer);
        }

        public void RDR_StartTimer() 
        {
            HID_CFReader_Dll.RDR_StartTimer(); 
        }

        /// <summary>
        /// The raw int is turned into a float by the native RDR_IntToFloat through the ref
        /// argument; timing starts at 0 so it holds a defined value before that call.
        /// </summary>
        public float RDR_GetTiming() 
        {
            float timing = 0; 
            int readerTiming = HID_CFReader_Dll.RDR_GetTiming();
            HID_CFReader_Dll.RDR_IntToFloat(ref timing, readerTiming);
            return timing;
        }

        public byte RDR_GetBinFlag() 
        {
            return HID_CFReader_Dll.RDR_GetBinFlag();
        }

        public byte RDR_GetBinProtocol() 
        {
            return HID_CFReader_Dll.RDR_GetBinProtocol(); 
        }

        //---------------------------------------

        public int RDR_LoadFirmware(string data, int length, string password, byte option) 
        {
            // The arrays passed on are the StringToByte copies, each sized to its string plus a
            // terminator, while length goes to the native call as given. A length of 0 makes
            // cData[0] throw IndexOutOfRangeException, and a negative length throws
            // OverflowException at allocation.
            byte[] cData = new byte[length];
            byte[] cPassword = new byte[16];
            cData[0] = 0;
            cPassword[0] = 0;
            cData = HID_CFReader_Dll.StringToByte(data);
            cPassword = HID_CFReader_Dll.StringToByte(password);
            return HID_CFReader_Dll.RDR_LoadFirmware(cData, length, cPassword, option);
        }

        public void RDR_InitUpdateFirmware() 
        {
            HID_CFReader_Dll.RDR_InitUpdateFirmware();
        }
        
        public byte RDR_UpdateFirmware() 
        {
            return HID_CFReader_Dll.RDR_UpdateFirmware();
        }

        //-------------------------------------------------------

        public void RDR_DESEncrypt(byte options, string key, string data, int length, ref string output) 
        {
            // Only cOutput keeps its size of length bytes and receives the native result; cKey and
            // cData become zero-terminated copies of the strings. A length of 0 throws at
            // cData[0].
            byte[] cKey = new byte[16];
            byte[] cData = new byte[length];
            byte[] cOutput = new byte[length];
            cKey[0] = 0;
            cData[0] = 0;
            cOutput[0] = 0;
            cKey = HID_CFReader_Dll.StringToByte(key);
            cData = HID_CFReader_Dll.StringToByte(data);
            HID_CFReader_Dll.RDR_DESEncrypt(options, cKey, cData, length, cOutput);
            // Every one of the length bytes is kept, zeros included.
            output = new string(Array.ConvertAll(cOutput, Convert.ToChar));
        }

        public void RDR_DESDecrypt(byte options, string key, string data, int length, ref string output) 
        {
            byte[] cKey = new byte[16];
            byte[] cData = new byte[length];
            byte[] cOutput = new byte[length];
            cKey[0] = 0;
            cData[0] = 0;
            cOutput[0] = 0;
            cKey = HID_CFReader_Dll.StringToByte(key);
            cData = HID_CFReader_Dll.StringToByte(data);
            HID_CFReader_Dll.RDR_DESDecrypt(options, cKey, cData, length, cOutput);
            // Decodes the same way as RDR_DESEncrypt, one char per output byte.
            output = new string(Array.ConvertAll(cOutput, Convert.ToChar));
        }

        public void RDR_DESFire(byte command, string data, ref string output) 
        {
            byte[] cData = new byte[514];
            byte[] cOutput = new byte[514];
            cData[0] = 0;
            cOutput[0] = 0;
            // The reply goes through the ASCIIZ-style converter, so it ends after the first pair
            // of consecutive zero bytes and later bytes are not returned.
            cData = HID_CFReader_Dll.StringToByte(data);
            HID_CFReader_Dll.RDR_DESFire(command, cData, cOutput);
            output = HID_CFReader_Dll.ByteToString(cOutput);
        }

        public void RDR_SetDESFireSAMTimeout(byte timeout) 
        {
            HID_CFReader_Dll.RDR_SetDESFireSAMTimeout(timeout);
        }
        
        public byte RDR_GetDESFireSAMTimeout() 
        {
            return HID_CFReader_Dll.RDR_GetDESFireSAMTimeout();
        }

        public void RDR_SetHighBaudrates(byte enable)
        {
            HID_CFReader_Dll.RDR_SetHighBaudrates(enable);
        }
        
        public byte RDR_GetHighBaudrates()
        {
            return HID_CFReader_Dll.RDR_GetHighBaudrates();
        }

        public byte CLRDTR = 0x06;
        public byte CLRRTS = 0x04;
        public byte SETDTR = 0x05;
        public byte SETRTS = 0x03;

        /// <summary>
        /// C# structs default to sequential layout, so this field order, two 32-bit ints, is what
        /// the native open calls read.
        /// </summary>
        public struct presetSettings
        {
            public int baudRate;
            public int protocol;
        }

        /// <summary>
        /// The field order and sizes, int then byte then byte, define the layout shared with
        /// RDR_SetReaderConfig and the struct-returning import.
        /// </summary>
        public struct readerConfig
        {
            public int baudRate;
            public byte protocol;
            public byte stationID;
        }
    }
}
