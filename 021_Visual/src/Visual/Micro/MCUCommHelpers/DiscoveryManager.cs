using System;
using System.Collections.Generic;
using System.Management;
using System.Runtime.CompilerServices;
using Microsoft.Win32;
using HtmlAgilityPack;
using Visual.Micro.TorneZaAPI;
using System.Windows.Forms;
using Visual.Micro.TorneZaAPI.debug;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using Visual.Micro.Utils;




namespace Visual.Micro.MCUCommHelpers
{
	/// <summary>
	/// Always holds one serial discoverer. The network discoverer is added only if its constructor
	/// succeeds.
	/// </summary>
	public class DiscoveryManager
	{
		public Exception serialPortLookupError = null;
		List<MCUDiscoveryBase> _discoverers;

		public List<MCUDiscoveryBase> Discoverers
		{
			get
			{
				return _discoverers;
			}
		}

		public DiscoveryManager()
		{
			_discoverers = new List<MCUDiscoveryBase>();
			if (TorneZaAPI.SketchBase.serialFriendlyNames)
			{
				try
				{
					SerialDiscovery sd = new SerialDiscovery();
					// A trial run proves friendly-name lookup works. On failure the error is kept
					// in serialPortLookupError and simple serial discovery is used instead.
					sd.discovery();//check its OK....
					_discoverers.Add(sd);
				}
				catch (Exception e)
				{
					serialPortLookupError = e;
					// fallback to simple for the moment.
					_discoverers.Add(new SimpleSerialDiscovery());
				}
			}
			else
			{
				_discoverers.Add(new SimpleSerialDiscovery());
			}

			try
			{
				_discoverers.Add(new NetworkDiscovery());
			}
			catch (Exception) { }

			foreach (var mcuDiscovery in _discoverers)
			{
				try
				{
					// Start failures are ignored per discoverer, so one failure cannot stop the
					// rest.
					mcuDiscovery.start();
				}
				catch (Exception) { }
			}
		}

		public void refresh()
		{
			foreach (var d in _discoverers) d.refresh();
		}

		private Dictionary<String, Visual.Micro.Utils.BoardPort> _discoveredBoardPorts;

		/// <summary>
		/// Throws until discovery() has completed at least once.
		/// </summary>
		public Dictionary<String, Visual.Micro.Utils.BoardPort> discoveredBoardPorts
		{
			get
			{
				if (_discoveredBoardPorts != null)
				{
					return _discoveredBoardPorts;
				}
				else
					throw new Exception("Attempt to get a list of ports before port discovery has completed loading, or port discovery is disabled?");
			}
		}

		/// <summary>
		/// Merges ports from every discoverer. If two report the same key, Add throws and the
		/// cached result is left unchanged.
		/// </summary>
		public Dictionary<String, Visual.Micro.Utils.BoardPort> discovery()
		{
			Dictionary<String, Visual.Micro.Utils.BoardPort> s = new Dictionary<String, Visual.Micro.Utils.BoardPort>();

			foreach (var discovery in _discoverers)
			{
				Dictionary<String, Visual.Micro.Utils.BoardPort> discoveredPorts = discovery.discovery();

				//specialisation pass;
				foreach (var d in discoveredPorts)
				{
					Visual.Micro.Utils.BoardPort bp = d.Value;
					String bid = bp.getPrefs().get("board");
					if (bid != "")
					{
						// The label is rewritten only while it is still the generic one, e.g. "X"
						// becomes "X (device)".
						if (bp.getGenericLabel() == bp.getLabel())
						{
							//we know that the board id, BUT we don't know the listed name without reading all the platform files, which 
							//takes a long time, so we need to detect like this. We do it all here as some myduinos only have a network version
							//and we want to get a descriptive name for those networked boards (name=myduino)
							String specializedLabel = bp.getGenericLabel();
							if (bid != null)
							{
								try
								{
									String deviceName = SketchBase.CurrentMCUApplication.resolveDeviceByBoardID(bid);
									if (!String.IsNullOrEmpty(deviceName))
										specializedLabel = specializedLabel + " (" + deviceName + ")";
								}
								catch
								{
								}
							}
							bp.setLabel(specializedLabel);
						}
					}
					s.Add(d.Key, bp);
				}
			}
			_discoveredBoardPorts = s;
			return s;
		}
	}
}
