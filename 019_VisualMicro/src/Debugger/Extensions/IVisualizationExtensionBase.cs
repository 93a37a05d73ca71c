using System.Windows.Forms;
using Visual.Micro.ProgramConfiguration;

namespace Visual.Micro.Debugger.Extensions
{
    /// <summary>
    /// Debugger states passed to extensions through SetDebugState: the set the debugger
    /// (DebugListener) sends; Paused/Running when the user hides/shows a visualization window.
    /// </summary>
    public enum MicroDebuggerStates
    {
        DebugStart,
        DebugStop,
        DebugPause,
        InBreak,
        AboutToExitBreakState,
        Paused,
        Running
    }

    public interface IVisualizationExtensionBase
    {
        dynamic VMRuntimePackage { get; set; }

        
        void SetDebugState(object sender, MicroDebuggerStates state);
        void NotifyDebugInit(object sender, ProgramSettingsReader programSettings, MicroDebugDataExtensionAssemblyInfo extAssembInfo, object runtimeVSPackage);
        /// <summary>
        /// The ref arrays carry variable names and matching values. varNames[i] pairs with
        /// sData[i].
        /// </summary>
        void SetExpressionValues(object sender, ref string[] varNames, ref string[] sData);

    }
}
