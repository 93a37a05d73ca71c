' Declares a COM-visible contract of read/write project settings: debug port and speed strings,
' startup message and delay, auto-report frequency, and extra compiler flag strings.
Imports System.Runtime.InteropServices

''' <summary>
''' InterfaceIsDual lets COM clients reach these properties through IDispatch late binding as well
''' as the early-bound vtable.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<CLSCompliant(False)>
Public Interface IAddInProjectPropertiesExtender
	Property MicroUniqueProjectId As String
	Property MicroDebugRemotePortSpeed As String
	Property MicroDebugLocalPort As String
	Property MicroDebugLocalPortSpeed As String
	Property MicroDebugJumpToSource As Boolean
	Property MicroDebugStartUpMessage As String
	Property MicroDebugStartUpDelay As Short
	Property MicroDebugStartUpDelayOrDtrEnabled As Boolean
	''' <summary>
	''' UInteger is not CLS-compliant, so the interface is marked CLSCompliant(False).
	''' </summary>
	Property MicroAutoReportFrequency As UInteger
	Property MicroAutoReportFrequencyType As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType

	Property MicroGlobalAdditionalCompilerCPPFlags As String
	Property MicroGlobalAdditionalCompilerCELFFlags As String
	Property MicroGlobalAdditionalCompilerELF2HEXFlags As String
End Interface
