/*
 * Groups small static helpers: launching an external program from a command list, polling serial
 * ports until one appears or can be opened, reading and writing per-user settings under a fixed
 * registry key, and an IPv4 pattern. The serial helpers share one scheme: they retry every 100 ms
 * until a millisecond budget runs out, and 0 means the default budget. Settings are written
 * through UserConfigSettings.Set, which turns empty values into deletions and colors into names or
 * ARGB integers. UserConfigSettings.Get returns whatever raw value the registry holds.
 */
using Microsoft.Win32;
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

namespace Visual.Micro {
    public class LibShared {
        public class ProcessRunner {
            /// <summary>
            /// Runs the first list element as the program and passes the rest to it as arguments
            /// through the shell. The arguments are joined with single spaces and no added quoting,
            /// so an argument holding a space arrives as several. The list must hold at least one
            /// element. Returns true once Start returns; a launch failure surfaces as an exception
            /// from Start, not as false.
            /// </summary>
            public static bool StartUIProcess(System.Collections.Generic.List<string> commandDownloader) {
                string[] cmdarray = new string[commandDownloader.Count];
                commandDownloader.CopyTo(cmdarray, 0);
                System.Diagnostics.Process p = new System.Diagnostics.Process {
                    StartInfo = {
                    CreateNoWindow = false,
                    FileName = cmdarray[0],
                    Arguments = string.Join(" ", cmdarray, 1, cmdarray.Length - 1),
                    UseShellExecute = true
                    }
                };
                p.Start();
                return true;
            }
        }
        public class DebugUI {
        }

        public class SerialIO {
            /// <summary>
            /// Waits the default 5000 ms for the named port to be listed.
            /// </summary>
            public static bool waitForPort(string sPortName) {
                return waitForPort(sPortName, 0);
            }


            /// <summary>
            /// Tries to open an already constructed port, retrying every 100 ms until the budget in
            /// milliseconds runs out. A budget of 0 means 5000 ms, so up to 50 attempts. Returns
            /// false at once for a null or already open port. A budget of 1 means a single attempt
            /// with no wait.
            /// </summary>
            public static bool TrySerialOpen(System.IO.Ports.SerialPort sp, int howLong) {
                if (sp == null || sp.IsOpen)
                    return false;

                int duration = 100;
                int waitedFor = 0;

                if (howLong == 0)
                    howLong = 5000;

                while (waitedFor < howLong) {
                    // Exceptions from Open are swallowed so the next pass can retry.
                    try {
                        sp.Open();
                        if (sp.IsOpen)
                            return true;
                    } catch (Exception) {
                    } //ignore the erro. we will try again.
                    //break out if we just want to check, and not loop
                    if (howLong == 1)
                        return false;

                    System.Threading.Thread.Sleep(duration);
                    // Pumps pending window messages so a UI thread calling this stays responsive
                    // during the wait.
                    Application.DoEvents();

                    waitedFor += duration;
                }
                return false;
            }

            /// <summary>
            /// Polls the system port list every 100 ms until a name equal to sPortName appears or
            /// howLong milliseconds pass; 0 means 5000. The match is exact and case-sensitive.
            /// Unlike TrySerialOpen, this does not pump window messages while sleeping.
            /// </summary>
            public static bool waitForPort(string sPortName, int howLong) {
                int duration = 100;

                if (howLong == 0)
                    howLong = 5000;

                int waitedFor = 0;
                while (waitedFor < howLong) {
                    System.Collections.Generic.List<string> listofPorts =
                        new System.Collections.Generic.List<string>(System.IO.Ports.SerialPort.GetPortNames());
                    if (listofPorts.IndexOf(sPortName) > -1)
                        return true;

                    System.Threading.Thread.Sleep(duration);
                    waitedFor += duration;
                }
                return false;
            }


            /// <summary>
            /// Detects a newly attached port. It snapshots the port names at the call, then every
            /// 100 ms returns the first name present now but absent from the snapshot; for example,
            /// snapshot {COM3} and current {COM3, COM7} give COM7. Ports that disappear are ignored
            /// because Except only looks one way. Returns an empty string after howLong
            /// milliseconds, where 0 means 10000.
            /// </summary>
            public static string  getNewPort(int howLong) {
                if (howLong == 0)
                    howLong = 10000;

                System.Collections.Generic.List<string> originalPortsList =
                       new System.Collections.Generic.List<string>(System.IO.Ports.SerialPort.GetPortNames());
                int waitedFor = 0;
                while (waitedFor < howLong) {
                    System.Collections.Generic.List<string> listofPorts =
                        new System.Collections.Generic.List<string>(System.IO.Ports.SerialPort.GetPortNames());
                    System.Collections.Generic.List<string> addedPorts = listofPorts
                        .Except(originalPortsList).ToList();
                    if (addedPorts.Count > 0 ) {
                        return addedPorts[0];                   
                    }
                    System.Threading.Thread.Sleep(100);
                    waitedFor += 100;
                }
                    return "";
            }

        }

        internal class MachineConfigSettings {
            private const string VMSoftwareRegKey = @"Software\Visual Micro";
            private const string kOptions = @"Software\Visual Micro" + @"\Options";
            private static XmlDocument _AppSettingsXml;

            /// <summary>
            /// Returns an empty string for any section and name.
            /// </summary>
            internal static string GetStringOrEmpty(string kSection, string kName) {
                return "";
            }
        }

        internal class UserConfigSettings {
            private const string VMSoftwareRegKey = @"Software\Visual Micro";
            private const string kOptions = @"Software\Visual Micro" + @"\Options";
            /// <summary>
            /// Static method to retrieve a config setting
            /// </summary>
            /// <param name="sName"> name the entry to retrieve </param>
            /// <param name="oDefault"> default value to return if name is not found </param>
            internal static object Get(string sName, object oDefault) {
                // Reads from the default section, which is the Options key itself.
                return Get("", sName, oDefault);
            }
            /// <summary>
            /// Static method to retrieve a config setting
            /// </summary>
            /// <param name="sName"> name of the entry to retrieve </param>
            /// <param name="oDefault"> default value to return if name is not found </param>
            /// <param name="sSection"> section to retrieve </param>
            /// <returns> setting ojbect </returns>
            internal static object Get(string sSection, string sName, object oDefault) {
                // Reads value sName from HKEY_CURRENT_USER under the Options subkey, or under its
                // sSection child, and returns oDefault when the value is missing. The raw stored
                // object comes back, so a color saved by Set arrives as a name string or an ARGB
                // integer.
                if (!string.IsNullOrEmpty(sSection))
                    sSection = @"\" + sSection;

                string kOptions = VMSoftwareRegKey + @"\Options" + sSection;

                RegistryKey oP = null;
                // CreateSubKey opens the key or creates it when absent, so even a read leaves the
                // key in place.
                oP = Registry.CurrentUser.CreateSubKey(kOptions);
                object data = null;
                data = oP.GetValue(sName, oDefault);


                oP.Close();
                return data;
            }

            /// <summary>
            /// Deletes the Options subkey for sSection, or Options itself when sSection is empty.
            /// DeleteSubKey throws when the key is missing or still has subkeys; those errors are
            /// swallowed, so the call then does nothing.
            /// </summary>
            internal static void DeleteKey(string sSection) {
                try {
                    if (!string.IsNullOrEmpty(sSection))
                        sSection = @"\" + sSection;

                    string kOptions = VMSoftwareRegKey + @"\Options" + sSection;
                    Registry.CurrentUser.DeleteSubKey(kOptions);
                } catch {
                }
            }

            /// <summary>
            /// Static method used to write configuration options to registry
            /// </summary>
            /// <param name="sName"> name of the entry to write to </param>
            /// <param name="Value"> setting value </param>
            internal static void Set(string sName, object Value) {
                // Writes to the default section, which is the Options key itself.
                Set("", sName, Value);
            }
            /// <summary>
            /// Static method used to write configuration options to registry
            /// </summary>
            /// <param name="sName"> name of the entry to write to </param>
            /// <param name="Value"> setting value </param>
            /// <param name="sSection"> section of the entry to write to </param>
            internal static void Set(string sSection, string sName, object Value) {
                // Stores Value under sName, or deletes the value when Value is null, an empty
                // string or Color.Empty, so a cleared setting makes Get fall back to its default.
                // Named colors are stored by name, for example Color.Red as Red. Other colors are
                // stored as a signed ARGB integer, for example Color.FromArgb(255, 0, 0) as
                // -65536. Other types go to SetValue unchanged, and registry errors are swallowed.
                if (!string.IsNullOrEmpty(sSection))
                    sSection = @"\" + sSection;
                string kOptions = VMSoftwareRegKey + @"\Options" + sSection;


                RegistryKey oP = null;
                bool bNull = false;

                if (Value == null) {
                    bNull = true;
                } else {
                    // Dispatches on the full type name; types not listed here pass through
                    // unchanged.
                    switch (Value.GetType().ToString()) {
                        case "System.String":
                            if (string.IsNullOrEmpty(Value.ToString()))
                                bNull = true;
                            break;
                        case "System.Drawing.Color":
                            if (((Color)Value).IsEmpty) {
                                bNull = true;
                            } else {
                                Color c = new Color();
                                c = (Color)Value;
                                if (c.IsNamedColor) {
                                    Value = ((Color)Value).Name;
                                } else {
                                    Value = ((Color)Value).ToArgb();
                                }
                            }
                            break;
                    }
                }

                if (bNull) {
                    oP = Registry.CurrentUser.CreateSubKey(kOptions);

                    if ((oP != null)) {
                        try {
                            // DeleteValue throws when the value does not exist; the catch below
                            // swallows that case.
                            oP.DeleteValue(sName);
                        } catch (Exception Ex) {
                        } finally {
                            oP.Close();
                        }
                    }
                } else {
                    oP = Registry.CurrentUser.CreateSubKey(kOptions);

                    if ((oP != null)) {
                        try {
                            // SetValue picks the registry kind from the runtime type, for example
                            // REG_SZ for a string and REG_DWORD for an int.
                            oP.SetValue(sName, Value);
                        } catch (Exception Ex) {
                        } finally {
                            oP.Close();
                        }
                    }
                }
            }
        }

        public class Constants {
            public static System.Text.RegularExpressions.Regex IPV4_ADDRESS = 
                new System.Text.RegularExpressions.Regex(@"\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}");
        }
    }
}
