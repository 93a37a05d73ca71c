using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Visual.Micro.MCUCommHelpers;
using Visual.Micro.Utils;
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

        [Fact]
        public void PortOfADiscoveryToolIsListedWhenItsPropertiesHaveNoName()
        {
            // a discovery tool as the boards' pluggable discovery runs it: HELLO, START_SYNC, then an add event
            string tool = Path.Combine(Path.GetTempPath(), "disc-" + Guid.NewGuid().ToString("N"));
            File.WriteAllText(tool, "#!/bin/sh\nread hello; read sync\n" +
                "echo '{\"eventType\":\"add\",\"port\":{\"address\":\"/dev/ttyACM7\",\"label\":\"/dev/ttyACM7\",\"protocol\":\"serial\",\"protocolLabel\":\"Serial Port (USB)\",\"properties\":{\"vid\":\"0x2341\",\"pid\":\"0x0043\"}}}'\nread quit\n");
            Process.Start("chmod", "+x " + tool).WaitForExit();
            var discovery = new PortDiscoveryPlugin("test:disc", new[] { tool }, new MCUPreferencesMap());
            try
            {
                discovery.start();
                for (int i = 0; i < 100 && !discovery.discovery().ContainsKey("/dev/ttyACM7"); i++) Thread.Sleep(100);
                Assert.Equal("/dev/ttyACM7 at /dev/ttyACM7", discovery.discovery()["/dev/ttyACM7"].getLabel());
            }
            finally
            {
                discovery.Dispose();
                File.Delete(tool);
            }
        }
    }
}
