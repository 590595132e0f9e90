/*
 * Checks how HID_CFReader's behaviour differs from HID_Reader's. Text replies end with two zero
 * characters. Binary-protocol data goes out as raw characters rather than hex text. Configuration
 * is read from the reader's own stored values. Each test opens the simulated port itself, and
 * Dispose closes the port after every test. Port settings and the DES reference come from
 * HID_ReaderTests in the same namespace.
 */
using System;
using System.Text;
using Xunit;

namespace QuaroFen.MultiIso.CFReader.Tests
{
    // Only the cases where HID_CFReader's code takes another path than HID_Reader's.
    public class HID_CFReaderTests : IDisposable
    {
        readonly HID_CFReader reader = new HID_CFReader();

        public void Dispose() => reader.RDR_CloseComm();

        [Fact]
        public void SendsDataAsItIsAndKeepsTheReplyAsciiz()
        {
            // In ASCII protocol 0 the echo comes back as the data followed by two zero characters,
            // where HID_Reader returns the bare text.
            Assert.Equal(1, reader.RDR_OpenSingle("SIMULATION:04A1B2C3", 0, 0, HID_ReaderTests.Settings(9600, 0)));
            string reply = null;
            reader.RDR_SendCommand("echo", "hello");
            reader.RDR_GetData(ref reply);
            Assert.Equal("hello\0\0", reply);
            reader.RDR_SendCommandGetDataTimeout("select", "", ref reply, 100);
            Assert.Equal("04A1B2C3\0\0", reply);
            // Null data is documented as "no data".
            reader.RDR_SendCommandGetData("select", null, ref reply);
            Assert.Equal("04A1B2C3\0\0", reply);

            // The port is reopened in binary protocol 1 without closing first. Echo data is raw
            // control characters, not hex text. The select reply keeps its leading length byte
            // 0x04 before the four UID bytes 04 A1 B2 C3.
            reader.RDR_OpenSingle("SIMULATION:04A1B2C3", 0, 0, HID_ReaderTests.Settings(9600, 1));
            reader.RDR_SendCommandGetData("echo", "\x02\x0A\x1B", ref reply);
            Assert.Equal("\x02\x0A\x1B\0\0", reply);
            reader.RDR_SendCommand("select", "");
            reader.RDR_GetDataTimeout(ref reply, 100);
            Assert.Equal("\x04\x04\xA1\xB2\xC3\0\0", reply);
        }

        [Fact]
        public void ReadsTheReadersOwnConfiguration()
        {
            // A port name without a UID has no card, but configuration can still be read and
            // written.
            reader.RDR_OpenSingle("SIMULATION", 0, 0, HID_ReaderTests.Settings(19200, 1));
            var config = reader.RDR_GetReaderConfig();
            config.stationID = 9;
            reader.RDR_SetReaderConfig(ref config);
            config = reader.RDR_GetReaderConfig();
            // The stored configuration reports 9600 baud rather than the 19200 the port was opened
            // at. The station ID written above is kept, and the port itself still runs at 19200.
            Assert.Equal((9600, 1, 9), (config.baudRate, config.protocol, config.stationID));
            Assert.Equal(19200, reader.RDR_GetCommBaudRate());
        }

        [Fact]
        public void KeepsZeroBytesInCipherAndPlainText()
        {
            // Key form 2 takes the key as eight characters, so the expected cipher is built from
            // their ASCII bytes with the shared Des helper.
            byte[] key = Encoding.ASCII.GetBytes("secretk8");
            string cipher = null, plain = null;
            reader.RDR_DESEncrypt(2, "secretk8", "pw022431", 8, ref cipher);
            Assert.Equal(HID_ReaderTests.Des(key, "pw022431"), cipher);
            // Decryption returns all eight bytes with no trailing zero pair added, unlike the
            // other text replies of this class.
            reader.RDR_DESDecrypt(2, "secretk8", HID_ReaderTests.Des(key, "AB\0\0CDEF"), 8, ref plain);
            Assert.Equal("AB\0\0CDEF", plain);
        }
    }
}
