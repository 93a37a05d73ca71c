/*
 * Maps serial port names to readable captions by querying WMI's Win32_SerialPort class, and caches
 * both the captions and every WMI property of each port in static sorted lists. On first access
 * the friendly-name list is filled with all ports the system reports. GetNiceName looks up a
 * single port and queries WMI for that port alone when it is not cached. For each matching WMI
 * object, GetPrettyNames calls createUpdatePortDataProperties to build the caption and property
 * map. A slow or failing query sets a static flag, after which GetNiceName returns port names
 * unchanged.
 */
using System;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using Visual.Micro.Utils;
using System.Management;
using System.IO.Ports;

namespace Visual.Micro.Utils
{
	public class SerialPortHelper
	{

		
		/// <summary>
		/// Once set, this flag is never cleared here, so every later GetNiceName call returns the
		/// raw port name for the life of the process.
		/// </summary>
		static bool errorGettingPortDetails = false;
		/////////////////////////////////////////////////
		// Storage variables
		private static SortedList<String, String>   _PortFriendlyNamesList;
		private static SortedList<String, BoardPort> _PortPropertiesList;
		public static SortedList<String, BoardPort> PortPropertiesList
		{
			get
			{
				if (_PortPropertiesList == null) _PortPropertiesList = new SortedList<String, BoardPort>();
				return _PortPropertiesList;
			}
		}
		public static SortedList<String, String> PortFriendlyNamesList
		{
			get
			{
				if (_PortFriendlyNamesList == null)
				{
					// Backstop: Even if we don't have friendly names for whatever reason, make sure
					// the property at least returns something so it doesn't crash.
					_PortFriendlyNamesList = new SortedList<String, String>();
					// The empty list is assigned before GetPrettyNames runs because that method
					// locks and fills this same instance.
					try
					{
						GetPrettyNames(System.IO.Ports.SerialPort.GetPortNames());
					}
					catch
					{
						// if running under mono this is known to cause issues dues to lack of an interface to hardware
					}
				}
				return _PortFriendlyNamesList;
			}
			set { _PortFriendlyNamesList = value; }
		}

		private static void GetPrettyNames(String[] sPorts)
		{
			List<String> sPortsL = new List<string>(sPorts);
			for (int i = 0; i < sPortsL.Count; i++) sPortsL[i] = sPortsL[i].ToUpper(); // Standardize entry
			DateTime getnametimeout=DateTime.Now;
			// refresh the list of ports and their most friendly names available
			try
			{
				ObjectQuery query = new ObjectQuery("SELECT * FROM Win32_SerialPort");
				ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);
				foreach (ManagementObject obj in searcher.Get())
				{
					String portName = obj.Properties["DeviceID"].Value.ToString();
					// Names are compared uppercased, but entries are stored under the DeviceID as
					// WMI reports it, so a later lookup must use that casing to find the caption.
					int lidx = sPortsL.IndexOf(portName.ToUpper());
					if (lidx < 0) continue;
					DateTime timeoutcheck = DateTime.Now;
					// Elapsed time is measured from the start of the whole query. An entry reached
					// after more than 7 seconds, or a failure after 5, marks details as
					// unavailable, but the current entry is still stored.
					if ((timeoutcheck - getnametimeout).TotalSeconds > 7)
						errorGettingPortDetails = true;
					BoardPort pv = createUpdatePortDataProperties(obj, portName);

					lock (_PortFriendlyNamesList)
					{
						if (_PortFriendlyNamesList.ContainsKey(portName))
						{
							_PortFriendlyNamesList[portName] = pv.getPrefs().get("port.caption");
						}
						else
						{
							_PortFriendlyNamesList.Add(portName, pv.getPrefs().get("port.caption"));
						}
					}
				}
			}
			catch
			{
				DateTime timeoutcheck = DateTime.Now;
				if ((timeoutcheck - getnametimeout).TotalSeconds > 5)
					errorGettingPortDetails = true;
			}
		}

		static Regex vidRegExp = new Regex("VID_(\\w\\w\\w\\w)");
		static Regex pidRegExp = new Regex("PID_(\\w\\w\\w\\w)");
		/// <summary>
		/// Takes the four characters after VID_ and PID_ in a PnP device id. For
		/// "USB\VID_abcd&amp;PID_12ef" it returns "0XABCD_0X12EF", because ToUpper also raises the
		/// x. It returns an empty string unless both parts are found.
		/// </summary>
		private static string ToVIDAndPID_0x(string pnpDeviceId)
		{
			string tmp = pnpDeviceId;
			Match vid = vidRegExp.Match(tmp);
			Match pid = pidRegExp.Match(tmp);
			if (vid.Length > 0 && pid.Length > 0)
				return ("0x" + vid.Groups[1] + "_0x" + pid.Groups[1]).ToUpper();
			return "";
		}

		private static BoardPort createUpdatePortDataProperties(ManagementObject portObject,String port)
		{
			BoardPort prefs=new BoardPort();
			MCUPreferencesMap tmpprefs = new MCUPreferencesMap();
			prefs.setPrefs(tmpprefs);

			string niceName;
			string niceName2 = "";
			{
				string deviceDescription = "";
				niceName = portObject.Properties["Name"].Value.ToString();
				prefs.setOriginalName(niceName);
				try
				{
					deviceDescription = portObject.Properties["Description"].Value.ToString();
					 string p=port;
					 // A four-character name such as COM3 gets two trailing spaces, giving "COM3
					 // - " before the description; names of other lengths are left as they are.
					 if(p.Length==4)
						 p+="  ";
					niceName2 = p + " - " + deviceDescription;
				}
				catch
				{
					// for mono compatibilty
				}
				// If Description could not be read, the caption falls back to the WMI Name
				// property.
				if (string.IsNullOrEmpty(niceName2))
					niceName2 = niceName;
			}
			tmpprefs.put("port.caption", niceName2);
			prefs.setLabel(niceName2);
			prefs.setGenericLabel(niceName2);

			foreach (System.Management.PropertyData pro in portObject.Properties)
			{
				try
				{
					if (pro.Value != null)
					{
						// An array property P is flattened into numbered keys P.value0, P.value1
						// and so on. Null values are skipped, and a property that throws is
						// ignored without stopping the loop.
						if (pro.IsArray)
						{
							int poscnt = 0;
							foreach (object o in (Array)pro.Value)
							{
								tmpprefs.put(pro.Name.ToString() + ".value" + poscnt.ToString(), o.ToString());
								poscnt++;
							}
						}
						else
						{
							tmpprefs.put(pro.Name.ToString(), pro.Value.ToString());
						}
					}
				}
				catch (Exception)
				{
				}
			}
			// The latest query result replaces any earlier entry for the port.
			lock (PortPropertiesList)
			{
				if (PortPropertiesList.ContainsKey(port))
				{
					PortPropertiesList[port] = prefs;
				}
				else
				{
					PortPropertiesList.Add(port, prefs);
				}
			}
			return prefs;
		}

		public static string GetNiceName(string port)
		{
			if (errorGettingPortDetails)
				return port;
			// Reading PortFriendlyNamesList here also triggers the one-time full scan, so the
			// single-port query runs only when that scan did not find the port.
			if (!PortFriendlyNamesList.ContainsKey(port))
			{
				string[] sp = { port };
				GetPrettyNames(sp);
			}
			if (PortFriendlyNamesList.ContainsKey(port))
			{
				return PortFriendlyNamesList[port];
			}
			else
			{
				return port;
			}
		}

	}
}
