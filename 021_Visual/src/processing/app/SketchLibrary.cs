/*
 * Describes a library folder used to build compiler source paths and header imports. create
 * decides the layout: headers at the root mean a pre-1.5 library, headers in src mean src plus
 * arch, and anything else yields null. Metadata comes from library.properties or generated
 * defaults through the PopulateLibProperties overloads, which reduce a string to lines and lines
 * to a preferences map. getSrcFolders and getHeaderFileImports then pick folders and header names
 * for one architecture.
 */
using System;
using System.Collections.Generic;
using System.IO;
using cc.arduino.contributions.libraries;
using Visual.Micro.Utils;

namespace processing.app
{
	// a list of source paths for libraries
	// for a sketch for use from the gcc path generator
	// THIS IS NOT A CORE LIBRARY - this is a library included with an arduino distribution -> used by a sketch
	public class SketchLibrary : ContributedLibrary
	{
		// Version before 1.5 'library.properties' format
		internal bool pre15Lib;

		public int HeaderCount = 0;

		public virtual List<string> getTypes()
		{
			return types;
		}

		public void setTypes(List<string> types)
		{
			this.types = types;
		}

		public virtual string getChecksum()
		{
			return null;
		}
		
		public virtual long getSize()
		{
			return size;
		}
		
		public virtual string getWebsite()
		{
			return website;
		}

		public virtual string getUrl()
		{
			return url;
		}

		public string getArchiveFileName()
		{
			return ArchiveFileName;
		}

		public virtual List<ContributedLibraryReference> getRequires()
		{
			return null;
		}

		public virtual string getLicense()
		{
			return license;
		}


		/// <summary>
		/// Checks paths in list order and returns the full path of the first match, or "" when none
		/// matches; for fileName "a.h" and paths [x, y], x\a.h wins over y\a.h.
		/// </summary>
		public static string FindFirstFileThatExists(string fileName, List<string> paths)
		{
			foreach (string path in paths)
			{

				var f = new FileInfo(path + "\\" + fileName);
				if (f.Exists) return f.FullName;
			}
			return "";
		}
		
		public static SketchLibrary create(DirectoryInfo libFolder)
		{
			return createLibrary(libFolder);
		}

		// Creates a fake SketchLibrary that will appear to be 'empty'.
		// In Arduino 1.6, files might have been moved elsewhere outside this library.
		// By creating a fake library, we can still work with it, as if was empty.
		// This fake library will not be actually added to the library list.
		public static SketchLibrary createDummyLibrary(String name, String dummyPathBase)
		{
			// Folder, src and arch are all derived from dummyPathBase\name without touching the
			// disk, and no properties are loaded.
			dummyPathBase = Path.Combine(dummyPathBase, name);
			var res = new SketchLibrary()
			{
				name = name,
				caption = name,
				folder = new DirectoryInfo(dummyPathBase),
				srcFolder = new DirectoryInfo(dummyPathBase),
				archFolder = new DirectoryInfo(Path.Combine(dummyPathBase, "arch")),
			};
			return res;
		}

		internal string[] makeDefaultLibPropertiesString()
		{
			// These generated lines give legacy libraries version 0.0.0, architecture "*", and a
			// sentence built from the folder name.
			var properties = "  name=" + folder.Name +
			                 "\nversion=0.0.0" +
			                 "\nauthor=Legacy" +
			                 "\nmaintainer=Legacy" +
			                 "\nsentence=Legacy " + folder.Name + " Library code" +
			                 "\nparagraph=" +
			                 "\ncategory=Uncategorized" +
			                 "\nurl=" +
			                 "\narchitectures=*";
			// Carriage returns are stripped before splitting on '\n', so no line keeps a trailing
			// '\r'.
			return properties.Replace("\r", "").Split('\n');
		}


		private static SketchLibrary createLibrary(DirectoryInfo libFolder)
		{
			var properties = new MCUPreferencesMap();

			SketchLibrary lib = null;
			lib = new SketchLibrary();
			lib.folder = libFolder;
			lib.name = libFolder.Name;
			lib.caption = lib.NameWithSpaces;


			var srcFolder = new DirectoryInfo(libFolder.FullName + "\\src");
			// Root headers take precedence: a folder with .h files both at the root and in src is
			// treated as pre-1.5 and its root is used as the source folder.
			if (libFolder.GetFiles("*.h").Length > 0)
			{
				lib.srcFolder = libFolder;
				lib.pre15Lib = true;
			}
			else if (srcFolder.Exists && srcFolder.GetFiles("*.h").Length > 0)
			{
				lib.srcFolder = srcFolder;
				lib.archFolder = new DirectoryInfo(libFolder + "\\arch");
				lib.pre15Lib = false;
			}
			else
			{
				// Callers must expect null for a folder with no headers at its root or in src.
				return null; //not a valid library
			}

			// This "*" default stays only until the properties supply entries.
			lib.architectures = new List<string>(new[] {"*"}); // assume no architecture -> all

			var libProperties = new FileInfo(libFolder.FullName + "\\library.properties");
			if (!libProperties.Exists)
			{
				lib.setLegacy(true);
				lib.PopulateLibProperties(lib.makeDefaultLibPropertiesString());
			}
			else
			{
				lib.PopulateLibProperties(libProperties);
			}

			return lib;
		}

		internal void PopulateLibProperties(string val)
		{
			string[] s = val.Replace("\r", "").Split('\n');
			PopulateLibProperties(s);
		}

		internal void PopulateLibProperties(string[] val)
		{
			var properties = new MCUPreferencesMap();
			properties.load(val);
			PopulateLibProperties(properties);
		}

		internal void PopulateLibProperties(FileInfo val)
		{
			var properties = new MCUPreferencesMap();
			properties.load(val);
			PopulateLibProperties(properties);
		}
		internal void PopulateLibProperties(MCUPreferencesMap properties)
		{
			var library = this;
			var architectures = new List<string>();
			// Each comma-separated value is trimmed, so "avr, sam" becomes ["avr", "sam"].
			foreach (var a in properties.get("architectures").Split(','))
				architectures.Add(a.Trim());

			var coreDependencies = new List<string>();
			foreach (var d in properties.get("core-dependencies").Split(','))
				coreDependencies.Add(d.Trim());

			// Empty dependency entries are dropped, so "A, ,B" gives ["A", "B"].
			var dependencies = new List<string>();
			foreach (var d in properties.get("dependencies").Split(','))
			{
				var s = d.Trim();
				if (!string.IsNullOrEmpty(s))
				{
					dependencies.Add(s);
				}
			}

			// The caption comes from the "name" property, so it can differ from name, which stays
			// the folder name.
			library.caption = properties.get("name").Trim();
			library.author = properties.get("author").Trim();
			library.email = properties.get("email").Trim();
			library.sentence = properties.get("sentence").Trim();
			library.paragraph = properties.get("paragraph").Trim();
			library.maintainer = properties.get("maintainer").Trim();
			library.website = properties.get("website").Trim();
			library.url = properties.get("url").Trim();
			library.category = properties.get("category").Trim();
			if (architectures.Count > 0)
				library.architectures = architectures;
			library.coreDependencies = coreDependencies;
			library.dependencies = dependencies;
			library.version = properties.get("version").Trim();
		}

		/**
		 * Returns all source folders of this library relevant for the specified architecture.
		 */
		public List<DirectoryInfo> getSrcFolders(String reqArch)
		{
			// For an unsupported architecture the result is null rather than an empty list.
			if (!supportsArchitecture(reqArch))
			{
				return null;
			}
			var srcFolders = new List<DirectoryInfo>();
			srcFolders.Add(srcFolder);
			// Either the requested architecture's subfolder or arch\default is added, never both;
			// with arch\avr present, "avr" gives [src, arch\avr].
			if (archFolder != null)
			{
				var archDir = new DirectoryInfo(archFolder + "\\" + reqArch);
				if (archDir.Exists)
				{
					srcFolders.Add(archDir);
				}
				else
				{
					var defArchDir = new DirectoryInfo(archFolder + "\\default");
					if (defArchDir.Exists) srcFolders.Add(defArchDir);
				}
			}
			return srcFolders;
		}

		/**
		 * Returns a list of all header files of this library, which are supposed to be #imported into the sketch code.
		 */
		public List<string> getHeaderFileImports(String reqArch)
		{
			var h = new List<string>();
			var folders = getSrcFolders(reqArch);
			// Even an unsupported architecture still lists the headers in the main source folder.
			if (folders == null)
			{
				folders = new List<DirectoryInfo>();
				folders.Add(srcFolder);
			}
			// I/O errors are swallowed, so a missing folder returns only the names collected
			// before it.
			try
			{
				foreach (var folder in folders)
				{
					foreach (var fh in folder.GetFiles("*.h"))
					{
						h.Add(fh.Name);
					}
					// Only bare file names are returned, for both .h and .hh, and a name found in
					// two folders appears twice.
					foreach (var fh in folder.GetFiles("*.hh"))
					{
						h.Add(fh.Name);
					}
				}
			}
			catch
			{
			}
			return h;
		}

		public override bool supportsArchitecture(String reqArch)
		{
			// An empty list means any architecture; otherwise matching ignores case and "*"
			// matches everything, so ["AVR"] accepts "avr".
			if (architectures.Count == 0) return true;
			foreach (var a in architectures)
				if (reqArch.ToLower() == a.Trim().ToLower() || a.Trim().ToLower() == "*") return true;
      return false;
		}

		public DirectoryInfo getSrcFolder()
		{
			return srcFolder;
		}

		public string getCaption()
		{
			// A missing caption falls back to name and is stored.
			if (caption == null) caption = name;

			return caption;
		}

		public string getName()
		{
			return name;
		}

		public string getPhysicalName()
		{
			// Underscores are removed, so "My_Lib" becomes "MyLib".
			return name.Replace("_", "");
		}

		public String KeyName
		{
			get { return name.ToLower(); }
		}

		public bool isPre15Lib()
		{
			return pre15Lib;
		}

		public DirectoryInfo getFolder()
		{
			return folder;
		}

		public virtual List<string> getArchitectures()
		{
			return architectures;
		}

		public virtual string getAuthor()
		{
			// These getters replace a null field with a default and store it.
			if (author == null) author = "Unknown.";
			return author;
		}

		public List<string> getCoreDependencies()
		{
			return coreDependencies;
		}

		public virtual List<string> getDependencies()
		{
			return dependencies;
		}

		public virtual string getEmail()
		{
			if (email == null) email = "";
			return email;
		}

		public virtual string getParagraph()
		{
			if (paragraph == null) paragraph = "";
			return paragraph;
		}

		public virtual string getSentence()
		{
			if (sentence == null) sentence = "";
			return sentence;
		}



		public virtual string getVersion()
		{
			if (version == null) version = "0.0";
			return version;
		}

		public override string ToString()
		{
			var str = "Library:";
			str += " (name=" + name + ")";
			str += " (architectures=" + architectures + ")";
			str += " (author=" + author + ")";
			str += " (core-dependencies=" + coreDependencies + ")";
			str += " (dependencies=" + dependencies + ")";
			str += " (email=" + email + ")";
			str += " (paragraph=" + paragraph + ")";
			str += " (sentence=" + sentence + ")";
			str += " (url=" + url + ")";
			str += " (version=" + version + ")";
			return str;
		}

		private static readonly List<string> MANDATORY_PROPERTIES = new List<string>(new[] {"architectures"});
		private static readonly List<string> OPTIONAL_FOLDERS = new List<string>(new[] {"arch", "examples", "extras", "src", "utility"});
		private static readonly List<string> OPTIONAL_FILES = new List<string>(new[] {"keywords.txt", "library.properties"});
		private static readonly List<string> CATEGORIES = new List<string>(new[] {"Display", "Communication", "Signal Input/Output", "Sensors", "Device Control", "Timing", "Data Storage", "Data Processing", "Other", "Uncategorized"});
	}
}
