/*
 * Exercises HID_Reader, whose methods act on one port and one reader held inside the object, so no
 * handles are passed. The port is the simulated SIMULATION, optionally followed by a colon and the
 * hex UID of a card lying on the reader. Each test builds a fresh reader and opens it through
 * Open, which calls RDR_OpenSingle with settings from Settings. Dispose then closes the reader and
 * the port. Select is the shared probe: an empty reply means the port or reader is not answering,
 * and a text reply ends with two zero characters.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Xunit;

// The stand-in holds one port and one reader, as the real library does: no two tests at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace QuaroFen.MultiIso.CFReader.Tests
{
    public class HID_ReaderTests : IDisposable
    {
        /// <summary>
        /// Port name with card UID 04A1B2C3, which select replies with and from which most expected
        /// replies below follow.
        /// </summary>
        const string Port = "SIMULATION:04A1B2C3";
        readonly HID_Reader reader = new HID_Reader();

        /// <summary>
        /// Internal so HID_CFReaderTests can build the same settings.
        /// </summary>
        internal static HID_Reader.presetSettings Settings(int baudRate, int protocol) =>
            new HID_Reader.presetSettings { baudRate = baudRate, protocol = protocol };

        /// <summary>
        /// Returns RDR_OpenSingle's result byte: 1 when a reader answered, 0 otherwise. Autodetect
        /// is the second argument.
        /// </summary>
        byte Open(string port, int protocol = 0, byte autodetect = 0, int baudRate = 9600) =>
            reader.RDR_OpenSingle(port, autodetect, 0, Settings(baudRate, protocol));

        /// <summary>
        /// The reply starts as null, so an empty string in an assertion means the reader answered
        /// with nothing, not that the call left it untouched.
        /// </summary>
        string Select()
        {
            string reply = null;
            reader.RDR_SendCommandGetData("select", "", ref reply);
            return reply;
        }

        /// <summary>
        /// Closes the reader before the port it uses. Tests that already closed one or both still
        /// reach this, so both calls also run on closed state.
        /// </summary>
        public void Dispose()
        {
            reader.RDR_CloseReader();
            reader.RDR_CloseComm();
        }

        [Fact]
        public void OpensAndClosesThePortAndItsReader()
        {
            string ports = null, reply = null;
            reader.RDR_DetectSerialPort(ref ports);
            // Detection lists only SIMULATION, followed by the two zero characters this reader
            // ends text with.
            Assert.Equal("SIMULATION\0\0", ports);
            Assert.Equal(1, Open(Port));
            Assert.Equal(1, reader.RDR_GetResumeState());
            // Once the port is closed, select gives an empty string instead of throwing.
            reader.RDR_CloseComm();
            Assert.Equal("", Select());

            // The step-by-step path of port, reader detection, then reader at station 7 returns 1
            // at each step.
            Assert.Equal(1, reader.RDR_OpenComm(Port, 0, Settings(9600, 0)));
            Assert.Equal(1, reader.RDR_DetectReader());
            Assert.Equal(1, reader.RDR_OpenReader(7, 0));
            Assert.Equal(7, reader.RDR_GetStationID());
            reader.RDR_SendCommand("select", "");
            // Resetting between sending and fetching discards the pending reply, so GetData yields
            // empty.
            reader.RDR_ResetReader();
            reader.RDR_GetData(ref reply);
            Assert.Equal("", reply);
            reader.RDR_CloseReader();
            // A closed reader reports 0 for a command it offered while open.
            Assert.Equal(0, reader.RDR_IsCommandAvailable("select"));
        }

        [Fact]
        public void KeepsPortSettingsAndSleepsAndWakesTheReader()
        {
            Open(Port);
            reader.RDR_SetCommProtocol(1);
            Assert.Equal(1, reader.RDR_GetCommProtocol());
            reader.RDR_SetCommProtocol(0);
            reader.RDR_SetCommTimeout(250);
            Assert.Equal(250, reader.RDR_GetCommTimeout());
            // Without high baud rates, 921600 is ignored and the rate stays at the last accepted
            // 115200. After SetHighBaudrates(1) the same call takes effect, and the flag is set
            // back to 0 before the test goes on.
            reader.RDR_SetCommBaudRate(115200);
            reader.RDR_SetCommBaudRate(921600);
            Assert.Equal(115200, reader.RDR_GetCommBaudRate());
            reader.RDR_SetHighBaudrates(1);
            reader.RDR_SetCommBaudRate(921600);
            Assert.Equal(921600, reader.RDR_GetCommBaudRate());
            Assert.Equal(1, reader.RDR_GetHighBaudrates());
            reader.RDR_SetHighBaudrates(0);
            // Each of the two abort calls clears the continuous-receive flag.
            reader.RDR_SetCommContRcv(1);
            Assert.Equal(1, reader.RDR_GetCommContRcv());
            reader.RDR_AbortContinuousRead();
            Assert.Equal(0, reader.RDR_GetCommContRcv());
            reader.RDR_SetCommContRcv(1);
            reader.RDR_AbortContinuousReadExt();
            Assert.Equal(0, reader.RDR_GetCommContRcv());

            // While asleep the reader answers nothing. WakeupComm returns the character '1', not
            // the number 1.
            reader.RDR_SleepComm();
            Assert.Equal("", Select());
            Assert.Equal('1', reader.RDR_WakeupComm());
            Assert.Equal("04A1B2C3", Select());
            // Clearing RTS and DTR silences the reader. Setting DTR again on its own restores
            // replies, even with RTS still cleared.
            reader.RDR_CommExtFunction(reader.CLRRTS);
            reader.RDR_CommExtFunction(reader.CLRDTR);
            Assert.Equal("", Select());
            reader.RDR_CommExtFunction(reader.SETDTR);
            Assert.Equal("04A1B2C3", Select());
            reader.RDR_SendCommand("select", "");
            // Emptying the receive buffer drops the select reply that was waiting, so the later
            // GetData yields empty.
            reader.RDR_EmptyCommRcvBuffer();
            string reply = null;
            reader.RDR_GetData(ref reply);
            Assert.Equal("", reply);
        }

        [Fact]
        public void SendsCommandsAndGetsRepliesInAsciiProtocol()
        {
            // In ASCII protocol a reply is the bare text, without the trailing zero pair.
            Open(Port, protocol: 0);
            string reply = null;
            reader.RDR_SendCommand("echo", "hello");
            reader.RDR_GetData(ref reply);
            Assert.Equal("hello", reply);
            reader.RDR_SendCommand("echo", "abc");
            reader.RDR_GetDataTimeout(ref reply, 100);
            Assert.Equal("abc", reply);
            reader.RDR_SendCommandGetDataTimeout("select", "", ref reply, 100);
            Assert.Equal("04A1B2C3", reply);
        }

        [Fact]
        public void FramesBinaryDataAndDropsTheReplysLengthByte()
        {
            // In binary protocol data is given as hex text and the reply comes back as hex text
            // with its length byte removed. The 00 inside 0A001B shows a zero byte survives the
            // round trip.
            Open(Port, protocol: 1);
            Assert.Equal("04A1B2C3", Select());
            string reply = null;
            reader.RDR_SendCommandGetData("echo", "0A001B", ref reply);
            Assert.Equal("0A001B", reply);
            reader.RDR_SendCommand("echo", "C0FFEE");
            reader.RDR_GetDataTimeout(ref reply, 100);
            Assert.Equal("C0FFEE", reply);
        }

        [Fact]
        public void ReportsTheReadersIdentityAndKeepsItsConfiguration()
        {
            string text = null;
            reader.RDR_GetDLLVersionStr(ref text);
            // The version string is available before any port is opened.
            Assert.StartsWith("CFReader.dll stand-in", text);
            Open(Port, protocol: 1, baudRate: 19200);
            reader.RDR_GetReaderType(ref text);
            // Identity strings end with two zero characters, like the port list.
            Assert.Equal("SIMULATION NO-1\0\0", text);
            reader.RDR_GetDeviceID(ref text);
            Assert.Equal("SIMULATION-00001\0\0", text);
            Assert.Equal(1, reader.RDR_IsCommandAvailable("select"));
            // A command the reader lacks is reported as 0.
            Assert.Equal(0, reader.RDR_IsCommandAvailable("reset"));
            reader.RDR_SetBroadcast(1);
            Assert.Equal(1, reader.RDR_GetBroadcast());
            reader.RDR_SetBroadcast(0);

            // Asking for 38400 does not change the live rate: reading back gives the port's 19200
            // with the written protocol and station ID. The stored 38400 only shows after
            // reopening with autodetect, which finds the reader at that rate.
            var config = new HID_Reader.readerConfig { baudRate = 38400, protocol = 1, stationID = 42 };
            reader.RDR_SetReaderConfig(ref config);
            var read = reader.RDR_GetReaderConfig();
            Assert.Equal((19200, 1, 42), (read.baudRate, read.protocol, read.stationID));
            reader.RDR_CloseComm();
            Open(Port, protocol: 1, autodetect: 1);
            Assert.Equal(38400, reader.RDR_GetCommBaudRate());
            // Per the assembly-level note there is one simulated reader, so its stored rate is
            // written back as 9600, the rate Open uses by default.
            config.baudRate = 9600;
            reader.RDR_SetReaderConfig(ref config);
        }

        [Fact]
        public void LogsCommandsAndRepliesAndMeasuresTime()
        {
            Open(Port, protocol: 1);
            // The bin flag reads 0 until a firmware update is started.
            Assert.Equal(1, reader.RDR_GetBinProtocol());
            Assert.Equal(0, reader.RDR_GetBinFlag());
            reader.RDR_SetDebugOutputState(1);
            Assert.Equal(1, reader.RDR_GetDebugOutputState());
            Select();
            reader.RDR_SetDebugOutputState(0);
            string log = null;
            reader.RDR_GetDebugOutput(ref log);
            // The sent line shows select followed by 00, and the received line keeps the reply's
            // leading length byte 04. Each line ends in a newline, then come the two trailing
            // zeros.
            Assert.Equal("> select 00\n< 0404A1B2C3\n\0\0", log);
            // Reading the log empties it, leaving just the zero pair.
            reader.RDR_GetDebugOutput(ref log);
            Assert.Equal("\0\0", log);

            // Timing is in seconds here: 200 ms of sleep must read at least 0.19, with 5 as a
            // loose upper bound.
            reader.RDR_StartTimer();
            Thread.Sleep(200);
            Assert.InRange(reader.RDR_GetTiming(), 0.19f, 5f);
        }

        [Fact]
        public void UpdatesFirmwareBlockByBlock()
        {
            Open(Port);
            string image = new string('F', 100);
            // LoadFirmware returns the image length, 100.
            Assert.Equal(100, reader.RDR_LoadFirmware(image, image.Length, "password", 1));
            reader.RDR_InitUpdateFirmware();
            Assert.Equal(1, reader.RDR_GetBinFlag());
            // The first block call returns 0 and the next 255, by which time the bin flag set by
            // InitUpdateFirmware is cleared again. After the reader is closed the call returns
            // 254.
            Assert.Equal(0, reader.RDR_UpdateFirmware());
            Assert.Equal(255, reader.RDR_UpdateFirmware());
            Assert.Equal(0, reader.RDR_GetBinFlag());
            reader.RDR_CloseReader();
            Assert.Equal(254, reader.RDR_UpdateFirmware());
        }

        [Fact]
        public void EncryptsWithDotNetsDesAndDecryptsBack()
        {
            byte[] key = Encoding.ASCII.GetBytes("secretk8");
            string cipher = null, plain = null;
            // Key form 1 takes the key as 16 hex digits and form 2 as eight characters. Both must
            // match .NET DES in ECB mode without padding on one 8-byte block.
            reader.RDR_DESEncrypt(1, "0123456789ABCDEF", "8 bytes!", 8, ref cipher);
            Assert.Equal(Des(Convert.FromHexString("0123456789ABCDEF"), "8 bytes!"), cipher);
            reader.RDR_DESEncrypt(2, "secretk8", "8 bytes!", 8, ref cipher);
            Assert.Equal(Des(key, "8 bytes!"), cipher);
            reader.RDR_DESDecrypt(2, "secretk8", cipher, 8, ref plain);
            Assert.Equal("8 bytes!", plain);
            // Cipher and plain text may hold two zero bytes in a row; both come back whole.
            reader.RDR_DESEncrypt(2, "secretk8", "pw022431", 8, ref cipher);
            Assert.Equal(Des(key, "pw022431"), cipher);
            reader.RDR_DESDecrypt(2, "secretk8", Des(key, "AB\0\0CDEF"), 8, ref plain);
            Assert.Equal("AB\0\0CDEF", plain);

            Open(Port);
            string output = null;
            // The command byte 0x5A comes back as the character 'Z' ahead of the data, then the
            // zero pair.
            reader.RDR_DESFire(0x5A, "AB", ref output);
            Assert.Equal("ZAB\0\0", output);
            reader.RDR_SetDESFireSAMTimeout(12);
            Assert.Equal(12, reader.RDR_GetDESFireSAMTimeout());
        }

        /// <summary>
        /// Encrypts one block in ECB without padding and maps bytes to characters one to one
        /// through Latin-1, so every byte value 0 to 255 survives as a char. Internal for
        /// HID_CFReaderTests.
        /// </summary>
        internal static string Des(byte[] key, string data)
        {
            using var des = DES.Create();
            des.Key = key;
            return Encoding.Latin1.GetString(des.EncryptEcb(Encoding.Latin1.GetBytes(data), PaddingMode.None));
        }

        [Fact]
        public void APortWithNoReaderDoesNotOpen()
        {
            // A port other than the simulated one has no reader, so the combined open and the
            // separate port and reader opens each return 0.
            Assert.Equal(0, Open("Com1"));
            Assert.Equal(0, reader.RDR_OpenComm("Com1", 0, Settings(9600, 0)));
            Assert.Equal(0, reader.RDR_OpenReader(1, 0));
        }

        [Fact]
        public void SelectWithNoCardGivesNothing()
        {
            // No UID in the port name means no card, so select is empty even in binary protocol.
            Open("SIMULATION", protocol: 1);
            Assert.Equal("", Select());
        }

        [Fact]
        public void BinaryDataOfOver255BytesThrows()
        {
            Open(Port, protocol: 1);
            string reply = null;
            // 512 hex characters make 256 bytes, one more than a single length byte holds, so
            // sending throws OverflowException.
            Assert.Throws<OverflowException>(() => reader.RDR_SendCommandGetData("echo", new string('A', 512), ref reply));
        }
    }
}
