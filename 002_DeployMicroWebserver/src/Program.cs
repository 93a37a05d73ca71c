/*
 * Deploys a browser-based debugger next to an uploaded sketch. Main stores the sketch folder,
 * optional serial port and optional tools folder in static fields that every later method reads.
 * It stops quietly unless the sketch has __vm\Upload.vmps.xml. Unless DisableUpdates.txt is
 * present in the target folder, it copies web assets, an HTML template, that XML and the server
 * executable from this program's own folder into the sketch's __vm\vmWebDebugger folder, then
 * writes a start script. Either way it finishes by writing a help file and printing how to launch
 * the server.
 */
using System;
using System.IO;

namespace DeployMicroWebserver
{
    class Program
    {
        private static string _rootHTMLFileName = "WebDebugger.html";
        private static string _templateHTMLFileName = "WebDebuggerTemplate.html";
        private static string sketchPath;
        private static string COMPortName;
        /// <summary>
        /// Source of every deployed file is the running assembly's directory, so the js, css and
        /// images folders, the template and MicroWebServer.exe must sit beside this program.
        /// </summary>
        private static string deploymentFilesHome = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        /// <summary>
        /// Set by Main to &lt;sketch&gt;\__vm\vmWebDebugger; every deployed file and both text
        /// files go under it.
        /// </summary>
        private static string deployToRoot;
        private static string deploySubFolder = @"vmWebDebugger";
        /// <summary>
        /// Full path of &lt;sketch&gt;\__vm\Upload.vmps.xml; its existence gates deployment, and
        /// deployAllFiles copies it into the target.
        /// </summary>
        private static string uploadXMLDef;
        /// <summary>
        /// Third argument; stays empty when not given, so the batch script then writes an empty
        /// TEENSYTOOLSFOLDER.
        /// </summary>
        private static string teensyToolsFolder = "";

        public static void BadParamsText()
        {
            //No Parameters - The application has been called incorrectly, advise the user:
            Console.WriteLine("Please Ensure all Parameters are in the correct format");
            Console.WriteLine("e.g. MicroWebserver.exe \"C:\\Arduino\\Blink\" COM5");
        }
        static void Main(string[] args)
        {
            if (args.Length == 0)
            {
                BadParamsText();
                return;
            }
            try
            {
                sketchPath = args[0];
                // The port is optional: without it the program only warns and carries on with
                // COMPortName null, which prints as empty text in the instructions and in SET
                // SERIALPORT=.
                if (args.Length>1)
                {
                    COMPortName = args[1];                    
                }
                else
                {
                    Console.WriteLine("Web Debugger: Port or usb device has not been specified. (tip: #1=sketch_path #2=port");
                }
                if (args.Length>2)
                {
                    teensyToolsFolder = args[2];

                }
            }
            catch (FormatException)
            {
                BadParamsText();
            }

            // Built with double quotes stripped, as the upload file path below is, so both share
            // the same root.
            deployToRoot = Path.Combine(sketchPath.Replace("\"", ""), "__vm", deploySubFolder);
            //Get vmps file:
            uploadXMLDef = Path.Combine(sketchPath.Replace("\"", ""), @"__vm\Upload.vmps.xml");

            // Exit code 0 rather than an error: an unuploaded configuration is treated as a normal
            // case, and nothing is created on disk.
            if (File.Exists(uploadXMLDef) == false)
            {
                Console.WriteLine("Information: Unable to deploy the web debugger because this configuration has not been uploaded yet.");
                Environment.Exit(0);
                return;
            }
            // Only the file's presence matters, not its content; renaming the help file written by
            // writeUserInstructions to this name turns off later copies.
            if (File.Exists(Path.Combine(deployToRoot,"DisableUpdates.txt")))
            {
                //User has chosen not to update files:
                writeUserInstructions();
            }
            else
            {
                deployWSServer();
                writeUserInstructions();
            }
        }

        public static void deployWSServer()
        {
            //Set all files:
            deployAllFiles();
        }

        /// <summary>
        /// Recursively mirrors sourceDir into targetDir, creating folders and overwriting existing
        /// files. An IOException on one file is swallowed so the remaining files still copy, while
        /// errors from listing the folders propagate. Files already in targetDir with no
        /// counterpart in sourceDir are left untouched.
        /// </summary>
        static void CopyFolder(string sourceDir, string targetDir)
        {
            Directory.CreateDirectory(targetDir);

            foreach (var file in Directory.GetFiles(sourceDir))
            {
                try
                {
                    File.Copy(
                        file,
                        Path.Combine(targetDir, Path.GetFileName(file)),
                        true);
                }
                catch (IOException)
                {
                }
            }

            // For example, a file at <source>\lib\a.js lands at <target>\lib\a.js through one
            // nested call.
            foreach (var directory in Directory.GetDirectories(sourceDir))
                CopyFolder(
                    directory,
                    Path.Combine(targetDir, Path.GetFileName(directory)));
        }

        private static void writeUserInstructions()
        {
            // Opened with append set to false, so the help file is rewritten on every run,
            // including runs where updates were skipped.
            using (StreamWriter fileWriter = new StreamWriter(Path.Combine(deployToRoot, "HowToDisableUpdates.txt"), false))
            {
                fileWriter.WriteLine("To Prevent Overwriting all Web Files from the Brightfield copy (for customisation in place), rename this file to \"DisableUpdates.txt\"");
                fileWriter.Write("The Debugger files will still be cloned accross on upload");
            }
            Console.WriteLine(" ");
            Console.WriteLine(" ");
            Console.WriteLine(" ");
            Console.WriteLine("torveZa>Debugger>Export Web Debugger Is Enabled. Open the serial monitor to run the soft debugger in Visual Studio.");
            Console.WriteLine(" ");
            Console.WriteLine("----------------------------------------------------------------------------------------------------");
            Console.WriteLine("torveZa Web Debugger Deployed (Experimental Feature)");
            Console.WriteLine("----------------------------------------------------------------------------------------------------");
            Console.WriteLine("Edit and run the \"Start-WebServer.bat\" in file://" + deployToRoot);
            Console.WriteLine(" ");
            Console.WriteLine("Then run the script (or ctrl+click this link): file://" + deployToRoot + @"\Start-WebServer.bat");
            Console.WriteLine("OR Run Directly with the Command Line below from that folder:-");
            Console.WriteLine(" ");
            Console.WriteLine("MicroWebserver.exe " + COMPortName + " 115200 127.0.0.1 8212 8213");
            Console.WriteLine("i.e. MicroWebserver.exe [SerialPort] [SerialBaud] [IPAddress] [WebPort] [WebSocketPort]");
            Console.WriteLine(" ");
            Console.WriteLine("");
            return;


        }

        /// <summary>
        /// Generates the launcher script, overwriting any earlier one, so edits a user made to it
        /// are lost on each deploy.
        /// </summary>
        private static void writeBatchScript(string targetFile)
        {
            try
            {
                using (StreamWriter fileWriter = new StreamWriter(targetFile, false))
                {
                    fileWriter.WriteLine("@ECHO OFF");
                    fileWriter.WriteLine("REM Wrapper Script for torveZa Web Debugger");
                    fileWriter.WriteLine("TITLE torveZa Web Debug Starter");
                    fileWriter.WriteLine("color 18");
                    fileWriter.WriteLine("REM Set the Below Variables to suit your Setup:-");
                    fileWriter.WriteLine("SET SERIALPORT=" + COMPortName);
                    fileWriter.WriteLine("SET IPADDRESS=127.0.0.1");
                    fileWriter.WriteLine("SET BAUDRATE=115200");
                    fileWriter.WriteLine("SET HTMLPORT=8212");
                    fileWriter.WriteLine("SET WEBSOCKETPORT=8213");
                    fileWriter.WriteLine("REM Set these as needed to true, e.g. Nano 33 BLE needs both true (case sensitive)");
                    fileWriter.WriteLine("SET USEDTR=false");
                    fileWriter.WriteLine("SET USERTS=false");
                    fileWriter.WriteLine("REM The below are optional if accessing socket from a remote source (e.g. via DDNS)");
                    fileWriter.WriteLine("SET REMOTEWEBSOCKETADDRESS=");
                    fileWriter.WriteLine("SET REMOTEWEBSOCKETPORT=");
                    fileWriter.WriteLine("SET TEENSYTOOLSFOLDER=" + teensyToolsFolder);
                    fileWriter.WriteLine("REM Kick off the Webserver");
                    // /D "%~dp0" starts the server in the script's own folder so it runs beside
                    // the copied files; the last three values are quoted so empty ones still hold
                    // their argument positions.
                    fileWriter.WriteLine("start \"torveZa Webserver\" /D \"%~dp0\" \"MicroWebserver.exe\" %SERIALPORT% %BAUDRATE% %IPADDRESS% %HTMLPORT% %WEBSOCKETPORT%  %USEDTR% %USERTS% \"%REMOTEWEBSOCKETADDRESS%\" \"%REMOTEWEBSOCKETPORT%\" \"%TEENSYTOOLSFOLDER%\"");

                }
            }
            catch (Exception e)
            {
                // Failure here is only reported on stderr; the program continues and still prints
                // the instructions.
                Console.Error.WriteLine("Unable to create web debugger: " + e.Message + ", file=" + targetFile);
            }
        }

        /// <summary>
        /// Order matters: the target folder is created first, assets and template are copied next,
        /// and the start script is written last, after the executable it launches has been copied.
        /// </summary>
        private static void deployAllFiles()
        {
            string deployVMWebDebuggerFolder;
            //Ensure the deploy folder exists or is created:
            if (!Directory.Exists(deployToRoot))
            {
                try
                {
                    Directory.CreateDirectory(deployToRoot);
                }
                catch (IOException ex)
                {
                    Console.WriteLine(@"Error Deploying Web Server FS: {0}", ex.Message);
                }


            }
            // Each asset tree is copied to a folder of the same name under the target root.
            CopyFolder(Path.Combine(deploymentFilesHome, @"js"), Path.Combine(deployToRoot, "js"));
            CopyFolder(Path.Combine(deploymentFilesHome, @"css"), Path.Combine(deployToRoot, "css"));
            CopyFolder(Path.Combine(deploymentFilesHome, @"images"), Path.Combine(deployToRoot, "images"));

            try
            {
                // The template is renamed on the way, from WebDebugger__TEMPLATE.html to the name
                // in _templateHTMLFileName.
                File.Copy(Path.Combine(deploymentFilesHome, @"WebDebugger__TEMPLATE.html"), Path.Combine(deployToRoot, _templateHTMLFileName), true);
            }
            catch (IOException ex)
            {
                Console.WriteLine(@"Error Deploying Web Server Index File: {0}", ex.Message);
            }
            // A nested __vm folder inside the target, so the XML ends up at
            // <sketch>\__vm\vmWebDebugger\__vm\Upload.vmps.xml.
            deployVMWebDebuggerFolder = Path.Combine(deployToRoot, @"__vm");
            if (!Directory.Exists(deployVMWebDebuggerFolder))
            {
                try
                {
                    Directory.CreateDirectory(deployVMWebDebuggerFolder);
                }
                catch (IOException ex)
                {
                    Console.WriteLine(@"Error Deploying Web Server Data Folder: {0}", ex.Message);
                }
            }
            // Unlike the steps above, this copy has no catch, so a failure here ends the run
            // before the executable and start script are deployed.
            File.Copy(uploadXMLDef, Path.Combine(deployVMWebDebuggerFolder, "Upload.vmps.xml"), true);

            var filecopy = Path.Combine(deploymentFilesHome, @"MicroWebServer.exe");
            var destFile = Path.Combine(deployToRoot, @"MicroWebServer.exe");
            File.Copy(filecopy, destFile, true);

            writeBatchScript(Path.Combine(deployToRoot, @"Start-WebServer.bat"));

        }


    }
}
