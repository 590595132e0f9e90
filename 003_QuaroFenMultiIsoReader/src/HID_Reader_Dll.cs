/*
 * Declares the entry points of the native Reader.Dll library that HID_Reader calls, along with
 * three helpers that move text between .NET strings and zero-terminated byte buffers. The wrapper
 * methods turn command names and device names into bytes with StringToByte, and turn hex payloads
 * into bytes with HexStringToByte. They then pass fixed-size byte arrays to the native calls,
 * which fill them with replies. ByteToString then reads each reply back as hex digits or
 * characters, stopping at the first pair of zero bytes. Reader and communication handles are
 * opaque IntPtr values returned by the open calls and passed back unchanged.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Collections.Generic;

namespace QuaroFen.MultiIso.Reader
{
    /// <summary>
    /// Has no access modifier, so it is internal to the assembly, and every member is static.
    /// HID_Reader calls it, so the class needs no instance.
    /// </summary>
    class HID_Reader_Dll
    {
        // open reader communication as per reader
        [DllImport("Reader.Dll", EntryPoint = "RDR_OpenSingle")]
        public static extern byte RDR_OpenSingle(ref System.IntPtr hComm, ref System.IntPtr hReader, byte[] commDevice, byte autodetect,
                                     short knownReader, ref HID_Reader.presetSettings settings);
        // detect serial port
        [DllImport("Reader.Dll", EntryPoint = "RDR_DetectSerialPort")]
        public static extern Char RDR_DetectSerialPort(byte[] buffer, Int64 retBuf);
        // setup new communication
        [DllImport("Reader.Dll", EntryPoint = "RDR_OpenComm")]
        public static extern System.IntPtr RDR_OpenComm(byte[] device, byte autodetect, ref HID_Reader.presetSettings settings);
        // configure communication ext
        [DllImport("Reader.Dll", EntryPoint = "RDR_CommExtFunction")]
        public static extern void RDR_CommExtFunction(System.IntPtr hComm, int function);
        // close communication
        [DllImport("Reader.Dll", EntryPoint = "RDR_CloseComm")]
        public static extern void RDR_CloseComm(System.IntPtr hComm);
        // sleep communication (set COM port DTR and RTS line to low)
        [DllImport("Reader.Dll", EntryPoint = "RDR_SleepComm")]
        public static extern void RDR_SleepComm(System.IntPtr hComm);
        // wakeup communication (toggle COM port DTR and RTS line to wake up reader from sleep mode)
        [DllImport("Reader.Dll", EntryPoint = "RDR_WakeupComm")]
        public static extern Char RDR_WakeupComm(System.IntPtr hComm);
        // empty receive buffer
        [DllImport("Reader.Dll", EntryPoint = "RDR_EmptyCommRcvBuffer")]
        public static extern void RDR_EmptyCommRcvBuffer(System.IntPtr hComm);
        // abort continous read
        [DllImport("Reader.Dll", EntryPoint = "RDR_AbortContinuousRead")]
        public static extern void RDR_AbortContinuousRead(System.IntPtr hComm);
        /// <summary>
        /// HID_Reader.RDR_AbortContinuousReadExt passes its hReader argument here, even though this
        /// parameter is named hComm.
        /// </summary>
        [DllImport("Reader.Dll", EntryPoint = "RDR_AbortContinuousReadExt")]
        public static extern void RDR_AbortContinuousReadExt(System.IntPtr hComm);
        // set communication protocol
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetCommProtocol")]
        public static extern void RDR_SetCommProtocol(System.IntPtr hComm, byte protocol);
        // get communication protocol
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetCommProtocol")]
        public static extern byte RDR_GetCommProtocol(System.IntPtr hCom);
        // set communication baud rate
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetCommBaudRate")]
        public static extern void RDR_SetCommBaudRate(System.IntPtr hComm, int bdRate);
        // get communication baud rate
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetCommBaudRate")]
        public static extern int RDR_GetCommBaudRate(System.IntPtr hComm);
        // set communication continous read mode
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetCommContRcv")]
        public static extern void RDR_SetCommContRcv(System.IntPtr hComm, byte contReceiveMode);
        // get communication continous read mode
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetCommContRcv")]
        public static extern byte RDR_GetCommContRcv(System.IntPtr hComm);
        // set communication timeout
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetCommTimeout")]
        public static extern void RDR_SetCommTimeout(System.IntPtr hComm, int timeout);
        // get communication timeout
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetCommTimeout")]
        public static extern int RDR_GetCommTimeout(System.IntPtr hComm);
        // detect reader type
        [DllImport("Reader.Dll", EntryPoint = "RDR_DetectReader")]
        public static extern byte RDR_DetectReader(System.IntPtr hComm, byte[] buffer);
        // open specified reader
        [DllImport("Reader.Dll", EntryPoint = "RDR_OpenReader")]
        public static extern System.IntPtr RDR_OpenReader(System.IntPtr hComm, byte id, short knownReader);
        // close reader
        [DllImport("Reader.Dll", EntryPoint = "RDR_CloseReader")]
        public static extern void RDR_CloseReader(System.IntPtr hReader);
        // reset reader
        [DllImport("Reader.Dll", EntryPoint = "RDR_ResetReader")]
        public static extern void RDR_ResetReader(System.IntPtr hReader);
        // send command to reader
        [DllImport("Reader.Dll", EntryPoint = "RDR_SendCommand")]
        public static extern Int32 RDR_SendCommand(System.IntPtr hReader, byte[] command, byte[] data);
        // get data from reader
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetData")]
        public static extern System.IntPtr RDR_GetData(System.IntPtr hReader, byte[] buffer);
        // send command and get data
        [DllImport("Reader.Dll", EntryPoint = "RDR_SendCommandGetData")]
        public static extern System.IntPtr RDR_SendCommandGetData(System.IntPtr hReader, byte[] command, byte[] data, byte[] buffer);
        // get data with timeout
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetDataTimeout")]
        public static extern System.IntPtr RDR_GetDataTimeout(System.IntPtr hReader, byte[] buffer, int timeout);
        // send command and get data
        [DllImport("Reader.Dll", EntryPoint = "RDR_SendCommandGetDataTimeout")]
        public static extern System.IntPtr RDR_SendCommandGetDataTimeout(System.IntPtr hReader, byte[] command, byte[] data, byte[] buffer, int timeout);
        // set reader configuration
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetReaderConfig")]
        public static extern void RDR_SetReaderConfig(System.IntPtr hReader, ref HID_Reader.readerConfig settings);
        // get reader configuration
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetReaderConfig")]
        public static extern HID_Reader.readerConfig RDR_GetReaderConfig(System.IntPtr hReader);
        // get reader type
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetReaderType")]
        public static extern System.IntPtr RDR_GetReaderType(System.IntPtr hReader, byte[] buffer);
        // get station id
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetStationID")]
        public static extern byte RDR_GetStationID(System.IntPtr hReader);
        // is command available
        [DllImport("Reader.Dll", EntryPoint = "RDR_IsCommandAvailable")]
        public static extern byte RDR_IsCommandAvailable(System.IntPtr hReader, byte[] buffer);
        // get device id
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetDeviceID")]
        public static extern System.IntPtr RDR_GetDeviceID(System.IntPtr hReader, byte[] buffer);
        // set broadcast flag
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetBroadcast")]
        public static extern void RDR_SetBroadcast(System.IntPtr hReader, byte broadcast);
        // get broadcast flag
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetBroadcast")]
        public static extern byte RDR_GetBroadcast(System.IntPtr hReader);
        // get dll version string
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetDLLVersionStr")]
        public static extern System.IntPtr RDR_GetDLLVersionStr(byte[] buffer);
        // set debug output state
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetDebugOutputState")]
        public static extern void RDR_SetDebugOutputState(System.IntPtr hReader, byte state);
        // get debug output state
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetDebugOutputState")]
        public static extern byte RDR_GetDebugOutputState(System.IntPtr hReader);
        // get debug output
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetDebugOutput")]
        public static extern System.IntPtr RDR_GetDebugOutput(System.IntPtr hReader, byte[] buffer);
        // start timer
        [DllImport("Reader.Dll", EntryPoint = "RDR_StartTimer")]
        public static extern void RDR_StartTimer(System.IntPtr hReader);
        // read timer
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetTiming")]
        public static extern Int32 RDR_GetTiming(System.IntPtr hReader);
        // get binary mode flag
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetBinFlag")]
        public static extern byte RDR_GetBinFlag(System.IntPtr hReader);
        // get binary protocol state
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetBinProtocol")]
        public static extern byte RDR_GetBinProtocol(System.IntPtr hReader);
        // load firmware image from file
        [DllImport("Reader.Dll", EntryPoint = "RDR_LoadFirmware")]
        public static extern Int32 RDR_LoadFirmware(System.IntPtr hReader, byte[] data, int length, byte[] password, byte option);
        // init firmware update
        [DllImport("Reader.Dll", EntryPoint = "RDR_InitUpdateFirmware")]
        public static extern void RDR_InitUpdateFirmware();
        // update firmware in steps
        [DllImport("Reader.Dll", EntryPoint = "RDR_UpdateFirmware")]
        public static extern byte RDR_UpdateFirmware(System.IntPtr hReader);
        // DES encrypt
        [DllImport("Reader.Dll", EntryPoint = "RDR_DESEncrypt")]
        public static extern System.IntPtr RDR_DESEncrypt(byte options, byte[] key, byte[] data, int length, byte[] output);
        // DES decrypt
        [DllImport("Reader.Dll", EntryPoint = "RDR_DESDecrypt")]
        public static extern System.IntPtr RDR_DESDecrypt(byte options, byte[] key, byte[] data, int length, byte[] output);
        // DESFire Commands
        [DllImport("Reader.Dll", EntryPoint = "RDR_DESFire")]
        public static extern System.IntPtr RDR_DESFire(System.IntPtr hReader, byte command, byte[] data, byte[] output);
        // set DESFire SAM timeout
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetDESFireSAMTimeout")]
        public static extern void RDR_SetDESFireSAMTimeout(byte timeout);
        // get DESFire SAM timeout
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetDESFireSAMTimeout")]
        public static extern byte RDR_GetDESFireSAMTimeout();
        // convert binary int to float
        [DllImport("Reader.Dll", EntryPoint = "RDR_IntToFloat")]
        public static extern void RDR_IntToFloat(ref float dest, Int32 src);
        // set high baudrates enable
        [DllImport("Reader.Dll", EntryPoint = "RDR_SetHighBaudrates")]
        public static extern void RDR_SetHighBaudrates(byte enable);
        // get high baudrates state
        [DllImport("Reader.Dll", EntryPoint = "RDR_GetHighBaudrates")]
        public static extern byte RDR_GetHighBaudrates();

        // conversion functions
        public static string ByteToString(byte[] input, string format)
        {
            // Builds the result one byte at a time, so appends do not copy the growing string on
            // each step.
            StringBuilder sBuilder = new StringBuilder();
            // Records whether the previous byte was zero. Two zero bytes in a row mark the end of
            // the data, as in a double-null-terminated list such as the serial port list. A single
            // zero only separates items.
            bool last_was_null = false;

            //Loop through each byte of the input data
            //  and format each one as requested.
            for (int i = 0; i < input.GetLength(0); i++)
            {
                // Nonzero bytes are always formatted. Zero bytes go to the else branch, which
                // decides between separator and end.
                if (input[i] != 0x00)
                {
                    switch (format)
                    {
                        case ("hexa"):
                            sBuilder.Append(input[i].ToString("X2"));
                            break;
                        case ("char"):
                            // Convert.ToChar(byte) gives the character whose code equals the byte,
                            // so 0x41 becomes 'A' and 0xE9 becomes 'é'.
                            sBuilder.Append(Convert.ToChar(input[i]));
                            break;
                        // Any format other than "hexa" or "char" appends nothing for any byte, so
                        // such a format returns an empty string.
                        default:
                            break;
                    }
                    // A nonzero byte resets the run, so later zeros are treated as separators
                    // again.
                    last_was_null = false;
                }
                else
                {
                    // This is the second zero in a row, so the data ends here.
                    if (last_was_null)
                    {
                        switch (format)
                        {
                            case "hexa":
                                // remove last 00
                                sBuilder.Remove(sBuilder.Length - 2, 2);
                                break;
                            default:
                                break;
                        }
                        // This break sits outside the switch, so it leaves the for loop and
                        // ignores the rest of the buffer.
                        break;
                    }
                    else
                    {
                        switch (format)
                        {
                            case "hexa":
                                // A single zero is kept as "00" in hexa mode, so bytes after it
                                // keep their positions in the hex string.
                                sBuilder.Append(input[i].ToString("X2"));
                                break;
                            case "char":
                                // In char mode a single zero becomes a space. For example,
                                // {0x41,0x00,0x42,0x00,0x00} gives "A B".
                                sBuilder.Append(" ");
                                break;
                            default:
                                break;
                        }
                        // Set only after the zero has been appended. The removal above relies on
                        // that order.
                        last_was_null = true;
                    }
                }
            }
            // Trim drops spaces that came from zero bytes at either end in char mode. It also
            // drops whitespace characters decoded from data bytes at the ends, such as 0x20 or
            // 0x0A. Hex digits are never whitespace, so hexa output is unaffected. If no double
            // zero occurs, the whole buffer is read to its end.
            return (sBuilder.ToString().Trim());
        }

        /// <summary>
        /// Converts each char to one byte by keeping its low 8 bits. 'A' gives 0x41, and a char
        /// above 0xFF such as U+20AC gives 0xAC. A null input throws NullReferenceException when
        /// Length is read.
        /// </summary>
        public static byte[] StringToByte(string input)
        {
            int stringLength = input.Length;
            // One extra byte holds the zero terminator, so "COM3" becomes 5 bytes and "" becomes
            // the single byte {0x00}.
            byte[] bytesOutput = new byte[stringLength + 1];

            //Loop through each char of the input string
            for (int i = 0; i < stringLength; i++)
                bytesOutput[i] = (byte)input[i];

            // Writes the terminator explicitly. A new array already holds zeros, so this only
            // states the rule that the last byte is 0.
            bytesOutput[stringLength] = 0x00;
            return (bytesOutput);
        }

        /// <summary>
        /// Reads the input as hex digit pairs, one byte per pair, so "03A1B2C3" becomes
        /// {0x03,0xA1,0xB2,0xC3,0x00}. A pair that is not valid hex makes Convert.ToByte throw
        /// FormatException.
        /// </summary>
        public static byte[] HexStringToByte(string input)
        {
            // Integer division drops an odd trailing digit: "A1B" gives 1 pair and returns
            // {0xA1,0x00}.
            int stringLength = input.Length/2;
            // The array is one longer than the number of pairs, to hold the zero terminator. An
            // empty string yields {0x00}, which the wrappers use to send no data.
            byte[] bytesOutput = new byte[stringLength + 1];

            //Loop through each char pair of the input string
            for (int i = 0; i < stringLength; i++)
                bytesOutput[i] = Convert.ToByte(input.Substring(i * 2, 2), 16);

            // The terminator follows the data bytes. A payload byte of 0x00 looks the same as this
            // terminator to anything that reads up to the first zero.
            bytesOutput[stringLength] = 0x00;
            // Returns a new array each call. The callers replace their preallocated buffers with
            // it, so the returned length is the one the native call receives.
            return (bytesOutput);
        }
    }
}
