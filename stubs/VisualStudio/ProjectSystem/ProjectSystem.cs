// Stand-in for Visual Studio's project system (CPS: Microsoft.VisualStudio.ProjectSystem*), which
// is part of Visual Studio and served by no registry. Only the members the package's debugger
// launch provider and project properties (017) use; the launch hands its targets to the shell's
// debugger service as the project system does.
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.ComponentModel.Composition;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Microsoft.VisualStudio.ProjectSystem.Debug;
using Microsoft.VisualStudio.ProjectSystem.Properties;
using Microsoft.VisualStudio.Shell;
using Microsoft.VisualStudio.Shell.Interop;

namespace Microsoft.VisualStudio.ProjectSystem
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Method | AttributeTargets.Field, AllowMultiple = true)]
    [MetadataAttribute]
    public sealed class AppliesToAttribute : Attribute
    {
        public AppliesToAttribute(string appliesTo) { AppliesTo = appliesTo; }
        public string AppliesTo { get; }
    }

    public class UnconfiguredProject
    {
        public UnconfiguredProject(string fullPath) { FullPath = fullPath; }
        public string FullPath { get; }
    }

    public class ConfiguredProject
    {
        public ConfiguredProject(UnconfiguredProject project, IImmutableDictionary<string, IPropertyPagesCatalog> catalogs)
        {
            UnconfiguredProject = project;
            Catalogs = catalogs ?? ImmutableDictionary<string, IPropertyPagesCatalog>.Empty;
        }
        public UnconfiguredProject UnconfiguredProject { get; }
        public IImmutableDictionary<string, IPropertyPagesCatalog> Catalogs { get; }
        /// <summary>
        /// ProjectVersion stays at 1 unless a caller sets it, whereas in Visual Studio the
        /// configured project's version advances each time the project changes.
        /// </summary>
        public IComparable ProjectVersion { get; set; } = 1L;
    }

    public interface IProjectVersionedValue<out T>
    {
        T Value { get; }
        IImmutableDictionary<NamedIdentity, IComparable> DataSourceVersions { get; }
    }

    public sealed class NamedIdentity
    {
        public NamedIdentity(string name) { Name = name; }
        public string Name { get; }
    }

    public static class ProjectDataSources
    {
        public static readonly NamedIdentity ConfiguredProjectVersion = new NamedIdentity("ConfiguredProjectVersion");
    }
}

namespace Microsoft.VisualStudio.ProjectSystem.Properties
{
    public static class PropertyPageContexts
    {
        public const string Project = "Project";
    }

    public interface IRule
    {
        string Name { get; }
        string File { get; }
        string ItemType { get; }
        string ItemName { get; }
    }

    public interface IProjectPropertiesContext
    {
        string File { get; }
        string ItemType { get; }
        string ItemName { get; }
    }

    public interface IPropertyPagesCatalog
    {
        IRule BindToContext(string schemaName, string file, string itemType, string itemName);
    }

    public interface IPropertyPagesCatalogSnapshot
    {
        IRule GetRule(string name);
    }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true)]
    public sealed class ExportPropertyXamlRuleDefinitionAttribute : ExportAttribute
    {
        public ExportPropertyXamlRuleDefinitionAttribute(string xamlResourceAssemblyName, string xamlResourceStreamName, string context)
            : base("Microsoft.VisualStudio.ProjectSystem.PropertyXamlRuleDefinition")
        {
            XamlResourceAssemblyName = xamlResourceAssemblyName;
            XamlResourceStreamName = xamlResourceStreamName;
            Context = context;
        }
        public string XamlResourceAssemblyName { get; }
        public string XamlResourceStreamName { get; }
        public string Context { get; }
    }

    public abstract class StronglyTypedPropertyAccess
    {
        protected StronglyTypedPropertyAccess(ConfiguredProject configuredProject) : this(configuredProject, null, null, null) { }
        protected StronglyTypedPropertyAccess(ConfiguredProject configuredProject, string file, string itemType, string itemName)
        {
            ConfiguredProject = configuredProject;
            File = file ?? configuredProject?.UnconfiguredProject?.FullPath;
            ItemType = itemType;
            ItemName = itemName;
        }
        protected StronglyTypedPropertyAccess(ConfiguredProject configuredProject, IProjectPropertiesContext context)
            : this(configuredProject, context?.File, context?.ItemType, context?.ItemName) { }
        protected StronglyTypedPropertyAccess(ConfiguredProject configuredProject, UnconfiguredProject unconfiguredProject)
            : this(configuredProject, unconfiguredProject?.FullPath, null, null) { }

        public ConfiguredProject ConfiguredProject { get; }
        public string File { get; }
        public string ItemType { get; }
        public string ItemName { get; }

        public Task<IImmutableDictionary<string, IPropertyPagesCatalog>> GetNamedCatalogsAsync() => Task.FromResult(ConfiguredProject.Catalogs);

        /// <summary>The project system keeps no catalog snapshot here, so there is none to return.</summary>
        protected bool TryGetCurrentCatalogSnapshot(out IProjectVersionedValue<IImmutableDictionary<string, IPropertyPagesCatalogSnapshot>> snapshot)
        {
            snapshot = null;
            return false;
        }

        protected IRule GetSnapshotRule(IImmutableDictionary<string, IPropertyPagesCatalogSnapshot> catalogs, string context, string name)
            => catalogs != null && catalogs.TryGetValue(context, out var c) ? c.GetRule(name) : null;
    }
}

namespace Microsoft.VisualStudio.ProjectSystem.Debug
{
    [Flags]
    public enum DebugLaunchOptions { None = 0, NoDebug = 1, StopDebuggingOnEnd = 8 }

    public enum DebugLaunchOperation { CreateProcess = 0, AlreadyRunning = 1 }

    public interface IDebugLaunchSettings
    {
        DebugLaunchOperation LaunchOperation { get; }
        string Executable { get; }
        string Arguments { get; }
        string CurrentDirectory { get; }
        Guid LaunchDebugEngineGuid { get; }
        string Options { get; }
        DebugLaunchOptions LaunchOptions { get; }
    }

    public class DebugLaunchSettings : IDebugLaunchSettings
    {
        public DebugLaunchSettings(DebugLaunchOptions launchOptions) { LaunchOptions = launchOptions; }
        public DebugLaunchOperation LaunchOperation { get; set; }
        public string Executable { get; set; }
        public string Arguments { get; set; }
        public string CurrentDirectory { get; set; }
        public Guid LaunchDebugEngineGuid { get; set; }
        public string Options { get; set; }
        public DebugLaunchOptions LaunchOptions { get; set; }
    }

    public interface IDebugLaunchProvider
    {
        Task<bool> CanLaunchAsync(DebugLaunchOptions launchOptions);
        Task LaunchAsync(DebugLaunchOptions launchOptions);
    }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public sealed class ExportDebuggerAttribute : ExportAttribute
    {
        public ExportDebuggerAttribute(string debuggerRuleName) : base(typeof(IDebugLaunchProvider)) { DebuggerRuleName = debuggerRuleName; }
        public string DebuggerRuleName { get; }
    }

    public abstract class DebugLaunchProviderBase : IDebugLaunchProvider
    {
        protected DebugLaunchProviderBase(ConfiguredProject configuredProject) { ConfiguredProject = configuredProject; }
        protected ConfiguredProject ConfiguredProject { get; }

        public virtual Task<int> QueryDebugTargetsCountAsync(DebugLaunchOptions launchOptions) => Task.FromResult(1);
        public abstract Task<bool> CanLaunchAsync(DebugLaunchOptions launchOptions);
        public abstract Task<IReadOnlyList<IDebugLaunchSettings>> QueryDebugTargetsAsync(DebugLaunchOptions launchOptions);

        /// <summary>Hands the provider's targets to the shell's debugger.</summary>
        public virtual async Task LaunchAsync(DebugLaunchOptions launchOptions)
        {
            var targets = await QueryDebugTargetsAsync(launchOptions);
            await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
            var debugger = ServiceProvider.GlobalProvider.GetService(typeof(SVsShellDebugger)) as IVsDebugger4;
            if (debugger == null) throw new InvalidOperationException("The shell has no debugger.");
            // A target's LaunchOptions are not copied into its VsDebugTargetInfo4, so no launch
            // flags reach the debugger, whereas Visual Studio's project system passes a target's
            // launch options on to the debugger as its launch flags.
            var infos = targets.Select(t => new VsDebugTargetInfo4
            {
                dlo = (uint)(t.LaunchOperation == DebugLaunchOperation.CreateProcess ? DEBUG_LAUNCH_OPERATION.DLO_CreateProcess : DEBUG_LAUNCH_OPERATION.DLO_AlreadyRunning),
                bstrExe = t.Executable,
                bstrArg = t.Arguments,
                bstrCurDir = t.CurrentDirectory,
                bstrOptions = t.Options,
                guidLaunchDebugEngine = t.LaunchDebugEngineGuid,
            }).ToArray();
            var results = new VsDebugTargetProcessInfo[infos.Length];
            debugger.LaunchDebugTargets4((uint)infos.Length, infos, results);
        }
    }
}

namespace Microsoft.VisualStudio.ProjectSystem.VS.Debug
{
    public interface IDeployedProjectItemMappingProvider
    {
        bool TryGetProjectItemPathFromDeployedPath(string deployedPath, out string localPath);
    }
}
