/*
 * Builds a flash filesystem image from the project's www or data folder and writes it to an
 * ESP8266, either over a serial port or over the network. run calls createAndUpload, which reads
 * every setting from the shared BoardPreferences and finds an image tool, a Python interpreter and
 * an uploader. It then starts the image tool and the uploader as child processes through
 * listenOnProcess, the uploader by way of sysExec. The tool search rewrites the mkspiffsCmd and
 * mkspiffsTool fields, so it must finish before the image file name, the log labels and the tool
 * arguments are built from them. Child output is copied line by line to this process's console.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;

using System.IO;
using System.Text;

using System.Windows.Forms;
using System.Security.Cryptography;

namespace ESP8266FSUpload
{
    public class ESP8266FS
    {
        private BoardPreferences boardPreferences;

        /// <summary>
        /// Starts as the SPIFFS tool and is switched to "mklittlefs" or "mkfatfs" when earlier
        /// candidates are not found. Later code chooses the Python name and the argument layout by
        /// comparing against these values.
        /// </summary>
        string mkspiffsCmd = "mkspiffs.exe";
        /// <summary>
        /// Short file system name that goes into every log prefix and into the image file name, for
        /// example "littlefs" gives "&lt;project&gt;.littlefs.bin".
        /// </summary>
        string mkspiffsTool = "spiffs";

        internal ESP8266FS(BoardPreferences _boardPreferences)
        {
            boardPreferences = _boardPreferences;
        }


        public String getMenuTitle()
        {
            return "ESP8266 Sketch Data Upload";
        }

        /// <summary>
        /// Runs arguments[0] as the executable. The remaining items are joined with single spaces
        /// into one command line, so callers must wrap any item that may contain spaces with
        /// quotes(). Returns the child's exit code, or -1 if starting or waiting throws.
        /// </summary>
        private int listenOnProcess(string[] arguments)
        {
            try
            {
                System.Diagnostics.Process spiffsCreateOrUpload = new Process();

                spiffsCreateOrUpload.StartInfo.FileName = arguments[0];
                spiffsCreateOrUpload.StartInfo.CreateNoWindow = true;
                spiffsCreateOrUpload.StartInfo.UseShellExecute = false;
                spiffsCreateOrUpload.StartInfo.RedirectStandardError = true;
                spiffsCreateOrUpload.StartInfo.RedirectStandardOutput = true;
                spiffsCreateOrUpload.EnableRaisingEvents = true;

                spiffsCreateOrUpload.OutputDataReceived += new DataReceivedEventHandler(SPIFFSDataReceived);
                spiffsCreateOrUpload.ErrorDataReceived += new DataReceivedEventHandler(SPIFFSErrorReceived);

                List<string> args = new List<string>();
                args = arguments.ToList<string>();
                args.RemoveAt(0);

                // The verbose echo replaces the item after "-a", the espota password, with
                // asterisks. The masking works on a copy, so the real command line still carries
                // the password.
                if (boardPreferences.getBool("upload.verbose"))
                {
                    List<string> logArgs = new List<string>(args);
                    int passwordIndex = logArgs.IndexOf("-a");
                    if (passwordIndex >= 0 && passwordIndex + 1 < logArgs.Count)
                    {
                        logArgs[passwordIndex + 1] = "********";
                    }
                    Console.Out.WriteLine(@"""{0}"" {1}", spiffsCreateOrUpload.StartInfo.FileName, String.Join(" ", logArgs.ToArray()));
                }

                spiffsCreateOrUpload.StartInfo.Arguments = String.Join(" ", args);
                spiffsCreateOrUpload.Start();
                // Asynchronous reads can only begin after Start; without them the redirected pipes
                // could fill and block the child before WaitForExit returns.
                spiffsCreateOrUpload.BeginErrorReadLine();
                spiffsCreateOrUpload.BeginOutputReadLine();
                // WaitForExit with no timeout also waits for the asynchronous output handlers to
                // drain, so every line has been printed before the exit code is read.
                spiffsCreateOrUpload.WaitForExit();

                return spiffsCreateOrUpload.ExitCode;
            }
            catch (Exception exception)
            {
                Console.Error.WriteLine(exception.Message);

                return -1;
            }
        }

        /// <summary>
        /// Runs once per stderr line. A null Data value marks the end of the stream and empty lines
        /// are skipped.
        /// </summary>
        private void SPIFFSErrorReceived(object sender, DataReceivedEventArgs e)
        {
            if (!String.IsNullOrEmpty(e.Data))
            {
                Console.Error.WriteLine(e.Data);
                Console.Error.Flush();
            }
        }

        private void SPIFFSDataReceived(object sender, DataReceivedEventArgs e)
        {
            if (!String.IsNullOrEmpty(e.Data))
            {
                Console.Out.WriteLine(e.Data);
                Console.Out.Flush();
            }
        }

        /// <summary>
        /// Runs an upload command and prints a success or failure line. Both a nonzero exit code
        /// and the -1 from listenOnProcess count as failure.
        /// </summary>
        private void sysExec(string[] arguments)
        {
            try
            {

                if (listenOnProcess(arguments) != 0)
                {
                    Console.Out.WriteLine(mkspiffsTool.ToUpper() + " Upload failed!");
                }
                else
                {
                    Console.Out.WriteLine(mkspiffsTool.ToUpper() + " Image Uploaded");

                }
            }
            catch (Exception)
            {
                Console.Out.WriteLine(mkspiffsTool.ToUpper() + " Upload failed!");
            }



        }

        /// <summary>
        /// Returns the MD5 of the UTF-8 bytes as 32 lower-case hex characters, giving a
        /// fixed-length folder name whatever characters the project name holds.
        /// </summary>
        string md5Hex(string sIn)
        {
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            byte[] hash = System.Text.Encoding.UTF8.GetBytes(sIn);
            hash = md5.ComputeHash(hash);
            StringBuilder sb = new StringBuilder();
            foreach (byte b in hash)
            {
                sb.Append(b.ToString("x2").ToLower());
            }
            return sb.ToString();
        }

        /// <summary>
        /// Creates and returns &lt;build.path&gt;/&lt;md5 of "project.name.spiffs"&gt;, so each
        /// project gets its own output folder. Create does nothing if the folder already exists,
        /// and any failure is logged and yields "".
        /// </summary>
        string getBuildFolderPath()
        {
            try
            {
                DirectoryInfo d = new DirectoryInfo(Path.Combine(boardPreferences.get("build.path"), md5Hex(boardPreferences.get("project.name") + ".spiffs")));
                d.Create();
                return d.FullName;

            }
            catch (Exception e)
            {
                Console.Error.WriteLine("FS upload unable to establish build path {0}. Path={1}, File={2}", e.Message, boardPreferences.get("build.path"), md5Hex(boardPreferences.get("project.name")));
            }
            return "";
        }

        /// <summary>
        /// Reads a size or address setting, with empty giving 0. Only a lower-case "0x" prefix is
        /// read as hex, so "0x300000" gives 3145728. Any other text goes to Int32.Parse, which
        /// throws on non-decimal input; createAndUpload catches that.
        /// </summary>
        long getIntPref(string name)
        {
            string str = boardPreferences.get(name);
            if (String.IsNullOrEmpty(str))
                return 0;

            if (str.StartsWith("0x"))
            {
                return Convert.ToInt32(str.Substring(2), 16);
            }
            else
            {
                return Int32.Parse(str);
            }
        }


        /// <summary>
        /// Every early return only prints a message, and nothing is thrown to the caller except
        /// when no data folder exists.
        /// </summary>
        void createAndUpload()
        {
            //
            // SPIFFS params
            //

            string platformPath = boardPreferences.get("platform.path");

            // Read spiffs parameters passed from IDE
            if (boardPreferences.get("build.spiffs_start") == "" || boardPreferences.get("build.spiffs_end") == "")
            {
                // Both flash bounds must be present, since the image size is end minus start.
                Console.WriteLine(mkspiffsTool.ToUpper() + " is not Defined for " + boardPreferences.get("board.name") + ". Please review the board options menu.");

                return;
            }


            long spiffs_start, spiffs_end, spiffs_page, spiffs_block;
            try
            {
                spiffs_start = getIntPref("build.spiffs_start");
                spiffs_end = getIntPref("build.spiffs_end");

                spiffs_page = getIntPref("build.spiffs_pagesize");
                // A missing or zero page size falls back to 256 bytes and a missing block size to
                // 4096.
                if (spiffs_page == 0)
                    spiffs_page = 256;
                spiffs_block = getIntPref("build.spiffs_blocksize");
                if (spiffs_block == 0)
                    spiffs_block = 4096;
            }

            catch (Exception exc)
            {
                Console.WriteLine(exc.ToString());
                return;
            }

            // The search order is platform tools, then a tools/mkspiffs subfolder, then
            // runtime.tools.mkspiffs.path. After that it tries mklittlefs in the same three kinds
            // of places, and finally mkfatfs. An empty runtime path leaves just the file name,
            // which FileInfo resolves against the working directory.
            FileInfo mkspiffsExe = new FileInfo(Path.Combine(platformPath + @"/tools", mkspiffsCmd));
            //
            // try to check alternate path
            //
            if (!mkspiffsExe.Exists)
            {
                mkspiffsExe = new FileInfo(Path.Combine(platformPath + @"/tools/mkspiffs", mkspiffsCmd));
                //
                // try to check alternate path
                //
                if (!mkspiffsExe.Exists)
                {
                    mkspiffsExe = new FileInfo(Path.Combine(boardPreferences.get("runtime.tools.mkspiffs.path"), mkspiffsCmd));
                    if (!mkspiffsExe.Exists)
                    {

                        //
                        // try to check alternate path
                        //
                        mkspiffsCmd = "mklittlefs";
                        // From here on the format is LittleFS, and the field changes are visible
                        // to everything after the search.
                        mkspiffsTool = "littlefs";
                        mkspiffsExe = new FileInfo(Path.Combine(platformPath + @"/tools", mkspiffsCmd + ".exe"));

                        if (!mkspiffsExe.Exists)
                        {
                            mkspiffsExe = new FileInfo(Path.Combine(platformPath + @"/tools/mklittlefs", mkspiffsCmd + ".exe"));
                            //
                            // try to check alternate path
                            //
                            if (!mkspiffsExe.Exists)
                            {
                                string pathToTool = boardPreferences.get("runtime.tools.mklittlefs.path");
                                if (String.IsNullOrEmpty(pathToTool))
                                {
                                    Console.Error.WriteLine(mkspiffsTool.ToUpper() + @" Error: mkspiffs.exe or mklittlefs.exe not found! Please add 'runtime.tools.mklittlefs.path=[mklittlefs.exe path only]' to a local project board.txt or global config file.");
                                    return;
                                }
                                // A value that names only a folder is searched recursively and the
                                // first mklittlefs.exe found is taken. If none is found, or the
                                // folder does not exist, the file name is appended so the
                                // existence check below reports it.
                                if (pathToTool.ToLower().IndexOf(".exe") == -1)
                                {                                   
                                    if (Directory.Exists(pathToTool))
                                    {
                                        var files = Directory.GetFiles(pathToTool,mkspiffsCmd + ".exe",SearchOption.AllDirectories);
                                        if (files.Length > 0)
                                        {
                                           pathToTool = files[0];                                           
                                        }
                                        else
                                        {
                                            pathToTool = Path.Combine(pathToTool, mkspiffsCmd + ".exe");

                                        }
                                    }
                                    else
                                    {
                                        pathToTool = Path.Combine(pathToTool, mkspiffsCmd + ".exe");

                                    }
                                }
                                mkspiffsExe = new FileInfo(pathToTool);
                                if (!mkspiffsExe.Exists)
                                {                                  

                                    mkspiffsCmd = "mkfatfs";
                                    mkspiffsTool = "fatfs";
                                    if (String.IsNullOrEmpty(boardPreferences.get("runtime.tools.mkfatfs.path")))
                                    {
                                        Console.Error.WriteLine("SPIFFS Error: mkspiffs.exe or mklittlefs.exe not found!\r\n\tPath=" + pathToTool);
                                        return;
                                    }
                                    // The mkfatfs path may still contain the literal
                                    // "{runtime.vm.ide.platforms.path}" token, which is replaced
                                    // with that setting's value before the check.
                                    string fatfspath = Path.Combine(boardPreferences.get("runtime.tools.mkfatfs.path"), mkspiffsCmd + ".exe").Replace("{runtime.vm.ide.platforms.path}", boardPreferences.get("runtime.vm.ide.platforms.path"));
                                    mkspiffsExe = new FileInfo(fatfspath);
                                    if (!mkspiffsExe.Exists)
                                    {
                                        Console.Error.WriteLine(mkspiffsTool.ToUpper() + " Error: mkfatfs.exe not found!\r\n" + fatfspath);
                                        return;
                                    }
                                    mkspiffsExe = new FileInfo(fatfspath);
                                }
                            }
                        }
                    }
                }
            }


            //Look for upload.py or esptool.exe in esp8266 arduino folder
            string pythonExename;
            // mklittlefs setups get "python3.exe", the rest "python.exe".
            if(mkspiffsCmd == "mklittlefs")
            {
               pythonExename = "python3.exe";
            }
            else
            {
              pythonExename = "python.exe";
            }

            string uploaderPath = "";
            // upload.py is optional: when present it becomes the serial uploader in place of the
            // esptool executable.
            FileInfo uploaderPy = new FileInfo(platformPath + @"/tools/upload.py");
            if (uploaderPy.Exists)
            {
                uploaderPath = uploaderPy.FullName;
            }
            // The interpreter that runs upload.py or espota.py: the one shipped with the platform
            // when found, else the command name from the search path.
            {
                List<string> pythonPaths = new List<string>();

                pythonPaths.Add(platformPath + @"/tools");
                pythonPaths.Add(platformPath + @"/tools/python3");
                pythonPaths.Add(boardPreferences.get("runtime.tools.python3.path"));

                // The first folder holding the chosen interpreter wins. An empty
                // runtime.tools.python3.path entry combines to the bare name, which is checked
                // against the working directory.
                foreach (var ppath in pythonPaths)
                {
                    FileInfo pythonExe = new FileInfo(Path.Combine(ppath, pythonExename));
                    if (pythonExe.Exists)
                    {
                        pythonExename = pythonExe.FullName;
                        break;
                    }

                }
            }

            if (!uploaderPy.Exists)
            {
                Console.Error.WriteLine("Warning: Unable to find Python Upload Tool: {0}", uploaderPy);
            }


            bool isNetwork = false;


            FileInfo uploaderExe = null;
            FileInfo uploaderEsp = null;

            // The port setting decides the upload route, so nothing is built without it.
            string port = boardPreferences.get("serial.port");
            if (String.IsNullOrEmpty(port))
            {
                Console.Error.WriteLine(mkspiffsTool.ToUpper() + @" Error: serial port not defined!");
                return;

            }

            if (port.Split('.').Length == 4)
            {
                isNetwork = true;

                string espota = "espota.py";
                uploaderExe = new FileInfo(Path.Combine(platformPath + @"/tools", espota));

                if (!uploaderExe.Exists)
                {
                    Console.Error.WriteLine(mkspiffsTool.ToUpper() + " Error: espota not found!");
                    return;
                }

            }
            else
            {
                // The esptool command is looked for in tools, tools/esptool and
                // runtime.tools.esptool.path. Not finding it is only fatal when upload.py is also
                // absent, because either one can do the serial upload.
                string espexe = boardPreferences.get("tools.esptool.cmd");
                uploaderEsp = new FileInfo(Path.Combine(platformPath + @"/tools", espexe));
                if (!uploaderEsp.Exists)
                {
                    uploaderEsp = new FileInfo(Path.Combine(platformPath + @"/tools/esptool", espexe));

                    if (!uploaderEsp.Exists)
                    {
                        uploaderEsp = new FileInfo(Path.Combine(boardPreferences.get("runtime.tools.esptool.path"), espexe));

                        if (!uploaderEsp.Exists && uploaderPath == "")
                        {
                            Console.Error.WriteLine(mkspiffsTool.ToUpper() + " Error: esptool not found!");
                            return;
                        }
                    }
                }
            }

            int filecount = 0;
            // A www folder is preferred, and data is used only when www does not exist.
            DirectoryInfo dataDirPath = new DirectoryInfo(Path.Combine(boardPreferences.get("project.path"), "www"));
            if (!dataDirPath.Exists)
            {
                dataDirPath = new DirectoryInfo(Path.Combine(boardPreferences.get("project.path"), "data"));
            }
            if (!dataDirPath.Exists)
            {
                Console.WriteLine("Local data folder not found: " + dataDirPath.FullName);
                // This is the only failure that throws; run does not catch it, so it ends the
                // program with an unhandled exception.
                throw new SystemException("Local data folder not found: " + dataDirPath.FullName);
            }
            if (dataDirPath.Exists)
            {
                FileInfo[] files = dataDirPath.GetFiles("*.*", SearchOption.AllDirectories);
                if (files.Length > 0)
                {
                    foreach (FileInfo dataFile in files)
                    {
                        // Files whose names start with a dot are neither counted nor listed, so a
                        // folder holding only such files counts as empty.
                        if (!dataFile.Name.StartsWith("."))
                        {
                            filecount++;
                            Console.WriteLine(dataFile.FullName);
                        }
                    }
                }
            }

            string spiffsInputDir = dataDirPath.FullName;
            string mkspiffsPath = mkspiffsExe.FullName;
            string projectName = boardPreferences.get("project.name");
            // Combines with the mkspiffsTool field, for example <build folder>/sketch.spiffs.bin.
            // If the build folder could not be made, the path starts with just "/".
            string spiffsOutputPath = getBuildFolderPath() + @"/" + projectName + @"." + mkspiffsTool + ".bin";
            string resetMethod = boardPreferences.get("upload.resetmethod");
            string uploadSpeed = boardPreferences.get("upload.speed");
            string spiffsBuildAddress = boardPreferences.get("build.spiffs_start");
            //
            // network params
            //
            string networkUploadPassword = boardPreferences.get("network.password");
            if (networkUploadPassword == "")
            {
                boardPreferences.put("network.password", "");
            }

            string networkPort = boardPreferences.get("network.port");

            var dlgName = mkspiffsTool.ToUpper() + " Create";

            // The dialog appears only when no files were counted, thanks to short-circuit
            // evaluation. Any answer but Yes stops before the image is created.
            if (filecount == 0 &&
                MessageBox.Show("No files have been found in your data folder!" + "\n" + @"Are you sure you want to create an empty SPIFFS image?", dlgName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) !=
              DialogResult.Yes)
            {
                Console.Error.WriteLine(mkspiffsTool.ToUpper() + " Warning: mkspiffs cancelled!");
                return;
            }
            Console.Out.WriteLine(mkspiffsTool.ToUpper() + " Creating Image...");
            Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] data   : " + spiffsInputDir);
            // The size is end minus start, so start 0x300000 and end 0x3FB000 give 1028096 bytes,
            // shown as 1004 after integer division by 1024.
            Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] size   : " + ((spiffs_end - spiffs_start) / 1024).ToString());
            Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] page   : " + spiffs_page.ToString());
            Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] block  : " + spiffs_block.ToString());


            try
            {
                // The image size passed to the tool is end minus start in bytes, the same value as
                // above before dividing.
                string[] createArgs = new string[] { mkspiffsPath, "-c", quotes(spiffsInputDir), "-p", spiffs_page.ToString(), "-b", spiffs_block.ToString(), "-s", (spiffs_end - spiffs_start).ToString(), quotes(spiffsOutputPath) };
                if (mkspiffsCmd == "mkfatfs")
                {
                    // mkfatfs is given only the data folder, size and output file, without the
                    // page and block options.
                    createArgs = new string[] { mkspiffsPath, "-c", quotes(spiffsInputDir), "-s", (spiffs_end - spiffs_start).ToString(), quotes(spiffsOutputPath) };
                }
                // A nonzero exit code stops here, so no upload is tried with a missing or partial
                // image.
                int spiffsCreateResult = listenOnProcess(createArgs);
                if (spiffsCreateResult != 0)
                {
                    Console.Error.WriteLine(mkspiffsTool.ToUpper() + " Create Failed!");
                    return;
                }
            }
            catch (Exception exception)
            {
                Console.Error.WriteLine(mkspiffsTool.ToUpper() + " Create Failed!\r\n{0}", exception.ToString());
                return;
            }


            Console.Out.WriteLine(mkspiffsTool.ToUpper() + " Uploading Image...");
            Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] upload : " + spiffsOutputPath);
            if (isNetwork)
            {
                Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] IP     : " + port);
                // With verbose upload on, espota gets -d and -r. Otherwise these stay empty and
                // only add spaces to the joined command line.
                string verbose = "";
                string result = "";
                if (boardPreferences.getBool("upload.verbose"))
                {
                    verbose = "-d";
                    result = "-r";
                }
                if (networkUploadPassword != "")
                {
                    // The -s flag tells espota to write the filesystem area instead of the sketch.
                    // The password is passed only when one is set, and the -a position is what
                    // listenOnProcess masks in its echo.
                    sysExec(new string[] { pythonExename, quotes(uploaderExe.FullName), "-i", port, "-p", networkPort, "-a", networkUploadPassword, "-s", "-f", quotes(spiffsOutputPath), verbose, result });

                }
                else
                {
                    sysExec(new string[] { pythonExename, quotes(uploaderExe.FullName), "-i", port, "-s", "-f", quotes(spiffsOutputPath), verbose, result });
                }
            }

            else
            {
                // "--end" is dropped only when upload.py's full path has more than three
                // backslash-separated parts and the board's esptool upload pattern does not use
                // "--end". In that case the configured esptool command, if any, replaces the
                // Python interpreter.
                string espEnd = "--end";
                if (uploaderPath.Contains(@"\"))
                {
                    string[] path = uploaderPath.Split('\\');
                    if (path.Length > 3)
                    {
                        if (!boardPreferences.get("tools.esptool.upload.pattern").Contains("--end"))
                        {
                            espEnd = "";
                            if (boardPreferences.get("tools.esptool.cmd") != "")
                            {
                                pythonExename = boardPreferences.get("tools.esptool.cmd");
                            }
                        }
                    }
                }



                Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] address: " + spiffsBuildAddress);
                Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] reset  : " + resetMethod);
                Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] port   : " + port);
                Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] speed  : " + uploadSpeed);
                if (uploaderPath != null && uploaderPath != "")
                {
                    Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] python   : " + pythonExename);
                    Console.Out.WriteLine("[" + mkspiffsTool.ToUpper() + "] uploader : " + uploaderPath);
                }

                if (uploaderPath != null && uploaderPath != "")
                {
                    // Writes the image at the flash address taken verbatim from
                    // build.spiffs_start, the same start used for the size.
                    sysExec(new string[] { pythonExename, quotes(uploaderPath), "--chip", "esp8266", "--port", port, "--baud", uploadSpeed, "write_flash", spiffsBuildAddress, quotes(spiffsOutputPath), espEnd }
                                    );
                }
                else
                {
                    // Without upload.py, the esptool executable gets the reset method, baud rate,
                    // port, address and image file as separate -c options.
                    sysExec(new string[] { uploaderEsp.FullName, "-cd", resetMethod, "-cb", uploadSpeed, "-cp", port, "-ca", spiffsBuildAddress, "-cf", quotes(spiffsOutputPath) }
                                    );

                }

            }
        }
        /// <summary>
        /// Public entry point; all work and all error reporting happen in createAndUpload.
        /// </summary>
        public void run()
        {

            createAndUpload();
        }

        /// <summary>
        /// Wraps a value in double quotes so a path with spaces survives being joined into one
        /// command line. Quote characters inside the value are left as they are.
        /// </summary>
        private string quotes(string s)
        {
            return string.Format("\"{0}\"", s);
        }
    }
}
