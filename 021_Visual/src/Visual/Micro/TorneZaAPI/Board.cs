/*
 * Wraps one board definition in a key/value property map and derives build and editor settings
 * from it: core, variant and toolchain folders, tool executable paths, compiler option strings,
 * preprocessor defines and include paths. A Board is built from raw text lines, from an existing
 * map together with its package, platform and application, or as a copy of another Board. The map
 * is the shared state that every member reads through get. Many path members resolve lazily and
 * write their answer back under keys containing "vmresolved", so later reads skip the disk
 * probing. Most resolution reaches into Mcuapp, TargetPackage and TargetPlatform, so these should
 * be set before path members are read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using IO = System.IO;
using System.Linq;

using System.Text.RegularExpressions;
using System.Xml;
using System.Windows.Forms;

using System.Diagnostics;
using Visual.Micro.Utils;
using xmlData = Visual.Micro.Xml;

namespace Visual.Micro.TorneZaAPI
{ 
   /// <summary>
   /// Inherits the preferences map, so the board's own settings and its runtime bookkeeping keys
   /// (prefixed "runtime.vm.") live in one map; Properties returns this same instance.
   /// </summary>
   public class Board : Visual.Micro.Utils.MCUPreferencesMap
    {
       /// <summary>
       /// Lines handed to the text constructor; the copy constructor shares this list by reference.
       /// </summary>
       List<string> _Src;
       /// <summary>
       /// Holds the same lines as _Src, written one per line; the copy constructor shares this
       /// writer by reference.
       /// </summary>
       IO.StringWriter _txt;

       MCUApplication _mcuapp;
       MCUTargetPlatform _targetPlatform;
       MCUTargetPackage _targetPackage;
       MCUProgrammer _Programmer;
       /// <summary>
       /// Cache for GetAllPossibleMcuDefinesForCacheControl; it stays null until the first call,
       /// and after that the same list is returned.
       /// </summary>
       private List<string> _allPossibleMcuDefines;
       /// <summary>
       /// Key-to-define pairs filled in the same pass as _allPossibleMcuDefines.
       /// </summary>
       private SortedList<string, string> _allPossibleMcuDefinesNameValuePairs;

       internal string buildWorkingDir;

       /// <summary>
       /// Stored in the map as the text "true" or "false"; any other stored value, or a missing
       /// key, reads as false.
       /// </summary>
       public bool ProgrammerInvalid { 
           get { return get("runtime.vm.programmer.invalid") == "true"?true:false; }
           set { base.put("runtime.vm.programmer.invalid", (value==true)?"true":"false"); }
       }

       /// <summary>
       /// These are map-backed properties, not fields, so putAll in the copy constructor also
       /// carries the name, description, source location and id.
       /// </summary>
       string _boardName { get { return get("runtime.vm.boardinfo.name"); } set { put("runtime.vm.boardinfo.name", value); } }
       string _boardDesc { get { return get("runtime.vm.boardinfo.desc"); } set { put("runtime.vm.boardinfo.desc", value); } }
       
       internal string BoardsTxtLocation { get { return get("runtime.vm.boardinfo.src_location"); } set { put("runtime.vm.boardinfo.src_location", value); } }
       
       string id { get { return get("runtime.vm.boardinfo.id"); } set { put("runtime.vm.boardinfo.id", value); } }
       public string DOT_H_FILENAME { get { return get("vm.core.include"); } set { put("vm.core.include", value); } }
       public MCUTargetPlatform TargetPlatform { get { return _targetPlatform; } set { _targetPlatform = value; } }
       public MCUTargetPackage TargetPackage { get { return _targetPackage; } set { _targetPackage = value; } }
       public MCUApplication Mcuapp
       {
           get { return _mcuapp; }
           set
           {
               _mcuapp = value;
               // Copies the application's settings in without overwriting keys the board already
               // has, so board values win over application defaults; assigning null throws here.
               putAllWhereNotExists(_mcuapp.getAll());
           }
       }

       public Visual.Micro.Utils.MCUPreferencesMap Properties { get { return this; } }


       /// <summary>
       /// Expects input in the form "VID_PID" and compares case-insensitively; returns false at
       /// once unless "vm.vid.0" is set. Example: with vid.0=0x2341 and pid.0=0x0043, the input
       /// "0X2341_0x0043" matches because both sides uppercase to "0X2341_0X0043".
       /// </summary>
       public bool Is_VID_PID_Valid(string inVIDPID)
       {
           if (string.IsNullOrEmpty(get("vm.vid." + 0.ToString())))
               return false;


           // Scans the numbered vid.N/pid.N pairs from 0 to 98 and stops at the first index
           // without a vid, so a gap hides every later pair.
           for (int i = 0; i < 99; i++)
           {
               var vid = get("vid." + i.ToString());
               var pid = get("pid." + i.ToString());

               if (string.IsNullOrEmpty(vid))
                   break;

               var Key = vid + "_" + pid;
               if (Key.ToUpper() == inVIDPID.ToUpper())
                   return true;
           }

           // Repeats the scan over the "vm."-prefixed pairs, with the same stop-at-first-gap rule.
           for (int i = 0; i < 99; i++)
           {
               var vid = get("vm.vid." + i.ToString());
               var pid = get("vm.pid." + i.ToString());

               if (string.IsNullOrEmpty(vid))
                   break;

               var Key = vid + "_" + pid;
               if (Key.ToUpper() == inVIDPID.ToUpper())
                   return true;
           }

           return false;
       }


       /// <summary>
       /// Joins the description, selected build values, id, package name and platform name with "|"
       /// and lowercases the result for case-insensitive matching; missing keys give empty
       /// segments. TargetPackage and TargetPlatform must be set.
       /// </summary>
       public string asFilterString()
       {
           return (this.BoardDesc + "|"
               + get("upload.tool") + "|"
               + get("bootloader.file") + "|"
               + get("build.mcu") + "|"
               + get("build.f_cpu") + "|"
               + get("build.board") + "|"
               + get("build.vid") + "|"
               + get("build.pid") + "|"
               + get("build.usb_product") + "|"
               + get("build.core") + "|"
               + get("build.variant") + "|"
               + get("build.board") + "|"
               + get("build.usb_flags") + "|"
               + this.getId() + "|"
               + this.TargetPackage.getName() + "|"
               + this.TargetPlatform.getName()).ToLower();
       }

       public string DbgStr_Millis
       {
           get
           {
               return "millis()";
           }
       }

       /// <summary>
       /// Writes each map entry as an attribute on the node; a failure on one key only skips that
       /// attribute, and the method returns true in every case.
       /// </summary>
       public bool ToXmlAttributes(XmlNode xBoard)
       {
           foreach (string k in Properties.Keys)
           {
               try
               {
                   xmlData.XmlHelper.SetAttribute(xBoard, k, (Properties[k]).ToString());
               }
               catch (Exception)
               {
               }
           }

           return true;

       }



       public bool HasProgrammer { get { if (_Programmer != null) return true; else return false; } }

       public MCUProgrammer Programmer { get { return _Programmer; } set { _Programmer = value; } }


       public string OriginalDefinition { get { return this.ToString(); } }

       public string PropertyValue(string sPropertyName)
       {
           return get(sPropertyName);
       }

       /// <summary>
       /// A variant counts as present when build.variant is set or, failing that, build.hardware is
       /// set.
       /// </summary>
       public bool HasVariant
       {
           get
           {
               var v = get("build.variant");
               if (v == "") v = get("build.hardware");
               if (v != "") return true;

               return false;
           }
       }


       /// <summary>
       /// Returns null when neither build.variant nor build.hardware is set, and "" when no
       /// candidate folder exists. Otherwise it returns the first existing folder from a fixed
       /// probe order and caches it under build.variant.vmresolved.full_path. Example:
       /// build.variant=arduino:standard first tries &lt;folder of platform
       /// "arduino"&gt;\variants\standard.
       /// </summary>
       public string boardVariantFullPath
       {
           get
           {
               var v = get("build.variant");
               if (v == "") v = get("build.hardware");

               if (v == "") //check for hardware irregularities 
               {
                   return null;
               }

               var path = get("build.variant.vmresolved.full_path");
               var pathsBased = get("build.variant.vmresolved.name");
               // The cache counts only when it was filled for the same unsplit variant value;
               // changing build.variant forces a fresh probe.
               if (path!="" && pathsBased == v) return path;


               // Clears the old path before probing so a result found for a different variant is
               // never returned, and records the unsplit name that the check above compares
               // against.
               put("build.variant.vmresolved.full_path", "");
               put("build.variant.vmresolved.name", v);


               IO.DirectoryInfo di;

               var tryPath = "";
               // not sure if newer ide has <vid:variants> format in board.txt  build.variant=<architecture>:armada_dx
               var splits = v.Split(':');
               string p_name = "";
               string p_value = v;
               // Package-qualified form "package:variant": the variant name becomes the part after
               // the colon, and the package name is kept for the platform lookup and the hardware
               // probes below.
               if (splits.Length > 1)
               {
                   p_name = splits[0];
                   p_value = splits[1];
                   v = p_value;
                   try
                   {
                       MCUTargetPlatform pl = null;
                       // Finds the platform named by the prefix; if that lookup fails or returns
                       // null, the catch falls through to the unqualified probes.
                       pl = this.Mcuapp.getTargetPlatform(p_name, this.TargetPlatform.Name);

                       tryPath = pl.folder.FullName + IO.Path.DirectorySeparatorChar.ToString() + "variants" + IO.Path.DirectorySeparatorChar.ToString() + p_value;
                       di = new IO.DirectoryInfo(tryPath);
                       if (di.Exists)
                       {
                           Properties.put("build.variant.vmresolved.full_path", di.FullName);
                           return di.FullName;
                       }
                   }
                   catch
                   {
                   }
               }

               //check local BOARD
               try
               {
                   // Second choice: a "variants" folder beside the boards file this board came
                   // from.
                   tryPath = BoardsTxtLocation + IO.Path.DirectorySeparatorChar.ToString() + "variants" + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }


               //check local BOARD BOARD
               try
               {
                   // Then a folder named after the variant directly beside the boards file.
                   tryPath = BoardsTxtLocation + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }


               //local master
               try
               {
                   // Then under the platform base path derived from build.core.
                   tryPath = BoardPlatformBasePath + IO.Path.DirectorySeparatorChar.ToString() + "variants" + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }


               //core master
               try
               {
                   // Reading CoreParentFolderFullPath resolves CoreFolder first, so the vmresolved
                   // parent keys exist before this path is built.
                   tryPath = CoreParentFolderFullPath + IO.Path.DirectorySeparatorChar.ToString() + "variants" + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }


               try
               {
                   // Then a "variants" folder inside the core folder itself.
                   tryPath = CoreFolder + IO.Path.DirectorySeparatorChar.ToString() + "variants" + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }



               try
               {
                   // Then a "variants" folder next to the folder that holds all cores.
                   tryPath = CoresParentFolderFullPath + IO.Path.DirectorySeparatorChar.ToString() + "variants" + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }


                //then in hardware
               try
               {
                   // Then under the IDE hardware folder and the package name; p_name is empty when
                   // the value had no prefix.
                   tryPath = Mcuapp.getHardwarePath() + IO.Path.DirectorySeparatorChar.ToString() + p_name + IO.Path.DirectorySeparatorChar.ToString() + "variants" + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }



               try
               {
                   // 1.8 path
                   tryPath = Mcuapp.getHardwarePath() + IO.Path.DirectorySeparatorChar.ToString() + p_name + IO.Path.DirectorySeparatorChar.ToString() + ArchitectureName + IO.Path.DirectorySeparatorChar.ToString()+ "variants" + IO.Path.DirectorySeparatorChar.ToString() + v;
                   di = new IO.DirectoryInfo(tryPath);
                   if (di.Exists)
                   {
                       Properties.put("build.variant.vmresolved.full_path", di.FullName);
                       return di.FullName;
                   }
               }
               catch
               {
               }



               // When nothing is found, full_path stays empty, so the cache check fails and the
               // next read probes again.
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
       /// An empty value counts as missing, so a key explicitly set to "" also yields defaultValue.
       /// </summary>
       public string get(string sPropertyName, string defaultValue)
       {
           var returnVal = get(sPropertyName);
           if (returnVal == "")
               returnVal = defaultValue;

           return returnVal;

       }


       /// <summary>
       /// Falls back to the same key prefixed with "ide.", e.g. "compiler.path" then
       /// "ide.compiler.path".
       /// </summary>
       public string getOrIDE(string sPropertyName)
       {
           var returnVal = get(sPropertyName);
           if (returnVal == "")
               returnVal = get("ide." + sPropertyName);

           return returnVal;
       }

       /// <summary>
       /// Returns "" for a missing key, a null value or any exception, so callers can test against
       /// "" instead of null.
       /// </summary>
       public string get(string sPropertyName)
       {
           try
           {
               if (!Properties.ContainsKey(sPropertyName))
                   return "";
               if (Properties[sPropertyName] == null)
                   return "";

               var val = Properties[sPropertyName].ToString();
               // For keys ending in build.core, only the text before the first colon is returned:
               // "arduino:avr" gives "arduino". A colon at index 0 is left alone. Use getNative to
               // see both parts.
               if (sPropertyName.EndsWith("build.core"))
               {

                   if (val.IndexOf(":") > 0) val = val.Substring(0, val.IndexOf(":"));
               }

               return val;

           }
           catch (Exception) { }

           return "";
       }

       /// <summary>
       /// Same as get without the build.core trimming; the core and platform resolvers use it
       /// because they need the part after the colon.
       /// </summary>
       public string getNative(string sPropertyName)
       {
           try
           {
               if (!Properties.ContainsKey(sPropertyName))
                   return "";
               if (Properties[sPropertyName] == null)
                   return "";

               return Properties[sPropertyName].ToString();

           }
           catch (Exception) { }

           return "";
       }


       public string BoardDesc { get { return this._boardDesc; } }

       public string BoardDescPretty
       {
           get
           {
               // Removes the space padding the map constructor adds, two spaces at a time: a run
               // of four spaces disappears, while a run of five leaves one space.
               return this._boardDesc.Replace("  ", "");
           }
       }

       public string BoardName { get { return this._boardName; } }

       /// <summary>
       /// Returns 0 when the key is missing or its value is not a whole number.
       /// </summary>
       public int getInteger(string attribute)
       {
           int iNumber = 0;

           int.TryParse(get(attribute), out iNumber);

           return iNumber;
       }

       /// <summary>
       /// Only the exact, case-sensitive values false, 0, no, off, -1 and the empty string are
       /// false; anything else is true, so "FALSE" or "No" reads as true.
       /// </summary>
       public bool getBoolean(string attribute)
       {
           string sNumber = get(attribute);

           if ((sNumber == "false") || (sNumber == "") || (sNumber == "0")
               || (sNumber == "no") || (sNumber == "off") || sNumber == "-1")
               return false;

           return true;

       }

       public string compiler_VID
       {
           get
           {
               // Returns the literal text "null" rather than an empty string when build.vid is
               // unset.
               if (get("build.vid") == "") return "null";
               else
                   return get("build.vid");
           }
       }
       public string compiler_PID
       {
           get
           {
               if (get("build.pid") == "") return "null";
               else
                   return get("build.pid");
           }
       }

       /// <summary>
       /// Uses the raw build.core value. With a prefix such as "pkg:core", it tries &lt;hardware
       /// path&gt;\pkg. If that folder is missing, it falls back to the folder of the boards file
       /// of the package's platform whose key matches ArchitectureName, or else of the package's
       /// first platform. If that lookup fails, the non-existent hardware path is returned. Without
       /// a prefix, it returns the boards file location.
       /// </summary>
       public string BoardPlatformBasePath
       {
           get
           {
               var core = getNative("build.core");
               var splits = core.Split(':');
               var path = "";

               if (splits.Length > 1)
               {
                   path = SketchBase.getHardwarePath() + IO.Path.DirectorySeparatorChar.ToString() + splits[0];
                   if (!IO.Directory.Exists(path))
                   {
                       MCUTargetPackage pkg = null;
                       MCUTargetPlatform plt = null;
                       try
                       {
                           pkg = Mcuapp.Packages[splits[0]];
                           if (pkg.platforms.Length != 0)
                           {
                               if (Mcuapp.Packages[splits[0]].getPlatforms().ContainsKey(ArchitectureName))
                                   plt = Mcuapp.Packages[splits[0]].getPlatforms()[ArchitectureName];
                               else
                                   plt = Mcuapp.Packages[splits[0]].platforms[0];
                           }

                           if (plt != null)
                               path = plt.boardsFile.DirectoryName;
                       }
                       catch
                       {
                       }
                   }
               }
               else
               {
                   path = BoardsTxtLocation;
               }

               return path;
           }
       }

       public string CoresParentFolderFullPath
       {
           get
           {
               // Reading CoreFolder is done for its side effect: it fills the vmresolved parent
               // keys that are checked next. The result is "" when the core could not be resolved.
               var coreFolder = CoreFolder;
               if (Properties.ContainsKey("build.core.coresparentfolder.vmresolved"))
                   return get("build.core.coresparentfolder.vmresolved");

               return "";
           }
       }

       public string CoreParentFolderFullPath
       {
           get
           {
               var coreFolder = CoreFolder;
               if (Properties.ContainsKey("build.core.parentfolder.vmresolved"))
                   return get("build.core.parentfolder.vmresolved");

               return "";
           }
       }

       /// <summary>
       /// On first success it caches the core folder, its parent and its grandparent, and also sets
       /// build.core.path. Example: a core at X\cores\arduino stores X\cores as the parent and X as
       /// the cores parent. A failed parse caches nothing, so the probes run again on the next
       /// read.
       /// </summary>
       public string CoreFolder
       {
           get
           {
               if (Properties.ContainsKey("build.core.vmresolved"))
                   return get("build.core.vmresolved");

               IO.DirectoryInfo di = coreFolderParse();
               if (di == null)
                   return "";

               put("build.core.vmresolved", di.FullName);
               put("build.core.parentfolder.vmresolved", di.Parent.FullName);
               put("build.core.coresparentfolder.vmresolved", di.Parent.Parent.FullName);
               put("build.core.path", di.FullName);
               return di.FullName;
           }
       }

       /// <summary>
       /// Probes candidate core folders in a fixed order and returns the first that exists, or
       /// null.
       /// </summary>
       private IO.DirectoryInfo coreFolderParse()
       {
           IO.DirectoryInfo di;
           var sep = IO.Path.DirectorySeparatorChar.ToString();
           string core = getNative("build.core");

           try
           {
               // First choice: build.cores.path joined with the raw build.core value, including
               // any prefix.
               if (get("build.cores.path") != "")
               {
                   var coresPath = getMergeAndToString("build.cores.path");
                   di = new IO.DirectoryInfo(coresPath + sep + core);
                   if (di.Exists) return di;
               }
           }
           catch
           {
           }

           // For a "package:core" value, the core name becomes the part after the colon; the
           // platform base folder is tried first, then the package's platform named like
           // TargetPlatform.
           var splits = core.Split(':');
           if (splits.Length > 1)
           {
               core = splits[1];

               if (TargetPlatform != null && TargetPlatform.ideHardwarePlatformBaseFolderFullName != null)
               {
                   var platformCore = IO.Path.Combine(TargetPlatform.ideHardwarePlatformBaseFolderFullName, "cores" + sep + core);
                   if (IO.Directory.Exists(platformCore))
                       return new IO.DirectoryInfo(platformCore);
               }

               try
               {
                   if (Mcuapp.Packages[splits[0]]._platforms.ContainsKey(TargetPlatform.Name))
                   {
                       di = new IO.DirectoryInfo(Mcuapp.Packages[splits[0]]._platforms[TargetPlatform.Name].folder.FullName + sep + "cores" + sep + core);
                       if (di.Exists) return di;
                   }
               }
               catch
               {
               }
           }

           // From here the probes run for prefixed and unprefixed values alike; for an unprefixed
           // value, splits[0] is the whole core name.
           di = new IO.DirectoryInfo(BoardPlatformBasePath + sep + "cores" + sep + core);
           if (di.Exists) return di;

           di = new IO.DirectoryInfo(SketchBase.getHardwarePath() + sep + splits[0] + sep + "cores" + sep + core);
           if (di.Exists) return di;

           di = new IO.DirectoryInfo(SketchBase.getHardwarePath() + sep + core + sep + "cores" + sep + core);
           if (di.Exists) return di;

           if (_targetPlatform != null)
           {
               // Hardware folder, core name, target platform name, then cores\core.
               di = new IO.DirectoryInfo(SketchBase.getHardwarePath() + sep + core + @"\" + _targetPlatform.Name + sep + "cores" + sep + core);
               if (di.Exists) return di;
           }

           di = new IO.DirectoryInfo(SketchBase.getHardwarePath() + sep + core + @"\" + ArchitectureName + sep + "cores" + sep + core);
           if (di.Exists) return di;

           try
           {
               // Then the package's platform keyed by ArchitectureName; a package missing from
               // Packages throws, and the catch moves on.
               if (Mcuapp.Packages[splits[0]]._platforms.ContainsKey(ArchitectureName))
               {
                   di = new IO.DirectoryInfo(Mcuapp.Packages[splits[0]]._platforms[ArchitectureName].folder.FullName + sep + "cores" + sep + core);
                   if (di.Exists) return di;
               }
           }
           catch
           {
           }

           try
           {
               var packageName = splits[0];
               if (!string.IsNullOrEmpty(packageName))
               {
                   if (Mcuapp.Packages.ContainsKey(packageName))
                   {
                       if (Mcuapp.Packages[packageName]._platforms.ContainsKey(ArchitectureName))
                       {
                           // Blocks that index splits[1] can only succeed for prefixed values; for
                           // an unprefixed value the index throws and the catch skips to the next
                           // probe.
                           di = new IO.DirectoryInfo(Mcuapp.Packages[splits[0]]._platforms[ArchitectureName].folder.FullName + sep + "cores" + sep + splits[1]);
                           if (di.Exists) return di;
                       }
                   }
               }
           }
           catch
           {
           }

           try
           {
               // Then the first platform of the named package, whatever its architecture.
               di = new IO.DirectoryInfo(Mcuapp.Packages[splits[0]].platforms.First().folder.FullName + sep + "cores" + sep + core);
               if (di.Exists) return di;
           }
           catch
           {
           }

           try
           {
               di = new IO.DirectoryInfo(Mcuapp.Packages[splits[0]].platforms.First().folder.FullName + sep + "cores" + sep + splits[1]);
               if (di.Exists) return di;
           }
           catch
           {
           }

           try
           {
               // Last resort: the first platform of the first package in the application,
               // unrelated to this board's package.
               di = new IO.DirectoryInfo(Mcuapp.Packages.First().Value.platforms.First().folder.FullName + sep + "cores" + sep + core);
               if (di.Exists) return di;
           }
           catch
           {
           }

           try
           {
               di = new IO.DirectoryInfo(Mcuapp.Packages.First().Value.platforms.First().folder.FullName + sep + "cores" + sep + splits[1]);
               if (di.Exists) return di;
           }
           catch
           {
           }

           return null;
       }




       /// <summary>
       /// Toolchain results cached by ArchitectureCodeEditorIncludeFolders; the flag is set once
       /// probing starts, so probing never repeats.
       /// </summary>
       string toolchain_gcc_version = "";
       string toolchain_codeeditor_include_paths = "";
       bool toolchain_codeeditor_include_paths_resolved = false;

       #region boardres

       public bool HasInvalidVIDPIDs = false;

       /// <summary>
       /// Copies every map entry, then sets Mcuapp, whose setter adds only application keys the
       /// board lacks. _Src and _txt are shared by reference, not duplicated.
       /// </summary>
       public Board(Board brd)
       {

           _Src = brd._Src;
           _txt = brd._txt;
           putAll(brd);
           this.Mcuapp = brd.Mcuapp;
           this.TargetPackage = brd.TargetPackage;
           this.TargetPlatform = brd.TargetPlatform;
       }

       internal Board(MCUPreferencesMap pmap, string bName, string boardsTxtlocation, MCUTargetPackage pkg, MCUTargetPlatform plt, MCUApplication mcuApp)
       {

           // The map is filled before Mcuapp is assigned, so the board's keys take precedence over
           // the application's.
           putAll(pmap);

           id = bName;
           this.TargetPackage = pkg;
           this.TargetPlatform = plt;
           this.Mcuapp = mcuApp;

           put("runtime.vm.boardinfo.name", bName);

           // Builds the padded description from the "name" value; any failure in measuring falls
           // back to padding with spaces.
           string desc = get("name");
           try
           {

               Font f = new Font(SketchBase.VS_ENV_Font, SketchBase.VS_ENV_FontSize);
               SizeF descSize = new SizeF(); ;
               SizeF spaceSize = new SizeF();


               // Measures text on a Graphics for the zero window handle, with the editor font and
               // size.
               Graphics g = Graphics.FromHwndInternal(IntPtr.Zero);
               spaceSize = g.MeasureString(" ", f);
               descSize = g.MeasureString(desc, f);


               // Target width is 500 units scaled by horizontal DPI over 100, e.g. 480 at 96 DPI.
               float dpi = g.DpiX / 100;
               float width = 500 * dpi;

               // Each pass drops the trailing bar and appends a space plus a new bar, so the text
               // grows by one space per pass. The bar keeps the added trailing spaces counted in
               // the measured width. The last bar is trimmed after the loop.
               while (descSize.Width + spaceSize.Width < width)
               {

                   desc = desc.TrimEnd('|');
                   desc += " |";
                   descSize = g.MeasureString(desc, f);


               }
               //do not mind the extra |
               desc = desc.TrimEnd('|');


           }
           catch (Exception)
           {
               // Fallback pad to 100 characters; longer descriptions are left as they are.
               if (desc.Length < 100) desc = desc.PadRight(100);

           }

           // The board id in brackets follows the padding, e.g. "Arduino Uno      (uno)".
           desc = desc + " (" + bName + ")";
           put("runtime.vm.boardinfo.desc", desc);

           put("runtime.vm.boardinfo.src_location", boardsTxtlocation);

       }

       public string getId() { return id; }

       /// <summary>
       /// Parses boards.txt-style lines. Each line containing "=" is split at its first "=". A line
       /// whose first dot begins ".name=" sets the board name and description: "uno.name=Arduino
       /// Uno" gives name "uno". Later keys lose the "uno." prefix: "uno.build.mcu=atmega328p" is
       /// stored as "build.mcu".
       /// </summary>
       internal Board(List<string> txtLines, string boardsTxtlocation)
       {
           BoardsTxtLocation = boardsTxtlocation;
           _txt = new IO.StringWriter();
           _Src = txtLines;


           foreach (string l in _Src)
           {
               _txt.WriteLine(l);

               if (l.IndexOf("=") == -1)
                   continue;


               string[] arrs = new string[2];
               arrs[0] = l.Substring(0, l.IndexOf("="));
               arrs[1] = l.Substring(l.IndexOf("=") + 1);

               if (l.IndexOf(".name=") != -1 && l.IndexOf(".") == l.IndexOf(".name="))
               {
                   _boardName = arrs[0].Replace(".name", "");
                   _boardDesc = arrs[1];
               }


               if (arrs.Length == 2)
               {
                   Properties.Add(arrs[0].Replace(_boardName + ".", ""), arrs[1]);
               }



           }

           // Picks the core header by checking which file exists in CoreFolder, testing
           // "arduino.h" and then "wprogram.h"; if neither is found it uses "Arduino.h".
           if (IO.File.Exists(CoreFolder + @"\arduino.h"))
               DOT_H_FILENAME = "arduino.h";
           else if (IO.File.Exists(CoreFolder + @"\wprogram.h"))
               DOT_H_FILENAME = "wprogram.h";
           else
               DOT_H_FILENAME = "Arduino.h";
       }

       /// <summary>
       /// Adds build.board only when it is absent: the platform id, "_" and the board id,
       /// uppercased, e.g. "avr" and "uno" give "AVR_UNO". TargetPlatform must be set.
       /// </summary>
       internal void setDefaults()
       {
           if (!this.ContainsKey("build.board"))
           {

               string bs = this.TargetPlatform.getId() + "_" + id;
               bs = bs.ToUpper();
               put("build.board", bs);

           }
       }

       /// <summary>
       /// True when bootloader.file is set. Otherwise it drops any "package:" prefix from
       /// upload.tool and looks for a bootloader pattern for that tool, e.g. "arduino:avrdude"
       /// checks tools.avrdude.bootloader.pattern.
       /// </summary>
       public bool CanBurnBootloader
       {

           get
           {
               if (get("bootloader.file") != "") return true;
               else
               {
                   try
                   {
                       string sTool = get("upload.tool");
                       var arr = sTool.Split(':');
                       if (arr.Length > 1) sTool = arr[1];

                       var pattern = get(string.Format("tools.{0}.bootloader.pattern", sTool));
                       if (!string.IsNullOrEmpty(pattern))
                       {
                           return true;
                       }
                   }
                   catch
                   {

                   }


                   return false;
               }
           }
       }

       public string ToolChainVersion
       {

           get
           {
               // The gcc version is filled only by the folder-probing branch of
               // ArchitectureCodeEditorIncludeFolders. When intellisense.include.paths is set,
               // that branch is not reached and this returns "".
               if (!toolchain_codeeditor_include_paths_resolved)
               {
                   //resolve toolchain versions and cache
                   var s = ArchitectureCodeEditorIncludeFolders;
               }

               return toolchain_gcc_version;
           }
       }

       public void LoadDiscoverersIfRequired()
       {
           try
           {
               // Registers this board with the discovery manager; any failure is ignored.
               SketchBase.discoveryManager.AddPluggable(this);
           }
           catch (Exception)
           {
           }
       }




       /// <summary>
       /// Has three outcomes: an explicit intellisense.include.paths value, a previously cached
       /// probe result, or a one-time probe of the toolchain folders.
       /// </summary>
       public string ArchitectureCodeEditorIncludeFolders
       {
           get
           {
               if (get("intellisense.include.paths") == "")
               {
                   // When only runtime.hardware.path is known, stores a placeholder referencing
                   // it, so the merge below expands it now and on later reads.
                   if (get("runtime.hardware.path") != "")
                   {
                       put("intellisense.include.paths", "{runtime.hardware.path}");
                   }
               }

               if (get("intellisense.include.paths") != "")
               {
                   var ss = getMergeAndToString("intellisense.include.paths");

                   // When getIdeVersion reports 106010 or higher, rewrites the avr toolchain
                   // folder name inside the merged paths; forward slashes are then turned into
                   // backslashes.
                   if (Mcuapp.getIdeVersion() >= 106010)
                   {
                       if (ss.Contains("avr\\4.8.1"))
                           ss = ss.Replace(@"avr\4.8.1", @"avr\4.9.2");
                   }

                   return ss.Replace("/", "\\");


               }
               else if (toolchain_codeeditor_include_paths_resolved) return toolchain_codeeditor_include_paths;
               else
               {
                   // Set before probing, so a failed or partial probe is not retried. Early
                   // returns inside the try hand back the partial list without storing it, so
                   // later reads get the stored value, which is still empty.
                   toolchain_codeeditor_include_paths_resolved = true;

                   string response = "";
                   try
                   {
                       #region find build toolchain

                       // 04/06/2014 -changed to delegate to this code to the same structure as the builder
                       var rootFol = ToolsArchitectureBasePath;
                       if (rootFol == "")
                           if (get("build.toolset") != "")
                           {
                               if (get("build.toolset").ToLower() == "cygwin")
                               {
                                   rootFol = SketchBase.GlobalProperties.CygwinBinDirectory;
                                   if (rootFol == "")
                                       return response;
                               }
                           }


                       // rootFol is the toolchain bin folder, so its parent is the toolchain root.
                       // Example: a parent named "g++_arm_none_eabi" gives ver "arm-none-eabi",
                       // and <root>\arm-none-eabi\include is added.
                       IO.DirectoryInfo di = new IO.DirectoryInfo(rootFol);
                       di = di.Parent;

                       var ver = di.Name.Replace("g++_", "").Replace("_", "-");

                       response += di.FullName + @"\" + ver + @"\include;";
                       var parentName = di.Parent.Name;

                       var x = IO.Path.Combine(di.Parent.FullName, ver + @"\" + parentName.Replace("-gcc", ""));

                       if (IO.Directory.Exists(x))
                       {
                           response += x + @"\include;";
                       }

                       di = new IO.DirectoryInfo(di.FullName + @"\lib");
                       if (!di.Exists) return response;

                       di = new IO.DirectoryInfo(di.FullName + @"\gcc");
                       if (!di.Exists) return response;

                       if (di.GetDirectories().Length == 0) return response;

                       // Descends lib\gcc\<first subfolder>\<first subfolder>. The last name must
                       // have at least three dot-separated parts, e.g. "5.4.0", before it is taken
                       // as the gcc version.
                       di = di.GetDirectories()[0];
                       if (di.GetDirectories().Length == 0) return response;

                       di = di.GetDirectories()[0];


                       if (di.Name.Split('.').Length < 3) return response;

                       this.toolchain_gcc_version = di.Name;

                       if (di.GetDirectories("include").Length == 1)
                       {

                           response += di.GetDirectories("include")[0].FullName + ";";
                           // The include folder is added twice, with and without a trailing
                           // backslash.
                           response += di.GetDirectories("include")[0].FullName + @"\;";
                       }
                       #endregion

                   }
                   catch (Exception)
                   {

                   }

                   var architecture = get("vm.platformname.name");
                   var boardsource_path = get("vm.boardsource.path");

                   // For the "sam" platform name, adds fixed system include folders under
                   // vm.boardsource.path.
                   if (architecture == "sam")
                   {

                       response += boardsource_path + @"\system\CMSIS\CMSIS\Include\;";
                       response += boardsource_path + @"\system\CMSIS\Device\ATMEL\;";
                       response += boardsource_path + @"\system\lib" + architecture + ";";
                       response += boardsource_path + @"\system\lib" + architecture + @"\include;";

                   }


                   this.toolchain_codeeditor_include_paths = response;
                   return toolchain_codeeditor_include_paths;

               }
           }
       }

       /// <summary>
       /// build.architecture wins. Otherwise the parent folder name of an existing compiler.path is
       /// used and cached, e.g. ...\tools\avr\bin gives "avr". Failing that, ide.default.platform
       /// from Mcuapp is used, then "avr"; these last two are not cached.
       /// </summary>
       public string ArchitectureName
       {
           get
           {
               if (get("build.architecture") != "") return get("build.architecture");
               else
               {
                   if (get("compiler.path") != "")
                   {

                       var compilerName = this.getMergeAndToString("compiler.path");

                       var di = new IO.DirectoryInfo(compilerName);
                       if (di.Exists)
                       {
                           // Also caches the compiler and tools folders, which
                           // _ToolsArchitectureBasePath reuses.
                           put("build.architecture", di.Parent.Name);
                           put("vmresolved.compiler.path", di.FullName);
                           put("vmresolved.tools.path", di.Parent.FullName);
                           return get("build.architecture");
                       }
                   }



                   var Family = "";

                   Family = "";
                   if (Mcuapp != null)
                       Family = Mcuapp.get("ide.default.platform");

                   if (string.IsNullOrEmpty(Family)) Family = "avr";



                   return Family;

               }
           }
       }


       public string ToolsBasePath
       {
           get
           {
               return SketchBase.AppToolsRootPath;
           }
       }


       public string ToolsArchitectureBasePath
       {

           get
           {
               var bPath = _ToolsArchitectureBasePath;

               // Every read republishes the path as a process environment variable, so child
               // processes and later expansions see the current value.
               Environment.SetEnvironmentVariable("SKETCH_TOOLCHAIN_PATH", bPath, EnvironmentVariableTarget.Process);

               return bPath;
           }

       }

       /// <summary>
       /// Resolution order: build.toolchain.path, cygwin, compiler.path, WinAVR for avr, sketchbook
       /// tools, application tools, then the cached compiler path. Only the last three probes
       /// guarantee a trailing backslash or "" when the folder is missing; the tool path members
       /// append executable names straight after it.
       /// </summary>
       public string _ToolsArchitectureBasePath
       {
           get
           {

               if (Properties.ContainsKey("build.toolchain.path"))
               {
                   // Both variables are set before expansion so values such as
                   // "%SKETCH_HARDWARE_PATH%\tools\bin" resolve.
                   Environment.SetEnvironmentVariable("SKETCH_HARDWARE_PATH", SketchBase.getHardwarePath(), EnvironmentVariableTarget.Process);
                   Environment.SetEnvironmentVariable("SKETCH_BOOK_PATH", Mcuapp.getSketchbookFolder().FullName, EnvironmentVariableTarget.Process);
                   return Environment.ExpandEnvironmentVariables(get("build.toolchain.path"));

               }



               if (get("toolchain.name").ToLower() == "cygwin")
               {
                   if (SketchBase.GlobalProperties.CygwinDirectory != "")
                   {
                       return Environment.ExpandEnvironmentVariables(SketchBase.GlobalProperties.CygwinBinDirectory);
                   }
               }

               // Used only when getIdeVersion reports 150 or higher.
               if (get("compiler.path") != "" && Mcuapp.getIdeVersion() >= 150)
                   return Environment.ExpandEnvironmentVariables(getMergeAndToString("compiler.path"));



               if (ArchitectureName == "avr")
                   if (SketchBase.GlobalProperties.WinAvrBinLocation != "")
                       return SketchBase.GlobalProperties.WinAvrBinLocation + @"\";


               IO.DirectoryInfo di = new IO.DirectoryInfo(Mcuapp.getSketchbookFolder().FullName + @"\hardware\tools\" + ArchitectureName + @"\bin");
               if (!di.Exists) di = new IO.DirectoryInfo(SketchBase.AppToolsRootPath + @"\" + ArchitectureName + @"\bin");

               //if cached info then try it
               if (!string.IsNullOrEmpty(get("vmresolved.compiler.path")))
                   di = new IO.DirectoryInfo(get("vmresolved.compiler.path"));

               if (!di.Exists)
               {
                   return "";
               }
               else if (!di.FullName.EndsWith(@"\")) return di.FullName + @"\";
               else return di.FullName;

           }

       }



       public string gPlusPlus_CompilerLocation
       {
           get
           {
               // Falls back to the avr tool name when the board does not name one; "?" in the name
               // is replaced by the toolchain major digit.
               var baseName = get("build.command.g++", "avr-g++");
               return ToolsArchitectureBasePath + convertToolNameVersion(baseName);
           }
       }



       public string ar_BuilderLocation
       {
           get
           {
               // ar, objcopy and objdump names are appended as is, with no "?" substitution.
               var baseName = get("build.command.ar", "avr-ar");
               return ToolsArchitectureBasePath + baseName;
           }
       }



       public string objcopy_BuilderLocation
       {
           get
           {
               var baseName = get("build.command.objcopy", "avr-objcopy");
               return ToolsArchitectureBasePath + baseName;
           }
       }

       public string objdump_BuilderLocation
       {
           get
           {
               var baseName = get("build.command.objdump", "avr-objdump");
               return ToolsArchitectureBasePath + baseName;
           }
       }

       public bool ignoreSerialDuringUpload
       {
           get
           {

               // Accepts either key spelling; only the exact value "true" counts.
               if (get("upload.serial.ignore") == "true"
                   || get("upload.serial_ignore") == "true")
                   return true;

               return false;
           }
       }


       public string size_BuilderLocation
       {
           get
           {
               var baseName = get("build.command.size", "avr-size");
               return ToolsArchitectureBasePath + convertToolNameVersion(baseName);
           }
       }

       /// <summary>
       /// Replaces every "?" with the first character of ToolChainVersion, e.g. version "5.4.0"
       /// turns "gcc-?" into "gcc-5". The name is unchanged when no version is known.
       /// </summary>
       private string convertToolNameVersion(string sName)
       {
           if (ToolChainVersion == "") return sName;
           string v = ToolChainVersion.Substring(0, 1);

           return sName.Replace("?", v); ;
       }

       public string link_CompilerLocation
       {
           get
           {
               string t = get("build.command.link");
               // With no separate link command, linking uses the gcc path.
               if (t == "")
                   return gcc_CompilerLocation;
               return ToolsArchitectureBasePath + convertToolNameVersion(t);
           }
       }

       public string gcc_CompilerLocation
       {
           get
           {
               var baseName = get("build.command.gcc", "avr-gcc");
               return ToolsArchitectureBasePath + convertToolNameVersion(baseName);
           }
       }

       /// <summary>
       /// Empty when either exclude key is "true". build.cpu produces "-mcpu=cortex-m3" style
       /// output; otherwise "-mmcu=" is followed by build.mcu, which may be empty.
       /// </summary>
       public string BuilderMcuString
       {
           get
           {
               if (get("build.mcu.exclude") == "true" 
                   || get("build.ccu.exclude") == "true")
                   return "";

            
               if (get("build.cpu") != "") return "-mcpu=" + get("build.cpu");

               return "-mmcu=" + get("build.mcu");
           }
       }
       public string uploaderWrapper_BuilderLocation
       {
           get
           {
               // Looks for "<name>.exe" in the application tools folder. Reading this property
               // shows a message box when the file is missing, then returns "".
               string sExeName = get("upload.avrdude_wrapper");
               if (sExeName == "") return "";

               IO.FileInfo fi = new IO.FileInfo(ToolsBasePath + IO.Path.DirectorySeparatorChar.ToString() + sExeName + ".exe");
               if (fi.Exists) return fi.FullName;
               else
               {
                   SketchBase.showMsgBoxInformation("Uploader wrapper not found\r\n\r\n" + fi.FullName, "Unable to start upload");
                   return "";

               }
           }
       }

       public string BuilderPostCompilScriptEXE
       {
           get
           {
               // Same lookup and message-box behaviour as the uploader wrapper, for the
               // post-compile executable.
               string sExeName = get("build.post_compile_script");
               if (sExeName == "") return "";




               IO.FileInfo fi = new IO.FileInfo(ToolsBasePath + IO.Path.DirectorySeparatorChar.ToString() + sExeName + ".exe");
               if (fi.Exists) return fi.FullName;
               else
               {
                   SketchBase.showMsgBoxInformation("Post compiler script not found\r\n\r\n" + fi.FullName, "post compiler exe not found");
                   return "";
               }
           }
       }


       /// <summary>
       /// Collects defines from every key containing "build.define", with a leading "-D" removed,
       /// and from every key containing "build.f_cpu", as "F_CPU=&lt;value&gt;", e.g. 16000000L
       /// gives "F_CPU=16000000L". The first result is cached, even when an exception stopped the
       /// scan partway.
       /// </summary>
       public List<string> GetAllPossibleMcuDefinesForCacheControl()
       {

           if (_allPossibleMcuDefines != null)
               return _allPossibleMcuDefines;

           _allPossibleMcuDefines = new List<string>();
           _allPossibleMcuDefinesNameValuePairs = new SortedList<string, string>();

           try
           {
               // Quick check on the map's text form; if neither key name appears, the empty list
               // is returned and cached.
               if (this.ToString().IndexOf("build.define") == -1 && this.ToString().IndexOf("build.f_cpu") == -1)
                   return _allPossibleMcuDefines;


               foreach (string cat in this.Properties.Keys)
               {
                   if (Properties[cat] == null)
                       continue;


                   var v = Properties[cat].ToString();

                   if (cat.ToLower().IndexOf("build.define") > -1)
                   {
                       if (v.ToString().ToUpper().StartsWith("-D"))
                           v = v.Substring(2);


                       _allPossibleMcuDefinesNameValuePairs.Add(cat, v);
                       _allPossibleMcuDefines.Add(v);
                   }
                   else if (cat.ToLower().IndexOf("build.f_cpu") > -1)
                   {
                       _allPossibleMcuDefinesNameValuePairs.Add(cat, "F_CPU=" + v);
                       _allPossibleMcuDefines.Add("F_CPU=" + v);
                   }


               }
           }
           catch
           {
           }


           return _allPossibleMcuDefines;

       }



       public List<string> GetIncludePathsFromCompilerProperty()
       {
           // Works on a copy so that merging extra_flags and build.vm.extra_flags for the recipe
           // does not change this board's map.
           var temp_props = new Visual.Micro.Utils.MCUPreferencesMap(this);


           var extra_flags = temp_props.get("extra_flags");
           var more_extra_flags = temp_props.get("build.vm.extra_flags");
           extra_flags = (extra_flags + " " + more_extra_flags).Trim();
           temp_props.put("extra_flags", extra_flags);



           var includePaths = new List<string>();
           var recipe = temp_props.getMergeAndToString("recipe.cpp.o.pattern");




           // Matches a quoted run opened and closed by the same quote character, allowing
           // backslash escapes inside.
           Regex re = new Regex("([\"'])(\\\\?.)*?\\1");

           foreach (Match m in re.Matches(recipe))
           {
               var value = m.Value;



               value = value.Replace("-iprefix", "-i");

               // Case one: a quoted path right after "-I", e.g. -I"C:\inc" gives C:\inc.
               if (m.Index > 2 && recipe.Substring(m.Index - 2, 2).ToLower() == "-i")
               {
                   includePaths.Add(m.Value.Trim('"'));
               }
               else if (m.Value.ToLower().StartsWith(@"""-i") && m.Value.EndsWith(@""""))
               {
                   string s = value;

                   s = s.Substring(3);
                   s = s.Trim('"');

                   if (!string.IsNullOrEmpty(s))
                       includePaths.Add(s.Replace("//", "/").Replace("/", @"\"));

               }
           }


           return includePaths;
       }

       /// <summary>
       /// Splits the expanded recipe on spaces and keeps tokens that start with "-D", with that
       /// prefix removed. A quoted value containing a space is therefore split across tokens.
       /// </summary>
       public List<string> GetDefinesFromCompilerProperty(bool allowCompilerStringDefines)
       {
           var defineNames = new List<string>();

           try
           {
               var s = getMergeAndToString("recipe.cpp.o.pattern");
               var r = s.Split(' ');

               foreach (string rr in r)
               {
                   if (rr.IndexOf("-D") == 0)
                   {
                       var rs = rr;
                       try
                       {
                           // When string values are not allowed, a quoted value is replaced:
                           // -DUSB_PRODUCT="Uno" becomes USB_PRODUCT="[quoted_string]".
                           if (rs.IndexOf("\"") > -1 && rs.IndexOf("=") != -1)
                           {
                               if (!allowCompilerStringDefines)
                               {
                                   rs = rs.Split('=')[0];
                                   rs += "=\"[quoted_string]\"";
                               }
                           }
                       }
                       catch
                       {
                       }

                       defineNames.Add(rs.Substring(2));
                   }
               }
           }
           catch
           {
           }



           return defineNames;
       }

       public string BuilderLinkerScriptOption
       {
           get
           {
               if (get("build.linkscript") == "") return "";
               // Resolves the script relative to CoreFolder. A missing file shows a message, but
               // the -T option is still returned with the unresolved path.
               IO.FileInfo fi = new IO.FileInfo(CoreFolder + IO.Path.DirectorySeparatorChar.ToString() + get("build.linkscript"));
               if (!fi.Exists)
               {
                   SketchBase.showMsgBoxInformation("The linker script can not be found for this board\r\n\r\n" + fi.FullName, "Build Error - Linker Script Not Found");
               }

               return "-T\"" + fi.FullName + "\"";
           }
       }


       public string AdditionalSCompilerOptionsString
       {
           get
           {
               // General build.optionN values followed by the assembler-specific build.soptionN
               // values.
               return AdditionalBuildOptionsString + " " + AdditionalOptionsString("build.soption");
           }


       }
       public string AdditionalCCompilerOptionsString
       {
           get
           {
               return AdditionalBuildOptionsString + " " + AdditionalOptionsString("build.coption");
           }

       }
       public string AdditionalCppCompilerOptionsString
       {
           get
           {
               return AdditionalBuildOptionsString + " " + AdditionalOptionsString("build.cppoption");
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

       string AdditionalBuildOptionsString
       {


           get
           {
               return AdditionalOptionsString("build.option");
           }

       }


       /// <summary>
       /// Appends to the caller's list every build.optionN value that starts with "-D", after
       /// expanding environment variables and removing all "-D" occurrences. Scanning stops at the
       /// first unset number, and the method returns true in every case.
       /// </summary>
       public bool getPreProcessorsForCodeSense(List<string> preProcList)
       {
           int i = 1;
           string sKey = "build.option" + i.ToString();

           while (get(sKey) != "")
           {
               var sOption = get(sKey);
               if (sOption.TrimStart().IndexOf("-D") == 0)
                   preProcList.Add(Environment.ExpandEnvironmentVariables(sOption).Replace("-D", ""));

               i++;
               sKey = "build.option" + i.ToString();
           }
           return true;
       }

       /// <summary>
       /// Joins numbered values starting at 1, each prefixed with a space, and stops at the first
       /// gap: with option1, option2 and option4 set, option4 is left out and the result is " a b".
       /// </summary>
       string AdditionalOptionsString(string sRootPropertyName)
       {

           IO.StringWriter sbw = new IO.StringWriter();

           int i = 1;
           string sKey = sRootPropertyName + i.ToString();

           while (get(sKey) != "")
           {
               sbw.Write(" " + get(sKey));
               i++;
               sKey = sRootPropertyName + i.ToString();
           }

           return sbw.ToString();
       }
       #endregion
   }
}
