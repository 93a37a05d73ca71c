/*
 * Finds the serial ports on a Windows machine and keeps one BoardPort per port name in a static
 * cache that lives across calls. discovery() reuses the cache when every name the OS reports is
 * already in it. Otherwise it runs a WMI query over Plug and Play devices, turns each "(COMn)"
 * caption into a port name, and creates and fills a BoardPort for names not yet cached. Filling a
 * port copies its WMI properties into the port's preference map and builds its display label. For
 * Bluetooth serial ports it also looks up the device name in the registry and marks the port
 * invalid when none is found. The lifecycle overrides have empty bodies.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Management;
using System.Net.Sockets;
using System.Windows.Forms;
using Visual.Micro.Utils;
using Microsoft.Win32;
using System.Diagnostics;
using System.Text;

namespace Visual.Micro.MCUCommHelpers
{
    public class SerialDiscovery : MCUDiscoveryBase, IMCUDiscovery
    {
        /// <summary>
        /// Cache shared by every instance, keyed by port name such as "COM5". Entries are added by
        /// FindComPorts and never removed here, so a port keeps its BoardPort and filled properties
        /// across discoveries.
        /// </summary>
        private static Dictionary<string, BoardPort> _allKnownPorts;
      
        /// <summary>
        /// Creates the dictionary on first access, so callers never get null.
        /// </summary>
        public static Dictionary<string, BoardPort> AllKnownPorts
        {
            get
            {
                if (_allKnownPorts == null)
                    _allKnownPorts = new Dictionary<string, BoardPort>();
                return _allKnownPorts;
            }
        }
      
        #region IMCUDiscovery Members
        
        public override void onShutdown()
        {
        }

        public override void setPreferences(MCUPreferencesMap options)
        {
        }

		
        
        public override void start()
        {
        }

       

        public override void stop( )
        {
        }

        public override void refresh()
        {
        }

        /// <summary>
        /// Returns the cached ports for the names the OS reports when all of them are known. A
        /// single unknown name triggers the full WMI scan in FindComPorts, whose result is every
        /// COM device it finds, not only the OS names.
        /// </summary>
        public override Dictionary<string, BoardPort> discovery()
        {
			
			
            String[] winNames = System.IO.Ports.SerialPort.GetPortNames();
            Dictionary<string, BoardPort> ports = new Dictionary<string, BoardPort>();
            bool wtfMsCasedMeAFullTrip = false;

            if (AllKnownPorts != null)
            {
                foreach (string winName in winNames)
                {
                    // GetPortNames can list a name more than once; this check keeps Add from
                    // throwing on the duplicate.
                    if (ports.ContainsKey(winName))
                        continue;

                    // The default comparer is case-sensitive, so the OS name must match the key
                    // FindComPorts cut from the device caption.
                    if (AllKnownPorts.ContainsKey(winName))
                    {
                        ports.Add(winName, AllKnownPorts[winName]);
                    }
                    else
                    {
                        wtfMsCasedMeAFullTrip = true;
                    }
                }
            }
            else
            {
                wtfMsCasedMeAFullTrip = true;
            }
            // No unknown name was seen, which includes the case of the OS listing no ports, so the
            // cache answers without WMI.
            if (!wtfMsCasedMeAFullTrip)
                return ports;

            ports = new Dictionary<string, BoardPort>();
            return FindComPorts();
        }

        #endregion
      
		
		/// <summary>
		/// Takes the text after the last '&amp;' and cuts it at the first '_'; for
		/// "X&amp;Y&amp;AABBCCDDEEFF_C0" the result is "AABBCCDDEEFF". With no '&amp;' the whole ID
		/// is cut.
		/// </summary>
		public static  string GetBTAfromDeviceID(string DevID)
		{
			String[] parts = DevID.Split('&');
			String[] parts2 = parts[parts.Length - 1].Split('_');
			return parts2[0];
		}
		
         /// <summary>
         /// Walks HKLM from startKeyPath depth first. A key with a subkey named "0" is treated as a
         /// list of entries whose AssocBdAddr is compared with the address; any other key is
         /// recursed into. Returns the ServiceName of the first enabled matching entry, or an empty
         /// string when nothing matches or an error occurs.
         /// </summary>
         internal static string MineRegistryForBluetoothAddress(string startKeyPath, string BluetoothAddress)
        {
            using (RegistryKey baseKey = Microsoft.Win32.Registry.LocalMachine)
            {
                try
                {
                    using (RegistryKey key = baseKey.OpenSubKey(startKeyPath))
                    if (key.GetSubKeyNames().Contains("0"))
                    {
                        string[] subkeyNames = key.GetSubKeyNames();
                        foreach (String k in subkeyNames)
                        {
                            Object obj = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + startKeyPath + "\\" + k, "AssocBdAddr", null);
                            if (obj == null)
                                continue;
                            StringBuilder valueBuilder = new StringBuilder();
                            // The first six bytes of AssocBdAddr are written from index 5 down to
                            // 0 as two-digit hex, so bytes 01 02 03 04 05 06 become "060504030201"
                            // for comparison with the address string.
                            for (int i = 5; i >= 0; i--)
                                valueBuilder.Append(((byte[])obj)[i].ToString("X2"));
                            string val = valueBuilder.ToString();
                            // IndexOf equal to 0 means the built string starts with the address.
                            if (val.IndexOf(BluetoothAddress) == 0)
                            {
                                object BTaOK = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + startKeyPath + "\\" + k, "Enabled", null);
                                // Only an entry whose Enabled value is 1 counts; a matching but
                                // disabled entry is passed over and the scan goes on.
                                if ((Int32)BTaOK == 1)
                                {
                                    Object sO = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\" + startKeyPath + "\\" + k, "ServiceName", null);
                                    return (String)sO;
                                }
                            }
                        }
                    }
                    else
                    {
                        string[] subkeyNames = key.GetSubKeyNames();
                        foreach (String newkey in subkeyNames)
                        {
                            String foundPort = MineRegistryForBluetoothAddress(startKeyPath + "\\" + newkey, BluetoothAddress);
                            if (!String.IsNullOrEmpty(foundPort))
                                return foundPort;
                        }
                    }
                }
                catch (Exception e)
                {
                    // Any failure at this level, including a missing key or a value of another
                    // type, is reported on the console and in a message box. The remaining subkeys
                    // of this key are then not tried and an empty string is returned.
                    Console.WriteLine("Error accessing key '{0}' with {1} Skipping..", startKeyPath, e);
                    MessageBox.Show("Error accessing key " + startKeyPath  + "  with " + e + " Skipping..");
                }
                return "";
            }
        }
		 
         /// <summary>
         /// Once set, it stays set for the process, and every later resolvePortProperties call
         /// returns at once without querying WMI.
         /// </summary>
         public static bool errorGettingPortDetails = false;
        /// <summary>
        /// Fills known ports from Win32_SerialPort for the given names, upper-casing both sides so
        /// DeviceID matches regardless of case.
        /// </summary>
        private static void resolvePortProperties(string[] sPorts)
        {
            if (errorGettingPortDetails)
                return;
			List<string> ports = new List<string>(sPorts);
			for(int ix = 0; ix < ports.Count ; ix ++)
			{
				ports[ix] = ports[ix].ToUpper();
			}

			DateTime dStart = DateTime.Now;
			try
			{
                ObjectQuery oQuery = new ObjectQuery("SELECT * FROM Win32_SerialPort WHERE ConfigManagerErrorCode = 0");
                ManagementObjectSearcher oSearcher = new ManagementObjectSearcher(oQuery);
                foreach (ManagementObject portObject in oSearcher.Get())
                {
					if( portObject == null)
						continue;
                    string sPort = portObject.Properties["DeviceID"].Value.ToString();
                    int ix = ports.IndexOf(sPort.ToUpper());
                    if (ix < 0)
                    {
						continue;
                    }
					DateTime dStop = DateTime.Now;
					var t = dStop - dStart;
					// Once the query has run over seven seconds when a port is matched, the flag
					// is set unless a debugger is attached. The loop still finishes, and the
					// method then throws below.
					if (t.TotalSeconds > 7 && !System.Diagnostics.Debugger.IsAttached)
						errorGettingPortDetails = true;
					createUpdatePortDataProperties(portObject, sPort);
                }
            }
			catch(Exception ex)
			{
			 DateTime dStop = DateTime.Now;
				var t = dStop - dStart;
				// A failure that took over five seconds also disables later lookups before the
				// error is rethrown wrapped.
				if (t.TotalSeconds > 5)
					errorGettingPortDetails = true;
				throw new Exception("Error during serial port name discovery (wmi lookup error)", ex);
			}

			if (errorGettingPortDetails)
				throw new Exception("Serial port name discovery failed (wmi lookup error)");
        }

		/// <summary>
		/// Does nothing unless the port is already in AllKnownPorts, so callers must add the
		/// BoardPort first, as FindComPorts does.
		/// </summary>
		private static void createUpdatePortDataProperties(ManagementObject portObject, String port)
		{
			if(!AllKnownPorts.ContainsKey(port))
				return;
			BoardPort bp = AllKnownPorts[port];

			MCUPreferencesMap map = bp.getPrefs();
			try
			{

				bp.WinDeviceID = (String) portObject["PnPDeviceID"];
				string PortType = "USB";
				// A PnP device ID starting with "BTHENUM" marks a Bluetooth serial port; any other
				// ID is labelled USB.
				if (bp.WinDeviceID.IndexOf("BTHENUM") == 0)
					PortType = "BTHENUM";
				else
					PortType = "USB";
				bp.Win32PortType = PortType;
				if (PortType == "BTHENUM")
				{
					bp.BluetoothAddress = GetBTAfromDeviceID(bp.WinDeviceID);
					if (bp.BluetoothAddress != "000000000000")
					{
						String BTname = null;
						try
						{
							// The name is first read as bytes from the BTHPORT Devices entry for
							// the address, decoded as UTF-8 with NUL characters trimmed. Errors
							// here are ignored and the LocalServices search below is tried
							// instead.
							Byte[] value = (Byte[])Microsoft.Win32.Registry.GetValue(Registry.LocalMachine?.ToString() + "\\SYSTEM\\CurrentControlSet\\services\\BTHPORT\\Parameters\\Devices\\" + bp.BluetoothAddress, "Name", null);
							if (value != null)
								BTname = Encoding.UTF8.GetString(value).Trim('\0');
						}
						catch
						{
						}
						if (String.IsNullOrEmpty(BTname))
							BTname = MineRegistryForBluetoothAddress("SYSTEM\\CurrentControlSet\\services\\BTHPORT\\Parameters\\LocalServices", bp.BluetoothAddress);
						if (!String.IsNullOrEmpty(BTname))
						{
							bp.BluetoothName = BTname;
						}
						else
						{
							// With no name from either source, the port is marked invalid and
							// returned before it gets a label or properties.
							bp.InvalidPort = true;
							return;
						}
					}
					else
					{
						bp.InvalidPort = true;
						return;
					}
				}
			}
			catch
			{
			}
			
			// An exception anywhere in the type detection above is swallowed, so labelling and
			// property copying still run for that port.
			String winLabel = "";
			String nicename = "";
			
			{
				
				String name = portObject.Properties["Name"].Value.ToString();
				bp.setOriginalName(name);
				try
				{
					nicename = portObject.Properties["Description"].Value.ToString();
					// A Bluetooth name, when set, replaces the WMI description in the label.
					if (bp.BluetoothName != "")
						nicename = bp.BluetoothName;
					String sPort = port;
					// Four-character names such as "COM3" get two extra spaces, giving "COM3   -
					// desc" beside "COM12 - desc".
					if (sPort.Length == 4)
						sPort += "  ";
					winLabel = sPort + " - " + nicename;
				}
				catch
				{
				
				}
				
				// If reading the description failed, the label falls back to the raw WMI Name.
				if( string.IsNullOrEmpty( winLabel ))
					winLabel = name;
				
				map.put("port.caption", winLabel);
				
				bp.setLabel(winLabel );
				
				// Copies every non-null WMI property into the preference map. Array values become
				// one entry per item, so a two-element HardwareID gives "HardwareID.value0" and
				// "HardwareID.value1". A property that fails to convert is skipped.
				foreach(PropertyData pp in  portObject.Properties)
					{ 
					try
					{
						if( pp.Value == null)
							continue;
						if( pp.IsArray)
						{
							int ix = 0;
							foreach( Object arrayItem in (Array) pp.Value)
							{
								map.put(pp.Name.ToString() +".value" + ix.ToString() , arrayItem.ToString());
								ix++;
							}
						}
						else
						{
							map.put(pp.Name.ToString(), pp.Value.ToString());
						}
							
					}
					catch(Exception e)
					{
					}
					}
			}
			
			try
			{
				// Errors while deriving VID and PID are ignored, so this last step never makes
				// filling fail.
				bp.setDeviceHardwareVidPid();
			}
			catch
			{
			}
		}

        /// <summary>
        /// Impersonation with privileges enabled makes WMI queries run under the caller's identity.
        /// </summary>
        public static ConnectionOptions PrepareOptions()
        {
            ConnectionOptions options = new ConnectionOptions();
            options.Impersonation = ImpersonationLevel.Impersonate;
            options.Authentication = AuthenticationLevel.Default;
            options.EnablePrivileges = true;
            return options;
        }
        /// <summary>
        /// Connects at once, so a failed connection throws here rather than at query time. The path
        /// is appended to "\\" plus the machine name, e.g. "\\PC1\root\CIMV2".
        /// </summary>
        public static ManagementScope PrepareScope(string machineName, ConnectionOptions options, string path)
        {
            ManagementScope connectScope = new ManagementScope();
            connectScope.Path = new ManagementPath(@"\\" + machineName + path);
            connectScope.Options = options;
            connectScope.Connect();
            return connectScope;
        }
        /// <summary>
        /// Scans Plug and Play devices that have no Config Manager error for captions containing
        /// "(COM". New names get a fresh BoardPort that is cached and then filled from the device.
        /// Names already cached are returned as they are, without refreshing their properties.
        /// </summary>
        public static Dictionary<string, BoardPort> FindComPorts()
        {
            Dictionary<string, BoardPort> result = new Dictionary<string, BoardPort>();
            ConnectionOptions options = PrepareOptions();
            ManagementScope connectionScope = PrepareScope(Environment.MachineName, options, @"\root\CIMV2");
            ObjectQuery objectQuery = new ObjectQuery("SELECT * FROM Win32_PnPEntity WHERE ConfigManagerErrorCode = 0");
            ManagementObjectSearcher comPortSearcher = new ManagementObjectSearcher(connectionScope, objectQuery);
            using (comPortSearcher)
            {
                string caption = null;
                foreach (ManagementObject portObject in comPortSearcher.Get())
                {
                    if (portObject != null)
                    {
                        object captionObject = portObject["Caption"];
                        if (captionObject != null)
                        {
                            caption = captionObject.ToString();
                            if (caption.Contains("(COM"))
                            {
                                string portName = "";
                                // The name runs from the last "(COM" to the end with the
                                // parentheses removed, so "USB Serial Device (COM5)" gives "COM5".
                                portName = caption.Substring(caption.LastIndexOf("(COM")).Replace("(", string.Empty).Replace(")".Trim(), string.Empty);
                                BoardPort bp = null;
                                if (!AllKnownPorts.ContainsKey(portName))
                                {
                                    bp = new BoardPort();
                                    bp.setPrefs(new MCUPreferencesMap());
                                    AllKnownPorts.Add(portName, bp);
                                    bp.setLabel(portName);
                                    bp.setGenericLabel(portName);
                                    createUpdatePortDataProperties(portObject, portName);
                                }
                                else
                                {
                                    bp = AllKnownPorts[portName];
                                }
                                // Two devices whose captions give the same name appear once in the
                                // result.
                                if (!result.ContainsKey(portName))
                                    result.Add(portName, bp);
                            }
                        }
                    }

                }
            }
            return result;
        }
	}

}
