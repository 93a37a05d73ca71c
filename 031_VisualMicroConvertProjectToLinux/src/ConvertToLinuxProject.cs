/*
 * Converts a solution's Arduino-style .vcxproj projects into Linux-style projects and rewrites the
 * .sln file's configuration sections to match. Convert wraps _Convert, which runs in a fixed
 * order: it backs up the .sln, scans and classifies each .vcxproj (backing each one up), reads the
 * project configuration mappings, rewrites the solution configuration sections, saves the .sln,
 * and then edits and saves each convertible project's XML. Every step writes its progress into one
 * shared VMConverterReturnInfo, and every backup shares one timestamped folder cached in
 * backupPath. AddOrUpdateXElement is the common helper for setting child element values in the
 * project XML.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

using System.Xml.Linq;

namespace Visual.Micro.ConvertProjectToLinux
{
    /// <summary>
    /// One instance holds both the output object and the cached backup folder, so everything one
    /// instance reports and backs up lands in the same places.
    /// </summary>
    public class ConvertToLinuxProject
    {
        /// <summary>
        /// Receives every message from every call on this instance; Convert and _Convert hand back
        /// this same object rather than a new one.
        /// </summary>
        private VMConverterReturnInfo ReturnMe;
        /// <summary>
        /// Appended to each backed-up file's name, so Sketch.vcxproj is copied as
        /// Sketch.vcxproj.vmconvert.
        /// </summary>
        private string BackupFileSuffix = ".vmconvert";
        public ConvertToLinuxProject()
        {
            ReturnMe = new VMConverterReturnInfo();
        }

        /// <summary>
        /// Entry point. Any exception thrown while converting is caught here: its message goes to
        /// standard output and its full text, stack included, goes to verbose output. The object
        /// returned carries whatever messages were added before the failure.
        /// </summary>
        public VMConverterReturnInfo Convert(string PathToSLNFile)
        {
            try
            {
                return _Convert(PathToSLNFile);
            } catch ( Exception x ) {
                ReturnMe.AddStdOutputMessage(x.Message);
                ReturnMe.AddVerboseOutputMessage(x.ToString());
                return ReturnMe;
            }
        }

        /// <summary>
        /// Runs every conversion step in order and returns early with an ERROR or NULL message when
        /// a step cannot go on. Files already written by earlier steps stay written when a later
        /// step returns early or throws.
        /// </summary>
        private VMConverterReturnInfo _Convert(string PathToSLNFile)
        {

            //check that a path was given and the file exists
            if (string.IsNullOrEmpty(PathToSLNFile) || !File.Exists(PathToSLNFile))
            {
                ReturnMe.AddStdOutputMessage("ERROR: Please pass the SLN Path in to Convert to a Linux Solution");
                return ReturnMe;
            }

            //create a working solution object
            VMConverterSolution theSolution = new VMConverterSolution(PathToSLNFile);
            
            // Used below to read the solution text after the backup has been made.
            string ActualSLNFile = PathToSLNFile;
            
            //Do not run twice
            if (File.Exists(GetBackupPathForFile(theSolution, theSolution.SolutionFileInfo.FullName)))
            {
                ReturnMe.AddStdOutputMessage("ERROR: It looks like SLN conversion has already been attempted for Solution " + theSolution.SolutionFileInfo.Name);
                return ReturnMe;
            }

            // The .sln is copied before anything else. This first backup call also fixes the
            // timestamped backup root that every later backup in this run uses.
            BackupFile(theSolution, theSolution.SolutionFileInfo.FullName);
            ReturnMe.AddStdOutputMessage("Backup To: file:///" + new Uri(GetBackupRootPath(theSolution)).AbsolutePath);

            // Splitting on '\n' alone leaves any '\r' at the end of each element. Trimmed
            // comparisons below ignore it, and joining with "\n" on write restores the original
            // line endings of the lines that are kept.
            string[] SolutionLines = File.ReadAllText(ActualSLNFile).Split('\n');
            bool SLNReadingProjectConfigurationPlatform = false;
            bool SLNReadingSolutionConfigurationPlatform = false;
            List<string> ResultingLines = new List<string>();
            List<string> TemporaryResultLines = new List<string>();
            // Counts only projects that have a matching .ino file and still need converting. If it
            // stays at zero, the run stops before the .sln is rewritten.
            int totalConvertableProjects = 0;
		
            // First pass. A line such as "# Visual Studio Version 15" splits on spaces into "#",
            // "Visual", "Studio", "Version", "15", so element 4 gives "15". Project lines give
            // each project's name, path and id.
            ReturnMe.AddStdOutputMessage("1. Scanning " + theSolution.Name + " for Projects...");
            //this order of readings is intended - we HAVE to to obtain projects before we get configurations
            //Read Project Names and Types
            for (int i = 0; i < SolutionLines.Length; i++)
            {
                //Visual Studio Version
                if (SolutionLines[i].StartsWith("# Visual Studio Version"))
                {
                    //Eg: # Visual Studio Version 15
                    theSolution.VisualStudioVersion = SolutionLines[i].Split(' ')[4].Trim();
                }

                //Get the Projects form the solution
                if (SolutionLines[i].StartsWith("Project(\"{"))
                {
                    //get the project type
                    string theProjectType = SolutionLines[i].Split(',')[1].Trim().Replace("\"", "");

                    //only look at valid projects
                    if (theProjectType != "Solution Items" && theProjectType.ToLower().EndsWith(".vcxproj"))
                    {
                        //Full Path of the Windows File
                        string thePath = System.IO.Path.Combine(theSolution.SolutionFileInfo.DirectoryName,theProjectType);
                        //this is our unique identifier which will be the key in our dictionary
                        string theId = SolutionLines[i].Split(',')[2].Trim().Replace("\"", "");
                        
                        // For a line of the form Project("{type}") = "Sketch",
                        // "Sketch\Sketch.vcxproj", "{id}", the comma parts give the relative path
                        // (part 1) and the id (part 2). The path is combined with the solution
                        // folder.
                        System.IO.FileInfo ProjectFileInfo = new System.IO.FileInfo(thePath);
                        string sketchName = "";
                        // Removes the extension text from the file name, so "Sketch.vcxproj"
                        // becomes "Sketch".
                        string ProjectFileBaseName = ProjectFileInfo.Name.Replace(ProjectFileInfo.Extension, "");

                        try
                        {
                            // Takes the quoted text after '=' in the first comma part, "Sketch" in
                            // the example above. If the line has no '=', the index throws and the
                            // project file's base name is used instead.
                            sketchName = SolutionLines[i].Split(',')[0].Split('=')[1].Trim().Replace("\"", "");
                        }
                        catch
                        {
                            sketchName = ProjectFileBaseName;
                        }

                        // Only the project's own folder is searched, not subfolders.
                        DirectoryInfo ContainingFolder = new DirectoryInfo(ProjectFileInfo.DirectoryName);

                        IEnumerable<FileInfo> AllFiles = ContainingFolder.EnumerateFiles();
                        bool DirectoryContainsInoFile = false;
                        
                        foreach (FileInfo FI in AllFiles)
                        {
                            if (FI.Extension.ToLower() == ".ino")
                            {
                                // An .ino file counts only when its base name equals the sketch
                                // name, the project file's base name or the folder's name. Any
                                // other .ino file in the folder is ignored.
                                if (FI.Name.Replace(FI.Extension,"") == sketchName || FI.Name.Replace(FI.Extension, "") == ProjectFileBaseName || FI.Name.Replace(FI.Extension, "") == ContainingFolder.Name)
                                {
                                    DirectoryContainsInoFile = true;
                                    break;
                                }
                            }
                        }

                        // Reads and parses the .vcxproj. Malformed XML throws here and ends the
                        // run through Convert's handler.
                        bool arduinoProjectNeedsConverting = DoesArduinoProjectNeedConverting(thePath);
                        // Every .vcxproj found is backed up, whether or not it will be converted.
                        // A failed backup stops the run before any file is rewritten.
                        if (!BackupFile(theSolution, ProjectFileInfo.FullName))
                        {
                            ReturnMe.AddStdOutputMessage("\tERROR: Backup Failed for " + thePath);
                            return ReturnMe;
                        }
                        // Only projects with both a matching .ino file and no Linux marker in
                        // their Globals group go into the Arduino dictionary, which the later
                        // steps rewrite.
                        if (DirectoryContainsInoFile && arduinoProjectNeedsConverting) //likely candidate for needing conversion...
                        {
                            //add this to the possibility to convert
                            ReturnMe.AddVerboseOutputMessage("\tIdentified Convertable Arduino Compatible VCXPROJ @ " + sketchName);
                            VMConverterSolutionProject arduinoProject = new VMConverterSolutionProject(sketchName, theId, thePath);
                            theSolution.AddSolutionArduinoProject(arduinoProject);

                            // Feeds the early exit below.
                            totalConvertableProjects++;
                        }
                        else if (DirectoryContainsInoFile && !arduinoProjectNeedsConverting)
                        {
                            //add this w/o the possibility to be converted
                            ReturnMe.AddVerboseOutputMessage("\tIdentified Pre-Converted Arduino Project @ " + sketchName);
                            // Already carries the Linux marker, so it is recorded with the normal
                            // projects and left unchanged.
                            VMConverterSolutionProject alreadyLinuxProject = new VMConverterSolutionProject(sketchName, theId, thePath);
                            theSolution.AddSolutionNormalProject(alreadyLinuxProject);
                        }
                        else
                        {
                            //add this w/o the possibility to convert as well.
                            ReturnMe.AddVerboseOutputMessage("\tIdentified Non-Arduino Project @ " + thePath);
                            // No matching .ino file. It is recorded as a normal project so that
                            // its configuration lines can still be matched later.
                            VMConverterSolutionProject vanillaVCXProject = new VMConverterSolutionProject(sketchName, theId, thePath);
                            theSolution.AddSolutionNormalProject(vanillaVCXProject);
                        }
                    }
                }
            }

            // Nothing to convert: the .sln backup exists, but neither the .sln nor any project
            // file is rewritten.
            if (totalConvertableProjects == 0)
            {
                ReturnMe.AddStdOutputMessage("NULL: No Projects Require Conversion");
                return ReturnMe;
            }
            else
            {
                ReturnMe.AddStdOutputMessage(string.Format("\tIdentified {0} to convert.", totalConvertableProjects));
            }
            // Second pass. It reads only the first ProjectConfigurationPlatforms section and stops
            // at its EndGlobalSection. The projects must already be known here, because lines are
            // matched to them by id.
            ReturnMe.AddStdOutputMessage("2. Scanning Solution Configuration Mapping....");

            //build configuration mappings
            for (int i = 0; i < SolutionLines.Length; i++)
            {
                // Trimmed, so indentation and a trailing '\r' do not prevent the match.
                if (SolutionLines[i].Trim() == "GlobalSection(ProjectConfigurationPlatforms) = postSolution")
                {
                    SLNReadingProjectConfigurationPlatform = true;
                }

                if (SLNReadingProjectConfigurationPlatform && SolutionLines[i].Trim() == "EndGlobalSection")
                {
                    SLNReadingProjectConfigurationPlatform = false;
                    // Leaves the flag false, which the third pass relies on when it starts.
                    break;
                }

                // The section header line itself is skipped; every other line until
                // EndGlobalSection is parsed.
                if (SLNReadingProjectConfigurationPlatform && !SolutionLines[i].Trim().StartsWith("GlobalSection"))
                {
                    //Despite the Configurations being per-project, they are written for the whole solution
                    //Some projects may not have all listed configurations while others may have more.
                    //Eg: Arduino\ATmega328p.axf.ProjectName|AVR = Arduino\ATmega328p|Any CPU
                    //Eg: Arduino\ATmega128.axf.PorjectName|Win32 = Arduino\ATmega128|Win32
                    string ProjectId = SolutionLines[i].Split('.')[0].Trim();
                    // For "{id}.Debug|AVR.Build.0 = Debug|AVR", the dot parts give ProjectId
                    // "{id}", prjConfig "Debug|AVR" and, from part 2, the entry type "Build". The
                    // text after '=' gives the solution configuration "Debug|AVR".
                    string prjConfig = SolutionLines[i].Split('.')[1].Trim();
                    string prjConfigCleanFullConfigString = prjConfig.Split('|')[0].Trim();
                    string prjConfigCleanPlatform = prjConfig.Split('|')[1].Trim();

                    // Split on '|' below, this yields the solution's configuration name and
                    // platform.
                    string sltConfigString = SolutionLines[i].Split('=')[1].Trim();
                    string sltConfigCleanFullConfigString = sltConfigString.Split('|')[0].Trim();
                    string sltConfigCleanPlatform = sltConfigString.Split('|')[1].Trim();


                    // Holds the rest of the line, for example "ActiveCfg = Debug|AVR" or "Build.0
                    // = Debug|AVR". Only its start is tested below.
                    string sltEntryType = SolutionLines[i].Split('.')[2].Trim();

                    //robustly identify the Config
                    if (theSolution.SolutionArduinoProjects.ContainsKey(ProjectId) && !theSolution.SolutionArduinoProjects[ProjectId].HasSLNConfiguration(prjConfig))
                    {
                        // Each configuration usually appears on several lines (ActiveCfg, Build.0,
                        // Deploy.0). The HasSLNConfiguration check records the mapping only from
                        // the first of them.
                        string projectName = theSolution.SolutionArduinoProjects[ProjectId].Name;
                        ReturnMe.AddVerboseOutputMessage("\t" + ProjectId + "[" + projectName + "] Configured as " + prjConfig);
                        theSolution.SolutionArduinoProjects[ProjectId].AddSLNConfigurationMapping(prjConfig, sltConfigString);
                        theSolution.SolutionArduinoProjects[ProjectId].AddProjectConfiguration(sltConfigString);
                        theSolution.SolutionArduinoProjects[ProjectId].AddAdditionalConfiguration(prjConfigCleanFullConfigString);
                    }
                    //This is an edge case - BUT a normal Windows Project can be part of the solution - so an if must intercept this
                    if (theSolution.SolutionNormalProjects.ContainsKey(ProjectId) && !theSolution.SolutionNormalProjects[ProjectId].HasSLNConfiguration(prjConfig))
                    {
                        // Normal projects get the same mapping. This lets the third pass tell
                        // which solution configurations a non-converted project still uses.
                        string projectName = theSolution.SolutionNormalProjects[ProjectId].Name;
                        ReturnMe.AddVerboseOutputMessage("\t" + ProjectId + "[" + projectName + "] Configured as " + prjConfig);
                        theSolution.SolutionNormalProjects[ProjectId].AddSLNConfigurationMapping(prjConfig, sltConfigString);
                        theSolution.SolutionNormalProjects[ProjectId].AddProjectConfiguration(sltConfigString);
                        theSolution.SolutionNormalProjects[ProjectId].AddAdditionalConfiguration(prjConfigCleanFullConfigString);
                    }

                    //[ACTIVE CFG] ; [BUILD]; [DEPLOY]
                    if (sltEntryType.StartsWith("Build"))
                    {
                        // Build and Deploy lines are passed on for every project id, including ids
                        // that are in neither dictionary.
                        theSolution.SetProjectToBuild(ProjectId, prjConfig);
                    }
                    if (sltEntryType.StartsWith("Deploy"))
                    {
                        theSolution.SetProjectToDeploy(ProjectId, prjConfig);
                    }
                }
            }

            // Third pass. It rewrites lines in place and, after any line that needs them, adds new
            // lines in the order they were queued.
            ReturnMe.AddStdOutputMessage("3. Amending Solution Configuration Mapping....");

            // An unmodified copy for the final scan, which must see the configuration names as
            // they were before renaming.
            string[] OriginalSolutionLines = SolutionLines.ToArray();

            for (int i = 0; i < SolutionLines.Length; i++)
            {
                // The SolutionConfigurationPlatforms section is not ended by a break, so this same
                // pass can continue into the project section.
                if (SolutionLines[i].Trim() == "GlobalSection(SolutionConfigurationPlatforms) = preSolution")
                {
                    SLNReadingSolutionConfigurationPlatform = true;
                }

                if (SLNReadingSolutionConfigurationPlatform && SolutionLines[i].Trim() == "EndGlobalSection")
                {
                    SLNReadingSolutionConfigurationPlatform = false;
                }
                if (SLNReadingSolutionConfigurationPlatform && !SolutionLines[i].Trim().StartsWith("GlobalSection"))
                {
                    //Eg: Arduino|Any CPU = Arduino|Any CPU
                    // In this section we have to update the configuration for all. Those that can be converted must be.
                    string FullConfiguration = SolutionLines[i].Split('=')[0].Trim();
                    // At first this equals FullConfiguration. It is then rebuilt with the
                    // converted platform, while FullConfiguration keeps the original text for
                    // matching and replacing.
                    string CurrentCoonfigString = SolutionLines[i].Split('=')[0].Trim();
                    string CurrentConfiguration = CurrentCoonfigString.Split('|')[0].Trim();
                    string CurrentPlatform = CurrentCoonfigString.Split('|')[1].Trim();

                    // Platforms that VMConverterHelper does not accept are copied through
                    // unchanged.
                    if (VMConverterHelper.ConfigCanBeConverted(CurrentPlatform))
                    {
                        // The flag starts true and is set false when any normal project maps a
                        // configuration whose CurrentFullConfigString equals this solution
                        // configuration.
                        bool hasCorrespondingWindowsBuild = true;
                        foreach (KeyValuePair<string, VMConverterSolutionProject> pair in theSolution.SolutionNormalProjects)
                        {
                            foreach (VMConverterProjectConfiguration conf in pair.Value.SLNConfigurationMapping.Values)
                            {
                                if (conf.CurrentFullConfigString == FullConfiguration)
                                {
                                    hasCorrespondingWindowsBuild = false;
                                }
                            }
                        }


                        // For "Debug|AVR = Debug|AVR", this gives "Debug|" followed by whatever
                        // ConvertPlatformValue returns for "AVR".
                        CurrentCoonfigString = CurrentConfiguration + "|" + VMConverterHelper.ConvertPlatformValue(CurrentPlatform);

                        // When a normal project still uses the original configuration, the
                        // original line is kept and a converted line is queued to follow it.
                        // Otherwise the line is renamed in place.
                        if (!hasCorrespondingWindowsBuild)
                        {
                            TemporaryResultLines.Add("\t\t" + CurrentCoonfigString + " = " + CurrentCoonfigString);
                            ReturnMe.AddVerboseOutputMessage("\t[PreSolution] Adding Configuration for " + CurrentCoonfigString);
                        }
                        else
                        {
                            // Replace changes both sides of the '=', because both hold the same
                            // configuration text.
                            SolutionLines[i] = SolutionLines[i].Replace(FullConfiguration, CurrentCoonfigString);
                            ReturnMe.AddVerboseOutputMessage("\t[PreSolution] Updating Configuration from " + FullConfiguration + " to " + CurrentCoonfigString);
                        }
                    }
                }

                //Now for the project Configurations...
                //The rest of the content we have just read is of the format:
                //AVRDragon.ino.Arduino\ATmega328p|Any CPU = ATmega328p.ATmega328p|Any CPU
                //AVRDragon.ino.Arduino\ATmega328p|Any CPU.Build.0 = ATmega328p.ATmega328p|Any CPU
                //AVRDragon.ino.Arduino\ATmega328p|Any CPU.Deploy.0 = ATmega328p.ATmega328p|Any CPU

                if (SolutionLines[i].Trim() == "GlobalSection(ProjectConfigurationPlatforms) = postSolution")
                {
                    // The project section is handled in the same loop. Its lines are rewritten
                    // using the mappings recorded in the second pass.
                    SLNReadingProjectConfigurationPlatform = true;
                }

                if (SLNReadingProjectConfigurationPlatform && SolutionLines[i].Trim() == "EndGlobalSection")
                {
                    SLNReadingProjectConfigurationPlatform = false;
                }

                if (SLNReadingProjectConfigurationPlatform && !SolutionLines[i].Trim().StartsWith("GlobalSection"))
                {
                    // Parsed the same way as in the second pass, but from the lines as this pass
                    // has left them.
                    string ProjectId = SolutionLines[i].Split('.')[0].Trim();
                    string ProjectFullConfigString = SolutionLines[i].Split('.')[1].Trim();
                    string ProjectCleanFullConfigString = ProjectFullConfigString.Split('|')[0].Trim();
                    string ProjectCleanPlatform = ProjectFullConfigString.Split('|')[1].Trim();

                    string SolutionFullConfigString = SolutionLines[i].Split('=')[1].Trim();
                    string SolutionCleanFullConfigString = SolutionFullConfigString.Split('|')[0].Trim();
                    string SolutionCleanPlatform = SolutionFullConfigString.Split('|')[1].Trim();
                    
                    // Only lines of a convertible project whose configuration was recorded in the
                    // second pass, and whose mapping is not yet marked converted, are rewritten.
                    if (theSolution.SolutionArduinoProjects.ContainsKey(ProjectId) && theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping.ContainsKey(ProjectFullConfigString) && !theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].IsConverted)
                    {
                        //Replacing the Order of Precedence Issue! 
                        SolutionLines[i] = SolutionLines[i].Replace(ProjectFullConfigString, theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].ConvertedFullConfigString);
                        // Replaces the solution side with the same converted string, so both sides
                        // of the '=' name the converted configuration.
                        SolutionLines[i] = SolutionLines[i].Replace(SolutionFullConfigString, theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].ConvertedFullConfigString);
                        ReturnMe.AddVerboseOutputMessage("\t[PostSolution] Amending Configuration for " + ProjectFullConfigString + " = " + SolutionFullConfigString);

                        //Because we are here, we have a Configuration to Convert.
                        //AVRDragon.ino.Arduino\ATmega328p|Any CPU.Build.0 = ATmega328p.ATmega328p|Any CPU
                        //AVRDragon.ino.Arduino\ATmega328p|Any CPU.Deploy.0 = ATmega328p.ATmega328p|Any CPU
                        if (!theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].WillBuild)
                        {
                            // Queues a Build.0 line when the project was not set to build in this
                            // configuration. Setting WillBuild just after means the
                            // configuration's other lines do not queue it again.
                            TemporaryResultLines.Add("\t\t" + ProjectId + "." + theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].ConvertedFullConfigString + ".Build.0 = " + theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].ConvertedFullConfigString);
                            theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].WillBuild = true;
                            ReturnMe.AddVerboseOutputMessage("\t[PostSolution] Adding Build Option for " + ProjectFullConfigString + " = " + SolutionFullConfigString);
                        }
                        if (!theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].WillDeploy)
                        {
                            // Deploy works the same way as Build: one Deploy.0 line is queued,
                            // then the flag stops duplicates.
                            TemporaryResultLines.Add("\t\t" + ProjectId + "." + theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].ConvertedFullConfigString + ".Deploy.0 = " + theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].ConvertedFullConfigString);
                            theSolution.SolutionArduinoProjects[ProjectId].SLNConfigurationMapping[ProjectFullConfigString].WillDeploy = true;
                            ReturnMe.AddVerboseOutputMessage("\t[PostSolution] Adding Deploy Option for " + ProjectFullConfigString + " = " + SolutionFullConfigString);
                        }
                    }
                }
                
                //Add the Line We Read
                ResultingLines.Add(SolutionLines[i]);
                // Queued lines go directly after the line that caused them, which keeps them
                // inside the same GlobalSection.
                foreach (string addme in TemporaryResultLines)
                {
                    ResultingLines.Add(addme);
                }
                // Cleared for each line, so queued lines never carry over to a later line.
                TemporaryResultLines.Clear();
            }

            //now we see if we are going to add configurations
            for (int i = 0; i < OriginalSolutionLines.Length; i++)
            {
                // Final scan over the pre-rename lines. It marks each solution configuration that
                // already exists in AllConfigurations as present.
                if (OriginalSolutionLines[i].Trim() == "GlobalSection(SolutionConfigurationPlatforms) = preSolution")
                {
                    SLNReadingSolutionConfigurationPlatform = true;
                }

                if (SLNReadingSolutionConfigurationPlatform && OriginalSolutionLines[i].Trim() == "EndGlobalSection")
                {
                    SLNReadingSolutionConfigurationPlatform = false;
                }
                if (SLNReadingSolutionConfigurationPlatform && !OriginalSolutionLines[i].Trim().StartsWith("GlobalSection"))
                {
                    //Eg: Arduino|Any CPU = Arduino|Any CPU
                    string FullConfiguration = OriginalSolutionLines[i].Split('=')[0].Trim();
                    // Names not known to AllConfigurations are skipped, not added.
                    if (theSolution.AllConfigurations.ContainsKey(FullConfiguration))
                    {
                        theSolution.AllConfigurations[FullConfiguration].IsPresent = true;
                    }
                }
            }

            //and now we write the file
            ReturnMe.AddStdOutputMessage("SLN Completed - Writing New Solution File.");
            // The .sln is overwritten here, before any project is edited. A project step that
            // fails later leaves this new .sln in place alongside the backup.
            System.IO.File.WriteAllText(theSolution.SolutionFileInfo.FullName, String.Join("\n", ResultingLines));

            //update the build project files
            ReturnMe.AddStdOutputMessage("4. Updating Arduino Compatible Projects...");

            // Each convertible project is parsed, changed in a fixed series of regions and saved.
            // A region that returns early leaves the current project unsaved, while projects saved
            // before it stay converted.
            foreach (VMConverterSolutionProject project in theSolution.SolutionArduinoProjects.Values)
            {
                System.IO.FileInfo VCXProjFile = new System.IO.FileInfo(project.Path);
                ReturnMe.AddStdOutputMessage("\tConverting Project: file:///" + new Uri(project.Path).AbsolutePath);

                //read contents to an xml object
                XDocument xDoc = System.Xml.Linq.XDocument.Parse(System.IO.File.ReadAllText(VCXProjFile.FullName));


                #region UpdateToolsVersion
                ReturnMe.AddVerboseOutputMessage("\tProject " + project.Name + ":");


                // VisualStudioVersion holds the number read from the solution header. "17" selects
                // "Current"; every other value, including an unset one, selects "15.0".
                if (theSolution.VisualStudioVersion == "17")
                {
                    xDoc.Root.SetAttributeValue("ToolsVersion", "Current");
                }
                else
                {
                    xDoc.Root.SetAttributeValue("ToolsVersion", "15.0");
                }
                #region UpdateProjectConfigurations
                ReturnMe.AddVerboseOutputMessage("\t\tUpdating Project Configurations...");
                // The query is lazy: each later use of projectConfigs (such as Elements().Last())
                // looks at the document again, including elements added since.
                IEnumerable < XElement > projectConfigs = from el in xDoc.Root.Elements() where (string)el.Attribute("Label") == "ProjectConfigurations" select el;
                // Visits the children of every ProjectConfigurations group, meaning each
                // ProjectConfiguration element.
                foreach (XElement projectConfig in projectConfigs.Elements())
                {
                    // Include has the form "Debug|AVR". A value without '|' would throw at the
                    // index and end the run.
                    string theOriginalString = projectConfig.Attribute("Include").Value;
                    string Config = theOriginalString.Split('|')[0];
                    string Platform = theOriginalString.Split('|')[1];
                    //Debug|AVR = Debug|Win32
                    //Release|AVR = Release|Win32

                    //Need to amend the <Platform> element and the Include attribute:
                    //Debug|AVR" -> Debug|Win32
                    if (project.ProjectConfigurations.ContainsKey(theOriginalString))
                    {
                        // Only configurations that the solution mapped for this project are
                        // renamed. Others are left as they are.
                        VMConverterProjectConfiguration projConfig = project.ProjectConfigurations[theOriginalString];
                        string theConvertedString = projConfig.ConvertedFullConfigString;
                        ReturnMe.AddVerboseOutputMessage("\t\t\tConverting " + theOriginalString + " to " + theConvertedString);
                        projectConfig.SetAttributeValue("Include", theConvertedString);
                        // Updates the Platform child, or adds it if it is missing, so that it
                        // matches the new Include.
                        AddOrUpdateXElement(xDoc, projectConfig, "Platform", projConfig.ConvertedPlatform);
                        
                        // IsConverted is used as a "handled in this region" flag and is reset
                        // after each region.
                        project.ProjectConfigurations[theOriginalString].IsConverted = true;
                        //so we dont get duplicate entires...
                        if (project.AddConfigurations.ContainsKey(theOriginalString))
                        {
                            // Marking both the old and the new name as present stops the loop
                            // below from adding a second ProjectConfiguration for either one.
                            project.AddConfigurations[theOriginalString] = true;
                        }
                        if (project.AddConfigurations.ContainsKey(theConvertedString))
                        {
                            project.AddConfigurations[theConvertedString] = true;
                        }
                    }

                }
				
				//add the project configurations that are still missing
                foreach (KeyValuePair<string, bool> pair in project.AddConfigurations.ToArray())
                {
                    // ToArray snapshots the pairs, because assigning a dictionary value inside the
                    // loop would invalidate a live enumerator.
                    if (!pair.Value)
                    {
                        ReturnMe.AddVerboseOutputMessage("\t\t\tAdding " + pair.Key);
                        //<ProjectConfiguration Include="Debug|Win32">
                        //<Configuration>Debug</Configuration>
                        //<Platform>Win32</Platform>
                        //</ProjectConfiguration>
                        XElement newConfig = new XElement(xDoc.Root.GetDefaultNamespace() + "ProjectConfiguration");
                        newConfig.SetAttributeValue("Include", pair.Key);

                        XElement configPart = new XElement(xDoc.Root.GetDefaultNamespace() + "Configuration");
                        configPart.Value = pair.Key.Split('|')[0];
                        newConfig.Add(configPart);

                        XElement platformPart = new XElement(xDoc.Root.GetDefaultNamespace() + "Platform");
                        platformPart.Value = pair.Key.Split('|')[1];
                        newConfig.Add(platformPart);

                        // Placed after the last existing ProjectConfiguration. If the project has
                        // none, Last throws and the run ends through Convert's handler.
                        projectConfigs.Elements().Last().AddAfterSelf(newConfig);
                        project.AddConfigurations[pair.Key] = true;
                    }
                }

                // Resets the shared flag before the next region uses it.
                foreach (KeyValuePair<string, VMConverterProjectConfiguration> pair in project.ProjectConfigurations.ToArray())
                {
                    project.ProjectConfigurations[pair.Key].IsConverted = false;
                }
                #endregion
                #region UpdateGlobalOptions
                ReturnMe.AddStdOutputMessage("\t\tUpdating Global Options...");
                //Set the Configuration Types
                try
                {
                    // First throws when no element is labelled Globals. That is caught below, the
                    // run stops and this project is not saved.
                    XElement theGlobals = (from el in xDoc.Root.Elements() where (string)el.Attribute("Label") == "Globals" select el).First();

                    AddOrUpdateXElement(xDoc, theGlobals, "Keyword", "Linux"); 
                    AddOrUpdateXElement(xDoc, theGlobals, "MinimumVisualStudioVersion", "15.0"); 
                    AddOrUpdateXElement(xDoc, theGlobals, "ApplicationType", "Linux"); 
                    AddOrUpdateXElement(xDoc, theGlobals, "ApplicationTypeRevision", "1.0"); 
                    AddOrUpdateXElement(xDoc, theGlobals, "TargetLinuxPlatform", "Generic"); 
                    // The same value that DoesArduinoProjectNeedConverting looks for, so a project
                    // saved with it is treated as already converted on a later scan.
                    AddOrUpdateXElement(xDoc, theGlobals, "LinuxProjectType", "{D51BCBC9-82E9-4017-911E-C93873C4EA2B}"); 
                }
                catch (Exception ex1)
                {
                    ReturnMe.AddStdOutputMessage("\t\tERROR: No Global Options Section available!");
                    return ReturnMe;
                }
                #endregion
                #region UpdatePropertyGroup
                ReturnMe.AddStdOutputMessage("\t\tUpdating Property Groups...");
                // Selects the PropertyGroup elements labelled Configuration. The query is
                // re-evaluated each time it is used below.
                IEnumerable < XElement > propertyGroup = from el in xDoc.Root.Elements() where (string)el.Attribute("Label") == "Configuration" select el;

                foreach (XElement prGroup in propertyGroup.ToArray())
                {
                    // "'$(Configuration)|$(Platform)'=='Debug|AVR'" loses the prefix and then
                    // every quote, leaving "Debug|AVR". A Condition written with spaces around ==
                    // keeps its prefix and so never matches a key.
                    string theOriginalString = prGroup.Attribute("Condition").Value.Replace("'$(Configuration)|$(Platform)'==", "").Replace("'", "");
                    string Config = theOriginalString.Split('|')[0];
                    string Platform = theOriginalString.Split('|')[1];
                    //Debug|AVR = Debug|Win32
                    //Release|AVR = Release|Win32
                    if (project.ProjectConfigurations.ContainsKey(theOriginalString))
                    {
                        ReturnMe.AddVerboseOutputMessage("\t\t\tConverting " + prGroup.Attribute("Condition") + " to " + project.ProjectConfigurations[theOriginalString].ConvertedFullConfigString);
                        prGroup.SetAttributeValue("Condition", "'$(Configuration)|$(Platform)'=='" + project.ProjectConfigurations[theOriginalString].ConvertedFullConfigString + "'");
                        // Removes all child content of the group, leaving it with only the
                        // UseDebugLibraries element added next.
                        prGroup.Descendants().Remove();

                        //<PropertyGroup Condition="'$(Configuration)|$(Platform)'=='Debug|Win32'" Label="Configuration">
                        //<UseDebugLibraries>true</UseDebugLibraries>

                        if (Config == "Debug")
                        {
                            // Only the exact configuration name "Debug" gets true; "debug" or
                            // "Debug2" get false.
                            AddOrUpdateXElement(xDoc, prGroup, "UseDebugLibraries", "true");
                        }
                        else
                        {
                            AddOrUpdateXElement(xDoc, prGroup, "UseDebugLibraries", "false");
                        }
                        project.ProjectConfigurations[theOriginalString].IsConverted = true;
                    }
                }
                // Configurations that had no Configuration group of their own get a new group
                // here.
                foreach (KeyValuePair<string, VMConverterProjectConfiguration> pair in project.ProjectConfigurations.ToArray())
                {
                    if (!pair.Value.IsConverted)
                    {
                        ReturnMe.AddVerboseOutputMessage("\t\t\tAdding " + pair.Value.ConvertedFullConfigString); 
                        //<PropertyGroup Condition="'$(Configuration)|$(Platform)'=='Release|AVR'" Label="Configuration">
                        //<UseDebugLibraries>false</UseDebugLibraries>

                        XElement newPropGroup = new XElement(xDoc.Root.GetDefaultNamespace() + "PropertyGroup");
                        // Unlike the rewritten groups, this Condition is written with spaces
                        // around ==.
                        newPropGroup.SetAttributeValue("Condition", "'$(Configuration)|$(Platform)' == '" + pair.Value.ConvertedFullConfigString + "'");
                        newPropGroup.SetAttributeValue("Label", "Configuration");
                        
                        XElement xDebugLibraries = new XElement(xDoc.Root.GetDefaultNamespace() + "UseDebugLibraries");

                        if (pair.Key.Split('|')[0] == "Debug")
                        {
                            xDebugLibraries.Value = "true";
                        }
                        else
                        {
                            xDebugLibraries.Value = "false";
                        }
                        newPropGroup.Add(xDebugLibraries);

                        // Inserts after the parent of the last child element inside a
                        // Configuration group. Because the query is live and each new group has a
                        // child, each new group becomes the anchor for the next, so new groups
                        // follow one another in order.
                        propertyGroup.Elements().Last().Parent.AddAfterSelf(newPropGroup);
                        //so we dont get duplicate entires...
                        project.AddConfigurations[pair.Key] = true;
                    }
                }
                foreach (KeyValuePair<string, VMConverterProjectConfiguration> pair in project.ProjectConfigurations.ToArray())
                {
                    project.ProjectConfigurations[pair.Key].IsConverted = false;
                }
                #endregion
                #region UpdatePropertySheets
                //<ImportGroup Label="PropertySheets"> <-- remove those that match configurations

                ReturnMe.AddStdOutputMessage("\t\tUpdating Property Sheets...");
                // Any PropertySheets ImportGroup whose Condition names a mapped configuration is
                // removed. Unconditioned or unmatched groups stay.
                IEnumerable < XElement > propertySheetGroup = from el in xDoc.Root.Elements() where (string)el.Attribute("Label") == "PropertySheets" select el;

                foreach (XElement propSheet in propertySheetGroup.ToArray())
                {
                    // Read before the check, so a PropertySheets group without a Condition
                    // attribute throws and ends the run.
                    string theOriginalString = propSheet.Attribute("Condition").Value.Replace("'$(Configuration)|$(Platform)'==", "").Replace("'", "");

                    if (project.ProjectConfigurations.ContainsKey(theOriginalString))
                    {
                        ReturnMe.AddVerboseOutputMessage("\t\t\tRemoving PropertySheet for " + theOriginalString);
                        propSheet.Remove();
                    }
                }

				//Add our Linux ProperySheet <ImportGroup Label="PropertySheets">
                try
                {
                    // One empty, unconditioned PropertySheets group is added after the element
                    // labelled Shared. If no such element exists, only a warning is written and
                    // the project is still converted.
                    XElement shared = (from el in xDoc.Root.Elements() where (string)el.Attribute("Label") == "Shared" select el).First();

                    XElement xPropSheets = new XElement(xDoc.Root.GetDefaultNamespace() + "ImportGroup");
                    xPropSheets.SetAttributeValue("Label", "PropertySheets");
                    shared.AddAfterSelf(xPropSheets);
                }
                catch (Exception ex1)
                {
                    ReturnMe.AddStdOutputMessage("\t\tWARN: No Shared ImportGroups available!");
                }
                #endregion
                #region UpdateUserMacros
                //  <PropertyGroup Label="UserMacros"> = UPDATE
                //
                //CREATE -->
                //<PropertyGroup Condition="'$(Configuration)|$(Platform)'=='Debug|Win32'">
                //<RemoteCCompileToolExe>g++</RemoteCCompileToolExe>
                //<RemoteCppCompileToolExe>g++</RemoteCppCompileToolExe>
                //<ValidateArchitecture>false</ValidateArchitecture>
                //</PropertyGroup>
                ReturnMe.AddStdOutputMessage("\t\tUpdating User Macros...");
                try
                {
                    // First throws when there is no UserMacros group. The catch below reports it
                    // and ends the run without saving this project.
                    XElement propGroupUserMacros = (from el in xDoc.Root.Elements() where (string)el.Attribute("Label") == "UserMacros" select el).First();

                    // These three macros are added or overwritten in the UserMacros group.
                    AddOrUpdateXElement(xDoc, propGroupUserMacros, "LinuxIncludePath", "c:\\visualmicro\\ignore");
                    AddOrUpdateXElement(xDoc, propGroupUserMacros, "wiringPiIncludePath", "c:\\visualmicro\\pi-ignore");
                    AddOrUpdateXElement(xDoc, propGroupUserMacros, "TargetOSAndVersion", "Arduino");
                    ReturnMe.AddStdOutputMessage("\t\tAdding Property Groups...");

                    // IsConverted was reset just above, so every mapped configuration gets a
                    // group. Each is inserted directly after UserMacros, so they end up in reverse
                    // of the dictionary's order.
                    foreach (KeyValuePair<string, VMConverterProjectConfiguration> pair in project.ProjectConfigurations.ToArray())
                    {
                        if (!pair.Value.IsConverted)
                        {
                            ReturnMe.AddVerboseOutputMessage("\t\t\tAdding Property Group for " + pair.Value.ConvertedFullConfigString); 
                            XElement newPropGroup = new XElement(xDoc.Root.GetDefaultNamespace() + "PropertyGroup");
                            newPropGroup.SetAttributeValue("Condition", "'$(Configuration)|$(Platform)'=='" + pair.Value.ConvertedFullConfigString + "'");

                            AddOrUpdateXElement(xDoc, newPropGroup, "RemoteCCompileToolExe", "g++");
                            AddOrUpdateXElement(xDoc, newPropGroup, "RemoteCppCompileToolExe", "g++");
                            AddOrUpdateXElement(xDoc, newPropGroup, "ValidateArchitecture", "false");
                            

                            propGroupUserMacros.AddAfterSelf(newPropGroup);
                        }
                    }
                }
                catch (Exception ex1)
                {
                    ReturnMe.AddStdOutputMessage("\t\tERROR: No UserMacros available!");
                    return ReturnMe;
                }
                #endregion
                #region UpdateItemDefinitionGroup
                ReturnMe.AddStdOutputMessage("\t\tUpdating Item Definition Groups...");
                // Matched by local name, so namespaced ItemDefinitionGroup elements are found.
                // Like the other queries, it is re-evaluated each time it is used.
                IEnumerable < XElement > itemDefinitions = from el in xDoc.Root.Elements() where el.Name.LocalName == "ItemDefinitionGroup" select el;
                //<ItemDefinitionGroup Condition="'$(Configuration)|$(Platform)'=='Release|Win32'">
 
                foreach (XElement itemDef in itemDefinitions.ToArray())
                {
                    // Uses the same Condition stripping as the property groups,
                    // "...=='Release|AVR'" becoming "Release|AVR".
                    string theOriginalString = itemDef.Attribute("Condition").Value.Replace("'$(Configuration)|$(Platform)'==", "").Replace("'", "");
                    string Config = theOriginalString.Split('|')[0];
                    string Platform = theOriginalString.Split('|')[1];
                    
                    // Any condition without a mapping ends the run with Success set false. This
                    // project is left unsaved, but the .sln and earlier projects have already been
                    // written.
                    if (!project.ProjectConfigurations.ContainsKey(theOriginalString))
                    {
                        //escape the situation where the project just doesn't contain all the configurations...
                        ReturnMe.AddStdOutputMessage("ERROR: Solution's Project [" + project.Name + "] does not contain a configuration for [" + theOriginalString + "].");
                        ReturnMe.AddStdOutputMessage("Please ZIP and Email all files from your \"ProjectFolder\\.vs\\VMLinuxConvertBackup\" to us with the output from the converter.");
                        ReturnMe.Success = false;
                        return ReturnMe;
                    }
                    ReturnMe.AddVerboseOutputMessage("\t\t\tConverting " + theOriginalString + " to " + project.ProjectConfigurations[theOriginalString].ConvertedFullConfigString); 
                    itemDef.SetAttributeValue("Condition", "'$(Configuration)|$(Platform)'=='" + project.ProjectConfigurations[theOriginalString].ConvertedFullConfigString + "'");
                    project.ProjectConfigurations[theOriginalString].IsConverted = true;
                    // A snapshot of the descendants is taken, because elements are removed while
                    // looping.
                    foreach (XElement itemDetail in itemDef.Descendants().ToArray())
                    {
                        //This is a bit annoying: we replace the matched pairs, but we don't replace placeholders like $(xxx) for the compiler - we need them for debugging but still need to trickle down
                        if (itemDetail.Name.LocalName == "ClCompile")
                        {
                            // Within ClCompile, only AdditionalIncludeDirectories,
                            // ForcedIncludeFiles, IgnoreStandardIncludePath and
                            // PreprocessorDefinitions are kept. Every other descendant is dropped
                            // before the fixed compiler settings are applied.
                            foreach (XElement detail in itemDetail.Descendants().ToArray())
                            {
								//Strip these useless defs. that kill Linux Conversion - ForcedIncludeFiles, usb flags, etc.
                                if (
                                    detail.Name.LocalName != "AdditionalIncludeDirectories"
                                    && detail.Name.LocalName != "ForcedIncludeFiles"
                                    && detail.Name.LocalName != "IgnoreStandardIncludePath"
                                    && detail.Name.LocalName != "PreprocessorDefinitions"
                                    )
                                {
                                    detail.Remove();
                                }
                            }

                            AddItemDefinitionGroupBasics(xDoc, itemDetail);

                        }
                        //A Link element will kill compilation, its not relevant at this juncture at all
                        if (itemDetail.Name.LocalName == "Link")
                        {
                            // The whole Link element and its contents are removed from each item
                            // definition group.
                            itemDetail.Remove();
                        }
                    }

                }
                // Configurations still unmarked in AddConfigurations get an ItemDefinitionGroup
                // holding only the fixed ClCompile settings.
                foreach (KeyValuePair<string, bool> pair in project.AddConfigurations.ToArray())
                {
                    if (!pair.Value)
                    {
                        ReturnMe.AddVerboseOutputMessage("\t\t\tAdding " + pair.Key);
                        //<ItemDefinitionGroup Condition="'$(Configuration)|$(Platform)'=='Output'">
                        //<ClCompile /></ItemDefinitionGroup>
                        XElement newItemDef = new XElement(xDoc.Root.GetDefaultNamespace() + "ItemDefinitionGroup");
                        newItemDef.SetAttributeValue("Condition", "'$(Configuration)|$(Platform)'=='" + pair.Key + "'");

                        XElement newClCompile = new XElement(xDoc.Root.GetDefaultNamespace() + "ClCompile");
                        AddItemDefinitionGroupBasics(xDoc, newClCompile);

                        newItemDef.Add(newClCompile);

                        // Added after the last ItemDefinitionGroup. If the project had none, Last
                        // throws and the run ends through Convert's handler.
                        itemDefinitions.Last().AddAfterSelf(newItemDef);
                    }
                }
                #endregion
                #region UpdateFilesWithinProject
				//files in the project we must review <ClCompile ... and <None .. with <FileType>Document</FileType></None>
                ReturnMe.AddStdOutputMessage("\t\tUpdating Files Within the Project...");
                // Searches the whole tree for FileType elements.
                IEnumerable<XElement> fileTypeElements = from el in xDoc.Root.Elements().Descendants() where el.Name.LocalName == "FileType" select el;
                foreach (XElement fileTypeElement in fileTypeElements.ToArray())
                {
                    if (fileTypeElement.Parent.Name.LocalName == "None")
                    {
                        ReturnMe.AddVerboseOutputMessage("\t\t\tAmending " + fileTypeElement.Parent.Attribute("Include").Value);
                        // Only the parent element's name changes. Its Include attribute and its
                        // children, FileType included, stay as they are.
                        fileTypeElement.Parent.Name = xDoc.Root.GetDefaultNamespace() + "ClCompile";
                    }
                } 
                #endregion
                #endregion
                ReturnMe.AddStdOutputMessage("\t\t" + project.Name + " Completed - Saving VCXPROJ File");
                // Overwrites the .vcxproj in place; the original is kept as the backup copy.
                xDoc.Save(VCXProjFile.FullName);
            }
            ReturnMe.AddStdOutputMessage("5. Conversion Completed Succesfully!");
            // Reached only after every convertible project has been saved.
            ReturnMe.Success = true;
            return ReturnMe;
        }

        /// <summary>
        /// Sets the first direct child of Parent whose local name matches, whatever its namespace.
        /// When none exists, First throws and the catch adds a new child in the root's default
        /// namespace, which keeps it from being written with an empty xmlns. Only direct children
        /// are searched.
        /// </summary>
        private void AddOrUpdateXElement(XDocument xDoc, XElement Parent, string ElementName, string NewValue)
        {
            
            try
            {
                //Edit the element if it exists
                XElement element = (from el in Parent.Elements() where el.Name.LocalName == ElementName select el).First();
                element.Value = NewValue;
            } catch
            {
                //Add the element if it doesnt
                XElement element = new XElement(xDoc.Root.GetDefaultNamespace() + ElementName);
                element.Value = NewValue;
                Parent.Add(element);
            }

        }

        /// <summary>
        /// Applies the same five compiler settings to both rewritten and newly created ClCompile
        /// elements. The two warning settings are set to empty strings.
        /// </summary>
        private void AddItemDefinitionGroupBasics(XDocument xDoc, XElement parent)
        {
            AddOrUpdateXElement(xDoc, parent, "CLanguageStandard", "gnu11");
            AddOrUpdateXElement(xDoc, parent, "CppLanguageStandard", "gnu++11");
            AddOrUpdateXElement(xDoc, parent, "CAdditionalWarning", "");
            AddOrUpdateXElement(xDoc, parent, "CppAdditionalWarning", "");
            AddOrUpdateXElement(xDoc, parent, "UndefineAllPreprocessorDefinitions", "true");
        }

        /// <summary>
        /// Returns false only when the Globals group has a LinuxProjectType equal to the value
        /// Convert writes, or when no Globals group exists. Otherwise it returns true.
        /// </summary>
        private bool DoesArduinoProjectNeedConverting(string VCXProjFilePath)
        {
            bool retValue = true;
            string projFile = System.IO.File.ReadAllText(VCXProjFilePath);
            //make sure if this is already converted~ to skip it and not get build task errors
            //<Keyword>Linux</Keyword>
            //<ApplicationType>Linux</ApplicationType>
            //<LinuxProjectType>{D51BCBC9-82E9-4017-911E-C93873C4EA2B}</LinuxProjectType>
            XDocument xDoc = XDocument.Parse(projFile);
            // The try covers only the Globals lookup. Invalid XML throws from the Parse call above
            // and is not caught here.
            try
            {
                // The first element labelled Globals is used. First throws when there is none, and
                // the catch returns false.
                IEnumerable<XElement> nodes = (from el in xDoc.Root.Elements() where (string)el.Attribute("Label") == "Globals" select el).First().Elements();
                foreach (XElement node in nodes.ToArray())
                {
                    switch (node.Name.LocalName)
                    {
                        case "LinuxProjectType":
                            // Any other LinuxProjectType value leaves the result true.
                            if (node.Value == "{D51BCBC9-82E9-4017-911E-C93873C4EA2B}")
                            {
                                retValue = false;
                            }
                            break;
                    }
                    
                }
            } catch
            {
                //not a proper VCXPROJ
                return false;
            }
            return retValue;
        }

        /// <summary>
        /// Empty until GetBackupRootPath first runs, then it holds that path for the rest of this
        /// instance's life.
        /// </summary>
        private string backupPath
        {
            get;
            set;
        }

        /// <summary>
        /// Builds the folder .vs\VMLinuxConvertBackup\&lt;current time as an OLE Automation
        /// number&gt; beside the .sln. The first value is cached, so every later call on this
        /// instance returns the same folder.
        /// </summary>
        private string GetBackupRootPath(VMConverterSolution sln)
        {
            if (!string.IsNullOrEmpty(backupPath))
            {
                return backupPath;
            }
            backupPath = Path.Combine(sln.SolutionFileInfo.Directory.FullName, ".vs", "VMLinuxConvertBackup", DateTime.Now.ToOADate().ToString());
            return backupPath;
        }
        /// <summary>
        /// Gives the backup file's full path, made from the mirrored folder plus the original name
        /// and the suffix.
        /// </summary>
        private string GetBackupPathForFile(VMConverterSolution sln, string OrigFile)
        {
            FileInfo fi = new FileInfo(OrigFile);
            return Path.Combine(GetBackupFolderPathForFile(sln, OrigFile), fi.Name + BackupFileSuffix);
        }

        /// <summary>
        /// Swaps the solution folder prefix of the file's folder for the backup root. A project in
        /// &lt;sln folder&gt;\Sketch therefore maps to &lt;backup root&gt;\Sketch.
        /// </summary>
        private string GetBackupFolderPathForFile(VMConverterSolution sln, string OrigFile)
        {
            FileInfo fi = new FileInfo(OrigFile);
            return fi.Directory.FullName.Replace(sln.SolutionFileInfo.Directory.FullName, GetBackupRootPath(sln));
        }

        /// <summary>
        /// Creates the backup root and the mirrored folder as needed, then copies the file. Each
        /// failure writes an error message and returns false instead of throwing.
        /// </summary>
        private bool BackupFile(VMConverterSolution sln, string OrigFile)
        {
            FileInfo fi = new FileInfo(OrigFile);

            //backup the file into the .vs folder beside the sln,
            //mirroring the folder structure relative to the solution
            try
            {
                if (!Directory.Exists(GetBackupRootPath(sln)))
                {
                    Directory.CreateDirectory(GetBackupRootPath(sln));
                }
            }
            catch (Exception ex)
            {
                ReturnMe.AddStdOutputMessage("ERROR: Could Create Backup Root Folder " + GetBackupRootPath(sln));
                return false;
            }

            try
            {
                if (!Directory.Exists(GetBackupFolderPathForFile(sln, OrigFile)))
                {
                    Directory.CreateDirectory(GetBackupFolderPathForFile(sln, OrigFile));
                }
            }
            catch (Exception ex)
            {
                ReturnMe.AddStdOutputMessage("ERROR: Could Create Backup Folder " + GetBackupFolderPathForFile(sln, OrigFile));
                return false;
            }

            try
            {
                // File.Copy is called without overwrite, so an existing backup file at the target
                // makes the copy throw, and the method returns false.
                File.Copy(fi.FullName, GetBackupPathForFile(sln, OrigFile));
            }
            catch (Exception ex)
            {
                ReturnMe.AddStdOutputMessage("ERROR: Could Not Backup " + fi.Name + " to " + GetBackupPathForFile(sln, OrigFile));
                return false;
            }
            return true;
        }
    }
}
