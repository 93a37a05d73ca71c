' Declares read-write string, Boolean and numeric properties that implementing classes expose to
' COM callers.
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports Visual.Micro.Debugger.Data.Extensions
Imports Visual.Micro.ProgramConfiguration.Constants.DebugConstants
''' <summary>
''' Dual binding lets COM callers reach members by name through IDispatch or directly through the
''' vtable, and CLSCompliant(False) fits the UInteger property below.
''' </summary>
<CLSCompliant(False), InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInProjectPropertiesExtender

    Property MicroUniqueProjectId As String

    Property MicroDebugRemotePortSpeed As String

    Property MicroDebugLocalPort As String

    Property MicroDebugLocalPortSpeed As String

    Property MicroDebugJumpToSource As Boolean

    Property MicroDebugStartUpMessage As String

    ''' <summary>
    ''' Int16 limits the value to -32768 through 32767.
    ''' </summary>
    Property MicroDebugStartUpDelay As Int16

    Property MicroDebugStartUpDelayOrDtrEnabled As Boolean

    Property MicroAutoReportFrequency As UInteger

    Property MicroAutoReportFrequencyType As AutoReportFrequencyType

    Property MicroGlobalAdditionalCompilerCPPFlags As String

    Property MicroGlobalAdditionalCompilerCELFFlags As String

    Property MicroGlobalAdditionalCompilerELF2HEXFlags As String

End Interface
