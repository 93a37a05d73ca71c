/*
 * Lists USB devices by querying WMI for plug-and-play instance names that begin with USB\VID and
 * wrapping each name in a BoardPort whose label, address and device ID are that name and whose
 * protocol is "teensy". Both discovery() and AllKnownPorts run a fresh query on each call, and the
 * start, stop, refresh and preference methods do nothing.
 */
using System;
using System.Collections.Generic;
using System.Management;
using Visual.Micro.Utils;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.MCUCommHelpers
{
    public class UsbDiscovery : MCUDiscoveryBase, IMCUDiscovery
    {
        static Dictionary<string, BoardPort> WMIQueryUsbDeviceList()
        {
            try
            {
                Dictionary<string, BoardPort> results = new Dictionary<string, BoardPort>();

                ManagementObjectSearcher searcher =
                   new ManagementObjectSearcher("root\\WMI", "SELECT * FROM MSWmi_PnPInstanceNames \r\n                        Where InstanceName LIKE 'USB\\\\VID%'");
                foreach (ManagementObject queryObj in searcher.Get())
                {
                    Console.WriteLine("-----------------------------------");
                    Console.WriteLine("MSWmi_PnPInstanceNames instance");
                    Console.WriteLine("-----------------------------------");

                    // Each match is echoed to the console; an object whose name list is null is
                    // only printed and adds no ports.
                    if (queryObj["InstanceNameList"] == null)
                        Console.WriteLine("InstanceNameList: {0}", queryObj["InstanceNameList"]);
                    else
                    {
                        string[] instanceNames = queryObj["InstanceNameList"] as string[];

                        foreach (string instanceName in instanceNames)
                        {
                            BoardPort port = new BoardPort();
                            port.setLabel(instanceName);
                            port.setAddress(instanceName);
                            port.setProtocol("teensy");
                            port.WinDeviceID = instanceName;
                            string address = port.getAddress();
                            // An instance name reported twice keeps one entry instead of
                            // ending the scan.
                            results[address] = port;
                            Console.WriteLine("InstanceNameList: {0}", instanceName);
                        }
                    }

                }
                return results;
            }
            catch (ManagementException)
            {
                // WMI errors give a null result, distinct from the empty map returned when no
                // device matches.
                return null;
            }
        }

        public override void onShutdown()
        {
            // Dispose is empty, so shutdown releases nothing.
            Dispose();
        }

        public static Dictionary<string, BoardPort> AllKnownPorts { get { return WMIQueryUsbDeviceList(); } }

        public override Dictionary<string, BoardPort> discovery()
        {
            return WMIQueryUsbDeviceList();
        }

        public override void start()
        {
        }

        private void init()
        {
        }

        public override void setPreferences(MCUPreferencesMap options)
        {
        }

        public override void stop()
        {
        }

        public override void refresh()
        {
        }

        public void Dispose()
        {
        }
    }
}
