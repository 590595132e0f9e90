// Example: opens the port "SIMULATION:<uid>" (a card with that hex UID on the reader), prints the
// reader type, reads the card with "select" and closes.
using System;
using QuaroFen.MultiIso.Reader;

string uid = args.Length > 0 ? args[0] : "04A1B2C3";
var reader = new HID_Reader();
IntPtr hComm = IntPtr.Zero, hReader = IntPtr.Zero;
var settings = new HID_Reader.presetSettings { baudRate = 9600, protocol = 0 };
if (reader.RDR_OpenSingle(ref hComm, ref hReader, "SIMULATION:" + uid, 0, 0, settings) == 0)
{
    Console.WriteLine("Unable to connect");
    return 1;
}
string text = "";
reader.RDR_GetReaderType(hReader, ref text);
Console.WriteLine("Reader type: " + text);
reader.RDR_SendCommandGetData(hReader, "select", "", ref text);
Console.WriteLine("Card UID: " + text);
reader.RDR_CloseReader(hReader);
reader.RDR_CloseComm(hComm);
return 0;
