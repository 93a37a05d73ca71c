' Builds and refreshes the add-in's Visual Studio command-bar entries and carries out its startup.
' AddCommandBarButton and AddCommandBarMRUList register a named DTE command only when the command
' lookup fails. They then attach a control to a bar unless one is already found, and record the
' command and control in CommandsCreated and ControlsCreated under the button name.
' AddSerialPortsList empties two port submenus and refills them through AddCommandBarButton, from
' port discovery or from the plain serial port list, and leaves the menus alone when the port list
' has not changed. The constructor wires DTE events, settings and command collections, InitVS
' registers the properties extender and finds the menu bar, and Init runs once per load to handle
' licensing, platform API loading and first-run setup.
Option Explicit On

Imports EnvDTE80
Imports Visual.Micro
Imports Visual.Micro.Utils
Imports Microsoft.Win32
Imports Extensibility
Imports EnvDTE
Imports System.Globalization
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Visual.Micro.TorneZaAPI.SketchBase

Imports Visual.Micro.Visual.Studio.Arduino.AddInProjectPropertiesExtenderProvider

Imports Microsoft.VisualStudio.CommandBars

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Returns the control already on the bar with the tag buttonName, or else a newly added one.
    ''' </summary>
    Function AddCommandBarMRUList(oBar As CommandBar, buttonName As String, Caption As String, bHint As String, Optional ByVal contexts() As Object = Nothing, Optional CmdStatusMore As Integer = 0) As CommandBarControl

        Dim oMenuCmd As Command = Nothing
        addcommandbarmrulist = Nothing

        Try
            ' Commands.Item throws when no command has that full name, so the exception is
            ' swallowed and a Nothing result means the command must be created. The lookup
            ' prefixes ApplicationRootClass, while AddNamedCommand2 below is given only
            ' buttonName.
            oMenuCmd = Commands.Item(ApplicationRootClass & buttonName, -1)
        Catch ex As Exception
        End Try

        If oMenuCmd Is Nothing Then
            ' Supported plus Enabled gives the base status; any extra flags passed in
            ' CmdStatusMore are ORed on top, and zero adds nothing.
            Dim cs As EnvDTE.vsCommandStatus = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled

            If CmdStatusMore <> 0 Then
                cs = cs Or CmdStatusMore
            End If

            Dim buttonStyle As MsoButtonStyle

            ' A blank or single-space caption makes an icon-only button, and the hint text becomes
            ' the caption so the command still has a visible name.
            Select Case Caption
                Case "", " "
                    buttonStyle = MsoButtonStyle.msoButtonIcon
                    Caption = bHint
                Case Else
                    buttonStyle = MsoButtonStyle.msoButtonCaption

            End Select

            oMenuCmd = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, bHint, False, Nothing, _
                                                         contexts, cs, buttonStyle, CType(64, EnvDTE80.vsCommandControlType))
        End If

        ' Only the first command stored for a button name is kept; later calls with the same name
        ' leave the dictionary entry unchanged.
        If Not CommandsCreated.ContainsKey(buttonName) Then
            CommandsCreated.Add(buttonName, oMenuCmd)
        End If

        ' Controls added below get their Tag set to buttonName, which is what lets this
        ' FindControl call find them on later calls instead of adding a duplicate.
        Dim oMenuItem As CommandBarControl = oBar.FindControl(, , buttonName)

        If oMenuItem Is Nothing Then
            oMenuItem = oMenuCmd.AddControl(oBar, oBar.Controls.Count + 1)
            addcommandbarmrulist = oMenuItem
            addcommandbarmrulist.Tag = buttonName
            addcommandbarmrulist.TooltipText = bHint
        Else
            addcommandbarmrulist = oMenuItem
        End If
        ' As with CommandsCreated, the first control recorded for a name stays; a later call that
        ' finds an existing control does not replace it.
        If Not ControlsCreated.ContainsKey(buttonName) Then
            ControlsCreated.Add(buttonName, oMenuItem)
        End If
    End Function


    Private Sub ContextMenuItemClicked(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
        ' The control's Tag holds the button name set when the control was added, so it serves as
        ' the command name to execute. CancelDefault is then set so the host does not also run its
        ' own handling.
        CmdExecFromOfficeMenu(Ctrl, Ctrl.Tag)
        CancelDefault = True
    End Sub

    Private Sub CmdExecFromOfficeMenu(ByVal sender As Object, ByVal cmdName As String)
        ' Every branch ends in an ExecCmd call, and any exception from it is swallowed so a
        ' failing command never propagates into the menu event.
        Try
            Dim hWndVs As Object
            Dim wasEnabled As Boolean
            Dim curWin As Object
            Dim restoreWin As Object
            hWndVs = Nothing
            wasEnabled = False
            curWin = Nothing

            If Not curWin Is Nothing Then
                If Not CType(hWndVs, IntPtr) = IntPtr.Zero Then
                    restoreWin = Nothing
                    cmdName += "_1"
                    ExecCmd(cmdName)
                Else
                    ExecCmd(cmdName)
                End If
            Else
                ExecCmd(cmdName)
            End If
        Catch
        End Try
    End Sub


    Public Function AddCommandBarButton(oBar As CommandBarControl, buttonName As String, bCaption As String, bHint As String, bIcon As Integer, Optional ByVal oPic As Object = Nothing, Optional ByVal contexts() As Object = Nothing, Optional CmdStatusMore As Integer = 0) As CommandBarButton

        Dim oMenuCmd As Command = Nothing
        AddCommandBarButton = Nothing
        Try
            oMenuCmd = Commands.Item(ApplicationRootClass & buttonName, -1)
        Catch ex As Exception
        End Try

        If oMenuCmd Is Nothing Then
            Dim cs As EnvDTE.vsCommandStatus = EnvDTE.vsCommandStatus.vsCommandStatusSupported + EnvDTE.vsCommandStatus.vsCommandStatusEnabled

            If CmdStatusMore <> 0 Then
                cs = cs Or CmdStatusMore
            End If

            ' Style choice: a supplied picture gives picture-only when the caption is empty, or
            ' picture and text otherwise. With no picture, a positive bIcon becomes the picture
            ' and also sets the custom-picture flag. For example, bIcon 0 with no picture, as
            ' AddSerialPortsList passes, gives a text-only command.
            Dim buttonStyle As EnvDTE80.vsCommandStyle

            Dim usePicture = False
            If Not oPic Is Nothing Then
                If bCaption = "" Then
                    buttonStyle = EnvDTE80.vsCommandStyle.vsCommandStylePict
                Else
                    buttonStyle = EnvDTE80.vsCommandStyle.vsCommandStylePictAndText
                End If
            Else
                If bIcon > 0 Then
                    oPic = bIcon
                    usePicture = True
                    buttonStyle = EnvDTE80.vsCommandStyle.vsCommandStylePictAndText
                Else
                    buttonStyle = EnvDTE80.vsCommandStyle.vsCommandStyleText
                End If
            End If


            oMenuCmd = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, bCaption, bHint, usePicture, oPic, _
                                                         contexts, cs, buttonStyle)
        End If

        If Not CommandsCreated.ContainsKey(buttonName) Then
            CommandsCreated.Add(buttonName, oMenuCmd)
        End If

        Try
            ' The bar is reached late-bound through its CommandBar property, and the control is
            ' looked up by its full prefixed name. A failed lookup leaves the result Nothing,
            ' which leads to adding a new control.
            addcommandbarbutton = CType(oBar, Object).CommandBar.Controls.Item(ApplicationRootClass & buttonName)
        Catch EX As Exception

        End Try

        If addcommandbarbutton Is Nothing Then
            ' New controls are appended after the last existing control and tagged with the bare
            ' button name used elsewhere as the command key.
            addcommandbarbutton = oMenuCmd.AddControl(CType(oBar, Object).CommandBar, CType(oBar, Object).CommandBar.Controls.Count + 1)
            addcommandbarbutton.Tag = buttonName
            addcommandbarbutton.TooltipText = bHint
            addcommandbarbutton.Caption = bCaption
        End If
        If Not ControlsCreated.ContainsKey(buttonName) Then
            ControlsCreated.Add(buttonName, addcommandbarbutton)
        End If
    End Function


    Public Function GetCommandBarName(ByVal barName As String) As String

        ' The IDE's LocaleID picks the culture, so for LocaleID 1031 (German) the resource key
        ' looked up is "deTools".
        Dim cultureName = New System.Globalization.CultureInfo(_applicationObject.LocaleID)
        TraceWrite("Command bar international lookup", "Global Culture" & cultureName.TwoLetterISOLanguageName)

        Try
            TraceWrite("Command bar international lookup", "Begin" & vbTab & barName)

            Dim resourceManager As New System.Resources.ResourceManager("Visual.Micro.Visual.Studio.Arduino.Helper..CommandBar", System.Reflection.Assembly.GetExecutingAssembly())

            TraceWrite("Command bar international lookup", "Resource Culture" & vbTab & cultureName.TwoLetterISOLanguageName)

            ' Chinese is keyed by the parent culture name plus "Tools" instead of the two-letter
            ' code, which keeps the Chinese variants apart in the lookup.
            If cultureName.TwoLetterISOLanguageName = "zh" Then
                Dim cult = cultureName.Parent
                barName = resourceManager.GetString(cult.Name & "Tools")
            Else
                barName = resourceManager.GetString(cultureName.TwoLetterISOLanguageName & "Tools")
            End If
            TraceWrite("Command bar international lookup", "End" & vbTab & barName)

        Catch ex As Exception
            TraceWrite("GET_COMMAND_BAR_INTERNATIONAL", "EXCEPTION" & vbTab & barName)
        End Try
        Return barName

    End Function

    Private Sub clearSubmenu(ByVal sender As CommandBarPopup)
        Dim lastMsgIndex As Integer = sender.CommandBar.Controls.Count

        Dim sb As CommandBarButton
        ' Deleting from the last index down keeps the remaining indices valid; counting upward
        ' would skip items as the collection shrinks. A control that is not a CommandBarButton
        ' throws here and ends the loop, leaving the callers' Try blocks to handle it.
        For v = lastMsgIndex To 1 Step -1
            sb = DirectCast(sender.CommandBar.Controls.Item(v), CommandBarButton)
            sb.Delete()
        Next
    End Sub


    Public Sub AddSerialPortsList()
        Try
            ' Nothing is done before the UI is set up, during shutdown or once expired, so early
            ' calls do not touch menus that may not exist.
            If Not _UIIsSet Then Return
            If IsShuttingDown Then Return
            If IsExpired Then Return

            Dim serialPorts() As String
            Dim discoveredPorts As Dictionary(Of String, BoardPort) = Nothing

            serialPorts = "".Split(";"c)
            Dim portsChanged = False

            Dim port = -1

            ' When discovery is available and allowed, this branch alone fills the menus and
            ' returns at its end, so the plain serial list below is used only otherwise.
            If Global.Visual.Micro.TorneZaAPI.SketchBase.discoveryManagerAvailable Then

                If AppSettings.AllowNetworkDiscovery Then
                    Try
                        discoveredPorts = Global.Visual.Micro.TorneZaAPI.SketchBase.discoveryManager.discovery()
                        Global.Visual.Micro.TorneZaAPI.SketchBase.discoveredPorts = discoveredPorts
                        If (discoveredPorts IsNot Nothing) Then
                            serialPorts = discoveredPorts.Keys.ToArray()
                        End If
                        ' Port names are compared as one CRLF-joined string. The menus are rebuilt
                        ' only when the key list differs from the last one seen, including a
                        ' change in order.
                        If String.Join(vbCrLf, lastBoardPortNames) <> String.Join(vbCrLf, serialPorts) Then
                            lastBoardPortNames = serialPorts
                            portsChanged = True
                            lastBoardPortLabels = New List(Of String)(lastBoardPortNames)
                            TraceWrite("Status", "Usb or network device connect/disconnect detected")
                        End If
                    Catch ex As Exception
                        ' The inner exception message is appended so the dialog and the stored
                        ' setting show the underlying cause as well.
                        Dim errorMessage = ex.Message
                        If ex.InnerException IsNot Nothing Then
                            errorMessage &= vbCrLf & ex.InnerException.Message
                        End If

                        ' The dialog is shown only the first time, and later failures just update
                        ' ComDiscoveryLastError. Clearing _SerialPortsList makes the cached list
                        ' differ on the plain-list path, so that path rebuilds.
                        If Not HasNotifiedUserPortDiscoveryError Then
                            HasNotifiedUserPortDiscoveryError = True
                            MessageBox.Show(Global.Visual.Micro.TorneZaAPI.SketchBase.ParentWin32window, "Network or port discovery error. Usb ports will be displayed with short names and network discovery will be disabled. Please re-start the ide for the new settings to take effect. Visit the visualmicro.com wiki and forum for more help." & vbCrLf & errorMessage, "Visual Micro - Wmi or Network Port Discovery()")
                            TraceWrite("Status", errorMessage)
                        End If
                        AppSettings.ComDiscoveryLastError = errorMessage.Replace(vbCrLf, ",")
                        portsChanged = True
                        _SerialPortsList = Nothing

                    End Try
                End If

                If AppSettings.AllowNetworkDiscovery Then
                    'update the ide view
                    If (portsChanged) Then
                        Try
                            clearSubmenu(ArduinoSerialPortMenu)
                            If IsShuttingDown Then Return
                            ' The shutdown check between the two clears stops work on the menus
                            ' once the IDE starts closing.
                            clearSubmenu(ArduinoOtherSerialPortMenu)
                        Catch ex As Exception
                            _applicationObject.StatusBar.Text = "Serial Port List Clear Subs Exception: " & ex.ToString
                        End Try

                        Try
                            If discoveredPorts IsNot Nothing Then
                                Dim portLabels = New List(Of String)()
                                For Each kvp As KeyValuePair(Of String, BoardPort) In discoveredPorts
                                    If IsShuttingDown Then Return
                                    Dim comPortName As String = kvp.Key
                                    ' port starts at -1 and is raised before each use, so the
                                    ' first port gets index 0.
                                    port += 1

                                    Try
                                        ' Each port is added inside its own Try, so one bad entry
                                        ' does not stop the rest of the list. Only the labels
                                        ' gathered in this loop replace lastBoardPortLabels.
                                        Dim portLabel = kvp.Value.getLabel()
                                        portLabels.Add(portLabel)

                                        ' Dots in the key are replaced with underscores so the
                                        ' command name built from it contains none.
                                        AddCommandBarButton(ArduinoSerialPortMenu, "SerialPort_" & kvp.Key.Replace(".", "_"), portLabel, portLabel & " used for programming or serial, can debug", 0, Nothing, Nothing)
                                        AddCommandBarButton(ArduinoOtherSerialPortMenu, "OtherSerialPort_" & kvp.Key.Replace(".", "_"), portLabel, portLabel & " monitor. Does not affect upload settings. This is just a simple serial port viewer", 0, Nothing, Nothing)
                                    Catch ex As Exception
                                        If AppSettings.AddInTrace Then
                                            MsgBox("Error adding network port menu item " & kvp.Key, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
                                        End If
                                    End Try
                                Next
                                lastBoardPortLabels = portLabels
                            End If

                        Catch ex As Exception

                        End Try

                    End If
                    Return
                End If
            End If


            ' The plain path keeps its cache as a CRLF-joined string in _SerialPortsList and
            ' returns early when the current ports join to the same string.
            Dim comPorts() As String = AddInSerial.SerialPorts

            Dim reBuildPortsMenus = False
            If _SerialPortsList IsNot Nothing And comPorts IsNot Nothing Then
                If _SerialPortsList = String.Join(vbCrLf, comPorts) Then
                    reBuildPortsMenus = True
                End If
            End If

            If portsChanged Then reBuildPortsMenus = False
            If reBuildPortsMenus Then Return

            Try
                ' Both submenus are emptied before refilling, because AddCommandBarButton reuses
                ' controls it finds and would otherwise leave entries for ports that are gone.
                clearSubmenu(ArduinoSerialPortMenu)
                If IsShuttingDown Then Return
                clearSubmenu(ArduinoOtherSerialPortMenu)
            Catch ex As Exception
                _applicationObject.StatusBar.Text = "Serial Port List Clear Subs Exception: " & ex.ToString
            End Try

            ' With no ports reported, both caches are reset so the next non-empty list is always
            ' treated as changed.
            If comPorts Is Nothing Then
                _SerialPortsList = Nothing
                _SerialPortsFriendlyList = New List(Of String)()
                If serialPorts.Count() = 0 Then
                    Exit Sub
                End If
            End If


            Try
                Dim portsList As String = String.Join(vbCrLf, comPorts)
                ' The friendly list starts as a copy of the port names, and each entry is
                ' overwritten at the same index when a nice name is found. For example, with ports
                ' COM3 and COM7, COM3 sits at index 0 and is replaced there.
                Dim portsFriendlyList As New List(Of String)(comPorts)


                For Each sp In comPorts
                    If IsShuttingDown Then Return
                    Dim spn = sp

                    port = port + 1

                    If AppSettings.ComFriendlyPortNamesOnMenus Then
                        Try
                            ' A failed friendly-name lookup keeps the raw port name for the menu
                            ' caption. The error dialog appears at most once, while tracing and
                            ' ComDiscoveryLastError are updated on every failure.
                            spn = SerialPortHelper.GetNiceName(sp)
                            portsFriendlyList(port) = spn
                        Catch ex As Exception
                            Dim errorMessage = ex.Message

                            If Not HasNotifiedUserPortDiscoveryError Then
                                HasNotifiedUserPortDiscoveryError = True
                                MessageBox.Show(Global.Visual.Micro.TorneZaAPI.SketchBase.ParentWin32window, "Windows WMI Lookup Error! Usb ports may be displayed with short names. Visit the visualmicro.com wiki and forum for more help." & vbCrLf & errorMessage, "Visual Micro - WMI Port Name Discovery")
                            End If
                            TraceWrite("PortNameDiscovery", errorMessage)
                            AppSettings.ComDiscoveryLastError = errorMessage.Replace(vbCrLf, ",")
                        End Try
                    End If

                    Try
                        ' Command names and tooltips use the raw port name so they stay stable,
                        ' while captions use the friendly name; the monitor menu's caption gets a
                        ' "Monitor " prefix.
                        AddCommandBarButton(ArduinoSerialPortMenu, "SerialPort_" & sp, spn, sp & " used for programming or serial, can debug", 0, Nothing, Nothing)
                        AddCommandBarButton(ArduinoOtherSerialPortMenu, "OtherSerialPort_" & sp, "Monitor " & spn, sp & " monitor. Does not affect upload settings. This is just a simple serial port viewer", 0, Nothing, Nothing)
                    Catch ex As Exception
                        If AppSettings.AddInTrace Then
                            MsgBox("Error adding serial port menu item " & sp, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
                        End If
                    End Try
                Next

                ' The caches are updated only after the whole loop ends, so an exception partway
                ' leaves the old cache and a later call will compare against it.
                _SerialPortsList = portsList
                _SerialPortsFriendlyList = portsFriendlyList
            Catch ex As Exception

            End Try

        Catch exc As Exception
        End Try


    End Sub

    Public Sub New(ByVal appObj As EnvDTE.DTE, ByVal addInst As EnvDTE.AddIn)
        ' The DTE is kept as DTE2, and both install paths are taken from the add-in assembly's
        ' directory.
        _applicationObject = CType(appObj, EnvDTE80.DTE2)
        _addInInstance = addInst
        DebugerStarterDelegate = New DebugerStarter(AddressOf DebugerStarterHandler)
        instPath = My.Application.Info.DirectoryPath
        instAppPath = My.Application.Info.DirectoryPath

        Dim startupTrace As FileInfo
        Try
            ' The file name is appended directly to the directory path with no separator, so for a
            ' directory C:\A\Bin the file deleted is C:\A\Bin.visualmicro.trace.startup.txt,
            ' beside the folder. Errors deleting it are ignored.
            startupTrace = New FileInfo(My.Application.Info.DirectoryPath & ".visualmicro.trace.startup.txt")
            If startupTrace.Exists Then
                startupTrace.Delete()
            End If
        Catch ex As Exception
        End Try

        ' The DTE event objects are stored in fields because DTE event sources stop raising events
        ' to handlers once nothing keeps them referenced.
        events2 = CType(AppObject.Events, Events2)
        _SolutionSelectionEvents = events2.SelectionEvents
        _AppEvents = events2.SolutionEvents
        _DocEvents = events2.DocumentEvents
        _ProjectItemsEvents = CType(events2.GetObject("ProjectItemsEvents"), ProjectItemsEvents)
        Try
        Catch ex As Exception
        End Try
        _WindowEvents = events2.WindowEvents
        _WindowVisibilityEvents = events2.WindowVisibilityEvents

        ' Settings are created with this instance before Commands and the command-bar collection
        ' are assigned at the end of the constructor.
        AppSettings = New AddInToolsOptions(Me)
        If AppSettings.CygwinDirectory <> "" Then
            TraceWrite("Configuration", "Cygwin: " & AppSettings.CygwinDirectory)
        End If

        Commands = CType(_applicationObject.Commands, Commands2)
        _CommandBars = CType(_applicationObject.CommandBars, Microsoft.VisualStudio.CommandBars.CommandBars)
    End Sub


    Private ctlInvokable As New TextBox


    Private Sub ExtendersInitialize(ByVal _VmApp As AddInApp)

        Try
            ' The provider is registered for project property pages under DynamicExtenderName. The
            ' returned cookie is kept because ExtendersDispose needs it to unregister.
            CPPProjPropertiesExtenderProvider = New AddInProjectPropertiesExtenderProvider(_VmApp)

            CPPProjPropertiesExtenderProviderCookie = _applicationObject.ObjectExtenders.RegisterExtenderProvider(ProjectPropertiesCATID, DynamicExtenderName, CPPProjPropertiesExtenderProvider, "")
        Catch ex As Exception
            MsgBox("Unable to load a project properties extender provider", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
        End Try
    End Sub
    Private Sub ExtendersDispose()
        Try
            ' Unregistering happens only if a provider was created and a nonzero cookie was
            ' obtained. Any error is ignored so disposal can continue.
            If Not CPPProjPropertiesExtenderProvider Is Nothing Then
                If Not CPPProjPropertiesExtenderProviderCookie = 0 Then
                    _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPProjPropertiesExtenderProviderCookie)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    Public Sub InitVS()
        ' Extenders are registered before the menu bar lookup, and a missing menu bar only shows a
        ' message without stopping setup.
        ExtendersInitialize(Me)
        Try
            MenuBar = GetCommandBar("MenuBar", "")
        Catch ex As Exception
            MsgBox("Unable to find the Visual Studio menu bar user interface", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
        End Try

    End Sub



    Public Sub [Init]()
        ' The flag is set before any work, so Init runs at most once per load even when a later
        ' step throws or returns early.
        If Helper.McuApiLoaded Then Return
        Helper.McuApiLoaded = True

        Try
            ' The current settings and IDE version are copied onto the shared runtime owner before
            ' licensing runs, with any failure ignored.
            LibShared.RuntimeOwner.SerialNumber = AppSettings.SerialNumber
            LibShared.RuntimeOwner.VmVersion = AppSettings.AppVersion
            LibShared.RuntimeOwner.HardwareId = AppSettings.HardwareId
            LibShared.RuntimeOwner.IdeVersion = AppObject.Version
        Catch ex As Exception
        End Try


        Try

            Dim startTrial = False

            ' A trial start is requested only before the first completed run.
            If AppSettings.HasRunOnce = False Then
                startTrial = True
            End If

            TryActivateDebugger(startTrial)

            ' Returning here when expired skips the final step, so HasRunOnce is not set to True
            ' on that load.
            If IsExpired Then Return

        Catch ex As Exception
            TraceWrite("Init", "Activate debug failed" & ex.Message)
        End Try


        If IsShuttingDown Then Return
        Try
            OnLoadMCUPlatformSpecificAPI(AppSettings.LastApplicationName)
        Catch ex As Exception
            TraceWrite("Init", "OnLoad McuPlatformAPI failed" & ex.Message)
        End Try

        If IsShuttingDown Then Return
        Try

            ' On a first run with the debugger not yet enabled, a trial is started silently and
            ' DebugToolEnabled takes the resulting activation state. The Finally clears SilentMode
            ' even if the trial call throws.
            If Not DebugToolEnabled Then
                If AppSettings.HasRunOnce = False Then
                    Helper.AddInApp.ProductManager.SilentMode = True

                    Helper.AddInApp.ProductManager.StartTrial(PRODUCTID_BASIC_DEBUGGER)

                    Helper.AddInApp.DebugToolEnabled = Helper.AddInApp.ProductManager.ProductActivated(PRODUCTID_BASIC_DEBUGGER)
                End If
            End If

        Catch ex As Exception
            TraceWrite("Init", "Activate debug failed for first time user" & ex.Message)
        Finally
            Helper.AddInApp.ProductManager.SilentMode = False
        End Try

        Try
            ' The configure dialog appears only on a first run with no installed applications, and
            ' the core is reloaded only when the dialog returns True.
            If (Global.Visual.Micro.TorneZaAPI.SketchBase.mcuApplications.InstalledApps.Count = 0 And AppSettings.HasRunOnce = False) Then
                Dim openMe = AddinDialogs.RunConfigurePluginDialog()
                Try
                    If (openMe) Then
                        ReloadMcuApiCore()
                    End If
                Catch ex As Exception
                    TraceWrite("Init", "Installed app reload core failed" & ex.ToString())
                End Try
            End If
        Catch ex As Exception
            TraceWrite("Init", "Installed app load failed" & ex.ToString())
        End Try


        ' First-run status is recorded only at the very end, so a load that returns early above
        ' will repeat the first-run steps next time.
        If AppSettings.HasRunOnce = False Then
            AppSettings.HasRunOnce = True
        End If
    End Sub

End Class
