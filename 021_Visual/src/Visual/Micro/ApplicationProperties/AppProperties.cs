/*
 * Stores application settings in the Windows registry and exposes each one as a typed property
 * that a property grid can show through its Category, Description and DisplayName attributes.
 * Every getter calls getProp with a registry category, a value name and a default, and every
 * setter calls setProp, which writes the value and then raises OnConfigSettingsChanged.
 * AppPropertiesBase owns a single ModifyRegistry whose SubKey is repointed at the category's key
 * on every call, so all reads and writes share that one piece of state. The grid categories do not
 * always match the registry categories: several grid groups are stored together under EarthLinks.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using Utility.ModifyRegistry;
using System.Net.Sockets;
using System.ComponentModel;

namespace Visual.Micro.ApplicationProperties
{
	public class AppProperties : AppPropertiesBase
	{
		internal object vmApp = null;
		/// <summary>
		/// Passing "Settings" as the subkey puts every value under regKey, a path ending in
		/// Settings, with one child key per registry category.
		/// </summary>
		public AppProperties(object VMApp) :
			base("Settings")
		{
			vmApp = VMApp;
		}
		[Category("Equipment"), TypeConverter(typeof(UAVSoftwareType)), DisplayName("UAV Software")]
		public string UAVSoftwareType
		{
			get
			{
				// The cast requires the stored value to come back as a string. When nothing is
				// stored yet, the default "ArduPilot" is returned.
				return (string)getProp("Telemetry", "UAVSoftwareType", "ArduPilot");
			}
			set
			{
				setProp("Telemetry", "UAVSoftwareType", value);
			}
		}
		[Category("Equipment"), Description("Auto connect to the last used port when the application starts"), DisplayName("Auto Connect")]
		public bool AutoRun
		{
			get
			{
				// The registry value name is AutoConnect, not AutoRun. Renaming either one loses
				// the link to settings already stored on a machine.
				return (bool)getProp("Telemetry", "AutoConnect", true);
			}
			set
			{
				setProp("Telemetry", "AutoConnect", value);
			}
		}
		[Category("Equipment"), Description("Auto connect when a new port is detected"), DisplayName("Auto Detect")]
		internal bool AutoDetectConnect
		{
			get
			{
				return (bool)getProp("Telemetry", "AutoDetectConnect", false);
			}
			set
			{
				setProp("Telemetry", "AutoDetectConnect", value);
			}
		}
		/// <summary>
		/// This connection detail is persisted but not shown in the grid. An empty string is
		/// returned until a port has been written.
		/// </summary>
		internal string SerialPort
		{
			get
			{
				return (string)getProp("Telemetry", "SerialPort", "");
			}
			set
			{
				setProp("Telemetry", "SerialPort", value);
			}
		}
		internal string SerialConnectionSpeed
		{
			get
			{
				return (string)getProp("Telemetry", "SerialConnectionSpeed", "");
			}
			set
			{
				setProp("Telemetry", "SerialConnectionSpeed", value);
			}
		}
		[Category("Measurements"), Description("When checked distances are displayed in feet"), DisplayName("Feet")]
		public bool DistancesInFeet
		{
			get
			{
				return (bool)getProp("Measurements", "DistancesInFeet", false);
			}
			set
			{
				setProp("Measurements", "DistancesInFeet", value);
			}
		}
		[Category("Measurements"), Description("Altitude compensation"), DisplayName("Altitude Offset")]
		public double AltOffset
		{
			get
			{
				// The default is written as 0.0 so it boxes as a double and the unboxing cast
				// succeeds on first run. A plain 0 would box as an int, and the cast would throw
				// InvalidCastException.
				return (double)getProp("Measurements", "AltitudeOffset", 0.0);
			}
			set
			{
				setProp("Measurements", "AltitudeOffset", value);
			}
		}
		[Category("Measurements"), Description("Determine ground altitude from current position"), DisplayName("Ground Altitude Auto")]
		public bool GroundAltitudeAuto
		{
			get
			{
				return (bool)getProp("Measurements", "GroundAltitudeAuto", false);
			}
			set
			{
				setProp("Measurements", "GroundAltitudeAuto", value);
			}
		}
		[Category("Measurements"), Description("Determine ground altitude from home"), DisplayName("Ground Altitude Home")]
		public bool GroundAltitudeHome
		{
			get
			{
				return (bool)getProp("Measurements", "GroundAltitudeHome", false);
			}
			set
			{
				setProp("Measurements", "GroundAltitudeHome", value);
			}
		}
		/// <summary>
		/// The grid shows this group as Telemetry Windows, but every property in it is stored under
		/// the Instrumentation registry key.
		/// </summary>
		[Category("Telemetry Windows"), Description("Force all windows not to be displayed. Earth and trace views only"), DisplayName("(None)")]
		public bool TelemetryWindowsHideAll
		{
			get
			{
				return (bool)getProp("Instrumentation", "HideAll", true);
			}
			set
			{
				setProp("Instrumentation", "HideAll", value);
			}
		}
		[Category("Telemetry Windows"), Description("Link instrument window positions. When you move one they all move"), DisplayName("(Linked)")]
		public bool TelemetryWindowsLinked
		{
			get
			{
				return (bool)getProp("Instrumentation", "Link", true);
			}
			set
			{
				setProp("Instrumentation", "Link", value);
			}
		}
		[Category("Telemetry Windows"), Description("Horizon Indicator"), DisplayName("Horizon")]
		public bool AttitudeWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "Attitude", true);
			}
			set
			{
				setProp("Instrumentation", "Attitude", value);
			}
		}
		[Category("Telemetry Windows"), Description("Radio channels"), DisplayName("Radio Channels")]
		public bool RadioWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "RadioChannels", false);
			}
			set
			{
				setProp("Instrumentation", "RadioChannels", value);
			}
		}
		[Category("Telemetry Windows"), Description("Altitude Indicator"), DisplayName("Altitude")]
		public bool AltitudeWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "Altitude", true);
			}
			set
			{
				setProp("Instrumentation", "Altitude", value);
			}
		}
		[Category("Telemetry Windows"), Description("Speed Indicator. Includes air and ground speed where applicable"), DisplayName("Speed")]
		public bool SpeedWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "Speed", true);
			}
			set
			{
				setProp("Instrumentation", "Speed", value);
			}
		}
		[Category("Telemetry Windows"), Description("Turn quality"), DisplayName("Turn Coordinator")]
		public bool TurnCoordinatorWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "TurnCoordinator", true);
			}
			set
			{
				setProp("Instrumentation", "TurnCoordinator", value);
			}
		}
		[Category("Telemetry Windows"), Description("Vertical speed indicator"), DisplayName("Vertical Speed")]
		public bool VerticalSpeedWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "VerticalSpeed", true);
			}
			set
			{
				setProp("Instrumentation", "VerticalSpeed", value);
			}
		}
		[Category("Telemetry Windows"), Description("Computer"), DisplayName("Computer")]
		public bool ComputerWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "Computer", true);
			}
			set
			{
				setProp("Instrumentation", "Computer", value);
			}
		}
		[Category("Telemetry Windows"), Description("Heading displays current bearing and course to next waypoint"), DisplayName("Heading")]
		public bool HeadingWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "Heading", true);
			}
			set
			{
				setProp("Instrumentation", "Heading", value);
			}
		}
		[Category("Telemetry Windows"), Description("Google maps view. Shows current pos and waypoints"), DisplayName("Map")]
		public bool MapWindow
		{
			get
			{
				return (bool)getProp("Instrumentation", "Map", false);
			}
			set
			{
				setProp("Instrumentation", "Map", value);
			}
		}
		[Category("Telemetry Windows"), Description("Under development! Online only. Use the new earth browser plugin"), DisplayName("Realtime Plugin")]
		public bool RealtimeView3DModel
		{
			get
			{
				return (bool)getProp("Instrumentation", "RealtimeView3DModel", false);
			}
			set
			{
				setProp("Instrumentation", "RealtimeView3DModel", value);
			}
		}
		/// <summary>
		/// The 3D Model, Kml, Earth Links and Earth Camera groups all share the EarthLinks registry
		/// key, so value names must stay unique across all four groups.
		/// </summary>
		[Category("3D Model"), Description("3D Model Name (local files are served from the /model folder"), DisplayName("Name")]
		public string Name3DModel
		{
			get { return (string)getProp("EarthLinks", "Name3DModel", "fab1"); }
			set { setProp("EarthLinks", "Name3DModel", value); }
		}
		[Category("3D Model"), Description("3D Model Scale. A scale of 1.0 is actual size"), DisplayName("Scale")]
		public double Scale3DModel
		{
			get { return (double)getProp("EarthLinks", "Scale3DModel", 10.0); }
			set { setProp("EarthLinks", "Scale3DModel", value); }
		}
		[Category("Kml"), Description("Create kml files during telemetry sessions"), DisplayName("Create Kml Files")]
		public bool KmlWriter
		{
			get { return (bool)getProp("EarthLinks", "KmlWriter", true); }
			set { setProp("EarthLinks", "KmlWriter", value); }
		}
		[Category("Kml"), Description("Create a local kml server. Enables update and optimization services"), DisplayName("Local Server")]
		public bool CreateKmlServer
		{
			// The value is stored as CreateHttpServer, which differs from the property name.
			get { return (bool)getProp("EarthLinks", "CreateHttpServer", true); }
			set
			{
				setProp("EarthLinks", "CreateHttpServer", value);
			}
		}
		[Category("Kml"), Description("Low power options. Pre-load models and placemarks. Serve kml from memory."), DisplayName("Optimize")]
		public bool OptimizeKmlServer
		{
			get { return (bool)getProp("EarthLinks", "Optimize", true); }
			set { setProp("EarthLinks", "Optimize", value); }
		}
		[Category("Kml"), Description("Create a local kml server. Enables update and optimization services. Valid range 1024 - 65535"), DisplayName("Server Port")]
		public Int16 KmlServerPort
		{
			// The default is cast to Int16 so it boxes as the same type the getter unboxes. An int
			// literal would make the (Int16) cast throw.
			get { return (Int16)getProp("EarthLinks", "KmlServerPort", (Int16)8080); }
			set
			{
				// Only values above 1024, or exactly 80, are written. For example, 8080 and 80 are
				// stored, while 443 or any negative number shows the message box, leaves the
				// stored port unchanged and raises no change event.
				if (value > 1024 || value == 80)
				{
					setProp("EarthLinks", "KmlServerPort", value);
				}
				else
				{
					MessageBox.Show("Port value must be greater than 1024 or less than 65535 or 80");
				}
			}
		}
		[Category("Earth Links"), Description("Open google earth globe at start up"), DisplayName("Open Globe")]
		public bool OpenGlobeAtStartUp
		{
			get { return (bool)getProp("EarthLinks", "OpenGlobeAtStartUp", true); }
			set { setProp("EarthLinks", "OpenGlobeAtStartUp", value); }
		}
		[Category("Earth Links"), Description("Google earth refresh rate"), DisplayName("Position Refresh Rate")]
		public double GlobeRefreshRate
		{
			get { return (double)getProp("EarthLinks", "GlobeRefreshRate", .25); }
			set { setProp("EarthLinks", "GlobeRefreshRate", value); }
		}
		[Category("Earth Links"), Description("Google earth small hud text refresh rate"), DisplayName("Small Refresh Rate")]
		public double GlobeSmallTextRefreshRate
		{
			get { return (double)getProp("EarthLinks", "GlobeSmallTextRefreshRate", 1.5); }
			// The new value is compared with the current position refresh rate. With the default
			// 0.25, setting 1.5 is stored, while 0.1 is dropped silently, with no message and no
			// event. Later changes to GlobeRefreshRate are not checked against the text rates.
			set { if (value >= GlobeRefreshRate)
					setProp("EarthLinks", "GlobeSmallTextRefreshRate", value);
				}
		}
		[Category("Earth Links"), Description("Google earth large hud text refresh rate"), DisplayName("Large text Refresh Rate")]
		public double GlobeLargeTextRefreshRate
		{
			// The default 0.5 already satisfies the rule in the setter, because it is at least the
			// default position rate of 0.25.
			get { return (double)getProp("EarthLinks", "GlobeLargeTextRefreshRate", .5); }
			set { if (value >= GlobeRefreshRate)
					setProp("EarthLinks", "GlobeLargeTextRefreshRate", value);
				}
		}
		/// <summary>
		/// The camera positions are int codes from 0 to 5, as listed in the description. The setter
		/// stores whatever int it is given.
		/// </summary>
		[Category("Earth Camera"), Description("Should the camera be positioned behind - 0, above - 1, above and behind - 2, below - 3, cockpit - 4, glass - 5 the model"), DisplayName("Position")]
		public int CameraPosition
		{
			get { return (int)getProp("EarthLinks", "CameraPosition", 0); }
			set { setProp("EarthLinks", "CameraPosition", value); }
		}
		[Category("Earth Camera"), Description("How far away from the 3D model should the camera be positioned?"), DisplayName("Range")]
		public double CameraRange
		{
			// Range, height and tilt are plain doubles stored without any bounds check.
			get { return (double)getProp("EarthLinks", "CameraRange", 300.0); }
			set { setProp("EarthLinks", "CameraRange", value); }
		}
		[Category("Earth Camera"), Description("When viewing from behind. How far above or below the 3D model should the camera be positioned?"), DisplayName("Height")]
		public double CameraHeight
		{
			get { return (double)getProp("EarthLinks", "CameraHeight", 0.0); }
			set { setProp("EarthLinks", "CameraHeight", value); }
		}
		[Category("Earth Camera"), Description("Tilt is similar to pitch. A 90 degree tilt follows the model or current position, 0 degree is directly above?"), DisplayName("Tilt")]
		public double CameraTilt
		{
			get { return (double)getProp("EarthLinks", "CameraTilt", 90.0); }
			set { setProp("EarthLinks", "CameraTilt", value); }
		}
		[Category("Earth Camera"), Description("Make the camera pitch and roll with the plane"), DisplayName("Mimic Attitude")]
		public bool CameraAttitude
		{
			get { return (bool)getProp("EarthLinks", "CameraAttitude", false); }
			set { setProp("EarthLinks", "CameraAttitude", value); }
		}
		[Category("Home"), Description("When true, the position of home is always the value specified. When false, it is deduced from the telemetry"), DisplayName("Static")]
		public bool HomeIsStatic
		{
			get { return (bool)getProp("HomeBase", "IsStatic", false); }
			set { setProp("HomeBase", "IsStatic", value); }
		}

		/// <summary>
		/// Latitude and longitude are kept as text and default to empty strings, whereas the home
		/// altitude is stored as a double.
		/// </summary>
		[Category("Home"), Description("Home base lat"), DisplayName("Latitude")]
		public string HomeLatitude
		{
			get { return (string)getProp("HomeBase", "Latitude", ""); }
			set { setProp("HomeBase", "Latitude", value); }
		}
		[Category("Home"), Description("Home base lng"), DisplayName("Longitude")]
		public string HomeLongitude
		{
			get { return (string)getProp("HomeBase", "Longitude", ""); }
			set { setProp("HomeBase", "Longitude", value); }
		}
		[Category("Home"), Description("Home altitude"), DisplayName("Altitude")]
		public double HomeAltitude
		{
			get { return (double)getProp("HomeBase", "Altitude", 0.0); }
			set { setProp("HomeBase", "Altitude", value); }
		}

	}
	/// <summary>
	/// Carries only the registry category and value name, not the new value. Handlers that need the
	/// value read it back through the matching property.
	/// </summary>
	class ConfigSettingsChangedEventArgs : EventArgs
	{
		internal string PropertyCategory;
		internal string PropertyName;
		internal ConfigSettingsChangedEventArgs(string PropertyCategory, string PropertyName)
		{
			this.PropertyCategory = PropertyCategory;
			this.PropertyName = PropertyName;
		}
	}
	public class AppPropertiesBase
	{
		internal ModifyRegistry myRegistry;
		internal string subkey;
		/// <summary>
		/// Raised once for each setProp call, after the registry write has completed.
		/// </summary>
		internal event ConfigSettingsChangedDelegate OnConfigSettingsChanged;
		internal virtual void configSettingsChanged(ConfigSettingsChangedEventArgs e)
		{
			// With no subscribers, the null-conditional call does nothing.
			OnConfigSettingsChanged?.Invoke(this, e);
		}
		internal AppPropertiesBase(string subkey)
		{
			this.subkey = subkey;
			myRegistry = new ModifyRegistry();
			// This initial SubKey points at the root settings key. Each getProp and setProp call
			// overwrites it before touching the registry.
			myRegistry.SubKey = regKey;
		}
		internal string regKey
		{
			get
			{
				// Registry paths use backslash separators, and subkey is appended as the last
				// segment.
				return "SOFTWARE\\VelviLia\\" + subkey;
			}
		}
		internal object getProp(string sCat, string sName, object oValue)
		{
			// SubKey must be reset before every read, because the previous call may have left it
			// pointing at another category. On Windows the separator is a backslash, so the
			// Telemetry category reads from regKey followed by \Telemetry.
			myRegistry.SubKey = regKey + Path.DirectorySeparatorChar + sCat;

			// The default is handed to Read, and the getters rely on it to return a correctly
			// typed value before anything has been stored.
			object objValue = myRegistry.Read(sName, oValue);

			return objValue;
		}
		internal bool setProp(string sCat, string sName, object oValue)
		{
			// As in getProp, the key is repointed first, so the write lands under this category
			// and not under whichever category was used last.
			myRegistry.SubKey = regKey + Path.DirectorySeparatorChar + sCat;
			myRegistry.Write(sName, oValue);
			// The event fires after the write, so handlers that read the property back see the new
			// value. The method returns true in every case, so callers get no failure signal from
			// it.
			configSettingsChanged(new ConfigSettingsChangedEventArgs(sCat, sName));
			return true;
		}
	}
}
