/*
 * Records one project of a solution and how its configurations translate. Each solution
 * configuration maps to a project configuration whose platform is rewritten through
 * VMConverterHelper, and the project's own configurations are stored alongside their rewritten
 * form. Entries start unconverted, with build and deploy off; the solution sets those flags later
 * through SLNConfigurationMapping. Extra configurations for the platforms in AddPlatforms are
 * queued in AddConfigurations.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Visual.Micro.ConvertProjectToLinux
{
    /// <summary>
    /// Pairs a configuration string as found with its converted form and platform; WillBuild and
    /// WillDeploy always start false.
    /// </summary>
    class VMConverterProjectConfiguration
    {
        public string CurrentFullConfigString { get; set; }
        public string ConvertedFullConfigString { get; set; }
        public string ConvertedPlatform { get; set; }
        public bool IsConverted { get; set; }
        public bool WillBuild { get; set; }
        public bool WillDeploy { get; set; }
        public VMConverterProjectConfiguration(string currentFullConfigString, string convertedFullConfigString, string convertedPlatform, bool isConverted)
        {
            this.CurrentFullConfigString = currentFullConfigString;
            this.ConvertedFullConfigString = convertedFullConfigString;
            this.ConvertedPlatform = convertedPlatform;
            this.IsConverted = isConverted;
            this.WillBuild = false;
            this.WillDeploy = false;
        }
    }

    internal class VMConverterSolutionProject
    {
        public string Name { get; set; }
        public string Guid { get; set; }
        public string Path { get; set; }
        /// <summary>
        /// Platforms that AddAdditionalConfiguration appends to each configuration; by default this
        /// is only ARM64.
        /// </summary>
        public List<string> AddPlatforms = new List<string>() {"ARM64"};
        public Dictionary<string, bool> AddConfigurations = new Dictionary<string, bool>();
        public Dictionary<string, VMConverterProjectConfiguration> SLNConfigurationMapping { get; set; }
        public Dictionary<string, VMConverterProjectConfiguration> ProjectConfigurations { get; set; }

        public VMConverterSolutionProject(string name, string guid, string path)
        {
            this.Name = name;
            this.Guid = guid;
            this.Path = path;
            this.SLNConfigurationMapping = new Dictionary<string, VMConverterProjectConfiguration>();
            this.ProjectConfigurations = new Dictionary<string, VMConverterProjectConfiguration>();
        }

        public void AddSLNConfigurationMapping(string SLNFullConfigString, string ProjectFullConfigString)
        {
            // Both strings must contain '|' or the [1] index throws IndexOutOfRangeException. For
            // "Debug|x64" mapped to "Release|Win32", the stored key is "Debug|x64" and the
            // converted string is "Release|" plus ConvertConfigValue("x64", "Win32"), so the
            // solution platform takes part in choosing the project platform.
            string sln_config = SLNFullConfigString.Split('|')[0].Trim();
            string project_config = ProjectFullConfigString.Split('|')[0].Trim();
            string sln_platform = VMConverterHelper.ConvertConfigValue(SLNFullConfigString.Split('|')[1].Trim(), SLNFullConfigString.Split('|')[1].Trim());
            string project_platform = VMConverterHelper.ConvertConfigValue(SLNFullConfigString.Split('|')[1].Trim(), ProjectFullConfigString.Split('|')[1].Trim());
            string project_full_config = project_config + "|" + project_platform;
            // Add throws on a repeated solution configuration string, unlike
            // AddProjectConfiguration, which skips duplicates.
            this.SLNConfigurationMapping.Add(SLNFullConfigString, new VMConverterProjectConfiguration(ProjectFullConfigString, project_full_config, project_platform, false));
        }

        public void AddProjectConfiguration(string ProjectFullConfigString)
        {
            string project_config = ProjectFullConfigString.Split('|')[0].Trim();
            string project_platform = VMConverterHelper.ConvertPlatformValue(ProjectFullConfigString.Split('|')[1].Trim());
            string project_full_config = project_config + "|" + project_platform;

            // The table is keyed by the unconverted string, so the first call for a given
            // configuration wins and later calls are ignored.
            if (!this.ProjectConfigurations.ContainsKey(ProjectFullConfigString))
            {
                this.ProjectConfigurations.Add(ProjectFullConfigString, new VMConverterProjectConfiguration(ProjectFullConfigString, project_full_config, project_platform, false));
            }
        }

        public bool HasSLNConfiguration(string SLNFullConfigString)
        {
            if (this.SLNConfigurationMapping.ContainsKey(SLNFullConfigString))
            {
                return true;
            }
            return false;
        }

        public void AddAdditionalConfiguration(string Configuration)
        {
            foreach (string s in this.AddPlatforms)
            {
                // Builds keys such as "Release|ARM64". Each new key's bool value starts false, and
                // keys already present are left unchanged.
                string key = Configuration + "|" + s;
                if (!AddConfigurations.ContainsKey(key))
                {
                    this.AddConfigurations.Add(key, false);
                }
            }
        }
    }
}
