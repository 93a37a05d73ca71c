/*
 * Static helpers nested in one class, with almost no state shared between them. They set up the
 * PATH of a child process before it starts, write editor entries into the per-user registry, and
 * find an IDE install folder from three sources in a fixed order. They also open serial ports, or
 * wait for them to appear, by polling with short sleeps, and read and write per-user options under
 * HKEY_CURRENT_USER. LazyInstaller.AppUserRegPath must be set before AddDefaultEditorsVS runs if
 * the default registry root is to be replaced. UserConfigSettings.Set deletes a value that counts
 * as a default, so a later Get returns the caller's default or the fallback setting.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Management;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro
{
	public class LibShared
	{
		/// <summary>
		/// Edits only the StartInfo environment, so it must be called before the process is
		/// started; returns false if building the PATH throws, and true otherwise.
		/// </summary>
		public static bool AdjustProcessForArduino(Board bPrefs,Process process )
		{
			try
			{
				//alter the path to match arduino ide
				var prog = Path.GetDirectoryName(process.StartInfo.FileName);
				// The new PATH is the executable's folder, then runtime.ide.path, then the old
				// PATH; e.g. FileName C:\t\gcc.exe with runtime.ide.path D:\ide gives
				// "C:\t;D:\ide;" plus the old value, so these folders are searched first.
				prog  += ";" + bPrefs.get("runtime.ide.path");

				var path = prog;

				var oldPath = process.StartInfo.EnvironmentVariables["PATH"];
				if (string.IsNullOrEmpty(oldPath))
					oldPath = "";
				// A missing or empty PATH becomes "", so the result ends in a bare ";" instead of
				// failing.
				path += ";" + oldPath ;
				process.StartInfo.EnvironmentVariables["PATH"] = path;

				//try to fix all the cygwin menace
				try
				{
					// This has its own try so that a failure here still lets the method return
					// true, because the PATH has already been written.
					process.StartInfo.EnvironmentVariables["CYGWIN"] = "nodosfilewarning";
				}
				catch
				{
				}
			}
			catch
			{
				return false;
			}
			return true;
		}

		public class ConstStrings
		{
			/// <summary>
			/// Text shown at a tutorial breakpoint: each line is indented four spaces and lines are
			/// joined with CRLF.
			/// </summary>
			public const string
                AutoDebugTutorialBreakPointWhenHitText =
                    "    This tutorial debug trace point prints a message every 250ms\r\n" +
                    "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'.\r\n" +
                    "    To stop debug, click stop debugging or close/stop the serial monitor.\r\n" +
                    "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not.\r\n" +
                    "    This breakpoint exists at the start of the loop() function, where you see a red dot.\r\n" +
                    "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'\r\n" +
                    "    This breakpoint is automatically set by Contoso IDE to demonstrate the Arduino debugger.\r\n" +
                    "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint.\r\n" +
                    "    Read more about the Contoso IDE debugger at https://www.contoso-ide.example/page/Debugging-for-Arduino.aspx\r\n" +
                    "    Take some time to learn about debugging, it’s worth it!\r\n" +
                    "    To switch the demo breakpoint and other tips off, deselect Contoso IDE>General>Tutorial Mode.\r\n" +
                    "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'";
		}

		/// <summary>
		/// Registry writers that change nothing and report nothing when a key is missing or a call
		/// throws.
		/// </summary>
		public class LazyInstaller
		{
			/// <summary>
			/// When set, this full HKEY_CURRENT_USER path replaces the default root built from
			/// verStr in AddDefaultEditorsVS.
			/// </summary>
			public static string AppUserRegPath;

            /// <summary>
            /// Creates parentKeyPath\subKeyName under HKEY_CURRENT_USER only if the parent already
            /// exists; it checks with a read-only open first, so keys that already exist are never
            /// reopened for writing.
            /// </summary>
            private static void CreateSubkeyIfNotExists(string parentKeyPath, string subKeyName)
            {
                try
                {
                    using (var userKey = Registry.CurrentUser)
                    {
                        var fullKeyPath = parentKeyPath + @"\" + subKeyName;
                        bool keyExists = true;
                        // OpenSubKey returns null for a missing key, and that null marks the key
                        // as absent.
                        using (var existingKey = userKey.OpenSubKey(fullKeyPath))
                        {
                            if (existingKey == null)
                            {
                                keyExists = false;
                            }
                        }
                        if (!keyExists)
                        {
                            // The parent must be opened writable for CreateSubKey, which also
                            // creates any missing levels inside subKeyName, such as "Default
                            // Editors\x".
                            using (var key = userKey.OpenSubKey(parentKeyPath, true))
                            {
                                if (key != null)
                                {
                                    key.CreateSubKey(subKeyName);
                                }
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            /// <summary>
            /// Sets one value on an existing key; unlike CreateSubkeyIfNotExists it never creates
            /// the key, so callers create it first.
            /// </summary>
            private static void SetRegValue(string regPath, string regName, object newRegValue, RegistryValueKind valueKind)
            {
                try
                {
                    using (var userKey = Registry.CurrentUser)
                    {
                        using (var key = userKey.OpenSubKey(regPath, true))
                        {
                            if (key != null)
                            {
                                key.SetValue(regName, newRegValue, valueKind);
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

			/// <summary>
			/// Writes two keys for fileType, "Default Editors\&lt;fileType&gt;" and
			/// "FileExtensionMapping\&lt;fileType&gt;", creating each before its values are set;
			/// the values are fixed GUID strings, with Type given as DWORD 1.
			/// </summary>
			public static void AddDefaultEditorsVS(string verStr, string fileType)
			{
				try
				{
					// Check whether the default editor exists for the given fileType
					// It appears that if there are other default editors then all editors must exist as
					// missing some will result in a crash in VisualStudio when trying to use the missing editor
                    string vsRegPath = @"Software\Microsoft\VisualStudio\" + verStr;
					// The hive prefix is stripped because every write goes through
					// Registry.CurrentUser, which takes a relative path.
					if (AppUserRegPath != null && !string.IsNullOrEmpty(AppUserRegPath))
                        vsRegPath = AppUserRegPath.Replace(@"HKEY_CURRENT_USER\", "");

					// first we check/create Default Editor key
                    CreateSubkeyIfNotExists(vsRegPath, @"Default Editors\" + fileType);
                    var regPath = vsRegPath + @"\Default Editors\" + fileType;					

					string regName = "Custom";
					string newRegValue = "{8B382828-6202-11D1-8870-0000F87579D2}";
					var valueKind = RegistryValueKind.String;					
					SetRegValue(regPath, regName, newRegValue, valueKind);

					regName = "Type";
					var newRegIntValue = 1;
					valueKind = RegistryValueKind.DWord;
					SetRegValue(regPath, regName, newRegIntValue, valueKind);

					// then we check/create FileExtensionMapping key
                    CreateSubkeyIfNotExists(vsRegPath, @"FileExtensionMapping\" + fileType);
                    regPath = vsRegPath + @"\FileExtensionMapping\" + fileType;

					// An empty value name writes the key's default value.
					regName = "";
					newRegValue = "{8B382828-6202-11D1-8870-0000F87579D2}";
					valueKind = RegistryValueKind.String;
					SetRegValue(regPath, regName, newRegValue, valueKind);

					regName = "LogViewID";
					newRegValue = "{B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}";
					valueKind = RegistryValueKind.String;
					SetRegValue(regPath, regName, newRegValue, valueKind);
				}
				catch
				{

				}
			}
		}

		/// <summary>
		/// Looks for a folder holding AppName + ".exe", checking the registry, then a preferences
		/// file, then recently used folders.
		/// </summary>
		public class MCUIdeLocationHelper
		{
			/// <summary>
			/// Used lowercase in the recent-folder filter, the app-data search pattern, the
			/// registry key name and the executable name. The recent filter lowercases only the
			/// folder path, so this must stay lowercase to match.
			/// </summary>
			public string AppName = "arduino";

			/// <summary>
			/// This property returns a sequence of MCU Ide Paths recently explored by Windows. 
			/// </summary>
			private IEnumerable<string> GetRecentMCUFolders
			{
				get
				{
					// The enumeration is lazy and is rebuilt on each read of this property.
					var recent = Environment.GetFolderPath(Environment.SpecialFolder.Recent);

					// Take runs before Where, so only the first 37 entries in enumeration order
					// are checked for AppName, not 37 matches.
					return Directory
						.EnumerateDirectories(recent)
						.Take( 37 ) //total recently found in windows hooked up to VS ... using absolutly any more will be heavyweight and it shouldnt matter
						.Where(x => x.ToLower().Contains(AppName));
				}
			}

			/// <summary>
			/// Returns the parent of the first hardwarepath entry; e.g. a value ending in
			/// "\Arduino\hardware" gives the "\Arduino" folder, and an empty result means no usable
			/// entry was found.
			/// </summary>
			private string GetIdeInstallationPath(string preferencesFile)
			{
				/// In some installations there's a file 
				/// "C:\Users\<user>\AppData\Local\Arduino15\preferences.txt"
				/// Entries contained can be:
				/// last.ide.1.8.2.path=C:\\Program Files (x86)\\Arduino
				/// last.ide.1.8.2.hardwarepath=C:\\Program Files (x86)\\Arduino\\hardware

				var hardwarePaths =
					File.ReadAllLines(preferencesFile)
						.Where(line => Regex.IsMatch(line, @"last\.ide(.)*hardwarepath"));

				// If the regex matches more than one line, only the first matching line in the
				// file is used.
				var pathLine = hardwarePaths.FirstOrDefault();
				if (pathLine == null)
				{
					return String.Empty;
				}
				// Only the text between the first and second '=' is kept as the path.
				var path = pathLine.Split(new[] { '=' }).ElementAtOrDefault(1);

				if (string.IsNullOrEmpty(path))
				{
					return String.Empty;
				}

				return Path.GetDirectoryName(path);
			}

			private string FindIdePathFromPreferencesFile()
			{
				// Searches the roaming application data folder for entries whose names start with
				// AppName and uses the first one found.
				var arduinoAppFolder =
					Directory.EnumerateFileSystemEntries(
						Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppName + "*");

				if (!arduinoAppFolder.Any())
				{
					return String.Empty;
				}

				// preferences.txt is expected directly inside that first entry; a missing file
				// yields an empty result rather than an exception.
				var preferencesFile = Path.Combine(arduinoAppFolder.First(), "preferences.txt");

				if (!File.Exists(preferencesFile))
				{
					return String.Empty;
				}

				var IdePath = GetIdeInstallationPath(preferencesFile);

				if (string.IsNullOrEmpty(IdePath))
				{
					return String.Empty;
				}

				return IdePath;
			}

			private string FindIdePathFromRecentPath()
			{
				// Scan the recent path for a
				// folder with an arduino.exe

				foreach (var folder in GetRecentMCUFolders)
				{
					// Accepts the first recent folder that holds AppName + ".exe"; the folder path
					// is returned unresolved.
					if (!TestIfIsIdeFolder(folder))
					{
						continue;
					}
					//Some systems like chocolatey installations make the recents folder
					//a symlink, and the resolved path is not known.
					//We coserve the symlink path.
					return folder;
				}

				return String.Empty;
			}

			/// <summary>
			/// Reads Install_Dir from the 32-bit view key named after AppName, and accepts it only
			/// if that directory exists.
			/// </summary>
			private string FindIdePathFromRegistry()
			{
				// Check the registry for a path
				var regPath = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\" + AppName, "Install_Dir", null);
				// Registry.GetValue gives null when the key is missing, and that counts as not
				// found.
				if (!string.IsNullOrEmpty(regPath) && Directory.Exists(regPath))
				{
					return regPath;
				}
				return String.Empty;
			}


			/// <summary>
			/// Tries to find the path of the first MCU IDE Instance.
			/// </summary>
			/// <returns>An Ide Path, it it's found or an empty string</returns>
			public string FindIdePath()
			{
				// Returns the first non-empty result in the order registry, preferences file,
				// recent folders; file system exceptions from the later lookups are not caught
				// here and reach the caller.
				var path = FindIdePathFromRegistry();

				if (!string.IsNullOrEmpty(path))
				{
					return path;
				}

				path = FindIdePathFromPreferencesFile();

				if (!string.IsNullOrEmpty(path))
				{
					return path;
				}

				path = FindIdePathFromRecentPath();

				if (!string.IsNullOrEmpty(path))
				{
					return path;
				}

				return String.Empty;
			}
			

			/// <summary>
			/// Checks only that the executable file exists; it is never run or opened.
			/// </summary>
			private bool TestIfIsIdeFolder(string folder)
			{
				return File.Exists(Path.Combine(folder, AppName + ".exe"));
			}


		}

		public class WInEnv
		{
			/// <summary>
			/// Replaces only the exact spellings "%APPDATA%" and "%appdata%" with the roaming
			/// folder, so "%AppData%" or any other variable is left unchanged.
			/// </summary>
			public static string ExpandEnvVar(string v)
			{
				v = v.Replace("%APPDATA%", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
				v = v.Replace("%appdata%", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
				return v;
			}
		}
        /// <summary>
        /// Static fields shared across the whole process; VmVersionMinor starts as null while the
        /// others start as "".
        /// </summary>
        public class RuntimeOwner
        {
            public static string VmVersionMinor=null;
            public RuntimeOwner() { }

            public static string SerialNumber = "";
            public static string VmVersion = "";
            public static string HardwareId = "";
            public static string IdeVersion = "";   
        }

        public class ProcessRunner
        {
            /// <summary>
            /// The first list item is the executable and the rest are joined with single spaces,
            /// without quoting. For ["a.exe","-x","y"] this gives FileName a.exe and Arguments "-x
            /// y". An empty list throws at index 0.
            /// </summary>
            public static bool StartUIProcess(List<string> commandDownloader)
            {
                string[] commandToExecute = new string[commandDownloader.Count];
                commandDownloader.CopyTo(commandToExecute,0);
                Process downloadUiEnabledProcess = new Process();
                downloadUiEnabledProcess.StartInfo.CreateNoWindow = false;
                downloadUiEnabledProcess.StartInfo.FileName = commandToExecute[0];
                // Any item that contains a space turns into separate arguments, because nothing is
                // quoted.
                downloadUiEnabledProcess.StartInfo.Arguments = string.Join(" ", commandToExecute, 1, commandToExecute.Length - 1);
                downloadUiEnabledProcess.StartInfo.UseShellExecute = true;
                // Start runs through the shell with a visible window; the method does not wait and
                // returns true whenever Start does not throw.
                downloadUiEnabledProcess.Start();
                return true;
            }
        }

        public class DebugUI
        {

        }

        public class SerialIO
        {
            /// <summary>
            /// Each of these getters builds a new list on every read, so a caller may change the
            /// returned list without affecting other callers.
            /// </summary>
            public static List<int> StandardBaudRates
            {
                get
                {
                    var ints = new List<int>();
                    ints.Add(600);
                    ints.Add(1200);
                    ints.Add(4800);
                    ints.Add(9600);
                    ints.Add(14400);
                    ints.Add(19200);
                    ints.Add(28800);
                    ints.Add(38400);
                    ints.Add(56000);
                    ints.Add(57600);
                    ints.Add(74880);
                    ints.Add(115200);
                    ints.Add(128000);
                    ints.Add(153600);
                    ints.Add(230400);
                    ints.Add(250000);
                    ints.Add(256000);
                    ints.Add(460800);
                    ints.Add(500000);
                    ints.Add(921600);
                    ints.Add(1000000);
                    ints.Add(2000000);
                    return ints;
                }
            }

            /// <summary>
            /// These names match the members of the System.IO.Ports.Parity enum.
            /// </summary>
            public static List<string> StandardParities
            {
                get
                {
                    List<string> items = new List<string>();
                    items.Add("None");
                    items.Add("Odd");
                    items.Add("Even");
                    items.Add("Mark");
                    items.Add("Space");
                    return items;
                }
            }

            /// <summary>
            /// These names match the members of the System.IO.Ports.StopBits enum.
            /// </summary>
            public static List<string> StandardStopBits
            {
                get
                {
                    List<string> items = new List<string>();
                    items.Add("One");
                    items.Add("Two");
                    items.Add("OnePointFive");
                    return items;
                }
            }

            public static List<int> StandardScreenBufferSizes
            {
                get
                {
                    List<int> bufferSizes = new List<int>();
                    bufferSizes.Add(4000);
                    bufferSizes.Add(10000);
                    bufferSizes.Add(50000);
                    bufferSizes.Add(100000);
                    bufferSizes.Add(150000);
                    bufferSizes.Add(200000);
                    bufferSizes.Add(250000);
                    return bufferSizes;
                }
            }

            /// <summary>
            /// Passing 0 selects the 5000 ms default of the overload below.
            /// </summary>
            public static bool waitForPort(string sPortName)
            {
                return waitForPort(sPortName, 0);
            }
            /// <summary>
            /// Returns 1 when the port opened. Returns 0 when it was already open, when the time
            /// ran out, or when the single attempt allowed by howLong == 1 failed. Returns -1 as
            /// soon as one attempt takes over 700 ms without opening.
            /// </summary>
            public static short TrySerialOpen(SerialPort sp, int howLong, bool rts, bool dtr)
            {
                // A port that is already open is reported as 0, not 1, and is left as it is.
                if (sp.Equals(null) || sp.IsOpen) return 0;

                int ofsetMs = 100;
                double timeExpired = 0;
                // howLong is in milliseconds, and 0 means 4000.
                if (howLong == 0) howLong = 4000;
                DateTime startTime = DateTime.Now;

                while (timeExpired < howLong)
                {
                    DateTime iterationStartTime = DateTime.Now;
                    try
                    {
                        //We set the low level electrical stuff before opening the port.
                        //microsoft documnentatio says that he default for rtsenable is false,
                        //which translates into toggling rts low meanwhile opening the port.
                        //This can result in toggling the reset circuit inadvertently.
                        //With this hack we can also have proper initial values for these lines
                        //on open.

                        // http://stackoverflow.com/questions/14283654/setting-flow-control-prior-to-open-serial-port-c-sharp
                        sp.DiscardNull = true; //A nice hack to prevent:
                        //I have found a viable hack, just set .DiscardNull = true before opening the port:

                        //http://social.msdn.microsoft.com/Forums/vstudio/en-US/e19419b6-823f-4f9b-8066-764df5c12813/sad-serialport-opening-resets-arduino-connected?forum=netfxbcl
                        sp.RtsEnable = rts;//prevent rts hit
                        sp.DtrEnable = dtr;//prevent dtr hit so that we manage reset without automatic opening behaviour
                        try
                        {
                            // Either call can throw while the port is closed; the empty catch
                            // keeps that from ending the attempt.
                            sp.DiscardInBuffer();
                            sp.DiscardOutBuffer();
                        }
                        catch { }
                        // RTS and DTR are set again after Open, so the lines hold the requested
                        // levels once the port is open too.
                        sp.Open();
                        sp.RtsEnable = rts;
                        sp.DtrEnable = dtr;
                        

                        if (sp.IsOpen)
                        {
                            Application.DoEvents();
                            return 1;
                        }
                    }
                    catch (Exception) { }
                    // Checked after each attempt that did not return, so a single slow failure
                    // ends all retries with -1.
                    if ((DateTime.Now - iterationStartTime).TotalMilliseconds> 700)
                        return -1;

                    // With howLong 1, one failed attempt returns at once without sleeping.
                    if (howLong == 1) return 0;
                    Thread.Sleep(ofsetMs);
                    Application.DoEvents();
                    // Elapsed time comes from the clock at the start, so attempt time and the 100
                    // ms sleeps both count toward howLong.
                    timeExpired = (DateTime.Now - startTime).TotalMilliseconds;
                }
                return 0;
            }
            /// <summary>
            /// Polls the system port list every 100 ms for an exact name match; howLong 0 means
            /// 5000 ms.
            /// </summary>
            public static bool waitForPort(string sPortName, int howLong)
            {
                int ofsetMs = 100;
                if (howLong == 0) howLong = 5000;
                int t = 0;
                while (t < howLong)
                {
                    var ports = new List<string>(SerialPort.GetPortNames());
                    if (ports.IndexOf(sPortName) > -1) return true;
                    Thread.Sleep(ofsetMs);
                    // t grows only by the sleep interval, so the time spent listing ports is not
                    // counted; 5000 ms allows at most 50 polls.
                    t += ofsetMs;
                }
                return false;
            }

            /// <summary>
            /// Takes one snapshot of the port names, then polls every 100 ms and returns the first
            /// name that is not in it. E.g. the snapshot is [COM3] and a later poll finds [COM3,
            /// COM7], so COM7 is returned. Returns "" after howLong ms, where 0 means 10000.
            /// </summary>
            public static string getNewPort(int howLong)
            {
                int ofsetMs = 100;
                if (howLong == 0) howLong = 10000;
                var oldports = new List<string>(SerialPort.GetPortNames());

                int t = 0;
                while (t < howLong)
                {
                    var ports = new List<string>(SerialPort.GetPortNames());
                    // Except reports only names that were added, so ports that disappear are
                    // ignored.
                    var newPorts = ports.Except(oldports).ToList();
                    if (newPorts.Count > 0)
                    {
                        return newPorts[0];
                    }
                    Thread.Sleep(ofsetMs);
                    t += ofsetMs;
                }
                return "";
            }
        }

        internal class MachineConfigSettings
        {
            /// <summary>
            /// Returns "" for every section and name.
            /// </summary>
            internal static string GetStringOrEmpty(string kSection, string kName)
            {
   
                return "";
            }

            private const string VMSoftwareRegKey = @"Software\Visual Micro";
            const string kOptions = @"Software\Visual Micro\Options";
            private static XmlDocument _AppSettingsXml;
        }

        internal class UserConfigSettings
        {
            private const string VMSoftwareRegKey = @"Software\Visual Micro";
            const string kOptions = @"Software\Visual Micro\Options";

            /// <summary>
            /// Reads from the root options key, with no section.
            /// </summary>
            internal static Object Get(string sName, Object oDefault)
            {
                return Get("", sName, oDefault);
            }
            /// <summary>
            /// Reads sName from kOptions\sSection under HKEY_CURRENT_USER; a non-empty section is
            /// appended after a backslash, e.g. "Serial" gives kOptions\Serial.
            /// </summary>
            internal static Object Get(string sSection_Orig, string sName, Object oDefault)
            {
                var sSection = sSection_Orig;
                if (!string.IsNullOrEmpty(sSection)) sSection = @"\" + sSection;
                string spath = kOptions + sSection;
                RegistryKey oKey = null;
                // CreateSubKey opens the key or creates it, so even a read leaves the key in
                // place.
                oKey = Registry.CurrentUser.CreateSubKey(spath);
                Object ret = null;
                ret = oKey.GetValue(sName, oDefault);
                oKey.Close();

                try
                {
                    // GetValue already returns oDefault for a missing value, so this fallback runs
                    // only when the stored value is "", or when it is missing and oDefault is null
                    // or "". The unprefixed section is passed on, and any exception keeps the
                    // registry result.
                    if (ret == null || (ret is string && ret.ToString() == ""))
                        ret = SketchBase.ProductManager.Settings.GetWinRegProperty(sSection_Orig, sName, oDefault);
                }
                catch
                {

                }

                return ret;
            }

            /// <summary>
            /// An empty section targets kOptions itself. Any failure is swallowed, such as a
            /// missing key or one that still has subkeys.
            /// </summary>
            internal static void DeleteKey(string sSection)
            {
                try
                {
                    if (!string.IsNullOrEmpty(sSection)) sSection = @"\" + sSection;
                    string spath = kOptions + sSection;
                    Registry.CurrentUser.DeleteSubKey(spath);
                }
                catch
                {

                }
            }

            internal static void Set(string sName, Object Value)
            {

                Set("", sName, Value);

            }
            /// <summary>
            /// Stores Value under kOptions\sSection, or deletes the value when it counts as a
            /// default, so that Get then returns its default or fallback.
            /// </summary>
            internal static void Set(string sSection, string sName, Object Value)
            {
                if (!string.IsNullOrEmpty(sSection)) sSection = @"\" + sSection;
                string spath = kOptions + sSection;
                RegistryKey oKey = null;
                var isDefault = false; //delete if default
                // Null, Color.Empty and empty strings all count as defaults.
                if (Value == null)
                {
                    isDefault = true;
                }
                else
                {
                    // Only Color and String get special handling; other values go to SetValue
                    // unchanged, and SetValue picks the registry kind from the .NET type, e.g. int
                    // becomes DWORD.
                    switch (Value.GetType().ToString())
                    {
                        case "System.Drawing.Color":
                            if (((Color)Value).IsEmpty)
                            {
                                isDefault = true;
                            }
                            else
                            {
                                Color argbItem;
                                argbItem = default(Color);
                                argbItem = (Color)Value;
                                // Named colours are stored by name, e.g. Color.Red as "Red".
                                // Others are stored as signed ARGB, e.g. (255,0,128,255) is
                                // 0xFF0080FF, which is -16744193.
                                if (argbItem.IsNamedColor)
                                {
                                    Value = ((Color) Value).Name;
                                }
                                else
                                {
                                    Value = ((Color) Value).ToArgb();
                                }
                            }

                            break;
                        case "System.String":
                            if (string.IsNullOrEmpty(Value.ToString())) isDefault = true;
                            break;
                    }
                }
                if (isDefault)
                {
                    oKey = Registry.CurrentUser.CreateSubKey(spath);
                    if (oKey != null)
                    {
                        try
                        {
                            // DeleteValue throws when the value does not exist; the catch ignores
                            // that, and finally closes the key in every case.
                            oKey.DeleteValue(sName);
                        }
                        catch (Exception)
                        {
                        }
                        finally
                        {
                            oKey.Close();
                        }
                    }
                }
                else
                {
                    oKey = Registry.CurrentUser.CreateSubKey(spath);
                    if (oKey != null)
                    {
                        try
                        {
                            oKey.SetValue(sName, Value);
                        }
                        catch (Exception)
                        {
                        }
                        finally
                        {
                            oKey.Close();
                        }
                    }
                }
            }
        }

        #region Regex Constants

		public class Constants
		{
			//Ip (v4) address.
			public static Regex IPV4_ADDRESS = new Regex(@"\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}");
		}

		#endregion
	}
}
