/*
 * Restarts Visual Studio with its /resetaddin switch for the named add-in, waiting until that
 * process exits.
 */
using MessageBox = System.Windows.Forms.MessageBox;
using Process = System.Diagnostics.Process;
using System.Diagnostics;
using System;
using System.Management;
using System.Xml.XPath;

namespace Visual.Micro
{
    class IdeAddinTools
    {

        public void RunResetAddIn(String dtePath, String exeName)
        {
            try
            {
                // An empty or null exe name falls back to devenv.exe inside dtePath.
                if (String.IsNullOrEmpty(exeName)) exeName = "devenv.exe";
                var process = new Process();
                process.StartInfo.FileName = dtePath + "\\" + exeName;
                process.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper";
                process.StartInfo.WorkingDirectory = dtePath;
                process.StartInfo.UseShellExecute = true;
                process.Start();
                process.WaitForExit();
            }
            catch
            {
                // Any exception from starting or waiting on the process shows this message instead
                // of propagating.
                MessageBox.Show("This version of Visual Studio can not be located. Please run the resetaddin command manually (more info on lanroren.com)", "Visual Micro");
            }
        }

    }

}
