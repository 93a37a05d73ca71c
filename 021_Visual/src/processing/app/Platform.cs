/*
 * Gives settings and sketchbook locations. SettingsFolder points at .arduino in the user profile,
 * getSettingsFolder at Arduino in roaming application data, and DefaultSketchbookFolder is null.
 * The virtual members let subclasses supply their own locations.
 */
using System;
using System.IO;

namespace processing.app
{
    public class Platform
    {
        public virtual FileInfo SettingsFolder
        {
            get
            {
                // If the userprofile variable is not set, GetEnvironmentVariable returns null and
                // the FileInfo constructor throws.
                FileInfo profile = new FileInfo(Environment.GetEnvironmentVariable("userprofile"));
                FileInfo t = new FileInfo(profile.FullName + "\\.arduino");
                return t;
            }
        }

        public DirectoryInfo getSettingsFolder()
        {
            DirectoryInfo t = new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Arduino");
            return t;
        }

        public virtual FileInfo DefaultSketchbookFolder
        {
            get
            {
                return null;
            }
        }

        internal processing.app.SketchBase sketchBase = null;

        protected internal virtual void showLauncherWarning()
        {
        }
    }
}
