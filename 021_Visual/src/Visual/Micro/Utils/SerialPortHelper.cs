/*
 * Builds friendly captions and full WMI property sets for serial ports, keyed by port name such as
 * "COM3". GetNiceName checks a cached caption list first, then the ports already found by serial
 * discovery, and finally queries Win32_SerialPort through GetPrettyNames. GetPrettyNames hands
 * each matching WMI object to createUpdatePortDataProperties, which decides USB versus Bluetooth,
 * looks up a Bluetooth name in the registry, builds the caption and stores a BoardPort in
 * PortPropertiesList. Both static lists are shared across threads and updated under locks. A slow
 * WMI query sets a flag that makes every later lookup return the bare port name.
 */
#region

using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Management;
using System.Text.RegularExpressions;

#endregion

namespace Visual.Micro.Utils
{
    /// <summary>
    ///     This class provides additional information about serial ports.
    ///     It's based on reading data from the device manager (which
    ///     contains the interesting info but can't be accessed directly).
    /// </summary>
    public class SerialPortHelper
    {
        /// <summary>
        /// Cache of port name to caption, created and filled by the PortFriendlyNamesList getter on
        /// first use.
        /// </summary>
        private static SortedList<string, string> _PortFriendlyNamesList;
        /// <summary>
        /// Port name to BoardPort holding every WMI property of that port; filled by
        /// createUpdatePortDataProperties.
        /// </summary>
        private static SortedList<string, BoardPort> _PortPropertiesList;

        #region availableports

        /// <summary>
        /// Set to true here when WMI answers too slowly, and never reset in this class; once true,
        /// GetNiceName skips all lookups and returns the port unchanged.
        /// </summary>
        private static bool errorGettingPortDetails = false;

        private static Regex vidRegExp = new Regex(@"VID_(\w\w\w\w)");
        private static Regex pidRegExp = new Regex(@"PID_(\w\w\w\w)");

        /// <summary>
        /// Pulls vendor and product ids out of a PnP device id, e.g. "USB\VID_1A2B&amp;PID_3C4D\5"
        /// gives "0X1A2B_0X3C4D" (ToUpper also raises the x); if either id is absent the result is
        /// "".
        /// </summary>
        private static string ToVIDAndPID_0x(string pnpDeviceId)
        {
            string s = pnpDeviceId;
            Match vidMatch = vidRegExp.Match(s);
            Match pidMatch = pidRegExp.Match(s);
            if (vidMatch.Length > 0 && pidMatch.Length > 0)
            {
                return ("0x" + vidMatch.Groups[1] + "_0x" + pidMatch.Groups[1]).ToUpper();
            }

            return "";
        }

        #endregion
        public static SortedList<string, BoardPort> PortPropertiesList
        {
            get
            {
                // Lazy creation means callers can lock on this list even before any port has been
                // queried.
                if (_PortPropertiesList == null)
                    _PortPropertiesList = new SortedList<string, BoardPort>();
                return _PortPropertiesList;
            }
        }

        /// <value>
        ///     PortFriendlyNamesList contains a list of commports and their
        ///     descriptions as given by WMI32 queries.
        ///     The first string is the port number e.g. "COM2", the second is
        ///     our best guess on what it is. e.g. "COM1 - Standard Serial over Bluetooth link".
        /// </value>
        public static SortedList<string, string> PortFriendlyNamesList
        {
            get
            {
                // The first read fills the list from all installed ports; a WMI failure is
                // swallowed, leaving an empty list that later reads do not retry.
                if (_PortFriendlyNamesList == null)
                {
                    _PortFriendlyNamesList = new SortedList<string, string>();
                    try
                    {
                        GetPrettyNames(SerialPort.GetPortNames());
                    }
                    catch
                    {
                    }
                }

                return _PortFriendlyNamesList;
            }
            // Assigning null makes the next read query WMI again.
            set { _PortFriendlyNamesList = value; }
        }

        /// <summary>
        /// Callers must have created _PortFriendlyNamesList first, because it is locked below; both
        /// callers reach this only after the getter has run.
        /// </summary>
        private static void GetPrettyNames(string[] sPorts)
        {
            // Upper-casing both sides makes the match against WMI's DeviceID case-insensitive.
            var InstalledCommPorts = new List<string>(sPorts);
            for (int i = 0; i < InstalledCommPorts.Count; i++)
                InstalledCommPorts[i] = InstalledCommPorts[i].ToUpper();

            var startTime = DateTime.Now;
            try
            {
                // ConfigManagerErrorCode = 0 limits the query to devices Windows reports as
                // working.
                var oQuery = new ObjectQuery("SELECT * FROM Win32_SerialPort WHERE ConfigManagerErrorCode = 0");

                //create instance of managementobjectsearcher and passing the objectquery object to it
                var oSearcher = new ManagementObjectSearcher(oQuery);
                //in a foreach we will be looping thru the object that will return from the searcher.get
                foreach (ManagementObject portObject in oSearcher.Get())
                {
                    string port = portObject.Properties["DeviceID"].Value.ToString();
                    // WMI ports not in the requested list are skipped, so a single-port search
                    // only updates that port.
                    int index = InstalledCommPorts.IndexOf(port.ToUpper());
                    if (index > -1)
                    {
                        var endTime = DateTime.Now;
                        // Only a port reached more than 7 seconds after the query started trips
                        // the slow flag.
                        if ((endTime - startTime).TotalSeconds > 7)
                            errorGettingPortDetails = true;

                        BoardPort bp = createUpdatePortDataProperties(portObject, port);

                        lock (_PortFriendlyNamesList)
                        {
                            // getPorts is highly threaded, so we use this contains dance
                            if ((_PortFriendlyNamesList).ContainsKey(port))
                            {
                                _PortFriendlyNamesList[port] = bp.getPrefs().get("port.caption");
                            }
                            else
                            {
                                _PortFriendlyNamesList.Add(port, bp.getPrefs().get("port.caption"));
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                var endTime = DateTime.Now;
                // A failure after more than 5 seconds also trips the flag; the error is rethrown
                // wrapped, so GetNiceName's caller sees it.
                if ((endTime - startTime).TotalSeconds > 5)
                    errorGettingPortDetails = true;

                throw new Exception("Unable to resolve friendly port names using the WMI database: " + ex.Message);
            }
        }

        /// <summary>
        /// Creates a fresh BoardPort on each call, replacing any earlier entry for the same port.
        /// </summary>
        private static BoardPort createUpdatePortDataProperties(ManagementObject portObject, string port)
        {
            var bp = new BoardPort();
            var prefs = new MCUPreferencesMap();
            bp.setPrefs(prefs);

            try
            {
                // If PnPDeviceID is missing, the exception is swallowed by the catch below; the
                // caption and properties are still built.
                bp.WinDeviceID = (string) portObject["PnPDeviceID"];
                string portType = "USB";
                if (bp.WinDeviceID.IndexOf("BTHENUM") == 0) //BTHENUM
                    portType = "BTHENUM";
                else
                    portType = "USB";

                bp.Win32PortType = portType;
                if (portType == "BTHENUM")
                {
                    bp.BluetoothAddress = Visual.Micro.MCUCommHelpers.SerialDiscovery.GetBTAfromDeviceID(bp.WinDeviceID);
                    // Any other address leads to a name lookup, first under the device's registry
                    // key, then by searching the local services key.
                    if (bp.BluetoothAddress != "000000000000")
                    {
                        // definitely bluetooth
                        string bname = null;
                        try
                        {
                            var addr = (byte[]) Microsoft.Win32.Registry.GetValue(
                                Microsoft.Win32.Registry.LocalMachine + @"\SYSTEM\CurrentControlSet\services\BTHPORT\Parameters\Devices\" + bp.BluetoothAddress,
                                "Name",
                                null
                            );
                            if (addr != null)
                                bname = System.Text.Encoding.UTF8.GetString(addr).Trim(new char[] {(char) 0});
                        }
                        catch
                        {
                        }

                        if (string.IsNullOrEmpty(bname))
                            bname = Visual.Micro.MCUCommHelpers.SerialDiscovery.MineRegistryForBluetoothAddress(@"SYSTEM\CurrentControlSet\services\BTHPORT\Parameters\LocalServices", bp.BluetoothAddress);

                        if (!string.IsNullOrEmpty(bname))
                        {
                            bp.BluetoothName = bname;
                        }
                        else
                        {
                            // A Bluetooth port with no resolvable name is flagged invalid but
                            // still gets a caption and is stored.
                            bp.InvalidPort = true;
                        }
                    }
                    else
                    {
                        bp.InvalidPort = true;
                    }
                }
            }
            catch
            {
            }

            string cleanDevice = "";
            string description = "";

            // Read outside any try, so a missing Name property escapes to GetPrettyNames.
            string originalName = portObject.Properties["Name"].Value.ToString();
            bp.setOriginalName(originalName);

            try
            {
                description = portObject.Properties["Description"].Value.ToString();
                if (bp.BluetoothName != "")
                    description = bp.BluetoothName;

                string sPortPadded = port;
                // Four-character names are padded, e.g. "COM3" gives "COM3   - USB Serial Device",
                // while "COM12" is left unpadded.
                if (sPortPadded.Length == 4)
                    sPortPadded += "  ";
                cleanDevice = sPortPadded + " - " + description;
            }
            catch
            {
            }

            // If building the caption failed, the raw WMI Name is used instead.
            if (string.IsNullOrEmpty(cleanDevice))
                cleanDevice = originalName;

            prefs.put("port.caption", cleanDevice);

            bp.setLabel(cleanDevice);
            bp.setGenericLabel(cleanDevice);

            foreach (PropertyData propertydata in portObject.Properties)
            {
                try
                {
                    if (propertydata.Value != null)
                    {
                        if (propertydata.IsArray)
                        {
                            int j = 0;
                            // Array properties are flattened to numbered keys such as
                            // "HardwareID.value0", "HardwareID.value1".
                            foreach (object objarr in (Array) propertydata.Value)
                            {
                                prefs.put(propertydata.Name.ToString() + ".value" + j, objarr.ToString());
                                j++;
                            }
                        }
                        else
                        {
                            prefs.put(propertydata.Name.ToString(), propertydata.Value.ToString());
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            lock (PortPropertiesList)
            {
                // getPorts is highly threaded, so we use this contains dance
                if ((PortPropertiesList).ContainsKey(port))
                {
                    PortPropertiesList[port] = bp;
                }
                else
                {
                    PortPropertiesList.Add(port, bp);
                }
            }

            return bp;
        }

        public static string GetNiceName(string port)
        {
            return GetNiceName(port, false);
        }

        /// <summary>
        /// With onlyGetIfKnownAlready set, only the cached caption is consulted and no discovery or
        /// WMI query happens.
        /// </summary>
        public static string GetNiceName(string port, bool onlyGetIfKnownAlready)
        {
            if (errorGettingPortDetails)
                return port;

            if (!onlyGetIfKnownAlready)
                if (!PortFriendlyNamesList.ContainsKey(port))
                {
                    //if the port is already known due to the serial discovery, then use that rather than re-querying.
                    //it's faster and provides decent BT labels.
                    string label = null;
                    if (TorneZaAPI.SketchBase.discoveredPorts != null)
                    {
                        if (TorneZaAPI.SketchBase.discoveredPorts.ContainsKey(port))
                        {
                            var bp = TorneZaAPI.SketchBase.discoveredPorts[port];
                            label = bp.getLabel();
                            lock (_PortFriendlyNamesList)
                            {
                                // getPorts is highly threaded, so we use this contains dance
                                if ((_PortFriendlyNamesList).ContainsKey(port))
                                {
                                    _PortFriendlyNamesList[port] = label;
                                }
                                else
                                {
                                    _PortFriendlyNamesList.Add(port, label);
                                }
                            }
                        }
                    }

                    // A WMI lookup runs only when discovery gave no label; its exceptions
                    // propagate to the caller.
                    if (string.IsNullOrEmpty(label))
                    {
                        string[] searchPort = {port};
                        GetPrettyNames(searchPort);
                    }
                }

            if (PortFriendlyNamesList.ContainsKey(port))
                return PortFriendlyNamesList[port];
            // Unknown ports fall back to the port name itself.
            return port;
        }
    }
}
