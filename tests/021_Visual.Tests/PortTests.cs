using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Visual.Micro.MCUCommHelpers;
using Xunit;

namespace Visual.Micro.Tests
{
    /// <summary>Port discovery lists the serial ports the system has (a socat pty pair stands in for a board).</summary>
    public class PortTests
    {
        [Fact]
        public void SerialPortOfABoardIsDiscovered()
        {
            string link = "/dev/ttyUSB" + new Random().Next(100, 999);
            var socat = Process.Start(new ProcessStartInfo("socat", "pty,raw,echo=0,link=" + link + " pty,raw,echo=0") { UseShellExecute = false });
            try
            {
                for (int i = 0; i < 50 && !File.Exists(link); i++) Thread.Sleep(100);
                var manager = new PortDiscoveryManager();
                var ports = manager.discovery();
                manager.onShutdown();
                // the WMI lookup of friendly names (Win32_PnPEntity) cannot run here: the plain serial discovery takes over
                Assert.IsType<NotImplementedException>(manager.serialPortLookupError); // Mono's System.Management
                Assert.Contains(link, ports.Keys);
                Assert.Equal(link, ports[link].getLabel());
            }
            finally
            {
                socat.Kill();
                socat.WaitForExit();
                File.Delete(link);
            }
        }
    }
}
