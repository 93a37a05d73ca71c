' Holds the shared state of a partial add-in class built on the Visual Studio automation model
' (DTE2): event sources, command bar handles, tool windows, and selections of board, port and
' programmer that are backed by AppSettings. Status-bar text and highlight are cached so they can
' be shown again later. Output window panes are found or created by name on first use and then
' kept. Board lookup reads per-project properties and switches the current target platform through
' SketchBase when the application/package/platform triple changes. When a project names no board,
' or the name is not found, lookup falls back to a default board restored from saved settings. The
' shutdown paths stop the UI timer, end the serial viewers and drop window references.
Imports processing.app
Imports System.Collections.Concurrent

Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Ports = Visual.Micro.Debugger.Data.Extensions.Ports
Imports System.Runtime.InteropServices
Imports Visual.Micro.Utils
Imports ProjItem = EnvDTE.ProjectItem
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Timers
Imports System.Threading

Partial Public Class AddInApp
    Implements processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

#Region "declairations"

    Private HasNotifiedUserPortDiscoveryError As Boolean
    Private testmode As Boolean
    Public ctlInvokable As TextBox

    Public DebugerStarterDelegate As DebugerStarter
    ''' <summary>
    ''' Settings that DebugerStarterHandler passes to OpenOrReStartDebuggerAfterUpload; that handler
    ''' sets this back to Nothing after every attempt, whether it succeeded or failed.
    ''' </summary>
    Friend PSUploaded As Global.Visual.Micro.ProgramConfiguration.ProgramSettings
    Friend SilentFileOpen As Boolean

    Private events2 As Events2

    ' Listen to Voilatile Events
    <ContextStatic()> Private WithEvents _WindowEvents As WindowEvents
    ''' <summary>
    ''' Each event source is held in a WithEvents field so that handlers declared with Handles stay
    ''' attached; DTE event objects stop raising events once nothing references them.
    ''' </summary>
    <ContextStatic()> Private WithEvents _WindowVisibilityEvents As WindowVisibilityEvents
    <ContextStatic()> Private WithEvents _SolutionSelectionEvents As SelectionEvents
    <ContextStatic()> Private WithEvents _DocEvents As DocumentEvents
    <ContextStatic()> Private WithEvents _ProjectItemsEvents As ProjectItemsEvents
    <ContextStatic()> Private WithEvents _AppEvents As SolutionEvents
    <ContextStatic()> Private WithEvents _ProjectsEvents As ProjectsEvents
    <ContextStatic()> Private WithEvents _CmdEvents As CommandEvents


    Private HasCheckForUpdate As Boolean

    Private _ProductManager As Utils.LicenseShared.ActivationManager

#End Region

#Region "Volital envent handelers"


#End Region

#Region "Variables"


    Private VmProjEventsDisabled As Boolean

    'Commandbar handles.
    Private BoardOptionsBarControlsList As Dictionary(Of String, CommandBarControl)
    Private Shared VSArrayIndexStart As Short = 0
    Friend ActiveDebugListener As DebugListener
    Private _DebugToolEnabled As Boolean
    Friend StartUpUIError As Boolean
    Friend IsShuttingDown As Boolean

    ''' <summary>
    ''' Tracking tables keyed by the short command name without ApplicationRootClass, e.g.
    ''' "ToolsActiveDebugState", which UninstallShutDown removes from both tables.
    ''' </summary>
    Friend CommandsCreated As Hashtable
    Friend ControlsCreated As Hashtable
    Private SelectedPortButton As CommandBarButton
    Private SelectedBoardButton As CommandBarButton
    Private ArduinoToolsMenu As CommandBarPopup
    Private ArduinoBoardOptionsMenu As CommandBarPopup
    Private ArduinoSerialPortMenu As CommandBarPopup
    Private ArduinoOtherSerialPortMenu As CommandBarPopup
    Private ArduinoToolsProgrammersMenu As CommandBarPopup
    Private ArduinoBoardsMenu As CommandBarPopup
    Private TorveZaMicroExplorerMenu As CommandBarButton
    Friend TorveZaToolBar As CommandBar
    Friend TorveZaToolBarPorts As CommandBar
    Friend TorveZaToolBarQuickLinks As CommandBar
    Friend TorveZaToolBarBoards As CommandBar
    Friend TorveZaToolBarPortsCombo As CommandBarComboBox
    Friend TorveZaToolBarBoardsCombo As CommandBarComboBox
    Friend TorveZaToolBarLibs As CommandBarPopup
    Friend TorveZaNewItemMenu As CommandBarPopup
    Friend MenuBar As CommandBar
    Friend FileMenu As CommandBarPopup
    Friend ToolsMenu As CommandBarPopup
    Friend HelpMenu As CommandBarPopup
    Friend CommandBarsButtons As Hashtable
    Friend Commands As Commands2

    Private Shared SketchFileOpenMRUMenu As CommandBarPopup
    Friend BtnDebugActiveState As CommandBarControl
    Friend VMBoardOptionsMenuButton As CommandBarPopup
    Friend VMBoardOptionsCurrentMenuItems As Dictionary(Of String, Global.Visual.Micro.Utils.MCUPreferencesMap)
    Friend VMBoardOptionsCurrentMenuItemsKeyValueMap As Dictionary(Of String, Global.Visual.Micro.Utils.MCUPreferencesMap)

    Private nIpTimerLoops As Integer
    ''' <summary>
    ''' Splitting an empty string gives a one-element array whose only item is empty, so this starts
    ''' with Length 1, not 0.
    ''' </summary>
    Friend Shared lastBoardPortNames As String() = "".Split(";"c)
    Friend Shared lastBoardPortLabels As List(Of String) = New List(Of String)
    Friend Const PRODUCTID_BASIC_DEBUGGER As String = "10001"
    Friend IsExpired As Boolean
    Friend Shared McuAppConfigChanged As Boolean
    Private _lastConfigurationName As String
    Private sketchProjectUIEnabled As Boolean
    Private LastKnowConfigName As String
    Private lastExecCommandName As String
    Private projectToRename As Project
    Private sketchReNamed As String
    Private sketchOldName As String
    Private UIBusy_IgnoreAllEvents As Boolean

#End Region

#Region "add-in members "

    ''' <summary>
    ''' UninstallShutDown replaces this with a new empty table after UICleanUp runs.
    ''' </summary>
    Private _FoundBars As Hashtable

    Private _applicationObject As DTE2
    Private _addInInstance As AddIn


    Private CONTEXTS_PROJECTACTIVE() As Object
    Private CONTEXTS_SOLUTIONOPEN() As Object
    Private CONTEXTS_NONE As Object


#End Region

#Region "Classes"
    Private _PlatformExplorerToolWindow As Object

#End Region

#Region " Forms "

    Private _PlatformExplorerUserControl As MicroPlatformExplorer
    Private _SerialViewerToolWindow As Window2
    Private _SerialViewerToolWindows As List(Of Window2)
    Private _SerialViewerUserControl As SerialViewer

    Private _SerialViewerUserControls As List(Of SerialViewer)

#End Region

    Friend Const TORVEZA_AppShortTitle As String = "Sketchworks"
    Friend Const TORVEZA_ProjectFolderName As String = ".lanroren"

    Friend SketchApp As processing.app.PApplet
    Friend SketchEditor As processing.app.SketchEditor

    Friend ProjectHasChanged As Boolean

    Friend Const CmdNamePrefix As String = ""
    ''' <summary>
    ''' Prefix for full DTE command names; UninstallShutDown looks up ApplicationRootClass &amp;
    ''' "ToolsActiveDebugState" in the Commands collection.
    ''' </summary>
    Public Const ApplicationRootClass As String = "Visual.Micro.Visual.Studio.Arduino.Helper."


#Region "Properties"

    Friend instPath As String
    Friend instAppPath As String

    Friend Property DebugToolEnabled As Boolean
        Get
            Return _DebugToolEnabled
        End Get

        Set(value As Boolean)
            _DebugToolEnabled = value

            ' Only enabling has a side effect: it sets SketchBase.intFeatures to 99. Setting False
            ' leaves intFeatures as it was.
            If value = True Then
                SketchBase.intFeatures = 99
            End If
        End Set
    End Property


    Friend ReadOnly Property UIIsSet As Boolean
        Get
            Return _UIIsSet
        End Get

    End Property

    ''' <summary>
    ''' Both OnBeginShutdown and UninstallShutDown disable and stop this timer when it exists; a
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread.
    ''' </summary>
    Private WithEvents _UITimer As System.Timers.Timer
    Private _UIIsSet As Boolean


#End Region

#Region "Public Properties and Events"

    Private _CommandBars As Microsoft.VisualStudio.CommandBars.CommandBars
    Private _SerialPortsList As String
    Private _SerialPortsFriendlyList As List(Of String)
    Private _SketchToAutoOpen As String
    Private _DocToAutoClose As Document
    Private _AppSettings As AddInToolsOptions

    Friend Property AppSettings As AddInToolsOptions
        Get
            Return _AppSettings
        End Get
        Set(value As AddInToolsOptions)
            _AppSettings = value
        End Set
    End Property

    Private _lastSketchProject As Project
    Private _lastSketchProjectChecked As Project

    ''' <summary>
    ''' Empties the cached text and highlight, then writes them out. If the bar already shows empty
    ''' text, SetStatusbarMessage changes nothing, so a highlight that is already on stays on.
    ''' </summary>
    Friend Sub ClearStatusbarMessage()
        _lastStatusBarMessage = ""
        _lastStatusBarHighLight = False
        ShowLastStatusbarMessage()
    End Sub

    Private _lastStatusBarMessage As String
    Private _lastStatusBarHighLight As Boolean
    ''' <summary>
    ''' Writes the text and highlight cached by the last SetStatusbarMessage or
    ''' ClearStatusbarMessage call back to the status bar.
    ''' </summary>
    Friend Sub ShowLastStatusbarMessage()
        Me.SetStatusbarMessage(_lastStatusBarMessage, _lastStatusBarHighLight)
    End Sub
    ''' <summary>
    ''' Caches the message before writing so that ShowLastStatusbarMessage can restore it. The bar
    ''' is written only when its text differs; when the text matches, only highlight=True is applied
    ''' again. Example: the bar shows "Done"; ("Done", False) changes nothing, while ("Done", True)
    ''' turns on the highlight without rewriting the text.
    ''' </summary>
    Friend Sub SetStatusbarMessage(msg As String, Optional highlight As Boolean = False)
        _lastStatusBarMessage = msg
        _lastStatusBarHighLight = highlight

        If Not (_applicationObject.StatusBar.Text = msg) Then
            _applicationObject.StatusBar.Text = msg
            _applicationObject.StatusBar.Highlight(highlight)
        ElseIf highlight Then
            _applicationObject.StatusBar.Highlight(highlight)
        End If
    End Sub

    Private CPPProjPropertiesExtenderProvider As AddInProjectPropertiesExtenderProvider
    Private CPPProjPropertiesExtenderProviderCookie As Integer

    ''' <summary>
    ''' Wraps the main Visual Studio window's HWnd, so this object can be passed anywhere an
    ''' IWin32Window owner is taken; winOwner returns Me for the same use.
    ''' </summary>
    Public ReadOnly Property Handle As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return New System.IntPtr(_applicationObject.MainWindow.HWnd)
        End Get
    End Property

    Public ReadOnly Property winOwner As IWin32Window
        Get
            Return Me
        End Get
    End Property

    Friend ReadOnly Property ProductManager As Utils.LicenseShared.ActivationManager
        Get

            Return SketchBase.ProductManager
        End Get
    End Property

    ''' <summary>
    ''' Starts or restarts the debugger for the startup or active project using the settings left in
    ''' PSUploaded. Any exception is shown in a message box, and Finally always clears PSUploaded so
    ''' a later call cannot reuse old upload settings.
    ''' </summary>
    Public Sub DebugerStarterHandler()
        Try
            OpenOrReStartDebuggerAfterUpload(StartupOrActiveProject, PSUploaded)
        Catch ex As Exception
            MsgBox("Error in main thread debug start handler" & vbCrLf & ex.Message())
        Finally
            PSUploaded = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' True only when SketchBase reports zero installed applications; any count above zero counts
    ''' as valid.
    ''' </summary>
    Public ReadOnly Property VMConfigIsNotValid As Boolean
        Get
            If SketchBase.mcuApplications.InstalledApps.Count = 0 Then
                Return True
            End If

            Return False

        End Get
    End Property

    ''' <summary>
    ''' Empties only the cached text. Neither the status bar nor the cached highlight changes, so a
    ''' later ShowLastStatusbarMessage writes empty text with the previous highlight flag.
    ''' </summary>
    Friend Sub ResetLastStatusBarMessage()
        _lastStatusBarMessage = ""
    End Sub

    Private _defaultBoard As processing.app.Board
    Friend Property DefaultBoard As processing.app.Board
        Get
            ' Lazy restore on read: when no board is cached and LastBoardName is set, it first
            ' switches the current application if LastApplicationName is set, then selects the
            ' board by name and raises OnQueryUICurrentBoardChanged. Exceptions are swallowed and
            ' leave Nothing, so the restore is tried again on the next read.
            If (_defaultBoard Is Nothing AndAlso AppSettings.LastBoardName <> "") Then
                Try
                    Dim LastTemplateName As String = ""
                    Dim LastNavPlatform As String = ""
                    Dim LastSelectedOption As String = ""

                    If AppSettings.LastApplicationName <> "" Then
                        SketchBase.setCurrentMcuApp(AppSettings.LastApplicationName)
                    End If

                    SketchEditor.SelectBoardByName(AppSettings.LastBoardName)
                    _defaultBoard = SketchEditor.SelectedBoard
                    OnQueryUICurrentBoardChanged(_defaultBoard)

                Catch ex As Exception
                End Try
            End If
            Return _defaultBoard
        End Get
        Set(value As processing.app.Board)
            ' Assigning the board already held is ignored and LastBoardName is not rewritten. Any
            ' other value is cached and its name saved, so value must not be Nothing, because
            ' BoardName is read from it.
            If _defaultBoard IsNot Nothing AndAlso _defaultBoard.Equals(value) Then
                Return
            End If

            _defaultBoard = value
            AppSettings.LastBoardName = value.BoardName

        End Set
    End Property

    Friend Property SelectedPort() As String
        Get
            ' The port chosen this session wins; when it is empty the getter falls back to
            ' AppSettings.ComLastPort through defaultPort.
            If Not Me._SelectedPort = "" Then Return Me._SelectedPort
            Return Me.defaultPort
        End Get
        Set(Value As String)
            ' Empty or Nothing values are ignored, so the port cannot be cleared here. In VB a
            ' Nothing string compares equal to "", so Nothing already fails the first test. The
            ' port is stored before the tooltip code runs, so a tooltip failure, which is
            ' swallowed, does not lose the selection.
            If Not Value = "" And Not Value Is Nothing Then
                Me._SelectedPort = Value
                Me.defaultPort = Value

                Try
                    If Not TorveZaToolBarPortsCombo Is Nothing Then
                        ' With ComFriendlyPortNamesOnMenus on, the combo tooltip shows the
                        ' friendly name from SerialPortHelper; otherwise it shows the raw port
                        ' name.
                        If AppSettings.ComFriendlyPortNamesOnMenus Then
                            Dim NiceName As String = Utils.SerialPortHelper.GetNiceName(Value, True)
                            TorveZaToolBarPortsCombo.TooltipText = NiceName
                        Else
                            TorveZaToolBarPortsCombo.TooltipText = Value
                        End If
                    End If
                Catch ex As Exception

                End Try


            End If
        End Set
    End Property
    Private _SelectedPort As String
    ''' <summary>
    ''' Backed directly by AppSettings.ComLastPort; like SelectedPort, its setter ignores empty or
    ''' Nothing values.
    ''' </summary>
    Private Property defaultPort() As String
        Get
            Return AppSettings.ComLastPort
        End Get
        Set(value As String)
            If Not value = "" And Not value Is Nothing Then
                AppSettings.ComLastPort = value
            End If
        End Set
    End Property


#End Region

#Region "Properties"

#Region "documantation json"

#End Region

    ''' <summary>
    ''' Shows a status-bar progress of 90 out of 100, removes it at once, then starts the save
    ''' animation; nothing here stops that animation.
    ''' </summary>
    Public Sub ProgressExample()

        With _applicationObject.StatusBar
            .Progress(True, "doing something", 90, 100)
            .Progress(False)
            .Animate(True, vsStatusAnimation.vsStatusAnimationSave)
        End With



    End Sub


#Region "OutputWindows"

    Private _TraceOutputWindowPane As OutputWindowPane
    Private ReadOnly Property TraceOutputWindowPane() As OutputWindowPane
        Get

            ' Finds the Output pane named "Micro System Trace" or creates it, then caches the
            ' reference. Item throws when no pane has that name, so the exception is swallowed and
            ' Add creates the pane. This getter does not make the Output window visible.
            If _TraceOutputWindowPane Is Nothing Then

                ' Try to get the System Trace pane of the Output window (if it already exists).
                Dim window As window = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                Dim outputWindow As outputWindow = window.Object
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

    Private _DebugTextMsgWindowPane As OutputWindowPane
    Private ReadOnly Property DebugTextMsgOutputWindowPane() As OutputWindowPane
        Get

            ' Same find-or-create pattern for "Micro Debug Message", except that the Output window
            ' is made visible while the pane is first resolved; later reads return the cached pane
            ' without touching visibility.
            If _DebugTextMsgWindowPane Is Nothing Then

                ' Try to get the Debug Message pane of the Output window (if it already exists).
                Dim window As window2 = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                window.Visible = True
                Dim outputWindow As outputWindow = window.Object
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
    Private _DebugTraceOutputWindowPane As OutputWindowPane
    Private ReadOnly Property DebugTraceOutputWindowPane() As OutputWindowPane
        Get
            ' Same pattern for "Micro Debug Trace", which also makes the Output window visible on
            ' first resolution.
            If _DebugTraceOutputWindowPane Is Nothing Then

                ' Try to get the Debug Trace pane of the Output window (if it already exists).
                Dim window As window2 = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                window.Visible = True
                Dim outputWindow As outputWindow = window.Object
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

    Private _DisassemblyOutputWindowPane As OutputWindowPane
    Private ReadOnly Property DisassemblyOutputWindowPane() As OutputWindowPane
        Get

            ' Same pattern for "Micro Disassembly"; like the trace pane, it leaves the Output
            ' window's visibility unchanged.
            If _DisassemblyOutputWindowPane Is Nothing Then

                ' Try to get the Disassembly pane of the Output window (if it already exists).
                Dim window As window2 = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                Dim outputWindow As outputWindow = window.Object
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

    Private _CompilerOutputWindowPane As OutputWindowPane
    Private ReadOnly Property CompilerOutputWindowPane() As OutputWindowPane
        Get

            ' Same pattern for "Micro Build" with the Output window made visible; UIYield is
            ' called only when the pane had to be created.
            If _CompilerOutputWindowPane Is Nothing Then

                ' Try to get the Build pane of the Output window (if it already exists).
                Dim window As window2 = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                window.Visible = True
                Dim outputWindow As outputWindow = window.Object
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

#End Region

    ''' <summary>
    ''' Default property, so Me(oProject) in SelectedBoard resolves here; it ignores the project and
    ''' returns the single shared SketchEditor.
    ''' </summary>
    Private Default ReadOnly Property ProjectEditor(oProject As Project) As processing.app.SketchEditor
        Get
            Return SketchEditor
        End Get
    End Property

    ''' <summary>
    ''' Builds the key "app|package|platform" and acts only when it differs from the last one. It
    ''' sets SelectedPlatformChangedOnly when the application is unchanged and
    ''' SelectedPlatformChanged when it is new, then switches SketchBase and returns True. Example:
    ''' last "A|p1|x", new "A|p2|y" sets ChangedOnly; new "B|p1|x" sets Changed. Neither flag is
    ''' cleared here.
    ''' </summary>
    Private Function setCurrentTargetPlatform(appName As String, packageName As String, platformName As String) As Boolean
        Dim key As String
        key = appName & "|" & packageName & "|" & platformName
        If SelectedAppPlatformKey <> key Then
            If SelectedAppKey = appName Then
                SelectedPlatformChangedOnly = True
            Else
                SelectedPlatformChanged = True
            End If
            SelectedAppPlatformKey = key
            SelectedAppKey = appName
            SketchBase.setCurrentTargetPlatform(appName, packageName, platformName)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Resolves a project's board from its project properties. The platform triple is applied
    ''' first, and an actual platform switch sets SelectedBoardIndex to -1 so a board from the old
    ''' platform is not reused. A missing or unknown board name falls back to DefaultBoard. Every
    ''' failure is swallowed, and the board found so far, possibly Nothing, is returned.
    ''' </summary>
    Private Function SelectedBoard(oProject As Project) As processing.app.Board
        If Not SketchBase.HasBoards Then
            Return Nothing
        End If
        Dim board As processing.app.Board = Nothing
        Try
            Dim appName, boardName As String
            Dim editor As processing.app.SketchEditor = Me(oProject)
            If oProject Is Nothing Then
                Return Nothing
            End If
            boardName = GetProjectStringProperty("arduino.board.name", oProject)
            appName = GetProjectStringProperty("lanroren.application.name", oProject)
            Dim packageName As String = GetProjectStringProperty("lanroren.package.name", oProject)
            Dim platformName As String = GetProjectStringProperty("lanroren.platform.name", oProject)
            ' An empty application name skips the platform switch entirely, leaving SketchBase on
            ' whatever target was current.
            If appName <> "" AndAlso setCurrentTargetPlatform(appName, packageName, platformName) Then
                SketchEditor.SelectedBoardIndex = -1
            End If
            If boardName <> "" Then
                ' Fast path: when the editor already holds a board with this name, it is returned
                ' at once, without OnQueryUICurrentBoardChanged or the tooltip update below.
                If SketchEditor.SelectedBoardIndex > -1 AndAlso editor.SelectedBoard IsNot Nothing AndAlso editor.SelectedBoard.BoardName = boardName Then
                    Return editor.SelectedBoard
                End If
                editor.SelectBoardByName(boardName)
                board = editor.SelectedBoard
            End If
            If board Is Nothing Then
                board = DefaultBoard
            End If
            ' The UI notification and the combo tooltip update each have their own Try, so a
            ' failure in the first still lets the tooltip be set.
            Try
                OnQueryUICurrentBoardChanged(board)
            Catch ex As Exception
            End Try
            Try
                TorveZaToolBarBoardsCombo.TooltipText = board.BoardDesc
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
        Return board
    End Function

    Friend ProjectIntelliRefreshRequired As Boolean
    Private SelectedAppKey As String
    Private SelectedAppPlatformKey As String
    Friend SelectedPlatformChanged As Boolean
    Private SelectedPlatformChangedOnly As Boolean

    Private DoneOneBpTutorialMessage As Boolean
    Private HasPromptedBoardNotSupportedForDebugError As Boolean
    Private uiTargetPackage As processing.app.MCUTargetPackage
    Private uiTargetPlatform As processing.app.MCUTargetPlatform

    ''' <summary>
    ''' Reads and writes AppSettings.ProgrammerLastProgrammer directly, with no cache and no check
    ''' of the value.
    ''' </summary>
    Friend Property SelectedProgrammerName As String
        Get

            Return AppSettings.ProgrammerLastProgrammer
        End Get
        Set(value As String)
            AppSettings.ProgrammerLastProgrammer = value
            Return

        End Set
    End Property

    Private ReadOnly Property App() As EnvDTE.DTE
        Get
            Return (_applicationObject)
        End Get
    End Property

    ''' <summary>
    ''' Finds this add-in's own Helper by comparing each loaded add-in's SatelliteDllPath with the
    ''' running assembly's location. It returns Nothing when none match; DirectCast throws
    ''' InvalidCastException if the matching object is not a Helper.
    ''' </summary>
    Private Function findAddIn() As Helper

        For Each AddInX As AddIn In AppObject.AddIns
            If AddInX.SatelliteDllPath = System.Reflection.Assembly.GetExecutingAssembly.Location Then
                Return DirectCast(AddInX.Object, Helper)
            End If
        Next
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Only stops the UI timer; command bars, tool windows and serial viewers are left for
    ''' UninstallShutDown.
    ''' </summary>
    Public Sub OnBeginShutdown()

        If _UITimer IsNot Nothing Then
            _UITimer.Enabled = False
            _UITimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Two separate Try blocks, so a failure removing the debug-state command, which clears its key
    ''' bindings, deletes its button and drops it from both tracking tables, does not stop the
    ''' viewer and UI cleanup.
    ''' </summary>
    Public Sub UninstallShutDown(bTemporary As Boolean)
        Try
            Dim avc As EnvDTE.Command = _applicationObject.DTE.Commands.Item(ApplicationRootClass & "ToolsActiveDebugState")
            avc.Bindings = ""
            BtnDebugActiveState.Delete()
            CommandsCreated.Remove("ToolsActiveDebugState")
            ControlsCreated.Remove("ToolsActiveDebugState")
        Catch ex As Exception
        End Try

        Try


            ' Each viewer gets IsCloseing = True before SerialEnd(False), and Application.DoEvents
            ' processes pending window messages before the next viewer. Nothing entries in the
            ' list are skipped.
            For Each SerialViewer As SerialViewer In SerialViewerUserControls
                If SerialViewer Is Nothing Then
                    Continue For
                End If

                SerialViewer.IsCloseing = True
                SerialViewer.SerialEnd(False)

                Application.DoEvents()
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

            ' UICleanUp(True) runs while _FoundBars still holds the bars found earlier; the table
            ' is emptied only afterwards.
            UICleanUp(True)
            _FoundBars = New Hashtable
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Parses the first two characters of the DTE version string. A major number above 9 gives
    ''' ".vcxproj", otherwise ".vcproj". Example: "12.0" gives 12 and ".vcxproj"; "9.0" gives "9.",
    ''' which fails to parse, the exception is swallowed, and ".vcproj" is returned.
    ''' </summary>
    Public ReadOnly Property ProjectFileExt() As String
        Get
            Dim vstr As String = ".vcproj"
            Try
                If Convert.ToInt16(_applicationObject.Version.Substring(0, 2)) > 9 Then
                    vstr = ".vcxproj"
                    Return vstr
                End If
                If Convert.ToInt16(_applicationObject.Version.Substring(0, 2)) > 9 Then vstr = ".vcxproj"
            Catch
            End Try
            Return vstr
        End Get
    End Property

    ''' <summary>
    ''' Always returns ".sln".
    ''' </summary>
    Public Shared ReadOnly Property SolutionFileExt() As String
        Get
            Dim vstr As String = ".vcproj"
            Try
                vstr = ".sln"
            Catch
            End Try
            Return vstr
        End Get
    End Property

    ''' <summary>
    ''' Lowercases the whole path and removes a trailing "\bin". For example,
    ''' "C:\App\Bin" becomes "c:\app".
    ''' </summary>
    Private ReadOnly Property _VSAddInConfigPath() As String
        Get
            ' A trailing separator remains because the lookahead does not consume it:
            ' "c:\app\bin\" becomes "c:\app\". A "\bin" in the middle of a path, as in "c:\bin\x",
            ' is left alone.
            Return System.Text.RegularExpressions.Regex.Replace(instAppPath.ToLower(), "\\bin(?=\\?$)", "")
        End Get
    End Property


    Private lastProgrammerPlatform As processing.app.MCUTargetPlatform

End Class
