/*
 * Holds the editor entry point and a string-keyed preference store. PApplet keeps an application
 * object, replaces the shared SketchBase.GlobalProperties when it is built, and creates
 * SketchEditor instances bound to itself. Preferences keeps pairs in a sorted list, either read
 * from an existing preferences file or seeded with a default sketchbook path under the user's
 * Personal folder. Sketchbook paths come from SketchBase.CurrentMCUApplication rather than from
 * that list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Visual.Micro.Processing;
using Visual.Micro.ApplicationProperties;
using Path=System.IO.Path;

namespace Visual.Micro.TorneZaAPI
{
    public class PApplet
    {

        /// <summary>
        /// Forwards to the static SketchBase property, so every PApplet reads and writes the same
        /// object.
        /// </summary>
        public GlobalProperties GlobalProperties{
	        get{return SketchBase.GlobalProperties;}
	        set{SketchBase.GlobalProperties=value;}
        }

        private object _app;

        public PApplet(object lapp)
        {
            _app = lapp;
	        // Each new PApplet discards whatever GlobalProperties was set before.
	        SketchBase.GlobalProperties=new GlobalProperties();
        }

        public SketchEditor EditorOpen( debug.IdeMessageConsumer messageConsumer)
        {
	        return new SketchEditor(messageConsumer,this);
        }

        private void OnConfigPropsChanged(object sender, ConfigSettingsChangedEventArgs e)
        {
            MessageBox.Show("Config properties changed");
        }
    }
   
    #region Preferences
    public class Preferences
    {

		FileInfo processingPrefsFile = null;
		internal const string PROCESSING_PREFS_FILE = "preferences.txt";
		internal SortedList<string, string> processingPrefsList = null;
		public bool systemDisabledBecauseOfInstallError=false;
        public Preferences(FileInfo pfile)
        {
            processingPrefsFile = pfile;
            loadProcessingPrefs(processingPrefsFile);
        }
		/// <summary>
		/// Leaves processingPrefsFile null, so ProcessingPrefsText returns "" through its catch.
		/// </summary>
		public Preferences()
		{
			processingPrefsList=new SortedList<string, string>();
		}

		/// <summary>
		/// Rebuilds the list with only keys that do not start with prefix, so "board.name" is
		/// dropped for "board." but "x.board.name" stays. An empty prefix matches at index 0 and
		/// drops every key.
		/// </summary>
		public void removeAllKeysWithPrefix(string prefix)
		{
			SortedList<string, string> todo=new SortedList<string, string>();
			foreach(string k in processingPrefsList.Keys){
				if (k.IndexOf(prefix)!=0)todo.Add(k,processingPrefsList[k]);
			}
			processingPrefsList=todo;
		}
		public string ProcessingPrefsText(){
			string ret;
			try{
			ret=File.ReadAllText(processingPrefsFile.FullName);
			}catch{
			ret="";
			}
			return ret;
		}
		/// <summary>
		/// Both a missing list and a missing key give "" rather than null.
		/// </summary>
		public string ProcessingPrefsGetValue(string prefName){
            if (processingPrefsList == null) return "";
			if (processingPrefsList.IndexOfKey(prefName)==-1){
				return "";
			}
			return processingPrefsList[prefName].ToString();

		}
	
		public void put(string sName, string sValue)
		{
			if (processingPrefsList.ContainsKey(sName)){
				processingPrefsList[sName] = sValue;
			}else{
				processingPrefsList.Add(sName,sValue);
			}
		}
		private void loadProcessingPrefs(FileInfo finfo){loadProcessingPrefs(finfo,"Arduino");}
		private void loadProcessingPrefs(FileInfo finfo, string appName)
		{
			// An existing file replaces the list outright and skips the folder setup below.
			if (finfo.Exists)
			{
				processingPrefsList = SketchBase.readProcessingSettingsFromFile(finfo);
				return;
			}
			processingPrefsList = new SortedList<string, string>();

			// The path is stored even if the folder creation below fails, since the failure only
			// shows a message.
			string sketchbookPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\" + appName;
			processingPrefsList.Add("sketchbook.path", sketchbookPath);

			var sketchbookFolder = new DirectoryInfo(sketchbookPath);
			if (!sketchbookFolder.Exists)
			{
				try
				{
					sketchbookFolder.Create();
					var libsFodler = new DirectoryInfo(sketchbookFolder.FullName + "\\libraries");
					libsFodler.Create();
				}
				catch (Exception)
				{
					MessageBox.Show("First time setup error: Visual Micro is unable to create folder 'My Documents\\" + appName + "'.\n\nPlease run the " + appName + " IDE once to apply the correct settings and then restart Visual Studio");
				}
			}
		}

		/// <summary>
		/// Empty when no MCU application is current, which makes the derived library and hardware
		/// paths relative.
		/// </summary>
		public string getSketchbookPath{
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
			return new DirectoryInfo(getSketchbookPath+Path.DirectorySeparatorChar +"libraries");
		}
		public string getSketchbookLibrariesPath()
		{
			return getSketchbookLibrariesFolder().FullName;
		}
		public string getSketchbookHardwarePath {
			get {
				return getSketchbookPath + Path.DirectorySeparatorChar + "hardware";
			}
		}

		public DirectoryInfo getSketchbookHardwareFolder()
		{
			return new DirectoryInfo(getSketchbookHardwarePath);
		}

		/// <summary>
		/// Built from the Personal folder plus "Arduino", the same default that loadProcessingPrefs
		/// uses.
		/// </summary>
		public FileInfo DefaultSketchbookFolder
		{
			get
			{
				return new FileInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + Path.DirectorySeparatorChar + "Arduino");
			}
		}
		public string get(string attribute)
		{
			return ProcessingPrefsGetValue(attribute);
		}
		/// <summary>
		/// A missing or non-numeric value such as "abc" fails TryParse and returns 0.
		/// </summary>
		public int getInteger(string attribute)
		{
			int val = 0;
			int.TryParse(get(attribute), out val);
			return val;
		}

    }

	#endregion
    
}
