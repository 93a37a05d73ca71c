/*
 * Represents a library folder on disk and builds one from a directory. createLibrary picks the
 * layout: a legacy layout (no library.properties or no src folder) compiles from the root, and a
 * newer layout compiles from src with an optional arch folder. It then fills the metadata through
 * the PopulateLibProperties overloads, which all end in the map overload. Other members tell a
 * build which source folders fit given architectures, which headers exist and whether a named
 * header is present. The class can also copy a library elsewhere and reload it from there, write
 * its metadata back as properties text, and generate an MSBuild shared items (.vcxitems) project
 * listing its files.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Visual.Micro.Utils;

namespace Visual.Micro.TorneZaAPI
{
    /// <summary>
    /// Most state lives in fields declared on the base class (name, folder, srcFolder, archFolder
    /// and the metadata strings and lists); the factory methods here are what set them.
    /// </summary>
    public class SketchLibrary : Visual.Micro.ContentAPI.contributions.libraries.ContributedLibrary
    {
        public virtual List<String> getTypes() { return types; }

        public void setTypes(List<String> types)
        {
            this.types = types;
        }

        public int HeaderCount = 0;

        private static List<String> MANDATORY_PROPERTIES = new List<String>(new string[] { "architectures" });

        private static List<String> OPTIONAL_FOLDERS = new List<String>(new string[] { "arch", "examples", "extras", "src", "utility" });

        private static List<String> OPTIONAL_FILES = new List<String>(new string[] { "keywords.txt", "library.properties", "library.json" });

        private static List<String> CATEGORIES = new List<String>(new string[] { "Display", "Communication", "Signal Input/Output", "Sensors", "Device Control", "Timing", "Data Storage", "Data Processing", "Other", "Uncategorized" });

        //--Legacy Properties
        public bool isMissingLibFallBack = false;
        /// <summary>
        /// True for the legacy layout; set by createLibrary and read through isPre15Lib, which
        /// widens where ContainsHeader searches.
        /// </summary>
        internal bool pre15Lib = false;



        /// <summary>
        /// Copies every file of the library to destParentPath\name, or to
        /// destParentPath\name\version\name when cloneVersioning is set. For example, parent
        /// C:\libs, name Servo and version 1.2.0 give C:\libs\Servo\1.2.0\Servo. If the destination
        /// already exists, nothing is copied and the existing folder is reused. The result is a new
        /// library detected from the destination, so its layout and properties are re-read there.
        /// </summary>
        public SketchLibrary CloneLibraryIntoNewFolder(string destParentPath, bool cloneVersioning)
        {
            string origFolder = folder.FullName;

            string destFolder = destParentPath + System.IO.Path.DirectorySeparatorChar + name;
            if (cloneVersioning)
            {
                destFolder = destFolder + System.IO.Path.DirectorySeparatorChar + getVersion() + System.IO.Path.DirectorySeparatorChar + name;
            }
            if (!Directory.Exists(destFolder))
            {
                string[] sourceFiles = Directory.GetFiles(origFolder, "*", SearchOption.AllDirectories);
                foreach (string sourceFile in sourceFiles)
                {
                    // Skips generated .vcxitems project files and any file whose path below the
                    // source root contains a segment starting with a dot.
                    if ((sourceFile.EndsWith("vcxitems")) || ((sourceFile.Substring(origFolder.Length).Contains(@"\."))))
                    {
                        continue;
                    }
                    // Keeps the source's relative path by stripping the source root and appending
                    // the remainder to destFolder.
                    string destFile = destFolder + sourceFile.Replace(origFolder, "");
                    string destDir = Path.GetDirectoryName(destFile);
                    // Subdirectories are created on demand because only files are enumerated.
                    // File.Copy is called without overwrite, so an existing target file throws.
                    if (!Directory.Exists(destDir))
                        Directory.CreateDirectory(destDir);
                    File.Copy(sourceFile, destFile);
                }
            }

            //does not have a library.properties, add legacy one here.
            try
            {
                // Gives the clone a library.properties made from generated defaults when it has
                // none. Any I/O failure here is swallowed and detection still runs.
                if (!File.Exists(Path.Combine(destFolder, "library.properties")))
                {
                    File.WriteAllLines(Path.Combine(destFolder, "library.properties"), makeDefaultLibPropertiesString());
                }

            }
            catch (Exception)
            {

            }

            // Full detection runs on the copy, so this can return null when the copy has
            // library.properties and src but no header directly in src.
            return create(new DirectoryInfo(destFolder));


        }

        public virtual string getChecksum()
        {
            return null;
        }

        public virtual long getSize()
        {
            return iSize;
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

        public virtual List<Visual.Micro.ContentAPI.contributions.libraries.ContributedLibraryReference> getRequires()
        {
            return null;
        }
        public virtual string getLicense()
        {
            return license;
        }

        /// <summary>
        /// Probes the paths in list order and returns the full name of the first path\fileName that
        /// exists. It returns an empty string, not null, when nothing matches or the list is empty.
        /// </summary>
        public static string FindFirstFileThatExists(string fileName, List<string> paths)
        {
            foreach (string s in paths)
            {
                FileInfo fi = new FileInfo(s + @"\" + fileName);
                if (fi.Exists)
                    return fi.FullName;
            }
            return "";
        }
        public static SketchLibrary create(DirectoryInfo libFolder)
        {
            return createLibrary(libFolder);

        }


        public bool ContainsHeader(string headerName)
        {
            try
            {
                FileInfo target;
                if (isPre15Lib())
                {
                    target = getSrcFolder().GetFiles(headerName, SearchOption.TopDirectoryOnly).FirstOrDefault();
                    if (target == null)
                    {

                        DirectoryInfo utilityFolder = new DirectoryInfo(getSrcFolder() + @"\utility");
                        if (utilityFolder.Exists)
                        {
                            target = utilityFolder.GetFiles(headerName, SearchOption.TopDirectoryOnly).FirstOrDefault();
                        }
                    }
                }
                else
                {
                    target = getSrcFolder().GetFiles(headerName, SearchOption.TopDirectoryOnly).FirstOrDefault();
                }
                if (target != null)
                    return true;
                else
                    return false;
            }
            catch (Exception e)
            {
                // Only the illegal-path-characters case is rewrapped, so the message names the
                // offending include; all other errors are rethrown unchanged.
                if (e is ArgumentException && e.Message.StartsWith("Illegal characters in path"))
                {
                    throw new ArgumentException("Include " + headerName + " contains " + e.Message);
                }
                throw;
            }
        }




        /// <summary>
        /// Builds a library without touching disk. folder and srcFolder both point to
        /// dummyPathBase\name and archFolder to its arch subfolder, and none of these need to
        /// exist. No properties are loaded, so architectures and the other metadata are not set
        /// here.
        /// </summary>
        public static SketchLibrary createDummyLibrary(string name, string dummyPathBase)
        {
            dummyPathBase = Path.Combine(dummyPathBase, name);
            SketchLibrary dummyLibrary = new SketchLibrary();
            dummyLibrary.name = name;
            dummyLibrary.caption = name;
            dummyLibrary.folder = new System.IO.DirectoryInfo(dummyPathBase);
            dummyLibrary.srcFolder = new System.IO.DirectoryInfo(dummyPathBase);
            dummyLibrary.archFolder = new System.IO.DirectoryInfo(Path.Combine(dummyPathBase, "arch"));
            return dummyLibrary;
        }
        /// <summary>
        /// Produces the placeholder property lines used when library.properties is missing: the
        /// folder name as name, version 0.0.0, category Uncategorized, and architectures=* so the
        /// library matches any architecture.
        /// </summary>
        internal string[] makeDefaultLibPropertiesString()
        {
            string data = @"  name=" + folder.Name +
                              @"
version=0.0.0
author=Legacy
maintainer=Legacy
sentence=Legacy " + folder.Name + @" Library code
paragraph=
category=Uncategorized
url=
depends=
architectures=*";

            // The verbatim literal may contain CRLF line breaks; dropping \r and splitting on \n
            // yields one entry per key.
            return data.Replace("\r", "").Split('\n');


        }

        /// <summary>
        /// Decides the layout as follows: no library.properties means legacy; library.properties
        /// without src also means legacy; both present means the newer layout, which additionally
        /// needs at least one .h or .hpp directly in src, or null is returned.
        /// </summary>
        private static SketchLibrary createLibrary(DirectoryInfo libFolder)
        {
            //First figure out if is a legacy library:
            //a library without library.properties or without a src folder is treated as a pre 1.5 library


            MCUPreferencesMap preferences = new MCUPreferencesMap();
            SketchLibrary library = null;



            // The caption set here is provisional; PopulateLibProperties later overwrites it with
            // the name property.
            library = new SketchLibrary();
            library.folder = libFolder;
            library.name = libFolder.Name;
            library.caption = library.NameWithSpaces;
            DirectoryInfo srcFolder = new DirectoryInfo(libFolder.FullName + @"\src");

            FileInfo libProperties = new FileInfo(libFolder.FullName + @"\library.properties");

            bool isPre15Lib = false;

            if (!libProperties.Exists)
            {
                isPre15Lib = true;
            }
            else { //has libProperties
                if (!srcFolder.Exists)//No src folders
                    isPre15Lib = true;
            }

            // Legacy libraries compile from the library root itself, and no archFolder is assigned
            // to them here.
            if (isPre15Lib) //Pre1.5 lib
            {
                library.srcFolder = libFolder;
                library.pre15Lib = true;
            }
            else
            {
                //this is new 1.5 lib (has library.properties)
                if (!srcFolder.Exists)
                    return null; //Is not valid 1.5 lib

                //Validate that 1.5 libs have headers in the Src folder
                if (srcFolder.GetFiles("*.h").Length == 0 && srcFolder.GetFiles("*.hpp").Length == 0)
                    return null;

                library.srcFolder = srcFolder;
                // archFolder is set whether or not arch exists, because getSrcFolders checks each
                // subfolder's existence itself.
                library.archFolder = new DirectoryInfo(libFolder + @"\arch");
                library.pre15Lib = false;
            }
            //add defaults



            library.architectures = new List<String>(new String[] { "*" });

            // The file is tested again, independent of the layout decision. A library that has
            // library.properties but no src is legacy, yet it still loads its real properties
            // rather than the defaults.
            FileInfo libPropertiesFile = new FileInfo(libFolder.FullName + @"\library.properties");


            if (!libPropertiesFile.Exists)
            {

                // Libraries without the file are flagged legacy through setLegacy and receive the
                // generated default lines.
                library.setLegacy(true);
                library.PopulateLibProperties(library.makeDefaultLibPropertiesString());

            }
            else
            {
                library.PopulateLibProperties(libPropertiesFile);
            }

            return library;

        }

        /// <summary>
        /// Splits raw text into lines, dropping carriage returns, and forwards them to the
        /// line-array overload.
        /// </summary>
        internal void PopulateLibProperties(String val)
        {
            String[] properties = val.Replace("\r", "").Split('\n');

            PopulateLibProperties(properties);

        }
        internal void PopulateLibProperties(String[] val)
        {
            MCUPreferencesMap properties = new MCUPreferencesMap();
            properties.load(val);
            PopulateLibProperties(properties);

        }
        internal void PopulateLibProperties(FileInfo val)
        {
            MCUPreferencesMap properties = new MCUPreferencesMap();
            properties.load(val);
            PopulateLibProperties(properties);

        }

        /// <summary>
        /// Stores the map as LibraryProperties and copies its values into the fields, trimming most
        /// strings. A blank architectures value is rewritten to * inside the map itself, so the
        /// stored map carries that default too.
        /// </summary>
        internal void PopulateLibProperties(MCUPreferencesMap properties)
        {
            this.LibraryProperties = properties;

            SketchLibrary library = this;

            List<String> architectures = new List<string>();
            if (properties.get("architectures").Trim() == "")
                properties.put("architectures", "*");

            // Entries are trimmed and lowercased, and sam or samd also adds arm. For example,
            // "avr, SAMD" yields [avr, samd, arm]. Split always returns at least one entry, so
            // this list replaces the * default set by createLibrary.
            foreach (String s in properties.get("architectures").Split(','))
            {
                architectures.Add(s.ToLower().Trim());
                if (s.Trim().ToLower() == "sam" || s.Trim().ToLower() == "samd")
                {
                    try
                    {
                        architectures.Add("arm");
                    }
                    catch { }
                }

            }

            List<String> deps = new List<String>();
            // Unlike depends below, empty entries are kept here, so a blank value gives a list
            // holding one empty string.
            foreach (String s in properties.get("core-dependencies").Split(',')) deps.Add(s.Trim());

            List<String> deps2 = new List<String>();
            // Blank entries are dropped, so "a, ,b" yields [a, b].
            foreach (String s in properties.get("depends").Split(','))
            {

                string v = s.Trim();
                if (!string.IsNullOrEmpty(v))
                {
                    deps2.Add(v);
                }
            }

            library.caption = properties.get("name").Trim();
            library.author = properties.get("author").Trim();
            library.email = properties.get("email").Trim();
            library.sentence = properties.get("sentence").Trim();
            library.paragraph = properties.get("paragraph").Trim();
            library.maintainer = properties.get("maintainer").Trim();
            library.website = properties.get("website").Trim();
            library.url = properties.get("url").Trim();

            // Only the exact, case-sensitive "true" sets precompiled; "full" sets both precompiled
            // and precompiled_full; any other value, such as "True", clears precompiled.
            if (properties.get("precompiled") == "true")
            {
                library.precompiled = true;
            }
            else if (properties.get("precompiled") == "full")
            {
                library.precompiled = true;
                library.precompiled_full = true;
            }
            else
                library.precompiled = false;



            // autoprecompile likewise turns on only for the exact string "true".
            if (properties.get("autoprecompile") == "true")
            {
                library.autoprecompile = true;
            }
            else
            {
                library.autoprecompile = false;
            }
            // ldflags and dot_a_linkage are stored without trimming.
            library.ldflags = properties.get("ldflags");


            if (properties.get("includes").Trim() != "")
            {
                // The list is lowercased but its items are not trimmed, so "Foo.h, Bar.h" gives
                // ["foo.h", " bar.h"]. When the property is blank, the field is left unchanged.
                library.includePublishedHeaderList = properties.get("includes").Trim().ToLower().Split(',');
            }
            library.category = properties.get("category").Trim();

            if (architectures.Count > 0)
                library.architectures = architectures;


            library.dot_a_linkage = properties.get("dot_a_linkage");
            library.coreDependencies = deps;
            library.dependencies = deps2;
            library.version = properties.get("version").Trim();
        }

        /// <summary>
        /// Returns null when the base supportsArchitecture rejects reqArch. Otherwise srcFolder
        /// comes first, followed by at most one arch subfolder: the first name in reqArch whose
        /// archFolder\name exists, or else archFolder\default if that exists. For example, reqArch
        /// [samd, arm] with only arch\arm on disk gives [src, arch\arm].
        /// </summary>
        public List<DirectoryInfo> getSrcFolders(String[] reqArch)
        {

            if (!supportsArchitecture(reqArch))
                return null;



            List<DirectoryInfo> list = new List<DirectoryInfo>();//there is always an src folder

            list.Add(srcFolder);


            if (archFolder != null)
            {
                DirectoryInfo arch = null;
                if (reqArch != null)
                    arch = reqArch.Select(a => new DirectoryInfo(archFolder.ToString() + @"\" + a)).FirstOrDefault(d => d.Exists);
                if (arch != null)
                {
                    list.Add(arch);
                }
                else
                {
                    arch = new DirectoryInfo(archFolder.ToString() + @"\default");
                    if (arch.Exists) list.Add(arch);
                }
            }
            return list;

        }

        /// <summary>
        /// Collects the bare file names of .h, .hpp and .hh files in the top level of each folder
        /// from getSrcFolders. It falls back to srcFolder alone when the architecture is
        /// unsupported. A name found in both src and an arch folder appears twice, and any listing
        /// error returns what was gathered so far.
        /// </summary>
        public List<string> getHeaderFileImports(String[] reqArch)
        {
            List<string> headerFiles = new List<string>();
            List<DirectoryInfo> list = getSrcFolders(reqArch);
            if (list == null)
            {
                list = new List<DirectoryInfo>();
                list.Add(srcFolder);

            }

            try
            {
                foreach (DirectoryInfo f in list)
                {
                    foreach (FileInfo h in f.GetFiles("*.h"))
                    {
                        headerFiles.Add(h.Name);
                    }
                    foreach (FileInfo h in f.GetFiles("*.hpp"))
                    {
                        headerFiles.Add(h.Name);
                    }
                    foreach (FileInfo h in f.GetFiles("*.hh"))
                    {
                        headerFiles.Add(h.Name);
                    }
                }
            }
            catch
            {

            }

            return headerFiles;
        }

        public DirectoryInfo getSrcFolder()
        {
            return srcFolder;
        }
        /// <summary>
        /// Falls back to name when caption is null and stores the result, so later reads of the
        /// field see it too.
        /// </summary>
        public String getCaption()
        {
            if (caption == null)
                caption = name;
            return caption;
        }

        public String getName() { return name; }


        /// <summary>
        /// Removes underscores, so My_Lib becomes MyLib.
        /// </summary>
        public String getPhysicalName()
        {
            return name.Replace("_", "");
        }

        /// <summary>
        /// Lowercased name, so names differing only in case give the same key.
        /// </summary>
        public string KeyName
        {
            get
            {
                return name.ToLower();
            }
        }


        public bool isPre15Lib()
        {
            return pre15Lib;
        }
        public DirectoryInfo getFolder()
        {
            return folder;
        }


        public virtual List<String> getArchitectures() { return architectures; }

        /// <summary>
        /// Like getEmail, getParagraph, getSentence and getVersion below, a null field is replaced
        /// by its default and written back to the field.
        /// </summary>
        public virtual String getAuthor()
        {
            if (author == null)
                author = "Unknown.";
            return author;
        }
        public List<string> getCoreDependencies()
        {
            return coreDependencies;
        }

        public virtual List<String> getDependencies() { return dependencies; }

        public virtual String getEmail()
        {
            if (email == null)
                email = "";
            return email;
        }

        public virtual String getParagraph()
        {
            if (paragraph == null)
                paragraph = "";
            return paragraph;
        }
        public virtual String getSentence()
        {
            if (sentence == null)
                sentence = "";
            return sentence;
        }
        /// <summary>
        /// The null default here is 0.0, which differs from the 0.0.0 used in the generated
        /// properties text.
        /// </summary>
        public virtual String getVersion()
        {
            if (version == null)
                version = "0.0";
            return version;
        }



        public override string ToString()
        {
            String result = "Library:";
            result += " (name=" + name + ")";
            result += " (architectures=" + architectures + ")";
            result += " (author=" + author + ")";
            result += " (core-dependencies=" + coreDependencies + ")";
            result += " (dependencies=" + dependencies + ")";
            result += " (email=" + email + ")";
            result += " (paragraph=" + paragraph + ")";
            result += " (sentence=" + sentence + ")";
            result += " (url=" + url + ")";
            result += " (version=" + version + ")";
            return result;
        }


        /// <summary>
        /// Serializes the metadata as CRLF-terminated key=value lines. formLibProperty drops null
        /// or empty values, so only keys that are set appear. precompiled and ldflags are always
        /// written, even when ldflags is empty, while autoprecompile is written only when true. The
        /// name key is written from the name field, not from caption.
        /// </summary>
        public string getLibraryPropertiesAsFileContent()
        {

            string result = "";
            result += formLibProperty("name", name);
            result += formLibProperty("architectures", String.Join(",", architectures));
            result += formLibProperty("author", author);
            result += formLibProperty("core-dependencies", String.Join(",", coreDependencies));
            result += formLibProperty("depends", String.Join(",", dependencies));
            result += formLibProperty("email", email);
            result += formLibProperty("paragraph", paragraph);
            result += formLibProperty("sentence", sentence);
            result += formLibProperty("url", url);
            result += formLibProperty("version", version);
            result += formLibProperty("dot_a_linkage", dot_a_linkage.ToLower());
            if (precompiled_full)
            {
                result += "precompiled=full\r\n";
            }
            else if (precompiled)
            {
                result += "precompiled=true\r\n";
            }
            else
            {
                result += "precompiled=false\r\n";
            }

            if (autoprecompile)
            {
                result += "autoprecompile=true\r\n";
            }
            result += "ldflags=" + ldflags + "\r\n";


            return result;
        }
        /// <summary>
        /// ("version", "1.0") returns "version=1.0\r\n", while ("url", "") or a null value returns
        /// "".
        /// </summary>
        public string formLibProperty(string property, string value)
        {
            if (value != null && value != "")
                return property + "=" + value + "\r\n";
            else
                return "";
        }
        public string CreateSharedLibraryProject()
        {
            return CreateSharedLibraryProject(false);
        }
        /// <summary>
        /// Walks every file under the library folder and sorts it into one of four MSBuild item
        /// kinds by lowercased extension: compile (.cpp, .c, .s), include (.h, .hh, .hpp), text
        /// (.ino, .pde, .txt, .properties), and None for the rest. Paths are made relative to the
        /// folder and prefixed with $(MSBuildThisFileDirectory), so each item resolves next to the
        /// project file. A new project gets a fresh random ItemsProjectGuid.
        /// </summary>
        public string CreateSharedLibraryProject(bool applyNameVersioning)
        {

            List<string> cpps = new List<string>();
            List<string> hs = new List<string>();
            List<string> texts = new List<string>();
            List<string> nones = new List<string>();



            string cpptemplate = @"<ClCompile Include=""$(MSBuildThisFileDirectory){0}"" />";
            string htemplate =  @"<ClInclude Include=""$(MSBuildThisFileDirectory){0}"" />";
            string texttemplate =  @"<Text Include=""$(MSBuildThisFileDirectory){0}"" />";
            string nonetemplate =  @"<None Include=""$(MSBuildThisFileDirectory){0}"" />";


            foreach (FileInfo fi in this.folder.GetFiles("*.*", SearchOption.AllDirectories))
            {
                if (fi.DirectoryName != this.folder.FullName)
                {
                    if (!fi.DirectoryName.StartsWith(this.folder + @"\src", StringComparison.InvariantCultureIgnoreCase)
                        && !fi.DirectoryName.StartsWith(this.folder + @"\utility", StringComparison.InvariantCultureIgnoreCase)
                        )
                    {
                        continue; // ignore files outside src and utility
                    }
                    if (fi.Name.StartsWith(".")) //ignore dot files
                    {
                        continue;
                    }
                }
                switch (fi.Extension.ToLower())
                {
                    case ".cpp":
                    case ".c":
                    case ".s":
                        cpps.Add(string.Format(cpptemplate, fi.FullName.Replace(this.folder.FullName + @"\", "")));
                        break;
                    case ".h":
                    case ".hh":
                    case ".hpp":
                        hs.Add(String.Format(htemplate, fi.FullName.Replace(this.folder.FullName + @"\", "")));
                        break;
                    case ".ino":
                    case ".pde":
                    case ".txt":
                    case ".properties": 
                        texts.Add(String.Format(texttemplate, fi.FullName.Replace(this.folder.FullName + @"\", "")));
                        break;
                    default:
                        nones.Add(String.Format(nonetemplate, fi.FullName.Replace(this.folder.FullName + @"\", "")));                                                                                 
                        break;
                    }

            }

            // The project is named folder\Name.vcxitems, or with versioning
            // folder\Name-version.vcxitems, such as Servo-1.2.0.vcxitems. An existing file is
            // returned as-is and not regenerated.
            string projectname = Path.Combine(this.folder.FullName, this.folder.Name + @".vcxitems");
            if (applyNameVersioning)
            {
                projectname = Path.Combine(this.folder.FullName, this.folder.Name + @"-" + this.getVersion() +  @".vcxitems");
            }
            if (File.Exists(projectname))
            {
                return projectname;
            }

            string vcxitemsFile = @"<?xml version=""1.0"" encoding =""utf-8"" ?>
<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"" >
  <PropertyGroup Label=""Globals"" >
    <MSBuildAllProjects>$(MSBuildAllProjects);$(MSBuildThisFileFullPath)</MSBuildAllProjects>
    <HasSharedItems>true</HasSharedItems>
    <ItemsProjectGuid>{" + System.Guid.NewGuid().ToString() + @"}</ItemsProjectGuid>
  </PropertyGroup>
  <ItemDefinitionGroup>
    <ClCompile>
      <AdditionalIncludeDirectories>%(AdditionalIncludeDirectories);$(MSBuildThisFileDirectory)</AdditionalIncludeDirectories>
    </ClCompile>
  </ItemDefinitionGroup>
  <ItemGroup>
    <ProjectCapability Include=""SourceItemsFromImports"" />
  </ItemGroup>
  <ItemGroup>
    " + string.Join("\r\n", cpps.ToArray()) + @"
  </ItemGroup>
  <ItemGroup>
    " + string.Join("\r\n", hs.ToArray()) + @"
  </ItemGroup>
  <ItemGroup>
    " + string.Join("\r\n", texts.ToArray()) + @"
  </ItemGroup>
  <ItemGroup>
    " + string.Join("\r\n", nones.ToArray()) + @"
  </ItemGroup>
</Project>";
            
            try
            {
                // A write failure is rethrown as a general Exception whose message carries the
                // folder path and the original error message.
                System.IO.File.WriteAllText(projectname, vcxitemsFile);
            }
            catch (Exception E)
            {
                throw new Exception("Unable to create a shared library project.\r\n" + "Visual Micro does not have permission to create a .vcxitems file in the specified folder: " + folder.FullName + "\r\n" + E.Message);
            }

            return projectname;
        }        
    }
}
