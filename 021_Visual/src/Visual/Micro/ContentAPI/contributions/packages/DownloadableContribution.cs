/*
 * Holds metadata and local state for a package fetched from a URL: version, checksum and size are
 * kept as strings, with separate flags and paths for download and install. Callers set each flag
 * and its path independently, and nothing here keeps them consistent. iSize exposes the size as a
 * number, and GetArchiveName derives a name from the URL when none is set.
 */
using System;
using System.IO;

using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.ContentAPI.contributions.packages
{
#pragma warning disable 659,661
    public class DownloadableContribution
    {

        public MCUApplication mcuApp = null;
        public long iSize
        {
            get {
                // TryParse leaves this at 0 when size is null or not numeric, so such sizes read
                // as 0.
                long _size = 0;
                long.TryParse(this.size, out _size);
                return _size;
            }
        }
        
        private bool installed = false;
        private DirectoryInfo installedFolder = null;

        private bool downloaded = false;
        private FileInfo downloadedFile = null;

        public string url = null;
        public string[] includePublishedHeaderList;

        public string version = null;
        public string checksum = null;
        public string size = null;
        
        public string ArchiveFileName = null;
        public string GetArchiveName()
        {
            try
            {
                // Appending ".zip" makes the call strip only that suffix, so the URL's last
                // segment keeps its own extension; for example, "a/b/core.tar.bz2" gives
                // "core.tar.bz2". A null url gives an empty string.
                if (this.ArchiveFileName == null) return Path.GetFileNameWithoutExtension(this.url + ".zip");
            }
            catch { }
            return this.ArchiveFileName;
        }
        
        private bool readOnly = false;
        private bool legacy = false;

        public bool isDownloaded()
        {
            return this.downloaded;
        }
        public void setDownloaded(bool downloaded)
        {
            this.downloaded = downloaded;
        }
        public FileInfo getDownloadedFile()
        {
            return this.downloadedFile;
        }
        public void setDownloadedFile(FileInfo downloadedFile)
        {
            this.downloadedFile = downloadedFile;
        }

        public bool isInstalled()
        {
            return this.installed;
        }
        public void setInstalled(bool installed)
        {
            this.installed = installed;
        }

        public DirectoryInfo getInstalledFolder()
        {
            return this.installedFolder;
        }
        public void setInstalledFolder(DirectoryInfo installedFolder)
        {
            this.installedFolder = installedFolder;
        }

        public bool isReadOnly() { return readOnly; }
        public void setLegacy(bool legacy) { this.legacy = legacy; }
        public void setReadOnly(bool readOnly) { this.readOnly = readOnly; }

        public string getRAWVersion() {
            return this.version;
        }
        public string getParsedVersion() {
            return this.version;
        }

        public virtual string toString()
        {
            String str = "";

            // installedFolder must be set before installed is true, since FullName is read here.
            if (installed)
            {
                str += "installed on " + installedFolder.FullName + " (" + this.iSize + "kb)";
            }

            return str;
        }

    }
#pragma warning restore 659,661
}
