/*
 * Loads CppProperties.json from a project folder as one JSON object, selects a named entry in its
 * "configurations" array, and exposes that entry's IntelliSense settings as string properties. The
 * constructor picks the entry named by CurrentProjectSetting in .vs\ProjectSettings.json when it
 * is "Visual Micro" or starts with "torveza", and otherwise falls back to "Visual Micro". If no
 * entry with that name exists, one is created and written to disk. Property setters change only
 * the in-memory entry. SaveActiveConfiguration serializes the whole root object back to
 * CppProperties.json. When loading fails, no configuration is selected, and
 * HasValidFolderOnlyConfig reports false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Visual.Micro.TorneZaAPI;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Visual.Micro.VSCodeHelper
{
    public class VMVSCodeProject
    {
        private string _ProjectDir = "";
        private string _VMProjectSettingName;
        private string _ProjectSettingsFileName = "";
        private string _CppPropertiesFileName = "";
        /// <summary>
        /// Root object of CppProperties.json. _CppConfiguration points at an element inside its
        /// "configurations" array, so edits to that element show up when this root is saved.
        /// </summary>
        private dynamic _CppConfigurations = null;
        private string _CppConfigurationName = null;
        private dynamic _CppConfiguration = null;

        public bool HasValidFolderOnlyConfig()
        {
            // False when CppProperties.json was missing or could not be parsed; in that case the
            // constructor selected no configuration.
            return _CppConfigurations != null;
        }

        public VMVSCodeProject(string projDir)
        {
            _ProjectDir = projDir;
            _ProjectSettingsFileName = Path.Combine(projDir, @".vs\ProjectSettings.json");
            _CppPropertiesFileName = Path.Combine(projDir, @"CppProperties.json");

            // A missing file leaves the JSON text null, which makes the parse throw; the catch
            // then returns null, just as it does for invalid JSON.
            _CppConfigurations = GetCppConfigurationsFromStorage();
            if (_CppConfigurations != null)
            {
                _VMProjectSettingName = "Visual Micro";

                dynamic vstorage_obj = null;
                if (File.Exists(_ProjectSettingsFileName))
                {
                    var vjson = File.ReadAllText(_ProjectSettingsFileName);
                    vstorage_obj = JToken.Parse(vjson);
                    // Keep the selected setting only when it is exactly "Visual Micro" or starts
                    // with "torveza" in any case. Any other selection falls back to "Visual
                    // Micro".
                    if ((vstorage_obj.CurrentProjectSetting.ToString() == "Visual Micro") || (vstorage_obj.CurrentProjectSetting.ToString().ToLower().StartsWith("torveza")))
                        _VMProjectSettingName = vstorage_obj.CurrentProjectSetting.ToString();
                }

                SetActiveConfiguration(_VMProjectSettingName);
            }
        }

        public void SetActiveConfiguration(string configName)
        {
            // Re-selecting the current name keeps the existing entry object and its unsaved edits
            // instead of looking it up again.
            if ((_CppConfigurationName != null) && _CppConfigurationName == configName)
                return;
            _CppConfigurationName = configName;
            _CppConfiguration = JSONGetOrCreateConfiguration(_CppConfigurations, configName);
        }

        public void SaveActiveConfiguration()
        {
            try
            {
                // Only "visual micro" or names starting with "torveza" are saved, compared in
                // lower case. Other configurations are read but never written.
                if ((_CppConfigurationName.ToLower() != "visual micro") &&
                     (!_CppConfigurationName.ToLower().StartsWith("torveza")))
                    return;

                // The write is skipped when the serialized text matches the file byte for byte.
                SaveCppConfigurationsIfChanged(_CppConfigurations);
            }
            catch
            {
            }
        }

        public string GetProjectPlatformName()
        {
            return _CppConfigurationName;
        }

        /**
         * Storage
         */
        private JObject GetCppConfigurationsFromStorage()
        {
            try
            {
                string jsonText = null;
                if (File.Exists(_CppPropertiesFileName))
                    jsonText = File.ReadAllText(_CppPropertiesFileName);
                dynamic jsonObject = Newtonsoft.Json.Linq.JToken.Parse(jsonText);
                // Adds an empty "configurations" array if the file has none, so later lookups can
                // iterate it and new entries can be appended.
                if (jsonObject.configurations == null)
                {
                    dynamic configurationsArray = new Newtonsoft.Json.Linq.JArray();
                    jsonObject.configurations = configurationsArray;
                }

                return (Newtonsoft.Json.Linq.JObject)jsonObject;
            }
            catch (Exception)
            {
                return null;
            }
        }

        private bool SaveCppConfigurationsIfChanged(dynamic jsonObject)
        {
            if (jsonObject == null)
                return false;

            // JToken.ToString() produces indented JSON. A file that is formatted differently but
            // has equal content still counts as changed and is rewritten.
            string jsonText = jsonObject.ToString();
            string existingJsonText = null;
            if (File.Exists(_CppPropertiesFileName))
                existingJsonText = File.ReadAllText(_CppPropertiesFileName);
            if (existingJsonText != null)
                if (jsonText == existingJsonText)
                    return false;
            File.WriteAllText(_CppPropertiesFileName, jsonText);
            return true;
        }

        /**
         * Forced Include Files
         */

        public string ForcedIncludeFiles
        {
            get
            {
                if (_CppConfiguration.forcedInclude == null)
                    return "";
                // Joins the array with ';' and trims separators only at the ends. For example,
                // after the setter receives "a.h;b.h;", the array is ["a.h","b.h",""], and this
                // returns "a.h;b.h".
                return (string.Join(";", _CppConfiguration.forcedInclude)).Trim(';');
            }
            set
            {
                // Split keeps empty pieces, so an empty string stores [""] rather than an empty
                // array.
                SetActiveConfigurationForcedIncludes(new List<string>(value.Split(';')));
            }
        }

        public void SetActiveConfigurationForcedIncludes(List<string> values)
        {
            // Replaces any existing forcedInclude array as a whole; values are not merged.
            dynamic forcedIncludeFileNames = new JArray(values);
            _CppConfiguration.forcedInclude = forcedIncludeFileNames;
        }

        /**
         * Compiler Path
         */
        public string CompilerPath
        {
            get
            {
                if (_CppConfiguration.compilerPath == null)
                    return "";
                return _CppConfiguration.compilerPath;
            }
            set
            {
                _CppConfiguration.compilerPath = value;
            }
        }

        /**
         * Compiler Switches
         */

        public string CompilerSwitches
        {
            get
            {
                if (_CppConfiguration.compilerSwitches == null)
                    return "";
                return _CppConfiguration.compilerSwitches;
            }
            set
            {
                _CppConfiguration.compilerSwitches = value;
            }
        }

        /**
         * Compiler Standard
         */

        public string CppStandard
        {
            get
            {
                if (_CppConfiguration.cppStandard == null)
                    return "";
                return _CppConfiguration.cppStandard;
            }
            set
            {
                _CppConfiguration.cppStandard = value;
            }
        }

        /**
        * Cpp Defines
        */

        public string PreprocessorDefinitions
        {
            get
            {
                if (_CppConfiguration.defines == null)
                    return "";
                // Defines use the same ';' join and end-trim as forced includes. For example,
                // ["F_CPU=16000000L","ARDUINO"] becomes "F_CPU=16000000L;ARDUINO".
                return (string.Join(";", _CppConfiguration.defines)).Trim(';');
            }
            set
            {
                SetActiveConfigurationCppDefines(new List<string>(value.Split(';')));
            }
        }

        public void SetActiveConfigurationCppDefines(List<string> values)
        {
            dynamic cppDefines = new JArray(values);
            _CppConfiguration.defines = cppDefines;
        }

        /**
         * Preprocessor Settings
         */
        public void SetCppOnlyProps(SketchBuilder sk, Board boardPreferences)
        {
            // Sets two fields on the active entry in memory; nothing is saved until
            // SaveActiveConfiguration runs.
            CppStandard = "c++14";
            // The compiler path comes from the board preference key "vm.intelli.gcc.compiler.exe".
            CompilerPath = boardPreferences.get("vm.intelli.gcc.compiler.exe");
        }

        /**
         * Cpp Include Paths
         */

        public string AdditionalIncludeDirectories
        {
            get
            {
                if (_CppConfiguration.includePath == null)
                    return "";
                return (string.Join(";", _CppConfiguration.includePath)).Trim(';');
            }
            set
            {
                // Each ';'-separated piece becomes one element of includePath, including empty
                // pieces from doubled or trailing separators.
                SetActiveConfigurationCppIncludePaths(new List<string>(value.Split(';')));
            }
        }

        public void SetActiveConfigurationCppIncludePaths(List<string> values)
        {
            dynamic cppIncludePaths = new JArray(values);
            _CppConfiguration.includePath = cppIncludePaths;
        }


        /**
         * Cpp UnDefines
         */

        public void SetActiveConfigurationCppUndefines(List<string> values)
        {
            dynamic cppUndefines = new JArray(values);
            // Sets undefines on the active entry. Unlike the other settings, it has no string
            // property for reading it back.
            _CppConfiguration.undefines = cppUndefines;
        }

        private dynamic JSONGet(dynamic jsonObject, string name)
        {
            // Linear scan of the configurations array that returns the first entry whose name
            // matches. Later duplicates with the same name are never reached.
            foreach (var item in jsonObject.configurations)
            {
                if (item.name == name)
                    return item;
            }
            return null;
        }

        private dynamic JSONGetOrCreateConfiguration(dynamic jsonObject, string name)
        {
            dynamic configuration = JSONGet(jsonObject, name);
            // An unknown name falls back to looking up "Visual Micro".
            if (configuration == null)
                name = "Visual Micro";
            configuration = JSONGet(jsonObject, name);
            if (configuration != null)
                return configuration;

            // Neither name exists, so a new "Visual Micro" entry is built with only name and
            // intelliSenseMode set, and appended to the root array.
            configuration = new JObject();
            configuration.name = name;
            configuration.intelliSenseMode = "linux-gcc-arm";
            jsonObject.configurations.Add(configuration);
            // Set before saving, because SaveActiveConfiguration only writes when the active name
            // is "Visual Micro" or starts with "torveza".
            _CppConfigurationName = name;

            // Writes the file at once so the new entry is stored even if no later save happens.
            // This also runs during construction, when SetActiveConfiguration is called.
            SaveActiveConfiguration();
            return configuration;
        }
    }
}
