/*
 * Holds every microcontroller IDE application definition keyed by app id, built once by
 * LoadApplications from applications2.txt, an optional user applications.txt and the shared
 * all-platforms.txt defaults. Each entry's preferences are completed in order from its ide.basedon
 * entry, then the vm.global subtree, then an already-loaded ide.inherit application, before its
 * MCUApplication is created. InstalledApps, InstalledAppNames and FindAppByLocation read the
 * loaded entries, so LoadApplications has to run first. Problems are mostly collected as text in
 * StatusMessages; only failures outside the per-app loop are rethrown.
 */
namespace Visual.Micro.TorneZaAPI
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using Visual.Micro;
    using Visual.Micro.Debugger;
    using Visual.Micro.Utils;
    using Visual.Micro.vTaskDialog.Forms;

    public class MCUApplications : Dictionary<string, MCUApplication>
    {
        /// <summary>
        /// Per-app preference maps split from the merged configuration by first key level; filled
        /// and read only in LoadApplications.
        /// </summary>
        private Dictionary<string, MCUPreferencesMap> appsPrefs;
        /// <summary>
        /// Set only when the user's applications.txt exists; its keys decide which app ids get
        /// ide.iscustomapp set to 1.
        /// </summary>
        private Dictionary<string, MCUPreferencesMap> customAppsPrefs;

        /// <summary>
        /// Shared by all instances; loaded from all-platforms.txt whenever LoadApplications runs on
        /// an empty collection.
        /// </summary>
        public static MCUPreferencesMap MCUAllPlatformsDefaultPreferences = new MCUPreferencesMap();

        /// <summary>
        /// Cache behind InstalledApps; null means it has not been built yet.
        /// </summary>
        internal SortedDictionary<string, MCUApplication> _installedApps;

        private List<string> _statusMessages;

        /// <summary>
        /// Created on first access, so after StatusMessagesClear the next read or add starts with a
        /// fresh empty list.
        /// </summary>
        public List<string> StatusMessages => ((_statusMessages == null) ? (_statusMessages = new List<string>()) : _statusMessages);

        public void StatusMessagesClear()
        {
            _statusMessages = (null);
        }

        public void StatusMessageAdd(string sMsg)
        {
            StatusMessages.Add(sMsg);
        }

        public SortedDictionary<string, MCUApplication> InstalledApps
        {
            get
            {
                // Built once and then reused; nothing in this class resets the cache, so apps
                // added after the first read are not picked up.
                if (_installedApps==null)
                {
                    var iApps = new SortedDictionary<string, MCUApplication>();

                    foreach (MCUApplication app in this.Values)
                    {
                        // When an allowed host is configured, an app is kept only if its hosts
                        // value contains that host as a substring.
                        if (!string.IsNullOrEmpty(SketchBase.McuAppAllowedHost))
                        {
                            var h = app.get("hosts");
                            if (h.IndexOf(SketchBase.McuAppAllowedHost) == -1)  continue;
                        }

                        // Keyed by getName, so the result is sorted by name; two installed apps
                        // with the same name would make Add throw.
                        if (app.IsInstalled) iApps.Add(app.getName(),app);
                    }
                    _installedApps = iApps;
                }
                return _installedApps;
            }
        }

        /// <summary>
        /// Finds the application whose executable and lib\version.txt exist in <paramref name="path"/> and whose version rules match.
        /// </summary>
        public MCUApplication FindAppByLocation(string path)
        {
            MCUApplication app = null;
            foreach (var appRule in this.Values)
            {
                var exe = appRule.get("exe");
                var arduinoExe = new FileInfo(path + "\\" + exe);
                if (!arduinoExe.Exists)
                {
                    continue;
                }
                else
                {
                    var arduinoVersionFile = new FileInfo(path + "\\lib\\version.txt");

                    if (!arduinoVersionFile.Exists) continue;
                    // A rule with no numeric version limits and no versionStringEQ claims any
                    // folder that has the exe and version.txt.
                    if (appRule.get("versionEQ") == "" && appRule.get("versionGTEQ") == "" &&
                        appRule.get("versionLTEQ") == "" && appRule.get("versionStringEQ") == "") {
                            app = appRule;
                            break;
                        }
                    // TrimEnd drops a trailing newline so the text can be compared exactly with
                    // versionStringEQ.
                    var arduinoVersionString = File.ReadAllText(arduinoVersionFile.FullName).TrimEnd();
                    var arduinoVersionInt = 0;
                    // Dots are removed before parsing, so "1.6.5" becomes 165 and "1.8.10" becomes
                    // 1810; a failed parse leaves 0.
                    Int32.TryParse(arduinoVersionString.Replace(".", ""), out arduinoVersionInt);
                    // Text that yields no nonzero number is treated as 101 for every numeric check
                    // below.
                    if (arduinoVersionInt == 0) arduinoVersionInt = 101;
                    // A versionStringEQ rule decides by exact text alone; on a mismatch its
                    // numeric limits are never consulted.
                    if (appRule.get("versionStringEQ") != "")
                    {
                        if (arduinoVersionString == appRule.get("versionStringEQ"))
                        {
                            app = appRule;
                            break;
                        }
                        else
                        {
                            continue;
                        }
                    }

                    var versionEQ = 0;
                    var versionLTEQ = 0;
                    var versionGTEQ = 0;
                    Int32.TryParse(appRule.get("versionEQ"), out versionEQ);
                    Int32.TryParse(appRule.get("versionGTEQ"), out versionGTEQ);
                    Int32.TryParse(appRule.get("versionLTEQ"), out versionLTEQ);
                    // A nonzero versionEQ is decisive too: equal matches, anything else moves on
                    // to the next rule.
                    if (versionEQ != 0) {
                        if (arduinoVersionInt == versionEQ) {
                            app = appRule;
                            break; } else { continue; }
                    }

                    // Only a lower bound, or none: with versionGTEQ 150 a version of 165 matches,
                    // and with both limits 0 any version matches.
                    if (versionLTEQ == 0)
                    {
                        if (arduinoVersionInt >= versionGTEQ)
                        {
                            app = appRule;
                            break;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    // Only an upper bound: versionLTEQ 160 accepts 101 but rejects 165.
                    if (versionGTEQ == 0)
                    {
                        if (arduinoVersionInt <= versionLTEQ)
                        {
                            app = appRule;
                            break;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    // Both bounds are inclusive, e.g. versionGTEQ 150 and versionLTEQ 169 accept
                    // 165 and 169.
                    if (arduinoVersionInt >= versionGTEQ && arduinoVersionInt <= versionLTEQ)
                    {
                        app = appRule;
                        break;
                    }
                    continue;
                }
            }

            if (app == null) VDialog.Show("Unable to establish which IDE exists in folder " + path);
            return app;
        }

        public List<string> InstalledAppNames
        {
            [DebuggerStepThrough]
            get
            {
                var appList = new List<string>();
                // InstalledApps already holds only installed apps, so captions come out in
                // app-name order.
                foreach (MCUApplication app in this.InstalledApps.Values)
                {
                    if (app.IsInstalled) appList.Add(app.get("caption"));
                }
                return appList;
            }
        }

        public string CustomAppsTXTPath => SketchBase.myCustomConfigPath + "\\Micro Platforms\\applications.txt";

        /// <summary>
        /// Ports are kept without duplicates; Contains compares strings case-sensitively, so "COM3"
        /// and "com3" count as different ports.
        /// </summary>
        List<string> _discoveredBootloaderPorts = new List<string>();
        public List<string> DiscoveredBootloaderPorts => _discoveredBootloaderPorts;

        public bool BootloaderPortExists(string port) {
            return _discoveredBootloaderPorts.Contains(port);
        }

        public void BootloaderPortAdd(string port) {
            if (!_discoveredBootloaderPorts.Contains(port)) _discoveredBootloaderPorts.Add(port);
        }

        public bool LoadApplications()
        {
            // Messages are cleared even on the early return, so a second call on a loaded
            // collection reports nothing.
            StatusMessagesClear();
            // Already loaded: returns true without rereading any file.
            if (this.Count != 0) return true;

            try
            {
                var AppsAllPlatformsFileTXT = new FileInfo(SketchBase.MicroAssemblySettingsPath+"\\all-platforms.txt");
                if (AppsAllPlatformsFileTXT.Exists)
                {
                    MCUAllPlatformsDefaultPreferences.load(AppsAllPlatformsFileTXT);
                }

                var p = new MCUPreferencesMap();
                var AppsFileTXT = new FileInfo(SketchBase.MicroAssemblySettingsPath + "\\applications2.txt");

                if (!AppsFileTXT.Exists)
                {
                    this.StatusMessageAdd("Unable to find: " + AppsFileTXT.FullName + "\r\nMicro-controller applications config will not be loaded. Please allow the virus checker to install text files (.txt) then re-run install repair or contact https://www.support-forums.example/forums. Try running the installer as administrator, click 'Remove' before running the install again.");
                    
                    // A missing applications2.txt is the only case that returns false; no
                    // application is added.
                    return false;
                }
                p.load(AppsFileTXT);

                if (SketchBase.myCustomConfigPath != "")
                {
                    var CustomAppsTXT = new FileInfo(this.CustomAppsTXTPath);
                    if (CustomAppsTXT.Exists)
                    {
                        StatusMessageAdd("Loading custom applications from " + CustomAppsTXT.FullName);

                        var c = new MCUPreferencesMap();
                        c.load(CustomAppsTXT);

                        // Custom ids are captured before the merge so they can still be told apart
                        // afterwards.
                        this.customAppsPrefs = c.createFirstLevelMap();

                        // Custom entries are merged into the main map, so they become ordinary
                        // keys of appsPrefs below.
                        p.putAllWhereNotExists(c);

                        StatusMessageAdd("Loaded custom applications");
                    }
                }

                this.appsPrefs = p.createFirstLevelMap();

                var toolset = p.createSubTree("vm.global");
                // Visiting order matters for ide.inherit, which only sees apps added earlier in
                // this loop, while ide.basedon reads raw maps and works in any order.
                foreach (string key in appsPrefs.Keys)
                {
                    var appPrefs = appsPrefs[key];

                    // Stores the app's own id inside its preferences.
                    appPrefs.put("ide.appid", key);

                    if (this.customAppsPrefs != null)
                    {
                        if (this.customAppsPrefs.ContainsKey(key)) {
                            appPrefs.put("ide.iscustomapp", "1");
                        }
                    }


                    MCUApplication application;
                    try
                    {
                        var basedOn = appPrefs.get("ide.basedon");
                        if (!string.IsNullOrEmpty(basedOn)) {
                            if (appsPrefs.ContainsKey(basedOn)) {
                                MCUPreferencesMap parentAppPrefs = appsPrefs[basedOn];
                                //copy any missing preferences from the base preferences
                                appPrefs.putAllWhereNotExists(parentAppPrefs);
                                appPrefs.put("ide.basedon.caption", parentAppPrefs.get("ide.caption"));
                            }
                        }

                        if (!string.IsNullOrEmpty(SketchBase.McuAppAllowedHost))
                        { 
                            var h = appPrefs.get("ide.hosts");
                            // The continue skips this app entirely, before any defaults are filled
                            // in or it is added.
                            if ( h.IndexOf(SketchBase.McuAppAllowedHost) == -1) continue;
                        }


                        // Global vm.global values are added after the base entry's, so keys from
                        // ide.basedon are already in place first.
                        appPrefs.putAllWhereNotExists(toolset);

                        try
                        {
                            // ide.inherit copies from an already created application's full
                            // settings; if that id is not loaded yet or anything throws, the app
                            // is created without them.
                            var baseAppId = appPrefs.get("ide.inherit");
                            if (!string.IsNullOrEmpty(baseAppId))
                            {
                                if (this.ContainsKey(baseAppId)) {
                                    var baseApp = this[baseAppId];
                                    appPrefs.putAllWhereNotExists(baseApp.getAll());
                                }
                            }
                        }
                        catch {}


                        // The applications2.txt FileInfo is passed for every app, custom ones
                        // included.
                        application = new MCUApplication(key, appPrefs, AppsFileTXT, this);
                        this.Add(key, application);
                    }
                    catch (Exception exc)
                    {
                        // A failure on one app is reported and the loop goes on with the next; the
                        // inner try keeps a failing message from ending the load.
                        try
                        {
                            this.StatusMessageAdd("Error loading application: " + exc.ToString() +
                                                  Environment.NewLine + AppsFileTXT);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Errors outside the per-app loop are recorded and then rethrown to the caller.
                this.StatusMessageAdd("The applications list could not be loaded: " + e.ToString());
                throw;
            }

            // Zero loaded apps is reported as an error message but still returns true.
            if (this.Count == 0) StatusMessageAdd("Error: There were 0 IDE applications loaded");
            return true;
        }
    }
}
