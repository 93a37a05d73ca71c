' Connects the add-in to the Visual Studio automation model. The constructor captures the DTE,
' stores its solution, selection, document, project-item and window event sources, and loads
' options. InitVS then registers a project-properties extender. Platform loading is lazy: Init,
' guarded by McuApiLoaded, activates the debugger licence check, reloads the MCU platform, builds
' the sketch application and editor, and asks the user to configure when no application is
' installed. A one-shot timer started by SetupUITimer calls Init if needed, builds the UI once
' through SetupUI, then acts on shared flags such as SelectedPlatformChanged, _SketchToAutoOpen
' and ProjectIntelliRefreshRequired, and re-arms itself until shutdown or a UI setup error.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.IO
Imports EnvDTE
Imports EnvDTE80
Imports processing.app.helpers
Imports processing.app.debug
Imports processing.app.windows
Imports processing.app
Imports Microsoft.VisualStudio.CommandBars.CommandBarControl
Imports Microsoft.VisualStudio.CommandBars.CommandBarButton
Imports System.Reflection

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window
    ''' <summary>
    ''' Builds the add-in around the host DTE; the DTE2 cast requires the host object to implement
    ''' DTE2.
    ''' </summary>
    Public Sub New(appObj As DTE, addInst As EnvDTE.AddIn)
        _applicationObject = DirectCast(appObj, DTE2)
        _addInInstance = addInst

        DebugerStarterDelegate = AddressOf DebugerStarterHandler
        instPath = My.Application.Info.DirectoryPath
        instAppPath = My.Application.Info.DirectoryPath
        Try
            ' TraceWrite appends to this file, so deleting it here makes each session's trace
            ' start empty; a failed delete is ignored.
            Dim info As FileInfo = New FileInfo(My.Application.Info.DirectoryPath & "\visualmicro.trace.startup.txt")
            If info.Exists Then info.Delete()
        Catch ex As Exception

        End Try
        Dim EE As Events2 = Me.AppObject.Events
        _SolutionSelectionEvents = EE.SelectionEvents
        _AppEvents = EE.SolutionEvents
        ' Passing Nothing to DocumentEvents and the window event accessors asks for events from
        ' every document or window, not one in particular.
        _DocEvents = EE.DocumentEvents(Nothing)
        _ProjectItemsEvents = EE.GetObject("ProjectItemsEvents")
        Try
        Catch ex As Exception
        End Try

        _WindowEvents = EE.WindowEvents(Nothing)
        _WindowVisibilityEvents = EE.WindowVisibilityEvents(Nothing)

        ' AppSettings must exist before any TraceWrite call, because TraceWrite reads
        ' AppSettings.AddInTrace outside its first Try and would throw on Nothing.
        AppSettings = New AddInToolsOptions(Me)

        If AppSettings.CygwinDirectory <> "" Then TraceWrite("Configuration", "Cygwin: " & AppSettings.CygwinDirectory)

        Commands = _applicationObject.Commands
        _CommandBars = _applicationObject.CommandBars
    End Sub

    ''' <summary>
    ''' Registers the project-properties extender and keeps the returned cookie for
    ''' ExtendersDispose; if registration throws, the cookie keeps its default value.
    ''' </summary>
    Private Sub ExtendersInitialize(ByVal _VmApp As AddInApp)
        Try
            CPPProjPropertiesExtenderProvider = New AddInProjectPropertiesExtenderProvider(_VmApp)
            CPPProjPropertiesExtenderProviderCookie = _applicationObject.ObjectExtenders.RegisterExtenderProvider(AddInProjectPropertiesExtenderProvider.ProjectPropertiesCATID, AddInProjectPropertiesExtenderProvider.DynamicExtenderName, CPPProjPropertiesExtenderProvider, "")
        Catch ex As Exception

        End Try
    End Sub


    Private Sub ExtendersDispose()
        Try

            ' Under Option Strict Off the cookie is converted to Boolean, so a zero cookie means
            ' nothing was registered and unregistering is skipped.
            If CPPProjPropertiesExtenderProvider IsNot Nothing AndAlso CPPProjPropertiesExtenderProviderCookie Then

                _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPProjPropertiesExtenderProviderCookie)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub InitVS()
        ExtendersInitialize(Me)
        MenuBar = GetCommandBar("MenuBar", "")
    End Sub


    Public DebugToolEnabled As Boolean = False
    Public SilentFileOpen As Boolean = False
    ''' <summary>
    ''' DebugerStarterHandler, assigned to DebugerStarterDelegate in the constructor, must match
    ''' this signature.
    ''' </summary>
    Public Delegate Function DebugerStarter(ByVal sBoard As McuPlatformInfo, ByVal bSkipStartupProjects As Boolean) As Boolean

#Region " McuExtras Loading "
    ''' <summary>
    ''' McuApiLoaded is set before any work, so later calls from AddinLaunched or the timer return
    ''' at once even if loading below failed.
    ''' </summary>
    Public Sub Init()
        If McuApiLoaded Then Return
        McuApiLoaded = True
        Try
            ' Runs before the platform load because OnLoadMCUPlatformSpecificAPI reads
            ' DebugToolEnabled to choose a platform location.
            TryActivateDebugger()
        Catch ex As Exception

        End Try
        Try
            OnLoadMCUPlatformSpecificAPI(AppSettings.LastApplicationName)
        Catch ex As Exception

        End Try
        ' If a directory is configured but no application is registered, the application found at
        ' that directory is given the configured IDE and sketchbook paths and the core is
        ' reloaded. Both sides of And are always evaluated.
        If AppSettings.ArduinoDirectory <> "" And processing.app.SketchBase.mcuApplications.InstalledApps.Count = 0 Then
            Dim app As MCUApplication = processing.app.SketchBase.mcuApplications.FindAppByLocation(AppSettings.ArduinoDirectory)
            If app IsNot Nothing Then
                app.IdePath = AppSettings.ArduinoDirectory
                app.SketchbookPathUserChoice = AppSettings.ArduinoDirectorySketchbook
                ReloadMcuApiCore()
            End If
        End If

        Try
            ' Checked again after the step above; if nothing is installed yet, the configure
            ' dialog runs and a reload follows only when it reports an installed IDE.
            If processing.app.SketchBase.mcuApplications.InstalledApps.Count = 0 Then
                Dim bInstalledIDE As Boolean = helpers.AddinDialogs.RunConfigurePluginDialog()
                Try
                    If bInstalledIDE Then ReloadMcuApiCore()
                Catch ex As Exception
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reloads global properties, creates a new PApplet, reinitialises the platform, then opens the
    ''' editor that the rest of the class uses as SketchEditor.
    ''' </summary>
    Private Sub OnLoadMCUPlatformSpecificAPI(Optional ByVal defaultAppId As String = "")
        If processing.app.SketchBase.GlobalProperties IsNot Nothing Then processing.app.SketchBase.GlobalProperties.ReloadAll()
        SketchApp = New processing.app.PApplet(Me)

        Dim platformLocation As String = ""
        ' The location stays empty unless the debug tool is enabled; then an empty config path
        ' falls back to the user's Documents folder plus a subfolder.
        If DebugToolEnabled Then
            platformLocation = AppSettings.MyVisualMicroConfigPath
            If platformLocation = "" Then platformLocation = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Visual Micro"
        End If
        processing.app.SketchBase.ReInitMCUPlatform(defaultAppId, platformLocation)

        ' After an install error the editor is not reopened, so SketchEditor keeps its previous
        ' value, possibly Nothing; callers reach it inside Try blocks.
        If processing.app.SketchBase.Preferences.systemDisabledBecauseOfInstallError Then
            Return
        End If

        SketchEditor = SketchApp.EditorOpen(Me)
    End Sub

    ''' <summary>
    ''' Replaces the options and compares them against the old set to decide what must be rebuilt.
    ''' </summary>
    Friend Sub OnAddInPropertiesChanged(newOptions As AddInToolsOptions)
        Dim oldOptions As AddInToolsOptions = AppSettings
        AppSettings = newOptions
        ' The UI is removed only when the add-in goes from installed to not installed, and only if
        ' it was built.
        If Not AppSettings.AddInInstalled And oldOptions.AddInInstalled Then If _UIIsSet Then UICleanUp(False)

        ' The flag is cleared before reloading, so a reload that fails is not retried on the next
        ' options change unless the flag is set again.
        If AppSettings.CygwinDirectory <> oldOptions.CygwinDirectory Or McuAppConfigChanged Or AppSettings.MyVisualMicroConfigPath <> oldOptions.MyVisualMicroConfigPath Then
            McuAppConfigChanged = False
            CompilerWindowPaneReset()
            compilerMessage("Ready")
            compilerMessage(" ")
            compilerMessage(" ")
            compilerMessage(" ")
            ReloadMcuApiCore()
        End If
    End Sub

    ''' <summary>
    ''' With no board selected nothing is refreshed; otherwise the board list, programmer list and
    ''' libraries menu are rebuilt.
    ''' </summary>
    Friend Sub UIMcuTargetPlatformChanged()
        If IsShuttingDown Then Return
        Try
            If SketchEditor.SelectedBoard Is Nothing Then
            Else
                RefreshCommandBarBoards()
                AddProgramerToggleList()
                RefreshCommandBarLibsMenu()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as UIMcuTargetPlatformChanged but leaves the board list alone, refreshing only
    ''' programmers and libraries.
    ''' </summary>
    Private Sub UIMcuTargetPlatformChangedOnly()
        If IsShuttingDown Then Return
        Try
            If SketchEditor.SelectedBoard Is Nothing Then
            Else
                AddProgramerToggleList()
                RefreshCommandBarLibsMenu()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the platform with no default application, refreshes menus and explorer, and sets
    ''' ProjectIntelliRefreshRequired so the timer loop refreshes IntelliSense on a later tick.
    ''' </summary>
    Friend Sub ReloadMcuApiCore()
        Try

            OnLoadMCUPlatformSpecificAPI()
            RefreshCommandBarBoards()
            RefreshCommandBarLibsMenu()
            RefreshMicroPlatformExplorerIfOpen()
            ProjectIntelliRefreshRequired = True
            helpers.AppNamesComboListData = Nothing
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Public HasCheckForUpdate As Boolean = False
    Private StartUpUIError As Boolean = False

#Region " Project Add "
    Private Sub xProjectAdded(o As EnvDTE.Project)

    End Sub
#End Region

    ''' <summary>
    ''' Returns True once the UI exists, and False when the add-in is not installed or shutting
    ''' down, which makes _processTimerEvents stop for that tick. Exit Function returns the default
    ''' False.
    ''' </summary>
    Public Function SetupUI() As Boolean
        If _UIIsSet Then Return True 'OK already done so job done
        If Not AppSettings.AddInInstalled Then Return False
        Dim bOK As Boolean = False
        Dim sReady As String = ""

        If IsShuttingDown Then Return False

        If IsShuttingDown Then Return False
        Try
            TraceWrite("Create UI command items", "Begin")
            CreateCommandBarItems()
            If IsShuttingDown Then Exit Function
            Activated_UIConfigureForSketch()
            TraceWrite("Create UI command items", "End")
        Catch ex As Exception
            If IsShuttingDown Then Exit Function
            Try
                TraceWrite("Unable to create UI command items", ex.Message)
                MsgBox("Visual Micro failed to create UI command items " & vbCrLf & vbCrLf & ex.Message)
            Catch
            End Try
            ' Setting this makes _UITimer_Elapsed return without re-arming, ending the timer loop;
            ' SetupUI still returns True.
            StartUpUIError = True
        End Try

        Try
            ' sReady is never changed, so this clears the status bar.
            AppObject.StatusBar.Text = sReady
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' When the debugger is unlicensed, the dialog is shown at most once every 14 days unless the
    ''' user opted out; for example a last check 10 days ago shows nothing, while 14 or more days
    ''' shows the dialog and stores today.
    ''' </summary>
    Friend Sub TryActivateDebugger()
        DebugToolEnabled = False

        Try
            DebugToolEnabled = ProductManager.ProductActivated(PRODUCTID_BASIC_DEBUGGER)
        Catch ex As Exception

        End Try
        If DebugToolEnabled = False Then
            Try
                If DateTime.Today.Subtract(AppSettings.LastPowerToolsDebuggerCheckDateTime).TotalDays >= 14 And AppSettings.StopTryingToSellMeStuff = False Then
                    AddinDialogs.UnlicensedDebuggerDialog()
                    AppSettings.LastPowerToolsDebuggerCheckDateTime = DateTime.Today
                End If
            Catch ex As Exception
            End Try
            Return
        End If

    End Sub
#Region " Forms "
    Public SketchApp As processing.app.PApplet
    Public SketchEditor As processing.app.SketchEditor
#End Region

#Region " Debugger Stuff "
    ''' <summary>
    ''' Clears the visualization extensions and reloads them from three folders in order: beside the
    ''' startup project, in the user's Documents folder, and beside this assembly. debugMsg is set
    ''' only when at least one extension is found; an exception or a shutdown check returns False.
    ''' </summary>
    Friend Function ReloadDebuggerExtensions(ByRef debugMsg As String) As Boolean
        Try
            Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionsFinder.ClearAll()
            Dim d = New FileInfo(StartupOrActiveProject.FullName)
            Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionsFinder.AddFromPath(d.Directory.FullName & "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function
            Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionsFinder.AddFromPath(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function
            Dim d2 = New FileInfo(Assembly.GetExecutingAssembly().Location)
            Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionsFinder.AddFromPath(d2.Directory.FullName & "\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function
            If Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionsFinder.DataExtensions.Count > 0 Then debugMsg = "Visual micro found debugger extensions " & Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionsFinder.DataExtensions.Count.ToString
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region " Application Navigation "
    ''' <summary>
    ''' With tracing off, categories "Adding", "Added", "Get" and any starting with "Create" or
    ''' "Get" are dropped entirely, for example TraceWrite("Create UI command items", "Begin");
    ''' other categories still reach the status bar. With tracing on, every call also goes to the
    ''' trace output and file.
    ''' </summary>
    Private Sub TraceWrite(ByVal c As String, ByVal s As String)
        Try
            If Not AppSettings.AddInTrace Then
                Select Case c
                    Case "Adding"
                        Return
                    Case "Added"
                        Return
                    Case "Get"
                        Return
                End Select
                If c.IndexOf("Create") = 0 Or c.IndexOf("Get") = 0 Then Return
            End If

            ' An "End" message clears the status bar instead of showing text.
            If s = "End" Then
                _applicationObject.StatusBar.Text = ""
            Else
                _applicationObject.StatusBar.Text = "Visual Micro: " & c & " - " & s
            End If
        Catch ex As Exception
        End Try
        If Not AppSettings.AddInTrace Then Return
        Try
            traceMessage(c & vbTab & s)
            ' Opened in append mode for each call and closed straight away.
            Dim writer As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\visualmicro.trace.startup.txt", True)
            writer.WriteLine(c & vbTab & s)
            writer.Close()
        Catch ex As Exception
        Finally
        End Try
    End Sub

#End Region

#Region " UI Setup "

    ''' <summary>
    ''' Loads the platform if needed, then builds the UI; errors from either step are swallowed.
    ''' </summary>
    Public Sub AddinLaunched()
        Try
            If Not McuApiLoaded Then Init()
        Catch ex1 As Exception

        End Try

        Try
            SetupUI()
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' AutoReset is False, so the first tick comes after one second and each later tick only
    ''' happens because the handler restarts the timer.
    ''' </summary>
    Public Sub SetupUITimer()
        _UITimer = New Timers.Timer(1000)
        _UITimer.AutoReset = False
        _UITimer.Start()
    End Sub

    ''' <summary>
    ''' The two early returns sit before the Try, so they skip the Finally and stop the loop for
    ''' good; any other path, including exceptions and the Return inside the Try, re-arms the timer
    ''' at 500 ms.
    ''' </summary>
    Private Sub _UITimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _UITimer.Elapsed
        If IsShuttingDown Then Return
        If StartUpUIError Then Return
        Try
            _UITimer.Stop()
            If Not McuApiLoaded Then Init()
            _processTimerEvents()
            If IsShuttingDown Then Return
        Catch ex As Exception
        Finally
            _UITimer.Interval = 500
            _UITimer.Start()
        End Try
    End Sub


    ''' <summary>
    ''' Runs one pass of deferred work; each step checks IsShuttingDown so a shutdown stops the rest
    ''' of the pass.
    ''' </summary>
    Private Sub _processTimerEvents()
        Try
            If Not SetupUI() Then Return
            If IsShuttingDown Then Return

            ' If both flags are set, only the full change runs this tick; the other flag stays set
            ' and is handled on a later tick.
            If SelectedPlatformChanged Then
                SelectedPlatformChanged = False
                UIMcuTargetPlatformChanged()
            Else
                If SelectedPlatformChangedOnly Then
                    SelectedPlatformChangedOnly = False
                    UIMcuTargetPlatformChangedOnly()
                End If
            End If

            If IsShuttingDown Then Return

            If projectToRename IsNot Nothing Then RenameSketch()

            ' The name is copied and cleared before opening, so a failing open is not retried on
            ' every tick; the document to close prompts to save first.
            If _SketchToAutoOpen <> "" Then
                If _DocToAutoClose IsNot Nothing Then _DocToAutoClose.Close(vsSaveChanges.vsSaveChangesPrompt)
                Dim sketchName As String = _SketchToAutoOpen
                _SketchToAutoOpen = ""
                OpenOrCreateSketch(sketchName)
            End If
            If IsShuttingDown Then Return

            If AppSettings.AllowNetworkDiscovery Then
                ' The counter resets after passing 3, so discovery refreshes on every fourth tick,
                ' about every two seconds at the 500 ms interval.
                nIpTimerLoops += 1
                If nIpTimerLoops > 3 Then
                    nIpTimerLoops = 0
                    Try
                        processing.app.SketchBase.discoveryManager.refresh()
                    Catch ex As Exception

                    End Try
                End If

            End If

            AddSerialPortsList()
            If IsShuttingDown Then Return

            ' A change of active build configuration name marks IntelliSense for refresh; the name
            ' is remembered so the same configuration triggers only once.
            If _applicationObject.Solution IsNot Nothing AndAlso _applicationObject.Solution.SolutionBuild.ActiveConfiguration IsNot Nothing AndAlso _applicationObject.Solution.SolutionBuild.ActiveConfiguration.Name <> _lastConfigurationName Then
                ProjectIntelliRefreshRequired = True
                _lastConfigurationName = _applicationObject.Solution.SolutionBuild.ActiveConfiguration.Name
            End If

            If IsShuttingDown Then Return

            ' The flag is not reset here, and only an active sketch project is refreshed.
            If ProjectIntelliRefreshRequired Then
                Try
                    If ActiveProject IsNot Nothing AndAlso IsSketchProject(ActiveProject) Then RefreshIntellisenseOfSketch(ActiveProject, Nothing)
                Catch ex As Exception
                    _applicationObject.StatusBar.Text = "Visual micro intellisense refresh failed"
                End Try
            End If

            If IsShuttingDown Then Return
            Try
                Try
                    ' A check less than a day old marks updates as done for this session.
                    ' Otherwise the current time is stored even when CheckForUpdates is off, so on
                    ' the next tick the stored time is under a day old and the flag becomes True
                    ' without checking.
                    If HasCheckForUpdate = False Then
                        If (DateTime.Now - AppSettings.LastUpdateCheckDateTime).TotalDays < 1 Then HasCheckForUpdate = True
                    End If
                Catch ex As Exception
                End Try
                If HasCheckForUpdate = False Then
                    Dim olddate As DateTime = AppSettings.LastUpdateCheckDateTime
                    AppSettings.LastUpdateCheckDateTime = DateTime.Now
                    If AppSettings.CheckForUpdates Then
                        HasCheckForUpdate = True
                        Dim autoUpdate As New AppAutoUpdate(Me)
                        autoUpdate.AutoUpdateCheck()
                    End If
                End If
            Catch ex As Exception
                _applicationObject.StatusBar.Text = "Visual micro auto update check failed"
            End Try

        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' After a solution closes the UI is configured as if no sketch is active.
    ''' </summary>
    Private Sub _AppEvents_AfterClosing()
        Try
            If VMConfigIsNotValid Then Return
            If IsShuttingDown Then Return
            UIConfigureForSketch(False)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _AppEvents_BeforeClosing()
    End Sub

    Private Sub _solutionselectionevents_OnChange()
        Try
            If VMConfigIsNotValid Then Return
            If IsShuttingDown Then Return
            UIConfigureForSketch(IsSketchProject(ActiveProject))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure each sketch project holds its sketch files; a failing project shows a status
    ''' message and pauses the thread one second, and an outer failure returns before the UI is
    ''' configured.
    ''' </summary>
    Private Sub _events_Opened()
        If VMConfigIsNotValid Then Return
        If IsShuttingDown Then Return
        Try
            If AppObject.Solution.Projects.Count = 0 Then Return
            For Each oProject As EnvDTE.Project In AppObject.Solution.Projects
                If Not IsSketchProject(oProject) Then Continue For
                Try
                    EnsureSketchFilesInProject(oProject)
                Catch ex As Exception
                    AppObject.StatusBar.Text = "Visual micro is unable to ensure project sketch files: " & ex.Message
                    Threading.Thread.Sleep(1000)
                End Try
            Next
        Catch ex As Exception
            Return
        End Try
        UIConfigureForSketch(IsSketchProject(ActiveProject))
        If ActiveProject Is Nothing Then Return
    End Sub

    ''' <summary>
    ''' Reads the reference search paths only when the DTE version string starts with "8" or "9",
    ''' such as "9.0"; any other version, or a Nothing project, gives "".
    ''' </summary>
    Function GetProjectReferences(ByVal oProject As EnvDTE.Project) As String
        If oProject Is Nothing Then Return ""
        If oProject.DTE.Version.Substring(0, 1) = "8" Or oProject.DTE.Version.Substring(0, 1) = "9" Then
            Return CType(oProject.Properties.Item("AssemblyReferenceSearchPaths").Value, String)
        End If
        Return ""
    End Function

    'General Use Helper Subs
    Function GetOutputWindow(ByVal guidType As String) As EnvDTE.OutputWindowPane
        ' The window found by this GUID is cast to OutputWindow; panes are matched on GUID
        ' ignoring case, and an exception is thrown when none matches.
        Dim w As Window = AppObject.Windows.Item("{34E76E81-EE4A-11D0-AE2E-00A0C90FFFC3}")
        Dim oc As OutputWindow = CType(w.Object, OutputWindow)
        For Each op As OutputWindowPane In oc.OutputWindowPanes
            If op.Guid.ToUpper = guidType.ToUpper Then Return op
        Next
        Throw New Exception("Output window not found: " & guidType)
    End Function

    ''' <summary>
    ''' Writes the message and then the full exception text to whichever output pane is active; no
    ''' line break is added between them.
    ''' </summary>
    Sub TraceException(ByVal sMsg As String, ByVal ex As Exception)
        AppObject.ToolWindows.OutputWindow.ActivePane.OutputString(sMsg)
        AppObject.ToolWindows.OutputWindow.ActivePane.OutputString(ex.ToString)
    End Sub

    ''' <summary>
    ''' Any failure, such as a missing property or a Nothing value, yields an empty string.
    ''' </summary>
    Private Function GetPropertyString(ByVal oProperties As Properties, ByVal sName As String) As String
        Try
            Return oProperties.Item(sName).Value.ToString
        Catch ex As Exception
        End Try
        Return ""
    End Function

End Class
