' Holds the add-in's shared IDE state: the automation event sinks, cached output window panes,
' command bar and menu references, and the board, port and programmer selections. Selections are
' stored through AppSettings. DefaultBoard restores the last board by name, SelectedPort writes
' through defaultPort to ComLastPort, and SelectedProgrammerName maps straight to a setting.
' SelectedBoard reads a project's stored application, package, platform and board names, switches
' the target platform through setCurrentTargetPlatform, and falls back to DefaultBoard. Status bar
' text is remembered so it can be redrawn later, and the shutdown paths stop the UI timer and end
' the serial viewers before UI cleanup.
Imports Microsoft.VisualStudio.CommandBars
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Diagnostics


Imports Extensibility
Imports EnvDTE
Imports EnvDTE80

Imports VB = Microsoft.VisualBasic
Imports System.Collections
Imports System.Windows.Forms
Imports Visual.Micro.Utils
Imports Visual.Micro.TorneZaAPI


Partial Public Class AddInApp
    Inherits TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


    Private HasNotifiedUserPortDiscoveryError As Boolean

    Private testmode As Boolean

    Private events2 As EnvDTE80.Events2
    ''' <summary>
    ''' The automation event objects are kept in fields so their handlers stay connected; an event
    ''' object held only in a local can be collected, and its handlers then stop firing.
    ''' </summary>
    <ContextStatic> WithEvents _WindowEvents As WindowEvents
    <ContextStatic> WithEvents _WindowVisibilityEvents As WindowVisibilityEvents
    <ContextStatic> WithEvents _SolutionSelectionEvents As SelectionEvents
    <ContextStatic> WithEvents _DocEvents As DocumentEvents
    <ContextStatic> WithEvents _ProjectItemsEvents As ProjectItemsEvents
    <ContextStatic> WithEvents _AppEvents As SolutionEvents
    <ContextStatic> WithEvents _ProjectsEvents As ProjectsEvents
    <ContextStatic> WithEvents _CmdEvents As CommandEvents


    Friend SilentFileOpen As Boolean
    Public DebugerStarterDelegate As DebugerStarter

    Delegate Sub DebugerStarter(ByVal Project As Project, ByVal PSUploaded As ProgramConfiguration.ProgramSettings)

    ''' <summary>
    ''' Settings of the last upload. DebugerStarterHandler reads this field and clears it in its
    ''' Finally block, so it must be assigned before that handler runs.
    ''' </summary>
    Friend PSUploaded As ProgramConfiguration.ProgramSettings

    ''' <summary>
    ''' Wraps the IDE main window's HWnd so this object can be passed as the owner of WinForms
    ''' dialogs through IWin32Window.
    ''' </summary>
    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Dim hwnd As IntPtr = New IntPtr(_applicationObject.MainWindow.HWnd)
            Return hwnd
        End Get
    End Property

    Public ReadOnly Property winOwner() As System.Windows.Forms.IWin32Window
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Takes no arguments so it can be invoked as a plain callback. The project comes from
    ''' StartupOrActiveProject and the settings from PSUploaded. Errors go to a message box.
    ''' PSUploaded is cleared on success and on failure, so a second call without a new upload
    ''' passes Nothing.
    ''' </summary>
    Sub DebugerStarterHandler()

        Try
            OpenOrReStartDebuggerAfterUpload(StartupOrActiveProject, PSUploaded)
        Catch ex As Exception
            MsgBox("Error in main thread debug start handler" + vbCrLf + ex.Message)
        Finally
            PSUploaded = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' True only when no MCU applications are installed. For example, an InstalledApps count of 0
    ''' gives True, and any other count gives False.
    ''' </summary>
    Public ReadOnly Property VMConfigIsNotValid() As Boolean
        Get
            If SketchBase.mcuApplications.InstalledApps.Count = 0 Then Return True
            Return False
        End Get
    End Property


    Private VMProjEventsDisabled As Boolean
    Private BoardOptionsBarControlsList As Dictionary(Of String, CommandBarControl)

    Friend ActiveDebugListener As DebugListener

    Friend StartUpUIError As Boolean
    Friend IsShuttingDown As Boolean

    ''' <summary>
    ''' Clears the remembered text without touching the status bar itself, unlike
    ''' ClearStatusbarMessage, which also redraws.
    ''' </summary>
    Friend Sub ResetLastStatusBarMessage()
        _lastStatusBarMessage = ""
    End Sub

    Private _FoundBars As Hashtable


#Region "AddIn Properties"


    Friend ReadOnly Property ProductManager As Utils.LicenseShared.ActivationManager
        Get
            Return SketchBase.ProductManager
        End Get
    End Property

    Private _ProductManager As Utils.LicenseShared.ActivationManager


    ''' <summary>
    ''' Loaded lazily, and only when no board is cached and a last board name was saved. The saved
    ''' application is made current first, so the board name is looked up after the app switch. An
    ''' exception is swallowed; if it happens before _defaultBoard is stored, the field stays
    ''' Nothing and the next read tries again.
    ''' </summary>
    Friend Property DefaultBoard() As TorneZaAPI.Board
        Get

            If (_defaultBoard Is Nothing) AndAlso AppSettings.LastBoardName <> "" Then
                Try
                    Dim appName As String = ""
                    Dim platformName As String = ""
                    Dim packageName As String = ""

                    If AppSettings.LastApplicationName <> "" Then
                        appName = AppSettings.LastApplicationName
                        SketchBase.setCurrentMcuApp(appName)
                    End If

                    SketchEditor.SelectBoardByName(AppSettings.LastBoardName)

                    _defaultBoard = SketchEditor.SelectedBoard
                    OnQueryUICurrentBoardChanged(_defaultBoard)
                Catch ex As Exception

                End Try
            End If

            Return _defaultBoard
        End Get
        Set(ByVal value As TorneZaAPI.Board)
            ' Returns early when the same board is assigned, so the saved LastBoardName is not
            ' rewritten. Otherwise it caches the board and persists its BoardName.
            If (_defaultBoard IsNot Nothing) Then
                If (_defaultBoard.Equals(value)) Then Return
            End If
            _defaultBoard = value
            AppSettings.LastBoardName = value.BoardName
        End Set
    End Property

    ''' <summary>
    ''' The port chosen in this session wins. When none is set, the getter falls back to the
    ''' persisted ComLastPort.
    ''' </summary>
    Friend Overloads Property SelectedPort() As String
        Get
            If (_SelectedPort <> "") Then Return _SelectedPort
            Return defaultPort
        End Get

        Set(ByVal Value As String)
            ' Empty or Nothing values are ignored, so a port can be replaced but never cleared.
            ' For example, setting "COM3" stores COM3 in both _SelectedPort and ComLastPort, and
            ' the toolbar tooltip shows either the friendly name or "COM3". Toolbar errors are
            ' swallowed so a missing combo never blocks the port change.
            If Value <> "" And Not Value Is Nothing Then
                _SelectedPort = Value
                defaultPort = Value
                Try
                    Try
                        If (VMicroToolBarPortsCombo IsNot Nothing) Then
                            If (AppSettings.ComFriendlyPortNamesOnMenus) Then
                                Dim s As String = SerialPortHelper.GetNiceName(Value, True)
                                VMicroToolBarPortsCombo.TooltipText = s
                            Else
                                VMicroToolBarPortsCombo.TooltipText = Value
                            End If
                        End If
                    Catch er As Exception
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' The persisted last port. It uses the same empty guard as SelectedPort, so a blank value
    ''' never overwrites the stored one.
    ''' </summary>
    Private Property defaultPort() As String
        Get
            Return AppSettings.ComLastPort
        End Get
        Set(ByVal Value As String)
            If Value <> "" And Not Value Is Nothing Then
                AppSettings.ComLastPort = Value
            End If
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Shows 90 of 100 on the status bar progress, removes the progress bar at once, then starts
    ''' the save animation, which is left running.
    ''' </summary>
    Sub ProgressExample()
        Dim vsStatusBar As EnvDTE.StatusBar
        vsStatusBar = _applicationObject.StatusBar
        vsStatusBar.Progress(True, "doing something", 90, 100)
        vsStatusBar.Progress(False, "", 0, 0)
        vsStatusBar.Animate(True, EnvDTE.vsStatusAnimation.vsStatusAnimationSave)
    End Sub

    ''' <summary>
    ''' Created lazily and cached. Item throws when no pane has that name, so the exception is
    ''' swallowed and the code falls through to Add. Later reads then reuse the same pane. Unlike
    ''' the debug and build panes, this getter does not make the output window visible.
    ''' </summary>
    Private ReadOnly Property TraceOutputWindowPane() As EnvDTE.OutputWindowPane
        Get
            If _TraceOutputWindowPane Is Nothing Then
                Dim win As Window
                win = App.Windows.Item(Constants.vsWindowKindOutput)
                Dim outputWindow As OutputWindow
                outputWindow = win.Object
                Try
                    _TraceOutputWindowPane = outputWindow.OutputWindowPanes.Item("Micro System Trace")
                Catch ex As Exception
                End Try
                If _TraceOutputWindowPane Is Nothing Then
                    _TraceOutputWindowPane = outputWindow.OutputWindowPanes.Add("Micro System Trace")
                End If
            End If
            Return _TraceOutputWindowPane
        End Get
    End Property

    ''' <summary>
    ''' Makes the output window visible before it finds or creates the "Micro Debug Message" pane.
    ''' Lookup and caching follow the same pattern as TraceOutputWindowPane.
    ''' </summary>
    Private ReadOnly Property DebugTextMsgOutputWindowPane() As EnvDTE.OutputWindowPane
        Get
            If _DebugTextMsgWindowPane Is Nothing Then
                Dim win As EnvDTE80.Window2
                win = App.Windows.Item(Constants.vsWindowKindOutput)
                win.Visible = True
                Dim outputWindow As OutputWindow
                outputWindow = win.Object
                Try
                    _DebugTextMsgWindowPane = outputWindow.OutputWindowPanes.Item("Micro Debug Message")
                Catch ex As Exception
                End Try
                If _DebugTextMsgWindowPane Is Nothing Then
                    _DebugTextMsgWindowPane = outputWindow.OutputWindowPanes.Add("Micro Debug Message")
                End If
            End If
            Return _DebugTextMsgWindowPane
        End Get
    End Property
    ''' <summary>
    ''' Same find-or-add pattern as the other panes, and it also shows the output window before the
    ''' lookup.
    ''' </summary>
    Private ReadOnly Property DebugTraceOutputWindowPane() As EnvDTE.OutputWindowPane
        Get
            If _DebugTraceOutputWindowPane Is Nothing Then
                Dim win As EnvDTE80.Window2
                win = App.Windows.Item(Constants.vsWindowKindOutput)
                win.Visible = True
                Dim outputWindow As OutputWindow
                outputWindow = win.Object
                Try
                    _DebugTraceOutputWindowPane = outputWindow.OutputWindowPanes.Item("Micro Debug Trace")
                Catch ex As Exception
                End Try
                If _DebugTraceOutputWindowPane Is Nothing Then
                    _DebugTraceOutputWindowPane = outputWindow.OutputWindowPanes.Add("Micro Debug Trace")
                End If
            End If
            Return _DebugTraceOutputWindowPane
        End Get
    End Property
    ''' <summary>
    ''' Like TraceOutputWindowPane, this getter leaves the output window's visibility unchanged.
    ''' </summary>
    Private ReadOnly Property DisassemblyOutputWindowPane() As EnvDTE.OutputWindowPane
        Get
            If _DisassemblyOutputWindowPane Is Nothing Then
                Dim win As EnvDTE80.Window2
                win = App.Windows.Item(Constants.vsWindowKindOutput)
                Dim outputWindow As OutputWindow
                outputWindow = win.Object
                Try
                    _DisassemblyOutputWindowPane = outputWindow.OutputWindowPanes.Item("Micro Disassembly")
                Catch ex As Exception
                End Try
                If _DisassemblyOutputWindowPane Is Nothing Then
                    _DisassemblyOutputWindowPane = outputWindow.OutputWindowPanes.Add("Micro Disassembly")
                End If
            End If
            Return _DisassemblyOutputWindowPane
        End Get
    End Property
    ''' <summary>
    ''' Shows the output window. When a new "Micro Build" pane has to be added, UIYield is called
    ''' afterwards; it is not called when the pane already exists.
    ''' </summary>
    Private ReadOnly Property CompilerOutputWindowPane() As EnvDTE.OutputWindowPane
        Get
            If _CompilerOutputWindowPane Is Nothing Then

                Dim win As EnvDTE80.Window2
                win = App.Windows.Item(Constants.vsWindowKindOutput)
                win.Visible = True
                Dim outputWindow As OutputWindow
                outputWindow = win.Object
                Try
                    _CompilerOutputWindowPane = outputWindow.OutputWindowPanes.Item("Micro Build")
                Catch ex As Exception
                End Try
                If _CompilerOutputWindowPane Is Nothing Then
                    _CompilerOutputWindowPane = outputWindow.OutputWindowPanes.Add("Micro Build")
                    UIYield()
                End If
            End If
            Return _CompilerOutputWindowPane
        End Get
    End Property
    ''' <summary>
    ''' Ignores its argument and returns the single SketchEditor for every project.
    ''' </summary>
    Private ReadOnly Property ProjectEditor(ByVal oProject As EnvDTE.Project) As TorneZaAPI.SketchEditor
        Get
            Return SketchEditor
        End Get
    End Property

    ''' <summary>
    ''' Builds a key of the form app|package|platform; for example, "a", "p", "x" gives "a|p|x". An
    ''' unchanged key returns False and does nothing. When the key changes but the app name is the
    ''' same, SelectedPlatformChangedOnly is set; otherwise SelectedPlatformChanged is set. This
    ''' method only ever sets those flags to True. A True result tells the caller that any cached
    ''' board index is stale.
    ''' </summary>
    Private Function setCurrentTargetPlatform(appName As String, packageName As String, platformName As String) As Boolean
        Dim appPlatformKey As String = appName & "|" & packageName & "|" & platformName
        If Me.SelectedAppPlatformKey <> appPlatformKey Then
            If Me.SelectedAppKey = appName Then
                SelectedPlatformChangedOnly = True
            Else
                SelectedPlatformChanged = True
            End If
            SelectedAppPlatformKey = appPlatformKey
            SelectedAppKey = appName
            SketchBase.setCurrentTargetPlatform(appName, packageName, platformName)

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when no boards exist or the project is Nothing. Otherwise it returns the
    ''' project's board, or DefaultBoard when the project names no board or the name is not found.
    ''' </summary>
    Private Function SelectedBoard(ByVal oProject As EnvDTE.Project) As TorneZaAPI.Board

        If Not SketchBase.HasBoards Then
            Return Nothing
        End If

        Dim intReturn As Board = Nothing
        Try

            Dim proj As SketchEditor
            Dim sBoard As String
            proj = ProjectEditor(oProject)
            If oProject Is Nothing Then
                Return Nothing
            Else
                sBoard = GetProjectStringProperty("arduino.board.name", oProject)

                Dim appName As String = GetProjectStringProperty("visualmicro.application.name", oProject)
                Dim packageName As String = GetProjectStringProperty("visualmicro.package.name", oProject)
                Dim platformName As String = GetProjectStringProperty("visualmicro.platform.name", oProject)
                If appName <> "" Then
                    ' Setting the index to -1 makes the reuse test below fail, which forces the
                    ' board to be looked up again under the new platform.
                    If setCurrentTargetPlatform(appName, packageName, platformName) Then SketchEditor.SelectedBoardIndex = -1
                End If

                If sBoard <> "" Then
                    ' When the editor already holds a board with the same name, it is returned at
                    ' once. That path skips the UI notification and the tooltip update below. For
                    ' example, with a project board of "uno" and "uno" still selected, nothing
                    ' else runs.
                    If SketchEditor.SelectedBoardIndex > -1 AndAlso proj.SelectedBoard IsNot Nothing AndAlso proj.SelectedBoard.BoardName = sBoard Then
                        Return proj.SelectedBoard
                    Else
                        proj.SelectBoardByName(sBoard)
                        intReturn = proj.SelectedBoard
                    End If
                End If

                If intReturn Is Nothing Then
                    intReturn = DefaultBoard
                End If
                ' Each UI step has its own Try, so a failing notification or a missing combo still
                ' returns the board that was found.
                Try
                    Me.OnQueryUICurrentBoardChanged(intReturn)
                Catch ex As Exception
                End Try

                Try
                    VMicroToolBarBoardsCombo.TooltipText = intReturn.BoardDesc
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        ' If an earlier step throws, the outer Catch lets this return whatever had been found so
        ' far, which may be Nothing.
        Return intReturn
    End Function

    Friend Property SelectedProgrammerName() As String
        Get
            Return AppSettings.ProgrammerLastProgrammer
        End Get
        Set(ByVal value As String)
            AppSettings.ProgrammerLastProgrammer = value
        End Set
    End Property
    Private ReadOnly Property App() As DTE
        Get
            Return _applicationObject
        End Get
    End Property

    ''' <summary>
    ''' Finds the add-in registered with this assembly's file path as its satellite DLL and returns
    ''' its Object as a Helper. It returns Nothing when no add-in matches.
    ''' </summary>
    Private Function findAddIn() As Helper
        For Each oAddin As EnvDTE.AddIn In AppObject.AddIns
            If oAddin.SatelliteDllPath = System.Reflection.Assembly.GetExecutingAssembly().Location Then
                Return oAddin.Object
            End If
        Next oAddin
        Return Nothing
    End Function


#Region "Microsoft Code"

    ''' <summary>
    ''' Stops the UI timer so that no ticks run while the IDE shuts down.
    ''' </summary>
    Sub OnBeginShutdown()
        If _UITimer IsNot Nothing Then
            _UITimer.Enabled = False
            _UITimer.Stop()
        End If

    End Sub

    ''' <summary>
    ''' An empty Bindings value removes the command's key bindings. The command is then removed from
    ''' both tracking tables so later cleanup does not touch it again. The two Try blocks are
    ''' separate, so a failure while removing the command still lets the serial viewers shut down.
    ''' </summary>
    Sub UninstallShutDown(ByVal bTemporary As Boolean)
        Try
            Dim command As EnvDTE.Command = _applicationObject.DTE.Commands.Item("Visual.Micro.Visual.Studio.Arduino.Helper.ToolsActiveDebugState")
            command.Bindings = ""
            Me.BtnDebugActiveState.Delete()
            CommandsCreated.Remove("ToolsActiveDebugState")
            Me.ControlsCreated.Remove("ToolsActiveDebugState")
        Catch ex As Exception
        End Try
        Try
            ' Each viewer is marked as closing before SerialEnd runs. DoEvents lets pending window
            ' messages be processed between viewers.
            For Each Ctl As SerialViewer In SerialViewerUserControls
                If Ctl IsNot Nothing Then
                    Ctl.IsCloseing = True
                    Ctl.SerialEnd(False)
                    Application.DoEvents()
                End If
            Next

            _SerialViewerUserControls = Nothing
            _SerialViewerToolWindows = Nothing

            _SerialViewerUserControl = Nothing
            _SerialViewerToolWindow = Nothing
            _PlatformExplorerToolWindow = Nothing
            _PlatformExplorerUserControl = Nothing

            If _UITimer IsNot Nothing Then
                _UITimer.Enabled = False
                _UITimer.Stop()
            End If


            ' The references and the timer are released first, then UICleanUp(True) runs, and
            ' _FoundBars is reset to an empty table.
            UICleanUp(True)
            _FoundBars = New Hashtable
        Catch ex As Exception
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' The result is ".cppproj"; the initial value is overwritten before it is returned.
    ''' </summary>
    Public ReadOnly Property ProjectFileExt() As String
        Get
            Dim sExt As String = ".vcproj"
            Try

                sExt = ".cppproj"
            Catch ex As Exception
            End Try
            Return sExt
        End Get
    End Property
    ''' <summary>
    ''' Shared, and the result is ".atsln".
    ''' </summary>
    Public Shared ReadOnly Property SolutionFileExt() As String
        Get
            Dim sExt As String = ".vcproj"
            Try

                sExt = ".atsln"
            Catch ex As Exception
            End Try
            Return sExt
        End Get
    End Property

    ''' <summary>
    ''' The lookahead only removes "bin" when it is the last path segment. For example,
    ''' "c:\app\bin\" becomes "c:\app\", while "c:\bin\app" and "c:\binary" are left unchanged.
    ''' </summary>
    Private ReadOnly Property _VSAddInConfigPath() As String
        Get
            ' Lowercases the whole path and removes a trailing "\bin". Example:
            ' "C:\App\Bin" becomes "c:\app".
            Return System.Text.RegularExpressions.Regex.Replace(instAppPath.ToLower(), "\\bin(?=\\?$)", "")
        End Get
    End Property

    Dim _lastConfigurationName As String


    Friend Const PRODUCTID_BASIC_DEBUGGER As String = "10001"
    Friend IsExpired As Boolean
    Dim sketchProjectUIEnabled As Boolean
    Dim LastKnowConfigName As String
    Dim lastExecCommandName As String
    Dim projectToRename As EnvDTE.Project
    Dim sketchReNamed As String
    Dim sketchOldName As String
    Friend Shared McuAppConfigChanged As Boolean
    Private UIBusy_IgnoreAllEvents As Boolean

    ''' <summary>
    ''' Splitting an empty string gives a one-element array that holds "", not an empty array.
    ''' </summary>
    Friend Shared lastBoardPortNames As String() = "".Split(";"c)
    Friend Shared lastBoardPortLabels As New List(Of String)


    ''' <summary>
    ''' Win32 SendMessage. lParam is passed ByRef so the callee can write a value back, and
    ''' SetLastError makes the Win32 error code readable through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SendMessage(hWnd As System.IntPtr, Msg As Integer,
    wParam As System.IntPtr, ByRef lParam As System.IntPtr) As System.IntPtr
    End Function


    Private CONTEXTS_PROJECTACTIVE As Object()
    Private CONTEXTS_SOLUTIONOPEN As Object()
    Private CONTEXTS_NONE As Object

    ''' <summary>
    ''' DTE automation collections are indexed starting at 1.
    ''' </summary>
    Private Shared VSArrayIndexStart As Short = 1     'In VS2003, Commands Collection

    Dim _PlatformExplorerToolWindow As Object


    Dim _PlatformExplorerUserControl As MicroPlatformExplorer


    ''' <summary>
    ''' The most recent serial viewer window is kept alongside a list of all of them.
    ''' UninstallShutDown ends every control in the control list and then drops both lists.
    ''' </summary>
    Dim _SerialViewerToolWindow As EnvDTE80.Window2
    Dim _SerialViewerToolWindows As List(Of EnvDTE80.Window2)


    Dim _SerialViewerUserControl As SerialViewer
    Dim _SerialViewerUserControls As List(Of SerialViewer)


    Friend Const VMICRO_AppShortTitle As String = "Visual Micro"
    Friend Const VMICRO_ProjectFolderName As String = ".visualmicro"
    Friend SketchApp As TorneZaAPI.PApplet
    Friend SketchEditor As SketchEditor
    Friend ProjectHasChanged As Boolean
    Friend Const CmdNamePrefix As String = ""


    Friend instPath As String
    Friend instAppPath As String

    Private _UIIsSet As Boolean      'True if the menu bars has been created (persisted).

    Private _CommandBars As CommandBars


    Private _SerialPortsList As String
    Private _SerialPortsFriendlyList As List(Of String)
    Private _SketchToAutoOpen As String
    Private _DocToAutoClose As EnvDTE.Document



    Dim _AppSettings As AddInToolsOptions

    Private _lastSketchProject As EnvDTE.Project
    Private _lastSketchProjectChecked As EnvDTE.Project

    ''' <summary>
    ''' The last requested status text and highlight are kept here so ShowLastStatusbarMessage can
    ''' redraw them.
    ''' </summary>
    Dim _lastStatusBarMessage As String
    Dim _lastStatusBarHighLight As Boolean
    ''' <summary>
    ''' Clears both remembered values and redraws, which leaves the status bar empty and
    ''' unhighlighted.
    ''' </summary>
    Friend Sub ClearStatusbarMessage()
        _lastStatusBarMessage = ""
        _lastStatusBarHighLight = False
        ShowLastStatusbarMessage()
    End Sub

    Friend Sub ShowLastStatusbarMessage()
        SetStatusbarMessage(_lastStatusBarMessage, _lastStatusBarHighLight)
    End Sub

    ''' <summary>
    ''' The text is always remembered. The status bar is written only when its text differs. When
    ''' the same text is already showing, only a True highlight is applied again, so a repeat call
    ''' with highlight False leaves the current highlight in place.
    ''' </summary>
    Friend Sub SetStatusbarMessage(ByVal msg As String, Optional ByVal highlight As Boolean = False)

        _lastStatusBarMessage = msg
        _lastStatusBarHighLight = highlight

        If _applicationObject.StatusBar.Text <> msg Then
            _applicationObject.StatusBar.Text = msg
            _applicationObject.StatusBar.Highlight(highlight)
        ElseIf (highlight) Then
            _applicationObject.StatusBar.Highlight(highlight)
        End If


    End Sub


#Region "Code Modeler Project Properties Button"


    Private CPPProjPropertiesExtenderProvider As AddInProjectPropertiesExtenderProvider
    Private CPPProjPropertiesExtenderProviderCookie As Integer

#End Region



    Private _defaultBoard As TorneZaAPI.Board
    ''' <summary>
    ''' Port chosen in this session. An empty value makes SelectedPort fall back to the persisted
    ''' port.
    ''' </summary>
    Private _SelectedPort As String


    'The collection of command created by this add-in, used to unregister commands created by this add-in.
    Friend CommandsCreated As Hashtable

    'the Controls (e.g. Menus and Toolbar buttons already set)
    Friend ControlsCreated As Hashtable

    '----------------------------------------------------------------
    'Variables that hold the agreed hardcoded names of the commandbars.
    '----------------------------------------------------------------

    Private SelectedPortButton As CommandBarButton

    Private SelectedBoardButton As CommandBarButton

    Private ArduinoToolsMenu As CommandBarPopup
    Private ArduinoBoardOptionsMenu As CommandBarPopup

    Private ArduinoSerialPortMenu As CommandBarPopup
    Private ArduinoOtherSerialPortMenu As CommandBarPopup

    Private ArduinoToolsProgrammersMenu As CommandBarPopup

    Private ArduinoBoardsMenu As CommandBarPopup

    Private VMicroMicroExplorerMenu As CommandBarButton

    Friend VMicroToolBar As CommandBar
    Friend VMicroToolBarPorts As CommandBar
    Friend VMicroToolBarQuickLinks As CommandBar
    Friend VMicroToolBarBoards As CommandBar

    Friend VMicroToolBarPortsCombo As CommandBarComboBox
    Friend VMicroToolBarBoardsCombo As CommandBarComboBox

    Friend VMicroToolBarLibs As CommandBarPopup

    Friend VMicroNewItemMenu As CommandBarPopup

    Friend MenuBar As CommandBar
    Friend FileMenu As CommandBarPopup
    Friend ToolsMenu As CommandBarPopup

    Friend HelpMenu As CommandBarPopup
    Friend CommandBarsButtons As Hashtable


    Friend Commands As EnvDTE80.Commands2

#Region "Add-in object properties"

    Private _applicationObject As EnvDTE80.DTE2
    Private _addInInstance As AddIn

    Private HasCheckForUpdate As Boolean

    Private _DebugToolEnabled As Boolean
    ''' <summary>
    ''' Enabling the tool sets SketchBase.intFeatures to 99. Disabling it leaves that value as it
    ''' was.
    ''' </summary>
    Friend Property DebugToolEnabled() As Boolean
        Get
            Return _DebugToolEnabled
        End Get
        Set(ByVal value As Boolean)
            _DebugToolEnabled = value
            If value Then
                SketchBase.intFeatures = 99
            End If
        End Set
    End Property


    Friend ReadOnly Property UIIsSet() As Boolean
        Get
            Return _UIIsSet
        End Get
    End Property


    ''' <summary>
    ''' Plain holder for the options object. DefaultBoard, SelectedPort, defaultPort and
    ''' SelectedProgrammerName all read it, so it must be assigned before any of them is used.
    ''' </summary>
    Friend Property AppSettings() As AddInToolsOptions
        Get
            Return _AppSettings
        End Get
        Set(ByVal value As AddInToolsOptions)
            _AppSettings = value
        End Set
    End Property
#End Region


    Private _CompilerOutputWindowPane As EnvDTE.OutputWindowPane
    Private _DisassemblyOutputWindowPane As EnvDTE.OutputWindowPane
    Private _DebugTraceOutputWindowPane As EnvDTE.OutputWindowPane
    Private _DebugTextMsgWindowPane As EnvDTE.OutputWindowPane
    Private _TraceOutputWindowPane As EnvDTE.OutputWindowPane


    Friend ProjectIntelliRefreshRequired As Boolean

    ''' <summary>
    ''' Both keys are written only by setCurrentTargetPlatform. They hold the app name and the
    ''' app|package|platform key that was last applied.
    ''' </summary>
    Private SelectedAppKey As String
    Private SelectedAppPlatformKey As String
    Friend SelectedPlatformChanged As Boolean
    Private SelectedPlatformChangedOnly As Boolean

    Private DoneOneBpTutorialMessage As Boolean
    Private HasPromptedBoardNotSupportedForDebugError As Boolean

    Private _lastprojectToolchainOptions As Atmel.Studio.Extensibility.Toolchain.ProjectToolchainOptions


    Private uiTargetPackage As TorneZaAPI.MCUTargetPackage
    Private uiTargetPlatform As TorneZaAPI.MCUTargetPlatform 'existing target platform or pending (when version or platform.txt do not match)

    Private Shared SketchFileOpenMRUMenu As CommandBarPopup

    Friend BtnDebugActiveState As CommandBarControl


    Private RequireInvalidateUI As Boolean



    Friend VMBoardOptionsCurrentMenuItems As Dictionary(Of String, MCUPreferencesMap)
    Friend VMBoardOptionsCurrentMenuItemsKeyValueMap As Dictionary(Of String, MCUPreferencesMap)
    Private lastProgrammerPlatform As TorneZaAPI.MCUTargetPlatform
    Private nIpTimerLoops As Integer

End Class
