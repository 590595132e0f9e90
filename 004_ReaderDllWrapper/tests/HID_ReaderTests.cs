/*
 * Exercises the ReaderDllWrapper HID_Reader, a handle-based API with a port handle and a reader
 * handle. Every non-empty text reply comes back in the form built by Hex: each byte in lowercase
 * hex without a leading zero, followed by a space. An empty reply stays empty, so an empty string
 * still means nothing answered. Tests open the simulated port SIMULATION through Open, adding a
 * colon and hex UID when a card should be present, and Dispose closes the port handle. In binary
 * protocol, data goes out as raw characters and replies keep their leading length byte.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Xunit;

namespace ReaderDllWrapper.Tests
{
    public class HID_ReaderTests : IDisposable
    {
        const string Port = "SIMULATION:04A1B2C3";
        readonly HID_Reader reader = new HID_Reader();
        IntPtr hComm, hReader;

        static HID_Reader.presetSettings Settings(int baudRate, int protocol) =>
            new HID_Reader.presetSettings { baudRate = baudRate, protocol = protocol };

        /// <summary>
        /// Always opens at 9600 baud; only protocol and autodetect vary.
        /// </summary>
        byte Open(string port, int protocol = 0, byte autodetect = 0) =>
            reader.RDR_OpenSingle(ref hComm, ref hReader, port, autodetect, 0, Settings(9600, protocol));

        // The wrapper's form of a reply: each byte in lowercase hex with no padding, then a space.
        static string Hex(string text) => string.Concat(text.Select(c => ((byte)c).ToString("x") + " "));

        /// <summary>
        /// Returns the hex-form select reply, or an empty string when nothing answers.
        /// </summary>
        string Select()
        {
            string reply = null;
            reader.RDR_SendCommandGetData(hReader, "select", "", ref reply);
            return reply;
        }

        public void Dispose() => reader.RDR_CloseComm(hComm);

        [Fact]
        public void OpensAndClosesThePortAndItsReader()
        {
            string ports = null, reply = null;
            // Detection takes a buffer size of 514 and returns '1'. The port list comes back
            // hex-encoded like any reply.
            Assert.Equal('1', reader.RDR_DetectSerialPort(ref ports, 514));
            Assert.Equal(Hex("SIMULATION"), ports);
            Assert.Equal(1, Open(Port));
            Assert.NotEqual(IntPtr.Zero, hReader);
            reader.RDR_CloseComm(hComm);
            Assert.Equal("", Select());

            hComm = reader.RDR_OpenComm(Port, 0, Settings(9600, 0));
            // The device ID and firmware text are hex-encoded too, so 'S' appears as "53 ".
            Assert.Equal(Hex("SIMULATION-00001FW 1.00.0000"), reader.RDR_DetectReader(hComm));
            hReader = reader.RDR_OpenReader(hComm, 7, 0);
            Assert.Equal(7, reader.RDR_GetStationID(hReader));
            reader.RDR_SendCommand(hReader, "select", "");
            // Resetting between sending and fetching discards the pending reply.
            reader.RDR_ResetReader(hReader);
            reader.RDR_GetData(hReader, ref reply);
            Assert.Equal("", reply);
            reader.RDR_CloseReader(hReader);
            Assert.Equal(0, reader.RDR_IsCommandAvailable(hReader, "select"));
        }

        [Fact]
        public void KeepsPortSettingsAndSleepsAndWakesTheReader()
        {
            Open(Port);
            reader.RDR_SetCommProtocol(hComm, 1);
            Assert.Equal(1, reader.RDR_GetCommProtocol(hComm));
            reader.RDR_SetCommTimeout(hComm, 250);
            Assert.Equal(250, reader.RDR_GetCommTimeout(hComm));
            // 57600 is accepted without high baud rates; 921600 is ignored until
            // SetHighBaudrates(1).
            reader.RDR_SetCommBaudRate(hComm, 57600);
            reader.RDR_SetCommBaudRate(hComm, 921600);
            Assert.Equal(57600, reader.RDR_GetCommBaudRate(hComm));
            reader.RDR_SetHighBaudrates(1);
            reader.RDR_SetCommBaudRate(hComm, 921600);
            Assert.Equal(921600, reader.RDR_GetCommBaudRate(hComm));
            Assert.Equal(1, reader.RDR_GetHighBaudrates());
            reader.RDR_SetHighBaudrates(0);
            reader.RDR_SetCommContRcv(hComm, 1);
            Assert.Equal(1, reader.RDR_GetCommContRcv(hComm));
            reader.RDR_AbortContinuousRead(hComm);
            Assert.Equal(0, reader.RDR_GetCommContRcv(hComm));
            reader.RDR_SetCommContRcv(hComm, 1);
            // The extended abort takes the reader handle yet clears continuous receive on its
            // port.
            reader.RDR_AbortContinuousReadExt(hReader);
            Assert.Equal(0, reader.RDR_GetCommContRcv(hComm));

            reader.RDR_SleepComm(hComm);
            Assert.Equal("", Select());
            Assert.Equal('1', reader.RDR_WakeupComm(hComm));
            // Function numbers 4 then 6 silence the reader, and 5 on its own brings replies back.
            reader.RDR_CommExtFunction(hComm, 4);
            reader.RDR_CommExtFunction(hComm, 6);
            Assert.Equal("", Select());
            reader.RDR_CommExtFunction(hComm, 5);
            Assert.Equal(Hex("04A1B2C3"), Select());
            reader.RDR_SendCommand(hReader, "select", "");
            reader.RDR_EmptyCommRcvBuffer(hComm);
            string reply = null;
            reader.RDR_GetData(hReader, ref reply);
            Assert.Equal("", reply);
        }

        [Fact]
        public void SendsCommandsAndGetsRepliesInAsciiProtocol()
        {
            Open(Port, protocol: 0);
            string reply = null;
            reader.RDR_SendCommand(hReader, "echo", "hello");
            reader.RDR_GetData(hReader, ref reply);
            // "hello" becomes 68 65 6c 6c 6f, each byte followed by a space, the last included.
            Assert.Equal("68 65 6c 6c 6f ", reply);
            reader.RDR_SendCommand(hReader, "echo", "abc");
            reader.RDR_GetDataTimeout(hReader, ref reply, 100);
            Assert.Equal(Hex("abc"), reply);
            reader.RDR_SendCommandGetDataTimeout(hReader, "select", "", ref reply, 100);
            Assert.Equal(Hex("04A1B2C3"), reply);
        }

        [Fact]
        public void SendsBinaryDataAsItIsAndKeepsTheReplysLengthByte()
        {
            Open(Port, protocol: 1);
            // The select reply is kept whole: length byte 4, then 4 a1 b2 c3. A byte below 0x10
            // prints as one digit, so 0x04 shows as 4.
            Assert.Equal("4 4 a1 b2 c3 ", Select());
            string reply = null;
            // Binary data is passed as raw characters, not hex text, so 0x02 0x0A 0x1B echo as 2 a
            // 1b.
            reader.RDR_SendCommandGetData(hReader, "echo", "\x02\x0A\x1B", ref reply);
            Assert.Equal("2 a 1b ", reply);
            reader.RDR_SendCommand(hReader, "echo", "\x01\xEE");
            reader.RDR_GetDataTimeout(hReader, ref reply, 100);
            Assert.Equal("1 ee ", reply);
        }

        [Fact]
        public void ReportsTheReadersIdentityAndKeepsItsConfiguration()
        {
            string text = null;
            reader.RDR_GetDLLVersionStr(ref text);
            // The version text is available, hex-encoded, before any port is opened.
            Assert.StartsWith(Hex("Reader.Dll stand-in"), text);
            Open(Port, protocol: 1);
            reader.RDR_GetReaderType(hReader, ref text);
            Assert.Equal(Hex("SIMULATION NO-1"), text);
            reader.RDR_GetDeviceID(hReader, ref text);
            Assert.Equal(Hex("SIMULATION-00001"), text);
            Assert.Equal(1, reader.RDR_IsCommandAvailable(hReader, "select"));
            // Here reset is reported as 2.
            Assert.Equal(2, reader.RDR_IsCommandAvailable(hReader, "reset"));
            reader.RDR_SetBroadcast(hReader, 1);
            Assert.Equal(1, reader.RDR_GetBroadcast(hReader));

            var config = new HID_Reader.readerConfig { baudRate = 38400, protocol = 1, stationID = 42 };
            // The written configuration reads back at once, baud rate included.
            reader.RDR_SetReaderConfig(hReader, ref config);
            var read = reader.RDR_GetReaderConfig(hReader);
            Assert.Equal((38400, 1, 42), (read.baudRate, read.protocol, read.stationID));
            // Autodetect finds the port at the stored 38400; 9600 is then written back as the
            // stored rate, the rate Open uses.
            Open(Port, protocol: 1, autodetect: 1);
            Assert.Equal(38400, reader.RDR_GetCommBaudRate(hComm));
            config.baudRate = 9600;
            reader.RDR_SetReaderConfig(hReader, ref config);
        }

        [Fact]
        public void LogsCommandsAndRepliesAndMeasuresTime()
        {
            Open(Port, protocol: 1);
            Assert.Equal(1, reader.RDR_GetBinProtocol(hReader));
            Assert.Equal(0, reader.RDR_GetBinFlag(hReader));
            reader.RDR_SetDebugOutputState(hReader, 1);
            Assert.Equal(1, reader.RDR_GetDebugOutputState(hReader));
            Select();
            reader.RDR_SetDebugOutputState(hReader, 0);
            string log = null;
            reader.RDR_GetDebugOutput(hReader, ref log);
            // The debug log is hex-encoded too, its newlines showing as "a ".
            Assert.Equal(Hex("> select 00\n< 0404A1B2C3\n"), log);
            reader.RDR_GetDebugOutput(hReader, ref log);
            // A read log is emptied, and the empty result stays an empty string rather than any
            // hex.
            Assert.Equal("", log);

            reader.RDR_StartTimer(hReader);
            Thread.Sleep(200);
            // Timing is in milliseconds: 200 ms of sleep must read between 190 and 5000.
            Assert.InRange(reader.RDR_GetTiming(hReader), 190f, 5000f);
        }

        [Fact]
        public void UpdatesFirmwareBlockByBlock()
        {
            Open(Port);
            string image = new string('F', 100);
            Assert.Equal(100, reader.RDR_LoadFirmware(hReader, image, image.Length, "password", 1));
            // InitUpdateFirmware takes no handle but still sets the bin flag read through hReader.
            reader.RDR_InitUpdateFirmware();
            Assert.Equal(1, reader.RDR_GetBinFlag(hReader));
            Assert.Equal(0, reader.RDR_UpdateFirmware(hReader));
            // The second block call returns 1. After the reader is closed, the call returns 254.
            Assert.Equal(1, reader.RDR_UpdateFirmware(hReader));
            Assert.Equal(0, reader.RDR_GetBinFlag(hReader));
            reader.RDR_CloseReader(hReader);
            Assert.Equal(254, reader.RDR_UpdateFirmware(hReader));
        }

        [Fact]
        public void EncryptsWithDotNetsDesAndDecryptsBack()
        {
            using var des = DES.Create();
            des.Key = Encoding.ASCII.GetBytes("secretk8");
            // Local reference: one-block ECB DES without padding, with bytes mapped to characters
            // through Latin-1.
            string Des(string data) => Encoding.Latin1.GetString(des.EncryptEcb(Encoding.Latin1.GetBytes(data), PaddingMode.None));
            string cipher = null, plain = null;
            reader.RDR_DESEncrypt(2, "secretk8", "8 bytes!", 8, ref cipher);
            Assert.Equal(Hex(Des("8 bytes!")), cipher);
            // The cipher is passed as raw Latin-1 characters, and both encryption and decryption
            // results come back hex-encoded.
            reader.RDR_DESDecrypt(2, "secretk8", Des("8 bytes!"), 8, ref plain);
            Assert.Equal(Hex("8 bytes!"), plain);
            // Cipher and plain text may hold zero bytes; every byte of both comes back.
            reader.RDR_DESEncrypt(2, "secretk8", "pw022431", 8, ref cipher);
            Assert.Equal(Hex(Des("pw022431")), cipher);
            reader.RDR_DESDecrypt(2, "secretk8", Des("AB\0\0CDEF"), 8, ref plain);
            // All eight bytes appear, the two zero bytes as "0 0 ", giving 41 42 0 0 43 44 45 46.
            Assert.Equal(Hex("AB\0\0CDEF"), plain);

            Open(Port);
            string output = null;
            reader.RDR_DESFire(hReader, 0x5A, "AB", ref output);
            // The command byte 0x5A leads the echoed data: 5a 41 42.
            Assert.Equal(Hex("ZAB"), output);
            reader.RDR_SetDESFireSAMTimeout(12);
            Assert.Equal(12, reader.RDR_GetDESFireSAMTimeout());
        }

        [Fact]
        public void APortWithNoReaderGivesZeroHandles()
        {
            Assert.Equal(0, Open("Com1"));
            // A failed open leaves both ref handles at zero.
            Assert.Equal((IntPtr.Zero, IntPtr.Zero), (hComm, hReader));
            Assert.Equal(IntPtr.Zero, reader.RDR_OpenComm("Com1", 0, Settings(9600, 0)));
            // Opening a reader on a zero port handle also gives IntPtr.Zero.
            Assert.Equal(IntPtr.Zero, reader.RDR_OpenReader(IntPtr.Zero, 1, 0));
        }

        [Fact]
        public void SelectWithNoCardGivesNothing()
        {
            Open("SIMULATION", protocol: 1);
            Assert.Equal("", Select());
        }

        [Fact]
        public void AClosedReaderAnswersNothing()
        {
            Open(Port);
            // The closed handle value is still passed, but select, reader type and command checks
            // give empty or 0.
            reader.RDR_CloseReader(hReader);
            string text = null;
            Assert.Equal("", Select());
            reader.RDR_GetReaderType(hReader, ref text);
            Assert.Equal("", text);
            Assert.Equal(0, reader.RDR_IsCommandAvailable(hReader, "select"));
        }
    }
}
