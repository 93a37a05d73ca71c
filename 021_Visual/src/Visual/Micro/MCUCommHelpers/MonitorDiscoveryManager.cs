using System;
using System.Collections.Generic;
using System.Linq;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;

namespace Visual.Micro.MCUCommHelpers
{
	/// <summary>
	/// The pluggable monitors a board's platform names with pluggable_monitor.required.PROTOCOL
	/// (for example pluggable_monitor.required.teensy=teensy:teensy-monitor), one per protocol.
	/// A monitor gives the console type that opens ports of its protocol; where none is registered,
	/// ports open through the discoverer's console or as serial ports.
	/// </summary>
	public class MonitorDiscoveryManager
	{
		const string RequiredPrefix = "pluggable_monitor.required.";

		private readonly Dictionary<string, MCUMonitorBase> monitors = new Dictionary<string, MCUMonitorBase>(StringComparer.OrdinalIgnoreCase);

		public void AddPluggables(Board board)
		{
			if (board == null) return;
			foreach (var key in board.Keys.Where(k => k.StartsWith(RequiredPrefix, StringComparison.OrdinalIgnoreCase)).ToList())
			{
				string protocol = key.Substring(RequiredPrefix.Length);
				string tool = board.get(key);
				if (string.IsNullOrEmpty(protocol) || string.IsNullOrEmpty(tool)) continue;
				MCUMonitorBase existing;
				if (monitors.TryGetValue(protocol, out existing) && existing.ToolName == tool) continue;
				var monitor = new PluggableMonitor(tool, board, key);
				monitor.start();
				monitors[protocol] = monitor;
			}
		}

		public void RemovePluggables()
		{
			foreach (var m in monitors.Values) m.stop();
			monitors.Clear();
		}

		public MCUMonitorBase ResolveMonitor(string protocol, MCUPreferencesMap portPrefs)
		{
			MCUMonitorBase m;
			if (string.IsNullOrEmpty(protocol) || !monitors.TryGetValue(protocol, out m)) return null;
			return m;
		}

		/// <summary>Finds the port among the discovered ports and resolves the monitor of its protocol.</summary>
		public MCUMonitorBase ResolveMonitorByPortName(string portName)
		{
			var ports = SketchBase.discoveredPorts;
			if (ports == null || portName == null) return null;
			BoardPort port = ports.Values.FirstOrDefault(p => string.Equals(p.getAddress(), portName, StringComparison.OrdinalIgnoreCase));
			if (port == null) return null;
			return ResolveMonitor(port.getProtocol(), port.getPrefs());
		}

		public void onShutdown()
		{
			foreach (var m in monitors.Values) m.onShutdown();
		}

		/// <summary>A monitor tool a platform requires; it runs only while a console of its type is open.</summary>
		class PluggableMonitor : MCUPluginMonitorBase
		{
			public PluggableMonitor(string tool, MCUPreferencesMap prefs, string propertyName)
				: base(tool, new[] { tool }, prefs, propertyName) { }

			public override void start() { }
			public override void stop() { }
			public override void refresh() { }
			public override void onShutdown() { }
			public override void setPreferences(MCUPreferencesMap options) { ConfigPrefs = options; }
		}
	}
}
