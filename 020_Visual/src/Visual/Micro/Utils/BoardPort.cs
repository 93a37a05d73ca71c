using System;
using Visual.Micro.MCUCommHelpers;

namespace Visual.Micro.Utils
{
    /// <summary>
    /// Holds one detected port: address, protocol, board name and labels, plus a preferences map
    /// that receives the USB vid, pid and serial parsed from the Windows PNP device id.
    /// </summary>
    public class BoardPort
    {
        public DateTime lastPingTime;
        public string WinCaption;
        public string WinDescription;
        public string WinDeviceID;
        public string Win32PortType;
        public bool InvalidPort;
        public DateTime LastTXTUpdateTime; //Datetime of the last time we wrote the .txt
        public DateTime NewTXTConfigRequired; // Mark a time where config information has changed 

        public object service;
        /// <summary>
        /// Each pattern captures the four word characters after "VID_" or "PID_"; only the first
        /// match in the device id is used.
        /// </summary>
        private static readonly System.Text.RegularExpressions.Regex vidRegExp = new System.Text.RegularExpressions.Regex(@"VID_(\w\w\w\w)");
        private static readonly System.Text.RegularExpressions.Regex pidRegExp = new System.Text.RegularExpressions.Regex(@"PID_(\w\w\w\w)");
        public MCUDiscoveryBase MCUPluginDiscoverer { get; set; }
        /// <summary>
        /// These groups are static, so every BoardPort shares the last parsed vid and pid;
        /// concurrent parsing on different ports can overwrite each other's values.
        /// </summary>
        private static System.Text.RegularExpressions.Group vid;
        private static System.Text.RegularExpressions.Group pid;
        private MCUPreferencesMap prefs;

        public override string ToString()
        {
            return getLabel() + " ," + getAddress() + " ," + getProtocol();
        }

        private string address = "",
            protocol = "",
            boardName = "",
            label = "",
            genericLabel = "";

        public string BluetoothAddress = "";
        public string BluetoothName = "";
        /// <summary>
        /// Kept apart from the address so a port shared by two boards can still be traced back to
        /// its original name.
        /// </summary>
        private string originalName; //same as address unless there are two boards connected to the same port

        /// <summary>
        ///     Returns the address of this board
        /// </summary>
        /// <returns></returns>
        public string getAddress()
        {
            return address;
        }

        /// <summary>
        ///     Sets the address of this board
        /// </summary>
        /// <param name="address"></param>
        public void setAddress(string address)
        {
            this.address = address;
        }

        /// <summary>
        ///     Returns the protocol of this board
        /// </summary>
        /// <returns></returns>
        public string getProtocol()
        {
            return protocol;
        }

        /// <summary>
        ///     Sets the protocol of this board
        /// </summary>
        /// <param name="protocol"></param>
        public void setProtocol(string protocol)
        {
            this.protocol = protocol;
        }

        /// <summary>
        ///     Returns the name of this board
        /// </summary>
        /// <returns></returns>
        public string getBoardName()
        {
            return boardName;
        }

        /// <summary>
        ///     Sets the name of this board
        /// </summary>
        /// <param name="boardName"></param>
        public void setBoardName(string boardName)
        {
            this.boardName = boardName;
        }

        /// <summary>
        ///     Sets all the preferences that this board will need.
        /// </summary>
        /// <param name="prefs"></param>
        public void setPrefs(MCUPreferencesMap prefs)
        {
            this.prefs = prefs;
        }

        /// <summary>
        ///     Retrieves the preferences
        /// </summary>
        /// <returns></returns>
        public MCUPreferencesMap getPrefs()
        {
            return prefs;
        }

        /// <summary>
        ///     Sets a label for this board
        /// </summary>
        /// <param name="label"></param>
        public void setLabel(string label)
        {
            this.label = label;
        }

        /// <summary>
        ///     Retrieves the label assigned to this board
        /// </summary>
        /// <returns></returns>
        public string getLabel()
        {
            return label;
        }

        public void setGenericLabel(string label)
        {
            genericLabel = label;
        }

        public string getGenericLabel()
        {
            return genericLabel;
        }

        public string getOriginalName()
        {
            return originalName;
        }

        public void setOriginalName(string value)
        {
            originalName = value;
        }

        /// <summary>
        /// Requires setPrefs to have been called first, and the map must hold "PNPDeviceID"; the
        /// vid and pid keys are written as a side effect of ToVIDAndPID_0x.
        /// </summary>
        public void setDeviceHardwareVidPid()
        {
            var name = prefs.get("HardwareId");
            var id = prefs.get("DeviceId");
            var pnp = prefs.get("PNPDeviceID");
            var vid_pid = ToVIDAndPID_0x(pnp);

            try
            {
                // The serial is the third backslash-separated segment of the PNP id; a shorter id
                // throws out of range and "iserial" is simply left unset.
                var parts = pnp.Split(new[] { '\\' }); //USB\VID_1234&PID_0036\54A71A1388184054425120202020FF1C
                prefs.put("iserial", parts[2]);
            }
            catch
            {
            } //ignore index out of range
        }


        /// <summary>
        /// For "USB\VID_1234&amp;PID_0036\..." this stores vid "0x1234", pid "0x0036", vidpid
        /// "12340036" and vid_pid "0x1234_0x0036", then returns the last one. Returns "" and writes
        /// nothing unless both ids are found.
        /// </summary>
        private string ToVIDAndPID_0x(string pnpDeviceId)
        {
            var id = pnpDeviceId;


            var vidMatch = vidRegExp.Match(id);
            var pidMatch = pidRegExp.Match(id);

            if (vidMatch.Length > 0 && pidMatch.Length > 0)
            {
                vid = vidMatch.Groups[1];
                pid = pidMatch.Groups[1];
                prefs.put("vid", "0x" + vid);
                prefs.put("pid", "0x" + pid);
                prefs.put("vidpid", vid.Value + pid.Value);
                prefs.put("vid_pid", "0x" + vid + "_0x" + pid);
                return prefs.get("vid_pid");
            }

            return "";
        }
    }
}
