/*
 * Holds string key/value settings that can be parsed from "key=value" lines or XML attributes.
 * Loading rewrites some build-path patterns, and any ".windows"-suffixed value is copied onto its
 * base key. The map also offers typed getters, setters that track changes, and prefix-based
 * slicing into sub-maps. The put-family setters raise isDirtyProperties, which
 * OriginalPropertiesEnsure uses to restore the first snapshot it took. The same document also
 * checks a known tool's install path and moves a directory tree, copying and deleting when source
 * and destination are on different roots.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.IO;
using System.Xml;
using System.Diagnostics;
using Visual.Micro.Utils;

namespace Visual.Micro.Utils
{
	/// <summary>
	/// Because the class inherits Dictionary&lt;string,string&gt;, indexer writes and base
	/// Add/Remove, including those in load, do not set isDirtyProperties; only the put-family
	/// methods do.
	/// </summary>
	public class MCUPreferencesMap:Dictionary<string, string>
	{
		/// <summary>
		/// Holds the actual list for each key whose string value is the marker written by
		/// putListAsString; getListAsString reads it back only while that marker is still stored.
		/// </summary>
		Dictionary<string, object> key_objects = new Dictionary<string, object>();
		/// <summary>
		/// Set true by the put-family methods whenever they add, change or remove an entry, and
		/// cleared by OriginalPropertiesEnsure.
		/// </summary>
		internal bool isDirtyProperties;
		/// <summary>
		/// Snapshot taken on the first OriginalPropertiesEnsure call and never refreshed
		/// afterwards.
		/// </summary>
		MCUPreferencesMap _OriginalProperties;
		/// <summary>
		/// Rebuilds all three debug-menu caches on every read, unlike CustomDebugMenuLoad, which
		/// stops once customDebugMenus is set. createSubTree("debug_menu") also picks up
		/// "ide.debug_menu." keys through its "ide." branch, so putAll mainly adds plain
		/// "debug_menu." entries; where both forms yield the same subkey, the legacy map's value is
		/// kept.
		/// </summary>
		public MCUPreferencesMapWithSubkeys CustomDebugMenus
        {
            get
            {
				debug_menus = createSubTree("ide.debug_menu");							
				MCUPreferencesMap legacy = createSubTree("debug_menu");
				debug_menus.putAll(legacy);
				if (debug_menus != null)
				{
					// Groups the subkeys by their text before the first dot, e.g. "mytool.name"
					// becomes debug_menuOptions["mytool"]["name"].
					debug_menuOptions = debug_menus.createFirstLevelMap();
				}
				customDebugMenus = MCUPreferencesMapWithSubkeys.createFrom(debug_menus);
				return customDebugMenus;
			}
        }
		/// <summary>
		/// Returns the cached debug_menus once it is built, so later changes to this map are not
		/// seen here until the CustomDebugMenus getter rebuilds the cache.
		/// </summary>
		public MCUPreferencesMap CustomBoardDebugOptions()
        {
			if (debug_menus!=null)
            {
				return debug_menus;
            }
			debug_menus = createSubTree("ide.debug_menu");
			MCUPreferencesMap legacy = createSubTree("debug_menu");
			debug_menus.putAll(legacy);
			return debug_menus;
		}

        /// <summary>
        /// Builds the debug-menu caches lazily, reusing debug_menus if CustomBoardDebugOptions
        /// already built it.
        /// </summary>
        public void CustomDebugMenuLoad()
        {
            if (customDebugMenus != null)
            {
				return; // satisfied.
            }

			if (debug_menus==null)
            {
				CustomBoardDebugOptions();
            }

			if (debug_menus != null)
			{
				debug_menuOptions = debug_menus.createFirstLevelMap();
			}
			customDebugMenus = MCUPreferencesMapWithSubkeys.createFrom(debug_menus);
		}
		MCUPreferencesMapWithSubkeys customDebugMenus;
		MCUPreferencesMap debug_menus;
		Dictionary<string, MCUPreferencesMap> debug_menuOptions;

		/// <summary>
		/// The first call only snapshots the current entries. A later call replaces the contents
		/// with that snapshot if a put-family method changed anything since. Changes made through
		/// the indexer leave the flag clear and are not undone.
		/// </summary>
		public void OriginalPropertiesEnsure()
        {
			if (_OriginalProperties==null)
            {
				_OriginalProperties = new MCUPreferencesMap(this);
            }
			else if (isDirtyProperties)
            {
				this.Clear();
				foreach(string key in _OriginalProperties.Keys)
                {
					this.Add(key, _OriginalProperties[key]);
                }
            }
			isDirtyProperties = false;

        }
		public MCUPreferencesMap(SortedList<string, string> table):base(table)
		{

		}
		/// <summary>
		/// Don't use this constructor to be able to branch many child trees
		/// </summary>
		/// <param name="table"></param>
		public MCUPreferencesMap(Dictionary<string, string> table):base(table)
		{

		}
		/// <summary>
		/// Copies only the string entries; key_objects, the dirty flag, the snapshot and the debug
		/// caches all start fresh.
		/// </summary>
		public MCUPreferencesMap(MCUPreferencesMap prefs) : base(prefs)
		{

		}
		public MCUPreferencesMap()
		{
		}
		/// <summary>
		/// Each attribute of the node becomes one entry, keyed by attribute name;
		/// XmlNode.Attributes is null for nodes that are not elements.
		/// </summary>
		public static MCUPreferencesMap FromXmlNode(XmlNode x)
		{
			MCUPreferencesMap props = new MCUPreferencesMap();
			x.Attributes.GetEnumerator();
			foreach (XmlAttribute xa in x.Attributes)
			{
				props.Add(xa.Name, xa.Value);
			}
			return props;
		}
		public void load(FileInfo fileInfo)
		{
			load(fileInfo, null);
		}

		/// <summary>
		/// Appended lines that exactly match a file line are skipped; the rest are parsed after the
		/// file lines, so their keys override the file's.
		/// </summary>
		public void load(FileInfo fileInfo, string[] linesToAppend)
		{
			string[] platformLines = System.IO.File.ReadAllLines(fileInfo.FullName);
			if (linesToAppend != null)
			{
				List<string> allLines = new List<string>(platformLines);
				foreach (string s in linesToAppend)
				{
					if (!allLines.Contains(s))
						allLines.Add(s);
				}
				platformLines = allLines.ToArray();
			}
			load(platformLines);
		}

		/// <summary>
		/// Gets the property looking at the '.windows' suffix first
		/// or without suffix otherwise
		/// </summary>
		/// <param name="pName"></param>
		/// <returns></returns>
		[DebuggerStepThrough()]
		public virtual string get(string pName)
		{
			// Prefers a non-empty ".windows" value and otherwise falls back to the plain key. For
			// example, {"a.windows":"", "a":"x"} gives "x". A missing key gives "".
			string val = "";
			if (ContainsKey(pName + ".windows"))
			{
				val = this[pName + ".windows"];
			}
			if (string.IsNullOrEmpty(val))
			{
				if (ContainsKey(pName))
				{
					val = this[pName];
				}
			}
			return val;
		}
        [DebuggerStepThrough()]
        public int getInt(string pName)
		{
			// Unlike getLong, this reads the exact key with no ".windows" lookup; a failed parse
			// leaves rValue at 0.
			int rValue = 0;
			if (ContainsKey(pName))
			{
				Int32.TryParse(this[pName], out rValue);
				// ok we fail return 0
			}
			return rValue;
		}

		public long getLong(string name)
		{
			long rValue;
			// Goes through get, so a ".windows" value wins; a missing or unparsable value yields
			// 0.
			long.TryParse(this.get(name), out rValue);			
			return rValue;
		}

		public bool getBool(string name)
		{
			// Case-insensitive match on "true", "1", "yes" or "on"; a missing key reads as "" and
			// gives false.
			string v = this.get(name).ToLower();
			return (v == "true" || v == "1" || v == "yes" || v == "on");
		}
		
		[DebuggerStepThrough()]
		public List<string> getListAsString(string pName)
		{
			// Returns the stored list only while the key still holds the marker string; if put has
			// since overwritten the value, null is returned even though key_objects may still hold
			// a list.
			if (this.ContainsKey(pName) && this[pName].StartsWith("!!@!!List<String>"))
			{
				return (List<string>)key_objects[pName];
			}
			return null;
		}

		[DebuggerStepThrough()]
		public uint getUInt(string pName)
		{
			uint rValue = 0;
			if (ContainsKey(pName))
			{
				uint.TryParse(this[pName], out rValue);
				// ok we fail return 0
			}
			return rValue;
		}

		[DebuggerStepThrough()]
		public string getOrExcept(string pName)
		{
			if (ContainsKey(pName))
			{
				return this[pName];
			}
			else
			{
				// Fails with a plain Exception naming the missing key rather than returning "".
				throw new Exception("MCUPreference property not found: " + pName);
			}
		}

		/// <summary>
		/// Static flags shared by every map; UseBuildFolderRootDirs chooses which set of path
		/// rewrites load applies.
		/// </summary>
		public static bool MapIsValid = true;
		public static bool UseBuildFolderRootDirs;
		public MCUPreferencesMap getMap()
		{
			return new MCUPreferencesMap();
		}

		public string getMergeAndToString(string pName)
		{
			return getMergeAndToString(pName, false);
		}
		/// <summary>
		/// A missing or empty value is returned unchanged. Otherwise the pieces from
		/// CompilerStringReplacer.formatAndSplit, given this map, are joined with single spaces.
		/// Any exception falls back to the raw value from get.
		/// </summary>
		public string getMergeAndToString(string pName,bool useShortNames=false)
		{
			try
			{
				string itemVal = this.get(pName);
				if (string.IsNullOrEmpty(itemVal))
				{
					return itemVal;
				}

				return string.Join(" ", CompilerStringReplacer.formatAndSplit(itemVal, this, true, false, useShortNames));
			}
			catch
			{
				return this.get(pName); ///Added to  try forced failsafe
			}
		}

		[DebuggerStepThrough()]
		public string[] getMergeAndEmpty(string pName)
		{
			// Passes the raw value from get, together with this map, to
			// CompilerStringReplacer.formatAndSplit; the overloads differ only in the options they
			// forward.
			return CompilerStringReplacer.formatAndSplit(this.get(pName), this, true, false);
		}
		[DebuggerStepThrough()]
		public string[] getMergeAndEmpty(string pName, bool bDoubleQuotedArgs)
		{
			return CompilerStringReplacer.formatAndSplit(this.get(pName), this, true, bDoubleQuotedArgs: bDoubleQuotedArgs);
		}

		[DebuggerStepThrough()]
		public string[] getMergeAndEmpty(string pName, bool bDoubleQuotedArgs, bool clearUnused)
		{
			return CompilerStringReplacer.formatAndSplit(this.get(pName), this, true, bDoubleQuotedArgs, clearUnused: clearUnused);
		}

		public override string ToString()
		{
			return ToString(false);
		}

		/// <summary>
		/// Writes one "key=value" line per entry; keys containing ".vmresolved" anywhere are left
		/// out unless all is true.
		/// </summary>
		public string ToString(bool all) {
			StringWriter sw = new StringWriter();
			foreach (string key in this.Keys)
			{
				if (all || key.IndexOf(".vmresolved") == -1)
					sw.WriteLine(key + "=" + this[key]);
			}
			return sw.ToString();
		}
		/// <summary>
		/// A non-null list stores the marker string through put and keeps the list in key_objects.
		/// Null drops the stored list, and put with "" removes the key.
		/// </summary>
		public void putListAsString(string pName, List<string> value)
		{
			if (key_objects.ContainsKey(pName))
			{
				key_objects.Remove(pName);
			}
			if (value != null)
			{
				put(pName, "!!@!!List<String>");
				key_objects.Add(pName, value);
			}
			else
			{
				put(pName, "");
			}
		}

		public  void put(string pName, float value) {put(pName, value.ToString());}
		public void put(string pName, decimal value) { put(pName, value.ToString()); }
		public void put(string pName, double value) { put(pName, value.ToString()); }
		public void put(string pName, long value) { put(pName, value.ToString()); }
		public void put(string pName, int value) { put(pName, value.ToString()); }
		public void put(string pName, string value) {put(pName, value,false);}
		/// <summary>
		/// An empty value without forceIfEmpty deletes the key, marking the map dirty only if the
		/// key existed; any other value goes through putAlsoIfEmpty.
		/// </summary>
		public  void put(string pName, string value, bool forceIfEmpty) {
			if ((value == "") && !forceIfEmpty)
			{
				if (this.ContainsKey(pName))
                {
					isDirtyProperties = true;
					this.Remove(pName);
                }
			}
			else {
				putAlsoIfEmpty(pName, value);
            }
        }
		/// <summary>
		/// An empty name throws. The dirty flag is raised only when a key is added or its value
		/// actually changes.
		/// </summary>
		public void putAlsoIfEmpty(string pName, string value)
		{
			if (pName == "")
				throw new ArgumentNullException("MCUPreferenceMap: Param name is empty");
			if (ContainsKey(pName))
			{
				if (this[pName] != value)
				{
					isDirtyProperties = true;
					this[pName] = value;
				}
			}
			else
			{
				isDirtyProperties = true;
				this.Add(pName, value);
			}
		}


		public void putAllWhereNotExists(SortedList<string, string> collection)
        {
			putAllWhereNotExists(collection, "");
        }

		/// <summary>
		/// Adds only keys that are absent, so existing values always win. An empty prefix accepts
		/// every key; otherwise the key must start with the prefix. For example, prefix "tools."
		/// adds "tools.x.path" only if it is missing.
		/// </summary>
		public void putAllWhereNotExists(SortedList<string, string> collection,string prefix)
        {
			if (collection == null)
				throw new ArgumentNullException("Collection is null");
			foreach (KeyValuePair<string, string> pair in collection)
			{
				if (string.IsNullOrEmpty(prefix) || pair.Key.IndexOf(prefix) == 0)
				{

					if (!this.ContainsKey(pair.Key))
					{
						isDirtyProperties = true;
						this.Add(pair.Key, pair.Value);
					}
				}
			}

		}

		public void putAllWhereNotExists(Dictionary<string, string> collection)
		{
			putAllWhereNotExists(collection, "");
		}
		public void putAllWhereNotExists(Dictionary<string, string> collection,string prefix)
		{
			if (collection == null)
				throw new ArgumentNullException("Collection is null");
			foreach (KeyValuePair<string, string> pair in collection)
			{
				if (string.IsNullOrEmpty(prefix) || pair.Key.IndexOf(prefix) == 0)
				{

					if (!this.ContainsKey(pair.Key))
					{
						isDirtyProperties = true;
						this.Add(pair.Key, pair.Value);
					}
				}
			}
		}

		/// <summary>
		/// Adds new keys and overwrites differing values; equal values leave the dirty flag
		/// untouched.
		/// </summary>
		public void putAll(Dictionary<string, string> collection)
        {
			if (collection == null)
				throw new ArgumentNullException("Collection is null");
			foreach(KeyValuePair<string, string> pair in collection)
            {

                if (!this.ContainsKey(pair.Key))
				{
					isDirtyProperties = true;
					this.Add(pair.Key, pair.Value);
				}
				else if (this[pair.Key] != pair.Value)
				{
					isDirtyProperties = true;
					this[pair.Key] = pair.Value;
				}
			}
        }


		/// <summary>
		/// Does not modify this map: returns a new map of the entries whose keys do not start with
		/// the prefix, compared case-insensitively. Because it copies through put, entries with ""
		/// values are dropped.
		/// </summary>
		public MCUPreferencesMap RemoveAllStartingWith(string startsWith)
		{
			startsWith = startsWith.ToLower();
			MCUPreferencesMap rval = new MCUPreferencesMap();
			foreach (KeyValuePair<string,string> pair in this)
			{
				if (!pair.Key.ToLower().StartsWith(startsWith))
				{
					rval.put(pair.Key, pair.Value);
				}
			}
			return rval;
		}

		/// <summary>
		/// Skips empty lines and lines starting with '#'. Each remaining line is split at its first
		/// '=' and both sides are trimmed, so "a = b=c" stores "b=c" under "a". Lines without '='
		/// are ignored, and a later line overwrites an earlier one with the same key.
		/// </summary>
		public void load(string[] lines)
		{
			foreach (string s in lines)
			{
				if (s.Length == 0)
					continue;
				if (s.IndexOf('#') == 0)
					continue;
				string t = s;
				// Collapses the "sketch" subfolder into the build root for both slash styles.
				if (t.Contains("{build.path}/sketch"))
				{
					t = t.Replace("{build.path}/sketch", "{build.path}");
				}
				if (t.Contains("{build.path}\\sketch"))
				{
					t = t.Replace("{build.path}\\sketch", "{build.path}");
				}

				// Without UseBuildFolderRootDirs, core/ and libraries/ outputs go straight into
				// the build root; with it, the syscalls objects are moved under core/. Only
				// forward-slash forms are rewritten here.
				if (!UseBuildFolderRootDirs)
				{
					if (t.Contains("{build.path}/core/"))
					{
						t = t.Replace("{build.path}/core/", "{build.path}/");
					}
					if (t.Contains("{build.path}/libraries/"))
					{
						t = t.Replace("{build.path}/libraries/", "{build.path}/");
					}
				}
				else
				{
					if (t.Contains("{build.path}/syscalls_sam3.c.o"))
					{
						t = t.Replace("{build.path}/syscalls_sam3.c.o", "{build.path}/core/syscalls_sam3.c.o");
					}
					if (t.Contains("{build.path}/syscalls.c.o"))
					{
						t = t.Replace("{build.path}/syscalls.c.o", "{build.path}/core/syscalls.c.o");
					}
				}
				// These rewrites run in both modes and send every archive form to
				// {build.path}/{archive_file}.
				if (t.Contains("{build.path}/core/{archive_file}"))
				{
					t = t.Replace("{build.path}/core/{archive_file}", "{build.path}/{archive_file}");
				}
				if (t.Contains("{build.path}\\core\\{archive_file}"))
				{
					t = t.Replace("{build.path}\\core\\{archive_file}", "{build.path}\\{archive_file}");
				}
				if (t.Contains("{build.path}/arduino.ar"))
				{
					t = t.Replace("{build.path}/arduino.ar", "{build.path}/{archive_file}");
				}
				if (t.Contains("{build.path}/core/core.a"))
				{
					t = t.Replace("{build.path}/core/core.a", "{build.path}/{archive_file}");
				}
				if (t.Contains("{build.path}/core/libmaple/syscalls.c.o"))
				{
					t = t.Replace("{build.path}/core/libmaple/syscalls.c.o", "{build.path}/libmaple/syscalls.c.o");
				}
			
				
				int i = t.IndexOf('=');
				if (i != -1)
				{
					string key = t.Substring(0, i);
					string val = t.Substring(i + 1);
					this[key.Trim()] = val.Trim();
				}
			}

			// Keys are copied into a list first because assigning through the indexer while
			// enumerating the dictionary itself would make the enumeration throw. Every key ending
			// in ".windows", including ones loaded earlier, overwrites its base key's value.
			List<string> keyList = new List<string>(this.Keys);
			foreach (string key in keyList)
			{
				bool windowsHack = false;
				if (key.EndsWith(".windows"))
				{
					windowsHack = true;
				}
				if (windowsHack)
				{
					int suffixLength = ".windows".Length;
					string keyWithoutSuffix = key.Substring(0, key.Length - suffixLength);
					this[keyWithoutSuffix] = this[key];
				}
			}
			// end of hack
		}

		/// <summary>
		/// Returns a dictionary of dictionaries
		/// </summary>
		/// <returns></returns>
		public Dictionary<string, MCUPreferencesMap> createFirstLevelMap()
		{
			// Keys without a dot are skipped; the rest are split at the first dot. For example,
			// "uno.build.mcu"="m" becomes rMap["uno"]["build.mcu"]="m".
			Dictionary<string, MCUPreferencesMap> rMap = new Dictionary<string, MCUPreferencesMap>();
			foreach (string key in this.Keys)
			{
				int j = key.IndexOf('.');
				if (j != -1)
				{
					string parent = key.Substring(0, j);
					string subkey = key.Substring(j + 1);
					if (!rMap.ContainsKey(parent))
					{
						rMap[parent] = new MCUPreferencesMap();
					}
					rMap[parent][subkey] = this[key];
				}
			}
			return rMap;
		}


		/// <summary>
		/// Returns a dictionary of dictionaries
		/// </summary>
		/// <returns></returns>
		public Dictionary<string, MCUPreferencesMap> createFirstLevelUniqueBoardIdMap(string boardIdPrefix)
		{
			// Works like createFirstLevelMap but puts boardIdPrefix before each parent, e.g.
			// prefix "p:" turns parent "uno" into "p:uno".
			Dictionary<string, MCUPreferencesMap> rMap = new Dictionary<string, MCUPreferencesMap>();
			foreach (string key in this.Keys)
			{
				int j = key.IndexOf('.');
				if (j != -1)
				{
					string parent = boardIdPrefix + key.Substring(0, j);
					string subkey = key.Substring(j + 1);
					if (!rMap.ContainsKey(parent))
					{
						rMap[parent] = new MCUPreferencesMap();
					}
					rMap[parent][subkey] = this[key];
				}
			}
			return rMap;
		}

		/// <summary>
		/// Removes all parameters with subkeys, leaving the single-level params
		/// </summary>
		/// <returns></returns>
		public MCUPreferencesMap GetSingleLevelMap()
		{
			// Keeps only dotless keys, copied through put, so entries with "" values are dropped.
			MCUPreferencesMap rMap = new MCUPreferencesMap();
			foreach (var pair in this)
			{
				string key = pair.Key;
				string val = pair.Value;
				int j = key.IndexOf('.');
				int rightmostDot = key.LastIndexOf('.');// might end in ".windows", etc.
				if (j==-1)
				{
					rMap.put(key, val);
				}
			}
			return rMap;
		}
		/// <summary>
		/// Removes the parent prefix and match the children into a new map 
		/// </summary>
		/// <param name="parent"></param>
		/// <returns></returns>
		public MCUPreferencesMap createSubTree(string parent)
		{
			// Strips "parent." or "ide.parent." from matching keys. For example, parent "hacks"
			// maps both "hacks.profile" and "ide.hacks.profile" to "profile", and if both are
			// present, the one enumerated later wins.
			MCUPreferencesMap rMap = new MCUPreferencesMap();
			parent = parent + ".";
			foreach (string key in this.Keys)
			{
				if (key.StartsWith(parent))
				{
					int l = parent.Length;
					rMap[key.Substring(l)] = this[key];
				}
				else if (key.StartsWith("ide." + parent)) // legacy ide.hacks.profile syntax and new hacks.profile...
				{
					int l = ("ide." + parent).Length;
					rMap[key.Substring(l)] = this[key];
				}
			}
			return rMap;
		}

		public string DeleteUnexpandedPropsFromString(string str)
		{
			// Returns its input unchanged.
			return str;
		}

	}
}

namespace Visual.Micro.McuUtils.MicroZip{
	class MicroZipCreator{
		public void CreateZip(string sName){

		}
	}
}

namespace Visual.Micro.McuUtils.MicroToolKnownHelper
{
	using Visual.Micro.Utils;
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using Visual.Micro.TorneZaAPI.debug;

	public class MicroToolValidators
	{
		static string[] knownToolNames = new string[]{ "vm_web_debugger" };

		/// <summary>
		/// First narrows a recipe or tool name to a known tool when that name appears bounded by
		/// '.' or '_', e.g. "x.vm_web_debugger.y" becomes "vm_web_debugger". Names that match no
		/// known tool return true without a check. A known tool has its
		/// "{runtime.tools.&lt;name&gt;.path}" placeholder passed to ToolInstallerValidatePath; any
		/// exception there gives false, and the resolved path is discarded.
		/// </summary>
		public static bool ValidateKnownTool(string toolNameOrRecipeClass,IdeMessageConsumer oStatusApp, MCUPreferencesMap boardPreferences)
		{
			string prefsToolName = toolNameOrRecipeClass;
			// fix the name if it contains the matching tool otherwise return string.
			foreach(string knwonTool in knownToolNames)
            {
				if (prefsToolName.Contains("." + knwonTool + ".") ||
					prefsToolName.Contains("." + knwonTool + "_") ||
					prefsToolName.Contains("_" + knwonTool + "_") ||
					prefsToolName.Contains("_" + knwonTool + "."))
				{
					prefsToolName = knwonTool;
					break;
                }
				
            }

			if (!knownToolNames.Contains(prefsToolName))
				return true;
			try
            {
				string toolPath = "{runtime.tools."+prefsToolName+".path}";
				toolPath = MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(oStatusApp, toolPath, boardPreferences, boardPreferences, true);
				return true;
			}
			catch
            {
				return false;
            }
		}

        /// <summary>
        /// Runs the same check as ValidateKnownTool, fixed to the vm_web_debugger placeholder.
        /// </summary>
        public  bool ValidateWebDebugger(IdeMessageConsumer oStatusApp, MCUPreferencesMap boardPreferences)
		{
			try
			{
				string toolPath = "{runtime.tools.vm_web_debugger.path}";
				toolPath = MicroToolHelper.MicroToolInstallHelper.ToolInstallerValidatePath(oStatusApp, toolPath, boardPreferences, boardPreferences, true);
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

	}


}

namespace Visual.Micro.McuUtils.MicroIO{
	using System;
	using System.Collections.Generic;
	using System.IO;

	public class DirectoryHelper
	{
		/// <summary>
		/// Requires non-blank paths, an existing source and a destination that does not exist yet,
		/// and creates the destination's parent if it is missing. Root names are compared
		/// case-insensitively, so "C:\" and "c:\" count as the same root and take the single
		/// Directory.Move path.
		/// </summary>
		public static void MoveDirectory(string sourceDirName, string destDirName)
		{
			if (sourceDirName == null)
				throw new ArgumentNullException("sourceDirName", "The source directory cannot be null.");
			if (destDirName == null)
				throw new ArgumentNullException("destDirName", "The destination directory cannot be null.");
			sourceDirName = sourceDirName.Trim();
			destDirName = destDirName.Trim();
			if (sourceDirName.Length == 0 || destDirName.Length == 0)
				throw new ArgumentException("sourceDirName or destDirName is a zero-length string.");

			DirectoryInfo sourceDirInfo = new DirectoryInfo(sourceDirName);
			DirectoryInfo destDirInfo = new DirectoryInfo(destDirName);
			if (!sourceDirInfo.Exists)
				throw new System.IO.DirectoryNotFoundException("Invalid source path: " + sourceDirName);
			if (destDirInfo.Exists)
				throw new IOException("The destinatioon path already exists: " + destDirName);

			if (!destDirInfo.Parent.Exists)
            {
				try
				{
					destDirInfo.Parent.Create();
				}
				catch (Exception)
				{
					// Creation failures are rethrown as IOException naming only the parent folder,
					// and the original exception is not kept.
					throw new IOException(string.Format("Library Parent Folder cannot be created: {0}" , destDirInfo.Parent.Name));
				}
			}

			if (sourceDirInfo.Root.Name.Equals(destDirInfo.Root.Name, StringComparison.InvariantCultureIgnoreCase))
			{
				// the same root so no copying required just move
				// fast
				System.IO.Directory.Move(sourceDirName, destDirName);
				return;
			}
			// do it the hardway.
			// make the new folder
			System.IO.Directory.CreateDirectory(destDirName);

			// copy all the files to the new folder.
			foreach (System.IO.FileInfo f in sourceDirInfo.GetFiles())
			{
				string temppath = System.IO.Path.Combine(destDirName, f.Name);
				try
				{
					f.CopyTo(temppath);
				}
				catch (Exception)
				{
					try
					{
						// Retries with the "\\?\" prefix, which on Windows lets a path go beyond
						// the usual length limit; a second failure is wrapped, carrying over e2's
						// inner exception rather than e2 itself.
						temppath = System.IO.Path.Combine(@"\\?\" + destDirName, f.Name);
						f.CopyTo(temppath);
					}
					catch (Exception e2)
					{
						throw new Exception("MoveDirectory() Failed:" + e2.Message, e2.InnerException);
					}
				}
			}

			foreach (System.IO.DirectoryInfo subdir in sourceDirInfo.GetDirectories())
			{
				string newDestPath = System.IO.Path.Combine(destDirName, subdir.Name);
				// Each subdirectory's destination does not exist yet and its parent was just
				// created, so the recursive call passes validation and, with the roots still
				// differing, copies again.
				MoveDirectory(subdir.FullName, newDestPath);
			}
			// remove the old
			System.IO.Directory.Delete(sourceDirName, true);
		}
	}


}
