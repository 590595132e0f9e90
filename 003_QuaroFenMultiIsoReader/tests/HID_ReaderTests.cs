/*
 * Exercises a handle-based HID_Reader. RDR_OpenSingle fills a port handle and a reader handle, and
 * later calls name the handle they act on: port settings take hComm and commands take hReader.
 * Tests use the simulated port SIMULATION, adding a colon and hex UID when a card should be
 * present. Dispose closes only the port handle. Replies are plain text without trailing zero
 * characters, and the OutputFormat property switches text replies between char and hexa. High baud
 * rates, the DESFire SAM timeout and InitUpdateFirmware take no handle at all.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Xunit;

namespace QuaroFen.MultiIso.Reader.Tests
{
    public class HID_ReaderTests : IDisposable
    {
        const string Port = "SIMULATION:04A1B2C3";
        readonly HID_Reader reader = new HID_Reader();
        /// <summary>
        /// Filled through ref by Open and left at zero when opening fails.
        /// </summary>
        IntPtr hComm, hReader;

        static HID_Reader.presetSettings Settings(int baudRate, int protocol) =>
            new HID_Reader.presetSettings { baudRate = baudRate, protocol = protocol };

        /// <summary>
        /// Always opens at 9600 baud; only protocol and autodetect vary.
        /// </summary>
        byte Open(string port, int protocol = 0, byte autodetect = 0) =>
            reader.RDR_OpenSingle(ref hComm, ref hReader, port, autodetect, 0, Settings(9600, protocol));

        string Select()
        {
            string reply = null;
            reader.RDR_SendCommandGetData(hReader, "select", "", ref reply);
            return reply;
        }

        /// <summary>
        /// Only the port handle is closed here; tests close hReader themselves where they need it
        /// closed.
        /// </summary>
        public void Dispose() => reader.RDR_CloseComm(hComm);

        [Fact]
        public void OpensAndClosesThePortAndItsReader()
        {
            string ports = null, reply = null;
            // DetectSerialPort takes a buffer size and returns the character '1'. The list holds
            // only SIMULATION.
            Assert.Equal('1', reader.RDR_DetectSerialPort(ref ports, 1024));
            Assert.Equal("SIMULATION", ports);
            Assert.Equal(1, Open(Port));
            Assert.NotEqual(IntPtr.Zero, hComm);
            Assert.NotEqual(IntPtr.Zero, hReader);
            reader.RDR_CloseComm(hComm);
            // After the port closes, the old reader handle gives an empty select reply.
            Assert.Equal("", Select());

            hComm = reader.RDR_OpenComm(Port, 0, Settings(9600, 0));
            // DetectReader returns text rather than a status: the device ID followed directly by
            // the firmware version.
            Assert.Equal("SIMULATION-00001FW 1.00.0000", reader.RDR_DetectReader(hComm));
            hReader = reader.RDR_OpenReader(hComm, 7, 0);
            Assert.Equal(7, reader.RDR_GetStationID(hReader));
            reader.RDR_SendCommand(hReader, "select", "");
            // Resetting between sending and fetching discards the pending reply.
            reader.RDR_ResetReader(hReader);
            reader.RDR_GetData(hReader, ref reply);
            Assert.Equal("", reply);
            reader.RDR_CloseReader(hReader);
            // A closed reader handle reports 0 for any command.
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
            reader.RDR_SetCommBaudRate(hComm, 115200);
            // 460800 is ignored until high baud rates are enabled, so the rate stays at 115200.
            reader.RDR_SetCommBaudRate(hComm, 460800);
            Assert.Equal(115200, reader.RDR_GetCommBaudRate(hComm));
            reader.RDR_SetHighBaudrates(1);
            reader.RDR_SetCommBaudRate(hComm, 460800);
            Assert.Equal(460800, reader.RDR_GetCommBaudRate(hComm));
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
            // Function numbers 4 and 6 silence the reader, and 3 restores replies.
            reader.RDR_CommExtFunction(hComm, 4);
            reader.RDR_CommExtFunction(hComm, 6);
            Assert.Equal("", Select());
            reader.RDR_CommExtFunction(hComm, 3);
            Assert.Equal("04A1B2C3", Select());
            reader.RDR_SendCommand(hReader, "select", "");
            // Emptying the receive buffer drops the waiting select reply.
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
            Assert.Equal("hello", reply);
            reader.RDR_SendCommand(hReader, "echo", "abc");
            reader.RDR_GetDataTimeout(hReader, ref reply, 100);
            Assert.Equal("abc", reply);
            reader.RDR_SendCommandGetDataTimeout(hReader, "select", "", ref reply, 100);
            Assert.Equal("04A1B2C3", reply);
        }

        [Fact]
        public void FramesBinaryDataAndDropsTheReplysLengthByte()
        {
            Open(Port, protocol: 1);
            // In char output, binary hex-text data is echoed as hex text and the select reply
            // loses its length byte.
            reader.OutputFormat = "char";
            Assert.Equal("04A1B2C3", Select());
            string reply = null;
            reader.RDR_SendCommandGetData(hReader, "echo", "0A001B", ref reply);
            Assert.Equal("0A001B", reply);
            reader.RDR_SendCommand(hReader, "echo", "C0FFEE");
            reader.RDR_GetDataTimeout(hReader, ref reply, 100);
            Assert.Equal("C0FFEE", reply);
        }

        [Fact]
        public void SendsNullDataAsNoData()
        {
            string reply = null;
            // The loop reopens into the same handle fields for protocol 0, then 1. Null data must
            // act as empty data for all three send methods.
            foreach (int protocol in new[] { 0, 1 })
            {
                Open(Port, protocol);
                reader.RDR_SendCommand(hReader, "select", null);
                reader.RDR_GetData(hReader, ref reply);
                Assert.Equal("04A1B2C3", reply);
                reader.RDR_SendCommandGetData(hReader, "select", null, ref reply);
                Assert.Equal("04A1B2C3", reply);
                reader.RDR_SendCommandGetDataTimeout(hReader, "select", null, ref reply, 100);
                Assert.Equal("04A1B2C3", reply);
            }
        }

        [Fact]
        public void ReportsTheReadersIdentityInCharOrHexaAndKeepsItsConfiguration()
        {
            string text = null;
            reader.RDR_GetDLLVersionStr(ref text);
            Assert.StartsWith("Reader.Dll stand-in", text);
            Open(Port, protocol: 1);
            reader.RDR_GetReaderType(hReader, ref text);
            Assert.Equal("SIMULATION NO-1", text);
            // In hexa output a text reply becomes the uppercase hex of its ASCII bytes, two digits
            // per byte with no separators, as Convert.ToHexString gives.
            reader.OutputFormat = "hexa";
            reader.RDR_GetReaderType(hReader, ref text);
            Assert.Equal(Convert.ToHexString(Encoding.ASCII.GetBytes("SIMULATION NO-1")), text);
            reader.RDR_GetDeviceID(hReader, ref text);
            Assert.Equal(Convert.ToHexString(Encoding.ASCII.GetBytes("SIMULATION-00001")), text);
            Assert.Equal(1, reader.RDR_IsCommandAvailable(hReader, "select"));
            // Here reset is reported as 2, not 0 or 1.
            Assert.Equal(2, reader.RDR_IsCommandAvailable(hReader, "reset"));
            reader.RDR_SetBroadcast(hReader, 1);
            Assert.Equal(1, reader.RDR_GetBroadcast(hReader));

            var config = new HID_Reader.readerConfig { baudRate = 38400, protocol = 1, stationID = 42 };
            // The written 38400 reads back at once. The written station ID 42 also becomes the
            // reader handle's station ID.
            reader.RDR_SetReaderConfig(hReader, ref config);
            var read = reader.RDR_GetReaderConfig(hReader);
            Assert.Equal((38400, 1, 42), (read.baudRate, read.protocol, read.stationID));
            Assert.Equal(42, reader.RDR_GetStationID(hReader));
            // Reopening with autodetect finds the port at 38400; 9600 is then written back as the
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
            // The log keeps the reply's length byte 04, has no newline after its last line and no
            // zero characters.
            Assert.Equal("> select 00\n< 0404A1B2C3", log);
            reader.RDR_GetDebugOutput(hReader, ref log);
            // Reading the log empties it.
            Assert.Equal("", log);

            reader.RDR_StartTimer(hReader);
            Thread.Sleep(200);
            // Timing is in milliseconds here: 200 ms of sleep must read between 190 and 5000.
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
            // The second block call returns 1 here. After the reader is closed, the call returns
            // 254.
            Assert.Equal(1, reader.RDR_UpdateFirmware(hReader));
            Assert.Equal(0, reader.RDR_GetBinFlag(hReader));
            reader.RDR_CloseReader(hReader);
            Assert.Equal(254, reader.RDR_UpdateFirmware(hReader));
        }

        [Fact]
        public void EncryptsWithDotNetsDesAndDecryptsBack()
        {
            using var des = DES.Create();
            des.Key = Convert.FromHexString("0123456789ABCDEF");
            // Reference cipher: .NET DES, ECB, no padding, on the eight ASCII bytes.
            byte[] expected = des.EncryptEcb(Encoding.ASCII.GetBytes("8 bytes!"), PaddingMode.None);
            string cipher = null, plain = null;
            reader.OutputFormat = "hexa";
            reader.RDR_DESEncrypt(1, "0123456789ABCDEF", "8 bytes!", 8, ref cipher);
            // In hexa output the cipher comes back as uppercase hex of its bytes.
            Assert.Equal(Convert.ToHexString(expected), cipher);
            reader.OutputFormat = "char";
            // The cipher is passed as Latin-1 characters, one per byte, and char output returns
            // the plain text.
            reader.RDR_DESDecrypt(1, "0123456789ABCDEF", Encoding.Latin1.GetString(expected), 8, ref plain);
            Assert.Equal("8 bytes!", plain);

            Open(Port);
            string output = null;
            reader.RDR_DESFire(hReader, 0x5A, "AB", ref output);
            // The command byte 0x5A returns as 'Z' ahead of the data, with no trailing zeros.
            Assert.Equal("ZAB", output);
            reader.RDR_SetDESFireSAMTimeout(12);
            Assert.Equal(12, reader.RDR_GetDESFireSAMTimeout());
        }

        [Fact]
        public void APortWithNoReaderGivesZeroHandles()
        {
            Assert.Equal(0, Open("Com1"));
            // A failed open leaves both ref handles at zero. The separate port and reader opens
            // also return IntPtr.Zero, including for a zero port handle.
            Assert.Equal((IntPtr.Zero, IntPtr.Zero), (hComm, hReader));
            Assert.Equal(IntPtr.Zero, reader.RDR_OpenComm("Com1", 0, Settings(9600, 0)));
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
            // The closed handle value is still passed around, but select, reader type and command
            // checks give empty or 0.
            reader.RDR_CloseReader(hReader);
            string text = null;
            Assert.Equal("", Select());
            reader.RDR_GetReaderType(hReader, ref text);
            Assert.Equal("", text);
            Assert.Equal(0, reader.RDR_IsCommandAvailable(hReader, "select"));
        }
    }
}
