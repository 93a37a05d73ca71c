/*
 * Runs a Teensy port-scanner executable from the hardware tools folder and turns the JSON objects
 * it prints into BoardPort entries keyed by device address. Output lines are buffered until the
 * text ends with "}", then parsed; an offline report marks the known port invalid instead of
 * removing it. The process handle and port map are static, so all instances share one scanner and
 * one map, and discovery() returns that map without scanning.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Visual.Micro.ConsolePortUtils;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Visual.Micro.MCUCommHelpers {
	public class TeensyDiscovery : MCUDiscoveryBase, IMCUDiscovery {
		public override void onShutdown() {
			Dispose();
		}

		public static Dictionary<string, BoardPort> AllKnownPorts { get { return _allKnownPorts; } }

		public override Dictionary<string, BoardPort> discovery() {
			return _allKnownPorts;
		}

		static Process ct = null;

		static Dictionary<string, BoardPort> _allKnownPorts = new Dictionary<string, BoardPort>(); //a parsed version of what the port scanner has reported
		static StringWriter lastPortScanDataResult = null;
		static StringWriter lastPortScanErrorResult = null;
        private string serialPortsEXE= "teensy_ports.exe";

        public TeensyDiscovery() {
			// Each new instance replaces the shared map and buffers, dropping ports an earlier
			// instance collected.
			_allKnownPorts = new Dictionary<string, BoardPort>();
			lastPortScanDataResult = new StringWriter();
			lastPortScanErrorResult = new StringWriter();
			consoleType = typeof(ConsoleTeensyPortBase);
		}
        
		//converts the port scanner's JSON formatted results into a BoardPort and updates the dictionary between the old and new as requred
		private void ProcessJsonResult(string s) {
			try {
				JObject jsonResult = null;
				BoardPort port = null;

				try {
				    jsonResult = JObject.Parse(s);
				}
				catch {
				}
				// A chunk that is not valid JSON is dropped silently.
				if (jsonResult == null) return;

				// A message missing address or online, or an online one missing label, boardName
				// or protocol, throws on ToString and is discarded by the outer catch.
				string address = jsonResult["address"].ToString(); // 004716840
				string online = jsonResult["online"].ToString(); // false
						
				string key = address;
				// Any online value other than "false", compared case-insensitively, counts as
				// present; an offline report for an unknown address is ignored.
				if (online.ToLower()=="false")
				{   //Teensy removed
                    if (_allKnownPorts.ContainsKey(key))
					{
                        port = _allKnownPorts[key];
						port.InvalidPort = true;
					}
					return;
				}

			    string label = jsonResult["label"].ToString(); // Teensy 4.1
				string boardName = jsonResult["boardName"].ToString(); // Teensy 4.1
			    string protocol = jsonResult["protocol"].ToString();

				// For example, label "Teensy 4.1" at address "004716840" gives "Teensy 4.1 at
				// 004716840"; setting it as both label and generic label lets the manager's
				// relabeling apply again after each update.
				string friendlyLabel = label + " at " + address;
				if (_allKnownPorts.ContainsKey(key)) {

					//Teensy existing
					port = _allKnownPorts[key];
					if (online.ToLower() == "false"){
					    //Teensy Removed
					    port.InvalidPort = true;
						return;
					}
					else {
					    //Teensy found
					    port.InvalidPort = false;
					}
				}
				else {
				    //New Teensy
					port = new BoardPort();
				    port.MCUPluginDiscoverer = this;
					port.setPrefs(new MCUPreferencesMap());
					// Copy on write, so a pass already enumerating the old map stays valid.
					var newPorts = new Dictionary<string, BoardPort>(_allKnownPorts);
					newPorts.Add(key, port);
					_allKnownPorts = newPorts;
				}

				port.setLabel(friendlyLabel);
				port.setGenericLabel(friendlyLabel);
				port.setAddress(address);
				port.setBoardName(boardName);
				port.setProtocol(protocol);
				port.getPrefs().put("serial.port.port",	address);
				port.getPrefs().put("serial.port.label", label);
				port.getPrefs().put("serial.port.protocol", protocol);

			}
			catch {

			}
		}

		/* data received callback->string collate - processed once a complete JSON object is received */
		void OnDataReceived(object p, DataReceivedEventArgs e) {
			try {
				if (e.Data == null) return;
				if (string.IsNullOrEmpty(e.Data.Trim())) return;
				// Lines are joined with no separator, so an object printed over several lines is
				// rebuilt as one string; the buffer is handed off and replaced once the collected
				// text ends with "}".
				lastPortScanDataResult.Write(e.Data);
				if (lastPortScanDataResult.ToString().EndsWith("}")) {
					string jsonResult = lastPortScanDataResult.ToString();
					lastPortScanDataResult = new StringWriter();
					ProcessJsonResult(jsonResult);
				}
			}
			catch {
			}
	    }

		private static void OnErrorReceived(object p, DataReceivedEventArgs e) {
            lastPortScanErrorResult.Write(e.Data);
		}

		//Run the port scanning exe
		public override void start() {
		    // ct is static, so once any instance holds a scanner handle, start() on every instance
		    // does nothing.
		    if (ct != null) return;
            init();
		        
		}

		private void init() {
			try {

				// Any missing prerequisite returns with ct still null, so a later start() tries
				// again.
				if (SketchBase.CurrentMCUApplication == null) return;

				string hardwarePath = SketchBase.CurrentMCUApplication.getHardwareFolder().FullName;
				string toolsPath = Path.Combine(hardwarePath, "tools");

				if (!Directory.Exists(toolsPath)) return;

			    string serialPortsExePath = Path.Combine(toolsPath, serialPortsEXE);
				if (!File.Exists(serialPortsExePath)) return;

			
				ct = new Process();
				ct.StartInfo.FileName = serialPortsExePath;
				ct.StartInfo.Arguments = "";
				ct.StartInfo.RedirectStandardOutput = true;
				ct.StartInfo.UseShellExecute = false;
				ct.StartInfo.CreateNoWindow = true;
				ct.OutputDataReceived += OnDataReceived;
				ct.Start();
				ct.BeginOutputReadLine();

			}
			catch (Exception) {
				// If launching fails, a partly created process is killed and ct cleared so start()
				// can retry.
				try {
					if (ct != null) ct.Kill();
				}
				catch {
				}
				ct = null;
			}
		}

		public override void setPreferences(MCUPreferencesMap options) {
		}

		public override void stop() {
			try {
				ct.Kill();
			}
			catch {
			}
			ct = null;
		}

		public override void refresh() {
		}

		public void Dispose() {
			try {
				if (ct != null) {
					// Unlike stop(), this keeps ct set, so start() afterwards returns without
					// launching.
					ct.Kill();
				}
			}
			catch {
			}
		}
	}
}
