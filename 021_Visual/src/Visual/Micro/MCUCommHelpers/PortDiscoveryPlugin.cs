/*
 * Runs an external port-discovery tool as a child process and greets it on stdin with HELLO and
 * START_SYNC. Its stdout is then read line by line and buffered until the curly braces balance,
 * and each complete buffer is parsed as a JSON event. Each event adds, refreshes or marks invalid
 * a BoardPort keyed by address in _allKnownPorts, which discovery() hands out. start launches the
 * tool only while ct is null, and stop and Dispose send QUIT and then kill it. Exceptions in the
 * handlers and lifecycle methods are swallowed.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Security.Cryptography;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Visual.Micro.ConsolePortUtils;
using Visual.Micro.McuUtils.MicroIO;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;

namespace Visual.Micro.MCUCommHelpers
{
    /// <summary>
    /// Discovers ports by running an external discovery tool and reading the JSON port events it writes.
    /// </summary>
    public class PortDiscoveryPlugin : MCUPluginDiscoveryBase, IMCUDiscovery
    {
        #region Members

        /// <summary>
        /// Keyed by port address. New ports replace the whole dictionary with a copy, while
        /// existing BoardPort objects are updated in place, so a caller's older reference misses
        /// new ports but sees changes to known ones.
        /// </summary>
        internal Dictionary<string, BoardPort> _allKnownPorts = new Dictionary<string, BoardPort>();
        /// <summary>
        /// Holds partial JSON across stdout lines until the braces balance, and is reset after each
        /// complete message.
        /// </summary>
        internal StringWriter lastPortScanDataResult = null;
        internal StringWriter lastPortScanErrorResult = null;
        #endregion

        #region Constructor

        /// <summary>
        /// Initialize a new instance of the <see cref="PortDiscoveryPlugin"/> class.
        /// </summary>
        /// <param name="toolUniqueName"></param>
        /// <param name="discCmd"></param>
        /// <param name="prefs"></param>
        public PortDiscoveryPlugin(string toolUniqueName, string[] discCmd, MCUPreferencesMap prefs) : base(toolUniqueName, discCmd, prefs)
        {
            _allKnownPorts = new Dictionary<string, BoardPort>();
            lastPortScanDataResult = new StringWriter();
            lastPortScanErrorResult = new StringWriter();
        }
        /// <summary>
        /// Stops the discovery tool on shutdown.
        /// </summary>
        public override void onShutdown()
        {
            Dispose();
        }
        public Dictionary<string, BoardPort> AllKnownPorts { get { return _allKnownPorts; } }

        #endregion

        #region IdiscoveryPlugin Members

        /// <summary>
        /// Returns the cached port details.
        /// </summary>
        /// <returns></returns>
        public override Dictionary<string, BoardPort> discovery()
        {
            // Returns the current dictionary itself, not a copy, and a later port addition swaps
            // in a new one.
            return _allKnownPorts;
        }

        /// <summary>
        /// Runs on a thread-pool thread once per stdout line after BeginOutputReadLine. Lines are
        /// ignored during shutdown, at end of stream (null) and when blank.
        /// </summary>
        private void OnDataReceived(object p, DataReceivedEventArgs e)
        {

            try
            {
                if (SketchBase.IsShuttingDown)
                    return;

                if (null == e.Data)
                    return;

                if (string.IsNullOrEmpty(e.Data.Trim()))
                    return;

                lastPortScanDataResult.Write(e.Data);

                bool ready = false;
                var res = lastPortScanDataResult.ToString();
                // Split yields one more piece than the character count, so equal lengths mean
                // equal numbers of '{' and '}'. Buffering "{" gives 2 vs 1 (wait), and adding
                // "\"a\":1}" gives 2 vs 2 (parse). A brace-free line on an empty buffer is 1 vs 1,
                // fails to parse and is discarded. Braces inside string values are counted too.
                if ((res.Split('{').Length) == (res.Split('}').Length))
                    ready = true;
                if (ready)
                {
                    lastPortScanDataResult = new StringWriter();
                    ProcessJsonResult(res);
                }
            }
            catch { }
        }

        private void ProcessJsonResult(string s)
        {
            try
            {
                JObject o = null;
                BoardPort port = null;
                try
                {
                    // Text that is not a JSON object leaves o null, and the event is dropped.
                    o = JObject.Parse(s);
                }
                catch { }
                if (null == o)
                    return;

                string eventType = "";
                if (o["eventType"] != null)
                {
                    eventType = o["eventType"].ToString();

                }
                if (o["port"] != null)
                {
                    var pa = o["port"];

                    string address = pa["address"].ToString();
                    // Only "remove" marks a port unavailable, and any other or missing eventType
                    // is treated as an add. A remove for an unknown address changes nothing.
                    string claim_available = eventType == "remove" ? "false" : "true";

                    string key = address;

                    if (claim_available.ToLower() == "false")
                    {
                        if (_allKnownPorts.ContainsKey(key))
                        {
                            port = _allKnownPorts[key];
                            port.InvalidPort = true;
                        }
                        return;
                    }

                    // label, protocol and protocolLabel must be present. If one is missing,
                    // ToString on null throws, the outer catch swallows it, and a new port is not
                    // added.
                    string addressLabel = pa["label"].ToString();
                    string boardName = "";
                    string protocol = pa["protocol"].ToString();
                    string protocolLabel = pa["protocolLabel"].ToString();

                    var ps = pa["properties"];
                    if (ps != null && ps["name"] != null)
                    {
                        // Properties without a name leave boardName empty.
                        boardName = ps["name"].ToString();
                    }

                    // With name "Uno" and label and address "COM3" this gives "Uno on COM3  at
                    // COM3" (two spaces). Without a name it gives "COM3 at COM3".
                    string boardNameFull = (string.IsNullOrEmpty(boardName) ? addressLabel : boardName + " on " + addressLabel + " ") + " at " + address;

                    if (_allKnownPorts.ContainsKey(key))
                    {
                        port = _allKnownPorts[key];
                        if (claim_available.ToLower() == "false")
                        {
                            port.InvalidPort = true;
                            return;
                        }
                        // A port seen again after a remove reuses the same BoardPort object and
                        // becomes valid again.
                        port.InvalidPort = false;
                    }
                    else
                    {
                        port = new BoardPort();
                        port.setPrefs(new MCUPreferencesMap());
                        // Copy on write, so a pass already enumerating the old map stays valid.
                        var newPorts = new Dictionary<string, BoardPort>(_allKnownPorts);
                        newPorts.Add(key, port);
                        _allKnownPorts = newPorts;
                    }
                    port.setLabel(boardNameFull);
                    port.setGenericLabel(boardNameFull);
                    port.setAddress(address);
                    port.setBoardName(boardName);
                    port.setProtocol(protocol);

                    // If the monitor manager resolves a monitor for the protocol, its console type
                    // is used, and "teensy" falls back to ConsoleTeensyPortBase. Otherwise
                    // MCUPluginDiscoverer is not set. consoleType is a single value on this
                    // plugin, so the latest resolved event sets it for all of its ports.
                    Type t = null;
                    try
                    {
                        if (SketchBase.discoveryManagerAvailable && (SketchBase.discoveryManager.MonitorManager != null))
                        {
                            var m = SketchBase.discoveryManager.MonitorManager.ResolveMonitor(protocol, port.getPrefs());
                            if (m != null)
                            {
                                t = m.consoleType;
                            }
                        }
                    }
                    catch { }
                    if (t != null)
                    {
                        port.MCUPluginDiscoverer = this;
                        consoleType = t;
                    }
                    else if (protocol == "teensy")
                    {
                        port.MCUPluginDiscoverer = this;
                        consoleType = typeof(ConsoleTeensyPortBase);
                    }
                    port.getPrefs().put("serial.port.port", address); // we have this value here so might as well duplicate it
                    port.getPrefs().put("serial.port.label", addressLabel); // we have this value here so might as well duplicate it
                    port.getPrefs().put("serial.port.protocol", protocol); // we have this value here so might as well duplicate it
                    port.getPrefs().put("serial.port.protocol.label", protocolLabel); // we have this value here so might as well duplicate it

                }
            }
            catch { }
        }
        private void OnErrorReceived(object p, DataReceivedEventArgs e)
        {
            lastPortScanErrorResult.Write(e.Data);
        }

        /// <summary>
        /// Starts the discovery tool unless it is already running
        /// </summary>
        public override void start()
        {
            // ct is assigned before the process starts and is not cleared by stop, failure or
            // Dispose. After the first call, start therefore never launches the tool again.
            if (ct != null)
                return;
            init();
        }

        /// <summary>
        /// Initializes the plugin
        /// </summary>
        private void init()
        {
            // ToolCmd[0], with its quotes trimmed, is the executable, and the other elements
            // joined by spaces are its arguments. An empty ToolCmd returns before ct is created.
            try
            {
                //Start the process
                if (ToolCmd.Length == 0)
                    return;

                string[] argSplit = ToolCmd;

                string cmd = argSplit[0].Trim('"');

                //Figure the arguments to the exe:
                string args = null;
                if (argSplit.Length > 1)
                    args = string.Join(" ", argSplit, 1, argSplit.Length - 1);

                ct = new Process();
                ct.StartInfo.FileName = cmd;
                if (args != null)
                    ct.StartInfo.Arguments = args;

                ct.StartInfo.RedirectStandardOutput = true;
                ct.StartInfo.RedirectStandardInput = true;
                ct.StartInfo.UseShellExecute = false;
                ct.StartInfo.CreateNoWindow = true;

                //Capture messages.
                ct.OutputDataReceived += new DataReceivedEventHandler(OnDataReceived);

                ct.Start();
                // Reading must begin after Start. HELLO is sent before START_SYNC, after which the
                // tool streams port events as JSON that OnDataReceived collects.
                ct.BeginOutputReadLine();
                ct.StandardInput.WriteLine(string.Format("HELLO 1 \"Visual Micro {0}.{1}\"", "2.2026.0422", SketchBase.VM_VER_MINOR));
                ct.StandardInput.WriteLine("START_SYNC");
            }
            catch (Exception)
            {
                try
                {
                    ct.Kill();
                }
                catch { }
            }
        }

        /// <summary>
        /// Preferences supplied after construction are ignored.
        /// </summary>
        public override void setPreferences(MCUPreferencesMap options)
        {
        }

        public override void stop()
        {
            try
            {
                if (ct != null)
                {
                    // QUIT is written and the process is killed right away without waiting for it
                    // to exit. Errors, such as a process that has already exited, are swallowed.
                    ct.StandardInput.WriteLine("QUIT");
                    ct.Kill();
                }
            }
            catch { }
        }

        public override void refresh()
        {

        }
        /// <summary>
        /// Same shutdown as stop, and it is called from onShutdown.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (ct != null)
                {
                    ct.StandardInput.WriteLine("QUIT");
                    ct.Kill();
                }
            }
            catch { }
        }
        #endregion
    }
}
