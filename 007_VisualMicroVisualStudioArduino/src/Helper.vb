' Loads an add-in into the development environment through COM, then answers the host's command
' requests for it. OnConnection resolves a start-up path and builds one shared AddInApp. The host
' calls QueryStatus to learn whether each command carrying the ProgId prefix is visible, enabled
' or checked, and calls Exec to run a command or to fill and read a toolbar combo box. QueryStatus
' and Exec do nothing until that shared AddInApp exists and its UIIsSet flag is true, and
' OnBeginShutdown sets IsShuttingDown so later status queries return at once. Each combo box works
' through two commands: the one ending in "_1" supplies the list through varOut, and the base name
' receives the picked item in varIn or reports the text shown.
Imports EnvDTE
Imports Extensibility
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports System.Diagnostics
Imports Microsoft.Win32
Imports processing.app
Imports processing.app.debug
Imports System.Runtime.InteropServices
Imports System.Linq
Imports System.IO

''' <summary>
''' The object for implementing an Add-in.
''' </summary>
''' <seealso class='IDTExtensibility2' />
''' <summary>
''' COM-registered add-in entry point. The host prefixes every command name with this ProgId, which
''' is why "Visual.Micro.Visual.Studio.Arduino.Helper." is matched throughout QueryStatus and Exec.
''' Changing the ProgId breaks every one of those checks.
''' </summary>
<GuidAttribute("b3dd83fc-aa3f-4641-81f2-9bd424aa798e"), _
 ComVisible(True), _
 ProgId("Visual.Micro.Visual.Studio.Arduino.Helper")> _
Public Class Helper : Implements IDTExtensibility2
    Implements IDTCommandTarget

    Public Shared VSPackage
    ''' <summary>
    ''' Sentinel entry always added as the last item of the applications combo list. When it comes
    ''' back in varIn, Exec opens the configuration dialog instead of switching applications, so
    ''' this text must not clash with any application caption.
    ''' </summary>
    Const CONFIG_MANAGER_LIST_TEXT As String = "<Configuration Manager>"
    ''' <summary>
    ''' Automation root of the host, cast from the AddIn's DTE in OnConnection and used later to
    ''' read ActiveSolutionProjects and the debugger mode.
    ''' </summary>
    Private _applicationObject As DTE2
    Private _addInInstance As AddIn
    Private commandEvents As CommandEvents
    ''' <summary>
    ''' Shared across instances and built at most once, by the first OnConnection that succeeds.
    ''' QueryStatus and Exec test it for Nothing before any other step, so a failed construction
    ''' leaves every command inert rather than throwing.
    ''' </summary>
    Public Shared AddInApp As AddInApp
    Public Shared McuApiLoaded As Boolean = False
    ''' <summary>
    ''' Random source and toggle used only by RandomCanDo. Both are shared, so every instance of the
    ''' add-in sees the same alternation state.
    ''' </summary>
    Private Shared rNag As New Random
    Private Shared rNagged As Boolean = False
    Private IsSetup As Boolean = False
    ''' <summary>
    ''' Resolved once per process by OnConnection, either from the environment variable named there
    ''' or from the working directory current at connection time. It stays empty until the first
    ''' connection.
    ''' </summary>
    Public Shared VSStartUpPath As String = ""

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    ''' <summary>
    ''' Cached board descriptions for the boards combo, built on the first list request from
    ''' SketchBase.BoardNames. Exec maps a picked entry back to a board by its position here, so
    ''' positions must match SketchBase.Boards.BoardsList. It is reset to Nothing when the
    ''' application changes, so that the next list request rebuilds it.
    ''' </summary>
    Friend Shared BoardNamesComboListData() As String = Nothing
    ''' <summary>
    ''' Cached application captions for the applications combo, built on the first list request with
    ''' the configuration sentinel appended last. Nothing in this class resets it, so later list
    ''' requests reuse the same list.
    ''' </summary>
    Friend Shared AppNamesComboListData As List(Of String) = Nothing

    ''' <summary>Implements the OnConnection method of the IDTExtensibility2 interface. Receives notification that the Add-in is being loaded.</summary>
    ''' <param name='custom'>Array of parameters that are host application specific.</param>
    ''' <seealso class='IDTExtensibility2' />
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnConnection

        ' The host passes the add-in instance as Object. The DTE2 root is taken from it rather
        ' than from the application argument.
        _addInInstance = CType(addInInst, AddIn)
        _applicationObject = CType(_addInInstance.DTE, DTE2)

        ' Sets the variable for the current process only. Child processes started from here
        ' afterward inherit it, and this value is the Cygwin option that suppresses warnings about
        ' DOS-style paths.
        System.Environment.SetEnvironmentVariable("CYGWIN", "nodosfilewarning")


        ' ExpandEnvironmentVariables returns an unknown %NAME% token unchanged. Getting the
        ' literal back therefore means the variable is not set, and the path is cleared so the
        ' fallback below applies.
        If VSStartUpPath = "" Then
            VSStartUpPath = Environment.ExpandEnvironmentVariables("%AVRSTUDIO_EXE_PATH%")
            If VSStartUpPath = "%AVRSTUDIO_EXE_PATH%" Then
                VSStartUpPath = ""
            End If
        End If


        ' Fallback when the environment variable is missing: the process working directory at
        ' connection time, which later directory changes do not affect because the value is kept.
        If VSStartUpPath = "" Then
            VSStartUpPath = System.IO.Directory.GetCurrentDirectory()
        End If


        ' Outer guard. Any exception escaping the steps below ends in a message box and a plain
        ' return, so the host still finishes loading.
        Try
            ' OnConnection can run more than once, for example in setup mode and again at startup.
            ' Because AddInApp is shared, only the first call builds and initialises it, and later
            ' calls go straight to the mode-specific steps.
            If AddInApp Is Nothing Then
                Try
                    ' If construction throws, AddInApp stays Nothing and the method returns after
                    ' the message. Every later command request then returns early.
                    AddInApp = New AddInApp(_applicationObject, _addInInstance)
                Catch ex As Exception
                    MsgBox("There was an error create an instance of the Arduino addin. Please report this to http://www.visualmicro.example" + vbCrLf + ex.ToString())
                    Return
                End Try

                If Not AddInApp Is Nothing Then

                    ' set the app-wide parent window as this addin window for correct modal dialog behaviour
                    processing.app.SketchBase.ParentWin32window = AddInApp

                    AddInApp.TraceWrite("Application", "Begin")

                    ' InitVS must come after the parent window is registered and before command
                    ' bar creation or kick-off below, both of which rely on AddInApp being
                    ' initialised.
                    AddInApp.InitVS()
                    AddInApp.TraceWrite("Status", "Application - Extenders Created")

                    Try

                        ' Each install helper sits in its own Try block, so an exception in the
                        ' first does not stop the second. Errors from both are discarded and the
                        ' trace line after them still runs.
                        Try
                            Dim as6 As New Visual.Micro.Install.Helper.AS62Helper
                            as6.AppendExtensionsToInclude_Atmel()
                            as6.RegisterFileExtensionMappingsAtmel()
                        Catch ex As Exception
                        End Try
                        Try
                            Dim as7 As New Visual.Micro.Install.Helper.AS70Helper
                            as7.AppendExtensionsToInclude_Atmel()
                        Catch ex As Exception
                        End Try
                        AddInApp.TraceWrite("Status", "Application - AS Config Helpers Complete")
                    Catch
                    End Try

                End If


            End If


            '////// double check that all is right
            If connectMode = Extensibility.ext_ConnectMode.ext_cm_UISetup Then
                ' Setup mode creates the permanent command bar items. A failure there is traced,
                ' not shown, so loading still continues.
                Try
                    AddInApp.TraceWrite("Mode", "UISetup")
                Catch ex As Exception
                End Try
                Try
                    AddInApp.CreateCommandBarItemsPerm()
                Catch ex As Exception
                    AddInApp.TraceWrite("Error", "CreateCommandBarItemsPerm " + ex.ToString())
                End Try
            End If

            ' When the add-in is loaded after the host has already started, OnStartupComplete is
            ' not raised. Kick-off therefore runs here for that mode, and OnStartupComplete covers
            ' a load during startup.
            If connectMode = Extensibility.ext_ConnectMode.ext_cm_AfterStartup Then
                Try
                    AddInApp.TraceWrite("Mode", "AfterStartup")
                Catch ex As Exception
                End Try
                Try
                    AddinKickOff()
                Catch ex As Exception
                    AddInApp.TraceWrite("Error", "KickOff - Failed " + ex.ToString())
                End Try
            End If

        Catch ex As Exception
            ' Reached only for exceptions outside the inner Try blocks, such as an InitVS failure.
            ' The add-in then stays loaded but may be only partly initialised.
            MsgBox("There was an error loading the Arduino addin. Please report this to http://www.visualmicro.example" + vbCrLf + ex.ToString())
            Return
        End Try
    End Sub


    ''' <summary>Implements the OnStartupComplete method of the IDTExtensibility2 interface. Receives notification that the host application has completed loading.</summary>
    ''' <param name='custom'>Array of parameters that are host application specific.</param>
    ''' <seealso class='IDTExtensibility2' />
    Public Sub OnStartupComplete(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete

        Try
            ' Startup-time counterpart of the AfterStartup branch in OnConnection. Exceptions are
            ' discarded so the host's startup is never interrupted.
            AddinKickOff()
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>Implements the OnBeginShutdown method of the IDTExtensibility2 interface. Receives notification that the host application is being unloaded.</summary>
    ''' <param name='custom'>Array of parameters that are host application specific.</param>
    ''' <seealso class='IDTExtensibility2' />
    Public Sub OnBeginShutdown(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

        ' Nothing to shut down if construction failed during connection.
        If AddInApp Is Nothing Then Return
        ' Set first, so status queries arriving during the shutdown steps below return without
        ' touching state that is being torn down.
        AddInApp.IsShuttingDown = True


        Try
            ' Shutdown work is followed by a UI yield and a half-second pause on the calling
            ' thread before control returns to the host. Any exception is swallowed, as the
            ' existing note explains.
            AddInApp.OnBeginShutdown()
            AddInApp.UIYield()
            System.Threading.Thread.Sleep(500)
        Catch ex As Exception
            'Dev10 fails on start and goes to a modal shutdown dialog without any reason.
            'this catches the any fatal crashes.. see it often crash when you exit dev studio a number of times in a row..
        End Try
    End Sub

    ''' <summary>Implements the QueryStatus method of the IDTCommandTarget interface. This is called when the command's availability is updated</summary>
    ''' <param name='commandName'>The name of the command to determine state for.</param>
    ''' <param name='neededText'>Text that is needed for the command.</param>
    ''' <param name='status'>The state of the command in the user interface.</param>
    ''' <param name='commandText'>Text requested by the neededText parameter.</param>
    ''' <seealso class='Exec' />
    Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As vsCommandStatusTextWanted, ByRef status As vsCommandStatus, ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus
        Try
            ' Replace strips the ProgId prefix wherever it occurs, leaving the short name the
            ' lists below compare against, for example "ToolsResetUI".
            Dim cmdNoPrefix As String = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")
            ' These early returns leave status as the host supplied it, so the command keeps
            ' whatever default state the host gives it.
            If AddInApp Is Nothing Then
                Return
            End If

            If AddInApp.IsShuttingDown Then
                Return
            End If


            ' Commands here are enabled even before UIIsSet is true and even when the
            ' configuration is invalid. That keeps configuration, reset, help and home commands
            ' reachable while the rest of the add-in is unusable.
            Dim buildOrderList As New List(Of String)(New String() {"ToolsConfigurationManager", "PlatformExplorer", "ToolsPlatformExplorer", "ToolsResetUI", "ToolsVisualMicroHome", "ToolsVisualMicroHelp", "VisualMicroHome", "VisualMicroHelp"})
            If buildOrderList.IndexOf(cmdNoPrefix) > -1 Then
                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                Return
            End If

            ' The upgrade command is the reverse of most others: it is shown and enabled only
            ' while DebugToolEnabled is false, and it stays supported but hidden once that flag is
            ' true.
            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.ToolsBUYUpgrade" Then
                If Not AddInApp.DebugToolEnabled Then
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                Else
                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                End If
                Return
            End If

            ' Until the user interface has been built, remaining commands return here with the
            ' host's default status.
            If Not AddInApp.UIIsSet Then
                Return
            End If

            ' Only plain status queries are answered. A request for text, or a command without the
            ' ProgId prefix, falls to the Else branch and is reported unsupported.
            If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
                If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") = 0 Then
                    ' With an invalid configuration every prefixed command is hidden except the
                    ' applications combo, which is kept because its list then offers only the
                    ' configuration entry.
                    If commandName.IndexOf("MicroAppsComboBox") = -1 Then
                        If AddInApp.VMConfigIsNotValid Then
                            status = vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If
                    End If
                    ' Dynamic menu commands share a base name followed by an underscore and a
                    ' value. Cutting at the first underscore gives the base, for example
                    ' "SerialPort_COM3" becomes "SerialPort" and "ToolsProgrammer_usbasp" becomes
                    ' "ToolsProgrammer", while a name without an underscore is kept whole.
                    Dim cmdTag As String = cmdNoPrefix
                    If cmdTag.IndexOf("_") > -1 Then
                        cmdTag = cmdTag.Substring(0, cmdTag.IndexOf("_"))
                    End If


                    '//////////////////// picker items, always enabled
                    Dim pick As Boolean = False


                    ' Base names of menu and toolbar items that are handled entirely inside the
                    ' block below, which always returns. They therefore never reach the
                    ' sketch-project checks further down.
                    Dim pickerItems() As String = New String() {"BoardOption", "ToolsVerboseMessages", "ToolsCompilerWarnings", "ToolsTutorialMode", "ToolsDefaultDebugBreakPause", _
                                "RecentArduinoProjectsMRU", "ArduinoSerialPortsComboBox", "ArduinoBoardsComboBox", _
                                "SerialPort", "LibFolder", "LibFolderUser", "OtherSerialPort", "Board", _
                                "ToolsProgrammer", "ToolsSetUploadUsingProgrammer", "ToolsSerialMonitor", "ToolsSerialMonitor2", "ToolsBurnBootloader", "ToolsPlatformExplorer", _
                                "SerialMonitor", "PlatformExplorer", "ToolsResetUI", "ToolsReloadCurrentCore", "SolutionNewArduinoSketch", "SolutionOpenArduinoSketch", _
                                "SolutionAddExistingArduinoSketch", "FileAddNewArduinoSketch", "FileAddExistingArduinoSketch", "StandardNewArduinoSketch", "MicroAppsComboBox", "ToolsBUYUpgrade", _
                                "ToolsConfigurationManager", "ToolsAlwaysUseDebugger", "ToolsActiveDebugState", "ToolsAutHideBoardsBarUI", "ToolsAutHideSerialBarUI", "StandardAddItemLibsMenu", _
                                "StandardAddItemLibsMenuArduino", "StandardAddItemLibsMenuUser"}

                    ' Each matching item starts as supported and enabled. The checks below then
                    ' hide it, grey it out, or add the latched flag the host draws as a check
                    ' mark.
                    If Array.IndexOf(pickerItems, cmdTag) >= 0 Then
                        '//////////////////// picker items, always enabled
                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        If cmdNoPrefix = "MicroAppsComboBox" Then
                            If Not AddInApp.DebugToolEnabled Then
                            End If
                        End If


                        ' The three library menus are hidden but still supported when no project
                        ' is active in the solution. If ActiveSolutionProjects throws, the item
                        ' keeps the enabled state set above.
                        If cmdNoPrefix = "StandardAddItemLibsMenu" Or cmdNoPrefix = "StandardAddItemLibsMenuArduino" Or cmdNoPrefix = "StandardAddItemLibsMenuUser" Then
                            ' some code that stops by lib menu from being selectable when you havent open a project 
                            Try
                                If (_applicationObject.ActiveSolutionProjects.Length = 0) Then
                                    status = vsCommandStatus.vsCommandStatusInvisible Or vsCommandStatus.vsCommandStatusSupported
                                    Return
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                    Return
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        ' With no port selected the serial monitor is left supported without the
                        ' enabled flag, so it shows greyed out rather than hidden.
                        If cmdNoPrefix = "ToolsSerialMonitor" Or cmdNoPrefix = "ToolsSerialMonitor2" Then
                            If AddInApp.SelectedPort = "" Then
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If


                        ' Adding the latched value to Supported|Enabled sets the latched bit,
                        ' because that bit is not already set at this point.
                        If cmdNoPrefix = "ToolsSetUploadUsingProgrammer" Then
                            If AddInApp.AppSettings.ProgrammerUploadUsing Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        ' The order of these two checks matters. If DebugToolEnabled is false,
                        ' status is replaced by Supported alone, which drops both the check mark
                        ' and the enabled flag set just before.
                        If cmdNoPrefix = "ToolsAutHideBoardsBarUI" Then
                            If AddInApp.AppSettings.AutoHideBoardsBar Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                            If Not AddInApp.DebugToolEnabled Then
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If

                        End If

                        If cmdNoPrefix = "ToolsAutHideSerialBarUI" Then
                            If AddInApp.AppSettings.AutoHideSerialBar Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                            If Not AddInApp.DebugToolEnabled Then
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If


                        ' Only the entry whose suffix equals the selected programmer name is
                        ' checked. For example "ToolsProgrammer_usbasp" is latched when
                        ' SelectedProgrammerName is "usbasp".
                        If cmdNoPrefix.IndexOf("ToolsProgrammer_") = 0 Then
                            Dim pName As String = "ToolsProgrammer_" + AddInApp.SelectedProgrammerName
                            If cmdNoPrefix = pName Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        ' With the debug tool unavailable this option is shown disabled. Otherwise
                        ' it is checked when DebuggerAutoEnable is true.
                        If cmdNoPrefix = "ToolsAlwaysUseDebugger" Then
                            If AddInApp.DebugToolEnabled Then
                                If AddInApp.AppSettings.DebuggerAutoEnable Then
                                    status = status + vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If
                        ' The check mark here is inverted: it is latched when
                        ' MicroDebugDefaultBreakPause is false.
                        If cmdNoPrefix = "ToolsDefaultDebugBreakPause" Then
                            If AddInApp.DebugToolEnabled Then
                                If Not AddInApp.AppSettings.MicroDebugDefaultBreakPause Then
                                    status = status + vsCommandStatus.vsCommandStatusLatched
                                End If
                            Else
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        If cmdNoPrefix = "ToolsVerboseMessages" Then
                            If AddInApp.AppSettings.CompilerVerbose Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If
                        If cmdNoPrefix = "ToolsCompilerWarnings" Then
                            If AddInApp.AppSettings.CompilerVerboseWarnings Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                            If Not AddInApp.DebugToolEnabled Then
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If

                        ' The debug state button is visible while a debug listener reports debug
                        ' mode or while the host debugger is outside design mode, and it is hidden
                        ' otherwise. The toolbar button's own Enabled flag is also forced on when
                        ' it is shown. This branch always returns.
                        If cmdNoPrefix = "ToolsActiveDebugState" Then
                            If Not AddInApp.ActiveDebugListener Is Nothing Then
                                Try
                                    If AddInApp.ActiveDebugListener.InDebugMode Or Not (_applicationObject.Debugger.CurrentMode = dbgDebugMode.dbgDesignMode) Then
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                        If Not AddInApp.BtnDebugActiveState Is Nothing Then
                                            Try
                                                AddInApp.BtnDebugActiveState.Enabled = True
                                            Catch ex As Exception
                                            End Try
                                        End If

                                    Else
                                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    End If
                                    Return
                                Catch ex As Exception
                                    '':: on load of visual studio these lines fail when the debugger tool window has not been opened yet
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                    Return
                                End Try
                            Else
                                ' Without a listener, only the host debugger mode decides whether
                                ' the button is shown.
                                If (_applicationObject.Debugger.CurrentMode <> dbgDebugMode.dbgDesignMode) Then
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                    If Not AddInApp.BtnDebugActiveState Is Nothing Then
                                        Try
                                            AddInApp.BtnDebugActiveState.Enabled = True
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End If

                            End If
                            Return
                        End If
                        ' Checked when MicroTutorialMode is true in the app settings.
                        If cmdNoPrefix = "ToolsTutorialMode" Then
                            If AddInApp.AppSettings.MicroTutorialMode Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If


                        If cmdNoPrefix.IndexOf("SerialPort_") = 0 Then
                            Dim pName As String = "SerialPort_" + AddInApp.SelectedPort.Replace(".", "_")
                            If cmdNoPrefix = pName Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        ' Board entries are compared in macro-friendly form. Only the entry whose
                        ' name equals the DefaultBoard name, passed through
                        ' MakeMacroFriendlyBoardName, gets the check mark.
                        If cmdNoPrefix.IndexOf("Board_") = 0 Then
                            Dim pName As String = "Board_" + AddInApp.MakeMacroFriendlyBoardName(AddInApp.DefaultBoard.BoardName)

                            If cmdNoPrefix = pName Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If

                        End If
                        ' A board option menu is marked unsupported when its name, turned back
                        ' from macro-friendly form, is not a key among the selected board
                        ' platform's custom menus. It stays enabled when the platform or its menus
                        ' are Nothing.
                        If cmdNoPrefix.IndexOf("BoardOption_") = 0 Then

                            Dim cbname As String = cmdNoPrefix.Replace("BoardOption_", "")
                            Dim items As Dictionary(Of String, String) = Nothing
                            Dim vmb As Board = AddInApp.SketchEditor.SelectedBoard
                            If Not vmb.TargetPlatform Is Nothing AndAlso Not vmb.TargetPlatform.CustomMenus Is Nothing Then


                                items = vmb.TargetPlatform.CustomMenus.getValues

                                Dim s1 As String = AddInApp.RevertMacroFriendlyBoardName(cbname)
                                If items.ContainsKey(s1) Then
                                Else
                                    status = vsCommandStatus.vsCommandStatusUnsupported
                                End If

                            End If
                            Return
                        End If


                        ' Library folder entries get the invisible flag added when no project is
                        ' active. Entries containing "_VMP_" are also hidden unless the lowercased
                        ' command name ends with the current platform name. Only the command name
                        ' is lowercased, so the current name matches only when it is already
                        ' lowercase, and an empty current name hides nothing.
                        If cmdNoPrefix.IndexOf("LibFolder_") = 0 Or cmdNoPrefix.IndexOf("LibFolderUser_") = 0 Then
                            ' some code that stops by lib menu from being selectable when you havent open a project 
                            Try
                                If (_applicationObject.ActiveSolutionProjects.Length = 0) Then
                                    status = status Or vsCommandStatus.vsCommandStatusInvisible
                                End If

                                If cmdNoPrefix.IndexOf("_VMP_") > 0 Then
                                    Dim current As String = ""
                                    If Not AddInApp.SketchEditor Is Nothing Then
                                        ' The platform name comes from the sketch editor's
                                        ' selected board when an editor exists, and from the
                                        ' add-in's default board otherwise.
                                        current = AddInApp.SketchEditor.SelectedBoard.get("vm.platformname.name")
                                    Else
                                        current = AddInApp.DefaultBoard.get("vm.platformname.name")
                                    End If
                                    If current <> "" AndAlso Not cmdNoPrefix.ToLower.EndsWith(current) Then
                                        status = status Or vsCommandStatus.vsCommandStatusInvisible
                                    End If
                                End If

                                Return
                            Catch ex As Exception
                            End Try

                        End If

                        ' Every picker item ends here, whatever the checks above did, so none of
                        ' them reach the sketch-project rules below.
                        Return
                    End If

                    '////////////////////////// added for sketch items only after here
                    Dim menuActive As Boolean = False
                    ' If the project lookup throws, SketchProj stays false and all sketch-only
                    ' commands below are treated as if no sketch project were active.
                    Dim SketchProj As Boolean = False
                    Try
                        Dim h = AddInApp.ActiveOrStartUpProject
                        SketchProj = AddInApp.IsSketchProject(AddInApp.ActiveOrStartUpProject)
                    Catch ex As Exception
                    End Try
                    menuActive = SketchProj


                    ' The debug tool launcher is enabled only when the active sketch project's
                    ' board defines a non-empty debug.tool property and the debug tool is enabled.
                    ' In every other case it is hidden.
                    If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchLaunchDebugTool" Then
                        Dim onlyWithDebugger As Boolean = False
                        If menuActive Then
                            'attempt to load the boards object early
                            If Not String.IsNullOrEmpty(AddInApp.SketchEditor.SelectedBoard.get("debug.tool")) Then
                                onlyWithDebugger = True
                            End If
                        End If
                        If onlyWithDebugger And AddInApp.DebugToolEnabled Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Return
                    End If

                    ' Shown only when the default board's upload.via_ssh property is exactly
                    ' "true". A missing property makes the call throw, and the catch then hides
                    ' the command. With the debug tool disabled the command is shown greyed out.
                    If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadWwwFiles" Then
                        If menuActive Then
                            Try
                                If AddInApp.DefaultBoard.get("upload.via_ssh").Equals("true") Then
                                    status = vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported
                                    If Not AddInApp.DebugToolEnabled Then
                                        status = vsCommandStatus.vsCommandStatusSupported
                                    End If
                                Else
                                    status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                                End If
                            Catch ex As Exception
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                            End Try
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Return
                    End If

                    ' Enabled for a sketch project, greyed out when the debug tool is disabled,
                    ' and hidden when no sketch project is active.
                    If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadLastBuild" Then
                        If menuActive Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                            If Not AddInApp.DebugToolEnabled Then
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Return
                    End If

                    ' These two commands share the StandardAddItem prefix but are checked first,
                    ' so they only need an active project, not a sketch project. Otherwise the
                    ' generic rule below would apply to them.
                    Try
                        If _applicationObject.ActiveSolutionProjects.Length > 0 Then
                            If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemShowAllFiles" Or commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemImportAllFiles" Then
                                status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                                If Not AddInApp.DebugToolEnabled Then
                                    status = vsCommandStatus.vsCommandStatusSupported
                                End If
                                Return
                            End If


                        End If
                    Catch ex As Exception
                    End Try

                    ' Other StandardAddItem commands also need the selected Solution Explorer
                    ' item's inner object to have exactly the project-node type name compared
                    ' here. Any other selection, or an exception while reading it, hides the
                    ' command.
                    If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItem") = 0 Then
                        If menuActive Then
                            Dim selItems As UIHierarchyItem = AddInApp.GetSelectedSolutionExplorerItem
                            Dim cpo As Object = Nothing
                            Try
                                If selItems.Object.Object.GetType().ToString() = "Atmel.CPPProjectSystem.CPPProjectNode" Then
                                    'extra safety
                                    cpo = selItems.Object.Object()
                                End If
                            Catch
                            End Try

                            If cpo Is Nothing Then
                                menuActive = False
                            End If
                        End If

                        If menuActive Then
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                        Else
                            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If

                        Return
                    End If

                    ' Any remaining prefixed command is enabled only for a sketch project.
                    ' Otherwise status stays at the host's default.
                    If SketchProj Then
                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
                    End If

                End If
            Else
                ' Text requests and commands without the ProgId prefix are reported unsupported.
                status = vsCommandStatus.vsCommandStatusUnsupported
            End If
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Alternates so that it never returns True twice in a row. After a True result, the next call
    ''' returns False and resets the toggle without drawing a number. Otherwise it draws a value and
    ''' returns True when that value is below 0.35. For example, draws of 0.2, then no draw, then
    ''' 0.7 give True, False, False.
    ''' </summary>
    Shared Function RandomCanDo() As Boolean
        If rNagged Then
            rNagged = False
            Return rNagged
        End If
        Dim val As Double = rNag.NextDouble()
        If val < 0.35F Then
            rNagged = True
        End If
        Return rNagged
    End Function

    ''' <summary>Implements the Exec method of the IDTCommandTarget interface. This is called when the command is invoked.</summary>
    ''' <param name='commandName'>The name of the command to execute.</param>
    ''' <param name='executeOption'>Describes how the command should be run.</param>
    ''' <param name='varIn'>Parameters passed from the caller to the command handler.</param>
    ''' <param name='varOut'>Parameters passed from the command handler to the caller.</param>
    ''' <param name='handled'>Informs the caller if the command was handled or not.</param>
    ''' <seealso class='Exec' />
    Public Sub Exec(ByVal commandName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec

        ' Set to true before the AddInApp and UIIsSet checks. A default execution that returns
        ' early is therefore still reported as handled, even though nothing was done.
        handled = False
        Try
            If (executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault) Then
                handled = True
                If AddInApp Is Nothing Then Return
                If Not AddInApp.UIIsSet Then Return

                If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") = 0 Then
                    Dim cmdNoPrefix As String = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")

                    ' Handled before the generic dispatch at the end. The "_1" command supplies
                    ' the list through varOut, and the base command receives the clicked entry in
                    ' varIn.
                    If commandName.IndexOf("RecentArduinoProjectsMRU") > -1 Then


                        'test code only
                        Dim recent() As String = New String(2) {}
                        recent(0) = "c:\file1.txt"
                        recent(1) = "c:\file2.txt"
                        recent(2) = "c:\file3.txt"

                        If commandName.IndexOf("_1") > -1 Then
                            'VarOut must be either a string array or a collection of strings
                            varOut = recent
                        Else
                            'VarIn represents the item id clicked. 
                            If Not varIn Is Nothing Then
                                Dim recentClicked As String = varIn
                                MsgBox(recentClicked)
                            End If
                        End If

                        Return
                    End If


                    ' The applications combo responds only when SketchBase reports applications.
                    ' Otherwise the request returns with varOut untouched.
                    If commandName.IndexOf("MicroAppsComboBox") > -1 Then
                        If SketchBase.HasMcuApps Then


                            If commandName.IndexOf("_1") > -1 Then
                                ' With an invalid configuration the list holds only the sentinel
                                ' entry, so the user's one option is to open the configuration
                                ' dialog.
                                If AddInApp.VMConfigIsNotValid Then
                                    Dim items As New List(Of String)
                                    items.Add(CONFIG_MANAGER_LIST_TEXT)
                                    varOut = items.ToArray

                                Else

                                    ' Captions are gathered once from the installed applications
                                    ' and cached, with the sentinel added last. Later list
                                    ' requests return the same cached array contents.
                                    If AppNamesComboListData Is Nothing Then
                                        AppNamesComboListData = New List(Of String)
                                        For Each mcu As MCUApplication In SketchBase.mcuApplications.InstalledApps.Values
                                            AppNamesComboListData.Add(mcu.getCaption())
                                        Next

                                        AppNamesComboListData.Add(CONFIG_MANAGER_LIST_TEXT)
                                    End If
                                    varOut = AppNamesComboListData.ToArray()
                                End If

                            Else
                                ' Not binds more loosely than Is and =, so this reads as varIn
                                ' IsNot Nothing.
                                If Not varIn Is Nothing = True Then
                                    Try
                                        ' Picking the sentinel opens the configuration dialog
                                        ' instead of switching application. varOut is then set to
                                        ' the current application caption so the combo displays
                                        ' that caption rather than the sentinel text.
                                        If varIn = CONFIG_MANAGER_LIST_TEXT Then

                                            Dim cpd As New AddinDialogs
                                            cpd.ConfigurePluginDialog()

                                            If cpd.AppConfigHasChanged Then
                                                AddInApp.McuAppConfigChanged = True
                                                AddInApp.OnAddInPropertiesChanged(New AddInToolsOptions)
                                            End If

                                            If Not SketchBase.CurrentMCUApplication Is Nothing Then
                                                varOut = SketchBase.CurrentMCUApplication.getCaption()
                                            End If


                                        Else
                                            ' The current board name and description are captured
                                            ' before switching, so the same board can be selected
                                            ' again in the new application. If no sketch editor is
                                            ' available they stay empty.
                                            Dim currentBoardName As String = ""
                                            Dim currentBoardDesc As String = ""
                                            Try
                                                currentBoardName = AddInApp.SketchEditor.SelectedBoard.BoardName
                                                currentBoardDesc = AddInApp.SketchEditor.SelectedBoard.BoardDesc
                                            Catch ex As Exception
                                            End Try

                                            ' The displayed caption is turned back into an
                                            ' application name before it is made current. That
                                            ' name is saved to settings as the last application
                                            ' used.
                                            SketchBase.setCurrentMcuApp(SketchBase.getAppNameFromCaption(varIn))
                                            AddInApp.AppSettings.LastApplicationName = SketchBase.CurrentMCUApplication.getName()

                                            varOut = SketchBase.CurrentMCUApplication.getCaption()
                                            ' The board list depends on the current application,
                                            ' so the cache is cleared and the next boards combo
                                            ' list request rebuilds it.
                                            BoardNamesComboListData = Nothing

                                            'actually lets try to keep the current board selected... 
                                            'lets only set a default if it is not possible to keep..
                                            Try
                                                ' The previously selected board is requested again
                                                ' by name. If that throws, the first board of the
                                                ' new application is selected instead. An empty
                                                ' captured name selects nothing here.
                                                If Not String.IsNullOrEmpty(currentBoardName) Then
                                                    AddInApp.ExecCmdBoardSelected("Board_" + currentBoardName, False, currentBoardDesc)
                                                End If
                                            Catch ex As Exception
                                                AddInApp.ExecCmdBoardSelected("Board_" + SketchBase.Boards.BoardsList.Item(0).BoardName, False, "")
                                            End Try

                                            AddInApp.SelectedPlatformChanged = True
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If


                                ' When neither varIn nor varOut is set, the host is asking for the
                                ' text to display. That is the current application caption, or one
                                ' of two setup prompts depending on whether the configuration is
                                ' invalid.
                                If (Not varIn Is Nothing Or Not varOut Is Nothing) Then
                                Else
                                    If Not SketchBase.CurrentMCUApplication Is Nothing Then
                                        varOut = SketchBase.CurrentMCUApplication.getCaption()
                                    Else
                                        If AddInApp.VMConfigIsNotValid Then
                                            varOut = "Ide Setup"
                                        Else

                                            varOut = "Setup Required"
                                        End If

                                    End If
                                End If

                            End If
                        End If
                        Return
                    End If


                    ' The command for the menu "cpu" arrives as "BoardOption_cpu" for a selection
                    ' or a display request, and as "BoardOption_cpu_1" for a list request. In that
                    ' last case the trailing "_1" is cut at its last occurrence and the menu's
                    ' captions are returned as the list.
                    If cmdNoPrefix.IndexOf("BoardOption_") = 0 Then
                        Dim items As Dictionary(Of String, String) = Nothing
                        Dim cbname As String = cmdNoPrefix.Replace("BoardOption_", "")
                        If cbname.EndsWith("_1") Then
                            cbname = cbname.Substring(0, cbname.LastIndexOf("_1"))
                            varOut = CType(AddInApp.VMBoardOptionsCurrentMenuItems.Item(cbname), Dictionary(Of String, String)).Values.ToArray

                        Else

                            ' there are two ways we store the currently selected option
                            ' in the app.ProjectVMBoard as its laid out at compile time
                            ' in the vmBoard at runtime based on its original sketchboard
                            ' they are not the same

                            If (varIn Is Nothing And varOut Is Nothing) Then
                                Dim currentCaption As String = CType(AddInApp.VMBoardOptionsCurrentMenuItems.Item(cbname), Dictionary(Of String, String)).Values.First

                                ' Display request: the stored option key for the default board is
                                ' read, defaulting to the menu's first key, and is then mapped to
                                ' its caption through the same dictionary. Without a default board
                                ' the first caption is shown.
                                If Not AddInApp.DefaultBoard Is Nothing Then
                                    Dim skVal As String = AddInApp.AppSettings.BoardCustomMenuOptionGetValue(AddInApp.DefaultBoard, cbname, CType(AddInApp.VMBoardOptionsCurrentMenuItems.Item(cbname), Dictionary(Of String, String)).Keys.First)
                                    skVal = AddInApp.VMBoardOptionsCurrentMenuItems.Item(cbname).get(skVal)

                                    varOut = skVal

                                Else
                                    varOut = CType(AddInApp.VMBoardOptionsCurrentMenuItems.Item(cbname), Dictionary(Of String, String)).Values.First

                                End If

                            Else
                                ' Selection: the picked caption is mapped back to its option key
                                ' through the key/value map. The key is saved against the default
                                ' board, and a project refresh is flagged.
                                If Not varIn Is Nothing = True Then
                                    Dim value As String = AddInApp.VMBoardOptionsCurrentMenuItemsKeyValueMap.Item(cbname).get(CStr(varIn))

                                    AddInApp.AppSettings.BoardCustomMenuOptionSaveValue(AddInApp.DefaultBoard, cbname, value)
                                    AddInApp.ProjectIntelliRefreshRequired = True
                                End If
                            End If

                        End If
                        Return
                    End If

                    If commandName.IndexOf("ArduinoBoardsComboBox") > -1 Then
                        ' With no boards loaded, a display request gets an explanatory message,
                        ' which is also copied into the combo tooltip when it differs. Both list
                        ' and selection requests return here without changing anything.
                        If SketchBase.Boards.BoardsList.Count = 0 Then

                            If varIn Is Nothing = True And varOut Is Nothing = True Then
                                varOut = "0 boards. Please configure a valid ide location. See http://www.visualmicro.example/page/User-Guide.aspx"
                                If AddInApp.TorveZaToolBarBoardsCombo.TooltipText <> varOut Then
                                    AddInApp.TorveZaToolBarBoardsCombo.TooltipText = varOut
                                End If

                            End If
                            Return
                        End If
                        ' Built from SketchBase.BoardNames on first use and kept until an
                        ' application switch clears it.
                        If BoardNamesComboListData Is Nothing Then
                            BoardNamesComboListData = SketchBase.BoardNames.ToArray
                        End If
                        If commandName.IndexOf("_1") > -1 Then
                            varOut = BoardNamesComboListData
                        Else
                            If Not varIn Is Nothing = True Then
                                Dim sel As String = CType(varIn, String)
                                ' The picked description's position in the cached array is used as
                                ' an index into BoardsList, so both must list boards in the same
                                ' order. A description not found gives index -1.
                                Dim nb As Board = SketchBase.Boards.BoardsList(Array.IndexOf(BoardNamesComboListData, sel))
                                If Not nb Is Nothing Then
                                    AddInApp.ExecCmdBoardSelected("Board_" + nb.BoardName, False, "")
                                End If
                            End If
                        End If
                        ' Display request: shows the add-in's default board description, falling
                        ' back to the SketchBase default board. The same text is copied into the
                        ' combo tooltip.
                        If (Not varIn Is Nothing Or Not varOut Is Nothing) Then
                        Else
                            If Not AddInApp.DefaultBoard Is Nothing Then
                                varOut = AddInApp.DefaultBoard.BoardDesc
                            Else
                                varOut = SketchBase.DefaultBoard.BoardDesc
                            End If

                            Try
                                If Not AddInApp.TorveZaToolBarBoardsCombo Is Nothing Then
                                    AddInApp.TorveZaToolBarBoardsCombo.TooltipText = varOut
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        Return
                    End If

                    If commandName.IndexOf("ArduinoSerialPortsComboBox") > -1 Then
                        ' List request. Labels from network discovery are used when discovery is
                        ' available and allowed in settings. Otherwise the list is friendly COM
                        ' port names or raw port names, depending on the ComFriendlyPortNames
                        ' setting. An exception leaves varOut unset.
                        If commandName.IndexOf("_1") > -1 Then
                            Dim selectedIndex As Integer = -1


                            Try
                                If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    varOut = AddInApp.lastBoardPortLabels.ToArray
                                Else
                                    If AddInApp.AppSettings.ComFriendlyPortNames Then
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray()
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                        Else
                            If Not varIn Is Nothing Then
                                Dim portSelected As String = CType(varIn, String)

                                ' Selection: the picked text must be mapped back to a real port
                                ' name by its position in the list that supplied it. For example,
                                ' the label at index 2 becomes lastBoardPortNames(2). Text not
                                ' found in that list is ignored and the command is reported
                                ' handled.
                                If SketchBase.discoveryManagerAvailable() And AddInApp.AppSettings.AllowNetworkDiscovery Then
                                    Dim id As Integer = AddInApp.lastBoardPortLabels.IndexOf(portSelected)
                                    If id > -1 Then
                                        portSelected = AddInApp.lastBoardPortNames(id)
                                    Else
                                        handled = True
                                        Return
                                    End If
                                Else
                                    If AddInApp.AppSettings.ComFriendlyPortNames Then
                                        Dim id As Integer = AddInSerial.PortListFriendlyNames.IndexOf(portSelected)
                                        If id > -1 Then
                                            portSelected = AddInSerial.SerialPorts(id)
                                        Else
                                            handled = True
                                            Return
                                        End If
                                    End If
                                End If
                                ' Dots are turned into underscores so the name matches the
                                ' SerialPort_ form QueryStatus compares against.
                                AddInApp.ExecCmdSerialPortSelected("SerialPort_" + portSelected.Replace(".", "_"))
                            End If


                            ' Display request: shows the selected port. While the ports combo
                            ' tooltip still holds its "Serial Ports" default, it is replaced with
                            ' the matching discovery label, or with the port name when no label
                            ' matches.
                            If (Not varIn Is Nothing Or Not varOut Is Nothing) Then
                            Else
                                If Not AddInApp.SelectedPort Is Nothing Then
                                    varOut = AddInApp.SelectedPort
                                    Try
                                        Try
                                            If Not (AddInApp.TorveZaToolBarPortsCombo Is Nothing) Then
                                                'allows remote ips to be specified as a commport in the users platform.txt file
                                                If AddInApp.TorveZaToolBarPortsCombo.TooltipText = "Serial Ports" Then
                                                    Dim id As Integer = Array.IndexOf(AddInApp.lastBoardPortNames, AddInApp.SelectedPort)
                                                    If id > -1 Then
                                                        AddInApp.TorveZaToolBarPortsCombo.TooltipText = AddInApp.lastBoardPortLabels.Item(id)
                                                    Else
                                                        'this happens because of the way com port names fail to get listed sometimes on win10.
                                                        'we are trying to set a selected port before the port is discoverable via the vm method above, 
                                                        'so we simply fall back and use the commport name as a proxy label.
                                                        AddInApp.TorveZaToolBarPortsCombo.TooltipText = varOut
                                                    End If
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try

                                    Catch ex As Exception
                                    End Try

                                End If
                            End If
                        End If

                        ' Port combo requests are always reported handled, including those that
                        ' failed inside the inner Try blocks.
                        handled = True
                        Return
                    End If

                    AddInApp.traceMessage("ExecCommand: " + commandName)

                    ' Every other prefixed command is passed by full name to ExecCmd. A result of
                    ' -1 is reported to the host as not handled, and any other value as handled.
                    Dim result As Integer = AddInApp.ExecCmd(commandName)
                    If result = -1 Then
                        handled = False
                    Else
                        handled = True
                    End If

                End If
            End If
        Catch
        End Try
    End Sub

End Class
