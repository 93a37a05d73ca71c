/*
 * String and enum constants for program settings. DebugAttributes, CompilerAttributes and the two
 * platform classes hold attribute names, and DebugSpecialVariableNames holds names that begin with
 * @. The settings reader in this program passes the DebugAttributes report names to its Compile
 * and Debug lookups, so each string value must match what existing settings files already store.
 */
namespace Visual.Micro.ProgramConfiguration.Constants {
    /// <summary>
    /// Groups two enums; the class holds no state, and its empty constructor adds nothing.
    /// </summary>
    public class DebugConstants {
        public DebugConstants() {
        }


        /// <summary>
        /// Members take implicit values from 0 in declaration order, Milliseconds 0 through
        /// EveryLoopInSketch 6, so inserting or reordering a member shifts the value of every
        /// member after it.
        /// </summary>
        public enum AutoReportFrequencyType {
            Milliseconds,
            Seconds,
            Hours,
            NoFilter,
            SecondsSinceStart,
            MinutesSinceStart,
            EveryLoopInSketch
        }

        /// <summary>
        /// By declaration order, Counter is 0 and Milliseconds is 1.
        /// </summary>
        public enum HitCounterType {
            Counter,
            Milliseconds
        }
    }

    /// <summary>
    /// Each name begins with @, which sets these apart from the plain attribute names in
    /// DebugAttributes.
    /// </summary>
    public class DebugSpecialVariableNames {
        #region properties

        public const string ReportDigitalPins = "@reportdigital";
        public const string ReportAnalogPins = "@reportanalog";
        public const string ReportI2C = "@reporti2c";
        public const string ReportFreeMemory = "@reportfreememory";
        public const string ReportPWM = "@reportpwm";

        #endregion

        public DebugSpecialVariableNames() {
        }
    }

    /// <summary>
    /// Values are the literal attribute names, and several differ from their constant names:
    /// RemoteTransport is stored as RemotePortTransport, and AutoReportFrequency as
    /// AutoReportAnalogPinsFrequency. Renaming a constant is harmless, but changing a value means
    /// attributes already written under the old string no longer match.
    /// </summary>
    public class DebugAttributes {
        #region properties

        /// <summary>
        /// The settings reader looks up the Report* names on the Compile element, while it looks up
        /// the AutoReport* names further down on the Debug element.
        /// </summary>
        public const string ReportDigitalPins = "ReportDigitalPins";
        public const string ReportAnalogPins = "ReportAnalogPins";
        public const string ReportI2C = "ReportI2C";
        public const string ReportFreeMemory = "ReportFreeMemory";
        public const string DebugMode = "DebugMode";
        public const string DebugEnabled = "DebugEnabled";
        public const string DebugLevel = "DebugLevel";
        public const string LocalPort = "LocalPort";
        public const string LocalPortSpeed = "LocalPortSpeed";
        public const string RemotePort = "RemotePort";
        public const string RemotePortSpeed = "RemotePortSpeed";
        public const string RemotePortInit = "RemotePortInit";
        public const string RemoteTransport = "RemotePortTransport";
        public const string EnableBreak = "EnableBreak";
        public const string JumpToSource = "JumpToSource";
        public const string BandWidthThrottle = "BandWidthThrottle";
        public const string BandWidthThrottleEnabled = "BandWidthThrottleEnabled";
        public const string StartUpPause = "StartUpPause";
        public const string StartUpMessage = "StartUpMessage";
        public const string StartUpDelay = "StartUpDelay";
        public const string StartUpDelayOrDtrEnabled = "StartUpDelayOrDtrEnabled";
        /// <summary>
        /// Stored without the Debug prefix, as ValidationSkip.
        /// </summary>
        public const string DebugValidationSkip = "ValidationSkip";
        public const string RemotePinRX = "PinRX";
        public const string RemotePinTX = "PinTX";
        public const string HitCounterType = "HitCounterType";
        public const string AutoReportAnalogPins = "AutoReportAnalogPins";
        public const string AutoReportDigitalPins = "AutoReportDigitalPins";
        public const string AutoReportAllDigitalsOnBP = "AutoReportAllDigitalsOnBP";
        public const string AutoReportAllAnalogsOnBP = "AutoReportAllAnalogsOnBP";
        public const string AutoReportFreeMemory = "AutoReportFreeMemory";
        public const string AutoReportFrequency = "AutoReportAnalogPinsFrequency";
        public const string AutoReportFrequencyType = "AutoReportAnalogPinsFrequencyType";
        public const string AutoReportI2CScan = "AutoReportI2CScan";
        public const string IncludeDisabledBreakpoints = "IncludeDisabledBreakpoints";
        /// <summary>
        /// Like EnablePerfStats below, the stored value drops the Enable prefix.
        /// </summary>
        public const string EnableInBreakLiveView = "InBreakLiveView";
        public const string EnablePerfStats = "PerfStats";

        #endregion

        public DebugAttributes() {
        }
    }

    /// <summary>
    /// Like the other classes here, this holds only constants, so members are reached through the
    /// class name and an instance carries nothing.
    /// </summary>
    public class CompilerAttributes {
        public const string ReportDetailedMemoryUsage = "ReportDetailedMemoryUsage";
        public const string ReportDisassembledView = "ReportDisassembledView";
        public const string ReportDisassemblySwitches = "ReportDisassemblySwitches";
        public const string ConfigurationAdditionalPreProcessor = "ConfigurationAdditionalPreProcessor";
        public const string ConfigurationDefineDebugConstant = "ConfigurationDefineDebugConstant";
        public const string ProjectAdditionalCompilerFlags = "ProjectAdditionalCompilerFlags";
        public const string ConfigurationAdditionalCompilerFlags = "ConfigurationAdditionalCompilerFlags";
        public const string CompileAllProjectSourceCode = "CompileAllProjectSourceCode";
        public const string CompileExcludeProjectFolderNames = "CompileExcludeProjectFolderNames";
        public const string ConfigurationSpecificBoard = "ConfigurationSpecificBoard";
        public const string ConfigurationSpecificPort = "ConfigurationSpecificPort";
        public const string ConfigurationOptimizationDisableCore = "ConfigurationOptimizationDisableCore";
        public const string ConfigurationOptimizationDisableLibs = "ConfigurationOptimizationDisableLibs";
        public const string ConfigurationOptimizationDisableProject = "ConfigurationOptimizationDisableProject";
        public const string ConfigurationExtraFlagsCore = "ConfigurationExtraFlagsCore";
        public const string ConfigurationExtraFlagsLibs = "ConfigurationExtraFlagsLibs";
        public const string ConfigurationExtraFlagsProject = "ConfigurationExtraFlagsProject";

        public CompilerAttributes() {
        }
    }

    /// <summary>
    /// Holds a single attribute name, as does PlatformAdditional below.
    /// </summary>
    public class PlatformOverrides {
        public const string CompilerOverrideIncludePaths = "CompilerOverrideIncludePaths";
        public PlatformOverrides() {
        }
    }

    public class PlatformAdditional {
        public const string CompilerAdditionalIncludePaths = "CompilerAdditionalIncludePaths";
        public PlatformAdditional() {
        }
    }
}
