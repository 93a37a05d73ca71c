using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using Visual.Micro.Utils;
using Visual.Micro.Xml;

namespace Visual.Micro.FileUtils
{
	public class FileUtils
	{
		//FILE SYSTEM STATE CHECKING USED TO AVOID COMPILATION REDUNDANCIES
		//PREBUILD ONLY COMPARES TO LAST WRITE TIME OF EXISTING .OBJ IN THE OUTPUT FOLDER
		//for people who find lag locating .obj files after adding all those extra libraries
		internal static List<FileInfo> foundExistingObjectFiles;

		private static void CompilerFileListFolderScanBegin()
		{
			//INITIALIZES A VARIABLE THAT HANDLES RECURSIVE CHECK FOR EXISTING .obj

			foundExistingObjectFiles = new List<FileInfo>();

		}

		internal static XmlDocument GetCompilerCacheFileList(DirectoryInfo dinfo, bool recursive, ref bool checkForObjectFiles, string outputPath)
		{

			// Clears the found object files so results from an earlier scan are not carried over.
			CompilerFileListFolderScanBegin();

			return GetCompilerCacheFileList(dinfo, recursive, ref checkForObjectFiles, outputPath, "");


		}

		//this builds an XML list of the files that represents the state of the target files.
		//we can use this to check if any files have been added, moved, copied, written to (including timestamp changes)
		//since the last time we built.

		private static XmlDocument GetCompilerCacheFileList(DirectoryInfo dinfo, bool recursive, ref bool checkForObjectFiles, String outputPath, string contextExtraParamsText)
		{

			XmlDocument xRet = new XmlDocument();
			XmlNode xMainRoot = xRet.CreateElement("FileList");
			XmlAttribute xSet = xRet.CreateAttribute("VM_COMPILER_VER");
			xSet.InnerText = "2";
			xRet.AppendChild(xMainRoot);

			AddFilesOfFolder(xMainRoot, dinfo, recursive, ref checkForObjectFiles, outputPath);


			return xRet;
		}

		//I made this internal so that a dll could call it.

		//note it only really adds extra info about .C .CPP in the output folder
		internal static void AddFilesOfFolder(XmlNode xAddTo, DirectoryInfo dinfo, bool recursive, ref bool checkForObjectFiles, String outputPath)
		{
			DirectoryInfo outputFolderinfo = new DirectoryInfo(outputPath);
			// If the output folder is absent, no object-file checks run and the flag is left
			// unchanged.
			bool testOutputObjectFiles = outputFolderinfo.Exists;

			//find system file state
			SearchOption headingToInner;

			if (recursive)
				headingToInner = SearchOption.AllDirectories;
			else
				headingToInner = SearchOption.TopDirectoryOnly;


			foreach (FileInfo finfo in dinfo.GetFiles("*.*", headingToInner))
			{
				//We are actually building a file system time line to compare


				XmlNode xRoot = xAddTo.OwnerDocument.CreateElement("FileInfo");
				xAddTo.AppendChild(xRoot);


				XmlHelper.SetAttribute(xRoot, XmlFileInfoPropertyNames.FileName, finfo.Name);
				XmlHelper.SetAttribute(xRoot, XmlFileInfoPropertyNames.FileExt, finfo.Extension);
				XmlHelper.SetAttribute(xRoot, XmlFileInfoPropertyNames.FileFullName, finfo.FullName);
				XmlHelper.SetAttribute(xRoot, XmlFileInfoPropertyNames.FileLastWriteTimeUtc, finfo.LastWriteTimeUtc.ToString());

				// Also stores the time as file-time ticks, an exact integer that does not depend
				// on date formatting.
				XmlHelper.SetAttribute(xRoot, XmlFileInfoPropertyNames.FileLastWriteFileTimeUtc, finfo.LastWriteTimeUtc.ToFileTimeUtc().ToString());



				//CRITERIA FOR OUTPUT .O FILE CHECKING

				try
				{
					//we are specifically attempting to do an optimization around *.O files.


					//A: There must be an existing output hidden object folder (already compiled most of the time)
					//B: C or CPP ext
					//C: not a hidden file starting with a dot


					if (testOutputObjectFiles) //A
					{

						// Names starting with a dot are skipped. ".c" and ".cpp" match in any
						// case, but ".S" matches only in upper case.
						if (finfo.Name.IndexOf(".") != 0 && ((finfo.Extension.ToLower() == ".c" || finfo.Extension.ToLower() == ".cpp") || finfo.Extension == ".S")) //B//C
						{

							//NEED TO CALCULATE THE RELATIVE PATH FROM THE NEW PERSPECTIVE OF THE 
							//OUTPUT FOLDER SUBSTITUTING FOR THE SKETCH FOLDER

							string strTemp = finfo.FullName.Replace(dinfo.FullName, "");


							// The source's path relative to the scanned folder is re-rooted under
							// the output folder and ".o" is appended, so "out" + "\sub\a.cpp"
							// gives "out\sub\a.cpp.o".
							FileInfo foundExistingObjectFile = new FileInfo(outputFolderinfo.FullName + strTemp + ".o");

							if (!foundExistingObjectFile.Exists)
							{
								//LETS TEST FOR A SKETCH BUILD INTERNAL FOLDER WITH NO PATH
								foundExistingObjectFile = new FileInfo(finfo.FullName.Replace(finfo.DirectoryName, outputFolderinfo.FullName) + ".o");

							}

							if (!foundExistingObjectFile.Exists)
							{
								// Any one missing object file clears the flag for the whole scan.
								// Nothing here sets it back to true, so the caller's starting
								// value must be true.
								checkForObjectFiles = false;
							}
							else
							{
								foundExistingObjectFiles.Add(foundExistingObjectFile);
							}

						}
					}
				}
				catch (Exception)
				{
					//not important at all, just a failed optimization where it wont check *.o files.
				}

			}
		}

		//just makes it a whole lot easier to set up a structure
		internal struct XmlFileInfoPropertyNames
		{
			internal static string FileName = "FileName";
			internal static string FileExt = "FileExt";
			internal static string FileFullName = "FileFullName";
			internal static string FileLastWriteTimeUtc = "FileLastWriteTimeUtc";
			internal static string FileLastWriteFileTimeUtc = "FileLastWriteFileTimeUtc";
		}
	}
}
namespace Visual.Micro.TorneZaAPI
{
	public class MapWithSubkeys
	{
		//When the keys have 1 level, use only this map

		private Dictionary<String, String> values;

		//If the keys have 2 levels, use also this map.
		//It maps the first key to a new MapWithSubKeys object.
		//E.g. key1.key2: [key: key1, value: new MapWithSubKeys [key: key2, value: value]]
		private Dictionary<String, MapWithSubkeys> maps;

		public static MapWithSubkeys createFrom(MCUPreferencesMap input)
		{
			if (input == null) return null;
			MapWithSubkeys output = new MapWithSubkeys();

			foreach (String key in input.Keys)
			{
				// Splits on both backslash and dot characters.
				String[] keys = key.Split("\\.".ToCharArray());

				String value = input[key];

				// Keys with more than three parts are not stored.
				if (keys.Length == 1)
				{
					output.put(keys[0], value);
				}
				else if (keys.Length == 2)
				{
					output.get(keys[0]).put(keys[1], value);
				}
				else if (keys.Length == 3) // ,menu,sel
				{
					// get creates the intermediate maps, so a key like "a.menu.b" nests two levels
					// deep.
					output.get(keys[0]).get(keys[1]).put(keys[2], value);
				}
				else if (keys.Length > 3)
				{
					// Do Nothing
					continue;
				}
			}

			return output;
		}

		public MapWithSubkeys()
		{
			values = new Dictionary<string, string>();
			maps = new Dictionary<String, MapWithSubkeys>();
		}

		/**
		 * @return all the keys in both maps, i.e. values and maps
		 */
		public List<String> getKeys()
		{
			return values.Keys.ToList();
		}

		/**
		 * @return the values map
		 */
		public Dictionary<String, String> getValues()
		{
			return values;
		}

		/**
		 * @return the value of the key
		 */
		public String getValueOf(String key)
		{
			// Throws KeyNotFoundException when the key is absent.
			return values[key];
		}

		/**
		 * @param key
		 * @return the map corresponding to the key
		 */
		public MapWithSubkeys get(String key)
		{
			if (!maps.ContainsKey(key))
			{
				maps.Add(key, new MapWithSubkeys());
			}

			//deal with stubs
			if (!values.ContainsKey(key))
			{
				// Adds a null value for the key, so nested keys also show up in getKeys.
				put(key, null);
			}

			return maps[key];
		}

		/**
		 * Store single value of a key
		 *
		 * @param key
		 * @param value
		 */
		public void put(String key, String value)
		{
			values[key] = value;
		}
	}
}
