' Declares a dual COM interface that exposes one project's debug ports and speeds, startup
' behaviour, auto-report frequency and extra compiler flag strings as read/write properties, so
' COM clients can bind early or late.
Imports System.Runtime.InteropServices
Imports Visual.Micro.ProgramConfiguration.Constants

''' <summary>
''' Marked non-CLS-compliant because the interface exposes UInt32.
''' </summary>
<CLSCompliant(False)> _
<InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IAddInProjectPropertiesExtender
    Property MicroUniqueProjectId As String

    Property MicroDebugRemotePortSpeed As String

    Property MicroDebugLocalPort As String
    Property MicroDebugLocalPortSpeed As String

    Property MicroDebugJumpToSource As Boolean
    Property MicroDebugStartUpMessage As String
    Property MicroDebugStartUpDelay As Int16
    Property MicroDebugStartUpDelayOrDtrEnabled As Boolean

    Property MicroAutoReportFrequency As UInt32
    Property MicroAutoReportFrequencyType As DebugConstants.AutoReportFrequencyType

    Property MicroGlobalAdditionalCompilerCPPFlags As String
    Property MicroGlobalAdditionalCompilerCELFFlags As String
    Property MicroGlobalAdditionalCompilerELF2HEXFlags As String

End Interface
