using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace DalleVio
{
    /// <summary>
    /// Builds the source list from the folder's top-level files plus everything under src, with no
    /// project file.
    /// </summary>
    public class DalleVioerProjectReaderFolderOnly : DalleVioerProjectReaderBase
    {
        public DalleVioerProjectReaderFolderOnly(string fileOrFolder) : base(fileOrFolder)
        {
            SourceFileNameList = new SortedList<string, string>();

            // grab any of the loose source ('ino') files
            var primeFolder = Path.GetDirectoryName(fileOrFolder);
            string[] inoFiles = Directory.GetFiles(primeFolder, "*.*");
            foreach (var inoFile in inoFiles)
            {
                // The filters and the keys use the lowercased path; the value keeps the disk name,
                // which a case-sensitive file system needs.
                var fileName = inoFile.ToLower();
                // extra filters
                if (Path.GetDirectoryName(fileName).StartsWith(".")) //ignore hidden folders
                {
                    continue;
                }

                if (!validSourceExtensions.Contains(Path.GetExtension(fileName)))
                {
                    continue;
                }
                // Top-level files are keyed by name and files under src by their path below the
                // folder, so the same name in different folders gives different keys.
                SourceFileNameList.Add(Path.GetFileName(fileName), inoFile);
            }

            var libraryFolder = primeFolder + "\\src";
            if (Directory.Exists(libraryFolder))
            {
                // grab any of the loose source ('ino') files
                string[] extSourceFiles = Directory.GetFiles(libraryFolder, "*.*", System.IO.SearchOption.AllDirectories);
                foreach (var inoFile in extSourceFiles)
                {
                    var fileName = inoFile.ToLower();
                    // extra filters
                    if (Path.GetDirectoryName(fileName).StartsWith(".")) //ignore hidden folders
                    {
                        continue;
                    }
                    // Folders with these names are skipped; the check needs the folder to sit
                    // between two separators.
                    if (fileName.IndexOf("\\_core\\") > -1)
                    {
                        continue;
                    }
                    if (fileName.IndexOf("\\_libraries\\") > -1)
                    {
                        continue;
                    }
                    if (fileName.IndexOf("\\_micro-api\\") > -1)
                    {
                        continue;
                    }
                    if (fileName.IndexOf("\\__vm\\") > -1)
                    {
                        continue;
                    }
                    if (fileName.IndexOf("\\visual micro\\") > -1)
                    {
                        continue;
                    }
                    if (!validSourceExtensions.Contains(Path.GetExtension(fileName)))
                    {
                        continue;
                    }
                    SourceFileNameList.Add(fileName.Substring(primeFolder.Length + 1), inoFile);
                }
            }
        }
    }
}
