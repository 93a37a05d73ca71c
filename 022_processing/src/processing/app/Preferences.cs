/*
 * Loads key/value preferences from a settings file into a key-sorted list when constructed, using
 * either a file passed in or the default file that SketchBase locates. Lookups return an empty
 * string when a key is missing, and put changes only the in-memory list. If the file does not
 * exist, the list is seeded with a sketchbook.path under the user's personal documents folder, and
 * that folder and a libraries subfolder are created if absent. The sketchbook path accessors
 * ignore the loaded preferences and read the path from SketchBase.CurrentMCUApplication.
 */
using System;
using System.Collections;
using System.IO;
using System.Windows.Forms;
namespace processing.app {
    public class Preferences {
        /// <summary>
        /// Name of the default settings file, passed to SketchBase.getSettingsFile by init.
        /// </summary>
        internal const string PROCESSING_PREFS_FILE = "preferences.txt";
        FileInfo processingPrefsFile = null;
        /// <summary>
        /// Key-sorted preference store; ProcessingPrefsGetValue checks it for null before use.
        /// </summary>
        SortedList processingPrefsList;
        public bool systemDisabledBecauseOfInstallError = false;
        public Preferences() {
            init();
        }
        public Preferences(FileInfo pfile) {
            processingPrefsFile = pfile;
            loadProcessingPrefs(processingPrefsFile);
        }
        void init() {
            processingPrefsFile = SketchBase.getSettingsFile(PROCESSING_PREFS_FILE);
            loadProcessingPrefs(processingPrefsFile);
        }
        /// <summary>
        /// Returns the raw file text, or an empty string if reading fails for any reason, such as a
        /// missing file.
        /// </summary>
        public string ProcessingPrefsText() {
            try {
                return File.ReadAllText(processingPrefsFile.FullName);
            } catch { return "";}
        }
        /// <summary>
        /// Yields an empty string in two cases: no list has been loaded, or the key is missing,
        /// which is also written to the console. Otherwise it returns the stored value's ToString.
        /// </summary>
        public string ProcessingPrefsGetValue(string prefName) {
            if (processingPrefsList == null) return "";
            if (processingPrefsList.IndexOfKey(prefName) == -1) {
                Console.WriteLine("Unable to locate processing prefs option: " + prefName);
                return "";
            }
            return processingPrefsList[prefName].ToString();
        }
        /// <summary>
        /// Overwrites an existing key or adds a new one.
        /// </summary>
        public void put(string sName, string sValue) {
            if (processingPrefsList.ContainsKey(sName)) {
                processingPrefsList[sName] = sValue;
            } else {
                processingPrefsList.Add(sName, sValue);
            }
        }
        /// <summary>
        /// Defaults the application name to "Arduino", which names the documents subfolder used
        /// when no file exists.
        /// </summary>
        void loadProcessingPrefs(FileInfo finfo) {
            loadProcessingPrefs(finfo, "Arduino");			
        }
        void loadProcessingPrefs(FileInfo finfo, String appName) {
            // An existing file's parsed contents replace the whole list, and no sketchbook.path
            // default is added in that case.
            if (finfo.Exists) {
                processingPrefsList = SketchBase.readProcessingSettingsFromFile(finfo);
            } else {
                // doesn't exist yet, other things may fail later
                processingPrefsList = new SortedList();
                // For example, a personal folder ending in Documents gives Documents\Arduino.
                string myDocsSketcbookPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\" + appName;
                processingPrefsList.Add("sketchbook.path", myDocsSketcbookPath);
                DirectoryInfo dirInfo = new DirectoryInfo(myDocsSketcbookPath);
                if (!(dirInfo.Exists))
                {
                    try
                    {
                        // If creating either folder fails, a message box is shown instead of
                        // throwing, so the constructor still finishes.
                        dirInfo.Create();
                        DirectoryInfo dummyDir = new DirectoryInfo(dirInfo.FullName + "\\libraries");
                        dummyDir.Create();
                    }
                    catch (Exception)
                    {
                        MessageBox.Show("First time setup error: Visual Micro is unable to create folder 'My Documents\\" + appName + "'.\n\nPlease run the " + appName + " IDE once to apply the correct settings and then restart Visual Studio");
                    }
                }
            }
        }
        /// <summary>
        /// Empty when no MCU application is current; the derived paths below then start with the
        /// separator, e.g. "\libraries".
        /// </summary>
        public string getSketchbookPath { 
            get {
                if (SketchBase.CurrentMCUApplication == null) return "";
                return SketchBase.CurrentMCUApplication.getSketchbookPath; 
            } 
        }
        public DirectoryInfo getSketchbookFolder() { return new DirectoryInfo(getSketchbookPath); }
        public DirectoryInfo getSketchbookLibrariesFolder() { return new DirectoryInfo(getSketchbookPath + Path.DirectorySeparatorChar + "libraries"); }
        public string getSketchbookLibrariesPath() { return getSketchbookLibrariesFolder().FullName; }
        public string getSketchbookHardwarePath { get { return getSketchbookPath + Path.DirectorySeparatorChar + "hardware"; } }
        public DirectoryInfo getSketchbookHardwareFolder() { return new DirectoryInfo(getSketchbookHardwarePath); }
        /// <summary>
        /// Always names the Arduino folder under the personal documents folder, whatever
        /// application name was used when loading.
        /// </summary>
        public FileInfo DefaultSketchbookFolder { get { return new FileInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + Path.DirectorySeparatorChar + "Arduino"); } }
        public string get(string attribute) { return ProcessingPrefsGetValue(attribute); }
        /// <summary>
        /// Missing or non-numeric values give 0, because TryParse sets its out value to 0 on
        /// failure.
        /// </summary>
        public int getInteger(string attribute) {
            int upLoadSize = 0;
            int.TryParse(get(attribute), out upLoadSize);
            return upLoadSize;
        }
    }
}
