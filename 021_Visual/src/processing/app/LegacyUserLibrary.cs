/*
 * Describes a library folder handled as legacy: create marks it installed and legacy, supports
 * every architecture, and fills its metadata from generated defaults. The overrides then return
 * fixed values, such as author "Legacy", version "0.0" and empty text, whatever the fields hold.
 */
using System.Collections.Generic;
using System.IO;

namespace processing.app
{
	// if a folder does not have a library.properties, it is a legacy libraryor user library.
	public class LegacyUserLibrary : SketchLibrary

	{
		new public static LegacyUserLibrary create(DirectoryInfo libFolder)
		{
			var lib = new LegacyUserLibrary();
			lib.setInstalledFolder(libFolder);
			lib.setInstalled(true);
			lib.setLegacy(true);
			lib.name = libFolder.Name;
			lib.caption = libFolder.Name;
			lib.name = libFolder.Name;
			lib.folder = libFolder;
			lib.architectures = new List<string>(new[] {"*"}); // assume no architecture -> all

			//User Library, does not have a src (which is ok)
			var usrFolder = new DirectoryInfo(libFolder + "\\src");
			if (usrFolder.Exists == false)
			{
				lib.srcFolder = libFolder;
				lib.pre15Lib = true;
			}
			else
			{
				lib.srcFolder = usrFolder;
				lib.archFolder = new DirectoryInfo(libFolder + "\\arch");
				lib.pre15Lib = false;
			}

			// The defaults set the caption, version and other fields, but the getters below still
			// answer with their own constants.
			lib.PopulateLibProperties(lib.makeDefaultLibPropertiesString());
			return lib;
		}

		//override defaults
		public override List<string> getArchitectures()
		{
			return new List<string>(new[] {"*"});
		}

		public override string getAuthor()
		{
			return "Legacy";
		}

		public override string getParagraph()
		{
			return "";
		}

		public override string getSentence()
		{
			return "";
		}

		public override string getWebsite()
		{
			return "";
		}

		public override string getCategory()
		{
			return "Uncategorized";
		}

		public override string getLicense()
		{
			return "";
		}

		public override string getVersion()
		{
			return "0.0";
		}

		public override string getMaintainer()
		{
			return "Legacy";
		}


		public override string getChecksum()
		{
			return "";
		}

		public override long getSize()
		{
			return 0;
		}

		public override string getUrl()
		{
			return "";
		}

		public override List<cc.arduino.contributions.libraries.ContributedLibraryReference> getRequires()
		{
			return null;
		}

		public override string toString()
		{
			return "LegacyLibrary:" + name + "\n";
		}
	}
}
