/*
 * Models a solution file being converted: its projects, split into Arduino and normal tables keyed
 * by project GUID, a configuration table, and a name taken from the file path. Projects are added
 * first. Each project must already have its solution configuration mappings before
 * SetProjectToBuild or SetProjectToDeploy flag it, because those methods index the mapping
 * directly.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Visual.Micro.ConvertProjectToLinux
{
    /// <summary>
    /// A key/value pair for a configuration entry; IsPresent is false unless the caller passes
    /// true.
    /// </summary>
    class VMConverterSolutionConfiguration
    {
        public string Key { get; set; }
        public string Value { get; set; }
        public bool IsPresent { get; set; }

        public VMConverterSolutionConfiguration(string key, string val, bool ispresent = false)
        {
            this.Key = key;
            this.Value = val;
            this.IsPresent = ispresent;
        }
    }
    class VMConverterSolution
    {
        public Dictionary<string, VMConverterSolutionProject> SolutionArduinoProjects { get; set; }
        public Dictionary<string, VMConverterSolutionProject> SolutionNormalProjects { get; set; }
        public Dictionary<string, VMConverterSolutionConfiguration> AllConfigurations { get; set; }

        public string VisualStudioVersion { get; set; }
        public string SolutionFilePath { get; set; }
        public FileInfo SolutionFileInfo { get; set; }
        public string Name { get; set; }

        public VMConverterSolution(string solutionFilePath)
        {
            SolutionArduinoProjects = new Dictionary<string, VMConverterSolutionProject>();
            SolutionNormalProjects = new Dictionary<string, VMConverterSolutionProject>();
            AllConfigurations = new Dictionary<string, VMConverterSolutionConfiguration>();
            SolutionFilePath = solutionFilePath;
            SolutionFileInfo = new FileInfo(SolutionFilePath);
            // Strips the extension text from the file name, so "Robot.sln" gives "Robot".
            Name = SolutionFileInfo.Name.Replace(SolutionFileInfo.Extension, "");
        }

        public void AddSolutionArduinoProject(VMConverterSolutionProject s)
        {
            // Dictionary.Add throws ArgumentException if a project with the same GUID was already
            // added.
            SolutionArduinoProjects.Add(s.Guid, s);
        }

        public void AddSolutionNormalProject(VMConverterSolutionProject s)
        {
            SolutionNormalProjects.Add(s.Guid, s);
        }

        public void SetProjectToBuild(string ProjectGuid, string SLNFullConfigString)
        {
            // An unknown GUID is ignored, but a known GUID whose mapping lacks the configuration
            // string throws KeyNotFoundException. Both tables are checked, so a GUID present in
            // both is flagged in both.
            if (SolutionNormalProjects.ContainsKey(ProjectGuid))
            {
                SolutionNormalProjects[ProjectGuid].SLNConfigurationMapping[SLNFullConfigString].WillBuild = true;
            }
            if (SolutionArduinoProjects.ContainsKey(ProjectGuid))
            {
                SolutionArduinoProjects[ProjectGuid].SLNConfigurationMapping[SLNFullConfigString].WillBuild = true;
            }
        }
        public void SetProjectToDeploy(string ProjectGuid, string SLNFullConfigString)
        {
            if (SolutionNormalProjects.ContainsKey(ProjectGuid))
            {
                SolutionNormalProjects[ProjectGuid].SLNConfigurationMapping[SLNFullConfigString].WillDeploy = true;
            }
            if (SolutionArduinoProjects.ContainsKey(ProjectGuid))
            {
                SolutionArduinoProjects[ProjectGuid].SLNConfigurationMapping[SLNFullConfigString].WillDeploy = true;
            }
        }
    }
}
