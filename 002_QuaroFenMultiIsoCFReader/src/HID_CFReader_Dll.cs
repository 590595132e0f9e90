/*
 * Declares the native reader entry points as static P/Invoke methods, plus helpers that move text
 * between .NET strings and the zero-terminated byte arrays those entry points take and fill.
 * Callers allocate a byte array and pass it in, the native code writes into it in place, and one
 * of the ByteToString overloads turns the result back into a string. Outgoing strings go through
 * StringToByte or HexStringToByte, both of which append a 0 terminator. The class keeps no state
 * of its own.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace QuaroFen.MultiIso.CFReader
{
    /// <summary>
    /// No import sets CallingConvention or CharSet, so the P/Invoke defaults apply and the native
    /// exports must match them.
    /// </summary>
    internal class HID_CFReader_Dll
    {
        // Basic Reader Functions
        [DllImport("CFReader.dll")]//Ctrl
        public static extern byte RDR_OpenSingle(byte[] commDevice, byte autodetect, short knownReader, ref HID_Reader.presetSettings settings);
        [DllImport("CFReader.dll")]//Ctrl
        public static extern nint RDR_DetectSerialPort(byte[] buffer);
        [DllImport("CFReader.dll")]//Ctrl
        public static extern byte RDR_GetResumeState();

        // Functions to handle the comm connection
        [DllImport("CFReader.dll")]//Comm
        public static extern byte RDR_OpenComm(byte[] device, byte autodetect, ref HID_Reader.presetSettings settings);
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_CommExtFunction(int function);
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_CloseComm();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_SleepComm();
        [DllImport("CFReader.dll")]//Comm
        public static extern char RDR_WakeupComm();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_EmptyCommRcvBuffer();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_AbortContinuousRead();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_AbortContinuousReadExt();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_SetCommProtocol(byte protocol);
        [DllImport("CFReader.dll")]//Comm
        public static extern byte RDR_GetCommProtocol();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_SetCommBaudRate(int bdRate);
        [DllImport("CFReader.dll")]//Comm
        public static extern int RDR_GetCommBaudRate();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_SetCommContRcv(byte contReceiveMode);
        [DllImport("CFReader.dll")]//Comm
        public static extern byte RDR_GetCommContRcv();
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_SetCommTimeout(int timeout);
        [DllImport("CFReader.dll")]//Comm
        public static extern int RDR_GetCommTimeout();

        // Functions to handle the reader connection
        [DllImport("CFReader.dll")]//Readers
        public static extern byte RDR_DetectReader();
        [DllImport("CFReader.dll")]//Readers
        public static extern byte RDR_OpenReader(byte id, short knownReader);
        [DllImport("CFReader.dll")]//Readers
        public static extern void RDR_CloseReader();
        [DllImport("CFReader.dll")]//Readers
        public static extern void RDR_ResetReader();
        [DllImport("CFReader.dll")]//Readers
        public static extern int RDR_SendCommand(byte[] command, byte[] data);
        [DllImport("CFReader.dll")]//Readers
        public static extern nint RDR_GetData(byte[] buffer);
        [DllImport("CFReader.dll")]//Readers
        public static extern nint RDR_SendCommandGetData(byte[] command, byte[] data, byte[] buffer); 
        [DllImport("CFReader.dll")]//Readers
        public static extern nint RDR_GetDataTimeout(byte[] buffer, int timeout); 
        [DllImport("CFReader.dll")]//Readers
        public static extern nint RDR_SendCommandGetDataTimeout(byte[] command, byte[] data, byte[] buffer, int timeout);
        [DllImport("CFReader.dll")]//Readers
        public static extern void RDR_SetReaderConfig(ref HID_Reader.readerConfig settings);
        /// <summary>
        /// Returning the struct by value relies on readerConfig matching the native struct field
        /// for field.
        /// </summary>
        [DllImport("CFReader.dll")]//Readers
        public static extern HID_Reader.readerConfig RDR_GetReaderConfig();
        [DllImport("CFReader.dll")]//Readers
        public static extern nint RDR_GetReaderType(byte[] buffer);
        [DllImport("CFReader.dll")]//Readers
        public static extern byte RDR_GetStationID();
        [DllImport("CFReader.dll")]//Readers
        public static extern byte RDR_IsCommandAvailable(byte[] buffer);
        [DllImport("CFReader.dll")]//Readers
        public static extern nint RDR_GetDeviceID(byte[] buffer);
        [DllImport("CFReader.dll")]//Readers
        public static extern void RDR_SetBroadcast(byte broadcast);
        [DllImport("CFReader.dll")]//Readers
        public static extern byte RDR_GetBroadcast();
        [DllImport("CFReader.dll")]//Readers
        public static extern nint RDR_GetDLLVersionStr(byte[] buffer);

        // Debug Functions of Readers
        [DllImport("CFReader.dll")]//Debug
        public static extern void RDR_SetDebugOutputState(byte state);
        [DllImport("CFReader.dll")]//Debug
        public static extern byte RDR_GetDebugOutputState();
        [DllImport("CFReader.dll")]//Debug
        public static extern nint RDR_GetDebugOutput(byte[] buffer);
        [DllImport("CFReader.dll")]//Debug
        public static extern void RDR_StartTimer();
        [DllImport("CFReader.dll")]//Debug
        public static extern int RDR_GetTiming();

        // Functions for firmware update
        [DllImport("CFReader.dll")]//Firmware
        public static extern byte RDR_GetBinFlag();
        [DllImport("CFReader.dll")]//Firmware
        public static extern byte RDR_GetBinProtocol();
        [DllImport("CFReader.dll")]//Firmware
        public static extern int RDR_LoadFirmware(byte[] data, int length, byte[] password, byte option);
        [DllImport("CFReader.dll")]//Firmware
        public static extern void RDR_InitUpdateFirmware();
        [DllImport("CFReader.dll")]//Firmware
        public static extern byte RDR_UpdateFirmware();

        // Crypto Functions
        [DllImport("CFReader.dll")]
        public static extern nint RDR_DESEncrypt(byte options, byte[] key, byte[] data, int length, byte[] output);
        [DllImport("CFReader.dll")]
        public static extern nint RDR_DESDecrypt(byte options, byte[] key, byte[] data, int length, byte[] output);
        [DllImport("CFReader.dll")]
        public static extern nint RDR_DESFire(byte command, byte[] data, byte[] output);
        [DllImport("CFReader.dll")]
        public static extern void RDR_SetDESFireSAMTimeout(byte timeout);
        [DllImport("CFReader.dll")]
        public static extern byte RDR_GetDESFireSAMTimeout();

        // Function for calculating readers internal reported time
        [DllImport("CFReader.dll")]//Ctrl
        public static extern void RDR_IntToFloat(ref float dest, int src);

        // Functions for handling high baudrates
        [DllImport("CFReader.dll")]//Comm
        public static extern void RDR_SetHighBaudrates(byte enable);
        [DllImport("CFReader.dll")]//Comm
        public static extern byte RDR_GetHighBaudrates();

        /// <summary>
        /// In "char" mode each non-zero byte becomes the char with that code, and in "hexa" mode it
        /// becomes two uppercase hex digits. A lone zero becomes a space or "00", and a second zero
        /// in a row ends the scan. Hexa example: {0x12,0x00,0x34,0x00,0x00} appends 12, 00, 34, 00,
        /// then drops the last 00, giving "120034". Any other format appends nothing.
        /// </summary>
        public static string ByteToString(byte[] input, string format)
        {
            StringBuilder output = new StringBuilder();
            // end is true only while the previous byte was zero, so two zeros in a row are read as
            // the end of the data.
            bool end = false;

            for (int i = 0; i < input.GetLength(0); i++)
            {
                if (input[i] != 0)
                {
                    switch (format)
                    {
                        case "char":
                            output.Append(Convert.ToChar(input[i]));
                            break;
                        case "hexa":
                            output.Append(input[i].ToString("X2"));
                            break;
                    }
                    end = false;
                }
                else
                {
                    if (end)
                    {
                        if (format == "hexa")
                        {
                            // The first zero of the pair already appended 00, so it is removed to
                            // keep the terminator out of the hex text.
                            output.Remove(output.Length - 2, 2); // Remove Zero
                        }
                        break;
                    }
                    else
                    {
                        switch (format)
                        {
                            case "char":
                                output.Append(" ");
                                break;
                            case "hexa":
                                output.Append(input[i].ToString("X2"));
                                break;
                        }
                    }
                    end = true;
                }
            }
            // Trim strips the spaces from lone zeros at either end, but also strips real
            // whitespace bytes such as 0x20 there.
            return output.ToString().Trim();
        }

        /// <summary>
        /// Copies each char's low 8 bits and appends a 0 terminator: "AB" gives {0x41,0x42,0x00}
        /// and "" gives {0x00}. A null input throws at input.Length.
        /// </summary>
        public static byte[] StringToByte(string input)
        {
            int len = input.Length;
            byte[] output = new byte[len + 1];
            for (int i = 0; i < len; i++)
            {
                output[i] = (byte)input[i];
            }
            output[len] = 0;
            return output;
        }

        /// <summary>
        /// Parses hex digit pairs and appends a 0 terminator: "0A1F" gives {0x0A,0x1F,0x00}. An odd
        /// last digit is dropped by the integer division, and a non-hex pair makes Convert.ToByte
        /// throw FormatException.
        /// </summary>
        public static byte[] HexStringToByte(string input)
        {
            int len = input.Length / 2;
            byte[] output = new byte[len + 1];
            for (int i = 0; i < len; ++i)
            {
                output[i] = Convert.ToByte(input.Substring(i * 2, 2), 16);
            }
            output[len] = 0;
            return output;
        }

        /// <summary>
        /// Keeps every byte as a char, zeros as NUL, and stops after the second zero of a pair, so
        /// {0x41,0x00,0x42,0x00,0x00} yields "A\0B\0\0". Without such a pair the whole array is
        /// converted, and nothing is trimmed.
        /// </summary>
        public static string ByteToString(byte[] input)
        {
            StringBuilder output = new StringBuilder();
            bool end = false;

            for (int i = 0; i < input.GetLength(0); i++)
            {
                if (input[i] != 0)
                {
                    output.Append(Convert.ToChar(input[i]));
                    end = false;
                }
                else
                {
                    // Appending before the end check keeps both terminator zeros in the result.
                    output.Append(Convert.ToChar(0));
                    if (end)
                    {
                        break;
                    }
                    end = true;
                }
            }
            return output.ToString();
        }
    }
}
