/*
 * Manages contributed libraries that are distributed as ZIP archives, using a LibrariesIndexer for
 * folder locations and rescans and a DownloadableContributionsDownloader for fetching. updateIndex
 * downloads the library index into a temporary file and swaps it in only when its text differs
 * from the current index file. install downloads an archive, extracts it into a fresh temporary
 * folder, checks that the target folder stays inside the sketchbook libraries folder, and then
 * moves the result into place. Whenever updateIndex swaps the index in, or install or remove
 * finishes, the indexer is asked to rescan libraries so its lists match the disk.
 */
using cc.arduino.contributions.libraries.filters;
using cc.arduino.contributions.packages;
using Visual.Micro.FileUtils;
using Visual.Micro.McuUtils;
using Visual.Micro.Utils;
using Visual.Micro.ZipHelpers;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using cc.arduino.contributions.libraries.ui;
using cc.arduino.contributions.packages.ui;
using cc.arduino.contributions.libraries;
using cc.arduino.packages.uploaders;

namespace cc.arduino.contributions.libraries.ui
{
    public class LibraryInstaller
    {
        /// <summary>
        /// Static, so it is shared by every installer in the process: after one index download
        /// failure has been reported, later failures stay silent until a download succeeds and
        /// clears the flag.
        /// </summary>
        private static bool hasNotifiedIndexDownloadError = false;

        /**
         * This class manages contributed libraries provided as ZIP archives.
         *
         * Normal flow of calls is:
         * - updateIndex: refreshes the list of available libraries
         * - install: downloads the lib and unzips it to the user libraries folder
         * - remove: moves an installed lib to the recycle bin
         * - rescan library folders to refresh lists of libraries
         */
        private string LIBRARY_INDEX_URL;

        /// <summary>
        /// Keeps the indexer and creates a downloader bound to it, so updateIndex and install fetch
        /// through the same object.
        /// </summary>
        public LibraryInstaller(LibrariesIndexer _indexer)
        {
            string fromConfig = "https://arduino.cc/download.php?f=/libraries/library_index.json";
            if (fromConfig != null && !"".Equals(fromConfig))
            {
                LIBRARY_INDEX_URL = fromConfig;
            }
            else
            {
                LIBRARY_INDEX_URL = "https://arduino.cc/download.php?f=/libraries/library_index.json";
            }
            indexer = _indexer;
            DirectoryInfo sd = _indexer.getStagingFolder();

            downloader = new DownloadableContributionsDownloader(indexer);
        }

        private LibrariesIndexer indexer;
        DownloadableContributionsDownloader downloader;

        /// <summary>
        /// Returns null when there is nothing to report: an empty download, an unchanged index, or
        /// a successful swap. Otherwise it returns a list of messages. IndexHasChanged is set true
        /// only when the downloaded text differs from the existing file.
        /// </summary>
        public List<string> updateIndex(ref Boolean IndexHasChanged)
        {
            IndexHasChanged = false;
            List<string> sErrorList = new List<string>();
            Uri url = new Uri(LIBRARY_INDEX_URL);
            FileInfo sketchbookFolder = indexer.getIndexFile();

            FileInfo tmp = new FileInfo(Path.GetTempFileName());
            try
            {
                downloader.download(url, tmp, new ProgressBar(), "Downloading libraries index...");
            }
            catch (Exception e)
            {
                try
                {
                    File.Delete(tmp.FullName);
                }
                catch
                {
                }
                // The failure message is added only the first time. Later failures return an empty
                // list rather than null, so callers should check Count as well as null.
                if (!LibraryInstaller.hasNotifiedIndexDownloadError)
                {
                    sErrorList.Add("The library installer was unable to update the index. This might be caused by network connection problems.\r\n" +
                   "The existing index will be used.\r\n" +
                   "\r\n" + e.Message);
                    LibraryInstaller.hasNotifiedIndexDownloadError = true;
                }
                return sErrorList;
            }

            // A zero-length download is discarded and the old index is kept. The error flag is not
            // cleared on this path.
            if (File.Exists(tmp.FullName) && tmp.Length == 0)
            {
                File.Delete(tmp.FullName);
                return null;
            }
            LibraryInstaller.hasNotifiedIndexDownloadError = false;
            try
            {
                string tmpContents = "";
                string oldFileContents = "";
                if (File.Exists(sketchbookFolder.FullName))
                    oldFileContents = File.ReadAllText(sketchbookFolder.FullName);
                tmpContents = File.ReadAllText(tmp.FullName);
                // Compares the whole text. When it matches, the temporary file is deleted and
                // neither the index nor the libraries are rescanned.
                if (tmpContents == oldFileContents)
                {
                    try
                    {
                        File.Delete(tmp.FullName);
                    }
                    catch
                    {
                    }
                    return null;
                }
                IndexHasChanged = true;
            }
            catch {; }
            if (IndexHasChanged)
            {
                try
                {
                    // The old index is moved to the recycle bin first, because FileInfo.MoveTo
                    // throws when the destination already exists.
                    if (File.Exists(sketchbookFolder.FullName))
                        FileOperationWinAPI.MoveToRecycleBinSilent(sketchbookFolder.FullName);
                    tmp.MoveTo(sketchbookFolder.FullName);
                }
                catch (Exception e)
                {
                    sErrorList.Add("An error occurred while updating libraries index " + sketchbookFolder.FullName + "\r\n" +
               "\r\n" + e.Message);
                    return sErrorList;
                }
                rescanLibraryIndex(new ProgressBar());
            }

            return null;
        }
        /// <summary>
        /// Throws if the library is already installed or the download fails. Otherwise it returns
        /// null, including when the user declines to overwrite an existing folder.
        /// </summary>
        public List<string> install(ContributedLibrary lib, ContributedLibrary replacedLib)
        {
            if (lib.isInstalled())
            {
                throw new Exception("Library is already installed");
            }

            try
            {
                downloader.download(lib, new ProgressBar(), "Downloading library.");
            }
            catch (Exception e)
            {
                throw new Exception("Download failed\r\n" + e.Message);
            }

            DirectoryInfo userLibDir = indexer.getSketchbookLibrariesFolder();
            // A parent temp directory to avoid a name clash with subfolders who extract their zipped libs themselves..
            string tmpParentFolder = GetTemporaryDirectory();
            // Spaces in the library name become underscores, so "My Lib" is extracted to a folder
            // named "My_Lib".
            DirectoryInfo tmpDestFolder = new DirectoryInfo(Path.Combine(tmpParentFolder, lib.name.Replace(" ", "_")));
            DirectoryInfo userLibTargetDir = new DirectoryInfo(Path.Combine(userLibDir.FullName, lib.name.Replace(" ", "_")));
            // Rejects names that resolve outside either base folder. For example, a name such as
            // "../x" combines to a path above the temporary parent, fails the prefix test, and
            // throws before anything is extracted.
            if (!isInsideFolder(tmpDestFolder, tmpParentFolder) || !isInsideFolder(userLibTargetDir, userLibDir.FullName))
            {
                throw new Exception("Invalid library name: " + lib.name);
            }

            try
            {
                MicroArchiver.Extract(lib.getDownloadedFile().FullName, tmpDestFolder.FullName, true, false);
            }
            catch (Exception)
            {
                if (tmpDestFolder.Exists)
                {
                    try
                    {
                        Directory.Delete(tmpDestFolder.FullName);
                    }
                    catch
                    {
                    }
                }
                throw;
            }
            // A read-only (built-in) library being replaced is left in place. Only a writable one
            // is removed first.
            if (replacedLib != null)
            {
                if (!replacedLib.isReadOnly())
                {
                    remove(replacedLib);
                }
            }

            // If the user answers No, nothing is moved and no rescan is done.
            if (userLibTargetDir.Exists)
            {
                if (MessageBox.Show(string.Format("The destination folder already exists.\r\n\r\nWould you like to remove the folder and install this library?\r\n\r\nLocation: {0}",userLibTargetDir.FullName), "Library destination exists",   MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    FileOperationWinAPI.MoveToRecycleBinSilent(userLibTargetDir.FullName);
                }
                else
                {
                    return null;
                }
            }

            Visual.Micro.McuUtils.MicroIO.DirectoryHelper.MoveDirectory(tmpDestFolder.FullName, userLibTargetDir.FullName);
            rescanLibraryIndex(new ProgressBar());

            return null;
        }

        private static bool isInsideFolder(DirectoryInfo folder, string baseFolder)
        {
            // A trailing separator is appended so that a sibling such as "C:\libsX" does not pass
            // as inside "C:\libs". The test ignores case.
            string basePath = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Path.GetFullPath(folder.FullName).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        public string GetTemporaryDirectory()
        {
            // The dot from the random name is replaced with an underscore. The folder is created
            // before it is returned.
            string tempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName().Replace(".", "_"));
            Directory.CreateDirectory(tempDirectory);
            return tempDirectory;
        }

        /// <summary>
        /// Throws for read-only libraries. Errors while recycling the folder are swallowed, and the
        /// rescan runs anyway.
        /// </summary>
        public void remove(ContributedLibrary lib)
        {
            if (lib.isReadOnly())
            {
                throw new Exception("Can't delete a built-in library");
            }
            try
            {
                FileOperationWinAPI.MoveToRecycleBinSilent(lib.getInstalledFolder().FullName);
            }
            catch { }
            rescanLibraryIndex(new ProgressBar());
        }

        private void rescanLibraryIndex(ProgressBar progress)
        {
            indexer.rescanLibraries();
        }
        protected void onProgress(ProgressBar progress)
        {
        }
    }
}
