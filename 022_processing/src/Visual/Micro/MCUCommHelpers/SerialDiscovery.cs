/*
 * Lists the serial ports currently present and returns a BoardPort for each one. Ports are kept in
 * a static cache for the life of the process, so each port keeps the same BoardPort and
 * preferences across calls. Windows Management Instrumentation (Win32_SerialPort) is queried only
 * for ports seen for the first time. Those ports get a descriptive label and every non-null WMI
 * property copied into their preferences. A slow or failing query sets a static flag that turns
 * off further lookups.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports; 
using System.Text.RegularExpressions;
using System.Management;
using Visual.Micro.Utils;
using System.Linq;

namespace Visual.Micro.MCUCommHelpers
{
    public class SerialDiscovery : MCUDiscovery
    {
        /// <summary>
        /// Each regex captures the four word characters after "VID_" or "PID_" in a PnP device id.
        /// </summary>
        private static Regex vidRegExp = new Regex("VID_(\\w\\w\\w\\w)"); 
		private static Regex pidRegExp = new Regex("PID_(\\w\\w\\w\\w)");
        /// <summary>
        /// Static, so once set by a slow lookup, WMI queries stay off for every later discovery
        /// call in the process.
        /// </summary>
        static bool errorGettingPortDetails = false;

		/// <summary>
		/// Entries are added and never removed, so a port that disappears keeps its cached data if
		/// it comes back.
		/// </summary>
		private static Dictionary<string, BoardPort> _allKnownPorts;
        public static Dictionary<string, BoardPort> AllKnownPorts
        {
            get
            {               
                if(_allKnownPorts == null)
                _allKnownPorts = new Dictionary<string, BoardPort>();
                return _allKnownPorts;
            }
        }

		/// <summary>
		/// The lifecycle hooks are empty; discovery() does all the work each time it is called.
		/// </summary>
		public void setPreferences(MCUPreferencesMap options)
		{}

		public void start()
		{}

		public void stop()
		{}

		public void refresh()
		{}

		/// <summary>
		/// The returned map holds only ports present now. Cached ports that are missing are not
		/// included.
		/// </summary>
		public Dictionary<string, BoardPort> discovery()
		{
			String[] ports = SerialPort.GetPortNames();
            //port name, BoardPort
			Dictionary<string, BoardPort> detectedPorts = new Dictionary<string, BoardPort>();

            //find new ports and check the saved ports
            List<string> newPorts = new List<string>();
            foreach (var port in ports)
            {
                BoardPort boardPort = null;
                if (!AllKnownPorts.ContainsKey(port))
                {
                    // A new port starts with its name as both label and generic label. The WMI
                    // step below may replace the label.
                    boardPort = new BoardPort();
                    boardPort.setPrefs(new MCUPreferencesMap());
                    AllKnownPorts.Add(port, boardPort);
                    boardPort.setLabel(port);
                    boardPort.setGenericLabel(port);
                    newPorts.Add(port);
                }
                else
                {
                    boardPort = AllKnownPorts[port];
                }
                detectedPorts.Add(port, boardPort);
            }

            if (newPorts.Count > 0)
            {
                // Only ports new to the cache are looked up, so the WMI query runs just when ports
                // appear.
                resolvePortProperties(newPorts.ToArray());
            }

            return detectedPorts;
		}

        //quick and dirty. if it gets slow, do one query per always-open service.
        private static void resolvePortProperties(string[] sPorts)
        {
            if (errorGettingPortDetails) return;
            var ports = new List<string>(sPorts);
            // Names are upper-cased so the IndexOf match against WMI DeviceID ignores case.
            for (int i = 0; i < ports.Count; i++) ports[i]=ports[i].ToUpper();


            var start = DateTime.Now;
            try
            {
                ObjectQuery query = new ObjectQuery("SELECT * FROM Win32_SerialPort");
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);

                foreach (ManagementObject portObject in searcher.Get())
                {
                    var serialPort = portObject.Properties["DeviceID"].Value.ToString();
                    int index = ports.IndexOf(serialPort.ToUpper());   
                    if (index < 0) continue;                        // ignore ports we not interested in.

                    //check for a major performance issue...
                    var stop = DateTime.Now;
                    // Once more than 7 seconds have passed, the flag turns off future lookups, but
                    // the current port is still processed.
                    if ((stop - start).TotalSeconds > 7) errorGettingPortDetails = true;

                    createUpdatePortDataProperties(portObject, serialPort);
                }
            }
            catch
            {
                var stop = DateTime.Now;
                // Any exception ends the whole lookup. It turns off future lookups only if more
                // than 5 seconds have passed.
                if ((stop - start).TotalSeconds > 5) errorGettingPortDetails = true;
            }

        }

        private static void createUpdatePortDataProperties(ManagementObject portObject, string port)
        {
            var boardInfo = AllKnownPorts[port];
            var props = boardInfo.getPrefs();

            //"Arduino Mega (COM3)"
            string caption = portObject.Properties["Name"].Value.ToString();
            boardInfo.setOriginalName(caption);

            string description = "";
            string description2 = "";
            try
            {
                // If Description is missing, the exception leaves description empty and the
                // caption is used instead.
                description2 = portObject.Properties["Description"].Value.ToString();
                string com = port;
                // Four-character names get two trailing spaces, e.g. "COM3" gives "COM3   - USB
                // Serial Device" (three spaces before the dash).
                if (com.Length == 4) com += "  ";
                description = com + " - " + description2;
            }
            catch
            { }
            if (string.IsNullOrEmpty(description)) description = caption;
            props.put("port.caption", description);
            boardInfo.setLabel(description);

            foreach (PropertyData data in portObject.Properties)
            {
                try
                {
                    if (data.Value != null)
                    {
                        // Array values are stored under numbered keys, e.g. "Name.value0",
                        // "Name.value1". Scalars use the bare property name. A property that
                        // throws is skipped without stopping the others.
                        if (data.IsArray)
                        {
                            int i = 0;

                            foreach (object o in (Array)data.Value)
                            {
                                props.put(data.Name.ToString()+".value"+i.ToString() , o.ToString());
                                i++;
                            }
                        }
                        else
                        {
                            props.put(data.Name.ToString(), data.Value.ToString());
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Turns a PnP id such as "USB\VID_2341&amp;PID_0043\1" into "0X2341_0X0043"; ToUpper also
        /// upper-cases the "x". Returns "" unless both parts are found.
        /// </summary>
        private static string ToVIDAndPID_0x(string pnpDeviceId)
        {
            string txt = pnpDeviceId;
            Match vid = vidRegExp.Match(txt);
            Match pid = pidRegExp.Match(txt);
            if (vid.Length > 0 && pid.Length > 0) return ("0x" + vid.Groups[1] + "_0x" + pid.Groups[1]).ToUpper(); 
            return "";
        }

    }
}
