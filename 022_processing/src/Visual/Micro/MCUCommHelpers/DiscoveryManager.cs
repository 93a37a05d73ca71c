/*
 * Builds the set of board ports the program shows by asking each discoverer in turn and merging
 * their results. The constructor creates the serial and network discoverers and starts them,
 * `refresh` forwards to each one, and `discovery` gathers their ports, adds the resolved device
 * name to port labels that have not been changed yet, and caches the merged map.
 * `discoveredBoardPorts` returns that cache, so `discovery` must run before anything reads it.
 */
using System;
using System.Collections.Generic;
using Visual.Micro.Utils;
using processing.app;

namespace Visual.Micro.MCUCommHelpers
{
    public class DiscoveryManager
    {
        /// <summary>
        /// Discoverers in the order they are queried: serial first, then network.
        /// </summary>
        List<MCUDiscovery> discoverers;

        /// <summary>
        /// Set only by discovery(); stays null until then, which makes discoveredBoardPorts throw.
        /// </summary>
        Dictionary<string, BoardPort> _discoveredBoardPorts;

        public DiscoveryManager()
        {
            discoverers = new List<MCUDiscovery>();

            discoverers.Add(new SerialDiscovery());
            discoverers.Add(new NetworkDiscovery());

            foreach (var discoverer in discoverers)
            {
                try
                {
                    // A discoverer that fails to start is ignored and still stays in the list, so
                    // later refresh and discovery calls still reach it.
                    discoverer.start();
                }
                catch (Exception) { }
            }
        }

        public void refresh()
        {
            foreach (var discoverer in discoverers)
                discoverer.refresh();
        }


        public Dictionary<string, BoardPort> discoveredBoardPorts
        {
            get
            {
                if (_discoveredBoardPorts != null)
                { return _discoveredBoardPorts; }
                // Throws until discovery() has run at least once.
                throw new Exception("Attempt to get a list of ports before port discovery has completed loading, or port discovery is disabled?");
            }
        }

        public Dictionary<string, BoardPort> discovery()
        {
            // Each call builds a new map. Dictionary.Add throws ArgumentException if two
            // discoverers report the same key.
            Dictionary<string, BoardPort> boards = new Dictionary<string, BoardPort>(); 

            foreach (var discoverer in discoverers)
            {
                Dictionary<string, BoardPort> boards_d = discoverer.discovery();
                foreach (KeyValuePair<string, BoardPort> pair in boards_d)
                {
                    var port = pair.Value;
                    var board = port.getPrefs().get("board");
                    // An empty board id skips labelling, but the port is still added below.
                    if (board != "")
                    {
                        // The label is changed only while it still equals the generic label, so a
                        // port already decorated or relabelled elsewhere is left alone. For
                        // example, "COM3" with a board id becomes "COM3 (<device name>)".
                        if (port.getGenericLabel() == port.getLabel())
                        {   //Label1 = GenericLabel only while still undecorated
                            string label1 = port.getGenericLabel();
                            if (board != null)
                            {
                                string deviceName = SketchBase.CurrentMCUApplication.resolveDeviceByBoardID(board);
                                label1 += " (" + deviceName + ")";
                            }
                            port.setLabel(label1);
                        }
                    }
                    boards.Add(pair.Key, port);
                }
            }
            _discoveredBoardPorts = boards;
            return boards;
        }
    }
}
