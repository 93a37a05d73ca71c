/*
 * Keeps the known IDE applications in a dictionary keyed by application id. LoadApplications fills
 * it from applications2.txt and an optional custom applications.txt. Each entry gets its id, a
 * custom flag and settings inherited from the app named by ide.basedon, and entries not meant for
 * the allowed host are left out. InstalledApps and InstalledAppNames give sorted views of the
 * installed apps. FindAppByLocation picks the application that fits a folder by its exe and
 * lib\version.txt, and problems are collected in StatusMessages.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Visual.Micro;
using Visual.Micro.Utils;

namespace processing.app
{
    public class MCUApplications : Dictionary<string, MCUApplication>
    {
        private Dictionary<string, MCUPreferencesMap> appsPrefs;
        private Dictionary<string, MCUPreferencesMap> customAppsPrefs;
        /// <summary>
        /// Built on the first read of InstalledApps and never cleared in this class, so apps added
        /// or installed later do not appear in it.
        /// </summary>
        SortedDictionary<string, MCUApplication> _installedApps;
        /// <summary>
        /// Created on demand; StatusMessagesClear drops the list so that the next access starts a
        /// new empty one.
        /// </summary>
        List<string> _statusMessages;

        public List<string> StatusMessages
        {
            get
            {
                if (_statusMessages == null)
                    _statusMessages = new List<string>();
                return _statusMessages;
            }
        }
        public void StatusMessagesClear()
        {
            _statusMessages = null;
        }
        public void StatusMessageAdd(string sMsg)
        {
            StatusMessages.Add(sMsg);
        }
        public SortedDictionary<string, MCUApplication> InstalledApps
        {
            get
            {
                if (_installedApps == null)
                {
                    SortedDictionary<string, MCUApplication> sd = new SortedDictionary<string, MCUApplication>();
                    foreach (MCUApplication a in this.Values)
                    {
                        // When an allowed host is set, an app is skipped if that host does not
                        // occur as a substring of its hosts value.
                        if (!string.IsNullOrEmpty(SketchBase.McuAppAllowedHost))
                            if (a.get("hosts").IndexOf(SketchBase.McuAppAllowedHost) == -1)
                                continue;

                        if (a.IsInstalled)
                            sd.Add(a.getName(), a);
                    }
                    _installedApps = sd;
                }
                return _installedApps;
            }
        }

        /// <summary>
        /// Tries apps in dictionary order and returns the first one whose exe and lib\version.txt
        /// exist under path and whose version rules fit. Rules are tried as string equality, then
        /// exact number, then lower bound, upper bound or both.
        /// </summary>
        public MCUApplication FindAppByLocation(string path)
        {
            MCUApplication app = null;
            foreach (MCUApplication val in Values)
            {
                string exeFilename = val.get("exe");
                FileInfo fileExe = new FileInfo(path + @"\" + exeFilename);
                if (!fileExe.Exists)
                    continue;

                FileInfo fileVer = new FileInfo(path + @"\lib\version.txt");
                if (!fileVer.Exists)
                    continue;
                // An app with no version rules at all matches any folder holding its exe.
                if (val.get("versionEQ") == "" && val.get("versionGTEQ") == "" && val.get("versionLTEQ") == "" && val.get("versionStringEQ") == "")
                {
                    app = val;
                    break;
                }
                // Dots are removed and the rest is read as an integer, so "1.6.5" becomes 165 and
                // "1.8.10" becomes 1810; text that does not parse, or 0, is treated as 101.
                string appVersionString = File.ReadAllText(fileVer.FullName).TrimEnd();
                int appVersion = 0;
                int.TryParse(appVersionString.Replace(".", ""), out appVersion);
                if (appVersion == 0) appVersion = 101; //any old version

                // An exact version-text rule decides on its own: on a mismatch the app is skipped
                // without looking at the numeric rules.
                if (val.get("versionStringEQ") != "")
                {
                    if (appVersionString == val.get("versionStringEQ"))
                    {
                        app = val;
                        break;
                    }
                    
                    continue;
                }

                // Missing or unparsable rule values stay 0, which below means that rule is not
                // set.
                int vEQ = 0, vLTEQ = 0, vGTEQ = 0;
                int.TryParse(val.get("versionEQ"), out vEQ);
                int.TryParse(val.get("versionGTEQ"), out vGTEQ);
                int.TryParse(val.get("versionLTEQ"), out vLTEQ);

                if (vEQ != 0)
                {
                    if (appVersion == vEQ)
                    {
                        app = val;
                        break;
                    }
                    continue;
                }

                // Only a lower bound: for example, versionGTEQ 160 accepts a folder at 1.6.5 (165)
                // and rejects 1.5.8 (158).
                if (vLTEQ == 0)
                {
                    if (appVersion < vGTEQ)
                        continue;

                    app = val;
                    break;
                }

                // Only an upper bound, which is inclusive.
                if (vGTEQ == 0)
                {
                    if (appVersion > vLTEQ)
                        continue;

                    app = val;
                    break;

                }

                // Both bounds, inclusive: versionGTEQ 150 with versionLTEQ 159 accepts 158 and
                // rejects 165.
                if (appVersion >= vGTEQ && appVersion <= vLTEQ)
                {
                    app = val;
                    break;
                }

            }


            // When no app fits, the user is told in a dialog and null is returned, so callers must
            // handle null.
            if (app == null)
                Visual.Micro.vTaskDialog.Forms.VDialog.Show("Unable to establish which ide exists in folder " + path);
            return app;
        }

        /// <summary>
        /// Captions of installed apps in name order, taken from InstalledApps, where the host
        /// filter and installed check have already run.
        /// </summary>
        public List<string> InstalledAppNames
        {

            [DebuggerStepThrough]
            get
            {
                List<string> list = new List<string>();

                foreach (MCUApplication a in InstalledApps.Values)
                {
                    if (a.IsInstalled)
                        list.Add(a.get("caption"));
                }
                return list;
            }
        }

        /// <summary>
        /// Returns false only when applications2.txt is missing. Loading happens only while the
        /// dictionary is empty, so a later call returns true without reloading. Per-app failures
        /// are recorded, shown in a message box and skipped; any other failure is recorded and
        /// rethrown.
        /// </summary>
        public bool LoadApplications()
        {
            StatusMessagesClear();
            try
            {
                // A failure to delete the Ssh setting is recorded, and loading carries on.
                Visual.Micro.LibShared.UserConfigSettings.DeleteKey("Ssh");
            }
            catch
            {
                StatusMessageAdd("Error clearing Ssh key");
            }

            if (this.Count == 0)
            {
                try
                {
                    MCUPreferencesMap pref = new MCUPreferencesMap();
                    FileInfo f = new FileInfo(SketchBase.MicroAssemblySettingsPath + @"\applications2.txt");
                    if (!f.Exists)
                    {
                        StatusMessageAdd("Unable to find: " + f.FullName + System.Environment.NewLine + "Micro-controller applications config will not be loaded. Please allow the virus checker to install text files (.txt) then re-run install repair or contact http://visualmicro.com/forums. Try running the installer as administrator, click 'Remove' before running the install again.");
                        return false;
                    }

                    pref.load(f);

                    if (SketchBase.myCustomConfigPath != "")
                    {
                        // customAppsPrefs keeps the custom file's own map so the loop below can
                        // flag the apps defined there with ide.iscustomapp.
                        FileInfo f2 = new FileInfo(CustomAppsTXTPath);
                        if (f2.Exists)
                        {
                            StatusMessageAdd("Loading custom applications from " + f2.FullName);
                            MCUPreferencesMap pref2 = new MCUPreferencesMap();
                            pref2.load(f2);
                            this.customAppsPrefs = pref2.createFirstLevelMap();
                            pref.putAllWhereNotExists(pref2);
                            StatusMessageAdd("Loaded custom applications");
                        }
                    }
                    this.appsPrefs = pref.createFirstLevelMap();
                    foreach (string appName in this.appsPrefs.Keys)
                    {
                        MCUPreferencesMap appPrefs = this.appsPrefs[appName];
                        appPrefs.put("ide.appid", appName);

                        if (customAppsPrefs != null)
                        {
                            if (customAppsPrefs.ContainsKey(appName))
                                appPrefs.put("ide.iscustomapp", "1");
                        }

                        string currentApp = "mcuApplications.txt: App Config Error";
                        try
                        {
                            string basedOn = appPrefs.get("ide.basedon");
                            // A basedOn id that is not in appsPrefs is ignored, and the app keeps
                            // only its own settings. When the id is found, the parent's caption is
                            // also stored as ide.basedon.caption.
                            if (!string.IsNullOrEmpty(basedOn))
                            {
                                if (appsPrefs.ContainsKey(basedOn))
                                {
                                    MCUPreferencesMap parentPrefs = appsPrefs[basedOn];
                                    appPrefs.putAllWhereNotExists(parentPrefs);
                                    appPrefs.put("ide.basedon.caption", parentPrefs.get("ide.caption"));
                                }
                            }
                            // Apps not meant for the allowed host are skipped before construction,
                            // so they are never added.
                            if (!string.IsNullOrEmpty(SketchBase.McuAppAllowedHost))
                                if (appPrefs.get("ide.hosts").IndexOf(SketchBase.McuAppAllowedHost) == -1)
                                    continue;

                            MCUApplication app = new MCUApplication(appName, appPrefs, f);
                            // currentApp is set only after the constructor, so an error thrown
                            // while constructing reports the placeholder text rather than appName.
                            currentApp = appName;
                            this.Add(appName, app);
                        }
                        catch (Exception e)
                        {
                            this.StatusMessageAdd("Error loading application: " + e.ToString() + System.Environment.NewLine + f);
                            SketchBase.showMsgBoxError(e.Message + " (App=" + currentApp + ")");
                        }

                    }

                }
                catch (Exception e)
                {
                    this.StatusMessageAdd("The applications list could not be loaded: " + e.ToString());
                    throw e;
                }

                // Loading zero apps is only recorded; the method still returns true.
                if (this.Count == 0)
                    this.StatusMessageAdd("Error: There were 0 Ide applications loaded");

                
            }
            return true;
        }


        /// <summary>
        /// Location of the custom applications file under the user's custom config folder.
        /// </summary>
        public string CustomAppsTXTPath
        {
            get
            {
                return SketchBase.myCustomConfigPath + @"\Micro Platforms\applications.txt";
            }
        }


        

    }
}
