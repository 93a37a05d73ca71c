/*
 * Builds the catalogue of libraries: a JSON index of published libraries is read from the
 * preferences folder, then each configured libraries folder is scanned for installed ones. Every
 * scanned library goes into the installed list and into a name-keyed duplicates map. When the
 * index holds an entry with the same name and parsed version, that entry is marked installed and
 * linked to the library. parseIndex must run before a rescan, because the scan walks the index.
 * setSketchbookLibrariesFolder must come before setLibrariesFolders, because the scan compares
 * paths against that folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Visual.Micro.ContentAPI.contributions;
using Newtonsoft.Json;
using System.IO;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.ContentAPI.contributions.libraries
{
  public class LibrariesIndexer : MicroComponentsIndexerBase
  {
    private LibrariesIndex index;
    private List<DirectoryInfo> librariesFolders;
    private DirectoryInfo sketchbookLibrariesFolder;
    private SketchLibraryList installedLibraries = new SketchLibraryList();
    /// <summary>
    /// Maps each library name to the folders found for it: sketchbook copies accumulate, while any
    /// other folder replaces the list with its own single entry.
    /// </summary>
    private Dictionary<string, List<SketchLibrary>> installedLibrariesWithDuplicates = new Dictionary<string, List<SketchLibrary>>();

    public LibrariesIndexer(MCUApplication lmcuApp, DirectoryInfo preferencesFolder)
    {
      this.mcuApp = lmcuApp;
      indexFile = new FileInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + "library_index.json");
      stagingFolder = new DirectoryInfo(preferencesFolder.FullName + Path.DirectorySeparatorChar + "staging" + Path.DirectorySeparatorChar + "libraries");
    }
    public void parseIndex()
    {
      parseIndex(indexFile);
    }

    private void parseIndex(FileInfo indexFile)
    {
      try
      {
        string can = File.ReadAllText(indexFile.FullName);
        var settings = new JsonSerializerSettings();
        index = JsonConvert.DeserializeObject<LibrariesIndex>(can);
      }
      catch (Exception ex)
      {
        // A missing or malformed index is shown in a dialog rather than thrown, and index keeps
        // whatever value it had before.
        MessageBox.Show(ex.ToString());
      }

      // An index that cannot be read counts as an empty one, so the installed libraries are
      // still scanned and listed.
      if (index == null)
        index = new LibrariesIndex { Libraries = new List<ContributedLibrary>() };

      foreach (var lib in index.Libraries)
      {
        // Each entry gets a back-reference to its index and the application, and a null or empty
        // category becomes "Uncategorized".
        lib.ParentIndex = index;
        lib.mcuApp = mcuApp;
        if (string.IsNullOrEmpty(lib.category))
        {
          lib.setCategory("Uncategorized");
        }
      }
    }

    public void setLibrariesFolders(List<DirectoryInfo> _librariesFolders)
    {
      librariesFolders = _librariesFolders;
      rescanLibraries();
    }

    public void rescanLibraries()
    {
      // Results are rebuilt from scratch and every index entry is reset to not installed, so only
      // libraries found in this pass end up marked.
      installedLibraries.Clear();
      installedLibrariesWithDuplicates.Clear();

      foreach (ContributedLibrary lib in index.Libraries)
        lib.setInstalled(false);

      foreach (DirectoryInfo folder in librariesFolders)
        scanInstalledLibraries(folder, folder.FullName == sketchbookLibrariesFolder.FullName);
    }

    private void scanInstalledLibraries(DirectoryInfo folder, bool isSketchbook)
    {

      DirectoryInfo[] subFolders = Directory.Exists(folder.FullName) ? folder.GetDirectories() : null;
      if (subFolders == null)
        return;

      foreach (DirectoryInfo subFolder in subFolders)
      {
        // Folders whose names start with "." or "_MACOS" are skipped without scanning.
        if (subFolder.Name.StartsWith(".") || subFolder.Name.StartsWith("_MACOS"))
          continue;
        try
        {
          scanLibrary(subFolder, isSketchbook);
        }
        catch (Exception e)
        {
          // The first library that fails to scan aborts the whole rescan, and the wrapping
          // exception carries that library's path.
          throw new Exception("Unable to scan lib path: " + subFolder.FullName, e);
        }
      }
    }

    private void scanLibrary(DirectoryInfo folder, bool isSketchbook)
    {
      // A library is writable only when its path starts with the sketchbook path; e.g. sketchbook
      // C:\sb\libraries with folder C:\sb\libraries\Foo gives IndexOf 0, so readOnly is false.
      bool readOnly = folder.FullName.IndexOf(sketchbookLibrariesFolder.FullName) != 0;
      FileInfo props = new FileInfo(folder.FullName + Path.DirectorySeparatorChar + "library.properties");
      // A folder without library.properties is treated as a legacy library and is never matched
      // against the index.
      if (!props.Exists)
      {//Legacy library?
        LegacyUserLibrary library = LegacyUserLibrary.create(folder);
        library.name = library.NameWithSpaces;//force allow spaces to be used with legacy libraries
        library.setReadOnly(readOnly);
        library.setLegacy(true);
        installedLibraries.AddOrReplace(library);
        if(!installedLibrariesWithDuplicates.ContainsKey(library.getName()))
          installedLibrariesWithDuplicates.Add(library.getName(), new List<SketchLibrary>());
        if(isSketchbook)
        { //we add all sketchbook libs while core and platform are mutually exclusive
          installedLibrariesWithDuplicates[library.getName()].Add(library);
        }
        else
        {
          // A non-sketchbook folder discards earlier entries for this name, sketchbook ones
          // included; e.g. sketchbook Foo followed by core Foo leaves only the core copy, so the
          // order of librariesFolders decides which one remains.
          installedLibrariesWithDuplicates[library.getName()] = new List<SketchLibrary>();
          installedLibrariesWithDuplicates[library.getName()].Add(library);
        }
      }
      else
      { //get properties from library.properties
        SketchLibrary library = SketchLibrary.create(folder);
        library.name = library.caption;
        library.setReadOnly(readOnly);
        installedLibraries.AddOrReplace(library);
        if(!installedLibrariesWithDuplicates.ContainsKey(library.getName()))
          installedLibrariesWithDuplicates.Add(library.getName(), new List<SketchLibrary>());
        if(isSketchbook)
        { //we add all sketchbook libs while core and platform are mutually exclusive
          installedLibrariesWithDuplicates[library.getName()].Add(library);
        }
        else
        {
          installedLibrariesWithDuplicates[library.getName()] = new List<SketchLibrary>();
          installedLibrariesWithDuplicates[library.getName()].Add(library);
        }

        // The library is tied to the index only when find returns an entry for its name and parsed
        // version. That entry then records the folder and read-only flag, and the library takes
        // its types and release link.
        ContributedLibrary contributedLibrary = index.find(library.getName(), library.getParsedVersion());
        if (contributedLibrary != null)
        {
          contributedLibrary.setInstalled(true);
          contributedLibrary.setInstalledFolder(folder);
          contributedLibrary.setReadOnly(readOnly);

          library.setTypes(contributedLibrary.types);
          library.AssociatedContributionRelease = contributedLibrary;
        }
      }
    }

    public LibrariesIndex getIndex()
    {
      return index;
    }

    public SketchLibraryList getInstalledLibraries()
    {
      return installedLibraries;
    }
    
    public Dictionary<string, List<SketchLibrary>> getInstalledLibrariesWithDuplicates()
    {
      return installedLibrariesWithDuplicates;
    }

    public DirectoryInfo getStagingFolder()
    {
      return stagingFolder;
    }

    public void setSketchbookLibrariesFolder(DirectoryInfo folder)
    {
      this.sketchbookLibrariesFolder = folder;
    }

    public DirectoryInfo getSketchbookLibrariesFolder()
    {
      return sketchbookLibrariesFolder;
    }

    public FileInfo getIndexFile()
    {
      return indexFile;
    }
  }
}
