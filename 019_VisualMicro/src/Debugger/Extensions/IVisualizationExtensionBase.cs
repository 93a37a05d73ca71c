using System.Windows.Forms;
using Visual.Micro.ProgramConfiguration;

namespace Visual.Micro.Debugger.Extensions
{
    /// <summary>
    /// Debugger states passed to extensions through SetDebugState.
    /// </summary>
    public enum MicroDebuggerStates
    {
        NoDebugging,
        DebugStarted,
        DebugPaused,
        DebugStopped,
        DebugInBreakState,
        DebugContinued
    }

    public interface IVisualizationExtensionBase
    {
        object VMRuntimePackage { get; set; }

        
        void SetDebugState(object sender, MicroDebuggerStates state);
        void NotifyDebugInit(object sender, ProgramSettingsReader programSettings, MicroDebugDataExtensionAssemblyInfo extAssembInfo, object runtimeVSPackage);
        /// <summary>
        /// The ref arrays carry variable names and matching values. varNames[i] pairs with
        /// sData[i].
        /// </summary>
        void SetExpressionValues(object sender, ref string[] varNames, ref string[] sData);

    }
}
