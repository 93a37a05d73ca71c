/*
 * Exposes the application's settings as typed properties that a property grid can group, label and
 * edit. Each getter calls getProp with a section, a key and a default, and casts the returned
 * object to the property's type; each setter hands the new value to setProp under the same section
 * and key. The Category, DisplayName and Description attributes only shape how a
 * TypeDescriptor-based editor shows a value; the section and key strings identify what is stored,
 * and they often differ from the property and category names. Most setters store whatever they
 * get, but the KML server port and the two HUD text refresh rates refuse some values.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.ComponentModel.Design;


namespace Visual.Micro.ApplicationProperties
{
    /// <summary>
    /// Keeps no setting values of its own; every property access goes through the base class, so
    /// nothing is cached here and each get reads what getProp returns at that moment.
    /// </summary>
    public class AppProperties : AppPropertiesBase
    {
        /// <summary>
        /// Kept as a plain object and internal, so other code in the same assembly can reach it;
        /// using its members needs a cast.
        /// </summary>
        internal object vmApp;
        /// <summary>
        /// Passes "Settings" to the base constructor; what that string selects is decided by
        /// AppPropertiesBase, not here.
        /// </summary>
        public AppProperties(object VMApp)
            : base("Settings")
        {
            this.vmApp = VMApp;
        }


        /// <summary>
        /// The TypeConverter attribute names the converter a property grid uses when converting and
        /// editing this string; with nothing stored, the getter yields "ArduPilot".
        /// </summary>
        [Category("Equipment")]
        [DisplayName("UAV Software")]
        [TypeConverter(typeof(UAVSoftwareType))]
        public string UAVSoftwareType { get { return (string)this.getProp("Telemetry", "UAVSoftwareType", "ArduPilot"); } set { this.setProp("Telemetry", "UAVSoftwareType", value); } }


        /// <summary>
        /// The property is AutoRun but the stored key is "AutoConnect"; renaming the property
        /// leaves stored values intact, while changing the key string makes the getter fall back to
        /// the default of true.
        /// </summary>
        [Category("Equipment")]
        [Description("Auto connect to the last used port when the application starts")]
        [DisplayName("Auto Connect")]
        public bool AutoRun { get { return (bool)this.getProp("Telemetry", "AutoConnect", true); } set { this.setProp("Telemetry", "AutoConnect", value); } }
        /// <summary>
        /// Being internal, this property is not picked up by TypeDescriptor, so a property grid
        /// does not list it despite its attributes; code in the same assembly still reads and
        /// writes it.
        /// </summary>
        [Category("Equipment")]
        [Description("Auto connect when a new port is detected")]
        [DisplayName("Auto Detect")]
        internal bool AutoDetectConnect { get { return (bool)this.getProp("Telemetry", "AutoDetectConnect", false); } set { this.setProp("Telemetry", "AutoDetectConnect", value); } }
        /// <summary>
        /// Port and speed are kept as strings with empty defaults and carry no display attributes,
        /// so they are set from code rather than edited in the grid.
        /// </summary>
        internal string SerialPort { get { return (string)this.getProp("Telemetry", "SerialPort", ""); } set { this.setProp("Telemetry", "SerialPort", value); } }
        internal string SerialConnectionSpeed { get { return (string)this.getProp("Telemetry", "SerialConnectionSpeed", ""); } set { this.setProp("Telemetry", "SerialConnectionSpeed", value); } }

        /// <summary>
        /// Stored under "DistancesInFeet" in the "Measurements" section; the flag itself does no
        /// unit conversion.
        /// </summary>
        [DisplayName("Feet")]
        [Category("Measurements")]
        [Description("When checked distances are displayed in feet")]
        public bool DistancesInFeet { get { return (bool)this.getProp("Measurements", "DistancesInFeet", false); } set { this.setProp("Measurements", "DistancesInFeet", value); } }
        /// <summary>
        /// The default is written as (double)0 so that, if it comes back boxed as given, the
        /// (double) unboxing cast matches its type; a bare 0 would box as int and that cast would
        /// throw InvalidCastException.
        /// </summary>
        [Description("Altitude compensation")]
        [DisplayName("Altitude Offset")]
        [Category("Measurements")]
        public double AltOffset { get { return (double)this.getProp("Measurements", "AltitudeOffset", (double)0); } set { this.setProp("Measurements", "AltitudeOffset", value); } }
        /// <summary>
        /// This flag and GroundAltitudeHome below are stored independently; nothing here stops both
        /// from being true at once.
        /// </summary>
        [Category("Measurements")]
        [Description("Determine ground altitude from current position")]
        [DisplayName("Ground Altitude Auto")]
        public bool GroundAltitudeAuto { get { return (bool)this.getProp("Measurements", "GroundAltitudeAuto", false); } set { this.setProp("Measurements", "GroundAltitudeAuto", value); } }
        [DisplayName("Ground Altitude Home")]
        [Category("Measurements")]
        [Description("Determine ground altitude from home")]
        public bool GroundAltitudeHome { get { return (bool)this.getProp("Measurements", "GroundAltitudeHome", false); } set { this.setProp("Measurements", "GroundAltitudeHome", value); } }
        /// <summary>
        /// The "Telemetry Windows" category is stored under the "Instrumentation" section, so grid
        /// grouping and stored section do not match; this flag and each window flag below are
        /// separate keys, with no link between them enforced here.
        /// </summary>
        [Description("Force all windows not to be displayed. Earth and trace views only")]
        [DisplayName("(None)")]
        [Category("Telemetry Windows")]
        public bool TelemetryWindowsHideAll { get { return (bool)this.getProp("Instrumentation", "HideAll", true); } set { this.setProp("Instrumentation", "HideAll", value); } }
        [DisplayName("(Linked)")]
        [Category("Telemetry Windows")]
        [Description("Link instrument window positions. When you move one they all move")]
        public bool TelemetryWindowsLinked { get { return (bool)this.getProp("Instrumentation", "Link", true); } set { this.setProp("Instrumentation", "Link", value); } }
        [DisplayName("Horizon")]
        [Category("Telemetry Windows")]
        [Description("Horizon Indicator")]
        public bool AttitudeWindow { get { return (bool)this.getProp("Instrumentation", "Attitude", true); } set { this.setProp("Instrumentation", "Attitude", value); } }
        [Description("Radio channels")]
        [Category("Telemetry Windows")]
        [DisplayName("Radio Channels")]
        public bool RadioWindow { get { return (bool)this.getProp("Instrumentation", "RadioChannels", false); } set { this.setProp("Instrumentation", "RadioChannels", value); } }
        [DisplayName("Altitude")]
        [Description("Altitude Indicator")]
        [Category("Telemetry Windows")]
        public bool AltitudeWindow { get { return (bool)this.getProp("Instrumentation", "Altitude", true); } set { this.setProp("Instrumentation", "Altitude", value); } }
        [Description("Speed Indicator. Includes air and ground speed where applicable")]
        [DisplayName("Speed")]
        [Category("Telemetry Windows")]
        public bool SpeedWindow { get { return (bool)this.getProp("Instrumentation", "Speed", true); } set { this.setProp("Instrumentation", "Speed", value); } }
        [Category("Telemetry Windows")]
        [Description("Turn quality")]
        [DisplayName("Turn Coordinator")]
        public bool TurnCoordinatorWindow { get { return (bool)this.getProp("Instrumentation", "TurnCoordinator", true); } set { this.setProp("Instrumentation", "TurnCoordinator", value); } }
        [Description("Vertical speed indicator")]
        [Category("Telemetry Windows")]
        [DisplayName("Vertical Speed")]
        public bool VerticalSpeedWindow { get { return (bool)this.getProp("Instrumentation", "VerticalSpeed", true); } set { this.setProp("Instrumentation", "VerticalSpeed", value); } }
        [DisplayName("Computer")]
        [Category("Telemetry Windows")]
        [Description("Computer")]
        public bool ComputerWindow { get { return (bool)this.getProp("Instrumentation", "Computer", true); } set { this.setProp("Instrumentation", "Computer", value); } }
        [DisplayName("Heading")]
        [Description("Heading displays current bearing and course to next waypoint")]
        [Category("Telemetry Windows")]
        public bool HeadingWindow { get { return (bool)this.getProp("Instrumentation", "Heading", true); } set { this.setProp("Instrumentation", "Heading", value); } }
        [Description("Google maps view. Shows current pos and waypoints")]
        [DisplayName("Map")]
        [Category("Telemetry Windows")]
        public bool MapWindow { get { return (bool)this.getProp("Instrumentation", "Map", false); } set { this.setProp("Instrumentation", "Map", value); } }
        /// <summary>
        /// Same pattern as the other window flags; the setter calls setProp without this, which
        /// makes no difference.
        /// </summary>
        [Category("Telemetry Windows")]
        [DisplayName("Realtime Plugin")]
        [Description("Under development! Online only. Use the new earth browser plugin")]
        public bool RealtimeView3DModel { get { return (bool)this.getProp("Instrumentation", "RealtimeView3DModel", false); } set { setProp("Instrumentation", "RealtimeView3DModel", value); } }


        /// <summary>
        /// Stored in the "EarthLinks" section like the KML and camera settings; the default is the
        /// string "fab1".
        /// </summary>
        [Category("3D Model")]
        [DisplayName("Name")]
        [Description("3D Model Name (local files are served from the /model folder")]
        public string Name3DModel { get { return (string)this.getProp("EarthLinks", "Name3DModel", "fab1"); } set { this.setProp("EarthLinks", "Name3DModel", value); } }
        /// <summary>
        /// The setter does no check, so zero or negative scales are stored as given; the default is
        /// 10.0.
        /// </summary>
        [Description("3D Model Scale. A scale of 1.0 is actual size")]
        [DisplayName("Scale")]
        [Category("3D Model")]
        public double Scale3DModel { get { return (double)this.getProp("EarthLinks", "Scale3DModel", (double)10.0); } set { this.setProp("EarthLinks", "Scale3DModel", value); } }


        [DisplayName("Create Kml Files")]
        [Description("Create kml files during telemetry sessions")]
        [Category("Kml")]
        public bool KmlWriter { get { return (bool)this.getProp("EarthLinks", "KmlWriter", true); } set { this.setProp("EarthLinks", "KmlWriter", value); } }
        [DisplayName("Local Server")]
        [Category("Kml")]
        [Description("Create a local kml server. Enables update and optimization services")]
        public bool CreateKmlServer { get { return (bool)this.getProp("EarthLinks", "CreateHttpServer", true); } set { this.setProp("EarthLinks", "CreateHttpServer", value); } }
        [Category("Kml")]
        [DisplayName("Optimize")]
        [Description("Low power options. Pre-load models and placemarks. Serve kml from memory.")]
        public bool OptimizeKmlServer { get { return (bool)this.getProp("EarthLinks", "Optimize", true); } set { this.setProp("EarthLinks", "Optimize", value); } }
        /// <summary>
        /// Stored as Int16, so values run at most to 32767. The setter accepts only value &gt; 1024
        /// or exactly 80: 1025 and 8080 are stored, 1024 and 443 are refused, and any negative
        /// value fails the test. A refused value shows a message box and leaves the old value in
        /// place, without an exception.
        /// </summary>
        [DisplayName("Server Port")]
        [Category("Kml")]
        [Description("Create a local kml server. Enables update and optimization services. Valid range 1024 - 65535")]
        public Int16 KmlServerPort { get { return (Int16)this.getProp("EarthLinks", "KmlServerPort", (Int16)8080); } set { if (value > 1024 || value == 80) { this.setProp("EarthLinks", "KmlServerPort", value); } else System.Windows.Forms.MessageBox.Show("Port value must be greater than 1024 or less than 65535 or 80"); } }

        [DisplayName("Open Globe")]
        [Description("Open google earth globe at start up")]
        [Category("Earth Links")]
        public bool OpenGlobeAtStartUp { get { return (bool)this.getProp("EarthLinks", "OpenGlobeAtStartUp", true); } set { this.setProp("EarthLinks", "OpenGlobeAtStartUp", value); } }
        /// <summary>
        /// The setter has no check. Its value is the lower bound for the two HUD text rates below,
        /// but only at the moment those are set; lowering or raising this later does not adjust
        /// them.
        /// </summary>
        [Category("Earth Links")]
        [DisplayName("Position Refresh Rate")]
        [Description("Google earth refresh rate")]
        public double GlobeRefreshRate { get { return (double)this.getProp("EarthLinks", "GlobeRefreshRate", .25); } set { this.setProp("EarthLinks", "GlobeRefreshRate", value); } }
        /// <summary>
        /// Values below GlobeRefreshRate are silently dropped. With the default refresh rate of
        /// 0.25, setting 0.1 leaves the stored 1.5, while 0.25 is stored because equal is not less.
        /// </summary>
        [Description("Google earth small hud text refresh rate")]
        [DisplayName("Small Refresh Rate")]
        [Category("Earth Links")]
        public double GlobeSmallTextRefreshRate { get { return (double)this.getProp("EarthLinks", "GlobeSmallTextRefreshRate", 1.5); } set { if (value < this.GlobeRefreshRate) return; this.setProp("EarthLinks", "GlobeSmallTextRefreshRate", value); } }
        /// <summary>
        /// Same rule as the small text rate: a value under GlobeRefreshRate returns without
        /// storing, so with 0.25 in place, 0.2 is ignored and 0.5 is kept.
        /// </summary>
        [Description("Google earth large hud text refresh rate")]
        [DisplayName("Large text Refresh Rate")]
        [Category("Earth Links")]
        public double GlobeLargeTextRefreshRate { get { return (double)this.getProp("EarthLinks", "GlobeLargeTextRefreshRate", 0.50); } set { if (value < this.GlobeRefreshRate) return; this.setProp("EarthLinks", "GlobeLargeTextRefreshRate", value); } }


        /// <summary>
        /// The codes 0 to 5 come only from the description; the setter stores any int, including
        /// ones outside that list.
        /// </summary>
        [Category("Earth Camera")]
        [Description("Should the camera be positioned behind - 0, above - 1, above and behind - 2, below - 3, cockpit - 4, glass - 5 the model")]
        [DisplayName("Position")]
        public int CameraPosition { get { return (int)this.getProp("EarthLinks", "CameraPosition", (int)0); } set { this.setProp("EarthLinks", "CameraPosition", value); } }
        /// <summary>
        /// A double with default 300.0; the setter accepts any value, including zero or negative.
        /// </summary>
        [DisplayName("Range")]
        [Description("How far away from the 3D model should the camera be positioned?")]
        [Category("Earth Camera")]
        public double CameraRange { get { return (double)this.getProp("EarthLinks", "CameraRange", (double)300.0); } set { this.setProp("EarthLinks", "CameraRange", value); } }
        [Category("Earth Camera")]
        [DisplayName("Height")]
        [Description("When viewing from behind. How far above or below the 3D model should the camera be positioned?")]
        public double CameraHeight { get { return (double)this.getProp("EarthLinks", "CameraHeight", (double)0.0); } set { this.setProp("EarthLinks", "CameraHeight", value); } }
        /// <summary>
        /// Defaults to 90.0, which the description calls following the model; values are stored
        /// without range checking.
        /// </summary>
        [Description("Tilt is similar to pitch. A 90 degree tilt follows the model or current position, 0 degree is directly above?")]
        [Category("Earth Camera")]
        [DisplayName("Tilt")]
        public double CameraTilt { get { return (double)this.getProp("EarthLinks", "CameraTilt", (double)90.0); } set { this.setProp("EarthLinks", "CameraTilt", value); } }
        [Category("Earth Camera")]
        [Description("Make the camera pitch and roll with the plane")]
        [DisplayName("Mimic Attitude")]
        public bool CameraAttitude { get { return (bool)this.getProp("EarthLinks", "CameraAttitude", false); } set { this.setProp("EarthLinks", "CameraAttitude", value); } }


        /// <summary>
        /// Only stores the flag; choosing between these fixed values and telemetry-derived ones is
        /// done by code that reads it.
        /// </summary>
        [Category("Home")]
        [Description("When true, the position of home is always the value specified. When false, it is deduced from the telemetry")]
        [DisplayName("Static")]
        public bool HomeIsStatic { get { return (bool)this.getProp("HomeBase", "IsStatic", false); } set { this.setProp("HomeBase", "IsStatic", value); } }
        /// <summary>
        /// Latitude and longitude are stored as strings with empty defaults, so no format is
        /// checked on set, and readers must handle both empty and unparsable text.
        /// </summary>
        [DisplayName("Latitude")]
        [Category("Home")]
        [Description("Home base lat")]
        public string HomeLatitude { get { return (string)this.getProp("HomeBase", "Latitude", ""); } set { this.setProp("HomeBase", "Latitude", value); } }
        [Category("Home")]
        [DisplayName("Longitude")]
        [Description("Home base lng")]
        public string HomeLongitude { get { return (string)this.getProp("HomeBase", "Longitude", ""); } set { this.setProp("HomeBase", "Longitude", value); } }
        /// <summary>
        /// Stored as a double in the "HomeBase" section; the default is written as (double)0.00 to
        /// match the unboxing cast in the getter.
        /// </summary>
        [Category("Home")]
        [Description("Home altitude")]
        [DisplayName("Altitude")]
        public double HomeAltitude { get { return (double)this.getProp("HomeBase", "Altitude", (double)0.00); } set { this.setProp("HomeBase", "Altitude", value); } }
    }
}
