' Handles the add-in's startup and its periodic UI upkeep: loading the microcontroller platform
' configuration, building the command-bar UI once, and running a self-rearming timer that acts on
' flags set elsewhere. AddinLaunched loads the platform API if needed and then calls SetupUI.
' SetupUITimer starts a one-shot timer, and each tick runs _processTimerEvents before re-arming.
' That routine reads pending-work fields in a fixed order: toolchain reload, platform change,
' rename, auto-open, discovery, intellisense and update check. Each one-shot flag is cleared when
' it is handled. ReloadMcuApiCore moves itself onto the UI thread and holds the timer off until it
' finishes. IsShuttingDown is rechecked between steps so that a closing IDE cuts work short.
Option Strict Off
Option Explicit On

Imports System.Diagnostics
Imports System.IO
Imports System.Threading

Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCCodeModel
Imports Microsoft.VisualStudio.VCProjectEngine

Imports EnvDTE
Imports EnvDTE80

Imports processing.app
Imports processing.app.debug
Imports processing.app.helpers
Imports processing.app.forms

Imports Visual.Micro.Utils
Imports Visual.Micro.Utils.LicenseShared

Imports Visual.Micro.Debugger
Imports Visual.Micro.Debugger.Extensions

Imports VB = Microsoft.VisualBasic
Partial Public Class AddInApp
    Inherits IdeMessageConsumer : Implements System.Windows.Forms.IWin32Window
#Region " Base VM app code "



    ''' <summary>
    ''' Rebuilds SketchApp from scratch. Global properties are reloaded and the contributions path
    ''' is set before the new PApplet is constructed. A tools folder is resolved only when the debug
    ''' tool is enabled; otherwise an empty string is passed to ReInitMCUPlatform. An empty
    ''' configured path falls back to the user's Documents folder.
    ''' </summary>
    Private Sub OnLoadMCUPlatformSpecificAPI(Optional ByVal defaultAppId As String = "")
        If Not processing.app.SketchBase.GlobalProperties Is Nothing Then processing.app.SketchBase.GlobalProperties.ReloadAll()
        processing.app.SketchBase.ContributionsPath = AppSettings.ContributionsFolderName
        SketchApp = New PApplet(Me)
        Dim MyToolsXmlFolder As String = ""
        If DebugToolEnabled Then
            MyToolsXmlFolder = AppSettings.MyVisualMicroConfigPath
            If (MyToolsXmlFolder = "") Then
                Try
                    MyToolsXmlFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Visual Micro"
                    TraceWrite("Info", "MyVisualMicro location " & MyToolsXmlFolder, False)
                Catch ex As Exception
                    TraceWrite("Error", "MyVisualMicro location " & ex.Message, False)
                End Try
            End If
        End If

        Try
            ' A failed reinitialisation is logged, not rethrown, so the method carries on. Status
            ' messages are traced with Force set, so they reach the status bar even when tracing
            ' is off.
            SketchApp.ReInitMCUPlatform(defaultAppId, MyToolsXmlFolder)
            If SketchApp.mcuApplications.StatusMessages.Count > 0 Then
                TraceWrite("Status", String.Join(Environment.NewLine, SketchApp.mcuApplications.StatusMessages.ToArray), True)
            End If
        Catch ex As Exception
            TraceWrite("Error", "Unable to initialize applications and platforms configuations " & ex.Message, False)
        End Try

        ' Returning here skips EditorOpen, so SketchEditor keeps its previous value during
        ' shutdown.
        If IsShuttingDown Then Exit Sub
        Try
            Dim msg As String = String.Join(Environment.NewLine, SketchApp.mcuApplications.StatusMessages.ToArray)
            ' Reading the count sits in its own Try, so a failed reinitialisation above produces
            ' only an error trace here.
            TraceWrite("Status", "Available application configuations =  " & SketchApp.mcuApplications.Count.ToString, False)
        Catch ex As Exception
            TraceWrite("Error", "Mcu application configurations are unavailable", False)
        End Try

        ' SketchEditor is replaced with the new editor. The platform-change handlers below read
        ' SelectedBoard from it.
        SketchEditor = SketchApp.EditorOpen(Me)

    End Sub

    Friend Sub OnAddInPropertiesChanged(ByVal newOptions As AddInToolsOptions)
        ' The old settings are kept so they can be compared with the new ones after the swap.
        Dim myOptions As AddInToolsOptions = AppSettings

        AppSettings = newOptions



        ' The UI is torn down only on the change from installed to not installed, and only if it
        ' has been built.
        If AppSettings.AddInInstalled = False And myOptions.AddInInstalled AndAlso _UIIsSet Then
            UICleanUp(False)
        End If


        ' A reload happens when the Cygwin folder or the config path changes, or when the shared
        ' McuAppConfigChanged flag is set. The flag is reset first so that a single request
        ' triggers a single reload.
        If AppSettings.CygwinDirectory <> myOptions.CygwinDirectory Or
           AddInApp.McuAppConfigChanged Or
           AppSettings.MyVisualMicroConfigPath <> myOptions.MyVisualMicroConfigPath Then
            AddInApp.McuAppConfigChanged = False
            ' The compiler pane is cleared and shows "Ready" followed by three blank lines before
            ' the reload starts.
            CompilerWindowPaneReset()
            compilerMessage("Ready")
            compilerMessage(" ")
            compilerMessage(" ")
            compilerMessage(" ")
            ReloadMcuApiCore()

        End If


    End Sub

    Friend Sub UIMcuTargetPlatformChanged()
        If IsShuttingDown Then Exit Sub

        Try
            If Not SketchEditor.SelectedBoard Is Nothing Then
                RefreshCommandBarBoards()
                RefreshCommandBarLibsMenu()
            End If
            AddProgramerToggleList(Nothing)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same as UIMcuTargetPlatformChanged, but the boards menu is left alone; only the libraries
    ''' menu and the programmer list are refreshed.
    ''' </summary>
    Private Sub UIMcuTargetPlatformChangedOnly()
        If IsShuttingDown Then Exit Sub
        Try
            If Not SketchEditor.SelectedBoard Is Nothing Then
                RefreshCommandBarLibsMenu()
            End If
            AddProgramerToggleList(Nothing)
        Catch ex As Exception

        End Try

    End Sub



    Friend Sub ReloadMcuApiCore()
        Try
            ' When called off the UI thread, such as from the timer's thread, the timer is
            ' disabled and the method calls itself synchronously on the UI thread. This early exit
            ' has no Finally, so the timer stays off until the UI-thread call re-enables it.
            If ctlInvokable.InvokeRequired Then
                _UITimer.Enabled = False
                ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf ReloadMcuApiCore))
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        Try
            Dim reloadError As Exception = Nothing
            Try
                ' The platform is loaded before the board and library menus that read from it. A
                ' failure skips whichever of the remaining steps come after it.
                OnLoadMCUPlatformSpecificAPI()
                RefreshCommandBarBoards()
                RefreshCommandBarLibsMenu()

            Catch ex As Exception
                ' Reported below in place of the completion message.
                reloadError = ex
            End Try
            Try
                ' Kept in its own Try so that an explorer failure does not change the completion
                ' message.
                RefreshMicroPlatformExplorerIfOpen()
            Catch ex As Exception
            End Try

            ' Cleared even when the steps above failed, because their exceptions are caught.
            ' Otherwise every tick would reload again.
            SketchBase.ToolChainReloadRequired = False
            ' Requests an intellisense refresh on a later tick. Clearing the combo data makes the
            ' application-name list be rebuilt.
            Me.ProjectIntelliRefreshRequired = True
            Try
                Helper.AppNamesComboListData = Nothing
            Catch ex As Exception

            End Try

            If reloadError Is Nothing Then
                builderMessage("Toolchain reload complete")
            Else
                builderMessage("Error during toolchain reload" & vbCrLf & reloadError.Message)
            End If
        Catch ex As Exception
            builderMessage("Error during toolchain reload" & vbCrLf & ex.Message)

        Finally
            ' Re-enabled on every path, so the tick that was paused at the top resumes polling.
            _UITimer.Enabled = True
        End Try
    End Sub


    Private Sub xProjectAdded(ByVal o As Project)

    End Sub

    ''' <summary>
    ''' Idempotent once _UIIsSet is true. It returns False when the add-in is not installed, and
    ''' also on the shutdown exits because a Boolean function defaults to False; either way the
    ''' current timer tick stops. A failed UI build still returns True but sets StartUpUIError.
    ''' </summary>
    Public Function SetupUI() As Boolean
        If _UIIsSet Then Return True
        If AppSettings.AddInInstalled = False Then Return False

        Dim MessageText As String = ""
        Dim MessageDoEvents As Boolean = False

        If IsShuttingDown Then Exit Function
        If IsShuttingDown Then Exit Function

        Try
            TraceWrite("Create UI command items", "Begin", False)
            ' Command-bar items are created before Activated_UIConfigureForSketch runs.
            CreateCommandBarItems()
            If IsShuttingDown Then
                Exit Function
            End If

            Activated_UIConfigureForSketch()

            TraceWrite("Create UI command items", "End", False)

        Catch ex As Exception
            If IsShuttingDown Then
                Exit Function
            End If

            Try
                TraceWrite("Unable to create UI command items", ex.Message, False)
                ' The message box has its own Try so that a display failure cannot stop
                ' StartUpUIError from being set.
                MsgBox("Visual Micro failed to create UI command items " & vbCrLf & vbCrLf & ex.Message)
            Catch exx As Exception

            End Try
            ' This makes _UITimer_Elapsed return before its Try, so the timer is never re-armed
            ' and polling stops for the session.
            StartUpUIError = True
        End Try


        Try
            ' MessageText is never assigned above, so this sets the status bar to empty text.
            AppObject.StatusBar.Text = MessageText
        Catch ex As Exception
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Each step is guarded on its own, so SetupUI is still attempted after the platform API fails
    ''' to load.
    ''' </summary>
    Public Sub AddinLaunched()

        Try
            TraceWrite("Status", "Launched - Mcu Init", False)
            If Helper.McuApiLoaded = False Then
                Init()
            End If

        Catch ex As Exception
            TraceWrite("Launch", "McuApiLoad failed" & ex.Message, False)
        End Try

        If IsShuttingDown Then Exit Sub
        Try
            ' Reading the count throws if Init left SketchApp unusable, and that case is logged as
            ' an error.
            TraceWrite("Status", "Launched. Application configurations loaded = " & SketchApp.mcuApplications.Count.ToString, False)

        Catch ex As Exception
            TraceWrite("Error", "Unable to find or load the application configurations" & System.Environment.NewLine & ex.Message, False)
        End Try

        Try
            SetupUI()

        Catch ex As Exception
            TraceWrite("Launch", "SetupTempUI() failed" & ex.Message, False)
        Finally

        End Try

        'addin 2nd start processing here
        Try
            TraceWrite("Launch", "Complete", False)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' With AutoReset off the timer fires once, and the Elapsed handler re-arms it. Ticks therefore
    ''' cannot overlap when processing takes longer than the interval. The first tick comes after
    ''' 1000 ms.
    ''' </summary>
    Public Sub SetupUITimer()
        _UITimer = New System.Timers.Timer(1000)
        _UITimer.AutoReset = False
        _UITimer.Start()
    End Sub
    Private Sub _UITimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _UITimer.Elapsed
        If IsShuttingDown Then Exit Sub
        ' These exits come before the Try/Finally, so the timer is not restarted and polling stops
        ' for good.
        If StartUpUIError Then Exit Sub

        If IsShuttingDown Then Exit Sub
        '  Coming in from a timer in a sub procedure, need to make sure the try does not contain anything to expect errors


        Try
            ' Stopped while the work runs; the Finally restarts it.
            _UITimer.Stop()
            If Helper.McuApiLoaded = False Then
                Init()
            End If
            _processTimerEvents()
            ' An Exit Sub inside the Try still runs the Finally, so the timer re-arms. The next
            ' tick then returns at the top.
            If IsShuttingDown Then Exit Sub
        Catch
            ' do nothing
        Finally
            ' Every tick after the first is 500 ms after the previous one finishes.
            _UITimer.Interval = 500
            _UITimer.Start()
        End Try
    End Sub

    Private Sub _processTimerEvents()
        Try
            ' Nothing else runs until the UI has been built for an installed add-in.
            If Not SetupUI() Then Exit Sub
            If IsShuttingDown Then Exit Sub

            ' A toolchain reload takes the whole tick. The remaining work waits for the next tick,
            ' about 500 ms later.
            If SketchBase.ToolChainReloadRequired Then
                ReloadMcuApiCore()
                Exit Sub
            End If

            If IsShuttingDown Then Exit Sub

            '  process a command execute that was requested during SketchEditor init
            '  This allows a command to be executed below or in other asynchronous places and 
            '  can proceed even if the SketchEditor is not initialised
            If lastExecCommandName <> "" Then OnStartEventClicked()


            ' A full change takes priority. If both flags are set, only the full change is handled
            ' now; SelectedPlatformChangedOnly stays set and is handled on a later tick.
            If SelectedPlatformChanged Then
                SelectedPlatformChanged = False
                UIMcuTargetPlatformChanged()
            ElseIf SelectedPlatformChangedOnly Then
                SelectedPlatformChangedOnly = False
                UIMcuTargetPlatformChangedOnly()
            End If

            If IsShuttingDown Then Exit Sub
            ' Runs only while a project is waiting to be renamed.
            If Not projectToRename Is Nothing Then RenameSketch()

            If _SketchToAutoOpen <> "" Then
                If Not _DocToAutoClose Is Nothing Then _DocToAutoClose.Close(vsSaveChanges.vsSaveChangesPrompt)
                ' The name is copied and the field cleared before opening, so a failing
                ' OpenOrCreateSketch is not retried on every tick. The document to replace is
                ' closed first, with a prompt to save.
                Dim n As String = _SketchToAutoOpen
                _SketchToAutoOpen = ""
                OpenOrCreateSketch(n)
            End If

            If IsShuttingDown Then Exit Sub

            If AppSettings.AllowNetworkDiscovery Then
                ' Discovery runs on every fourth tick. With discovery enabled, ticks that bring
                ' the counter to 1, 2 and 3 are skipped, and the tick that brings it to 4 resets
                ' it to 0 and refreshes. That is roughly every two seconds at a 500 ms interval.
                nIpTimerLoops += 1
                If nIpTimerLoops > 3 Then
                    nIpTimerLoops = 0
                    Try
                        ' Friendly port names are turned off only when both friendly-name settings
                        ' are off.
                        If AppSettings.ComFriendlyPortNames = False And
                            AppSettings.ComFriendlyPortNamesOnMenus = False Then
                            SketchApp.serialFriendlyNames = False
                        Else
                            SketchApp.serialFriendlyNames = True
                        End If
                        SketchApp.discoveryManager.refresh()

                        Try
                            ' A lookup error is recorded in the settings without failing the
                            ' refresh.
                            If Not SketchApp.discoveryManager.serialPortLookupError Is Nothing Then AppSettings.ComDiscoveryLastError = SketchApp.discoveryManager.serialPortLookupError.ToString
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception
                        Dim dTitle As String = "Port and Network Discovery Error: " & vbCrLf & ex.Message
                        AppSettings.ComDiscoveryLastError = ex.Message
                        ' The counter was already reset, so a failed refresh is shown and retried
                        ' after another four ticks.
                        System.Windows.Forms.MessageBox.Show(SketchApp.ParentWin32window, dTitle, "Visual Micro - WMI or Bonjour Error")
                        TraceWrite("ERROR USB/NET", dTitle)
                    End Try
                End If
            End If

            ' The serial port list is refreshed on every tick, whatever the discovery setting.
            AddSerialPortsList()
            If IsShuttingDown Then Exit Sub

            If Not _applicationObject.Solution Is Nothing Then
                ' unable to launch applications from first instance becuase this line of code fails as no solutionn is loaded
                If Not _applicationObject.Solution.SolutionBuild.ActiveConfiguration Is Nothing Then
                    ' A change in the active configuration name forces an intellisense refresh,
                    ' and the new name is remembered.
                    If _applicationObject.Solution.SolutionBuild.ActiveConfiguration.Name <> _lastConfigurationName Then
                        Me.ProjectIntelliRefreshRequired = True
                        _lastConfigurationName = _applicationObject.Solution.SolutionBuild.ActiveConfiguration.Name
                    End If
                End If
            End If
            If IsShuttingDown Then Exit Sub

            Dim isSketchProj As Boolean
            ' IsSketchProject is called only when one of the three settings needs it; otherwise
            ' isSketchProj stays False.
            If Me.ProjectIntelliRefreshRequired Or AppSettings.AutoHideBoardsBar Or AppSettings.AutoHideSerialBar Then
                isSketchProj = IsSketchProject(ActiveProject)
            End If

            ' Visibility is written only when it differs from the wanted state, so toolbars are
            ' not reset on every tick.
            If AppSettings.AutoHideBoardsBar Then
                If isSketchProj Then
                    If TorveZaToolBarBoards.Visible = False Then TorveZaToolBarBoards.Visible = True
                Else
                    If TorveZaToolBarBoards.Visible Then TorveZaToolBarBoards.Visible = False
                End If
            End If
            If AppSettings.AutoHideSerialBar Then
                If isSketchProj Then
                    If TorveZaToolBarPorts.Visible = False Then TorveZaToolBarPorts.Visible = True
                Else
                    If TorveZaToolBarPorts.Visible Then TorveZaToolBarPorts.Visible = False
                End If
            End If

            ' Intellisense is refreshed only for an active sketch project. A failure is reported
            ' on the status bar instead of being thrown.
            If Me.ProjectIntelliRefreshRequired Then
                Try
                    If Not ActiveProject Is Nothing Then
                        If isSketchProj Then
                            RefreshIntellisenseOfSketch(ActiveProject, Nothing)
                        End If
                    End If
                Catch ex As Exception
                    _applicationObject.StatusBar.Text = "Visual micro intellisense refresh failed"
                End Try
            End If

            If IsShuttingDown Then Exit Sub
            Try
                Try
                    If HasCheckForUpdate = False Then
                        ' A check less than a day old counts as done for this session. For
                        ' example, a check 20 hours ago gives 0.83 days, so no check is made.
                        If (System.DateTime.Now - AppSettings.LastUpdateCheckDateTime).TotalDays < 1 Then
                            HasCheckForUpdate = True
                        End If
                    End If
                Catch ex As Exception
                End Try

                If Not HasCheckForUpdate Then
                    Dim lastCheckDateTime As System.DateTime = AppSettings.LastUpdateCheckDateTime
                    AppSettings.LastUpdateCheckDateTime = System.DateTime.Now
                    If AppSettings.CheckForUpdates Then
                        HasCheckForUpdate = True
                        Dim aau As New AppAutoUpdate(Me)
                        aau.AutoUpdateCheck()
                    End If
                End If

            Catch ex As Exception
                _applicationObject.StatusBar.Text = "Visual micro auto update check failed"
            End Try

        Catch
            ' do nothing
        End Try
    End Sub


    ''' <summary>
    ''' After the solution closes, the UI is configured for a non-sketch state.
    ''' </summary>
    Private Sub _AppEvents_AfterClosing()
        Try
            If VMConfigIsNotValid Then Exit Sub
            If IsShuttingDown Then Exit Sub

            UIConfigureForSketch(False)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears the cached sketch-project results so the next check evaluates the project again.
    ''' </summary>
    Private Sub _AppEvents_BeforeClosing()
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
    End Sub


    ''' <summary>
    ''' On each selection change, the UI is reconfigured according to whether the active project is
    ''' a sketch.
    ''' </summary>
    Private Sub _solutionselectionevents_OnChange()
        '  ActiveConfiguration seems to change for projects not onle when a new selections is made.
        '  i.e. a release might be forced when the project is opeded AND a debug might be forced back a second or so later

        Try
            If VMConfigIsNotValid Then Exit Sub
            If IsShuttingDown Then Exit Sub
            UIConfigureForSketch(IsSketchProject(ActiveProject))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _events_Opened()
        If VMConfigIsNotValid Then Exit Sub
        If IsShuttingDown Then Exit Sub

        ' The cached sketch-project results are dropped because a different solution has just
        ' opened.
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        Try
            ' An empty solution returns before the final UI configuration.
            If AppObject.Solution.Projects.Count = 0 Then Exit Sub

            Dim p As Project
            For Each p In AppObject.Solution.Projects
                If IsSketchProject(p) Then
                    Try
                        EnsureSketchFilesInProject(p)
                    Catch ex As Exception
                        AppObject.StatusBar.Text = "Visual micro is unable to ensure project sketch files: " & ex.Message
                        ' Pauses one second so the status bar error stays visible before the next
                        ' project is processed.
                        System.Threading.Thread.Sleep(1000)

                    End Try
                End If
            Next
        Catch ex As Exception
            ' Any failure while walking the projects skips the final UI configuration.
            Exit Sub
        End Try

        UIConfigureForSketch(IsSketchProject(ActiveProject))

    End Sub


#End Region

#Region " 'Mutual TOOL' API "


    Public Function GetProjectReferences(ByVal oProject As EnvDTE.Project) As String
        If oProject Is Nothing Then Return ""
        ' Only the first character of the version string is checked. "9.0" returns the search
        ' paths, while "10.0" starts with "1" and returns an empty string.
        If oProject.DTE.Version.Substring(0, 1) = "8" Or oProject.DTE.Version.Substring(0, 1) = "9" Then
            Dim o As Object = oProject.Properties.Item("AssemblyReferenceSearchPaths").Value
            Return CType(o, String)
        End If

        Return ""
    End Function

    Public Function GetOutputWindow(ByVal guidType As String) As OutputWindowPane
        Dim ow As OutputWindow
        Dim w1 As Window = AppObject.Windows.Item("{34E76E81-EE4A-11D0-AE2E-00A0C90FFFC3}")
        ' The window fetched by that GUID is cast to OutputWindow so its panes can be enumerated.
        ow = w1.Object

        For Each owp As OutputWindowPane In ow.OutputWindowPanes
            ' GUIDs are compared without regard to case. If no pane matches, an exception is
            ' thrown instead of returning Nothing.
            If owp.Guid.ToUpper = guidType.ToUpper Then
                Return owp
            End If
        Next
        Throw New Exception("Output window not found: " & guidType)
    End Function


#End Region

#Region " Properties - Debugger "

    Friend Sub TryActivateDebugger(ByVal TryActivateOnly As Boolean)
        ' Starts as not enabled, so any exception below leaves the debugger off.
        DebugToolEnabled = False
        Try
            DebugToolEnabled = ProductManager.ProductActivated(AddInApp.PRODUCTID_BASIC_DEBUGGER)
            ' This early return happens only if the activation check itself did not throw. A
            ' throwing check falls through to the activation attempt.
            If TryActivateOnly Then Exit Sub
        Catch

        End Try
        ' attempt to install des anyway, just in case user is not connected to internet

        Try
            Dim lic As String = ProductManager.getLicenseKey(AddInApp.PRODUCTID_BASIC_DEBUGGER)
            ' Activation with the stored key is attempted only when the debugger is not active,
            ' auto rollout is on and a key exists. The status is read again afterwards.
            If Not DebugToolEnabled And ProductManager.AutoRollout And Not String.IsNullOrEmpty(lic) Then
                ' attempt to install des anyway, just in case user is not connected to internet
                Try
                    ProductManager.ActivateProduct(AddInApp.PRODUCTID_BASIC_DEBUGGER, lic)
                    DebugToolEnabled = ProductManager.ProductActivated(AddInApp.PRODUCTID_BASIC_DEBUGGER)
                Catch

                End Try
            End If
        Catch

        End Try

        If Not DebugToolEnabled Then
            ' Once today's date reaches the fixed cutoff, an unlicensed debugger is marked
            ' expired.
            If System.DateTime.Today >= New System.DateTime(2016, 7, 5) Then

                TraceWrite("Alert", "To help us provide better support, please buy a license or upgrade to the latest free release at http://www.sketch-tools.example")

                IsExpired = True
            End If
            Try
                ' And binds tighter than Or, so this reads as IsExpired Or (28 or more days since
                ' last offer And Not StopTryingToSellMeStuff). An expired state shows the dialog
                ' every time, whatever the opt-out.
                If IsExpired Or System.DateTime.Today.Subtract(AppSettings.LastPowerToolsDebuggerCheckDateTime).TotalDays >= 28 And Not AppSettings.StopTryingToSellMeStuff Then
                    AddinDialogs.UnlicensedDebuggerDialog(IsExpired) ' offer the unlicensed debugge

                    ' Stamping today means the next offer for an unexpired install waits another
                    ' 28 days.
                    AppSettings.LastPowerToolsDebuggerCheckDateTime = System.DateTime.Today
                    If IsExpired And DebugToolEnabled Then
                        IsExpired = False
                    End If
                End If

            Catch
            End Try
        End If
    End Sub

#End Region


    Friend Function ReloadDebuggerExtensions(ByRef debugMsg As String) As Boolean
        Try
            ' Clears the list and then adds from three folders in order: the sketch's folder, the
            ' user's Documents folder and the add-in assembly's folder. debugMsg is set only when
            ' at least one extension was found; otherwise it keeps the caller's value. An exit
            ' during shutdown returns False, the Boolean default.
            MicroDebugDataExtensionsFinder.ClearAll()
            ' The folder comes from the full path of the startup or active project.
            Dim fiSketch As FileInfo = New FileInfo(StartupOrActiveProject.FullName)
            MicroDebugDataExtensionsFinder.AddFromPath(fiSketch.Directory.FullName & "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function

            MicroDebugDataExtensionsFinder.AddFromPath(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function
            Dim myLocation As New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            MicroDebugDataExtensionsFinder.AddFromPath(myLocation.Directory.FullName & "\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function

            If MicroDebugDataExtensionsFinder.DataExtensions.Count > 0 Then
                debugMsg = "Visual micro found debugger extensions " & MicroDebugDataExtensionsFinder.DataExtensions.Count.ToString
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

#Region " ... TraceWrite "

    Friend Sub TraceWrite(ByVal c As String, ByVal s As String, Optional ByVal Force As Boolean = False)
        Try
            ' When tracing is off and Force is not set, the listed categories and any category
            ' starting with "Create" or "Get" are dropped. Other categories still reach the status
            ' bar.
            If AppSettings.AddInTrace = False And Force = False Then
                Select Case c
                    Case "Adding", "Added", "Launch", "Task", "Status", "Info", "Mode"
                        Exit Sub
                End Select
                If c.IndexOf("Create") = 0 Or c.IndexOf("Get") = 0 Then Exit Sub
            End If

            ' The message "End" clears the status bar. For example, SetupUI's ("Create UI command
            ' items", "End") clears it only when tracing is on, because the "Create" prefix is
            ' dropped otherwise.
            If s = "End" Then
                _applicationObject.StatusBar.Text = ""
            Else
                _applicationObject.StatusBar.Text = "Visual Micro: " & c & " - " & s
            End If
        Catch ex As Exception

        End Try
        ' Trace and file output depend only on AddInTrace. Force affects just the status bar, so a
        ' forced message is not written to the file while tracing is off.
        If AppSettings.AddInTrace = False Then Exit Sub

        Try
            traceMessage(c & vbTab & s)

            ' The file is appended to in the add-in's folder and is opened and closed on every
            ' call. Any write failure is swallowed.
            Dim fOut As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\visualmicro.trace.startup.txt", True)
            fOut.WriteLine(c & vbTab & s)
            fOut.Close()
        Catch ex As Exception

        Finally
        End Try

        Return
    End Sub

#End Region

End Class
