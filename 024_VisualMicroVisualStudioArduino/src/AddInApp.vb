' Holds the add-in's shared state inside Visual Studio: the DTE application object, the DTE event
' sources, the command bar controls, the output panes, and the current board, port and programmer
' choices. Output panes, the activation manager and the default board are created or resolved on
' first read and cached in their backing fields. Board and port choices are kept in AppSettings
' and as persisted properties on each sketch project. SetProjectBoardProperties and SetProjectPort
' write those properties; SelectedBoard and GetProjectPort read them back and fall back to the
' add-in-wide defaults. The two shutdown routines stop the UI timer, and the uninstall routine
' also closes the serial viewers.
Option Strict Off
Imports System.ComponentModel
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCProjectEngine
Imports processing.app
Imports processing.app.debug
Imports System.IO
Imports System.Threading
Imports System.Environment
Imports System.Reflection
Partial Public Class AddInApp
	Inherits IdeMessageConsumer
	Implements IWin32Window
	Public ctlInvokable As TextBox

	Public DebugerStarterDelegate As DebugerStarter
	''' <summary>
	''' Settings of the last upload, read by DebugerStarterHandler and reset to Nothing there.
	''' </summary>
	Friend PSUploaded As Global.Visual.Micro.ProgramConfiguration.ProgramSettings

	Private _ProductManager As Global.Visual.Micro.Utils.LicenseShared.ActivationManager
	Private CONTEXTS_PROJECTACTIVE() As Object
	Private CONTEXTS_SOLUTIONOPEN() As Object
	Private CONTEXTS_NONE As Object
	Private _lastSketchProject As Project
	Private _lastStatusBarMessage As String
	Private CPPProjPropertiesExtenderProvider As AddInProjectPropertiesExtenderProvider
	Private CPPProjPropertiesExtenderProviderCookie As Integer
	Private _PlatformExplorerToolWindow As Window2
	Private _PlatformExplorerUserControl As MicroPlatformExplorer
	Private _SerialViewerToolWindow As Window2
	Private _SerialViewerUserControl As SerialViewer
	Private _SerialViewerToolWindows As List(Of Window2)
	Private _SerialViewerUserControls As List(Of SerialViewer)
	Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"
	Friend Const TORVEZA_ProjectFolderName As String = ".visualmicro"

	''' <summary>
	''' Returns the IDE main window's HWnd, so the add-in can be passed as the owner of WinForms
	''' dialogs (winOwner returns Me for that purpose).
	''' </summary>
	Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
		Get
			Dim hwnd As IntPtr = New IntPtr(_applicationObject.MainWindow.HWnd)
			Return hwnd
		End Get
	End Property

	Public ReadOnly Property winOwner() As IWin32Window
		Get
			Return Me
		End Get
	End Property

	''' <summary>
	''' Created on the first read and reused afterwards.
	''' </summary>
	Friend ReadOnly Property ProductManager() As Global.Visual.Micro.Utils.LicenseShared.ActivationManager
		Get
			If _ProductManager Is Nothing Then
				_ProductManager = New Global.Visual.Micro.Utils.LicenseShared.ActivationManager()
			End If
			Return _ProductManager
		End Get
	End Property

	''' <summary>
	''' Any error is shown in a message box instead of propagating. The Finally block clears
	''' PSUploaded whether the start succeeded or failed, so a later call cannot reuse the same
	''' upload settings.
	''' </summary>
	Public Sub DebugerStarterHandler()
		Try
			OpenOrReStartDebuggerAfterUpload(StartupOrActiveProject, PSUploaded)
		Catch ex As Exception
			MsgBox("Error in main thread debug start handler" & vbCrLf & ex.Message)
		Finally
			PSUploaded = Nothing
		End Try
	End Sub

	''' <summary>
	''' True only when no MCU applications are installed at all. Having at least one counts as a
	''' usable configuration.
	''' </summary>
	Public ReadOnly Property VMConfigIsNotValid() As Boolean
		Get
			If Global.processing.app.SketchBase.mcuApplications.InstalledApps.Count = 0 Then	'Arduino packages
				Return True
			End If
			Return False
		End Get
	End Property

	Friend Sub ResetLastStatusBarMessage()
		_lastStatusBarMessage = ""
	End Sub

	''' <summary>
	''' These DTE event objects stay referenced in WithEvents fields so their handlers remain
	''' attached. If EnvDTE event objects are not kept referenced, they can be collected and stop
	''' raising events.
	''' </summary>
	<ContextStatic()>
	Private WithEvents _WindowEvents As WindowEvents
	<ContextStatic()>
	Private WithEvents _WindowVisibilityEvents As WindowVisibilityEvents
	<ContextStatic()>
	Private WithEvents _SolutionSelectionEvents As SelectionEvents
	<ContextStatic()>
	Private WithEvents _DocEvents As DocumentEvents
	<ContextStatic()>
	Private WithEvents _ProjectItemsEvents As ProjectItemsEvents
	<ContextStatic()>
	Private WithEvents _AppEvents As SolutionEvents
	<ContextStatic()>
	Private WithEvents _ProjectsEvents As ProjectsEvents
	<ContextStatic()>
	Private WithEvents _CmdEvents As CommandEvents

	Friend Shared ApplicationRootClass As String = "Visual.Micro.Visual.Studio.Arduino.Helper."
	Friend Const CmdNamePrefix As String = ""

	Friend instPath As String
	Friend instAppPath As String

	Private _UIIsSet As Boolean
	Friend ReadOnly Property UIIsSet() As Boolean
		Get
			Return _UIIsSet
		End Get
	End Property
	''' <summary>
	''' Stopped by both OnBeginShutdown and UninstallShutDown.
	''' </summary>
	Private WithEvents _UITimer As System.Timers.Timer

	Private _CommandBars As CommandBars
	Private _SerialPortsList As String
	Private _SerialPortsFriendlyList As List(Of String)
	Private _SketchToAutoOpen As String
	Private _DocToAutoClose As Document
	Friend Property AppSettings As AddInToolsOptions
	Private _defaultBoard As Board
	''' <summary>
	''' The getter resolves the last-used board lazily. If LastApplicationName is set, the current
	''' MCU application is switched first, then the board is selected by LastBoardName. Errors are
	''' swallowed, so a board that cannot be found leaves _defaultBoard as Nothing, and the lookup
	''' runs again on the next read. The setter skips an equal board, otherwise it stores the new
	''' one and saves its name in AppSettings.
	''' </summary>
	Friend Property DefaultBoard() As Board
		Get
			If _defaultBoard Is Nothing AndAlso AppSettings.LastBoardName <> "" Then
				' ignore errors. maybe board is no longer available
				Try
					Dim defaultPack As String = ""
					Dim defaultApp As String = ""
					Dim defaultPlatform As String = ""
					If AppSettings.LastApplicationName <> "" Then
						Global.processing.app.SketchBase.setCurrentMcuApp(AppSettings.LastApplicationName)
					End If
					SketchEditor.SelectBoardByName(AppSettings.LastBoardName)
					_defaultBoard = SketchEditor.SelectedBoard
				Catch ex As Exception
				End Try
			End If
			Return _defaultBoard
		End Get
		Set(ByVal value As Board)
			If _defaultBoard IsNot Nothing AndAlso _defaultBoard.Equals(value) Then Exit Property
			_defaultBoard = value
			AppSettings.LastBoardName = value.BoardName
		End Set
	End Property

	''' <summary>
	''' The getter returns the session value when it is non-empty, otherwise the port saved in
	''' AppSettings via defaultPort. The setter ignores empty or Nothing, so assigning "" keeps the
	''' previous port. It also updates the ports combo tooltip, using the friendly port name when
	''' ComFriendlyPortNamesOnMenus is on. Tooltip failures are ignored.
	''' </summary>
	Private _SelectedPort As String	'is always the same as the Combo
	Friend Property SelectedPort() As String
		Get
			If _SelectedPort <> "" Then Return _SelectedPort
			Return defaultPort
		End Get
		Set(ByVal value As String)
			If value <> "" And value IsNot Nothing Then
				_SelectedPort = value
				defaultPort = value
				Try
					Try
						If TorveZaToolBarPortsCombo IsNot Nothing Then
							If AppSettings.ComFriendlyPortNamesOnMenus Then
								Dim friendly = Global.Visual.Micro.Utils.SerialPortHelper.GetNiceName(value)
								TorveZaToolBarPortsCombo.TooltipText = friendly
							Else
								TorveZaToolBarPortsCombo.TooltipText = value
							End If
						End If
					Catch ex As Exception
						Exit Try
					End Try
				Catch ex As Exception
				End Try
			End If
		End Set
	End Property
	''' <summary>
	''' Backed directly by AppSettings.ComLastPort. Empty values are not written, so the saved port
	''' survives a blank assignment.
	''' </summary>
	Private Property defaultPort() As String
		Get
			Return AppSettings.ComLastPort
		End Get
		Set(ByVal value As String)
			If value <> "" And value IsNot Nothing Then AppSettings.ComLastPort = value
		End Set
	End Property

	''' <summary>
	''' Shows a progress bar at 90 of 100, clears it immediately, then starts the save animation on
	''' the IDE status bar.
	''' </summary>
	Public Sub ProgressExample()
		Dim sb As EnvDTE.StatusBar
		sb = _applicationObject.StatusBar
		sb.Progress(True, "doing something", 90, 100)
		sb.Progress(False, "", 0, 0)
		sb.Animate(True, vsStatusAnimation.vsStatusAnimationSave)
		Return
	End Sub

	Private _TraceOutputWindowPane As OutputWindowPane
	''' <summary>
	''' Looks the pane up by name. OutputWindowPanes.Item throws when the pane is missing, which is
	''' caught, and the pane is then added. The result is cached. Unlike the debug and build panes,
	''' this one does not make the Output window visible.
	''' </summary>
	Private ReadOnly Property TraceOutputWindowPane As OutputWindowPane
		Get
			If _TraceOutputWindowPane Is Nothing Then
				Dim ObjectWindow As OutputWindow = Nothing
				With App.Windows.Item(Constants.vsWindowKindOutput)
					ObjectWindow = CType(.Object, OutputWindow)
				End With
				Try
					_TraceOutputWindowPane = ObjectWindow.OutputWindowPanes.Item("Micro System Trace")
				Catch ex As Exception
				End Try
				If _TraceOutputWindowPane Is Nothing Then
					_TraceOutputWindowPane = ObjectWindow.OutputWindowPanes.Add("Micro System Trace")
				End If
			End If
			Return _TraceOutputWindowPane
		End Get
	End Property


	Private _DebugTextMsgWindowPane As OutputWindowPane
	''' <summary>
	''' Same lookup-or-add pattern as the trace pane, but the Output window is made visible first.
	''' </summary>
	Private ReadOnly Property DebugTextMsgOutputWindowPane As OutputWindowPane
		Get
			If _DebugTextMsgWindowPane Is Nothing Then
				With CType(App.Windows.Item(Constants.vsWindowKindOutput), Window2)
					.Visible = True
					Dim ObjectWindow As OutputWindow = CType(.Object, OutputWindow)
					Try
						_DebugTextMsgWindowPane = ObjectWindow.OutputWindowPanes.Item("Micro Debug Message")
					Catch ex As Exception
					End Try
					If _DebugTextMsgWindowPane Is Nothing Then
						_DebugTextMsgWindowPane = ObjectWindow.OutputWindowPanes.Add("Micro Debug Message")
					End If
				End With
			End If
			Return _DebugTextMsgWindowPane
		End Get
	End Property

	Private _DebugTraceOutputWindowPane As OutputWindowPane
	''' <summary>
	''' Same lookup-or-add pattern, showing the Output window before finding or creating the "Micro
	''' Debug Trace" pane.
	''' </summary>
	Private ReadOnly Property DebugTraceOutputWindowPane As OutputWindowPane
		Get
			If _DebugTraceOutputWindowPane Is Nothing Then
				With CType(App.Windows.Item(Constants.vsWindowKindOutput), Window2)
					.Visible = True
					Dim ObjectWindow As OutputWindow = CType(.Object, OutputWindow)
					Try
						_DebugTraceOutputWindowPane = ObjectWindow.OutputWindowPanes.Item("Micro Debug Trace")
					Catch ex As Exception
					End Try
					If _DebugTraceOutputWindowPane Is Nothing Then
						_DebugTraceOutputWindowPane = ObjectWindow.OutputWindowPanes.Add("Micro Debug Trace")
					End If
				End With
			End If
			Return _DebugTraceOutputWindowPane
		End Get
	End Property

	Private _DisassemblyOutputWindowPane As OutputWindowPane
	''' <summary>
	''' Same lookup-or-add pattern, but the Output window's visibility is left unchanged.
	''' </summary>
	Private ReadOnly Property DisassemblyOutputWindowPane As OutputWindowPane
		Get
			If _DisassemblyOutputWindowPane Is Nothing Then
				With CType(App.Windows.Item(Constants.vsWindowKindOutput), Window2)
					Dim ObjectWindow As OutputWindow = CType(.Object, OutputWindow)
					Try
						_DisassemblyOutputWindowPane = ObjectWindow.OutputWindowPanes.Item("Micro Disassembly")
					Catch ex As Exception
					End Try
					If _DisassemblyOutputWindowPane Is Nothing Then
						_DisassemblyOutputWindowPane = ObjectWindow.OutputWindowPanes.Add("Micro Disassembly")
					End If
				End With
			End If
			Return _DisassemblyOutputWindowPane
		End Get
	End Property

	Private _CompilerOutputWindowPane As OutputWindowPane
	''' <summary>
	''' Same lookup-or-add pattern. UIYield runs only when the pane has just been created, letting
	''' the IDE process the new pane before build output is written.
	''' </summary>
	Private ReadOnly Property CompilerOutputWindowPane As OutputWindowPane
		Get
			If _CompilerOutputWindowPane Is Nothing Then
				With CType(App.Windows.Item(Constants.vsWindowKindOutput), Window2)
					.Visible = True
					Dim ObjectWindow As OutputWindow = CType(.Object, OutputWindow)
					Try
						_CompilerOutputWindowPane = ObjectWindow.OutputWindowPanes.Item("Micro Build")
					Catch ex As Exception
					End Try
					If _CompilerOutputWindowPane Is Nothing Then
						_CompilerOutputWindowPane = ObjectWindow.OutputWindowPanes.Add("Micro Build")
						UIYield()
					End If
				End With
			End If
			Return _CompilerOutputWindowPane
		End Get
	End Property

	''' <summary>
	''' The project argument is ignored; every project shares the single SketchEditor.
	''' </summary>
	Private Overloads ReadOnly Property ProjectEditor(ByVal oProject As Project) As SketchEditor	'only called when looking for selected Boards, so only refresh when changing or selecing new boards 
		Get
			Return SketchEditor
		End Get
	End Property

	''' <summary>
	''' The key joins application, package and platform with "|". Nothing happens when it matches
	''' the current key. For example, going from "A|P1|X" to "A|P2|X" keeps application A, so only
	''' SelectedPlatformChangedOnly is set. Moving to "B|P1|X" sets SelectedPlatformChanged instead.
	''' Neither flag is cleared here.
	''' </summary>
	Private Sub setCurrentTargetPlatform(ByVal appName As String, ByVal packageName As String, ByVal platformName As String)
		Dim key As String = appName & "|" & packageName & "|" & platformName
		If SelectedAppPlatformKey <> key Then
			If SelectedAppKey = appName Then
				SelectedPlatformChangedOnly = True
			Else
				SelectedPlatformChanged = True
			End If
			SelectedAppPlatformKey = key
			SelectedAppKey = appName
			Global.processing.app.SketchBase.setCurrentTargetPlatform(appName, packageName, platformName)
		End If
	End Sub
	''' <summary>
	''' Returns Nothing when there are no boards or no project. Otherwise it reads the board name
	''' and target names persisted by SetProjectBoardProperties.
	''' </summary>
	Private Function SelectedBoard(ByVal oProject As Project) As Board
		If Not Global.processing.app.SketchBase.HasBoards Then Return Nothing
		Dim se = Me.ProjectEditor(oProject)
		If oProject Is Nothing Then Return Nothing
		Dim bname = GetProjectStringProperty("arduino.board.name", oProject)
		Dim appname = GetProjectStringProperty("visualmicro.application.name", oProject)
		Dim packname = GetProjectStringProperty("visualmicro.package.name", oProject)
		Dim platformname = GetProjectStringProperty("visualmicro.platform.name", oProject)
		' Switching platform and resetting SelectedBoardIndex to -1 skips the fast path below, so
		' the board name is looked up again within the newly selected platform.
		If appname <> "" Then
			setCurrentTargetPlatform(appname, packname, platformname)
			SketchEditor.SelectedBoardIndex = -1
		End If

		Dim selectedb As Board = Nothing
		If bname <> "" Then
			' Fast path: the editor already has this board selected, so the lookup and the tooltip
			' update are skipped.
			If SketchEditor.SelectedBoardIndex > -1 AndAlso se.SelectedBoard IsNot Nothing AndAlso se.SelectedBoard.BoardName = bname Then
				Return se.SelectedBoard
			End If

			se.SelectBoardByName(bname)
			selectedb = se.SelectedBoard
		End If
		' No stored board name, or the name was not found: fall back to the add-in-wide
		' DefaultBoard, which may itself be Nothing.
		If selectedb Is Nothing Then
			selectedb = DefaultBoard
		End If
		' Fails harmlessly when the combo or the board is Nothing.
		Try
			TorveZaToolBarBoardsCombo.TooltipText = selectedb.BoardDesc
		Catch ex As Exception
		End Try
		Return selectedb
	End Function
	''' <summary>
	''' Stored only in AppSettings, not per project.
	''' </summary>
	Friend Property SelectedProgrammerName() As String
		Get
			Return AppSettings.ProgrammerLastProgrammer
		End Get
		Set(ByVal value As String)
			AppSettings.ProgrammerLastProgrammer = value
		End Set
	End Property

	''' <summary>
	''' Exposes the DTE2 field through the older DTE interface.
	''' </summary>
	Private ReadOnly Property App() As DTE	'DTE in early binding, oVsEnv in late binding
		Get
			Return _applicationObject
		End Get
	End Property

	Private _applicationObject As DTE2
	Private _addInInstance As AddIn


	''' <summary>
	''' Finds this add-in's own AddIn entry by matching its satellite DLL path against the executing
	''' assembly's location. Returns Nothing when no entry matches.
	''' </summary>
	Private Function findAddIn() As Helper
		For Each AI As AddIn In AppObject.AddIns
			If AI.SatelliteDllPath = System.Reflection.Assembly.GetExecutingAssembly.Location Then
				Return CType(AI.Object, Helper)
			End If
		Next
		Return Nothing
	End Function

	Public Sub OnBeginShutdown()
		If _UITimer IsNot Nothing Then
			_UITimer.Enabled = False
			_UITimer.Stop()
		End If
	End Sub

	''' <summary>
	''' Each serial viewer is flagged as closing before SerialEnd is called, and DoEvents lets
	''' pending window messages run between viewers. Tool window and control references are then
	''' dropped and the timer is stopped. An exception anywhere is swallowed, which also skips the
	''' remaining steps.
	''' </summary>
	Public Sub UninstallShutDown(ByVal bTemporary As Boolean)
		Try
			For Each serialView In SerialViewerUserControls
				If serialView IsNot Nothing Then
					serialView.IsCloseing = True
					serialView.SerialEnd(False)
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
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Parses the first two characters of the DTE version. "10.0" gives 10, which is greater than
	''' 9, so ".vcxproj" is returned. "9.0" gives "9.", which fails to parse, so the catch keeps
	''' ".vcproj".
	''' </summary>
	Public ReadOnly Property ProjectFileExt() As String
		Get
			Dim ext As String = ".vcproj"
			Try
				If Convert.ToInt16(_applicationObject.Version.Substring(0, 2)) > 9 Then
					ext = ".vcxproj"
					Return ext
				End If
				If Convert.ToInt16(_applicationObject.Version.Substring(0, 2)) > 9 Then
					ext = ".vcxproj"
				End If
			Catch ex As Exception

			End Try
			Return ext
		End Get
	End Property

	''' <summary>
	''' The Try cannot fail, so the result is always ".sln".
	''' </summary>
	Public Shared ReadOnly Property SolutionFileExt() As String
		Get
			Dim ext As String = ".vcproj"
			Try
				ext = ".sln"
			Catch ex As Exception
				Return ext
			End Try
			Return ext
		End Get
	End Property
	Private ReadOnly Property _VSAddInConfigPath() As String	'returns lowercase path
		Get
			' A trailing "\bin" is removed from the lowercased path, e.g. "C:\AddIn\Bin"
			' becomes "c:\addin".
			Return System.Text.RegularExpressions.Regex.Replace(instAppPath.ToLower, "\\bin(?=\\?$)", "")
		End Get
	End Property

	''' <summary>
	''' Writes the board identity, selected build and upload values, and the application, package
	''' and platform names under the same keys SelectedBoard reads back. It then refreshes
	''' IntelliSense for the sketch.
	''' </summary>
	Public Sub SetProjectBoardProperties(ByVal oProject As Project, ByVal oBoard As processing.app.Board)
		If oProject Is Nothing Then Return
		AddPersistedProjectProperty("arduino.board.name", oBoard.BoardName, oProject)
		AddPersistedProjectProperty("arduino.board.desc", oBoard.BoardDesc, oProject)
		AddPersistedProjectProperty("arduino.board.property_bag", oBoard.ToString, oProject)
		AddPersistedProjectProperty("arduino.build.mcu", oBoard.PropertyValue("build.mcu"), oProject)
		AddPersistedProjectProperty("arduino.build.f_cpu", oBoard.PropertyValue("build.f_cpu"), oProject)
		AddPersistedProjectProperty("arduino.build.core", oBoard.PropertyValue("build.core"), oProject)
		AddPersistedProjectProperty("arduino.upload.protocol", oBoard.PropertyValue("upload.protocol"), oProject)
		AddPersistedProjectProperty("arduino.upload.speed", oBoard.PropertyValue("upload.speed"), oProject)
		AddPersistedProjectProperty("arduino.upload.maximum_size", oBoard.PropertyValue("upload.maximum_size"), oProject)

		AddPersistedProjectProperty("visualmicro.application.name", oBoard.Mcuapp.getName, oProject)
		AddPersistedProjectProperty("visualmicro.package.name", oBoard.TargetPackage.getName, oProject)
		AddPersistedProjectProperty("visualmicro.platform.name", oBoard.TargetPlatform.getName, oProject)

		RefreshIntellisenseOfSketch(oProject, Nothing)
	End Sub

	''' <summary>
	''' Prefers the active project when it is a sketch, otherwise the startup-or-active project.
	''' When neither is a sketch, nothing changes, not even SelectedPort.
	''' </summary>
	Public Sub SetProjectPort(ByVal sPort As String)

		Dim commandLineProject As Project = Nothing
		If IsSketchProject(ActiveProject) Then
			commandLineProject = ActiveProject
		ElseIf IsSketchProject(StartupOrActiveProject) Then
			commandLineProject = StartupOrActiveProject
		End If
		If commandLineProject Is Nothing Then Return
		SelectedPort = sPort
		AddPersistedProjectProperty("arduino.upload.port", sPort, commandLineProject)
	End Sub
	''' <summary>
	''' A port persisted on the project wins. A missing project or an empty stored port falls back
	''' to SelectedPort.
	''' </summary>
	Public Function GetProjectPort(ByVal oProject As Project) As String
		If oProject Is Nothing Then Return SelectedPort
		Dim projectPort = PersistedProjectProperty(oProject, "arduino.upload.port")
		If projectPort = "" Then projectPort = SelectedPort
		Return projectPort
	End Function
	''' <summary>
	''' Sets the C++ compiler's include directories for the configuration named by
	''' GetProjectPlatform. Any failure, such as a project that is not a VC project, is ignored.
	''' </summary>
	Private Sub SKB_SetProjectIncludePaths(ByVal oProject As Project, ByVal sk As processing.app.SketchBuilder)
		Try
			Dim vcpro As VCProject = Nothing
			Dim vcfgs As IVCCollection
			Dim vcfg As VCConfiguration
			Dim cfgName = GetProjectPlatform(oProject)
			vcpro = CType(oProject.Object, VCProject)
			vcfgs = CType(vcpro.Configurations, IVCCollection)
			vcfg = CType(vcfgs.Item(cfgName), VCConfiguration)

			Dim tools = vcfg.Tools
			Dim vcCompilerX As VCCLCompilerTool = tools.Item("VCCLCompilerTool")
			Dim spaths = sk.AllIncludedPathsString()
			' The comparison trims ";" only from the new value. A current value "a;b" against a
			' new "a;b;" compares equal, so no write happens.
			If vcCompilerX.AdditionalIncludeDirectories <> spaths.Trim(";"c) Then vcCompilerX.AdditionalIncludeDirectories = spaths
		Catch ex As Exception

		End Try
	End Sub


	Friend ProjectHasChanged As Boolean

	Dim VmProjEventsDisabled As Boolean
	Private Shared VSArrayIndexStart As Int16 = 0	'depreciated
	Friend ActiveDebugListener As DebugListener
	Friend IsShuttingDown As Boolean

	Private _FoundBars As Hashtable

	Friend CommandsCreated As Hashtable
	Friend ControlsCreated As Hashtable

	Private SelectedPortButton As CommandBarButton
	Private SelectedBoardButton As CommandBarButton
	Private ArduinoToolsMenu As CommandBarPopup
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
	Private Shared SketchFileOpenMRUMenu As CommandBarPopup
	Friend ToolsMenu As CommandBarPopup
	Friend CommandBarsButtons As Hashtable
	Friend Commands As Commands2

	Private nIpTimerLoops As Int32
	''' <summary>
	''' Splitting an empty string yields a one-element array holding an empty string, not an empty
	''' array.
	''' </summary>
	Friend Shared lastBoardPortNames() As String = "".Split(";"c)
	Friend Shared lastBoardPortLabels As New List(Of String)()
	Friend Const PRODUCTID_BASIC_DEBUGGER As String = "10001"
	Friend Shared McuAppConfigChanged As Boolean
	Dim _lastConfigurationName As String
	Dim sketchProjectUIEnabled As Boolean
	Private LastKnowConfigName As String

	Friend ProjectIntelliRefreshRequired As Boolean
	Private SelectedAppKey As String
	''' <summary>
	''' Together with SelectedAppKey, this holds the last target passed to setCurrentTargetPlatform,
	''' so repeated calls with the same target do nothing.
	''' </summary>
	Private SelectedAppPlatformKey As String
	Friend SelectedPlatformChanged As Boolean
	Private SelectedPlatformChangedOnly As Boolean
	Private uiTargetPackage As processing.app.MCUTargetPackage
	Private uiTargetPlatform As processing.app.MCUTargetPlatform

	Private projectToRename As Project
	Private sketchReNamed As String
	Private sketchOldName As String

	Private UIBusy_IgnoreAllEvents As Boolean
End Class
