/*
 * Loads Processing-style key/value preferences from a preferences file into a sorted in-memory
 * list at construction. When the file is absent, it instead seeds a default sketchbook.path and
 * creates the matching Documents folder. Reads return an empty string for missing keys, and put
 * changes only the in-memory list. The sketchbook folder getters build their paths from
 * SketchBase.CurrentMCUApplication, not from this list.
 */
namespace processing.app
{
    using System;
    using System.IO;
    using System.Collections.Generic;
    using System.Windows.Forms;
    using Visual.Micro.Utils;
    using Visual.Micro.Base;

    //Override of Processing.app preferences.
    public class Preferences
    {
        /// <summary>
        /// Sorted by key. removeAllKeysWithPrefix replaces it with a new list, so an outside
        /// reference held across that call goes stale.
        /// </summary>
        internal SortedList<String, String> processingPrefsList;
        internal const string PROCESSING_PREFS_FILE = "preferences.txt";
        FileInfo processingPrefsFile;

        public bool systemDisabledBecauseOfInstallError=false;

        public Preferences(FileInfo pfile){
            processingPrefsFile = pfile;
            loadProcessingPrefs(processingPrefsFile);
        }

        /// <summary>
        /// Rebuilds the list from the keys that do not start with prefix. With prefix "build.",
        /// "build.path" is dropped while "sketchbook.path" and "my.build.x" stay. An empty prefix
        /// removes every key, since IndexOf returns 0 for it.
        /// </summary>
        public void removeAllKeysWithPrefix(string prefix)
        {
            SortedList<string, string> list = new SortedList<string, string>();
            foreach(string s in processingPrefsList.Keys)
            {
                if (s.IndexOf(prefix) != 0) list.Add(s,processingPrefsList[s]);
            }
            processingPrefsList = list;
        }
        /// <summary>
        /// Returns the raw text of the preferences file, or "" when it cannot be read.
        /// </summary>
        public string ProcessingPrefsText()
        {
            try
            {
                return File.ReadAllText(processingPrefsFile.FullName);
            }
            catch
            {
            }
            return "";
        }
        /// <summary>
        /// Returns "" both when no list is loaded and when the key is missing, so callers cannot
        /// tell an empty value from an absent one. A missing key is also logged to the console.
        /// </summary>
        public string ProcessingPrefsGetValue(string prefName)
        {
            if (processingPrefsList == null) return "";
            if (processingPrefsList.IndexOfKey(prefName) == -1)
            {
                Console.WriteLine("Unable to locate processing prefs option: " + prefName);
                return "";
            }
            return processingPrefsList[prefName].ToString();
        }

        /// <summary>
        /// Adds or overwrites the key in memory only; nothing here writes the file.
        /// </summary>
        public void put(String sName,String sValue)
        {
            if (processingPrefsList.ContainsKey(sName))
            {
                processingPrefsList[sName] = sValue;
            }
            else
            {
                processingPrefsList.Add(sName, sValue);
            }
        }

        void loadProcessingPrefs(FileInfo finfo)
        {
            loadProcessingPrefs(finfo, "Arduino");
        }
        /// <summary>
        /// An existing file replaces the list. Otherwise sketchbook.path defaults to
        /// &lt;Documents&gt;\&lt;appName&gt;. If that folder is missing, it is created with a
        /// libraries subfolder, and a failure there shows a message box instead of throwing.
        /// </summary>
        void loadProcessingPrefs(FileInfo finfo, string appName)
        {
            if (finfo.Exists)
            {
                processingPrefsList = SketchBase.readProcessingSettingsFromFile(finfo);
            }
            else
            {
                processingPrefsList = new SortedList<string, string>();
                string documentsRoot = Environment.GetFolderPath(Environment.SpecialFolder.Personal)+"\\"+appName;
                processingPrefsList.Add("sketchbook.path", documentsRoot);
                DirectoryInfo direx = new DirectoryInfo(documentsRoot);
                if (!direx.Exists)
                {
                    try
                    {
                        direx.Create();
                        DirectoryInfo ldirex = new DirectoryInfo(direx.FullName+"\\libraries");
                        ldirex.Create();
                    }
                    catch (Exception)
                    {
                        MessageBox.Show("First time setup error: Visual Micro is unable to create folder 'My Documents\\"+appName+"'.\n\nPlease run the "+appName+" IDE once to apply the correct settings and then restart Visual Studio");
                    }
                }
            }
        }
        /// <summary>
        /// Empty when SketchBase has no current application; the folder getters below append to
        /// this value unchanged.
        /// </summary>
        public string getSketchbookPath
        {
            get
            {
                if (SketchBase.CurrentMCUApplication == null) return "";
                return SketchBase.CurrentMCUApplication.getSketchbookPath;
            }
        }
        public DirectoryInfo getSketchbookFolder()
        {
            return new DirectoryInfo(getSketchbookPath);
        }
        public DirectoryInfo getSketchbookLibrariesFolder()
        {
            return new DirectoryInfo(getSketchbookPath + Path.DirectorySeparatorChar + "libraries");
        }
        public string getSketchbookLibrariesPath()
        {
            return getSketchbookLibrariesFolder().FullName;
        }
        public string getSketchbookHardwarePath
        {
            get
            {
                return getSketchbookPath + Path.DirectorySeparatorChar + "hardware";
            }
        }
        public DirectoryInfo getSketchbookHardwareFolder()
        {
            return new DirectoryInfo(getSketchbookHardwarePath);
        }
        public FileInfo DefaultSketchbookFolder
        {
            get
            {
                return new FileInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal)+Path.DirectorySeparatorChar+"Arduino");
            }
        }
        public string get(string attribute)
        {
            return ProcessingPrefsGetValue(attribute);
        }
        /// <summary>
        /// Missing or non-numeric values give 0, because TryParse sets val to 0 on failure.
        /// </summary>
        public int getInteger(string attribute)
        {
            int val = 0;
            Int32.TryParse(get(attribute),out val);
            return val;
        }
    }
}
