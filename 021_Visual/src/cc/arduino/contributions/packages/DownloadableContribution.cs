/*
 * Base for contributions that can be downloaded and installed. It has public fields for url,
 * version, checksum, size and archive name, and private flags with get and set methods for the
 * downloaded, installed, read-only and legacy states. The setters only store values and check
 * nothing. toString reports the install folder and size only when the contribution is installed.
 */
using System.IO;
using processing.app;

namespace cc.arduino.contributions.packages
{
    public class DownloadableContribution
    {
        public processing.app.MCUApplication mcuApp;
        bool installed = false;
        DirectoryInfo installedFolder;

        bool downloaded = false;
        FileInfo downloadedFile;

        public string url;
        public string version;
        public string checksum;
        public long size;
        public string ArchiveFileName;

        bool readOnly = false;
        /// <summary>
        /// Can be set but has no getter here.
        /// </summary>
        bool legacy = false;

        public bool isDownloaded()
        {
            return downloaded;
        }

        public void setDownloaded(bool downloaded)
        {
            this.downloaded = downloaded;
        }

        public FileInfo getDownloadedFile()
        {
            return downloadedFile;
        }

        public void setDownloadedFile(FileInfo downloadedFile)
        {
            this.downloadedFile = downloadedFile;
        }

        public bool isInstalled()
        {
            return installed;
        }

        public void setInstalled(bool installed)
        {
            this.installed = installed;
        }

        public DirectoryInfo getInstalledFolder()
        {
            return installedFolder;
        }

        public void setInstalledFolder(DirectoryInfo installedFolder)
        {
            this.installedFolder = installedFolder;
        }

        public bool isReadOnly()
        {
            return readOnly;
        }

        public void setLegacy(bool legacy)
        {
            this.legacy = legacy;
        }

        public void setReadOnly(bool readOnly)
        {
            this.readOnly = readOnly;
        }

        public string getRAWVersion()
        {
            return version;
        }

        /// <summary>
        /// Returns the raw version string unchanged, the same as getRAWVersion.
        /// </summary>
        public string getParsedVersion()
        {
            return version;
        }

        public virtual string toString()
        {
            string s = "";
            if (installed)
                s = "installed on " + installedFolder.FullName + " (" + size + " bytes)";
            return s;
        }
    }

}
