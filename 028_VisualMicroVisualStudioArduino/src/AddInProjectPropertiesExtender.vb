' Exposes an Arduino project's upload port, debugger, auto-report, recompile and compiler-flag
' settings as typed properties of IAddInProjectPropertiesExtender, so a property grid can show and
' edit them. Each property turns its typed value into a stored string and back. Debug and compile
' settings go through ps, which returns vmProgramSettings. Project-wide settings go through
' m_VmApp, keyed by m_Project. Across the file an empty string means "not set", and booleans are
' stored as "1" and "0" or as "" for the default. No state is held between calls, so properties
' can be read or written in any order, apart from the two serial speeds, whose setters read and
' adjust each other.
#Region "Imports"

Imports Microsoft.VisualStudio.Shell

#End Region

#Region "PropertiesExtender"
''' <summary>
''' CLSCompliant(False) is needed because MicroAutoReportFrequency exposes a UInteger, which is not
''' a CLS type. ClassInterfaceType.None means COM clients reach the object only through its
''' implemented interfaces, not through a generated class interface.
''' </summary>
<System.CLSCompliant(False)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class AddInProjectPropertiesExtender : Inherits AddInProjectPropertiesExtenderBase : Implements IAddInProjectPropertiesExtender
    Private Const PropertyNameBoardDescription As String = "arduino.board.desc"

#Region "Micro General"


    ''' <summary>
    ''' The port is stored by m_VmApp against m_Project rather than in ps, so it sits outside the
    ''' debug settings held by vmProgramSettings.
    ''' </summary>
    Public Property MicroUploadPort() As String Implements IAddInProjectPropertiesExtender.MicroUploadPort
        Get
            Return m_VmApp.GetProjectPort(m_Project)
        End Get
        Set(value As String)
            m_VmApp.SetProjectPort(value, m_Project)
        End Set
    End Property

    ''' <summary>
    ''' Maps the UI choice "None" to an empty stored DebugMode and keeps a separate DebugEnabled
    ''' flag that always matches it.
    ''' </summary>
    Public Property MicroDebugEnabled() As String Implements IAddInProjectPropertiesExtender.MicroDebugEnabled
        Get
            Dim ret As String = ps.GetDebugProperty("DebugMode")
            ' An unset mode is shown as "None" so the grid never shows a blank choice.
            If ret = "" Then ret = "None"
            Return ret
        End Get
        Set(value As String)
            ' "None" is stored as empty, so the stored DebugMode is never the literal text "None"
            ' when written through this property.
            If value = "None" Then value = ""
            ps.SetDebugProperty("DebugMode", value)
            ' DebugEnabled is derived from the mode rather than set on its own. Setting "None"
            ' stores DebugMode "" and DebugEnabled "0". Any other mode stores that text and
            ' DebugEnabled "1".
            Dim v As String = "0"
            If value <> "" Then v = "1"
            ps.SetDebugProperty("DebugEnabled", v)
        End Set
    End Property

    Public Property MicroDebugIncludeDisabledBreakpoints() As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugIncludeDisabledBreakpoints
        Get
            ' Only the exact text "1" reads as True. An unset value, "0" or "true" all read as
            ' False.
            If ps.GetDebugProperty("IncludeDisabledBreakpoints") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            ' Stores "1" or "0" rather than leaving the value empty, so after the first write the
            ' setting is always explicit.
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("IncludeDisabledBreakpoints", v)
        End Set
    End Property

    Public Property MicroDebugValidationSkip() As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugValidationSkip
        Get
            ' Same "1"/"0" convention as the other debug flags: only the exact text "1" reads as
            ' True, so an unset value means False.
            If ps.GetDebugProperty("ValidationSkip") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("ValidationSkip", v)
        End Set
    End Property

    <System.ComponentModel.TypeConverter(GetType(LocalSerialPortsConverter))> _
    <System.ComponentModel.Category("Micro Debug")> _
    <System.ComponentModel.Description("The serial port the local computer uses to debug")> _
    <System.ComponentModel.DisplayName("Local Port")> _
    Public Property MicroDebugLocalPort() As String Implements IAddInProjectPropertiesExtender.MicroDebugLocalPort
        Get
            ' Returns the stored text as is, which is empty when no local port has been chosen.
            Return ps.GetDebugProperty("LocalPort")
        End Get
        Set(value As String)
            ps.SetDebugProperty("LocalPort", value)
        End Set
    End Property
    Private Function UserEntryIsValidatePort(sPort As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The TypeConverter supplies the grid's editing behaviour, while the stored value stays plain
    ''' text. The description states that a blank value falls back to 115200 baud.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(MicroSerialPortSpeeds))> _
    <System.ComponentModel.Category("Micro Debug")> _
    <System.ComponentModel.Description("The serial port speed that the local computer uses to debug. This value can be any valid baud rate. Leave blank for default 115200 baud")> _
    <System.ComponentModel.DisplayName("Local Speed")> _
    Public Property MicroDebugLocalPortSpeed() As String Implements IAddInProjectPropertiesExtender.MicroDebugLocalPortSpeed
        Get
            Return ps.GetDebugProperty("LocalPortSpeed")
        End Get
        Set(value As String)
            ' The local speed is stored first, so the checks below compare the new local value
            ' against the current remote value.
            ps.SetDebugProperty("LocalPortSpeed", value)
            ' When no remote speed exists yet, it takes the new local value, so the mismatch
            ' prompt below does not fire. For example, local "57600" with remote "" stores both as
            ' "57600".
            If ps.GetDebugProperty("RemotePortSpeed") = "" Then
                ps.SetDebugProperty("RemotePortSpeed", value)
            End If
            ' If the remote speed was already set to something else, a modal Yes/No box asks
            ' whether to match it. With local "57600" and remote "115200", Yes sets remote to
            ' "57600" and No leaves the two speeds different.
            If ps.GetDebugProperty("LocalPortSpeed") <> ps.GetDebugProperty("RemotePortSpeed") Then
                If MsgBox("If the arduino and this computer are directly connected then both must use the same communication speed" &
                                      Environment.NewLine & Environment.NewLine & "Would you like to set the remote port speed to this new value?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ps.SetDebugProperty("RemotePortSpeed", value)
                End If
            End If
        End Set
    End Property


    Public Property MicroDebugRemotePort() As String Implements IAddInProjectPropertiesExtender.MicroDebugRemotePort
        Get
            Return ps.GetDebugProperty("RemotePort")
        End Get
        Set(value As String)
            ps.SetDebugProperty("RemotePort", value)
        End Set
    End Property

    <System.ComponentModel.TypeConverter(GetType(MicroSerialPortSpeeds))> _
    <System.ComponentModel.Category("Micro Debug")> _
    <System.ComponentModel.Description("The serial port speed that the remote device uses to debug. This value can be any valid baud rate. Leave blank for default 115200 baud")> _
    <System.ComponentModel.DisplayName("Remote Speed")> _
    Public Property MicroDebugRemotePortSpeed() As String Implements IAddInProjectPropertiesExtender.MicroDebugRemotePortSpeed
        Get
            Return ps.GetDebugProperty("RemotePortSpeed")
        End Get
        Set(Value As String)
            ' Mirrors the local speed setter with the roles swapped. The new remote speed is
            ' stored first, an empty local speed is filled from it, and the user is asked only
            ' when both are set and differ.
            ps.SetDebugProperty("RemotePortSpeed", Value)
            If ps.GetDebugProperty("LocalPortSpeed") = "" Then
                ps.SetDebugProperty("LocalPortSpeed", Value)
            End If

            ' The comparison reads both values back from ps, so it sees the copy just made. A
            ' local speed filled in the step above therefore never triggers the prompt.
            If ps.GetDebugProperty("LocalPortSpeed") <> ps.GetDebugProperty("RemotePortSpeed") Then
                If MsgBox("If the arduino and this computer are directly connected then both must use the same communication speed" &
                                      Environment.NewLine & Environment.NewLine & "Would you like to set the local port speed to this new value?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ps.SetDebugProperty("LocalPortSpeed", Value)
                End If
            End If
        End Set
    End Property


    Public Property MicroDebugRemotePinRX() As String Implements IAddInProjectPropertiesExtender.MicroDebugRemotePinRX
        Get
            ' Pin numbers are kept as free text. Nothing here checks that they parse as numbers.
            Return ps.GetDebugProperty("PinRX")
        End Get
        Set(value As String)
            ps.SetDebugProperty("PinRX", value)
        End Set
    End Property

    Public Property MicroDebugRemotePinTX() As String Implements IAddInProjectPropertiesExtender.MicroDebugRemotePinTX
        Get
            Return ps.GetDebugProperty("PinTX")
        End Get
        Set(value As String)
            ps.SetDebugProperty("PinTX", value)
        End Set
    End Property

    Public Property MicroDebugRemoteTransport() As String Implements IAddInProjectPropertiesExtender.MicroDebugRemoteTransport
        Get
            ' The transport is kept under the key "RemotePortTransport", a different key from the
            ' property name.
            Return ps.GetDebugProperty("RemotePortTransport")
        End Get
        Set(value As String)
            ps.SetDebugProperty("RemotePortTransport", value)
        End Set
    End Property


    <System.ComponentModel.Category("Micro Debug")> _
    <System.ComponentModel.Description("Enable jump to source code line when breaking is enabled")> _
    <System.ComponentModel.DisplayName("Jump To Source")> _
    Public Property MicroDebugJumpToSource() As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugJumpToSource
        Get
            ' Reads True only for the stored "1", so the default for an unset value is False.
            If ps.GetDebugProperty("JumpToSource") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("JumpToSource", v)
        End Set
    End Property

    Public Property MicroDebugStartupPause() As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugStartupPause
        Get
            ' The key is "StartUpPause", with that exact spelling and case. Renaming it would
            ' orphan settings already stored.
            If ps.GetDebugProperty("StartUpPause") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("StartUpPause", v)
        End Set
    End Property

    <System.ComponentModel.Category("Micro Debug")> _
    <System.ComponentModel.Description("An optional startup message to transmit from micro-controller to local computer")> _
    <System.ComponentModel.DisplayName("Startup Message")> _
    Public Property MicroDebugStartUpMessage() As String Implements IAddInProjectPropertiesExtender.MicroDebugStartUpMessage
        Get
            ' The message is stored exactly as typed, and an empty string means no startup
            ' message.
            Return ps.GetDebugProperty("StartUpMessage")
        End Get
        Set(value As String)
            ps.SetDebugProperty("StartUpMessage", value)
        End Set
    End Property

    ''' <summary>
    ''' Turns stored text into a short. An empty string is replaced by ValueIfEmpty's text before
    ''' parsing. If parsing fails, TryParse leaves v at 0. For example, "abc" gives 0, "40000" gives
    ''' 0 because it overflows Int16, and "" with ValueIfEmpty 5 gives 5.
    ''' </summary>
    Private Function GetInt16(ByVal s As String, Optional ValueIfEmpty As Int16 = 0) As Int16
        If s = "" Then s = ValueIfEmpty.ToString()
        Dim v As Int16 = 0
        Int16.TryParse(s, v)
        Return v
    End Function

    ''' <summary>
    ''' An empty string returns valueIfEmpty, which lets a flag default to True when unset. Only "1"
    ''' counts as True, so "0", "yes" or "True" all return False.
    ''' </summary>
    Private Function GetBool(ByVal s As String, Optional valueIfEmpty As Boolean = False) As Boolean
        If s = "" Then Return valueIfEmpty
        If s = "1" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The inverse of GetBool for stored values. It always writes an explicit "1" or "0", never the
    ''' empty "unset" value.
    ''' </summary>
    Private Function BoolToOneOrZeroString(b As Boolean) As String
        If b Then Return "1"
        Return "0"
    End Function

    <System.ComponentModel.Category("Micro Debug")> _
    <System.ComponentModel.Description("Enable/disable optional delay when the micro-controller starts to give the debugger time to open. Set to '0' for default. When enabled and debugging using main serial Dtr is automatically forced ON, when using any other serial port or transport the delay (ms) is enforced")> _
    <System.ComponentModel.DisplayName("Startup Delay or Dtr")> _
    Public Property MicroDebugStartUpDelayOrDtrEnabled() As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugStartUpDelayOrDtrEnabled
        Get
            ' Unlike most debug flags, this one defaults to True when nothing is stored.
            ' GetBool("", True) returns True, and only an explicit "0" or other non-"1" text turns
            ' it off.
            Return GetBool(ps.GetDebugProperty("StartUpDelayOrDtrEnabled"), True)
        End Get
        Set(value As Boolean)
            ps.SetDebugProperty("StartUpDelayOrDtrEnabled", BoolToOneOrZeroString(value))
        End Set
    End Property

    <System.ComponentModel.Category("Micro Debug")> _
    <System.ComponentModel.Description("An optional delay when the micro-controller starts to give the debugger time to open. If you are using the main serial port and dtr is enabled then this delay can be disabled. Default is 4 seconds unless using the main serial. 0 uses default.")> _
    <System.ComponentModel.DisplayName("Startup Delay (ms)")> _
    Public Property MicroDebugStartUpDelay() As Short Implements IAddInProjectPropertiesExtender.MicroDebugStartUpDelay
        Get
            ' An unset or non-numeric value reads as 0. By the property's own description, 0 means
            ' the default delay is used.
            Return GetInt16(ps.GetDebugProperty("StartUpDelay"), 0)
        End Get
        Set(value As Short)
            ' Stored as decimal text, for example 4000 becomes "4000", so GetInt16 can parse it
            ' back. Values are limited to the Short range by the property type.
            ps.SetDebugProperty("StartUpDelay", value.ToString())
        End Set
    End Property

    Public Property MicroDebugHitCounterType() As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType Implements IAddInProjectPropertiesExtender.MicroDebugHitCounterType
        Get
            ' An empty stored value means the project has no override, so the getter falls back to
            ' the application-wide AppSettings.MicroDebugHitCounterType.
            Dim v As String = ps.GetDebugProperty("HitCounterType")
            If v <> "" Then
                ' The stored text is parsed with Convert.ToInt16, which throws on non-numeric
                ' text, and the number is converted implicitly to the enum. The setter below
                ' stores the enum's numeric value, so round trips stay numeric.
                Return Convert.ToInt16(v)
            End If
            Return AppSettings.MicroDebugHitCounterType
        End Get
        Set(value As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType)
            ' Stores the enum as its Int16 number, converted implicitly to the string that
            ' SetDebugProperty takes.
            ps.SetDebugProperty("HitCounterType", Convert.ToInt16(value))
        End Set
    End Property


    Public Property MicroDebugBandWidthThrottleEnabled() As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugBandWidthThrottleEnabled
        Get
            Dim v As String = ps.GetDebugProperty("BandWidthThrottleEnabled")
            ' An unset value is treated as "1", so throttling is on by default until a "0" is
            ' stored.
            If v = "" Then v = "1"
            ' IIf evaluates both branches and returns Object, which is converted implicitly to
            ' Boolean here.
            Return IIf(v = "1", True, False)
        End Get
        Set(value As Boolean)
            ' Writes an explicit "1" or "0", so after any write the default in the getter no
            ' longer applies.
            ps.SetDebugProperty("BandWidthThrottleEnabled", IIf(value, "1", "0"))
        End Set
    End Property

    Public Property MicroDebugBandWidthThrottle() As Integer Implements IAddInProjectPropertiesExtender.MicroDebugBandWidthThrottle
        Get
            Dim v As String = ps.GetDebugProperty("BandWidthThrottle")
            ' Unset reads as 0.
            If v = "" Then v = "0"
            ' The text is parsed as Int16 although the property is Integer, so stored values must
            ' fit in -32768..32767 to read back.
            Return Convert.ToInt16(v)
        End Get
        Set(value As Integer)
            ' Convert.ToInt16 throws OverflowException for values outside the Int16 range. In that
            ' case nothing is stored and the previous value stays.
            ps.SetDebugProperty("BandWidthThrottle", Convert.ToInt16(value))
        End Set
    End Property

    <System.ComponentModel.Category("Micro Debug Reporting")> _
    <System.ComponentModel.Description("Set the frequency of automated reports. The default is every 150 millis)")> _
    <System.ComponentModel.DisplayName("Report Frequency")> _
    Public Property MicroAutoReportFrequency() As UInteger Implements IAddInProjectPropertiesExtender.MicroAutoReportFrequency
        Get
            ' The key names analog pins, yet this is the general report frequency shown as "Report
            ' Frequency".
            Dim v As String = ps.GetDebugProperty("AutoReportAnalogPinsFrequency")
            ' Unset reads as 0.
            If v = "" Then v = "0"
            ' Parsed as Int32 and converted implicitly to UInteger. A negative stored text would
            ' fail that conversion.
            Return Convert.ToInt32(v)
        End Get
        Set(value As UInteger)
            Dim v As String = value.ToString()
            ' Zero is stored as an empty string, not "0", so 0 means "use the default". Setting
            ' 150 stores "150". Setting 0 stores "", which the getter reads back as 0.
            If value = 0 Then v = ""
            ps.SetDebugProperty("AutoReportAnalogPinsFrequency", v)
        End Set
    End Property

    <System.ComponentModel.Category("Micro Debug Reporting")> _
    <System.ComponentModel.Description("Set the unit type for the frequency of automated reports, default is every 150 millis). 'NoFilter' can only be used if your loop() is self regulating or contains delays")> _
    <System.ComponentModel.DisplayName("Report Frequency Type")> _
    Public Property MicroAutoReportFrequencyType() As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType Implements IAddInProjectPropertiesExtender.MicroAutoReportFrequencyType
        Get
            Dim v As String = ps.GetDebugProperty("AutoReportAnalogPinsFrequencyType")
            ' Unset reads as 0, so the enum member with value 0 is the default frequency type.
            If v = "" Then v = "0"
            Return Convert.ToInt16(v)
        End Get
        Set(value As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType)
            ' Stored as the enum's Int16 number in text form, matching the Convert.ToInt16 parse
            ' in the getter.
            ps.SetDebugProperty("AutoReportAnalogPinsFrequencyType", Convert.ToInt16(value).ToString())
        End Set
    End Property

    Public Property MicroAutoReportAnalogPins() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoReportAnalogPins
        Get
            'one or zero
            If ps.GetDebugProperty("AutoReportAnalogPins") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("AutoReportAnalogPins", v)
        End Set
    End Property

    Public Property MicroAutoReportFreeMemory() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoReportFreeMemory
        Get
            ' Same "1"/"0" convention as the other auto-report flags. Unset reads as False.
            If ps.GetDebugProperty("AutoReportFreeMemory") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("AutoReportFreeMemory", v)
        End Set
    End Property

    Public Property MicroAutoReportDigitalPins() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoReportDigitalPins
        Get
            ' Only the exact text "1" enables digital pin reporting.
            If ps.GetDebugProperty("AutoReportDigitalPins") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("AutoReportDigitalPins", v)
        End Set
    End Property

    Public Property MicroAutoReportI2CScan() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoReportI2CScan
        Get
            ' Only the exact text "1" enables the I2C scan report.
            If ps.GetDebugProperty("AutoReportI2CScan") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetDebugProperty("AutoReportI2CScan", v)
        End Set
    End Property

    Public Property MicroAutoReportDetailedMemoryUsage() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoReportDetailedMemoryUsage
        Get
            ' Unlike the reporting flags above, this and the two properties after it go through
            ' the compile settings of ps (GetCompileProperty/SetCompileProperty), not the debug
            ' settings.
            If ps.GetCompileProperty("ReportDetailedMemoryUsage") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetCompileProperty("ReportDetailedMemoryUsage", v)
        End Set
    End Property

    Public Property MicroAutoReportDisassembledView() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoReportDisassembledView
        Get
            ' Unset or any text other than "1" reads as False.
            If ps.GetCompileProperty("ReportDisassembledView") = "1" Then Return True
            Return False
        End Get
        Set(value As Boolean)
            Dim v As String = "0"
            If value Then v = "1"
            ps.SetCompileProperty("ReportDisassembledView", v)
        End Set
    End Property

    Public Property MicroAutoReportDisassemblySwitches() As String Implements IAddInProjectPropertiesExtender.MicroAutoReportDisassemblySwitches
        Get
            ' The disassembly switches are free text stored as compile settings, with no parsing
            ' or validation here.
            Return ps.GetCompileProperty("ReportDisassemblySwitches")
        End Get
        Set(value As String)
            ps.SetCompileProperty("ReportDisassemblySwitches", value)
        End Set
    End Property

    Public Property MicroGlobalReCompileLibsOnSourceMacroChange() As Boolean Implements IAddInProjectPropertiesExtender.MicroGlobalReCompileLibsOnSourceMacroChange
        Get
            ' Default-off convention: only "1" reads as True, and the setter stores "" for False.
            ' An unset project therefore reads False.
            Return IIf(m_VmApp.GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", m_Project) = "1", True, False)
        End Get
        Set(value As Boolean)
            Dim v As String = IIf(value, "1", "")
            m_VmApp.SetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", m_Project, v)
        End Set
    End Property

    Public Property MicroGlobalReCompileLibsOnProjectMacroChange() As Boolean Implements IAddInProjectPropertiesExtender.MicroGlobalReCompileLibsOnProjectMacroChange
        Get
            ' Default-on convention: only "0" reads as False, so an unset or empty value reads
            ' True. This is the opposite of the source-macro property above.
            Return IIf(m_VmApp.GetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", m_Project) = "0", False, True)
        End Get
        Set(value As Boolean)
            ' True stores "" rather than "1", so the stored value stays empty for the default
            ' state.
            Dim v As String = IIf(value = False, "0", "")
            m_VmApp.SetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", m_Project, v) 'true is default, store false as '0'
        End Set
    End Property

    Public Property MicroGlobalReCompileIfSourceIsNewer() As Boolean Implements IAddInProjectPropertiesExtender.MicroGlobalReCompileIfSourceIsNewer
        Get
            ' Default-on convention again: any stored text other than "0", including empty, reads
            ' True.
            Return IIf(m_VmApp.GetProjectStringProperty("VM_ReCompileIfSourceIsNewer", m_Project) = "0", False, True)
        End Get
        Set(value As Boolean)
            Dim v As String = IIf(value = False, "0", "")
            m_VmApp.SetProjectStringProperty("VM_ReCompileIfSourceIsNewer", m_Project, v) 'true is default, store false as '0'
        End Set
    End Property

    Public Property MicroGlobalReCompileCoreOnProjectMacroChange() As Boolean Implements IAddInProjectPropertiesExtender.MicroGlobalReCompileCoreOnProjectMacroChange
        Get
            ' Default-off convention, as in MicroGlobalReCompileLibsOnSourceMacroChange: True
            ' stores "1" and False clears the value to "".
            Return IIf(m_VmApp.GetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", m_Project) = "1", True, False)
        End Get
        Set(value As Boolean)
            Dim v As String = IIf(value, "1", "")
            m_VmApp.SetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", m_Project, v)
        End Set
    End Property

    Public Property MicroGlobalReCompileLibsOnMcuMacroChange() As Boolean Implements IAddInProjectPropertiesExtender.MicroGlobalReCompileLibsOnMcuMacroChange
        Get
            ' Default-on convention: only a stored "0" turns this off.
            Return IIf(m_VmApp.GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", m_Project) = "0", False, True)
        End Get
        Set(value As Boolean)
            ' IIf(value, "", "0") gives the same mapping as the IIf(value = False, "0", "") form
            ' used above: True stores "" and False stores "0".
            Dim v As String = IIf(value, "", "0")
            m_VmApp.SetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", m_Project, v) 'true is default, store false as '0'
        End Set
    End Property

    Public Property MicroGlobalReCompileCoreOnMcuMacroChange() As Boolean Implements IAddInProjectPropertiesExtender.MicroGlobalReCompileCoreOnMcuMacroChange
        Get
            ' Default-on convention: an unset value reads as True.
            Return IIf(m_VmApp.GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", m_Project) = "0", False, True)
        End Get
        Set(value As Boolean)
            Dim v As String = IIf(value, "", "0")
            m_VmApp.SetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", m_Project, v) 'true is default, store false as '0'
        End Set
    End Property

    ''' <summary>
    ''' The single access point to vmProgramSettings for every debug and compile setting in this
    ''' class. Each call re-reads vmProgramSettings rather than caching it.
    ''' </summary>
    Private ReadOnly Property ps() As Global.Visual.Micro.ProgramConfiguration.ProgramSettings
        Get
            Return vmProgramSettings
        End Get
    End Property

    Public Property MicroAutoDiscoverIncludes() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoDiscoverIncludes
        Get
            ' Delegated entirely to m_VmApp for this project.
            Return m_VmApp.GetProjectAutoDiscoverIncludes(m_Project)
        End Get
        Set(value As Boolean)
            m_VmApp.SetProjectAutoDiscoverIncludes(value, m_Project)
        End Set
    End Property

    Public Property MicroAutoDiscoverIncludesShallow() As Boolean Implements IAddInProjectPropertiesExtender.MicroAutoDiscoverIncludesShallow
        Get
            ' Delegated to m_VmApp alongside MicroAutoDiscoverIncludes, as a separately stored
            ' flag.
            Return m_VmApp.GetProjectAutoDiscoverIncludesShallow(m_Project)
        End Get
        Set(value As Boolean)
            m_VmApp.SetProjectAutoDiscoverIncludesShallow(value, m_Project)
        End Set
    End Property

    Public Property MicroGlobalAutoGenPrototypes() As Boolean Implements IAddInProjectPropertiesExtender.MicroGlobalAutoGenPrototypes
        Get
            ' Default-on convention: prototypes are generated unless the stored value is exactly
            ' "0".
            Return IIf(m_VmApp.GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", m_Project) = "0", False, True)
        End Get
        Set(value As Boolean)
            ' Only False is stored explicitly, as "0". True clears the value to "", so projects
            ' left at the default store nothing.
            Dim v As String = "" 'true is default, store false as '0'
            If value = False Then
                v = "0"
            End If
            m_VmApp.SetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", m_Project, v)
        End Set
    End Property

    Public Property MicroGlobalPreProcs() As String Implements IAddInProjectPropertiesExtender.MicroGlobalPreProcs
        Get
            ' Kept as raw text in the project-wide store. Unlike the compiler-flag setters below,
            ' writing it does not set ProjectIntelliRefreshRequired.
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_PREPROC", m_Project)
        End Get
        Set(value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_PREPROC", m_Project, value)
        End Set
    End Property



#End Region

#Region "Micro Compiler"

    Public Property MicroGlobalAdditionalCompilerFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerFlags
        Get
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' The flags are stored first, then ProjectIntelliRefreshRequired is raised so the rest
            ' of the add-in knows the project's IntelliSense data must be rebuilt after the flag
            ' change.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    <System.ComponentModel.Category("Micro General (Project Global)")> _
    <System.ComponentModel.Description("Extra compiler cpp flags")> _
    <System.ComponentModel.DisplayName("Extra cpp flags")>
    Public Property MicroGlobalAdditionalCompilerCPPFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerCPPFlags
        Get
            ' Project-wide C++ flags, read as raw text from the m_VmApp store for m_Project.
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' Stores the text, then marks the project for an IntelliSense refresh, the same order
            ' as the other compiler-flag setters.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Public Property MicroGlobalAdditionalCompilerCFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerCFlags
        Get
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' Stores the C flags, then marks the project for an IntelliSense refresh.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    <System.ComponentModel.Category("Micro General (Project Global)")> _
    <System.ComponentModel.Description("Extra compiler flags")> _
    <System.ComponentModel.DisplayName("Extra c.elf flags")>
    Public Property MicroGlobalAdditionalCompilerCELFFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerCELFFlags
        Get
            ' Flags for the ELF step, kept under their own key separate from the plain C flags.
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' Stores the ELF flags, then marks the project for an IntelliSense refresh.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Public Property MicroGlobalAdditionalCompilerSFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerSFlags
        Get
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' Assembler flag text is stored like the other flags and also marks the project for an
            ' IntelliSense refresh.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Public Property MicroGlobalAdditionalCompilerARFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerARFlags
        Get
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' Stores the AR flags, then marks the project for an IntelliSense refresh.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Public Property MicroGlobalAdditionalCompilerEEPFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerEEPFlags
        Get
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' Stores the EEP flags, then marks the project for an IntelliSense refresh.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    <System.ComponentModel.Category("Micro General (Project Global)")> _
    <System.ComponentModel.Description("Extra elf2hex compiler flags")> _
    <System.ComponentModel.DisplayName("Extra elf2hex flags")>
    Public Property MicroGlobalAdditionalCompilerELF2HEXFlags() As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerELF2HEXFlags
        Get
            Return m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", m_Project)
        End Get
        Set(value As String)
            ' Stores the elf2hex flags, then marks the project for an IntelliSense refresh, the
            ' last of the project-wide flag setters that do so.
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", m_Project, value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

#Region "Moved to configuration settings"

    Public Property MicroConfigurationAdditionalPreProcessor() As String Implements IAddInProjectPropertiesExtender.MicroConfigurationAdditionalPreProcessor
        Get
            ' From here on, values come from the compile settings of ps rather than the
            ' project-wide m_VmApp store.
            Return ps.GetCompileProperty("ConfigurationAdditionalPreProcessor")
        End Get
        Set(Value As String)
            ' Unlike MicroConfigurationAdditionalCompilerFlags below, this setter does not raise
            ' ProjectIntelliRefreshRequired.
            ps.SetCompileProperty("ConfigurationAdditionalPreProcessor", Value)
        End Set
    End Property

    Public Property MicroConfigurationAdditionalCompilerFlags() As String Implements IAddInProjectPropertiesExtender.MicroConfigurationAdditionalCompilerFlags
        Get
            Return ps.GetCompileProperty("ConfigurationAdditionalCompilerFlags")
        End Get
        Set(Value As String)
            ' The only setter among the ps compile settings here that also raises
            ' ProjectIntelliRefreshRequired. The Extra Flags setters that follow store their text
            ' only.
            ps.SetCompileProperty("ConfigurationAdditionalCompilerFlags", Value)
            AddInApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property


    <System.ComponentModel.Category("Micro General (Current Configuration)")> _
    <System.ComponentModel.Description("Extra flags used when platform core code is built")> _
    <System.ComponentModel.DisplayName("Configuration Extra Flags Core")>
    Public Property MicroConfigirationExtraFlagsCore() As String Implements IAddInProjectPropertiesExtender.MicroConfigirationExtraFlagsCore
        Get
            ' Property names spell "Configiration" while the storage keys spell "Configuration".
            ' Renaming either side changes the interface or the stored key.
            Return ps.GetCompileProperty("ConfigurationExtraFlagsCore")
        End Get
        Set(value As String)
            ps.SetCompileProperty("ConfigurationExtraFlagsCore", value)
        End Set
    End Property

    <System.ComponentModel.Category("Micro General (Current Configuration)")> _
    <System.ComponentModel.Description("Extra flags used when library code is built")> _
    <System.ComponentModel.DisplayName("Configuration Extra Flags Libraries")>
    Public Property MicroConfigirationExtraFlagsLibs() As String Implements IAddInProjectPropertiesExtender.MicroConfigirationExtraFlagsLibs
        Get
            ' Extra library flags, stored as raw text under "ConfigurationExtraFlagsLibs".
            Return ps.GetCompileProperty("ConfigurationExtraFlagsLibs")
        End Get
        Set(value As String)
            ps.SetCompileProperty("ConfigurationExtraFlagsLibs", value)
        End Set
    End Property

    <System.ComponentModel.Category("Micro General (Current Configuration)")> _
    <System.ComponentModel.Description("Extra flags used when project code is built")> _
    <System.ComponentModel.DisplayName("Configuration Extra Flags Project")>
    Public Property MicroConfigirationExtraFlagsProject() As String Implements IAddInProjectPropertiesExtender.MicroConfigirationExtraFlagsProject
        Get
            ' Extra project flags, stored as raw text under "ConfigurationExtraFlagsProject".
            Return ps.GetCompileProperty("ConfigurationExtraFlagsProject")
        End Get
        Set(value As String)
            ps.SetCompileProperty("ConfigurationExtraFlagsProject", value)
        End Set
    End Property

    <System.ComponentModel.Category("Micro General (Current Configuration)")> _
    <System.ComponentModel.Description("Disable optimization when building core. Automatically adds the -O0 flag.")> _
    <System.ComponentModel.DisplayName("Disable Optimization Core")>
    Public Property MicroConfigirationDisableOptimizationCore() As Boolean Implements IAddInProjectPropertiesExtender.MicroConfigirationDisableOptimizationCore
        Get
            ' Uses ps's boolean accessors, so the text encoding of the flag is left to
            ' GetCompilePropertyBoolean and SetCompilePropertyBoolean rather than the "1"/"0"
            ' handling used elsewhere in this class.
            Return ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableCore")
        End Get
        Set(value As Boolean)
            ps.SetCompilePropertyBoolean("ConfigurationOptimizationDisableCore", value)
        End Set
    End Property
    <System.ComponentModel.Category("Micro General (Current Configuration)")> _
    <System.ComponentModel.Description("Disable optimization when building libraries. Automatically adds the -O0 flag.")> _
    <System.ComponentModel.DisplayName("Disable Optimization Libraries")>
    Public Property MicroConfigirationDisableOptimizationLibs() As Boolean Implements IAddInProjectPropertiesExtender.MicroConfigirationDisableOptimizationLibs
        Get
            ' Boolean accessor for the library optimization flag, same handling as the core flag.
            Return ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableLibs")
        End Get
        Set(value As Boolean)
            ps.SetCompilePropertyBoolean("ConfigurationOptimizationDisableLibs", value)
        End Set
    End Property
    <System.ComponentModel.Category("Micro General (Current Configuration)")> _
    <System.ComponentModel.Description("Disable optimization when building project code. Automatically adds the -O0 flag.")> _
    <System.ComponentModel.DisplayName("Disable Optimization Project")>
    Public Property MicroConfigirationDisableOptimizationProject() As Boolean Implements IAddInProjectPropertiesExtender.MicroConfigirationDisableOptimizationProject
        Get
            ' Boolean accessor for the project optimization flag, same handling as the core flag.
            Return ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableProject")
        End Get
        Set(value As Boolean)
            ps.SetCompilePropertyBoolean("ConfigurationOptimizationDisableProject", value)
        End Set
    End Property

    Public Property MicroConfigurationDefineDebugConstant() As Integer Implements IAddInProjectPropertiesExtender.MicroConfigurationDefineDebugConstant
        Get
            Dim v As Integer
            ' TryParse leaves v at 0 when the stored text is empty or not an integer, so an unset
            ' value reads as 0. For example, "2" reads 2 and "x" reads 0.
            Integer.TryParse(ps.GetCompileProperty("ConfigurationDefineDebugConstant"), v)
            Return v
        End Get
        Set(value As Integer)
            ' Stored as decimal text, so any Integer written here parses back to the same value in
            ' the getter.
            ps.SetCompileProperty("ConfigurationDefineDebugConstant", value.ToString())
        End Set
    End Property

#End Region

#End Region

End Class
#End Region
