' Declares a COM interface of read-write project settings for debug ports, startup behavior and
' automatic reporting, compiled only when VS2013, VS2012 or VS2010 is defined.
#If VS2013 Or VS2012 Or VS2010 Then

Imports System.Runtime.InteropServices
Imports EnvDTE
Imports EnvDTE80

''' <summary>
''' A dual interface lets COM clients call these properties through either IDispatch late binding or
''' the vtable.
''' </summary>
<CLSCompliant(False)> _
   <InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInProjectPropertiesExtender

    Property MicroUniqueProjectId() As String

    Property MicroDebugRemotePortSpeed() As String

    Property MicroDebugLocalPort() As String

    Property MicroDebugLocalPortSpeed() As String

    Property MicroDebugJumpToSource() As Boolean

    Property MicroDebugStartUpMessage() As String

    Property MicroDebugStartUpDelay() As Int16

    Property MicroDebugStartUpDelayOrDtrEnabled() As Boolean

    Property MicroAutoReportFrequency() As UInteger
    Property MicroAutoReportFrequencyType() As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType

End Interface
#End If
