/*
 * Gathers serial-port candidates from several discoverer objects into one address-keyed map of
 * BoardPort entries. The constructor builds and starts a serial discoverer (with a fallback), a
 * network one and a Teensy one. AddPluggable appends tool-based discoverers named by a board's
 * preferences, and RemovePluggables stops and drops them. discovery() walks the discoverers in
 * list order, keeps the first port seen for each key, adds a resolved board name to labels not yet
 * renamed, and caches the result. onShutdown sets a flag that refresh() and a running discovery()
 * check.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Visual.Micro.ConsolePortUtils;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;
using Board = Visual.Micro.TorneZaAPI.Board;

namespace Visual.Micro.MCUCommHelpers
{
    public class PortDiscoveryManager
    {
        /// <summary>
        /// Holds the exception thrown while building or querying SerialDiscovery in the
        /// constructor; it stays null when that succeeded or when friendly names were off.
        /// </summary>
        public Exception serialPortLookupError;

        private bool isShuttingDown = false;
        private List<MCUDiscoveryBase> _discoverers;
        private MonitorDiscoveryManager _monitorDiscoveryManager;
        public List<MCUDiscoveryBase> Discoverers { get { return _discoverers; } }
        /// <summary>
        /// Last completed result of discovery(); null until one pass finishes.
        /// </summary>
        private Dictionary<string, BoardPort> _discoveredBoardPorts;
        

        public MonitorDiscoveryManager MonitorManager { get { return _monitorDiscoveryManager; } }
        public void RemovePluggables()
        {
            if (_discoverers == null) return;
            // ToList copies the matches, so the loop can remove them from _discoverers without
            // disturbing its own enumeration; each is stopped before removal.
            var pluggableDiscoveries = _discoverers.Where(x => x.GetType().IsAssignableFrom(typeof(PortDiscoveryPlugin))).ToList();
            if (pluggableDiscoveries.Count > 0)
            {//remove any teensy tools/pluggables
                foreach (var plugDisc in pluggableDiscoveries)
                {
                    plugDisc.stop();
                    _discoverers.Remove(plugDisc);
                }
            }

            if(MonitorManager != null)
            {
                MonitorManager.RemovePluggables();
            }
        }

        public MCUDiscoveryBase AddPluggable(Board boardPreferences)
        {
            try
            {
                var board = boardPreferences;

                //The board has a pluggable_discovery.required value that gives us something like:
                // teensy:teensyports.exe or
                // teensy:boards_txt.js
                // monitor:serialMonitor"
                if (MonitorManager != null)
                {
                    // This call comes before the null check below, so the monitor manager is given
                    // the board even when it is null.
                    MonitorManager.AddPluggables(board);
                }

                if (board == null) return null;
                string discTool = board.get("pluggable_discovery.required");
                if (discTool == null) return null;
                
                // A value such as "pkg:tool" gives package "pkg" and filename "tool"; a value with
                // no colon keeps the board's own package and uses the whole value as the filename;
                // pieces after a second colon are ignored.
                string[] split = discTool.Split(':');
                string pluggablePackage = board.TargetPackage.getName();
                string pluggableFilename = "";
                if (split.Length > 1)
                {
                    pluggablePackage = split[0];
                    pluggableFilename = split[1];
                }
                else
                {
                    pluggableFilename = split[0];
                }

                MCUTargetPlatform platform = board.TargetPlatform;
                // Discoverers are matched on the full unsplit value, so a second board naming the
                // same tool reuses the existing discoverer instead of starting another.
                MCUDiscoveryBase discovery = _discoverers.Where(
                        d => d.ToolName != null && d.ToolName == discTool).FirstOrDefault();
                if (discovery == null)
                {
                    try
                    {
                        string toolPath = board.get("runtime.tools." + pluggableFilename + ".path");// this won't always be teensy, use the discTool
                        if (toolPath != null && Directory.Exists(toolPath))
                        {
                            // For "pkg:tool" this looks for tool.exe inside the folder given by
                            // runtime.tools.tool.path; a missing folder or file leaves discovery
                            // null.
                            string fullPath = Path.Combine(toolPath, pluggableFilename + ".exe");
                            if (File.Exists(fullPath))
                            {
                                discovery = new PortDiscoveryPlugin(discTool, new[] { fullPath }, board);
                                _discoverers.Add(discovery);
                                // The discoverer joins the list before start(), so if start or the
                                // teensy step throws, the inner catch keeps it listed and it is
                                // still returned.
                                discovery.start();

                                if (pluggablePackage == "teensy")
                                {
                                    string teensyTools = board.get("runtime.tools.teensy-tools.path");
                                    if (!string.IsNullOrEmpty(teensyTools))
                                    {
                                        string monitorpath = Path.Combine(teensyTools, "teensy_serialmon.exe");
                                        // Sets a static path shared by Teensy console ports; the
                                        // latest teensy board added with this preference sets it.
                                        ConsoleTeensyPortBase.MonitorExeFilePath= monitorpath;
                                    }

                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                        
                    }
                }
                return discovery;
            }
            catch
            {
                return null;
            }
        }

        public PortDiscoveryManager()
        {
            _monitorDiscoveryManager = new MonitorDiscoveryManager();
            _discoverers = new List<MCUDiscoveryBase>();
            // With friendly names on, SerialDiscovery runs one discovery() here; if constructing
            // or querying it throws, the error is kept and SimpleSerialDiscovery is used instead.
            if (SketchBase.serialFriendlyNames)
            {
                try
                {
                    SerialDiscovery serialDiscovery = new SerialDiscovery();
                    serialDiscovery.discovery();
                    _discoverers.Add(serialDiscovery);
                }
                catch (Exception e)
                {
                    serialPortLookupError = e;
                    _discoverers.Add(new SimpleSerialDiscovery());
                }
            }
            else
                _discoverers.Add(new SimpleSerialDiscovery());

            // Network and Teensy discoverers that fail to construct are skipped silently, so the
            // list may hold only the serial discoverer.
            try
            {
                _discoverers.Add(new NetworkDiscovery());
            }
            catch (Exception)
            {
            }
            try
            {
                _discoverers.Add(new TeensyDiscovery());
            }
            catch (Exception)
            {
            }

            // A discoverer whose start() throws stays in the list and is still queried by
            // discovery().
            foreach (IMCUDiscovery discoverer in _discoverers)
            {
                try
                {
                    discoverer.start();
                }
                catch (Exception)
                {
                }
            }
        }


        public void refresh()
        {
            if (isShuttingDown) return;
            foreach (IMCUDiscovery i in _discoverers)
                i.refresh();
        }

        public void onShutdown()
        {
            // The flag is set before the shutdown calls, so a discovery() loop already in progress
            // returns null at its next check.
            isShuttingDown = true;
            if (MonitorManager != null)
            {
                MonitorManager.onShutdown();
            }
            foreach (IMCUDiscovery i in _discoverers)
                i.onShutdown();
        }

        public Dictionary<string, BoardPort> discoveredBoardPorts
        {
            get
            {
                // Throws until discovery() has completed at least once.
                if (_discoveredBoardPorts != null) { return _discoveredBoardPorts; }
                throw new Exception("Attempt to get a list of ports before port discovery has completed loading, or port discovery is disabled?");
            }
        }

        public Dictionary<string, BoardPort> discovery()
        {
            if (_discoverers == null) return null;
            Dictionary<string, BoardPort> allPorts = new Dictionary<string, BoardPort>();

            foreach (MCUDiscoveryBase discover in _discoverers)
            {
                // The flag is checked around each discoverer call and each port; an abandoned pass
                // drops its partial map and leaves the cached one unchanged.
                if (isShuttingDown) return null;
                Dictionary<string, BoardPort> ports = discover.discovery();
                if (isShuttingDown) return null;
                foreach (var t in ports)
                {
                    if (isShuttingDown) return null;

                    BoardPort port = t.Value;
                    // When two discoverers report the same key, the port from the one earlier in
                    // the list is kept.
                    if (allPorts.ContainsKey(t.Key))
                    {
                        continue;
                    }

                    //set the board name if found...
                    string boardID = port.getPrefs().get("board");
                    // An empty board preference skips relabeling; a null one writes back the
                    // unchanged generic label.
                    if (boardID != "")
                        if (port.getGenericLabel() == port.getLabel())
                        {
                            // Only ports whose label still equals the generic label are renamed,
                            // so the suffix is added once: after setLabel the two differ and later
                            // passes leave it until the discoverer resets the label.
                            string newLabel = port.getGenericLabel();
                            if (boardID != null)
                            {
                                try
                                {
                                    string foundBoardID = SketchBase.CurrentMCUApplication.resolveDeviceByBoardID(boardID);
                                    // For example, generic label "COM3" with a board ID resolving
                                    // to "MyBoard" becomes "COM3 (MyBoard)"; an empty or failed
                                    // lookup leaves "COM3".
                                    if (!string.IsNullOrEmpty(foundBoardID)) newLabel += " (" + foundBoardID + ")";
                                }
                                catch
                                {
                                }
                            }
                            port.setLabel(newLabel);
                        }
                    allPorts.Add(t.Key, port);
                }
            }
            _discoveredBoardPorts = allPorts;
            return allPorts;
        }


    }
}
