/*
 * Gives per-user folder locations: one built from the user profile environment variable and one
 * from roaming application data. It also supplies a null sketchbook folder and an empty launcher
 * warning that subclasses can override.
 */
using System;
using System.Windows.Forms;
using System.IO.Ports;
using processing.app.debug;
using processing.app;
using Visual.Micro;
using System.IO;
using Microsoft.Win32;
using Visual.Micro.Utils;
using Visual.Micro.Utils.LicenseUI;
using Visual.Micro.Compatability;
using processing.app.tools;
using processing.app.syntax;
using processing.app.helpers;
using VisualMicroLicenseWizard;
using Microsoft.VisualBasic;
using Visual.Micro.vTaskDialog.Forms;
using Visual.Micro.TaskDialog;
using System.Security;
using Visual.Micro.Utils.DebuggerIntegration;
using Visual.Micro.Utils.Git;

namespace processing.app
{
    public class Platform
    {
        internal SketchBase sketchBase;

        public virtual System.IO.FileInfo SettingsFolder
        {
            get
            {
                // Reads USERPROFILE; if it is unset, the value is null and the FileInfo
                // constructor throws. The folder is returned as a FileInfo, not a DirectoryInfo.
                System.IO.FileInfo userHomeDir = new System.IO.FileInfo(System.Environment.GetEnvironmentVariable("userprofile"));
                System.IO.FileInfo preferencesFolder = new System.IO.FileInfo(userHomeDir.FullName + "\\.arduino");
                return preferencesFolder;
            }

        }

        public DirectoryInfo getSettingsFolder()
        {
            // Builds an Arduino path under the roaming application data folder; the folder itself
            // is not created.
            DirectoryInfo path = new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Arduino");
            return path;
        }

        public virtual System.IO.FileInfo DefaultSketchbookFolder
        {
            get { return null; }
        }

        protected internal virtual void showLauncherWarning()
        {
        }
    }    
}
