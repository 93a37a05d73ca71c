/*
 * Downloads a contribution's archive into the indexer's staging folder and marks the contribution
 * as downloaded. The first download overload resolves and checks the target path and creates the
 * staging folder if it is missing. It fetches the file only when it is absent or smaller than the
 * declared size. The second overload performs the blocking web transfer and shows a wait cursor
 * while it runs.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows.Forms;
using System.Net;

using processing.app;


namespace cc.arduino.contributions.packages {
    public class DownloadableContributionsDownloader  {

        MicroComponentsIndexerBase _indexer;
        public MCUApplication mcuApp { get { return _indexer.mcuApp; } }

        public DirectoryInfo stagingFolder { get { return _indexer.stagingFolder; } }

        public DownloadableContributionsDownloader(MicroComponentsIndexerBase indexer) {
            _indexer = indexer;
        }

        public FileInfo download(DownloadableContribution contribution, ProgressBar progress, String statusText)  {

            Uri url;
            url = new Uri(contribution.url);

            // Because the archive name could hold ".." or a rooted path, the resolved path must
            // stay inside the staging folder before anything is written.
            FileInfo tmpFile = new FileInfo(stagingFolder.FullName + Path.DirectorySeparatorChar + contribution.ArchiveFileName);
            if (!isInsideFolder(tmpFile, stagingFolder))
                throw new Exception("Invalid archive file name: " + contribution.ArchiveFileName);

            if (!Directory.Exists(stagingFolder.FullName))
                Directory.CreateDirectory(stagingFolder.FullName);

            // A file on disk at least as large as contribution.size is reused; e.g. with size
            // 5000, a 5000-byte file skips the download, while a 3000-byte one is fetched again.
            if (!tmpFile.Exists || tmpFile.Length < contribution.size) {
                download(url, tmpFile, progress, statusText);
            }
            contribution.setDownloaded(true);
            contribution.setDownloadedFile(tmpFile);
            return tmpFile;
        }

        /// <summary>
        /// Runs on the calling thread; DoEvents lets the cursor change paint before the blocking
        /// transfer. Errors are rethrown with the URL placed before the original message.
        /// </summary>
        public void download(Uri url, FileInfo tmpFile, ProgressBar progress, String statusText) {

            try {
                Cursor.Current = Cursors.WaitCursor;
                Application.DoEvents();

                using (WebClient myWebClient = new WebClient()) {
                    myWebClient.DownloadFile(url, tmpFile.FullName);
                }
            }
            catch (Exception e) {
                throw new Exception("Error downloading from " + url + "\r\n" + e.Message);
            }
            finally {
                Cursor.Current = Cursors.Default;
                Application.DoEvents();
            }

        }
        protected void onProgress(ProgressBar progress) {
        }

        /// <summary>
        /// A separator is appended to the folder path before the prefix test so that a sibling such
        /// as C:\stage2 does not match C:\stage; the comparison ignores case.
        /// </summary>
        private static bool isInsideFolder(FileInfo file, DirectoryInfo folder) {
            string basePath = folder.FullName;
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                basePath += Path.DirectorySeparatorChar;
            return file.FullName.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }
    }
}
