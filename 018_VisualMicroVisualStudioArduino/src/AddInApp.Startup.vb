' Starts the add-in's MCU platform layer and its command-bar UI, then keeps that UI current from a
' one-shot timer that rearms itself after each tick. AddinLaunched loads the platform API if
' needed and calls SetupUI. Each timer tick runs _processTimerEvents, which acts on pending flags
' such as toolchain reload, platform change, rename and auto-open sketch, clearing each flag
' before it acts. ReloadMcuApiCore moves itself onto the UI thread through ctlInvokable and pauses
' the timer while it rebuilds the configuration and menus. Option changes, solution events and
' debugger licensing feed into the same paths, and most steps check IsShuttingDown and swallow
' exceptions so one failure does not stop the later steps.
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports System.ComponentModel.Design
Imports Visual.Micro.Debugger.Extensions
Imports Visual.Micro.Debugger.Data.Extensions

Partial Public Class AddInApp
    Implements TorneZaAPI.debug.IdeMessageConsumer, System.Windows.Forms.IWin32Window



    ''' <summary>
    ''' AutoReset is set to False in SetupUITimer, so each Elapsed fires once and the handler must
    ''' restart the timer. Elapsed runs on a thread-pool thread, which is why ReloadMcuApiCore
    ''' checks InvokeRequired before it touches UI objects.
    ''' </summary>
    Private WithEvents _UITimer As System.Timers.Timer

#Region "Event Handlers"


    ''' <summary>
    ''' Reloads the global properties and sets the contributions path and allowed host before
    ''' creating PApplet and calling ReInitMCUPlatform, so the reinit sees the current values. The
    ''' config path is filled only when DebugToolEnabled is set. Otherwise an empty path is passed.
    ''' When the setting is blank, a folder under My Documents is used instead.
    ''' </summary>
    Private Sub OnLoadMCUPlatformSpecificAPI(Optional defaultAppId As String = "")

        If Not TorneZaAPI.SketchBase.GlobalProperties Is Nothing Then
            TorneZaAPI.SketchBase.GlobalProperties.ReloadAll()
        End If
        TorneZaAPI.SketchBase.ContributionsPath = AppSettings.ContributionsFolderName
        TorneZaAPI.SketchBase.McuAppAllowedHost = "atmel"

        ' A new PApplet is created on every call, and SketchEditor is replaced from it at the end,
        ' so callers always get an editor tied to the freshly loaded platform.
        SketchApp = New PApplet(Me)
        Dim caPath = ""
        If DebugToolEnabled Then
            caPath = AppSettings.MyLanroRenConfigPath
            If caPath = "" Then
                Try
                    caPath = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Visual Micro"
                    TraceWrite("Info", "MyLanroRen location " & caPath)
                Catch ex As Exception
                    TraceWrite("Error", "MyLanroRen location " & ex.Message)
                End Try
            End If
        End If
        Try
            ' A failing reinit is logged and execution continues. Status messages are passed with
            ' Force = True so TraceWrite shows them even when tracing is off.
            TorneZaAPI.SketchBase.ReInitMCUPlatform(defaultAppId, caPath)
            If TorneZaAPI.SketchBase.mcuApplications.StatusMessages.Count > 0 Then
                TraceWrite("Status", String.Join(System.Environment.NewLine, TorneZaAPI.SketchBase.mcuApplications.StatusMessages.ToArray), True)
            End If

        Catch ex2 As Exception
            TraceWrite("Error", "Unable to initialize applications and platforms configuations " & ex2.Message)
        End Try
        ' Returning here skips EditorOpen, so SketchEditor keeps whatever value it had before this
        ' call.
        If IsShuttingDown Then Return
        Try
            Dim sStatus As String = String.Join(System.Environment.NewLine, TorneZaAPI.SketchBase.mcuApplications.StatusMessages.ToArray)
            TraceWrite("Status", "Available application configuations =  " & TorneZaAPI.SketchBase.mcuApplications.Count.ToString)
        Catch ex4 As Exception
            TraceWrite("Error", "Mcu application configurations are unavailable")
        End Try
        SketchEditor = SketchApp.EditorOpen(Me)

    End Sub


    ''' <summary>
    ''' The old settings are kept so that transitions can be detected after the swap. Switching
    ''' AddInInstalled from on to off tears down the UI if it was built. A toolchain reload runs
    ''' when the Cygwin folder or MyLanroRen path changes, or when McuAppConfigChanged is pending.
    ''' That flag is cleared first, and the compiler pane is reset to "Ready" plus three blank
    ''' lines.
    ''' </summary>
    Friend Sub OnAddInPropertiesChanged(newOptions As AddInToolsOptions)
        Dim oldOptions As AddInToolsOptions = AppSettings
        AppSettings = newOptions
        If Not AppSettings.AddInInstalled And oldOptions.AddInInstalled Then
            If _UIIsSet Then UICleanUp(False)
        End If

        If AppSettings.CygwinDirectory <> oldOptions.CygwinDirectory _
            Or McuAppConfigChanged _
            Or AppSettings.MyLanroRenConfigPath <> oldOptions.MyLanroRenConfigPath Then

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
    ''' The boards and libraries menus are refreshed only when a board is selected, but the
    ''' programmer list is rebuilt every time. Any exception is swallowed, including one raised when
    ''' SketchEditor is Nothing.
    ''' </summary>
    Friend Sub UIMcuTargetPlatformChanged()
        If IsShuttingDown Then Return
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
    ''' This is the lighter variant used for libs-only platform changes: it skips the boards bar and
    ''' rebuilds only the libraries menu and programmer list.
    ''' </summary>
    Private Sub UIMcuTargetPlatformChangedOnly()
        If IsShuttingDown Then Return
        Try
            If Not SketchEditor.SelectedBoard Is Nothing Then
                RefreshCommandBarLibsMenu()
            End If
            AddProgramerToggleList(Nothing)
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' When called off the UI thread, this disables the timer and re-runs itself synchronously
    ''' through ctlInvokable, then returns. The invoked call re-enables the timer in its own Finally
    ''' block. If the InvokeRequired check throws, the reload carries on on the current thread.
    ''' </summary>
    Friend Sub ReloadMcuApiCore()
        Try
            If ctlInvokable.InvokeRequired Then
                _UITimer.Enabled = False
                ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf ReloadMcuApiCore))
                Return
            End If
        Catch
        End Try
        Try
            Dim reloadError As Exception = Nothing
            Try
                ' The order matters: the platform API must be reloaded before the boards and
                ' libraries menus are rebuilt, because the menus read from it.
                OnLoadMCUPlatformSpecificAPI()
                RefreshCommandBarBoards()
                RefreshCommandBarLibsMenu()
            Catch ex As Exception
                ' Reported below in place of the completion message.
                reloadError = ex
            End Try
            Try
                RefreshMicroPlatformExplorerIfOpen()
            Catch ex As Exception
            End Try

            ' Cleared even when the inner steps failed, because their exceptions are caught. A
            ' failing reload is therefore not retried on every tick.
            TorneZaAPI.SketchBase.ToolChainReloadRequired = False


            ' This forces an IntelliSense refresh on the next tick. Clearing AppNamesComboListData
            ' makes the application-name combo rebuild from the reloaded configurations.
            ProjectIntelliRefreshRequired = True
            Try
                Helper.AppNamesComboListData = Nothing
            Catch ex As Exception
            End Try
            If reloadError Is Nothing Then
                builderMessage("Toolchain reload complete")
            Else
                builderMessage("Error during toolchain reload" & vbCrLf & reloadError.Message)
            End If

        Catch ex2 As Exception
            builderMessage("Error during toolchain reload" & vbCrLf & ex2.Message)

        Finally
            ' Runs even after a failure, so a broken reload never leaves the UI timer stopped.
            _UITimer.Enabled = True
        End Try
    End Sub


    Private Sub xProjectAdded(ByVal o As EnvDTE.Project)

    End Sub

    ''' <summary>
    ''' Returns True at once when _UIIsSet. It returns False when the add-in is not installed or
    ''' shutdown has begun, which makes _processTimerEvents end its tick. A failure while creating
    ''' command bars is shown to the user and sets StartUpUIError, yet the function still returns
    ''' True.
    ''' </summary>
    Public Function SetupUI() As Boolean
        If _UIIsSet Then Return True
        If AppSettings.AddInInstalled = False Then Return False
        Dim caReturn As Boolean
        Dim caMessage As String

        caReturn = False
        caMessage = ""
        If IsShuttingDown Then Return False
        If IsShuttingDown Then Return False


        Try
            TraceWrite("Create UI command items", "Begin")
            CreateCommandBarItems()

            If IsShuttingDown Then Return caReturn
            Try
                Activated_UIConfigureForSketch()
            Catch ex As Exception
            End Try
            TraceWrite("Create UI command items", "End")


        Catch ex2 As Exception
            If IsShuttingDown Then Return caReturn
            Try
                TraceWrite("Unable to create UI command items", ex2.Message)
                MsgBox("Visual Micro failed to create UI command items " & vbCrLf & vbCrLf & ex2.Message)
            Catch ex3 As Exception
            End Try
            ' Once this flag is set, _UITimer_Elapsed returns before its Try block, so the Finally
            ' block that restarts the one-shot timer never runs and the ticks stop.
            StartUpUIError = True
        End Try
        Try
            AppObject.StatusBar.Text = caMessage
        Catch
        End Try
        Return True
    End Function
    ''' <summary>
    ''' DebugToolEnabled is reset and then re-queried. With TryActivateOnly set, the method returns
    ''' right after a successful query. If the query throws, it continues to the activation steps
    ''' anyway. Auto-activation is tried only when the product is not yet activated, AutoRollout is
    ''' on and a license key is stored.
    ''' </summary>
    Friend Sub TryActivateDebugger(TryActivateOnly As Boolean)
        DebugToolEnabled = False
        Try
            DebugToolEnabled = ProductManager.ProductActivated(PRODUCTID_BASIC_DEBUGGER)
            If TryActivateOnly Then Return
        Catch

        End Try
        Try
            Dim licensekey As String = ProductManager.getLicenseKey(PRODUCTID_BASIC_DEBUGGER)

            If Not DebugToolEnabled And ProductManager.AutoRollout And Not String.IsNullOrEmpty(licensekey) Then
                'still should try
                Try
                    ProductManager.ActivateProduct(PRODUCTID_BASIC_DEBUGGER, licensekey)
                    DebugToolEnabled = ProductManager.ProductActivated(PRODUCTID_BASIC_DEBUGGER)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        If Not DebugToolEnabled Then
            ' Past a fixed cutoff, an unlicensed debugger is flagged with IsExpired and an alert
            ' is traced.
            If Date.Today >= New Date(2016, 2, 15) Then
                TraceWrite("Alert", "To help us provide better support, please buy a license or upgrade to the latest free release at http://www.lanroren.com")
                IsExpired = True
            End If

            Try
                ' VB's And binds tighter than Or. The dialog therefore shows whenever IsExpired is
                ' set, or when at least 28 days have passed since the last check and
                ' StopTryingToSellMeStuff is False. For example, with the last check 30 days ago
                ' and the flag False it shows, and with IsExpired True it shows regardless of the
                ' flag.
                If IsExpired Or Date.Today.Subtract(AppSettings.LastPowerToolsDebuggerCheckDateTime).TotalDays >= 28 And AppSettings.StopTryingToSellMeStuff = False Then
                    AddinDialogs.UnlicensedDebuggerDialog(IsExpired)
                    AppSettings.LastPowerToolsDebuggerCheckDateTime = Date.Today
                    If IsExpired And DebugToolEnabled Then
                        IsExpired = False
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Clears the finder, then loads extensions from three folders in order: the project's folder,
    ''' My Documents, and the add-in assembly's folder. It returns False on shutdown or on any
    ''' exception, such as StartupOrActiveProject being Nothing. debugMsg is written only when at
    ''' least one extension was found and otherwise keeps the caller's value.
    ''' </summary>
    Friend Function ReloadDebuggerExtensions(ByRef debugMsg As String) As Boolean

        Try
            MicroDebugDataExtensionsFinder.ClearAll()

            Dim fi As New FileInfo(StartupOrActiveProject.FullName)
            MicroDebugDataExtensionsFinder.AddFromPath(fi.Directory.FullName & "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Return False
            MicroDebugDataExtensionsFinder.AddFromPath(System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Return False

            Dim fi2 As New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)

            MicroDebugDataExtensionsFinder.AddFromPath(fi2.Directory.FullName & "\Micro Extensions\Debugger Visualizations")

            If IsShuttingDown Then Return False

            If MicroDebugDataExtensionsFinder.DataExtensions.Count > 0 Then
                debugMsg = "Visual micro found debugger extensions " & MicroDebugDataExtensionsFinder.DataExtensions.Count.ToString
            End If
        Catch ex2 As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' With tracing off and Force False, the listed categories and any category starting with
    ''' "Create" or "Get" are dropped entirely, while other categories still reach the status bar. A
    ''' message of "End" clears the status bar. For example, TraceWrite("Status", x, True) with
    ''' tracing off shows on the status bar but is not written to the file.
    ''' </summary>
    Friend Sub TraceWrite(c As String, s As String, Optional Force As Boolean = False)
        Try
            If AppSettings.AddInTrace = False And Force = False Then
                Select Case c
                    Case "Adding", "Added", "Launch", "Task", "Status", "Info", "Mode"
                        Return
                End Select

                If c.IndexOf("Create") = 0 Or c.IndexOf("Get") = 0 Then Return
            End If
            If s = "End" Then
                _applicationObject.StatusBar.Text = ""
            Else
                _applicationObject.StatusBar.Text = "Visual Micro: " & c & " - " & s
            End If
        Catch

        End Try

        ' File and trace-pane output depend only on AddInTrace; Force does not enable them.
        If AppSettings.AddInTrace = False Then Return
        Try
            traceMessage(c + vbTab + s)
            ' The file is opened in append mode and closed on every call, so lines accumulate
            ' across sessions.
            Dim sw As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\lanroren.trace.startup.txt", True)
            sw.WriteLine(c & vbTab & s)
            sw.Close()
        Catch

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Each step has its own Try block, so a failing Init still lets the configuration count be
    ''' logged and SetupUI be attempted.
    ''' </summary>
    Public Sub AddinLaunched()
        Try
            TraceWrite("Status", "Launched - Mcu Init")
            If Not Helper.McuApiLoaded Then Init()
        Catch ex As Exception
            TraceWrite("Launch", "McuApiLoad failed" & ex.Message)
        End Try

        If IsShuttingDown Then Return
        Try
            TraceWrite("Status", "Launched. Application configurations loaded = " & TorneZaAPI.SketchBase.mcuApplications.Count.ToString)
        Catch ex As Exception
            TraceWrite("Error", "Unable to find or load the application configurations" & Environment.NewLine & ex.Message)
        End Try
        Try
            SetupUI()
        Catch ex As Exception
            TraceWrite("Launch", "SetupTempUI() failed" & ex.Message)
        Finally
        End Try
        Try
            TraceWrite("Launch", "Complete")
        Catch ex1 As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The first tick comes after one second and fires once. Later ticks are rescheduled by the
    ''' handler.
    ''' </summary>
    Public Sub SetupUITimer()
        _UITimer = New System.Timers.Timer(1000)
        _UITimer.AutoReset = False
        _UITimer.Start()
    End Sub

    ''' <summary>
    ''' The early returns before the Try block leave the one-shot timer stopped. Inside the Try,
    ''' even the Return on shutdown runs the Finally block, which rearms the timer at 500 ms.
    ''' Because the timer is restarted only after processing finishes, ticks never overlap.
    ''' </summary>
    Private Sub _UITimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _UITimer.Elapsed
        If IsShuttingDown Then Return
        If StartUpUIError Then Return

        If IsShuttingDown Then Return
        Try
            _UITimer.Stop()
            If Not Helper.McuApiLoaded Then Init()
            _processTimerEvents()
            If IsShuttingDown Then Return
        Catch
        Finally
            _UITimer.Interval = 500
            _UITimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' SetupUI gates the whole tick. A pending toolchain reload ends the tick, so the other work
    ''' waits for the next one.
    ''' </summary>
    Private Sub _processTimerEvents()
        Try
            If RequireInvalidateUI Then
                RequireInvalidateUI = False
            End If
        Catch ex As Exception

        End Try
        Try

            If Not SetupUI() Then Return

            If IsShuttingDown Then Return
            If SketchBase.ToolChainReloadRequired Then
                ReloadMcuApiCore()
                Return
            End If

            If IsShuttingDown Then Return
            ' A non-empty lastExecCommandName marks a command that is waiting to be run on this
            ' tick.
            If lastExecCommandName <> "" Then
                OnStartEventClicked()
            End If
            ' A full platform change takes precedence. If both flags are set, only the full
            ' refresh runs and SelectedPlatformChangedOnly stays set, so it is handled on the next
            ' tick.
            If SelectedPlatformChanged Then
                SelectedPlatformChanged = False
                UIMcuTargetPlatformChanged()
            ElseIf SelectedPlatformChangedOnly Then
                SelectedPlatformChangedOnly = False
                UIMcuTargetPlatformChangedOnly()
            End If
            If IsShuttingDown Then Return
            If Not projectToRename Is Nothing Then
                RenameSketch()
            End If

            ' The request is copied and cleared before opening, so a throwing OpenOrCreateSketch
            ' is not retried on every tick. The document to close is closed first, with a save
            ' prompt.
            If _SketchToAutoOpen <> "" Then
                If Not _DocToAutoClose Is Nothing Then
                    _DocToAutoClose.Close(vsSaveChanges.vsSaveChangesPrompt)
                End If
                Dim s As String = _SketchToAutoOpen
                _SketchToAutoOpen = ""

                OpenOrCreateSketch(s)
            End If
            If IsShuttingDown Then Return
            ' Discovery runs on every fourth tick. The counter goes 1, 2, 3, then 4 > 3 triggers a
            ' refresh and resets it to 0, which is roughly every two seconds plus processing time
            ' at the 500 ms interval.
            If AppSettings.AllowNetworkDiscovery Then
                nIpTimerLoops = nIpTimerLoops + 1
                If nIpTimerLoops > 3 Then
                    nIpTimerLoops = 0
                    Try

                        ' Friendly serial names are turned off only when both the port-name
                        ' setting and the menu setting are off.
                        If Not AppSettings.ComFriendlyPortNames And Not AppSettings.ComFriendlyPortNamesOnMenus Then
                            SketchBase.serialFriendlyNames = False
                        Else
                            SketchBase.serialFriendlyNames = True
                        End If
                        SketchBase.discoveryManager.refresh()
                        Try
                            If SketchBase.discoveryManager.serialPortLookupError IsNot Nothing Then
                                AppSettings.ComDiscoveryLastError = SketchBase.discoveryManager.serialPortLookupError.ToString
                            End If
                        Catch
                        End Try
                    Catch ex2 As Exception
                        ' A discovery failure is stored in ComDiscoveryLastError, shown in a
                        ' message box and traced, while the rest of the tick continues.
                        Dim msg As String = "Port and Network Discovery Error: " & vbCrLf & ex2.Message
                        AppSettings.ComDiscoveryLastError = ex2.Message
                        MessageBox.Show(SketchBase.ParentWin32window, msg, "Visual Micro - WMI or Bonjour Error")
                        TraceWrite("ERROR USB/NET", msg)
                    End Try
                End If
            End If

            AddSerialPortsList()
            If IsShuttingDown Then Return

            ' A change in the active build configuration name marks IntelliSense for refresh and
            ' records the new name so the change fires only once.
            If Not _applicationObject.Solution Is Nothing Then
                If Not (_applicationObject.Solution).SolutionBuild.ActiveConfiguration Is Nothing Then
                    If ((_applicationObject.Solution).SolutionBuild.ActiveConfiguration).Name <> _lastConfigurationName Then
                        ProjectIntelliRefreshRequired = True
                        _lastConfigurationName = ((_applicationObject.Solution).SolutionBuild.ActiveConfiguration).Name
                    End If
                End If
            End If
            If IsShuttingDown Then Return
            Dim isSketchProjectSelected As Boolean
            ' IsSketchProject is evaluated only when a later step needs it. Otherwise
            ' isSketchProjectSelected stays False.
            If ProjectIntelliRefreshRequired Or AppSettings.AutoHideBoardsBar Or AppSettings.AutoHideSerialBar Then
                isSketchProjectSelected = IsSketchProject(ActiveProject)
            End If

            ' The toolbar's Visible property is written only when it differs from the wanted
            ' state, which avoids redundant updates on every tick.
            If AppSettings.AutoHideBoardsBar Then
                Try
                    If isSketchProjectSelected Then
                        If Not VMicroToolBarBoards.Visible Then
                            VMicroToolBarBoards.Visible = True
                        End If
                    ElseIf VMicroToolBarBoards.Visible Then
                        VMicroToolBarBoards.Visible = False
                    End If
                Catch ex As Exception
                End Try
            End If
            If AppSettings.AutoHideSerialBar Then
                Try
                    If isSketchProjectSelected Then
                        If Not VMicroToolBarPorts.Visible Then
                            VMicroToolBarPorts.Visible = True
                        End If
                    Else
                        If VMicroToolBarPorts.Visible Then
                            VMicroToolBarPorts.Visible = False
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
            ' Only a sketch project is refreshed. A failure is reported on the status bar rather
            ' than thrown.
            If ProjectIntelliRefreshRequired Then
                Try
                    If Not ActiveProject Is Nothing Then
                        If isSketchProjectSelected Then
                            RefreshIntellisenseOfSketch(ActiveProject, Nothing)
                        End If
                    End If
                Catch ex As Exception
                    _applicationObject.StatusBar.Text = "Visual micro intellisense refresh failed"
                End Try
            End If
            If IsShuttingDown Then Return
            Try
                Try
                    ' An update check runs at most once per session. For example, a last check 20
                    ' hours ago gives TotalDays 0.83 < 1, which sets HasCheckForUpdate and skips
                    ' the check. The timestamp is updated even when CheckForUpdates is off, so the
                    ' next tick finds it recent and sets the flag.
                    If Not HasCheckForUpdate Then
                        If (DateTime.Now - AppSettings.LastUpdateCheckDateTime).TotalDays < 1 Then
                            HasCheckForUpdate = True
                        End If
                    End If
                Catch
                End Try
                If Not HasCheckForUpdate Then
                    Dim prevDateTime As Date = AppSettings.LastUpdateCheckDateTime
                    AppSettings.LastUpdateCheckDateTime = DateTime.Now
                    If AppSettings.CheckForUpdates Then
                        HasCheckForUpdate = True

                        Dim ausharp As New AppAutoUpdate(Me)
                        ausharp.AutoUpdateCheck()
                    End If
                End If
            Catch ex As Exception
                _applicationObject.StatusBar.Text = "Visual micro auto update check failed"
            End Try
        Catch

        End Try

    End Sub


    ''' <summary>
    ''' After a solution closes, the UI is reconfigured for a non-sketch state unless the
    ''' configuration is invalid or shutdown has begun.
    ''' </summary>
    Private Sub _AppEvents_AfterClosing()

        Try
            If VMConfigIsNotValid Then Return
            If IsShuttingDown Then Return
            Try
                UIConfigureForSketch(False)
            Catch ex As Exception
            End Try
        Catch ex3 As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Clears the cached sketch-project lookups before closing, so a later solution is checked
    ''' afresh.
    ''' </summary>
    Private Sub _AppEvents_BeforeClosing()
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
    End Sub

    ''' <summary>
    ''' Each selection change re-evaluates whether the active project is a sketch and reconfigures
    ''' the UI to match.
    ''' </summary>
    Private Sub _solutionselectionevents_OnChange()
        Try
            If VMConfigIsNotValid Then Return
            If IsShuttingDown Then Return
            UIConfigureForSketch(IsSketchProject(ActiveProject))
        Catch ex3 As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Clears the cached lookups, then ensures the sketch files exist in each sketch project. A
    ''' failure in one project is shown on the status bar for one second, and the loop moves on to
    ''' the next project. An empty solution, or a failure while enumerating projects, returns before
    ''' the UI is reconfigured.
    ''' </summary>
    Private Sub _events_Opened()
        If VMConfigIsNotValid Then Return
        If IsShuttingDown Then Return
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        Try
            If AppObject.Solution.Projects.Count = 0 Then
                Return
            End If
            For Each oProject As Project In AppObject.Solution.Projects
                If Not IsSketchProject(oProject) Then Continue For
                Try
                    EnsureSketchFilesInProject(oProject)
                Catch ex As Exception
                    AppObject.StatusBar.Text = "Visual micro is unable to ensure project sketch files: " + ex.Message
                    Threading.Thread.Sleep(1000)
                End Try

            Next
        Catch ex2 As Exception
            Return
        End Try
        UIConfigureForSketch(IsSketchProject(ActiveProject))
        If ActiveProject Is Nothing Then Return


    End Sub


    ''' <summary>
    ''' Returns "" for Nothing. Otherwise it reads AssemblyReferenceSearchPaths only when the DTE
    ''' version string starts with "8" or "9". For example, "9.0" qualifies, while "10.0" starts
    ''' with "1" and returns "".
    ''' </summary>
    Public Function GetProjectReferences(ByVal oProject As Project) As String
        If oProject Is Nothing Then Return ""
        If oProject.DTE.Version.Substring(0, 1) = "8" Or oProject.DTE.Version.Substring(0, 1) = "9" Then
            Return CStr(oProject.Properties.Item("AssemblyReferenceSearchPaths").Value)
        End If
        Return ""
    End Function
#End Region

End Class
