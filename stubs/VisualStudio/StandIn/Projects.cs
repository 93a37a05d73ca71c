// Part of the Visual Studio stand-in (stubs/VisualStudio): the solution and C++ project system as
// the add-in calls it. A solution is its .sln file; a project is its .vcxproj file on disk, read
// and written on each call: its items, its persisted globals, and the VC configuration values
// (the VCProjectEngine tool and rule properties the add-in's intellisense writes).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using EnvDTE;
using Microsoft.VisualStudio.VCProjectEngine;

namespace VisualStudio.StandIn
{
    public sealed partial class Dte
    {
        public const string VcProjectKind = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}";

        public sealed partial class SolutionModel
        {
            public void Create(string destination, string name)
            {
                ProjectFiles.Clear();
                FullName = Path.Combine(destination, name.EndsWith(".sln") ? name : name + ".sln");
            }

            /// <summary>Opens a .sln from disk with the projects it lists.</summary>
            public void Open(string file)
            {
                ProjectFiles.Clear();
                FullName = Path.GetFullPath(file);
                foreach (Match m in Regex.Matches(File.ReadAllText(file), @"^Project\(""[^""]*""\) = ""[^""]*"", ""([^""]+)""", RegexOptions.Multiline))
                    ProjectFiles.Add(Path.GetFullPath(Path.Combine(Path.GetDirectoryName(FullName), m.Groups[1].Value.Replace('\\', '/'))));
            }

            public void SaveAs(string file)
            {
                FullName = Path.GetFullPath(file);
                var lines = new List<string> { "", "Microsoft Visual Studio Solution File, Format Version 12.00", "# Visual Studio Version 17" };
                foreach (var p in ProjectFiles)
                    lines.AddRange(new[] { $"Project(\"{VcProjectKind}\") = \"{Path.GetFileNameWithoutExtension(p)}\", \"{MakeRelative(Path.GetDirectoryName(FullName), p)}\", \"{{{Guid.NewGuid().ToString().ToUpper()}}}\"", "EndProject" });
                File.WriteAllLines(FullName, lines);
            }

            public void Close(bool saveFirst)
            {
                if (saveFirst && FullName != "") SaveAs(FullName);
                FullName = "";
                ProjectFiles.Clear();
            }

            /// <summary>Makes the project from a project template file, as the new-project dialog does, and adds it.</summary>
            public Project AddFromTemplate(string templateFile, string destination, string projectName, bool exclusive)
            {
                Directory.CreateDirectory(destination);
                string file = Path.Combine(destination, projectName + Path.GetExtension(templateFile));
                File.WriteAllText(file, File.ReadAllText(templateFile).Replace("$safeprojectname$", projectName).Replace("$projectname$", projectName)
                    .Replace("$guid1$", Guid.NewGuid().ToString().ToUpper()));
                return AddFromFile(file, exclusive);
            }

            public Project AddFromFile(string file, bool exclusive)
            {
                file = Path.GetFullPath(file);
                if (exclusive) Close(false);
                if (!ProjectFiles.Contains(file)) ProjectFiles.Add(file);
                if (FullName == "") FullName = Path.ChangeExtension(file, ".sln");
                return Proxy.Of<Project>(new ProjectModel(file));
            }

            static string MakeRelative(string folder, string file) =>
                Uri.UnescapeDataString(new Uri(folder + "/").MakeRelativeUri(new Uri(file)).ToString()).Replace('/', '\\');
        }

        /// <summary>A C++ project: its .vcxproj file.</summary>
        public sealed partial class ProjectModel
        {
            public string Kind => VcProjectKind;
            public string UniqueName => FullName;
            public XDocument Xml => XDocument.Load(FullName);
            internal XNamespace Ns => Xml.Root.Name.Namespace;
            public ProjectItems ProjectItems => Proxy.Of<ProjectItems>(new ProjectItemsModel(this), typeof(IEnumerable));
            public object Object => Proxy.Of<VCProject>(new VcProjectModel(this));
            public Globals Globals => Proxy.Of<Globals>(new GlobalsModel(this));
            public ConfigurationManager ConfigurationManager => Proxy.Of<ConfigurationManager>(new ConfigurationManagerModel(this));
            /// <summary>
            /// Empty here, unlike EnvDTE, where Save writes the project to the given file. This
            /// stub writes each edit to the .vcxproj at once through Edit, so nothing is left
            /// waiting to be saved.
            /// </summary>
            public void Save(string file) { }

            /// <summary>The project's configurations ("Debug|x64") as its ProjectConfigurations list them.</summary>
            public List<string> Configurations => Xml.Descendants(Ns + "ProjectConfiguration").Select(e => (string)e.Attribute("Include")).ToList();

            internal void Edit(Action<XDocument, XNamespace> change)
            {
                var doc = Xml;
                change(doc, doc.Root.Name.Namespace);
                doc.Save(FullName);
            }
        }

        public sealed class ProjectItemsModel
        {
            readonly ProjectModel project;
            public ProjectItemsModel(ProjectModel project) { this.project = project; }
            static readonly string[] itemTypes = { "ClCompile", "ClInclude", "None" };

            List<ProjectItem> Items => project.Xml.Root.Elements(project.Ns + "ItemGroup").SelectMany(g => g.Elements()).Where(e => itemTypes.Contains(e.Name.LocalName))
                .Select(e => Proxy.Of<ProjectItem>(new ProjectItemModel(project, Path.Combine(Path.GetDirectoryName(project.FullName), ((string)e.Attribute("Include")).Replace('\\', '/'))))).ToList();

            public int Count => Items.Count;
            public Project ContainingProject => Proxy.Of<Project>(project);

            /// <summary>By 1-based index or by file name; an item the project lacks is Nothing.</summary>
            public ProjectItem Item(object index) => index is int i ? Items[i - 1]
                : Items.FirstOrDefault(p => string.Equals(p.Name, index as string, StringComparison.OrdinalIgnoreCase));

            public IEnumerator GetEnumerator() => Items.GetEnumerator();

            /// <summary>Adds a file as the C++ project system does: sources compile, headers include, the rest stays content.</summary>
            public ProjectItem AddFromFile(string file)
            {
                file = Path.GetFullPath(file);
                string ext = Path.GetExtension(file).ToLowerInvariant();
                string type = ext == ".h" || ext == ".hpp" ? "ClInclude" : ext == ".cpp" || ext == ".c" || ext == ".ino" || ext == ".pde" ? "ClCompile" : "None";
                string include = Uri.UnescapeDataString(new Uri(Path.GetDirectoryName(project.FullName) + "/").MakeRelativeUri(new Uri(file)).ToString()).Replace('/', '\\');
                if (Item(Path.GetFileName(file)) == null)
                    project.Edit((doc, ns) =>
                    {
                        var group = doc.Root.Elements(ns + "ItemGroup").FirstOrDefault(g => g.Elements(ns + type).Any() && g.Attribute("Label") == null);
                        if (group == null) doc.Root.Add(group = new XElement(ns + "ItemGroup"));
                        group.Add(new XElement(ns + type, new XAttribute("Include", include)));
                    });
                return Proxy.Of<ProjectItem>(new ProjectItemModel(project, file));
            }
        }

        public sealed class ProjectItemModel
        {
            readonly ProjectModel project;
            readonly string file;
            public ProjectItemModel(ProjectModel project, string file) { this.project = project; this.file = file; }
            public string Name => Path.GetFileName(file);
            public string Kind => Constants.vsProjectItemKindPhysicalFile; // a physical file
            public short FileCount => 1;
            public string get_FileNames(short index) => file;
            public Project ContainingProject => Proxy.Of<Project>(project);
            public ProjectItems ProjectItems => null;
            public bool IsOpen { get; private set; }
            /// <summary>
            /// Only marks the item open and hands itself back as the window, where Visual Studio
            /// opens the file in an editor. Activate below does nothing, where Visual Studio brings
            /// that window to the front.
            /// </summary>
            public Window Open(string viewKind) { IsOpen = true; return Proxy.Of<Window>(this); }
            public Document Document => Proxy.Of<Document>(this);
            public string FullName => file;
            public void Activate() { }
            public void Remove() => project.Edit((doc, ns) =>
                doc.Root.Descendants().Where(e => (string)e.Attribute("Include") != null && Path.GetFileName(((string)e.Attribute("Include")).Replace('\\', '/')) == Name).Remove());
        }

        /// <summary>Persisted project variables, kept where Visual Studio keeps them: ProjectExtensions/VisualStudio/UserProperties.</summary>
        public sealed class GlobalsModel
        {
            readonly ProjectModel project;
            public GlobalsModel(ProjectModel project) { this.project = project; }
            XElement Properties(XDocument doc) => doc.Root.Element(doc.Root.Name.Namespace + "ProjectExtensions")?.Element(doc.Root.Name.Namespace + "VisualStudio")?.Element(doc.Root.Name.Namespace + "UserProperties");
            public object VariableNames => Properties(project.Xml)?.Attributes().Select(a => (object)a.Name.LocalName).ToArray() ?? new object[0];
            public bool get_VariableExists(string name) => ((object[])VariableNames).Contains(name);
            public object get_VariableValue(string name) => (string)Properties(project.Xml)?.Attribute(name) ?? "";
            public void set_VariableValue(string name, object value) => project.Edit((doc, ns) =>
            {
                var root = doc.Root;
                var ext = root.Element(ns + "ProjectExtensions") ?? new XElement(ns + "ProjectExtensions");
                if (ext.Parent == null) root.Add(ext);
                var vs = ext.Element(ns + "VisualStudio") ?? new XElement(ns + "VisualStudio");
                if (vs.Parent == null) ext.Add(vs);
                var props = vs.Element(ns + "UserProperties") ?? new XElement(ns + "UserProperties");
                if (props.Parent == null) vs.Add(props);
                props.SetAttributeValue(name, value?.ToString());
            });
            /// <summary>
            /// The persist flag is ignored and always reads true. In EnvDTE, a new variable is kept
            /// with the project only once VariablePersists is set; here every set_VariableValue is
            /// written to the project file at once.
            /// </summary>
            public void set_VariablePersists(string name, bool persists) { }
            public bool get_VariablePersists(string name) => true;
        }

        public sealed class ConfigurationManagerModel
        {
            readonly ProjectModel project;
            public ConfigurationManagerModel(ProjectModel project) { this.project = project; }
            public Configuration ActiveConfiguration
            {
                get
                {
                    // Always the first configuration the project file lists, or Debug|Win32 when
                    // it lists none, not the one picked in Visual Studio's configuration manager.
                    var parts = (project.Configurations.FirstOrDefault() ?? "Debug|Win32").Split('|');
                    return Proxy.Of<Configuration>(new { ConfigurationName = parts[0], PlatformName = parts[1] });
                }
            }
        }

        /// <summary>The VCProjectEngine view of the project: its keyword (the project file's Keyword, e.g. Linux) and its configurations.</summary>
        public sealed class VcProjectModel
        {
            readonly ProjectModel project;
            public VcProjectModel(ProjectModel project) { this.project = project; }
            public string ProjectFile => project.FullName;
            public string keyword => (string)project.Xml.Descendants(project.Ns + "Keyword").FirstOrDefault() ?? "";
            public object Configurations => new Collection(name => project.Configurations.Contains(name as string) ? Proxy.Of<VCConfiguration>(new VcConfigurationModel(project, (string)name)) : null);
        }

        /// <summary>A VC collection found by name (Configurations, Tools, Rules).</summary>
        public sealed class Collection
        {
            readonly Func<object, object> find;
            public Collection(Func<object, object> find) { this.find = find; }
            public object Item(object index) => find(index);
        }

        public sealed class VcConfigurationModel
        {
            readonly ProjectModel project;
            readonly string name;
            public VcConfigurationModel(ProjectModel project, string name) { this.project = project; this.name = name; }
            public string Name => name;
            string Condition => $"'$(Configuration)|$(Platform)'=='{name}'";
            /// <summary>
            /// A Makefile configuration gives typeUnknown, and any other, libraries included, gives
            /// typeApplication. VCProjectEngine reports library configurations as typeStaticLibrary
            /// or typeDynamicLibrary.
            /// </summary>
            public ConfigurationTypes ConfigurationType => Rule("ConfigurationGeneral").GetUnevaluatedPropertyValue("ConfigurationType") == "Makefile" ? ConfigurationTypes.typeUnknown : ConfigurationTypes.typeApplication;
            /// <summary>
            /// Only VCCLCompilerTool is found here; any other tool name, such as the linker's,
            /// gives null, where VCProjectEngine returns that tool.
            /// </summary>
            public object Tools => new Collection(tool => (string)tool == "VCCLCompilerTool" ? new CompilerTool(this) : null);
            public IVCCollection Rules => Proxy.Of<IVCCollection>(new Collection(rule => Proxy.Of<IVCRulePropertyStorage>(Rule((string)rule))));

            /// <summary>A rule's properties: the configuration's property group (ConfigurationGeneral: the one labelled Configuration).</summary>
            RuleStorage Rule(string rule) => new RuleStorage(this, rule == "ConfigurationGeneral" ? "Configuration" : null);

            internal string Get(string group, string itemDefinition, string property)
            {
                var doc = project.Xml;
                return (string)Find(doc, doc.Root.Name.Namespace, group, itemDefinition, false)?.Element(doc.Root.Name.Namespace + property);
            }

            internal void Set(string group, string itemDefinition, string property, string value) => project.Edit((doc, ns) =>
                Find(doc, ns, group, itemDefinition, true).SetElementValue(ns + property, value));

            /// <summary>
            /// The element that holds the configuration's values: a PropertyGroup (by label), or the
            /// tool's element in its ItemDefinitionGroup (itemDefinition "ClCompile").
            /// </summary>
            XElement Find(XDocument doc, XNamespace ns, string label, string itemDefinition, bool create)
            {
                string groupName = itemDefinition != null ? "ItemDefinitionGroup" : "PropertyGroup";
                var group = doc.Root.Elements(ns + groupName).FirstOrDefault(g => (string)g.Attribute("Condition") == Condition && (string)g.Attribute("Label") == label);
                if (group == null && create)
                {
                    group = new XElement(ns + groupName, new XAttribute("Condition", Condition));
                    if (label != null) group.SetAttributeValue("Label", label);
                    var last = doc.Root.Elements(ns + groupName).LastOrDefault();
                    if (last != null) last.AddAfterSelf(group); else doc.Root.Add(group);
                }
                if (itemDefinition == null || group == null) return group;
                var tool = group.Element(ns + itemDefinition);
                if (tool == null && create) group.Add(tool = new XElement(ns + itemDefinition));
                return tool;
            }

            public sealed class RuleStorage
            {
                readonly VcConfigurationModel cfg;
                readonly string label;
                public RuleStorage(VcConfigurationModel cfg, string label) { this.cfg = cfg; this.label = label; }
                public string GetUnevaluatedPropertyValue(string name) => cfg.Get(label, null, name) ?? "";
                public void SetPropertyValue(string name, string value) => cfg.Set(label, null, name, value);
            }
        }

        /// <summary>VCCLCompilerTool: the ClCompile item definition of the configuration.</summary>
        public sealed class CompilerTool
        {
            readonly VcConfigurationModel cfg;
            public CompilerTool(VcConfigurationModel cfg) { this.cfg = cfg; }
            string Get(string name) => cfg.Get(null, "ClCompile", name) ?? "";
            void Set(string name, string value) => cfg.Set(null, "ClCompile", name, value);
            public string AdditionalIncludeDirectories { get => Get(nameof(AdditionalIncludeDirectories)); set => Set(nameof(AdditionalIncludeDirectories), value); }
            public string PreprocessorDefinitions { get => Get(nameof(PreprocessorDefinitions)); set => Set(nameof(PreprocessorDefinitions), value); }
            public string ForcedIncludeFiles { get => Get(nameof(ForcedIncludeFiles)); set => Set(nameof(ForcedIncludeFiles), value); }
            public bool UndefineAllPreprocessorDefinitions { get => Get(nameof(UndefineAllPreprocessorDefinitions)) == "true"; set => Set(nameof(UndefineAllPreprocessorDefinitions), value ? "true" : "false"); }
            public bool IgnoreStandardIncludePath { get => Get(nameof(IgnoreStandardIncludePath)) == "true"; set => Set(nameof(IgnoreStandardIncludePath), value ? "true" : "false"); }
            public int GeneratePreprocessedFile { get => Get("PreprocessToFile") == "true" ? 1 : 0; set => Set("PreprocessToFile", value != 0 ? "true" : "false"); }
        }
    }
}
