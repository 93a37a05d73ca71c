''' <summary>
''' Marked non-CLS-compliant because MicroAutoReportFrequency is UInt32.
''' </summary>
<System.CLSCompliant(False)>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInProjectPropertiesExtender
    Inherits IAddInProjectBasePropertiesExtender

    ''' <summary>
    ''' The interface is dual, so early-bound COM clients call members by vtable slot. Keep the
    ''' existing order and add new members only at the end.
    ''' </summary>
    Property MicroDebugRemotePortSpeed As String
    Property MicroDebugLocalPort As String
    Property MicroDebugLocalPortSpeed As String
    Property MicroDebugJumpToSource As Boolean
    Property MicroDebugStartUpMessage As String
    Property MicroDebugStartUpDelay As Int16
    Property MicroDebugStartUpDelayOrDtrEnabled As Boolean
    Property MicroAutoReportFrequency As UInt32
    Property MicroAutoReportFrequencyType As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType

    Property MicroGlobalAdditionalCompilerCPPFlags As String

    Property MicroGlobalAdditionalCompilerCELFFlags As String

    Property MicroGlobalAdditionalCompilerELF2HEXFlags As String

    Property MicroConfigirationDisableOptimizationCore As Boolean

    Property MicroConfigirationDisableOptimizationLibs As Boolean

    Property MicroConfigirationDisableOptimizationProject As Boolean

    Property MicroConfigirationExtraFlagsCore As String

    Property MicroConfigirationExtraFlagsLibs As String

    Property MicroConfigirationExtraFlagsProject As String

End Interface
