' Presents per-project build, upload and debug settings as properties that the IDE's property
' browser can show for a project, through the EnvDTE extender and property-filter interfaces. Init
' must run first: it stores the host app and picks the project that every accessor works on.
' Values go to one of three stores: a ProgramSettings instance, cached per sketch and per active
' solution configuration; string properties kept per project by AddInApp; and the project upload
' port held by AddInApp. Booleans are mostly stored as "1"/"0" text, and some use "" to mean the
' default. Nested StringConverter classes supply the drop-down value lists that the attributed
' properties use.
Imports System.ComponentModel
Imports EnvDTE
Imports Visual.Micro.Debugger.Data
Imports Visual.Micro.Debugger.Core
Imports Visual.Micro.ProgramConfiguration

<CLSCompliant(False)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class AddInProjectPropertiesExtender
    Implements IAddInProjectPropertiesExtender
    Implements EnvDTE.IFilterProperties


    Const PropertyNameBoardDescription As String = "arduino.board.desc"
    Private m_VCProject As Object
    ''' <summary>
    ''' The project that all project-level reads and writes use. It is chosen once in Init and not
    ''' changed afterwards.
    ''' </summary>
    Private m_Project As EnvDTE.Project
    Private m_ExtenderSite As EnvDTE.IExtenderSite = Nothing
    ''' <summary>
    ''' Cookie handed over with the extender site in Init and stored beside it.
    ''' </summary>
    Private m_SiteCookie As Integer = 0
    Private m_VmApp As AddInApp


    ''' <summary>
    ''' Stores the host references, then picks the project. It uses the object behind the item
    ''' selected in Solution Explorer when that object is a project, and the app's active project
    ''' otherwise. Every property on this class depends on m_VmApp and m_Project, so none of them
    ''' can be used before this call.
    ''' </summary>
    Public Sub Init(ByVal VmApp As AddInApp, ByVal ExtenderObject As Object, ByVal ExtenderCookie As Integer, ByVal ExtenderSite As EnvDTE.IExtenderSite)

        m_ExtenderSite = ExtenderSite
        m_SiteCookie = ExtenderCookie
        m_VCProject = ExtenderObject
        m_VmApp = VmApp
        Try
            ' Assigning the item's Object to an EnvDTE.Project variable is a conversion. A
            ' selected item that is not a project makes it throw, and the Catch below falls back
            ' to the active project.
            Dim ppp As EnvDTE.Project = VmApp.GetSelectedSolutionExplorerItem.Object
            If Not (ppp Is Nothing) Then
                m_Project = ppp
            Else
                m_Project = VmApp.ActiveProject
            End If
        Catch ex As Exception
            m_Project = VmApp.ActiveProject
        End Try
    End Sub

    ''' <summary>
    ''' Tools-options settings for the add-in. Here they only supply the hit-counter default when
    ''' the project has no stored value.
    ''' </summary>
    Private ReadOnly Property AppSettings As AddInToolsOptions
        Get
            Return m_VmApp.AppSettings
        End Get
    End Property

    ''' <summary>
    ''' Configuration name that was active when m_vmProgramSettings was built. Each access compares
    ''' it with the current name to decide whether the cache is stale.
    ''' </summary>
    Private m_SolutionActiveConfigName As String = ""
    Private m_vmProgramSettings As ProgramSettings

    ''' <summary>
    ''' Builds the ProgramSettings lazily and caches it for the current sketch and active solution
    ''' configuration. For example, with "Debug" active the section title is "Configuration.Debug".
    ''' After a switch to "Release", the next access drops the cached instance and creates one
    ''' titled "Configuration.Release". Every value read through it therefore belongs to the
    ''' configuration that is active at the time of the call.
    ''' </summary>
    Private ReadOnly Property vmProgramSettings As ProgramSettings
        Get

            Dim sb As SolutionBuild = m_VmApp.AppObject.Solution.SolutionBuild
            Dim sc As SolutionConfiguration = sb.ActiveConfiguration

            ' Drops the cached instance only when the active configuration name has changed since
            ' it was built.
            If Not m_SolutionActiveConfigName = sc.Name And Not m_vmProgramSettings Is Nothing Then
                m_vmProgramSettings = Nothing
            End If
            ' The name is recorded before the cache check, so the comparison on the next access is
            ' made against this configuration.
            m_SolutionActiveConfigName = sc.Name

            If Not m_vmProgramSettings Is Nothing Then Return m_vmProgramSettings
            Dim configTitle As String = "Configuration." & m_SolutionActiveConfigName

            Dim sketch As String = m_VmApp.GetSketchFullName(m_Project)
            ' A project with no sketch makes every accessor backed by ProgramSettings throw here,
            ' and no settings object is created for it.
            If sketch = "" Then Throw New Exception("n/a")
            m_vmProgramSettings = New ProgramSettings(sketch, configTitle)
            ' AutoSave is enabled on each new instance. No setter in this class calls a save
            ' itself.
            m_vmProgramSettings.AutoSave = True
            Return m_vmProgramSettings
        End Get
    End Property

    ''' <summary>
    ''' Reads a value from the project's Globals. A name that does not exist yet is first created
    ''' empty and marked as not persisting, so the read does not fail and nothing new is saved with
    ''' the project.
    ''' </summary>
    Private Function GetProjectProperty(ByVal pname As String) As String
        Dim globals = m_Project.Globals()
        If globals.VariableExists(pname) = False Then
            globals.VariableValue(pname) = String.Empty
            globals.VariablePersists(pname) = False
        End If
        Return globals.VariableValue(pname).ToString
    End Function

    ''' <summary>
    ''' Writes a project Globals value. An empty string is left unpersisted, so clearing a value
    ''' keeps it out of the saved project, while any non-empty value is marked to persist.
    ''' </summary>
    Private Sub SetProjectProperty(ByVal pname As String, ByVal value As String)

        Dim globals = m_Project.Globals()
        globals.VariableValue(pname) = value
        If value = String.Empty Then
            globals.VariablePersists(pname) = False
        Else
            globals.VariablePersists(pname) = True
            globals.VariableValue(pname) = value
        End If
    End Sub

    ''' <summary>
    ''' Returns vsFilterPropertiesNone for every property name, so this extender hides none of its
    ''' properties in the property browser.
    ''' </summary>
    Public Function IsPropertyHidden(ByVal PropertyName As String) As EnvDTE.vsFilterProperties Implements EnvDTE.IFilterProperties.IsPropertyHidden

        Return vsFilterProperties.vsFilterPropertiesNone

    End Function

#Region "Local Settings"

    ''' <summary>
    ''' The upload port is read and written through AddInApp for the project rather than through
    ''' ProgramSettings, so it does not change when the solution configuration changes.
    ''' </summary>
    Public Property MicroUploadPort As String
        Get
            Return m_VmApp.GetProjectPort(m_Project)
        End Get
        Set(ByVal value As String)
            m_VmApp.SetProjectPort(value, m_Project)
        End Set
    End Property

#End Region

#Region "Global Project Settings"

#Region "Debug Settings"

    ''' <summary>
    ''' The debug mode is stored as "" for none, and the getter reports that as "None". The setter
    ''' maps "None" back to "" and keeps DebugEnabled in step. "Full" stores DebugMode "Full" and
    ''' DebugEnabled "1", while "None" stores "" and "0".
    ''' </summary>
    Property MicroDebugEnabled As String
        Get
            Dim r = vmProgramSettings.GetDebugProperty("DebugMode")
            If r = "" Then r = "None"
            Return r
        End Get
        Set(ByVal value As String)
            ' Choosing "Full" while the debug tool is not enabled first shows the licensing
            ' dialog. If the tool is still not enabled afterwards, the setter returns without
            ' storing anything.
            If Not Helper.AddInApp.DebugToolEnabled And value = "Full" Then
                AddinDialogs.UnlicensedDebuggerDialog(False)
                If Not Helper.AddInApp.DebugToolEnabled Then Return
            End If
            If value = "None" Then value = ""
            vmProgramSettings.SetDebugProperty("DebugMode", value)
            Dim yn = "0"
            If value <> "" Then yn = "1"
            vmProgramSettings.SetDebugProperty("DebugEnabled", yn)
        End Set
    End Property

    ''' <summary>
    ''' The id is kept in the program section of ProgramSettings, so it is read from the settings of
    ''' the active configuration.
    ''' </summary>
    <System.ComponentModel.DisplayName("Micro Project Id"),
    System.ComponentModel.Description("An automatically generated unique Zentavo project id"),
        System.ComponentModel.Category("Misc")> _
    Property MicroUniqueProjectId As String Implements IAddInProjectPropertiesExtender.MicroUniqueProjectId
        Get
            Dim r = vmProgramSettings.GetProgramProperty("Id")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetProgramProperty("Id", value)
        End Set
    End Property


    ''' <summary>
    ''' Boolean debug flags are stored as "1" or "0". Any other stored text, including an empty
    ''' value, reads as False.
    ''' </summary>
    Public Property MicroDebugIncludeDisabledBreakpoints As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("IncludeDisabledBreakpoints")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("IncludeDisabledBreakpoints", yn)
        End Set
    End Property

    Public Property MicroDebugValidationSkip As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("ValidationSkip")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("ValidationSkip", yn)
        End Set
    End Property

    ''' <summary>
    ''' The converter lists the serial ports found on this machine, but the value is stored as free
    ''' text, so a port that is not listed can still be typed in.
    ''' </summary>
    <Category("Micro Debug"), DisplayName("Local Port"),
     Description("The serial port the local computer uses to debug"),
        TypeConverter(GetType(LocalSerialPortsConverter))> Property MicroDebugLocalPort As String Implements IAddInProjectPropertiesExtender.MicroDebugLocalPort
        Get
            Dim r = vmProgramSettings.GetDebugProperty("LocalPort")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("LocalPort", value)
        End Set
    End Property
    Private Function UserEntryIsValidatePort(ByVal sPort As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Drop-down of common baud rates. Because GetStandardValuesExclusive returns False, the grid
    ''' also accepts typed rates that are not in the list.
    ''' </summary>
    Class MicroSerialPortSpeeds : Inherits StringConverter

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim list As String() = New String() {"1200", "2400", "9600", "19200", "28800", "38400", "57600", "115200"}
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(list)
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Drop-down of debug transport names. Typed values that are not in the list are also accepted.
    ''' </summary>
    Class MicroDebugRemoteTransports : Inherits StringConverter

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim list As String() = New String() {"HardwareSerial", "SoftwareSerial", "FastSerial", "Bridge"}
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(list)
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Drop-down offering the two mode strings that the MicroDebugEnabled setter maps onto stored
    ''' values.
    ''' </summary>
    Class MicroDebugModes : Inherits StringConverter

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim list As String() = New String() {"None", "Full"}
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(list)
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Serial port drop-down for the local computer.
    ''' </summary>
    Class LocalSerialPortsConverter : Inherits StringConverter

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            ' The port names are read again each time the list is requested, so the drop-down
            ' shows the ports present when it is opened.
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(System.IO.Ports.SerialPort.GetPortNames())
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Fixed list of serial names on the device side. It is non-exclusive, so other names can be
    ''' typed.
    ''' </summary>
    Class RemoteSerialPortsConverter : Inherits StringConverter

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Dim list As String() = New String() {"Serial", "Serial1", "Serial2", "Serial3", "Serial4", "Serial5", "SerialUSB", "Console"}
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(list)
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class


    ''' <summary>
    ''' Stores the local speed. If no remote speed is set yet it copies the value there, and if the
    ''' two speeds still differ it asks whether to copy it over. For example, setting "9600" with a
    ''' blank remote speed makes both "9600" with no prompt. With a remote speed of "115200" the
    ''' user is prompted, and answering Yes sets the remote speed to "9600".
    ''' </summary>
    <Category("Micro Debug"), DisplayName("Local Speed"),
    TypeConverter(GetType(MicroSerialPortSpeeds)),
     Description("The serial port speed that the local computer uses to debug. This value can be any valid baud rate. Leave blank for default 115200 baud")> Property MicroDebugLocalPortSpeed As String Implements IAddInProjectPropertiesExtender.MicroDebugLocalPortSpeed
        Get
            Dim r = vmProgramSettings.GetDebugProperty("LocalPortSpeed")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("LocalPortSpeed", value)

            If vmProgramSettings.GetDebugProperty("RemotePortSpeed") = "" Then
                vmProgramSettings.SetDebugProperty("RemotePortSpeed", value)
            End If

            ' Both speeds are read back from the store after the possible copy, so the prompt only
            ' appears when a remote speed was already set and differs from the new one.
            If Not (vmProgramSettings.GetDebugProperty("LocalPortSpeed") = vmProgramSettings.GetDebugProperty("RemotePortSpeed")) Then
                Dim i = MsgBox("If the arduino and this computer are directly connected then both must use the same communication speed" & Environment.NewLine & Environment.NewLine & "Would you like to set the remote port speed to this new value?", vbYesNo)
                If MsgBoxResult.Yes = i Then
                    vmProgramSettings.SetDebugProperty("RemotePortSpeed", value)
                End If
            End If

        End Set
    End Property

    <Category("Micro Debug"), DisplayName("Remote Port"),
     Description("The serial port used by the micro-controller to communicate with the local computer")> Property MicroDebugRemotePort As String
        Get
            Dim r = vmProgramSettings.GetDebugProperty("RemotePort")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("RemotePort", value)
        End Set
    End Property

    ''' <summary>
    ''' Mirrors MicroDebugLocalPortSpeed: it fills a blank local speed from the new value, and
    ''' otherwise offers to copy it when the two speeds differ.
    ''' </summary>
    <Category("Micro Debug"), DisplayName("Remote Speed"),
    TypeConverter(GetType(MicroSerialPortSpeeds)),
     Description("The serial port speed that the remote device uses to debug. This value can be any valid baud rate. Leave blank for default 115200 baud")> Property MicroDebugRemotePortSpeed As String Implements IAddInProjectPropertiesExtender.MicroDebugRemotePortSpeed
        Get
            Dim r = vmProgramSettings.GetDebugProperty("RemotePortSpeed")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("RemotePortSpeed", value)

            If vmProgramSettings.GetDebugProperty("LocalPortSpeed") = "" Then
                vmProgramSettings.SetDebugProperty("LocalPortSpeed", value)
            End If

            If Not (vmProgramSettings.GetDebugProperty("LocalPortSpeed") = vmProgramSettings.GetDebugProperty("RemotePortSpeed")) Then
                Dim i = MsgBox("If the arduino and this computer are directly connected then both must use the same communication speed" & Environment.NewLine & Environment.NewLine & "Would you like to set the local port speed to this new value?", vbYesNo)
                If MsgBoxResult.Yes = i Then
                    vmProgramSettings.SetDebugProperty("LocalPortSpeed", value)
                End If
            End If

        End Set
    End Property


    ''' <summary>
    ''' The RX and TX pin values are stored as entered, with no check.
    ''' </summary>
    Public Property MicroDebugRemotePinRX As String
        Get
            Dim r = vmProgramSettings.GetDebugProperty("PinRX")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("PinRX", value)
        End Set
    End Property

    Public Property MicroDebugRemotePinTX As String
        Get
            Dim r = vmProgramSettings.GetDebugProperty("PinTX")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("PinTX", value)
        End Set
    End Property

    ''' <summary>
    ''' The transport name is stored as entered. The converter only suggests values.
    ''' </summary>
    <TypeConverter(GetType(MicroDebugRemoteTransports))>
    Public Property MicroDebugRemoteTransport As String
        Get
            Dim r = vmProgramSettings.GetDebugProperty("RemotePortTransport")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("RemotePortTransport", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as "1"/"0". A missing value reads as False.
    ''' </summary>
    <Category("Micro Debug"), DisplayName("Jump To Source"),
    Description("Enable jump to source code line when breaking is enabled")> Property MicroDebugJumpToSource As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugJumpToSource
        Get
            Dim r = vmProgramSettings.GetDebugProperty("JumpToSource")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("JumpToSource", yn)
        End Set
    End Property

    Public Property MicroDebugStartupPause As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("StartUpPause")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("StartUpPause", yn)
        End Set
    End Property

    <Category("Micro Debug"), DisplayName("Startup Message"),
     Description("An optional startup message to transmit from micro-controller to local computer")> Property MicroDebugStartUpMessage As String Implements IAddInProjectPropertiesExtender.MicroDebugStartUpMessage
        Get
            Dim r = vmProgramSettings.GetDebugProperty("StartUpMessage")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetDebugProperty("StartUpMessage", value)
        End Set
    End Property

    ''' <summary>
    ''' Parses stored text to Int16. Empty text takes ValueIfEmpty. Text that is not a number, or is
    ''' outside the Int16 range, leaves TryParse's result at 0. For example, "40000" gives 0 and
    ''' "250" gives 250.
    ''' </summary>
    Private Function GetInt16(ByVal s As String, Optional ValueIfEmpty As Short = 0) As Int16
        If s = "" Then s = ValueIfEmpty.ToString
        Dim i As Int16
        Int16.TryParse(s, i)
        Return i
    End Function

    ''' <summary>
    ''' Empty text returns the supplied default. Any other text is True only when it is exactly "1",
    ''' so "true" reads as False.
    ''' </summary>
    Private Function GetBool(ByVal s As String, Optional ValueIfEmpty As Boolean = False) As Boolean
        If s = "" Then Return ValueIfEmpty
        Return s = "1"
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding "1" or "0".
    ''' </summary>
    Private Function BoolToOneOrZeroString(ByVal b As Boolean)
        If b Then Return "1"
        Return "0"
    End Function

    ''' <summary>
    ''' Reads through GetBool with a default of True, so a project that never stored this flag
    ''' reports it as enabled.
    ''' </summary>
    <Category("Micro Debug"), DisplayName("Startup Delay or Dtr"),
     Description("Enable/disable optional delay when the micro-controller starts to give the debugger time to open. Set to '0' for default. When enabled and debugging using main serial Dtr is automatically forced ON, when using any other serial port or transport the delay (ms) is enforced")> _
    Public Property MicroDebugStartUpDelayOrDtrEnabled As Boolean Implements IAddInProjectPropertiesExtender.MicroDebugStartUpDelayOrDtrEnabled
        Get
            Dim r = vmProgramSettings.GetDebugProperty("StartUpDelayOrDtrEnabled")
            Return GetBool(r, True)
        End Get
        Set(ByVal value As Boolean)
            vmProgramSettings.SetDebugProperty("StartUpDelayOrDtrEnabled", BoolToOneOrZeroString(value))
        End Set
    End Property

    ''' <summary>
    ''' An empty or unparsable stored delay reads as 0. The setter stores the number as decimal
    ''' text.
    ''' </summary>
    <Category("Micro Debug"), DisplayName("Startup Delay (ms)"),
     Description("An optional delay when the micro-controller starts to give the debugger time to open. If you are using the main serial port and dtr is enabled then this delay can be disabled. Default is 4 seconds unless using the main serial. 0 uses default.")> Property MicroDebugStartUpDelay As Int16 Implements IAddInProjectPropertiesExtender.MicroDebugStartUpDelay
        Get
            Dim r = vmProgramSettings.GetDebugProperty("StartUpDelay")
            Return GetInt16(r)
        End Get
        Set(ByVal value As Int16)
            vmProgramSettings.SetDebugProperty("StartUpDelay", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' A stored number is converted to Int16 and returned as the enum value. An empty value falls
    ''' back to the tools-options default, and non-numeric text makes Convert.ToInt16 throw a
    ''' FormatException.
    ''' </summary>
    Public Property MicroDebugHitCounterType As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType
        Get
            Dim r = vmProgramSettings.GetDebugProperty("HitCounterType")
            If r <> "" Then Return System.Convert.ToInt16(r)
            Return AppSettings.MicroDebugHitCounterType

        End Get
        Set(ByVal value As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType)
            ' The enum is stored by its numeric value, not its name.
            Dim i = System.Convert.ToInt16(value)
            vmProgramSettings.SetDebugProperty("HitCounterType", i)
        End Set
    End Property

    ''' <summary>
    ''' An empty stored value is treated as "1", so throttling reads as enabled until it is turned
    ''' off explicitly.
    ''' </summary>
    Public Property MicroDebugBandWidthThrottleEnabled As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("BandWidthThrottleEnabled")
            If r = "" Then r = "1"
            Return IIf(r = "1", True, False)
        End Get
        Set(ByVal value As Boolean)
            vmProgramSettings.SetDebugProperty("BandWidthThrottleEnabled", IIf(value = True, "1", "0"))
        End Set
    End Property

    ''' <summary>
    ''' An empty value reads as 0. Both the getter and the setter go through Convert.ToInt16, which
    ''' throws an OverflowException outside -32768 to 32767 even though the property type is
    ''' Integer.
    ''' </summary>
    Public Property MicroDebugBandWidthThrottle As Integer
        Get
            Dim r = vmProgramSettings.GetDebugProperty("BandWidthThrottle")
            If r = "" Then r = "0"
            Return System.Convert.ToInt16(r)
        End Get
        Set(ByVal value As Integer)
            vmProgramSettings.SetDebugProperty("BandWidthThrottle", System.Convert.ToInt16(value))
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 is stored as "", so "unset" and 0 are the same state, and the getter maps an
    ''' empty value back to 0.
    ''' </summary>
    <Category("Micro Debug Reporting"), DisplayName("Report Frequency"),
     Description("Set the frequency of automated reports. The default is every 150 millis)")> Property MicroAutoReportFrequency As UInt32 Implements IAddInProjectPropertiesExtender.MicroAutoReportFrequency
        Get
            Dim r = vmProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequency")
            If r = "" Then r = "0"
            Return System.Convert.ToInt32(r)
        End Get
        Set(ByVal value As UInt32)
            Dim r = value.ToString
            If value = 0 Then r = ""
            vmProgramSettings.SetDebugProperty("AutoReportAnalogPinsFrequency", r)
        End Set
    End Property

    ''' <summary>
    ''' The enum is stored as its Int16 number in text form. An empty value reads as 0.
    ''' </summary>
    <Category("Micro Debug Reporting"), DisplayName("Report Frequency Type"),
     Description("Set the unit type for the frequency of automated reports, default is every 150 millis). 'NoFilter' can only be used if your loop() is self regulating or contains delays")> Property MicroAutoReportFrequencyType As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType Implements IAddInProjectPropertiesExtender.MicroAutoReportFrequencyType
        Get
            Dim r = vmProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequencyType")
            If r = "" Then r = "0"
            Return System.Convert.ToInt16(r)
        End Get
        Set(ByVal value As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType)
            vmProgramSettings.SetDebugProperty("AutoReportAnalogPinsFrequencyType", System.Convert.ToInt16(value).ToString)
        End Set
    End Property

    ''' <summary>
    ''' The auto-report flags that follow are stored as "1"/"0" in the debug section. Anything other
    ''' than "1" reads as False.
    ''' </summary>
    Property MicroAutoReportAnalogPins As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("AutoReportAnalogPins")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("AutoReportAnalogPins", yn)
        End Set
    End Property

    Property MicroAutoReportFreeMemory As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("AutoReportFreeMemory")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("AutoReportFreeMemory", yn)
        End Set
    End Property

    Property MicroAutoReportDigitalPins As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("AutoReportDigitalPins")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("AutoReportDigitalPins", yn)
        End Set
    End Property

    Property MicroAutoReportI2CScan As Boolean
        Get
            Dim r = vmProgramSettings.GetDebugProperty("AutoReportI2CScan")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetDebugProperty("AutoReportI2CScan", yn)
        End Set
    End Property

#End Region

#Region "Debug Reporting Settings"

    ''' <summary>
    ''' These reporting flags live in the compile section of ProgramSettings, not the debug section,
    ''' but they use the same "1"/"0" encoding.
    ''' </summary>
    Property MicroAutoReportDetailedMemoryUsage As Boolean
        Get
            Dim r = vmProgramSettings.GetCompileProperty("ReportDetailedMemoryUsage")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetCompileProperty("ReportDetailedMemoryUsage", yn)
        End Set
    End Property

    Property MicroAutoReportDisassembledView As Boolean
        Get
            Dim r = vmProgramSettings.GetCompileProperty("ReportDisassembledView")
            If r = "1" Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim yn = "0"
            If value = True Then yn = "1"
            vmProgramSettings.SetCompileProperty("ReportDisassembledView", yn)
        End Set
    End Property

    Property MicroAutoReportDisassemblySwitches As String
        Get
            Dim r = vmProgramSettings.GetCompileProperty("ReportDisassemblySwitches")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetCompileProperty("ReportDisassemblySwitches", value)
        End Set
    End Property

#End Region

#Region "Global Project Compile Macro Settings"

    ''' <summary>
    ''' These rebuild options are project-wide AddInApp string properties rather than
    ''' per-configuration ProgramSettings. In this group True is stored as "1" and False as "", so
    ''' an unset value reads as False.
    ''' </summary>
    Property MicroGlobalReCompileLibsOnSourceMacroChange As Boolean
        Get
            Dim r As String = m_VmApp.GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", m_Project)
            Return IIf(r = "1", True, False)
        End Get
        Set(ByVal value As Boolean)
            Dim yn As String = IIf(value = True, "1", "")
            m_VmApp.SetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", m_Project, yn)
        End Set
    End Property

    Property MicroGlobalReCompileLibsOnProjectMacroChange As Boolean
        Get
            Dim r As String = m_VmApp.GetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", m_Project)
            Return IIf(r = "1", True, False)
        End Get
        Set(ByVal value As Boolean)
            Dim yn As String = IIf(value = True, "1", "")
            m_VmApp.SetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", m_Project, yn)
        End Set
    End Property

    Property MicroGlobalReCompileCoreOnProjectMacroChange As Boolean
        Get
            Dim r As String = m_VmApp.GetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", m_Project)
            Return IIf(r = "1", True, False)
        End Get
        Set(ByVal value As Boolean)
            Dim yn As String = IIf(value = True, "1", "")
            m_VmApp.SetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", m_Project, yn)
        End Set
    End Property

    ''' <summary>
    ''' Reversed encoding: True is stored as "" and False as "0", so an unset value reads as True.
    ''' </summary>
    Property MicroGlobalReCompileLibsOnMcuMacroChange As Boolean
        Get
            Dim r As String = m_VmApp.GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", m_Project)
            Return IIf(r = "0", False, True)
        End Get
        Set(ByVal value As Boolean)
            Dim yn As String = IIf(value = True, "", "0")
            m_VmApp.SetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", m_Project, yn)
        End Set
    End Property

    ''' <summary>
    ''' Same reversed encoding as the previous property. Only an explicit "0" turns it off.
    ''' </summary>
    Property MicroGlobalReCompileCoreOnMcuMacroChange As Boolean
        Get
            Dim r As String = m_VmApp.GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", m_Project)
            Return IIf(r = "0", False, True)
        End Get
        Set(ByVal value As Boolean)
            Dim yn As String = IIf(value = True, "", "0")
            m_VmApp.SetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", m_Project, yn)
        End Set
    End Property


#End Region

#End Region

#Region "Compile Settings"
    ''' <summary>
    ''' Short alias that returns the same cached, configuration-dependent instance as
    ''' vmProgramSettings.
    ''' </summary>
    Private ReadOnly Property ps AS ProgramSettings
        Get
            Return vmProgramSettings
        End Get
    End Property

#Region "Project Global Compile Settings"

    ''' <summary>
    ''' Empty means enabled and only "0" disables it, so prototype generation is on unless it has
    ''' been switched off explicitly.
    ''' </summary>
    Property MicroGlobalAutoGenPrototypes As Boolean
        Get
            Dim r As String = m_VmApp.GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", m_Project)
            Return IIf(r = "0", False, True)
        End Get
        Set(ByVal value As Boolean)
            Dim yn As String = "" 'empty enables this default build option
            If value = False Then yn = "0"
            m_VmApp.SetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", m_Project, yn)
        End Set
    End Property

    ''' <summary>
    ''' Project-wide extra preprocessor text. Unlike the compiler flag setters below, this setter
    ''' does not set ProjectIntelliRefreshRequired.
    ''' </summary>
    Property MicroGlobalPreProcs As String
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_PREPROC", m_Project)
            Return r
        End Get
        Set(ByVal value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_PREPROC", m_Project, value)
        End Set
    End Property

    ''' <summary>
    ''' Each compiler flag setter in this region writes the project string property and then sets
    ''' m_VmApp.ProjectIntelliRefreshRequired to True.
    ''' </summary>
    Property MicroGlobalAdditionalCompilerFlags As String
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    <DisplayName("Extra cpp flags"),
    Category("Micro General (Project Global)"),
    Description("Extra compiler cpp flags")>
    Public Property MicroGlobalAdditionalCompilerCPPFlags As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerCPPFlags
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Property MicroGlobalAdditionalCompilerCFlags As String
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    <Category("Micro General (Project Global)"), DisplayName("Extra c.elf flags"),
        Description("Extra compiler flags")> _
    Public Property MicroGlobalAdditionalCompilerCELFFlags As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerCELFFlags
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Property MicroGlobalAdditionalCompilerSFlags As String
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Property MicroGlobalAdditionalCompilerARFlags As String
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    Property MicroGlobalAdditionalCompilerEEPFlags As String
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    <Category("Micro General (Project Global)"),
    DisplayName("Extra elf2hex flags"),
    Description("Extra elf2hex compiler flags")> _
    Public Property MicroGlobalAdditionalCompilerELF2HEXFlags As String Implements IAddInProjectPropertiesExtender.MicroGlobalAdditionalCompilerELF2HEXFlags
        Get
            Dim r = m_VmApp.GetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", m_Project)
            Return r
        End Get
        Set(ByVal Value As String)
            m_VmApp.SetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", m_Project, Value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

#End Region

#Region "Local Compile Settings"
    ''' <summary>
    ''' Per-configuration compile settings stored in the compile section of ProgramSettings, so they
    ''' change with the active solution configuration.
    ''' </summary>
    Property MicroConfigurationAdditionalPreProcessor As String
        Get
            Dim r = vmProgramSettings.GetCompileProperty("ConfigurationAdditionalPreProcessor")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetCompileProperty("ConfigurationAdditionalPreProcessor", value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the preprocessor setting above, changing these flags also sets
    ''' ProjectIntelliRefreshRequired.
    ''' </summary>
    Property MicroConfigurationAdditionalCompilerFlags As String
        Get
            Dim r = vmProgramSettings.GetCompileProperty("ConfigurationAdditionalCompilerFlags")
            Return r
        End Get
        Set(ByVal value As String)
            vmProgramSettings.SetCompileProperty("ConfigurationAdditionalCompilerFlags", value)
            m_VmApp.ProjectIntelliRefreshRequired = True
        End Set
    End Property

    ''' <summary>
    ''' Empty or non-numeric stored text leaves TryParse's result at 0. The setter stores the number
    ''' as decimal text.
    ''' </summary>
    Property MicroConfigurationDefineDebugConstant As Int32
        Get
            Dim r As Int32 = 0
            Int32.TryParse(vmProgramSettings.GetCompileProperty("ConfigurationDefineDebugConstant"), r)
            Return r
        End Get
        Set(ByVal value As Int32)
            vmProgramSettings.SetCompileProperty("ConfigurationDefineDebugConstant", value.ToString)
        End Set
    End Property
#End Region

#End Region

End Class
