/*
 * Holds the microcontroller applications known to the program, keyed by application id.
 * LoadApplications fills the dictionary once from applications.txt, merged with an optional custom
 * applications.txt. Each entry gets its id, a custom flag and settings inherited from a named
 * parent. InstalledApps and InstalledAppNames then list the installed entries allowed on the
 * current host. FindAppByLocation matches an application folder to an entry by its executable and
 * version file. InstalledApps is cached on first use, so it must be read only after
 * LoadApplications.
 */
using System;
using System.Collections.Generic;
using Visual.Micro;
using System.IO;
using System.Windows.Forms;
using Visual.Micro.ApplicationProperties;
using Visual.Micro.Utils;

namespace processing.app
{
    public class MCUApplications : Dictionary<string, MCUApplication>
    {
        /// <summary>
        /// Per-application settings maps keyed by application id, built from the merged text files.
        /// </summary>
        Dictionary<string, MCUPreferencesMap> appsPrefs;
        /// <summary>
        /// Maps from the custom file only; null when no custom file was loaded, and used to flag
        /// custom applications.
        /// </summary>
        Dictionary<string, MCUPreferencesMap> customAppsPrefs;
        SortedDictionary<string,MCUApplication> _installedApps;
        public SortedDictionary<string,MCUApplication> InstalledApps
        {
            get
            {
                // Built on first read and then kept, so entries added later do not show up.
                if (_installedApps == null)
                {
                    SortedDictionary<string, MCUApplication> dres = new SortedDictionary<string, MCUApplication>();
                    foreach (MCUApplication v in Values)
                    {
                        // When allowed hosts are configured, entries whose hosts value does not
                        // contain that text are skipped.
                        if (!string.IsNullOrEmpty(SketchBase.McuAppAllowedHosts))
                            if (v.get("hosts").IndexOf(SketchBase.McuAppAllowedHosts) ==-1)
                                continue;
                        // Keyed by getName(), so two installed entries with the same name make Add
                        // throw.
                        if (v.IsInstalled)
                        dres.Add(v.getName(),v);
                    }
                    _installedApps = dres;
                }
                return _installedApps;
            }
        }


        /// <summary>
        /// Returns the first entry whose exe file and lib\version.txt both exist under path and
        /// whose version rules fit; it shows a dialog and returns null when none fits. An entry
        /// without versionEQ, versionGTEQ and versionLTEQ matches as soon as both files exist.
        /// </summary>
        public MCUApplication FindAppByLocation(string path)
        {
            MCUApplication found = null;
            foreach (MCUApplication app in  Values)
            {
                string filename = app.get("exe");
                FileInfo fExe = new FileInfo(path+"\\"+filename);
                if (!fExe.Exists)
                    continue;
                FileInfo fVER = new FileInfo(path + "\\lib\\version.txt");
                if (!fVER.Exists)
                    continue;

                if (app.get("versionEQ") == ""
               &&  app.get("versionGTEQ") == ""
               && app.get("versionLTEQ") == "")
                {
                    found = app;
                    break;
                }

              string s = File.ReadAllText(fVER.FullName).TrimEnd();
              int version = 0;
              // The version number is the file text with dots removed, so 1.6.5 gives 165. Text
              // that does not parse, or parses to 0, counts as 101.
              int.TryParse(s.Replace(".",""), out version);
              if (version == 0)
                  version = 101;

              // An exact versionStringEQ match on the trimmed text takes precedence over the
              // numeric rules.
              if (app.get("versionStringEQ") != "")
              {
                  if (s == app.get("versionStringEQ"))
                  {
                      found = app;
                      break;
                  }
              }
              else
              {
                  int versionEQ = 0;
                  int versionLTEQ = 0;
                  int versionGTEQ = 0;
                  int.TryParse(app.get("versionEQ"), out versionEQ);
                  int.TryParse(app.get("versionGTEQ"), out versionGTEQ);
                  int.TryParse(app.get("versionLTEQ"), out versionLTEQ);
                  // versionEQ wins when set. Otherwise a lone versionGTEQ or versionLTEQ is an
                  // open bound, and both together form an inclusive range; for example, 160 to 170
                  // accepts 165. Missing or unparsable bounds count as 0.
                  if (versionEQ != 0)
                  {
                      if (version == versionEQ)
                      {
                          found = app;
                          break;
                      }
                  }
                  else if (versionLTEQ == 0)
                  {
                      if (version >= versionGTEQ)
                      {
                          found = app;
                          break;
                      }
                  }
                  else if (versionGTEQ == 0)
                  {
                      if (version <= versionLTEQ)
                      {
                          found = app;
                          break;
                      }
                  }
                  else if (version >= versionGTEQ && version <= versionLTEQ)
                  {
                      found = app;
                      break;
                  }
              }
            }

            if (found == null)
                Visual.Micro.vTaskDialog.Forms.VDialog.Show("Unable to establish which ide exists in folder "+path);
            return found;
        }

        public List<string> InstalledAppNames
        {
            get
            {
                List<string> ret = new List<string>();
                foreach (MCUApplication app  in InstalledApps.Values)
                    if (app.IsInstalled)
                        ret.Add(app.get("caption"));
                return ret;
            }
        }
        /// <summary>
        /// Location of the custom applications file under the user's custom config path.
        /// </summary>
        public string CustomAppsTXTPath{
            get
            {
             return   SketchBase.myCustomConfigPath +"\\"+ "Micro Platforms\\applications.txt";
            } 
        }
                /**
         * Initialize map of applications from applications.txt. 
         */
        public bool LoadApplications()
        {
            // Clears the Ssh settings section on every call, even when applications are already
            // loaded.
            LibShared.UserConfigSettings.DeleteKey("Ssh");

            // Loads only while the dictionary is empty; a later call returns true without
            // reloading.
            if (this.Count == 0)
            {
                MCUPreferencesMap appMap = new MCUPreferencesMap();

                FileInfo appTxt = new FileInfo(
                    SketchBase.MicroAssemblySettingsPath + "\\applications.txt"
                    );
                // Without the main file nothing is loaded, and false is returned after a dialog.
                if (!appTxt.Exists)
                { 
                    Visual.Micro.vTaskDialog.Forms.VDialog.Show("Northwind IDE", "Unable to find applications.txt. Micro-controller applications config will not be loaded. Please run install repair or contact http://support.example/forums");                
                    return false;
                }
                appMap.load(appTxt);

                if (SketchBase.myCustomConfigPath != "")
                {
                    FileInfo customApp = new FileInfo(CustomAppsTXTPath);
                    if (customApp.Exists)
                    {
                        MCUPreferencesMap customAppMap = new MCUPreferencesMap();
                        customAppMap.load(customApp);
                        customAppsPrefs = customAppMap.createFirstLevelMap();
                        // Custom entries are merged into the main map with putAllWhereNotExists
                        // before the map is split per application.
                        appMap.putAllWhereNotExists(customAppMap);
                    }
                }

                appsPrefs = appMap.createFirstLevelMap();

                // copy attributes from the "mcuApplications" attribute map
                foreach (string appPref in appsPrefs.Keys)
                {

                    MCUPreferencesMap appPrefsForPort = appsPrefs[appPref];
                    // Every application map records its own id under ide.appid.
                    appPrefsForPort.put("ide.appid",appPref);
                    if (customAppsPrefs != null)
                    {
                        if (customAppsPrefs.ContainsKey(appPref))
                            appPrefsForPort.put("ide.iscustomapp", "1");
                    }

                    // Label used in error messages until the entry is added, so a failure while
                    // building the entry reports this generic label rather than the id.
                    string stage = "mcuApplications.txt: App Config Error";

                    try
                    {
                        // Copies settings from the ide.basedon parent into this application and
                        // keeps the parent's caption; a name that is not a known id is ignored.
                        string originalName = appPrefsForPort.get("ide.basedon");
                        if (!string.IsNullOrEmpty(originalName ))
                            if (appsPrefs.ContainsKey(originalName))
                            {
                                MCUPreferencesMap parentPort = appsPrefs[originalName];
                                appPrefsForPort.putAllWhereNotExists(parentPort);
                                appPrefsForPort.put("ide.basedon.caption", parentPort.get("ide.caption"));
                            }

                            // Entries whose ide.hosts lacks the allowed hosts text are left out of
                            // the dictionary entirely.
                            if (!string.IsNullOrEmpty(SketchBase.McuAppAllowedHosts))
                                if (appPrefsForPort.get("ide.hosts").IndexOf(SketchBase.McuAppAllowedHosts) == -1)
                                    continue;

                        MCUApplication portPrefs = new MCUApplication(appPref, appPrefsForPort, appTxt);

                        stage = appPref;
                        Add(appPref, portPrefs);
                    }catch(Exception e)
                    {
                        // An error in one entry is shown, and the loop continues with the next.
                        SketchBase.showMsgBoxError(e.Message + " (App=" + stage + ")");
                    }
                }

                return true;
            }
            return true;
        }
    }
}
