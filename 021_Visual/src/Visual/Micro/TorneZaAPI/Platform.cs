/*
 * Builds settings-folder paths from the user profile and application data folders; the virtual
 * members let a subclass supply other locations.
 */
using System;
using System.IO;

namespace Visual.Micro.TorneZaAPI
{
    public class Platform
    {
        public virtual FileInfo SettingsFolder
        {
            get
            {
                FileInfo p = new FileInfo(Environment.GetEnvironmentVariable("userprofile"));
                return new FileInfo(p.FullName + "\\.arduino");
            }

        }
        public DirectoryInfo getSettingsFolder()
        {
            return new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Arduino");
        }
        public virtual FileInfo DefaultSketchbookFolder
        {
            // The base platform has no default sketchbook, so callers get null unless a subclass
            // overrides this.
            get { return null; }
        }
        internal SketchBase sketchBase;
        protected internal virtual void showLauncherWarning()
        {
        }
        public Platform()
        {
        }
    }
}
