/*
 * Lets the user pick a sketch through Windows Forms dialogs and resolves the choice to the
 * sketch's main file. Both pickers start in the sketchbook folder, take a folder name as the
 * sketch name and look for that name with a .pde extension, then .ino. When neither exists they
 * show a message box and return null; a cancelled dialog just returns null. The file picker is
 * owned by the host shell's main window through a small handle wrapper, and a chosen .sln file is
 * returned unchanged.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.ComponentModel;
using Microsoft.Win32;
using System.Windows.Forms;
using System.IO;
using System.Reflection.Emit;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;

namespace Visual.Micro.TorneZaAPI
{
    public class SketchUtils
    {
        /// <summary>
        /// FileOk handler that leaves the chosen file accepted.
        /// </summary>
        private static void OnFileOkClick(object sender, CancelEventArgs e)
        {
            e.Cancel = false;
        }

        /// <summary>
        /// Adapts a raw window handle to IWin32Window so the dialog can be shown with the host
        /// window as its owner.
        /// </summary>
        private class NativeHwndWrapper : IWin32Window
        {

            private readonly IntPtr _handle;

            public NativeHwndWrapper(IntPtr handle)
            {
                _handle = handle;
            }

            #region IWin32Window Members

            public IntPtr Handle
            {
                get { return _handle; }
            }

            #endregion
        }

        /// <summary>
        /// VmVsPackage is dynamic, so GetShellMainWindowHandle is bound at run time. Any exception
        /// there or in the dialog shows a message and yields null.
        /// </summary>
        public static FileInfo OpenSketchFilePicker(MCUApplication mcuApp, dynamic VmVsPackage)
        {
            System.Windows.Forms.OpenFileDialog loadDialog = new System.Windows.Forms.OpenFileDialog();

            loadDialog.FileOk += OnFileOkClick;
            loadDialog.Multiselect = false;
            loadDialog.ValidateNames = true;
            loadDialog.CheckFileExists = true;
            loadDialog.CheckPathExists = true;
            loadDialog.InitialDirectory = mcuApp.getSketchbookFolder().FullName;
            loadDialog.Filter = "Source and Project Files|*.pde;*.ino;*.vcproj;*.vcxproj;*.sln;*.cproj;*.cppproj;*.atsln|Arduino Sketch|*.pde;*.ino|Atmel Studio Project|*.cppproj;*.cproj;*.atsln|Visual Studio Project|*.vcproj;*.vcxproj;*.sln|All Files(*.*)|*.*";
            loadDialog.Title = "Open Arduino Sketch";
            try
            {
                IntPtr mainWindowHandle = VmVsPackage.GetShellMainWindowHandle();
                if (loadDialog.ShowDialog(new NativeHwndWrapper(mainWindowHandle)) == DialogResult.OK)
                {
                    FileInfo f = new FileInfo(loadDialog.FileName);
                    if (loadDialog.FileName.EndsWith("sln"))
                    {
                        return f; // sln should be compiled, no questions asked
                    }
                    DirectoryInfo parent = f.Directory;
                    // A folder named src, in any letter case, takes the sketch name from its
                    // parent folder, but the sketch file is still sought in the chosen file's own
                    // folder.
                    if (parent.Name.ToLower() == "src")
                    {
                        parent = parent.Parent; // handle atmel studio projects
                    }
                    string sketchName = parent.Name;
                    string sketch = f.DirectoryName + "\\" + sketchName + ".pde";
                    if (!sketch.Equals(f.FullName))
                    {
                        string possible_ino_sketch = f.DirectoryName + "\\" + sketchName + ".ino";
                        if (possible_ino_sketch.Equals(f.FullName)) sketch = possible_ino_sketch;
                    }
                    if (!sketch.Equals(f.FullName))
                    {
                        f = new FileInfo(f.DirectoryName + "\\" + sketchName + ".pde"); // start from the top
                        if (!f.Exists)
                        {
                            f = new FileInfo(f.DirectoryName + "\\" + sketchName + ".ino"); // start from the top
                        }
                        if (!f.Exists)
                        {
                            MessageBox.Show("Unable to find a sketch called " + sketchName + " in folder " + f.DirectoryName);
                            return null;
                        }
                    }
                    return f; ;
                }
            }
            catch (Exception exception)
            {
                MessageBox.Show("Error opening standard file dialog: " + exception.Message);
            }
            finally
            {
            }
            return null;
        }

        /// <summary>
        /// Shown without an owner window. The chosen folder's name is the sketch name: folder Blink
        /// yields Blink\Blink.pde, otherwise Blink\Blink.ino.
        /// </summary>
        public static FileInfo OpenSketchFolderPicker(MCUApplication mcuApp)
        {
            FolderBrowserDialog loadDialog = new FolderBrowserDialog();
            loadDialog.SelectedPath = mcuApp.getSketchbookFolder().FullName;
            loadDialog.ShowNewFolderButton = true;
            if (loadDialog.ShowDialog() == DialogResult.OK)
            {
                DirectoryInfo path = new DirectoryInfo(loadDialog.SelectedPath);
                string sketchName = path.Name;
                string sketch = path.FullName + "\\" + sketchName + ".pde";

                FileInfo f = new FileInfo(sketch);
                if (!f.Exists)
                {
                    sketch = path.FullName + "\\" + sketchName + ".ino";
                    f = new FileInfo(sketch);
                }

                if (f.Exists)
                {
                    return f;
                }
                else
                {
                    MessageBox.Show("Unable to find a sketch called " + sketchName + " in folder " + f.DirectoryName);
                }
            }
            return null;
        }
    }

}
