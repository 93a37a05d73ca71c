// Stand-in for the web debugger server (MicroWebServer.exe), a separate program that is not in
// this repository. DeployMicroWebserver copies it into the sketch; Start-WebServer.bat starts it as
// MicroWebserver.exe SERIALPORT BAUDRATE IPADDRESS HTMLPORT WEBSOCKETPORT USEDTR USERTS
// "REMOTEADDRESS" "REMOTEPORT" "TEENSYTOOLSFOLDER". This one only reports what it was given.
using System;

static class MicroWebServer
{
    static int Main(string[] args)
    {
        Console.WriteLine("Web debugger server stand-in: the server itself is not part of this repository.");
        Console.WriteLine("Arguments: " + string.Join(" | ", args));
        return 1;
    }
}
