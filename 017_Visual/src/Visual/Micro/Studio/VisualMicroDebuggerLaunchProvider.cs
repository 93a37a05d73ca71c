using Microsoft.VisualStudio.ProjectSystem;
using Microsoft.VisualStudio.ProjectSystem.Debug;
using Microsoft.VisualStudio.ProjectSystem.Properties;
using Microsoft.VisualStudio.ProjectSystem.VS.Debug;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.IO;
using System.Threading.Tasks;

namespace Visual.Micro.Studio
{
    /// <summary>
    /// This launch provider starts the GDB debugger of the project through the MI debug engine.
    /// </summary>
    [ExportDebugger("VisualMicroDebugger")]
    [AppliesTo("VisualMicro")]
    [ExportMetadata("Name", "Visual Micro GDB")]

    public class VisualMicroDebuggerLaunchProvider : DebugLaunchProviderBase, IDeployedProjectItemMappingProvider
    {
        /// <summary>
        /// Identifies the MI debug engine that runs GDB. The launch settings pass it as
        /// LaunchDebugEngineGuid, so another value would select a different engine.
        /// </summary>
        private static readonly string MsMIEngineGUIDStr = "{ea6637c6-17df-45b5-a183-0951c54243bc}";

        /// <summary>
        /// Initializes a new instance of the <see cref="VisualMicroDebuggerLaunchProvider"/> class.
        /// </summary>
        /// <param name="configuredProject">The configured project.</param>
        [ImportingConstructor]
        public VisualMicroDebuggerLaunchProvider(ConfiguredProject configuredProject)
            : base(configuredProject)
        {
        }

        /// <summary>
        /// Always reports exactly one target, matching the single settings object that
        /// QueryDebugTargetsAsync returns.
        /// </summary>
        public override Task<int> QueryDebugTargetsCountAsync(DebugLaunchOptions launchOptions)
        {
            return Task.FromResult(1);
        }

        /// <summary>
        /// Gets the registry value.
        /// </summary>
        /// <param name="fullPath">The full path of the registry value.</param>
        /// <param name="defaultValue">The default value if it doesn't exist or corrupted.</param>
        private static object GetRegistryValue(string fullPath, object defaultValue)
        {
            // The registry path is split like a file path: everything before the last separator is
            // the key and the last segment is the value name. For example,
            // "HKEY_CURRENT_USER\A\B\Name" becomes key "HKEY_CURRENT_USER\A\B" and value "Name".
            string subKeyName = Path.GetDirectoryName(fullPath);
            string valueName  = Path.GetFileName(fullPath);
            // Registry.GetValue returns null, not defaultValue, when the key itself does not
            // exist. It returns defaultValue only when the key exists but the value is missing.
            return Microsoft.Win32.Registry.GetValue(subKeyName, valueName, defaultValue);
        }

        /// <summary>
        /// The getter is never meant to be read. The attribute alone registers the embedded XAML
        /// rule, and the assembly name in it must match the built assembly for the rule to load.
        /// </summary>
        [ExportPropertyXamlRuleDefinition("Visual.Micro.Arduino.Studio, Version=2.0.0.4, Culture=neutral, PublicKeyToken=9be6e469bc4921f1", @"XamlRuleToCode:VisualMicroDebugger.xaml", PropertyPageContexts.Project)]
        [AppliesTo("VisualMicroDebugger")]
        private object DebuggerXaml { get { return null; } }

        /// <summary>
        /// Gets or sets the debugger project properties.
        /// </summary>
        [Import]
        ProjectProperties DebuggerProperties { get; set; }

        /// <summary>
        /// Launching is always allowed; no project state is checked.
        /// </summary>
        public override async Task<bool> CanLaunchAsync(DebugLaunchOptions launchOptions)
        {
            return await Task.FromResult(true);
        }

        // main entry point for actually starting the debugger
        public override async Task LaunchAsync(DebugLaunchOptions launchOptions)
        {
            // The launch is given eight seconds. If the delay finishes first, the method throws,
            // while the launch task keeps running unobserved.
            double patience = 8000;
            Task launchWaiter = base.LaunchAsync(launchOptions);
            Task delayWaiter = Task.Delay((int)patience);
            // WhenAny never throws itself, so a fault is detected by checking the status of the
            // winning task.
            var t = await Task.WhenAny(launchWaiter, delayWaiter);
            if (t == launchWaiter)
            {
                // the launch completed before the timeout.
                if (launchWaiter.Status == TaskStatus.Faulted)
                {
                    // On a faulted launch, leftover child debugger processes are killed before
                    // throwing, so the next attempt does not find them still running.
                    string killed = global::Visual.Micro.DebugHelpers.MIDebugHelpers.KillChildDebuggingProcesses();
                    throw new Exception("The debugger did not start correctly, child debug processes killed: " + killed);
                }
            }
            else
            {
                // We timed out! Don't wait for the task to finish in this case..
                throw new Exception("The debugger timed out and did not start correctly");
            }
        }

        /// <summary>
        /// Builds the single CreateProcess target. The executable name is fixed, and the real GDB
        /// setup comes from the MI options string.
        /// </summary>
        public override async Task<IReadOnlyList<IDebugLaunchSettings>> QueryDebugTargetsAsync(DebugLaunchOptions launchOptions)
        {
            await Task.FromResult(true);
            DebugLaunchSettings launchSettings = new DebugLaunchSettings(launchOptions);
            launchSettings.LaunchOperation = DebugLaunchOperation.CreateProcess;
            launchSettings.Executable = "app_process";
            launchSettings.LaunchDebugEngineGuid = new Guid(MsMIEngineGUIDStr);
            // Options are set only when the package has non-empty MI launch properties. Otherwise
            // the settings keep their default options.
            if (!string.IsNullOrEmpty(Visual_Micro_StudioPackage.MILaunchProps))
                launchSettings.Options = Visual_Micro_StudioPackage.MILaunchProps;
            return new[] { launchSettings };
        }

        #region IDeployedProjectItemMappingProvider

        /// <summary>
        /// Try to get the matching project item from the deployed path.
        /// </summary>
        /// <param name="deployedPath">The path to the deployed file (eg. full path to the executable or some library)</param>
        /// <param name="localPath">The local path to the project item that was deployed to deployedPath</param>
        public bool TryGetProjectItemPathFromDeployedPath(string deployedPath, out string localPath)
        {
            // Never maps a deployed path back to a project item, so callers always fall back to
            // their own resolution.
            localPath = null;
            return false;
        }

        #endregion
    }
}
