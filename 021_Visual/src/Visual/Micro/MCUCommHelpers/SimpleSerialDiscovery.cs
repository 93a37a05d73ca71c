/*
 * Lists the serial ports the operating system reports and keeps one BoardPort per port name in a
 * static cache shared by every instance. Each discovery call rebuilds the result from the current
 * names. A name not yet cached gets a new BoardPort with empty preferences, labels set to the
 * name, and a "port.caption" preference. The lifecycle overrides do nothing.
 */
using System.Collections.Generic;
using Visual.Micro.Utils;

namespace Visual.Micro.MCUCommHelpers
{
    public class SimpleSerialDiscovery: MCUDiscoveryBase, IMCUDiscovery
    {
        static Dictionary<string, BoardPort> _allKnownPorts;
        public override void onShutdown()
        {
        }

        public static Dictionary<string, BoardPort> AllKnownPorts
        {
            get
            {
                if (_allKnownPorts == null)
                    _allKnownPorts = new Dictionary<string, BoardPort>();
                return _allKnownPorts;
            }
        }

        public override void setPreferences(MCUPreferencesMap options)
		{
		}
		public override void start()
		{
		}
		public override void stop()
		{
		}
		public override void refresh()
		{
		}

        public override Dictionary<string, BoardPort> discovery()
        {
			string[] names = System.IO.Ports.SerialPort.GetPortNames();

            var portsFound = new Dictionary<string, BoardPort>();
            var portsAdded = new List<string>();
            foreach (var name in names)
            {
                BoardPort bport=null;
                // A name seen on an earlier call reuses its cached BoardPort, so callers get the
                // same object each time; names no longer reported stay cached but are not
                // returned.
                if (!AllKnownPorts.ContainsKey(name))
                {
                    bport = new BoardPort();
                    bport.setPrefs(new MCUPreferencesMap());
                    // The port must be cached before createUpdatePortDataProperties runs, because
                    // that method looks it up by name.
                    AllKnownPorts.Add(name, bport);
                    bport.setLabel(name);
                    bport.setGenericLabel(name);
                    portsAdded.Add(name);

                    createUpdatePortDataProperties(name);
                }
                else
                {
                    bport = AllKnownPorts[name];
                }

                // Skips a name listed twice, which would otherwise make Add throw.
                if (!portsFound.ContainsKey(name))
                    portsFound.Add(name, bport);
            }

            return portsFound;
        }

        private static void createUpdatePortDataProperties(string port)
        {
            BoardPort bport = AllKnownPorts[port];
            MCUPreferencesMap userPrefs = bport.getPrefs();

            string port_caption;
            string label = "";
            string caption = "";
            {
                port_caption = port;
                bport.setOriginalName(port_caption);
                label= port;
                caption = port;
                userPrefs.put("port.caption", caption);
                bport.setLabel(caption);
            }
        }
    }
}
