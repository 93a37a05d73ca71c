/*
 * Shows Windows dialogs for choosing a sketch and resolves the choice to the sketch's main file.
 * For a folder named X, that file is X.pde, or X.ino if there is no .pde. The file picker starts
 * in the sketchbook folder and replaces a non-main file with the main file from the same folder.
 * The folder picker looks for that file inside the chosen folder. Both return null after a cancel
 * or when no main file is found, and show a message box in the not-found case.
 */
using System;
using System.IO;


using Visual.Micro;
using System.Windows.Forms;
using System.ComponentModel;

using processing.app;
using Visual.Micro.ApplicationProperties;



namespace processing.app
{
	public class SketchUtils
	{
		static void OnFileOkClick(object sender, CancelEventArgs e) 
		{
			// Allows the dialog to close with the chosen file.
			e.Cancel = false;
		}

		public static FileInfo OpenSketchFilePicker() 
		{
			var fd = new OpenFileDialog();
			fd.FileOk += new CancelEventHandler(OnFileOkClick);

			fd.Multiselect = false;
			fd.ValidateNames = true;
			fd.CheckFileExists = true;
			fd.CheckPathExists = true;
			fd.InitialDirectory = SketchBase.Preferences.getSketchbookFolder().FullName;
		    fd.Filter = "Source and Project Files|*.pde;*.ino;*.vcproj;*.vcxproj;*.sln;*.cproj;*.cppproj;*.atsln|Arduino Sketch|*.pde;*.ino|Atmel Studio Project|*.cppproj;*.cproj;*.atsln|Visual Studio Project|*.vcproj;*.vcxproj;*.sln|All Files(*.*)|*.*";
			fd.Title = "Open Arduino Sketch";
			var dr = fd.ShowDialog();
			if (dr == DialogResult.OK)
			{
				var chosenSketchPath = new FileInfo(fd.FileName);
				string sketchName = chosenSketchPath.Directory.Name;
				var main = chosenSketchPath.DirectoryName + "\\" + sketchName + ".pde";
				// Checks whether the chosen file is already the main file. The comparison is an
				// exact, case-sensitive string match on full paths.
				if (!main.Equals(chosenSketchPath.FullName))
                {
                    string mainino = chosenSketchPath.DirectoryName + "\\" + sketchName + ".ino";
                    if (mainino.Equals(chosenSketchPath.FullName))
                        main = mainino;
                }

                // Any other file, e.g. "Blink\helper.h", is replaced by "Blink\Blink.pde", or by
                // "Blink\Blink.ino" if the .pde does not exist.
                if (!main.Equals(chosenSketchPath.FullName))
                {
					chosenSketchPath = new FileInfo(chosenSketchPath.DirectoryName + "\\" + sketchName + ".pde");
                    if (!chosenSketchPath.Exists)
                    {
                        chosenSketchPath = new FileInfo(chosenSketchPath.DirectoryName + "\\" + sketchName + ".ino");
                    }
					if (!chosenSketchPath.Exists)
					{
						MessageBox.Show("Unable to find a sketch called "+sketchName+" in folder "+chosenSketchPath.DirectoryName);	
						return null;
					}
					
				} 
				return chosenSketchPath;

			}
			return null;
		}

		public static FileInfo OpenSketchFolderPicker()
		{
			var fd = new FolderBrowserDialog();
			fd.SelectedPath = SketchBase.Preferences.getSketchbookFolder().FullName;
			fd.ShowNewFolderButton = true;
			var dr = fd.ShowDialog();
			if (dr == DialogResult.OK)
			{
				var dir = new DirectoryInfo(fd.SelectedPath);
				string sketchName = dir.Name;
				var sketchPath = dir.FullName + "\\" + sketchName + ".pde";
                var sketchInfo = new FileInfo(sketchPath);
                // If the .pde file is missing, the path switches to .ino, and the next line
                // re-checks that file.
                if (!sketchInfo.Exists) sketchPath = dir.FullName + "\\" + sketchName + ".ino";
                if (!sketchInfo.Exists) sketchInfo = new FileInfo(sketchPath);

				if (sketchInfo.Exists)
				{
					return sketchInfo;
				}
				// Reached only when neither file exists; the method then falls through and returns
				// null.
				MessageBox.Show("Unable to find a sketch called "+sketchName+" in folder "+sketchInfo.DirectoryName);	
			}
			return null;
		}
	}
}
