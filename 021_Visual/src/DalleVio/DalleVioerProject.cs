#region

using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Xml;

#endregion

namespace DalleVio
{
    /// <summary>
    /// Wraps one sketch project and answers source lists, exports and property lookups through the
    /// reader chosen in the constructor.
    /// </summary>
    public class DalleVioerProject
    {
        public string ProjectName;
        public string ProjectDir;
        public string PrimaryFileFullName;

        private string ProjectFullName;

        private DalleVioArgs vmArgs;
        private DalleVioerProjectReaderBase projectReader;

        internal string ConfigurationName;


        /// <summary>
        ///     This could be either the name of a vcxproj file or project folder.
        /// </summary>
        /// <param name="fileOrFolderName"></param>
        public DalleVioerProject(string fileOrFolderName,DalleVioArgs _vmArgs)
        {
            vmArgs = _vmArgs;

            // A .vcxproj path takes the project name from its folder, not from the project file
            // name, so the primary .ino is expected to be named after the folder.
            if (fileOrFolderName.EndsWith(".vcxproj", StringComparison.InvariantCultureIgnoreCase))
            {
                ProjectFullName = fileOrFolderName;
                ProjectDir = Path.GetDirectoryName(fileOrFolderName);
                ProjectName = Path.GetFileName(ProjectDir);
                PrimaryFileFullName = Path.Combine(ProjectDir, ProjectName + ".ino");
                projectReader = new DalleVioerProjectReaderVcx(fileOrFolderName);
                return;
            }
            // A .cppproj leaves every field and the reader unset, so any later member that uses
            // the reader will fail on this instance.
            if (fileOrFolderName.EndsWith(".cppproj", StringComparison.InvariantCultureIgnoreCase))
            {
                return;
            }

            // no project file but an ino file has been given
            if (File.Exists(fileOrFolderName))
            {
                PrimaryFileFullName = fileOrFolderName;
                ProjectDir = Path.GetDirectoryName(fileOrFolderName);
                ProjectName = Path.GetFileName(ProjectDir);
                projectReader = new DalleVioerProjectReaderFolderOnly(fileOrFolderName);
            }
            else
            {
                // no prooject file but a valid project folder has been given
                ProjectDir = fileOrFolderName;
                ProjectName = Path.GetFileName(ProjectDir);
                PrimaryFileFullName = Path.Combine(ProjectDir, ProjectName + ".ino");
                projectReader = new DalleVioerProjectReaderFolderOnly(ProjectDir);
            }
        }

        /// <summary>
        /// Lists the project's own sources, then each shared project's files, then each shared
        /// library's files, indented one level per nesting.
        /// </summary>
        public string DumpSourceFileList
        {
            get
            {
                var sw = new StringWriter();

                sw.WriteLine("--- Sources {0} ", projectReader.ProjectTitle);
                foreach (var fileName in projectReader.SourceFileNameList)
                {
                    sw.WriteLine("\t" + fileName.Value);
                }

                foreach (var shared in projectReader.SharedProjects)
                {
                    DalleVioerProjectReaderBase opr = shared.Value;
                    sw.WriteLine("\t--- Shared Project {0}", shared.Key);
                    foreach (var fileName in opr.SourceFileNameList)
                    {
                        sw.WriteLine("\t\t" + fileName.Value);
                    }
                }

                foreach (var shared in projectReader.SharedLibraries)
                {
                    DalleVioerProjectReaderBase opr = shared.Value;
                    sw.WriteLine("\t--- Shared Library {0}", shared.Key);
                    foreach (var fileName in opr.SourceFileNameList)
                    {
                        sw.WriteLine("\t\t" + fileName.Value);
                    }
                }
                return sw.ToString();
            }
        }

        
        /// <summary>
        /// Copies all sources into a fresh temp tree and zips it, returning the full path of the
        /// zip written.
        /// </summary>
        public string ExportSourceFileListAsSketch()
        {
            var exportDestFile = vmArgs.get("builder.export_dest_file");
            var exportDestPath = vmArgs.get("builder.export_dest_path");
            var includeLibrariesAsCpp = vmArgs.getBool("builder.export_libs");
            var exportIno = vmArgs.getBool("builder.export_sketch");
            var exportDeleteIfExists = vmArgs.getBool("builder.export_delete_if_exists");


            // ensure that we have a work folder
            var tempName = Path.GetTempFileName();
            var fi = new FileInfo(tempName);
            var tempFolderName = Path.Combine(fi.DirectoryName, Path.GetFileNameWithoutExtension(fi.Name));
            var tempFolder = new DirectoryInfo(tempFolderName);
            if (tempFolder.Exists)
            {                
                throw new Exception("The temp folder to be used for export already exists: " + tempFolderName);
            }
            try
            {
                tempFolder.Create();
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to create the temp folder to be used for export: " + tempFolderName, ex);
            }

            // ensure that we have a project folder to dump all the files into
            // this makes the build compatible with eclipse build extraction made easier
            var mainFolder = tempFolder.CreateSubdirectory(ProjectName);


            var main = mainFolder;
            var libsFolder = (DirectoryInfo)null;

            // make a folder for the libraries
            libsFolder = main.CreateSubdirectory("Libraries");

            // copy any loose files over
            var sw = new StringWriter();            
            sw.WriteLine("--- Sources {0} ", projectReader.ProjectTitle);
            foreach (var fileName in projectReader.SourceFileNameList)
            {
                sw.WriteLine("\t" + fileName.Value);

                // A source path under ProjectDir, in any casing, keeps its path below the main
                // folder; one outside ProjectDir is copied into the main folder by its file name.
                var newFileName = fileName.Value.StartsWith(ProjectDir, StringComparison.OrdinalIgnoreCase) ? mainFolder.FullName + fileName.Value.Substring(ProjectDir.Length) : Path.Combine(mainFolder.FullName, Path.GetFileName(fileName.Value));
                var destDir = Path.GetDirectoryName(newFileName);
                if (!Directory.Exists(destDir)) Directory.CreateDirectory(destDir);
                // File.Copy without overwrite throws if two sources map to the same destination,
                // for example a shared project file that has the same relative path as a main
                // project file.
                File.Copy(fileName.Value, newFileName);
            }

            // copy any shared projects over direct to the root project folder
            foreach (var shared in projectReader.SharedProjects)
            {
                DalleVioerProjectReaderBase opr = shared.Value;
                sw.WriteLine("\t--- Shared Project {0}", shared.Key);
                foreach (var fileName in opr.SourceFileNameList)
                {
                    sw.WriteLine("\t\t" + fileName.Value);

                    // Shared project files are flattened into the main sketch folder, keeping
                    // their path relative to their own project folder; one outside that folder
                    // goes in by its file name.
                    var newFileName = fileName.Value.StartsWith(opr.ProjDir, StringComparison.OrdinalIgnoreCase) ? mainFolder.FullName + fileName.Value.Substring(opr.ProjDir.Length) : Path.Combine(mainFolder.FullName, Path.GetFileName(fileName.Value));
                    var destDir = new FileInfo(newFileName).DirectoryName;
                    if (!Directory.Exists(destDir)) Directory.CreateDirectory(destDir);
                    File.Copy(fileName.Value, newFileName);
                }
            }

            // copy any libraries over as external cpp libraries
            foreach (var shared in projectReader.SharedLibraries)
            {
                DalleVioerProjectReaderBase opr = shared.Value;
                sw.WriteLine("\t--- Shared Library Project {0}", shared.Key);

                foreach (var fileName in opr.SourceFileNameList)
                {
                    sw.WriteLine("\t\t" + fileName.Value);

                    var libraryProjectDir = new DirectoryInfo(opr.ProjDir);
                    var projectFolderName = libraryProjectDir.Name;

                    // Library files keep their path under Libraries\<library folder name>, for
                    // example C:\libs\Foo\src\a.cpp from C:\libs\Foo becomes
                    // ...\Libraries\Foo\src\a.cpp; a file outside the library folder goes in
                    // ...\Libraries\Foo by its file name.
                    var newFileName = fileName.Value.StartsWith(opr.ProjDir, StringComparison.OrdinalIgnoreCase) ? libsFolder.FullName + Path.DirectorySeparatorChar + projectFolderName + fileName.Value.Substring(opr.ProjDir.Length) : Path.Combine(libsFolder.FullName, projectFolderName, Path.GetFileName(fileName.Value));
                    var destDir = new FileInfo(newFileName).DirectoryName;
                    if (!Directory.Exists(destDir)) Directory.CreateDirectory(destDir);
                    File.Copy(fileName.Value, newFileName);
                }
            }

            //clean up dest name
            var dstFile = exportDestFile;
            // With no destination file set, any configured export_dest_path is overwritten and the
            // zip goes to <ProjectDir>\__vm\export\<ProjectName>_<filetime>.zip.
            if (string.IsNullOrEmpty(dstFile))
            {
                // if none is defined then create a new zip file in the sketch folder/__vm/export folder
                exportDestPath = Path.Combine(ProjectDir, "__vm\\export");
                dstFile = exportDestPath;
                if (!Directory.Exists(dstFile))
                {
                    try
                    {
                        Directory.CreateDirectory(dstFile);
                    }
                    catch (Exception ex)
                    {
                        throw new Exception("Unable to create output folder for export: " + dstFile, ex);
                    }
                }
                // ToFileTime gives the count of 100 ns ticks since 1601 UTC, so names made in
                // different ticks differ.
                dstFile = Path.Combine(dstFile, ProjectName + "_" + DateTime.Now.ToFileTime() + ".zip");
            }
            else
            {
                // replace any macros present in the name                
                dstFile = dstFile.Replace("@(CurDateTimeAsLong)", DateTime.Now.ToFileTime().ToString());
                dstFile = dstFile.Replace("@(ProjDir)", ProjectDir);

                // ensure that we have a folder to send the file to
                exportDestPath = Path.GetDirectoryName(dstFile);
                if (!Directory.Exists(exportDestPath))
                {
                    try
                    {
                        Directory.CreateDirectory(exportDestPath);
                    }
                    catch (Exception ex)
                    {
                        throw new Exception("Unable to create output folder for export: " + dstFile, ex);
                    }
                }
            }

            //delete any existing file if required
            if (File.Exists(dstFile))
            {
                // An existing zip is only replaced when builder.export_delete_if_exists is true.
                if (!exportDeleteIfExists) throw new Exception("Destination file already exists (-builder.export_delete_if_exists=false): " + dstFile);
                File.Delete(dstFile);
            }

            //build the zip file
            ZipFile.CreateFromDirectory(tempFolder.FullName, dstFile);

            //clean up
            foreach (var f in tempFolder.GetFiles("*", SearchOption.AllDirectories))
            {
                f.Delete();
            }
            try
            {
                tempFolder.Delete();
            }
            catch
            {
            }
            try
            {
                // Removes the placeholder file that GetTempFileName created.
                File.Delete(tempName);
            }
            catch
            {
            }
            return dstFile;
        }

        /// <summary>
        /// A non-empty command-line value wins over the project file's UserProperties; an unknown
        /// name yields an empty string.
        /// </summary>
        internal string GetProjectStringProperty(string pName)
        {
            if (vmArgs.get(pName) != "")
            {
                return vmArgs.get(pName);
            }
            if (!projectReader.GlobalVariables.ContainsKey(pName)) return "";
            if (vmArgs.getBool("builder.dump_project_properties")) Console.WriteLine("Project Property: "+pName+"="+projectReader.GlobalVariables[pName]);
            return projectReader.GlobalVariables[pName];
        }

        internal string GetProjectConfigurationStringProperty(string pName)
        {
            // Keys are expected in the form config.<ConfigurationName>.<pName>.
            if (!projectReader.GlobalVariables.ContainsKey("config." + ConfigurationName + "." + pName)) return "";
            return projectReader.GlobalVariables["config." + ConfigurationName + "." + pName];
        }

        internal string GetProjectBoardOptionProperty(string mId,Board oBoard)
        {
            if (oBoard == null) return "";
            // Board options are looked up as custom_<board id>_<option id>, so a command-line
            // value overrides them as well.
            return GetProjectStringProperty("custom_" + oBoard.getId() + "_" + mId);                              
        }




        internal string GetVSProjectOutputDirectory()
        {
            return "";
         
        }

        /// <summary>
        /// Returns the own sources keyed as the reader keys them, adding shared project files keyed
        /// by file name; a shared file whose name is already present is skipped and recorded as
        /// "title,file;" in ErrMsg.
        /// </summary>
        internal SortedList<string, string> GetFileNamesOfProject(Board brd, out string ErrMsg)
        {
            ErrMsg = "";
            // Copies the reader's list so adding shared files does not change the reader.
            var Result = new SortedList<string, string>(projectReader.SourceFileNameList);
            var pathWriter = new StringWriter();
            foreach (var item in projectReader.SharedProjects)
            {
                DalleVioerProjectReaderBase opr = item.Value;
                foreach (var fileName in opr.SourceFileNameList)
                {
                    var f = Path.GetFileName(fileName.Value);
                    if (!Result.ContainsKey(f))
                    {
                        Result.Add(f, fileName.Value);
                    }
                    else
                    {
                        ErrMsg = ErrMsg + item.Value.ProjectTitle + "," + f + ";";
                    }
                }
                // WriteLine adds a newline after each ';', so the trimmed shared project path
                // string still contains line breaks between entries, unlike the library paths
                // below.
                pathWriter.WriteLine(opr.ProjDir + ";");
            }
            brd.put("vm.runtime.compiler.shared_project_paths", pathWriter.ToString().Trim(';'));
            brd.put("vm.runtime.compiler.shared_project_errormessages", ErrMsg);

            pathWriter = new StringWriter();
            foreach (var item in projectReader.SharedLibraries)
            {
                DalleVioerProjectReaderBase opr = item.Value;
                pathWriter.Write(opr.ProjDir + ";");
            }
            brd.put("vm.runtime.compiler.shared_library_paths", pathWriter.ToString().Trim(';'));

            return Result;
        }
    }
}
