// Example: opens the port "SIMULATION:<uid>" (a card with that hex UID on the reader), prints the
// reader type, reads the card with "select" and closes. This wrapper gives each reply as the hex of
// its bytes, so the UID, which the reader answers as text, shows as the hex of that text.
using System;
using ReaderDllWrapper;

string uid = args.Length > 0 ? args[0] : "04A1B2C3";
var reader = new HID_Reader();
var settings = new HID_Reader.presetSettings { baudRate = 9600, protocol = 0 };
IntPtr hComm = reader.RDR_OpenComm("SIMULATION:" + uid, 0, settings);
IntPtr hReader = reader.RDR_OpenReader(hComm, 0, 0);
if (hReader == IntPtr.Zero)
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
