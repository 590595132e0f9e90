// Example: opens the port "SIMULATION:<uid>" (a card with that hex UID on the reader) at 9600 baud,
// prints the DLL version and reader type, reads the card with "select" and closes.
using System;
using QuaroFen.MultiIso.CFReader;

string uid = args.Length > 0 ? args[0] : "04A1B2C3";
var reader = new HID_Reader();
string text = "";
reader.RDR_GetDLLVersionStr(ref text);
Console.WriteLine("DLL version: " + text.TrimEnd('\0'));
var settings = new HID_Reader.presetSettings { baudRate = 9600, protocol = 0 };
if (reader.RDR_OpenSingle("SIMULATION:" + uid, 0, 0, settings) == 0)
{
    Console.WriteLine("Unable to connect");
    return 1;
}
reader.RDR_GetReaderType(ref text);
Console.WriteLine("Reader type: " + text.TrimEnd('\0'));
reader.RDR_SendCommandGetData("select", "", ref text);
Console.WriteLine("Card UID: " + text);
reader.RDR_CloseReader();
reader.RDR_CloseComm();
return 0;
