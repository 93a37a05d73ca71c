/*
 * Builds a board definition from boards.txt-style "key=value" lines, or from an existing
 * preference map, and answers build questions about that board. The board is its own property map,
 * and most accessors read it through get. The folder properties find the core, variant, platform
 * and toolchain folders by trying candidate paths in a fixed order, then write what they find back
 * into the map under "vmresolved" keys so later reads skip the search. Many fallbacks go through
 * Mcuapp, so setting it before asking for paths widens the search. Tool locations, option strings
 * and define lists are then built from the resolved folders and from numbered property series.
 */
#region using directives

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.Xml.XPath;
using Microsoft.Win32;
using processing.app.debug;

using Visual.Micro.Utils;

using Visual.Micro.Xml;

using Debug = System.Diagnostics.Debug;
using Directory = System.IO.Directory;
using SearchOption = System.IO.SearchOption;

#endregion using directives

namespace processing.app
{
	/// <summary>
	/// Board is itself the preference map, so Properties, get, put and the indexer all read and
	/// write one shared store.
	/// </summary>
	public class Board : MCUPreferencesMap
	{
		#region Fields

		/// <summary>
		/// Raw lines given to the line-parsing constructor; this constructor is the only place it
		/// is set.
		/// </summary>
		List<string>			_Src;
		/// <summary>
		/// Copy of every source line, one per line. GetAllPossibleMcuDefinesForCacheControl
		/// searches this text as a quick check. It stays null for boards built from a map, and then
		/// that check is skipped.
		/// </summary>
		StringWriter			_txt;
		MCUTargetPlatform		_targetPlatform;
		MCUTargetPackage		_targetPackage;
		MCUApplication			_mcuapp;
		MCUProgrammer			_Programmer;

		/// <summary>
		/// Folder that boards.txt came from. Variant search tries it first, and
		/// BoardPlatformBasePath returns it when build.core has no "vendor:" prefix.
		/// </summary>
		internal string			BoardsTxtLocation;
		/// <summary>
		/// Core header name, chosen only by the line-parsing constructor: "arduino.h" when that
		/// file exists in the core folder, otherwise "wprogram.h".
		/// </summary>
		public string			DOT_H_FILENAME;
		
		/// <summary>
		/// Lazily built define list; null means it has not been computed yet, and once built it is
		/// never rebuilt.
		/// </summary>
		List<string>			_allPossibleMcuDefines = null;
		SortedList<string,string> _allPossibleMcuDefinesNameValuePairs = null;

		#endregion Fields

		#region Properties

		public MCUTargetPlatform TargetPlatform
		{
			get { return _targetPlatform; }
			set { _targetPlatform = value; }
		}

		public MCUTargetPackage TargetPackage
		{
			get { return _targetPackage; }
			set { _targetPackage = value; }
		}

		public MCUApplication Mcuapp
		{
			get { return _mcuapp; }
			// Assigning the application also passes its getAll() values to putAllWhereNotExists,
			// so a null value fails here.
			set
			{
				_mcuapp = value;
				putAllWhereNotExists(_mcuapp.getAll());
			}
		}

		/// <summary>
		/// Returns this, so Properties[...] and Properties.Add act on the board's own entries.
		/// </summary>
		public MCUPreferencesMap Properties
		{
			get { return this; }
		}

		#endregion Properties

		#region Methods

		/// <summary>
		/// Joins board id, package name and platform name with '|'. For example "uno", "arduino"
		/// and "avr" give "uno|arduino|avr". Throws if TargetPackage or TargetPlatform is unset.
		/// </summary>
		public string asFilterString()
		{
			return (BoardName + "|" + TargetPackage.getName() + "|" + TargetPlatform.getName());
		}

		/// <summary>
		/// Writes each key as an attribute of the node. Any key whose write throws is skipped
		/// silently, so the result is always true.
		/// </summary>
		public bool ToXmlAttributes(XmlNode xBoard)
		{
			foreach (string key in Properties.Keys)
			{
				try
				{
					XmlHelper.SetAttribute(xBoard, key, Properties[key].ToString());
				}
				catch
				{
				}
			}
			return true;
		}

		#endregion Methods

		#region Programmer

		public bool HasProgrammer
		{
			get
			{
				if (_Programmer != null) return true;
				return false;
			}
		}

		public MCUProgrammer Programmer
		{
			get { return _Programmer; }
			set { _Programmer = value; }
		}

		public string OriginalDefinition
		{
			get { return ToString(); }
		}

		public string PropertyValue(string sPropertyName)
		{
			return get(sPropertyName);
		}

		/// <summary>
		/// True when build.variant is set. build.hardware is only consulted when build.variant is
		/// empty.
		/// </summary>
		public bool HasVariant
		{
			get
			{
				string t = get("build.variant");
				t = (t != "") ? t : get("build.hardware");
				if (t != "")
				{
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// The result is cached in vm.master.include.filenames. The first call lists the variant's
		/// *.h and then *.hh files, skipping names that start with '.', and appends the core header
		/// unless build.nocore is exactly "true". Each entry ends with ';'. Example:
		/// "...\variants\standard\pins_arduino.h;...\cores\arduino\arduino.h;". An empty result is
		/// stored as "", so the next call builds the list again.
		/// </summary>
		public string boardForcedIncludeFileNames
		{
			get
			{
				string vm_master_include_filenames = get("vm.master.include.filenames");
				if(vm_master_include_filenames!="")
					return vm_master_include_filenames;

				StringWriter txt = new StringWriter();

				if (HasVariant && !string.IsNullOrEmpty(boardVariantFullPath))
				{
					DirectoryInfo varpath = new DirectoryInfo(boardVariantFullPath);
					foreach (FileInfo finf in varpath.GetFiles("*.h"))
					{
						if (finf.Name.IndexOf(".") == 0) continue;
						txt.Write(finf.FullName);
						txt.Write(";");
					}
					foreach (FileInfo finf in varpath.GetFiles("*.hh"))
					{
						if (finf.Name.IndexOf(".") == 0) continue;
						txt.Write(finf.FullName);
						txt.Write(";");
					}
				}

				if (get("build.nocore") != "true")
				{
					txt.Write(CoreFolder+ "\\"+includeCoreHeaderName);
					txt.Write(";");
				}

				
				put("vm.master.include.filenames", txt.ToString());
				return txt.ToString();
			}
		}

		/// <summary>
		/// Returns null when no variant is named, "" when no candidate folder exists, and otherwise
		/// the full path, which is also stored in build.variant.vmresolved. The candidates are
		/// tried in order: boards.txt folder\variants, boards.txt folder itself, platform base
		/// path\variants, core parent\variants, core folder\variants, cores parent\variants,
		/// hardware\vendor\variants, and hardware\vendor\architecture\variants.
		/// </summary>
		public string boardVariantFullPath
		{
			get
			{
				string software_hardware_variant = get("build.variant");
				software_hardware_variant = (software_hardware_variant != "") ? software_hardware_variant : get("build.hardware");
				if (software_hardware_variant == "")
				{
					return null;
				}
		    
				{
					// A cached result is returned without checking that the folder still exists.
					string build_variant_dir = get("build.variant.vmresolved");
					if (build_variant_dir != "")
						return build_variant_dir;
				}
		    
				// "vendor:variant" is split; for example "arduino:standard" gives boardplatform
				// "arduino" and variant "standard". A plain "standard" leaves boardplatform empty.
				string[] software_hardware_variant_parts = software_hardware_variant.Split(new char[] { ':' });
				string boardplatform="";
				string boardvariant = software_hardware_variant;
				if (software_hardware_variant_parts.Length > 1)
				{
					boardplatform = software_hardware_variant_parts[0];
					boardvariant = software_hardware_variant_parts[1];
					software_hardware_variant = boardvariant;
				}

				// variants folder located inside the board.txt folder
				try
				{
					// Each probe sits in its own try, so a failing base property or bad path just
					// moves on to the next candidate.
					string variant_fldr =
						BoardsTxtLocation
						+Path.DirectorySeparatorChar
						+ "variants"
						+Path.DirectorySeparatorChar
						+ software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						// This writes the cache key that the check above returns on later calls.
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}

				// variant folder located directly inside the board.txt folder
				try
				{
					string variant_fldr =
						BoardsTxtLocation
						+Path.DirectorySeparatorChar
						+ software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}
				
				// variants folder located inside the boards platforms folder
				try
				{
					string variant_fldr =
						BoardPlatformBasePath
						+Path.DirectorySeparatorChar
						+ "variants"
						+Path.DirectorySeparatorChar
						+ software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}
				// variants folder located inside the resolved core folder
				try
				{
					string variant_fldr =
						CoreParentFolderFullPath
						+Path.DirectorySeparatorChar
						+ "variants"
						+Path.DirectorySeparatorChar
						+ software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}	
				// variants folder located inside the resolved core library folder
				try
				{
					string variant_fldr =
						CoreFolder
						+Path.DirectorySeparatorChar
						+ "variants"
						+Path.DirectorySeparatorChar
						+ software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}
				// variants folder located inside the core architecture lib folder
				try
				{
					string variant_fldr =
						CoresParentFolderFullPath
						+Path.DirectorySeparatorChar
						+ "variants"
						+Path.DirectorySeparatorChar
						+ software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}
				// Needs Mcuapp; when it is null the exception is swallowed. With no vendor prefix,
				// boardplatform is "" and the path has an empty segment.
				try
				{
					string variant_fldr =
						Mcuapp.getHardwarePath()
						+ Path.DirectorySeparatorChar
						+ boardplatform
						+ Path.DirectorySeparatorChar
            + "variants"
						+ Path.DirectorySeparatorChar
            + software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}

				// Same as the probe above, with the architecture folder inserted between vendor
				// and "variants".
				try
				{
					string variant_fldr =
						Mcuapp.getHardwarePath()
						+ Path.DirectorySeparatorChar
						+ boardplatform
						+ Path.DirectorySeparatorChar
						+ ArchitectureName
						+ Path.DirectorySeparatorChar
						+ "variants"
						+ Path.DirectorySeparatorChar 
						+ software_hardware_variant;
					DirectoryInfo testpath = new DirectoryInfo(variant_fldr);
					if (testpath.Exists)
					{
						this.Properties.Add("build.variant.vmresolved", testpath.FullName);
						return testpath.FullName;
					}
				}
				catch
				{
				}
				// "" (searched, nothing found) differs from the null returned when no variant is
				// named.
				return "";
			}
		}

		public string includeCoreHeaderName
		{
			get
			{
				return DOT_H_FILENAME;
			}
		}

		/// <summary>
		/// An empty value counts as missing, so an explicitly blank property also yields
		/// defaultValue.
		/// </summary>
		public string get(string sPropertyName, string defaultValue)
		{
			string sValue = get(sPropertyName);
			if (sValue == "")
				sValue = defaultValue;
			return sValue;
		}

		/// <summary>
		/// Missing keys, null values and any exception all give "". For keys ending in
		/// "build.core", only the text before the first colon is returned; "arduino:avr" gives
		/// "arduino". A colon at position 0 is kept.
		/// </summary>
		public string get(string sPropertyName)
		{
			try
			{
				if (Properties[sPropertyName] == null) return "";
				else
				{
					string val = Properties[sPropertyName].ToString();
					if (sPropertyName.EndsWith("build.core"))
					{
						if (val.IndexOf(":") > 0) val = val.Substring(0, val.IndexOf(":"));
					}
					return val;
				}
			}
			catch (Exception)
			{ }
			return "";
		}

		/// <summary>
		/// Same lookup as get but without the build.core colon stripping. The core and platform
		/// resolvers need the full "vendor:core" text.
		/// </summary>
		public string getNative(string sPropertyName)
		{
			try
			{
				if (Properties[sPropertyName] == null) return "";
				else
				{
					string val = Properties[sPropertyName].ToString();
					return val;
				}
			}
			catch (Exception)
			{ }
			return "";
		}
		
		public string BoardDesc
		{
			get { return _boardDesc; }
		}

		public string BoardName
		{
			get { return _boardName; }
		}

		/// <summary>
		/// Returns 0 when the property is missing or does not parse as an int.
		/// </summary>
		public int getInteger(string attribute)
		{
			int i = 0;
			int.TryParse(get(attribute), out i);
			return i;
		}

		/// <summary>
		/// The comparisons are case-sensitive, so "False" or "NO" count as true. Only the six
		/// listed spellings and "" give false.
		/// </summary>
		public bool getBoolean(string attribute)
		{
			string value = get(attribute);
			if ((value == "false") || (value == "") || (value == "0") || (value == "no") || (value == "off") || (value == "-1"))
				return false;
			return true;
		}

		/// <summary>
		/// Returns the literal text "null", not a null reference, when build.vid is empty;
		/// compiler_PID below does the same.
		/// </summary>
		public string compiler_VID
		{
			get
			{
				if(get("build.vid")== "") return "null";
				return get("build.vid");
			}
		}

		public string compiler_PID
		{
			get
			{
				if (get("build.pid") == "") return "null";
				return get("build.pid");
			}
		}

		/// <summary>
		/// Only a "vendor:..." build.core uses the vendor. The method tries hardware\vendor first,
		/// then the package's platform matching ArchitectureName (or its first platform) and that
		/// platform's boards file folder. If both fail it still returns the hardware\vendor path,
		/// which does not exist. Example: "arduino:arduino" first tries &lt;hardware&gt;\arduino.
		/// </summary>
		public string BoardPlatformBasePath
		{
			get
			{
				string boards_txt_loc = getNative("build.core");
				string[] blocparts = boards_txt_loc.Split(new char[] { ':' });
				if (blocparts.Length > 1)
				{
					string top = SketchBase.getHardwarePath()+Path.DirectorySeparatorChar+blocparts[0];
					if (Directory.Exists(top))
					{
						return top;
					}
					{
						MCUTargetPackage tp = null;
						MCUTargetPlatform tpl = null;
						try
						{
							// Any failure in the package or platform lookup is swallowed and falls
							// through to the return below.
							tp = (MCUTargetPackage)Mcuapp.Packages[blocparts[0]];
							if (tp.platforms.Length > 0)
							{
								if (Mcuapp.Packages[blocparts[0]].getPlatforms().ContainsKey(ArchitectureName))
									tpl = Mcuapp.Packages[blocparts[0]].getPlatforms()[ArchitectureName];
								else
									tpl = Mcuapp.Packages[blocparts[0]].platforms[0];
							}
							if(tpl !=null)
								return tpl.boardsFile.DirectoryName;
						}
						catch
						{

						}
					}
					return top;
				}
				else
				{
					// ok so we will have to provide our own build.core found in boards.txt file location ( which is the list of all architecture boards )
					return BoardsTxtLocation;
				}
			}
		}
		/// <summary>
		/// This will be the full path folder containing all boards package platforms (cores)
		/// Aka The parent folder of the boards.txt file
		/// </summary>
		public string CoresParentFolderFullPath
		{
			// Reading CoreFolder first has a side effect: when a core is found it fills the
			// vmresolved keys, so the ContainsKey check can succeed on the very first call. The
			// result is "" only when no core resolves.
			get
			{
				string sCoreFolderPath = CoreFolder;
				if (Properties.ContainsKey("build.core.coresparentfolder.vmresolved"))
				{
					return get("build.core.coresparentfolder.vmresolved");
				}
				return "";
			}
		}
		/// <summary>
		/// This will be the full path folder containing the resolved build.core platform (non variant)
		/// </summary>
		public string CoreParentFolderFullPath
		{
			// Reads CoreFolder first for the same reason: resolving the core is what stores
			// build.core.parentfolder.vmresolved.
			get
			{
				string sCoreFolderPath = CoreFolder;
				if (Properties.ContainsKey("build.core.parentfolder.vmresolved"))
				{
					return get("build.core.parentfolder.vmresolved");
				}
				return "";
			}
		}
		
		/// <summary>
		/// A found core is cached under three keys: the core folder, its parent and its
		/// grandparent. For example, C:\hw\arduino\avr\cores\arduino also stores ...\cores and
		/// ...\avr. A failed search caches nothing, so every later read searches again.
		/// </summary>
		public string CoreFolder
		{
			get
			{
				string core_path = "";
				if (Properties.ContainsKey("build.core.vmresolved"))
				{
					core_path = get("build.core.vmresolved");
					return core_path;
				}
				else
				{
					DirectoryInfo FoundCoreFolder = coreFolderParse();
					if (FoundCoreFolder == null) return "";
					Properties.Add("build.core.vmresolved", FoundCoreFolder.FullName);
					Properties.Add("build.core.parentfolder.vmresolved", FoundCoreFolder.Parent.FullName);
					Properties.Add("build.core.coresparentfolder.vmresolved", FoundCoreFolder.Parent.Parent.FullName);
					return FoundCoreFolder.FullName;
				}
			}

		}

		/// <summary>
		/// Probes in order: the user's build.cores.path; platform base\cores;
		/// hardware\vendor\cores; hardware\core\cores; hardware\core\platform name\cores;
		/// hardware\core\architecture\cores; the package's platform for this architecture; the
		/// package's first platform; the first package's first platform. It returns the first
		/// folder that exists, or null.
		/// </summary>
		private DirectoryInfo coreFolderParse()
		{
			DirectoryInfo inf;
			string build_core = getNative("build.core");

			//first see if there are user changes to path
			
			try
			{
				// This probe runs before the prefix is split off, so the raw build.core text,
				// colon included, is appended to the user path.
				if(get("build.cores.path") !="")
				{
					string pths = getMergeAndToString("build.cores.path");
					inf = new DirectoryInfo(pths+Path.DirectorySeparatorChar+build_core);
					if (inf.Exists)
					{
						return inf;
					}
				}
			}
			catch
			{
			}

			// With no colon, core_parts has one element. The later probes that index core_parts[1]
			// then throw, and their try blocks skip them.
			string[] core_parts = build_core.Split(new char[] { ':' });
			if (core_parts.Length > 1)
			{
				// ok its a 1.5 BSP
				build_core = core_parts[1];
			}

			// old IDE 1.0 path
			// get the boards cores folder
			{
				inf = new DirectoryInfo(BoardPlatformBasePath
					+ Path.DirectorySeparatorChar+"cores"
					+ Path.DirectorySeparatorChar + build_core);
				if (inf.Exists)
				{
					return inf;
				}
			}

			{
				// Example: build.core "arduino:arduino" gives <hardware>\arduino\cores\arduino.
				inf = new DirectoryInfo(SketchBase.getHardwarePath()
					+ Path.DirectorySeparatorChar + core_parts[0]
					+ Path.DirectorySeparatorChar + "cores"
					+ Path.DirectorySeparatorChar + build_core);
				if (inf.Exists)
				{
					return inf;
				}
			}
			
			{
				inf = new DirectoryInfo(SketchBase.getHardwarePath()
					+ Path.DirectorySeparatorChar + build_core
					+ Path.DirectorySeparatorChar + "cores"
					+ Path.DirectorySeparatorChar + build_core);
				if (inf.Exists)
				{
					return inf;
				}
			}

			if (_targetPlatform != null)
			{
				inf = new DirectoryInfo(SketchBase.getHardwarePath()
					+ Path.DirectorySeparatorChar + build_core
					+"\\" + _targetPlatform.Name
					+ Path.DirectorySeparatorChar + "cores"
					+ Path.DirectorySeparatorChar + build_core);
				if (inf.Exists)
				{
					return inf;
				}
			}
			
			inf = new DirectoryInfo(SketchBase.getHardwarePath()
				+ Path.DirectorySeparatorChar + build_core
				+ "\\" + ArchitectureName
				+ Path.DirectorySeparatorChar + "cores"
				+ Path.DirectorySeparatorChar + build_core);
			if (inf.Exists)
			{
				return inf;
			}

			// IDE 1.6
			
			try
			{
				// Looks up the package named by the vendor prefix and its platform keyed by
				// ArchitectureName. A missing package or platform throws and is skipped.
				inf = new DirectoryInfo(Mcuapp.Packages[core_parts[0]]._platforms[ArchitectureName].folder.FullName
					 + Path.DirectorySeparatorChar + "cores"
					 + Path.DirectorySeparatorChar + build_core);
				if (inf.Exists)
				{
					return inf;
				}
			}
			catch
			{
			}
	
			try
			{
				inf = new DirectoryInfo(Mcuapp.Packages[core_parts[0]]._platforms[ArchitectureName].folder.FullName
					 + Path.DirectorySeparatorChar + "cores"
					 + Path.DirectorySeparatorChar + core_parts[1]);
				if (inf.Exists)
				{
					return inf;
				}
			}
			catch
			{
			}
			// use the same vendor but any platform
			try
			{
				// Falls back to the same vendor's first platform, whatever its architecture.
				inf = new DirectoryInfo(Mcuapp.Packages[core_parts[0]].platforms.First().folder.FullName
					 + Path.DirectorySeparatorChar + "cores"
					 + Path.DirectorySeparatorChar + build_core);
				if (inf.Exists)
				{
					return inf;
				}
			}
			catch
			{
			}
			try
			{
				inf = new DirectoryInfo(Mcuapp.Packages[core_parts[0]].platforms.First().folder.FullName
					 + Path.DirectorySeparatorChar + "cores"
					 + Path.DirectorySeparatorChar + core_parts[1]);
				if (inf.Exists)
				{
					return inf;
				}
			}
			catch
			{
			}
			// change the vendor and the platform
			try
			{
				// The last resort: the first platform of the first package, regardless of vendor.
				inf = new DirectoryInfo(Mcuapp.Packages.First().Value.platforms.First().folder.FullName
					+ Path.DirectorySeparatorChar + "cores"
					+ Path.DirectorySeparatorChar + build_core);
				if (inf.Exists)
				{
					return inf;
				}
			}
			catch
			{
			}
			try
			{
				inf = new DirectoryInfo(Mcuapp.Packages.First().Value.platforms.First().folder.FullName
					+ Path.DirectorySeparatorChar + "cores"
					+ Path.DirectorySeparatorChar + core_parts[1]);
				if (inf.Exists)
				{
					return inf;
				}
			}
			catch
			{
			}
			// ok we have failed
			return null;
		}


		#endregion

		#region Arduino 1.5 section

		/// <summary>
		/// Chains to the line-parsing constructor first, so the properties and core header are set
		/// before the programmer is attached.
		/// </summary>
		internal Board(List<string> txtLines, MCUProgrammer p, string boardsTxtlocation)
				: this(txtLines, boardsTxtlocation)
		{
			Programmer = p;
		}
		string _boardName = "";
		string id = "";
	    string _boardDesc = "";
      
		public bool ProgrammerInvalid = false;
		/// <summary>
		/// Filled only as a side effect of ArchitectureCodeEditorIncludeFolders, when it finds a
		/// lib\gcc version folder.
		/// </summary>
		string toolchain_gcc_version = "";
		string toolchain_codeeditor_include_paths = "";
		/// <summary>
		/// Set at the start of the include-path search, so a failed or partial search is not
		/// retried.
		/// </summary>
		bool toolchain_codeeditor_include_paths_resolved = false;

		/// <summary>
		/// Copies an existing map; the board id and name are both bName, and the description comes
		/// from the "name" key. DOT_H_FILENAME, _txt and _Src are left unset.
		/// </summary>
		internal Board(MCUPreferencesMap pmap, string bName, string boardsTxtlocation)
		{
			this.putAll(pmap);
			this.id = bName;
			this._boardName = bName;
			this._boardDesc = get("name");
			BoardsTxtLocation = boardsTxtlocation;
		}
		public string getId() { return id; }

		/// <summary>
		/// Example: "uno.name=Arduino Uno" sets name "uno" and description "Arduino Uno", and a
		/// later "uno.build.mcu=atmega328p" is stored as "build.mcu". Prefix stripping uses the
		/// name found so far, so the .name line must come before the board's other lines for their
		/// keys to lose the prefix.
		/// </summary>
		internal Board(List<string> txtLines, string boardsTxtlocation)
		{
			BoardsTxtLocation = boardsTxtlocation;
			_txt = new StringWriter();
			_Src = txtLines;
			//atmegaxxx.name=Mega Pro (5V, 16 MHz)
			//atmegaxxx.upload.protocol=stk500v1
			foreach (string s in _Src)
			{
				_txt.WriteLine(s);
				// Lines without '=' are kept in _txt but add no property.
				if (s.IndexOf("=") == -1) continue;
				string[] pair = new string[2];
				pair[0] = s.Substring(0, s.IndexOf("="));
				pair[1] = s.Substring(s.IndexOf("=") + 1);

				// Counts as the name line only when the first '.' in the line is the one in
				// ".name=". So "uno.name=" qualifies, but "uno.menu.cpu.name=" does not.
				if (s.IndexOf(".name=") != -1 && s.IndexOf(".") == s.IndexOf(".name="))
				{
					_boardName = pair[0].Replace(".name", "");
					_boardDesc = pair[1];
				}


				if (pair.Length == 2)
				{
					Properties.Add(pair[0].Replace(_boardName + ".", ""), pair[1]);
				}
			}
			// Reading CoreFolder here already resolves and caches the core folder while the board
			// is being built.
			if (File.Exists(CoreFolder + "\\arduino.h"))
				DOT_H_FILENAME = "arduino.h";
			else
				DOT_H_FILENAME="wprogram.h";
		}

		/// <summary>
		/// Adds build.board only when it is absent, as the platform id and board id joined by '_'
		/// in upper case; "avr" and "uno" give "AVR_UNO". TargetPlatform must be set first.
		/// </summary>
		internal void setDefaults()
		{
			if(	!ContainsKey("build.board"))
			{
				string s=this.TargetPlatform.getId()+"_"+ id;
				s = s.ToUpper();

				this.put("build.board",s);
			}
		}

		public bool CanBurnBootloader
		{
			get
			{
				if (get("bootloader.file") == "")
					return false;
				return true;
			}
		}

		/// <summary>
		/// Forces the include-folder search only for its side effect of setting the gcc version.
		/// The version stays "" when intellisense.include.paths is set, because that branch skips
		/// the search.
		/// </summary>
		public string ToolChainVersion
		{
			get
			{
				if (!toolchain_codeeditor_include_paths_resolved)
				{
					string s = ArchitectureCodeEditorIncludeFolders;
				}
				return toolchain_gcc_version;
			}
		}

		/// <summary>
		/// An explicit intellisense.include.paths wins. Otherwise the search works from the tools
		/// folder's parent: it adds two include folders derived from that parent's name, then looks
		/// for lib\gcc\&lt;first&gt;\&lt;first&gt; as a version folder whose include folder is
		/// added twice. For the "sam" platform it also adds CMSIS and lib folders under
		/// vm.boardsource.path.
		/// </summary>
		public string ArchitectureCodeEditorIncludeFolders
		{
			get
			{
				if (get("intellisense.include.paths") != "")
				{
					return getMergeAndToString("intellisense.include.paths");
				}
				else if (toolchain_codeeditor_include_paths_resolved)
					return toolchain_codeeditor_include_paths;

				toolchain_codeeditor_include_paths_resolved = true;
				StringWriter str = new StringWriter();
				try
				{
					string toolpath = 
					  this.ToolsArchitectureBasePath;
					// Cygwin is used only when no tools path was found and build.toolset is
					// "cygwin"; an empty Cygwin bin setting ends with an empty list.
					if (toolpath == "")
						if (this.get("build.toolset") != "")
						{
							if (this.get("build.toolset").ToLower() == "cygwin")
							{
								toolpath = SketchBase.GlobalProperties.CygwinBinDirectory;
								if (toolpath == "")
									return str.ToString();
							}
						}
					DirectoryInfo inf = 
					  new DirectoryInfo(toolpath);
					inf = inf.Parent;

					// Example: a parent folder named "g++_arm_none_eabi" gives
					// "arm-none-eabi\include" here and "arm_none_eabi\include" below.
					string OrSomething = inf.Name.Replace("g++_", "").Replace("_","-");
					str.Write("");
					str.Write(inf.FullName);
					str.Write("\\");
					str.Write(OrSomething);
					str.Write("\\include;");

					OrSomething = inf.Name.Replace("g++_", "");
					
					str.Write("");
					str.Write(inf.FullName);
					str.Write("\\");
					str.Write(OrSomething);
					str.Write("\\include;");

					inf = new DirectoryInfo(inf.FullName + "\\lib");
					if (!inf.Exists) return str.ToString(); ;
					inf = new DirectoryInfo(inf.FullName + "\\gcc");
					if (!inf.Exists) return str.ToString(); ;
					if (inf.GetDirectories().Length == 0) return str.ToString(); ;
					inf = inf.GetDirectories()[0];
					if (inf.GetDirectories().Length == 0) return str.ToString(); ;
					inf = inf.GetDirectories()[0];
					// The folder name must have at least three dot-separated parts, such as
					// "4.8.1", before it is taken as the gcc version.
					if (inf.Name.Split(new char[] {'.'}).Length < 3) return str.ToString(); ;
					toolchain_gcc_version = inf.Name;
					//ref https://github.com/arduino/Arduino/wiki/Arduino-IntelliSense
					if (inf.GetDirectories("include").Length == 1)
					{
						str.Write("" + inf.GetDirectories("include")[0].FullName + ";");
						str.Write("" + inf.GetDirectories("include")[0].FullName + "\\;");
					}
					
				}
				catch (Exception exee)
				{
				}
				string vmplatform = get("vm.platformname.name");
				if (vmplatform == "sam")
				{
					string boardsource = get("vm.boardsource.path");
					string architecture_inc_folder = boardsource;
					str.Write(architecture_inc_folder + "\\system\\CMSIS\\CMSIS\\Include\\;");
					str.Write(architecture_inc_folder + "\\system\\CMSIS\\Device\\ATMEL\\;");
					str.Write(architecture_inc_folder + "\\system\\lib"+vmplatform +";");
					str.Write(architecture_inc_folder + "\\system\\lib" + vmplatform + "\\include;");
				}

				toolchain_codeeditor_include_paths = str.ToString();
				return str.ToString();
			}
		}

		/// <summary>
		/// Order: build.architecture, then the parent folder name of an existing compiler.path,
		/// then the application's ide.default.platform, then "avr". Example: compiler.path
		/// "C:\tools\arm\bin" gives "arm" and also caches vmresolved.compiler.path and
		/// vmresolved.tools.path. The last two fallbacks are not stored, so they are worked out
		/// again on each read.
		/// </summary>
		public string ArchitectureName
		{
			get
			{
				string sa = get("build.architecture");
				if (sa != "") return sa;
				{
					if (get("compiler.path") != "")
					{
						string cpath = getMergeAndToString("compiler.path");
						{
							DirectoryInfo cdir = new DirectoryInfo(cpath);
							if (cdir.Exists)
							{
								put("build.architecture", cdir.Parent.Name);
								put("vmresolved.compiler.path", cdir.FullName);
								put("vmresolved.tools.path", cdir.Parent.FullName);
								return get("build.architecture");
							}
						}
					}
				}
        
				string plat = "";
				{
					if(Mcuapp!=null)
					plat = Mcuapp.get("ide.default.platform");
					if (string.IsNullOrEmpty(plat)) plat = "avr";
				}

        return plat;
			}
		}
		
		public string ToolsBasePath
		{
			get
			{
				return SketchBase.AppToolsRootPath;
			}
		}

		/// <summary>
		/// Every read publishes the resolved path to the process environment as
		/// SKETCH_TOOLCHAIN_PATH.
		/// </summary>
		public string ToolsArchitectureBasePath
		{
			get
			{
				string s= _ToolsArchitectureBasePath;
				Environment.SetEnvironmentVariable("SKETCH_TOOLCHAIN_PATH", s, EnvironmentVariableTarget.Process);
				return s;
			}
		}

		/// <summary>
		/// Order: build.toolchain.path, Cygwin, compiler.path, the WinAvr location for "avr",
		/// sketchbook hardware\tools\&lt;arch&gt;\bin, then the application tools root.
		/// vmresolved.compiler.path overrides the last two candidates when it is set.
		/// </summary>
		public string _ToolsArchitectureBasePath
		{
			get
			{
				if (Properties.ContainsKey("build.toolchain.path"))
				{
					// These variables are set before expansion so build.toolchain.path can
					// reference %SKETCH_HARDWARE_PATH% and %SKETCH_BOOK_PATH%.
					Environment.SetEnvironmentVariable("SKETCH_HARDWARE_PATH", SketchBase.getHardwarePath(), EnvironmentVariableTarget.Process);					
					Environment.SetEnvironmentVariable("SKETCH_BOOK_PATH", Mcuapp.getSketchbookFolder().FullName, EnvironmentVariableTarget.Process);
					return System.Environment.ExpandEnvironmentVariables(get("build.toolchain.path"));
				}

				if (get("toolchain.name").ToLower()=="cygwin")
				{
					if(SketchBase.GlobalProperties.CygwinDirectory !="")
					{
						return System.Environment.ExpandEnvironmentVariables(SketchBase.GlobalProperties.CygwinBinDirectory);
					}

				}

				
				if (get("compiler.path") != "")
					return System.Environment.ExpandEnvironmentVariables(getMergeAndToString("compiler.path"));
				
				// default to the location in arduino distribution
				if (ArchitectureName == "avr")
					if (SketchBase.GlobalProperties.WinAvrBinLocation != "")
						return SketchBase.GlobalProperties.WinAvrBinLocation + "\\";
         
				// new 1.6 locations
				DirectoryInfo tools = new DirectoryInfo(Mcuapp.getSketchbookFolder().FullName + "\\hardware\\tools\\" + ArchitectureName + "\\bin");
				if (!tools.Exists)
					tools = new DirectoryInfo(SketchBase.AppToolsRootPath+ "\\" + ArchitectureName + "\\bin");
				if (!string.IsNullOrEmpty(get("vmresolved.compiler.path")))
					tools = new DirectoryInfo(get("vmresolved.compiler.path"));

				// A missing folder only shows a message; its path is still returned.
				if (!tools.Exists)
				{
					SketchBase.showMsgBoxInformation("Unable to determine a valid tools/architecture location for this board\r\n" + tools.FullName, "Visual Micro - Board Property Error");
				}

				// A trailing backslash is ensured so the *_Location properties can append a tool
				// name directly.
				if (!tools.FullName.EndsWith("\\"))
					return tools.FullName + "\\";
				return tools.FullName;
			}
		}

    public string gPlusPlus_CompilerLocation
    {
      get
      {
        // build.command.g++ defaults to "avr-g++", and any '?' in it is replaced by the first
        // digit of the gcc version.
        string s = get("build.command.g++", "avr-g++");
        return ToolsArchitectureBasePath + convertToolNameVersion(s);
      }
    }
    public string ar_BuilderLocation
    {
      get
      {
        // Unlike the g++, gcc, link and size commands, ar, objcopy and objdump get no '?' version
        // substitution.
        string s = get("build.command.ar", "avr-ar");
        return ToolsArchitectureBasePath + s;
      }
    }

    public string objcopy_BuilderLocation
    {
      get
      {
        string s = get("build.command.objcopy", "avr-objcopy");
        return ToolsArchitectureBasePath + s;
      }
    }
    public string objdump_BuilderLocation
    {
      get
      {
        string s = get("build.command.objdump", "avr-objdump");
        return ToolsArchitectureBasePath + s;
      }
    }
    public bool ignoreSerialDuringUpload
    {
      get
      {
				// Either spelling of the property, with the exact value "true", enables it.
				if (get("upload.serial.ignore") == "true" || get("upload.serial_ignore") == "true")
					return true;
        return false;
      }
    }

    public string size_BuilderLocation
    {
      get
      {
        string s = get("build.command.size", "avr-size");
        return ToolsArchitectureBasePath + convertToolNameVersion(s);
      }
    }

		/// <summary>
		/// Example: "gcc-?" with version "4.8.1" becomes "gcc-4". With no known version the name is
		/// returned unchanged.
		/// </summary>
		private string convertToolNameVersion(string sName)
		{
			if (ToolChainVersion == "") return sName;
			string tool_dig = ToolChainVersion.Substring(0, 1);
			return sName.Replace("?", tool_dig);
		}

    public string link_CompilerLocation
    {
      get
      {
        string s = get("build.command.link");
        // Without build.command.link, linking uses the gcc command location.
        if (s == "")
          return gcc_CompilerLocation;
        return ToolsArchitectureBasePath + convertToolNameVersion(s);
      }
    }
    public string gcc_CompilerLocation
    {
      get
      {
        string s = get("build.command.gcc", "avr-gcc");
        return ToolsArchitectureBasePath + convertToolNameVersion(s);
      }
    }
    public string BuilderMcuString
    {
      get
      {
        // The exclude flags give no option. Otherwise build.cpu gives, for example,
        // "-mcpu=cortex-m3"; if it is absent the result is "-mmcu=" plus build.mcu, even when
        // build.mcu is empty.
        if (get("build.mcu.exclude") == "true" || get("build.ccu.exclude") == "true")
          return "";
        else if (get("build.cpu") != "")
          return "-mcpu=" + get("build.cpu");
        else
          return "-mmcu=" + get("build.mcu");
      }
    }

    public string uploaderWrapper_BuilderLocation
    {
      get
      {
        string s = get("upload.avrdude_wrapper");
        if (s == "")
          return "";
        // The wrapper must be "<tools root>\<name>.exe". If it is missing a message is shown and
        // "" returned, as in the post-compile script below.
        FileInfo finfo=new FileInfo(ToolsBasePath + Path.DirectorySeparatorChar + s+".exe");
        if(finfo.Exists) return finfo.FullName;

				SketchBase.showMsgBoxInformation("Uploader wrapper not found\r\n\r\n" + finfo.FullName, "Unable to start upload");
        return "";
      }
    }

    public string BuilderPostCompilScriptEXE
    {
      get
      {
        string s = get("build.post_compile_script");
        if (s == "")
          return "";
        FileInfo finfo = new FileInfo(ToolsBasePath + Path.DirectorySeparatorChar + s+ ".exe");
        if (finfo.Exists) return finfo.FullName;

        SketchBase.showMsgBoxInformation("Post compiler script not found\r\n\r\n" + finfo.FullName, "post compiler exe not found");
        return "";
      }
    }



    /*
     *   For the purposes of the visual micro project, we need to know all possible defines that could be generated
     *   by a specific board. If the user changes something in the IDE's setting options, we need to run a compile on every file
     *   just incase the defines have been used by the code
     */
    public List<string> GetAllPossibleMcuDefinesForCacheControl()
    {
        // Callers get the cached list instance itself, so changes they make show up in later
        // calls.
        if (_allPossibleMcuDefines != null) return _allPossibleMcuDefines;

        _allPossibleMcuDefines = new List<string>();
        _allPossibleMcuDefinesNameValuePairs = new SortedList<string, string>();

        try
        {
            // if we dont have any build.define properties, save the time of of the manipulations and return
            if (_txt != null && _txt.ToString().IndexOf("build.define") == -1 && _txt.ToString().IndexOf("build.f_cpu") == -1) return _allPossibleMcuDefines;

            foreach (string s in Properties.Keys)
            {
                string v = Properties[s].ToString();
                if (s.ToLower().IndexOf("build.define") > -1)
                {
                    // A leading "-D" or "-d" is removed, so "-DFOO=1" is stored as "FOO=1".
                    if (v.ToString().ToUpper().StartsWith("-D")) v = v.Substring(2);
                    _allPossibleMcuDefinesNameValuePairs.Add(s, v);
                    _allPossibleMcuDefines.Add(v);
                }
                else if (s.ToLower().IndexOf("build.f_cpu") > -1)
                {
                    _allPossibleMcuDefinesNameValuePairs.Add(s, "F_CPU=" + v);
                    // Example: build.f_cpu "16000000L" becomes "F_CPU=16000000L".
                    _allPossibleMcuDefines.Add("F_CPU=" + v);
                }
            }
        }
        catch { }
        return _allPossibleMcuDefines;

    }
    // 1.5 recipe.cpp.o.pattern e.g
		//"{compiler.path}{compiler.cpp.cmd}" {compiler.cpp.flags} {compiler.cpp.extra_flags} {includes} "{source_file}" -o "{object_file}"
    public List<string> GetIncludePathsFromCompilerProperty()
    {
			// Works on a copy, so merging vm.extra_flags into extra_flags does not change the
			// board itself.
			MCUPreferencesMap pm = new MCUPreferencesMap(this);
			{
				string ef = pm.get("extra_flags");
				string evef = pm.get("vm.extra_flags");
				ef = (ef + " " + evef).Trim();
				pm.put("extra_flags", ef);
			}
			List<string> Folders = new List<string>();
			string ob = pm.getMergeAndToString("recipe.cpp.o.pattern");
			{
				// Splits on double quotes, so only a flag quoted as a whole with no leading space
				// is found. Example: "-IC:/a//b" gives "C:/a/b"; a quoted path after a bare -I is
				// not found.
				string[] pparts = ob.Split(new char[] { '"' });
				foreach (string s in pparts)
				{
					if (s.ToLower().IndexOf("-i") == 0 && s.Length > 2)
					{
						Folders.Add(s.Substring(2).Replace("//", "/"));
					}
				}
			}
			return Folders;
    }
		// 1.5 recipe.cpp.o.pattern e.g
		//"{compiler.path}{compiler.cpp.cmd}" {compiler.cpp.flags} {compiler.cpp.extra_flags} {includes} "{source_file}" -o "{object_file}"
		public List<string> GetDefinesFromCompilerProperty()
		{

			List<string> preProcList = new List<string>();

			try
			{
				string ob = getMergeAndToString("recipe.cpp.o.pattern");
				// Splits on spaces and keeps tokens starting with "-D" that contain no quote, so
				// "-DARDUINO=105" gives "ARDUINO=105". Any exception returns what was collected so
				// far.
				string[] pparts = ob.Split(new char[] { ' ' });
				foreach (string s in pparts)
				{
					if (s.IndexOf("-D") == 0 && s.IndexOf("\"") == -1)
					{
						preProcList.Add(s.Substring(2));
					}
				}
			}
			catch
			{
			}

			return preProcList;
		}

		public string BuilderLinkerScriptOption
		{
			get
			{
				// The script path is relative to the core folder. A missing file shows a message
				// but the option is still returned, as in -T"C:\core\flash.ld".
				string build_linkscript = get("build.linkscript");
				if (build_linkscript == "")
					return "";
				
				FileInfo fi = new FileInfo(CoreFolder
					+ Path.DirectorySeparatorChar + get("build.linkscript"));
				if (!fi.Exists)
				{
					SketchBase.showMsgBoxInformation("The linker script can not be found for this board\r\n\r\n" + fi.FullName, "Build Error - Linker Script Not Found");
				}
				return "-T\"" + fi.FullName + "\"";

			}
		}
    /// <summary>
    /// Combines the shared build.option series with the language-specific series; the result begins
    /// with spaces.
    /// </summary>
    public string AdditionalSCompilerOptionsString
    {
      get
      {
        return
          AdditionalBuildOptionsString
          + " " + AdditionalOptionsString("build.soption");
      }
    }

    public string AdditionalCCompilerOptionsString
    {
      get
      {
        return
          AdditionalBuildOptionsString
          + " " + AdditionalOptionsString("build.coption");
      }
    }
    public string AdditionalCppCompilerOptionsString
    {
      get
      {
        return
          AdditionalBuildOptionsString
          + " " + AdditionalOptionsString("build.cppoption");
      }
    }
    public string AdditionalBuildLinkerOptionsString
    {
      get
      {
        return AdditionalOptionsString("build.linkoption");
      }
    }
    public string AdditionalBuildLinkerObjectsString
    {
      get
      {
        return AdditionalOptionsString("build.additionalobject");
      }
    }
    private string AdditionalBuildOptionsString
    {
      get
      {
        return AdditionalOptionsString("build.option");
      }
    }

    /// <summary>
    /// Reads build.option1, build.option2, ... up to the first missing one, and keeps options whose
    /// trimmed text starts with "-D". Environment variables are expanded and every "-D" in the
    /// option is removed, not only the leading one. Results are appended to the caller's list, and
    /// the return value is always true.
    /// </summary>
    public bool getPreProcessorsForCodeSense(List<string> preProcList)
    {
      int con = 1;
      string prop = "build.option" + con.ToString();
      while (get(prop) != "")
      {
        string opt = get(prop);
        if (opt.TrimStart(new char[] { }).IndexOf("-D") == 0)
          preProcList.Add(System.Environment.ExpandEnvironmentVariables(opt).Replace("-D", ""));
        con++;
        prop = "build.option" + con.ToString();
      }
      return true;
    }

    /// <summary>
    /// The series starts at 1 and stops at the first gap. With build.option1, build.option2 and
    /// build.option4, the result is " &lt;opt1&gt; &lt;opt2&gt;" and option4 is ignored.
    /// </summary>
    private string AdditionalOptionsString(string sRootPropertyName)
    {
      StringWriter txt = new StringWriter();
      int con = 1;
      string prop = sRootPropertyName + con.ToString();
      while (get(prop) != "")
      {
        txt.Write(" " + get(prop));
        con++;
        prop = sRootPropertyName + con.ToString();
      }
      return txt.ToString();
    }
    #endregion Arduino 1.5 section
  }
}
