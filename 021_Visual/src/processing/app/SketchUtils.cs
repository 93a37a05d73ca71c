/*
 * Offers file and folder pickers that resolve to a sketch's main file, which must be named after
 * its folder with a .pde or .ino extension. Both start in the sketchbook folder supplied by the
 * MCUApplication. Both return null when the dialog is cancelled, and when no main file is found
 * they also show a message box before returning null.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.IO.Compression;
using cc.arduino.contributions.libraries.ui;
using cc.arduino.contributions.libraries;
using cc.arduino.contributions.ui;
using cc.arduino.contributions;
using Visual.Micro.Processing;
using processing.app.syntax;
using cc.arduino.contributions.packages;
using cc.arduino.packages.uploaders;
using cc.arduino.packages;
using Visual.Micro.Processing.Properties;
using Visual.Micro.Utils;
using cc.arduino.packages.debugging;
using ICSharpCode.NRefactory.PrettyPrinter;
using Visual.Micro.Processing.Sketch.Utils;
using cc.arduino.contributions.local;
using Visual.Micro.Tasks;
using Visual.Micro.Debugger.Extensions.Attached;
using Visual.Micro.SourceFileParser;
using cc.arduino.ui;
using cc.arduino.files;
using processing.app.debug;
using Visual.Micro.Debugger.Data.Extensions.Visualizer;
using ICSharpCode.NRefactory.CSharp;
using ICSharpCode.NRefactory;
using ICSharpCode.NRefactory.Dom;
using processing.app.helpers;
using Visual.Micro.Sketch;
using Visual.Micro.FileUtils;
using cc.arduino.ui.preferences;
using cc.arduino.ui.tests;
using Visual.Micro.McuUtils;
using Visual.Micro.MCU;
using Visual.Micro.MessageBox;

namespace processing.app
{
    public class SketchUtils
    {
        /// <summary>
        /// Clears Cancel so the dialog always accepts the chosen file.
        /// </summary>
        private static void OnFileOkClick(object sender, System.ComponentModel.CancelEventArgs e)
        {
            e.Cancel = false;
        }
        /// <summary>
        /// Show OpenSketch FilePicker.
        /// </summary>
        public static FileInfo OpenSketchFilePicker(MCUApplication mcuApp)
        {
            OpenFileDialog dialog = new OpenFileDialog();
            dialog.FileOk += new System.ComponentModel.CancelEventHandler(OnFileOkClick);
            dialog.Multiselect = false;
            dialog.ValidateNames = true;
            dialog.CheckFileExists = true;
            dialog.CheckPathExists = true;
            dialog.InitialDirectory = mcuApp.getSketchbookFolder().FullName;
            dialog.Filter = "Source and Project Files|*.pde;*.ino;*.vcproj;*.vcxproj;*.sln;*.cproj;*.cppproj;*.atsln|Arduino Sketch|*.pde;*.ino|Atmel Studio Project|*.cppproj;*.cproj;*.atsln|Visual Studio Project|*.vcproj;*.vcxproj;*.sln|All Files(*.*)|*.*"; 
            dialog.Title = "Open Arduino Sketch"; 
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                FileInfo selectedFile = new FileInfo(dialog.FileName);

                var sketchName = selectedFile.Directory.Name;
                //selected file must be main file of a sketch defined by parent folder
                var shouldBeMain = selectedFile.DirectoryName + "\\" + sketchName + ".pde";
                // Uses an exact, case-sensitive string comparison, so a file whose name differs
                // only in letter case goes through the lookup below instead.
                if (!shouldBeMain.Equals(selectedFile.FullName))
                {
                    var ifNotPdeThenItMustBeIno = selectedFile.DirectoryName + "\\" + sketchName + ".ino";
                    if (ifNotPdeThenItMustBeIno.Equals(selectedFile.FullName))
                        shouldBeMain = ifNotPdeThenItMustBeIno;
                }
                // no main file (with corresponding sketchname) found maybe user selected a non sketch, so we must get sketch main file

                if (!shouldBeMain.Equals(selectedFile.FullName))
                {
                    // .pde is tried first, so when both main files exist the .pde one is returned.
                    selectedFile = new FileInfo(selectedFile.DirectoryName + "\\" + sketchName + ".pde");
                    if (!selectedFile.Exists)
                    {
                        selectedFile = new FileInfo(selectedFile.DirectoryName + "\\" + sketchName + ".ino");
                    }
                    if (!selectedFile.Exists)
                    {
                        MessageBox.Show("Unable to find a sketch called " + sketchName + " in folder " + selectedFile.DirectoryName);
                        return null;
                    }
                }

                return selectedFile;
            }
            return null;
        }


        /// <summary>
        /// Looks for a main file named after the chosen folder. .pde is tried before .ino, and null
        /// is returned if neither exists.
        /// </summary>
        public static FileInfo OpenSketchFolderPicker(MCUApplication mcuApp)
        {
            FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog();

            //Sync with initial directory
            folderBrowserDialog.SelectedPath = mcuApp.getSketchbookFolder().FullName;
            folderBrowserDialog.ShowNewFolderButton = true;
            if (folderBrowserDialog.ShowDialog() == DialogResult.OK)
            {
                var selectedFolder = new DirectoryInfo(folderBrowserDialog.SelectedPath);

                var sketchName = selectedFolder.Name;
                var selectedFile = selectedFolder.FullName + "\\" + sketchName + ".pde";
                var fsetcf = new FileInfo(selectedFile);
                if (!fsetcf.Exists)
                {
                    selectedFile = selectedFolder.FullName + "\\" + sketchName + ".ino";
                    fsetcf = new FileInfo(selectedFile);
                }
                // no main file (with corresponding sketchname) found maybe user selected a non sketch, so we must get sketch main file

                if (fsetcf.Exists)
                {
                    return fsetcf;
                }
                else
                {
                    // DirectoryName here is the chosen folder, since both candidate paths are
                    // built inside it.
                    MessageBox.Show("Unable to find a sketch called " + sketchName + " in folder " + fsetcf.DirectoryName);
                }
            }
            return null;
        }
    }
}
