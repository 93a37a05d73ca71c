' Starts the add-in and keeps its board and toolchain state current. AddinLaunched runs Init once,
' which copies settings into the runtime owner, checks debugger activation and loads the platform
' API, then SetupUI builds the command UI. OnAddInPropertiesChanged and other callers use
' ReloadMcuApiCore to rebuild the platform, editor and board bars. The one-shot UI timer and a
' reload share a lock and a flag, so a running reload keeps a tick from re-arming the timer and
' restarts the timer itself when done. IsShuttingDown is checked between steps throughout, and
' TraceWrite decides which messages reach the status bar and the startup trace file.
Imports System.IO
Imports EnvDTE80
Imports System.Reflection
Imports Microsoft.Win32
Imports EnvDTE
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.CommandBars
Imports System.Timers
Imports System.Drawing
Imports System.ComponentModel.Design
Imports System.Xml.XPath
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Debugger
Imports Visual.Micro.Utils
Imports Visual.Micro.Utils.LicenseShared
Imports Microsoft.VisualStudio.Shell.Interop
Imports Visual.Micro.Debugger.Extensions
Imports System.Threading.Tasks
Imports Microsoft.VisualStudio.Shell

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Replaced with a new PApplet on every platform load, and the sketch editor is opened from
    ''' that new instance.
    ''' </summary>
    Friend SketchApp As PApplet
    ''' <summary>
    ''' When set, the platform load reselects this board by name in the newly opened editor and
    ''' stores the editor's own board object in its place.
    ''' </summary>
    Private _defaultBoard As TorneZaAPI.Board
    Friend Const PRODUCTID_BASIC_DEBUGGER As String = "10001"

    ''' <summary>
    ''' Set by TryActivateDebugger when the 15-day check comes due, and cleared by
    ''' QueryUserOptionsIfRequired just before the unlicensed dialog is shown.
    ''' </summary>
    Friend IsTryBuyPromptRequired As Boolean
    Friend IsTryBuyPromptStarted As Date
    ''' <summary>
    ''' Shared flag that forces a toolchain reload on the next options change even when no path
    ''' setting changed; that handler clears it.
    ''' </summary>
    Friend Shared McuAppConfigChanged As Boolean

    ''' <summary>
    ''' Timer ticks skip event processing until Date.Now passes this value; left at its default it
    ''' never delays anything.
    ''' </summary>
    Public Shared AppTimerDelayUntil As Date

#Region "Constructors"

    ''' <summary>
    ''' McuApiLoaded is set before any work, so Init runs at most once even if a later step throws.
    ''' </summary>
    Public Sub Init()
        If McuApiLoaded Then Return
        McuApiLoaded = True
        ' A failure while copying owner details is ignored and start-up continues.
        Try
            LibShared.RuntimeOwner.SerialNumber = AppSettings.SerialNumber
            LibShared.RuntimeOwner.VmVersion = AppSettings.AppVersion
            LibShared.RuntimeOwner.VmVersionMinor = AppSettings.AppMinorVersion
            LibShared.RuntimeOwner.HardwareId = AppSettings.HardwareId
            LibShared.RuntimeOwner.IdeVersion = AppObject.Version
        Catch ex As Exception

        End Try

        TorneZaAPI.SketchBase.AutoUpdateManagerContributionIndexes = AppSettings.AutoUpdateManagerContributionIndexes
        TorneZaAPI.SketchBase.AllowDuplicateBoards = AppSettings.AllowDuplicateBoards

        ' On a first run, setup mode stays on only for the first platform load; the Finally below
        ' turns it off whether or not that load succeeds.
        Try
            If Not AppSettings.HasRunOnce Then
                TorneZaAPI.SketchBase.InSetupMode = True
            End If

            ' On a first run only the current activation state is read, and the silent
            ' auto-rollout activation in TryActivateDebugger is skipped.
            Dim tryActivateOnly = False
            If Not AppSettings.HasRunOnce Then
                tryActivateOnly = True
            End If
            TryActivateDebugger(tryActivateOnly)
        Catch ex As Exception
            TraceWrite("Init", "Activate debug failed" + ex.Message)
        End Try

        If Not IsShuttingDown Then
            Try
                OnLoadMCUPlatformSpecificAPI(AppSettings.LastApplicationName)
            Catch ex As Exception
                TraceWrite("Init", "OnLoad McuPlatformAPI failed" + ex.Message)
            Finally
                TorneZaAPI.SketchBase.InSetupMode = False
            End Try
            If Not IsShuttingDown Then
                Try
                    ' On a first run the configuration dialog is shown, unless auto rollout is on;
                    ' then the platform is loaded a second time, now with setup mode off.
                    If Not AppSettings.HasRunOnce Then
                        If Not ProductManager.AutoRollout Then
                            VsPackage.FirstTimeProductConfigDialog()
                        Else
                            Try
                                OnLoadMCUPlatformSpecificAPI(AppSettings.LastApplicationName)
                            Catch ex As Exception
                                TraceWrite("Init", "OnLoad platform load after auto-roll out" + ex.Message)
                            End Try
                        End If
                    End If

                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' HasRunOnce is saved before the dialog opens, so it stays set even if the dialog throws. The
    ''' core is reloaded only when the dialog reports that this is needed.
    ''' </summary>
    Public Sub FirstTimeProductConfigDialog()
        Try
            AppSettings.HasRunOnce = True

            Dim reloadAppAPI As Boolean = AddinDialogs.RunConfigurePluginDialog()
            Try
                If reloadAppAPI Then
                    ReloadMcuApiCore()
                End If
            Catch ex As Exception
                TraceWrite("Init", "Installed app reload core failed" + ex.ToString())
            End Try
        Catch ex As Exception
            TraceWrite("Init", "Installed app load failed" + ex.ToString())
        End Try
    End Sub


#End Region

#Region "App Initializations"

    ''' <summary>
    ''' Order matters: global properties and the contributions path are set before a new PApplet is
    ''' created and the platform is reinitialised, and the editor is opened only after that.
    ''' </summary>
    Private Sub OnLoadMCUPlatformSpecificAPI(Optional defaultAppId As String = "")
        If Not SketchBase.GlobalProperties Is Nothing Then
            SketchBase.GlobalProperties.ReloadAll()
        End If

        SketchBase.ContributionsPath = AppSettings.ContributionsFolderName

        SketchApp = New TorneZaAPI.PApplet(Me)

        Dim visualMicroConfigPath As String = ""
        ' A config path is passed only when SupportBronze is set; if the setting is empty it falls
        ' back to a Visual Micro folder under My Documents, otherwise an empty path is passed.
        If SketchBase.SupportBronze Then
            visualMicroConfigPath = AppSettings.MyVisualMicroConfigPath
            If visualMicroConfigPath = "" Then
                Try
                    visualMicroConfigPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) + "\Visual Micro"
                    TraceWrite("Info", "MyVisualMicro location " & visualMicroConfigPath)
                Catch ex As Exception
                    TraceWrite("Error", "MyVisualMicro location " & ex.Message)
                End Try
            End If
        End If

        Try
            SketchBase.ReInitMCUPlatform(defaultAppId, visualMicroConfigPath)

            ' Passing True forces these status messages into the trace even when tracing is off.
            If SketchBase.mcuApplications.StatusMessages.Count > 0 Then
                TraceWrite("Status", String.Join(Environment.NewLine, SketchBase.mcuApplications.StatusMessages.ToArray), True)
            End If

        Catch ex As Exception
            TraceWrite("Error", "Unable to initialize applications and platforms configuations " & ex.Message)
        End Try

        If Not IsShuttingDown Then

            Try
                Dim statusMessages As String = String.Join(Environment.NewLine, SketchBase.mcuApplications.StatusMessages.ToArray)
                ' An exception here means the application configuration collection itself could
                ' not be read.
                TraceWrite("Status", "Available application configuations =  " & SketchBase.mcuApplications.Count.ToString())
            Catch ex As Exception
                TraceWrite("Error", "Mcu application configurations are unavailable")
            End Try

            ' The editor is opened only when not shutting down, and a failed board reselection is
            ' ignored, so the editor keeps whatever board it selected itself.
            SketchEditor = SketchApp.EditorOpen(Me)
            Try
                If Not _defaultBoard Is Nothing Then
                    SketchEditor.SelectBoardByName(_defaultBoard.BoardName)
                    _defaultBoard = SketchEditor.SelectedBoard
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Keeps the old settings for comparison. For example, changing only the include library
    ''' locations updates SketchBase but starts no reload.
    ''' </summary>
    Friend Sub OnAddInPropertiesChanged(ByVal newOptions As AddInToolsOptions)
        Dim lastOptions As AddInToolsOptions = AppSettings
        AppSettings = newOptions

        SketchBase.CompilerIncludeLibraryLocations = AppSettings.CompilerIncludeLibraryLocations

        ' Not binds tighter than And, so the UI is torn down only when the add-in was installed
        ' before, is not installed now and the UI exists.
        If Not AppSettings.AddInInstalled And lastOptions.AddInInstalled AndAlso _UIIsSet Then
            UICleanUp(False)
        End If

        ' Or does not short-circuit, so all three conditions are evaluated; the flag is cleared
        ' before reloading so it fires only once.
        If AppSettings.CygwinDirectory <> lastOptions.CygwinDirectory _
                Or McuAppConfigChanged _
                Or AppSettings.MyVisualMicroConfigPath <> lastOptions.MyVisualMicroConfigPath Then

            McuAppConfigChanged = False

            ' The compiler pane is cleared and shows Ready followed by three blank lines before
            ' the reload writes its result.
            CompilerWindowPaneReset()
            compilerMessage("Ready")
            compilerMessage(" ")
            compilerMessage(" ")
            compilerMessage(" ")

            ReloadMcuApiCore()

        End If
    End Sub

#End Region

#Region "API Support methods after target platform has been created"

    ''' <summary>
    ''' The board command bars are refreshed only when a board is selected; any exception, including
    ''' one from an editor that does not exist yet, is ignored.
    ''' </summary>
    Friend Sub UIMcuTargetPlatformChanged()
        If Not IsShuttingDown Then

            Try
                If Not SketchEditor.SelectedBoard Is Nothing Then
                    RefreshCommandBarBoards()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub UIMcuTargetPlatformChangedOnly()
        If Not IsShuttingDown Then

            Try
                Dim currentBoard As TorneZaAPI.Board = SketchEditor.SelectedBoard
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub ShowSelectedCATID()
        Try
            MsgBox(GetSelectedSolutionExplorerItem().Object.ExtenderCATID)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shared by the reload and the timer tick: while the flag is true, a finishing tick does not
    ''' restart the timer, and the reload restarts it at the end.
    ''' </summary>
    Private ReadOnly _uiTimerReloadLock As New Object()
    Private _uiTimerReloadActive As Boolean = False

    ''' <summary>
    ''' Calls from another thread are marshalled onto the control's thread with a synchronous Invoke
    ''' and then return, so the body always runs on the UI thread.
    ''' </summary>
    Friend Sub ReloadMcuApiCore()
        Try
            If ctlInvokable.InvokeRequired Then
                ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf ReloadMcuApiCore))
                Exit Sub
            End If
        Catch ex As Exception

        End Try


        Try
            ' The timer is disabled and the flag raised before any platform work, so no tick can
            ' start or re-arm while the platform objects are being replaced.
            SyncLock _uiTimerReloadLock
                _uiTimerReloadActive = True
                If Not _UITimer Is Nothing Then
                    _UITimer.Enabled = False
                End If
            End SyncLock

            ' The builder wrapper is dropped so that nothing keeps using it with the newly loaded
            ' platform.
            BuilderWrapper = Nothing

            Dim reloadError As Exception = Nothing
            Try
                OnLoadMCUPlatformSpecificAPI()
                RefreshCommandBarBoards()
            Catch ex As Exception
                ' The error is reported below in place of the completion message. The request
                ' flags are still cleared, so the UI timer does not retry a failing reload on
                ' every tick.
                reloadError = ex
            End Try

            Try
                ' Explorer refresh is skipped when a silent rescan was requested; both request
                ' flags are then cleared on success and on failure.
                If Not SketchBase.MCUAppsSilentRescanRequired Then
                    RefreshMicroPlatformExplorerIfOpen()
                End If
            Catch ex As Exception

            End Try

            SketchBase.MCUAppsSilentRescanRequired = False
            SketchBase.ToolChainReloadRequired = False
            ' The intellisense refresh is only requested here and is carried out elsewhere.
            ProjectIntelliRefreshRequired = True

            Try
                ' Clearing this cached list makes the next caller build it again from the reloaded
                ' applications.
                AppNamesComboListData = Nothing
            Catch ex As Exception

            End Try

            ' The builder pane receives exactly one outcome message: completion, or the captured
            ' error text.
            If reloadError Is Nothing Then
                builderMessage("Toolchain reload complete")
            Else
                builderMessage("Error during toolchain reload" & vbCrLf & reloadError.Message)
            End If

        Catch ex As Exception
            builderMessage("Error during toolchain reload" & vbCrLf & ex.Message)
        Finally
            ' Enabling the one-shot timer starts it with its current interval, which is 1000 ms
            ' once the first tick has run.
            SyncLock _uiTimerReloadLock
                _uiTimerReloadActive = False
                If Not _UITimer Is Nothing Then
                    _UITimer.Enabled = True
                End If
            End SyncLock
        End Try

    End Sub

#End Region

#Region "Event Sink Handlers for VSADDIN events"

    Private Sub xProjectAdded(o As Project)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns True when the UI is already set up or setup has finished, and False when the add-in
    ''' is not installed or shutdown has begun.
    ''' </summary>
    Public Function SetupUI() As Boolean
        If _UIIsSet Then Return True
        If Not AppSettings.AddInInstalled Then Return False

        SetupUI = False

        Dim currentProject As String = ""
        If IsShuttingDown Then Return False

        If Not IsShuttingDown Then
            Try
                TraceWrite("Create UI command items", "Begin")
                ' The flag is set before configuring, so a failed configuration is not retried on
                ' later calls.
                _UIIsSet = True
                If Not IsShuttingDown Then
                    Try
                        Activated_UIConfigureForSketch()
                    Catch ex As Exception

                    End Try
                    TraceWrite("Create UI command items", "End")
                Else
                    Exit Function
                End If

            Catch ex As Exception
                If IsShuttingDown Then
                    Exit Function
                End If
                Try
                    TraceWrite("Unable to create UI command items", ex.Message)
                Catch ex1 As Exception

                End Try
                ' This flag makes every later UI timer tick exit early, which stops the timer for
                ' good.
                StartUpUIError = True
            End Try
            Try
                VsPackage.StatusBarText = currentProject
            Catch ex As Exception

            End Try

        End If

        Return True

    End Function
#End Region

#Region "Product activaton"


    ''' <summary>
    ''' Reads the activation state first and, unless only that is wanted, tries a silent activation
    ''' with the stored key when auto rollout is on.
    ''' </summary>
    Friend Sub TryActivateDebugger(TryActivateOnly As Boolean)

        Try
            DebugToolEnabled = ProductManager.ProductActivated(PRODUCTID_BASIC_DEBUGGER)
            If TryActivateOnly Then Exit Sub
        Catch ex As Exception

        End Try

        Try
            Dim licenseKey As String = ProductManager.getLicenseKey(PRODUCTID_BASIC_DEBUGGER)
            ' And does not short-circuit here, so all three conditions are evaluated even when the
            ' tool is already enabled.
            If Not DebugToolEnabled And ProductManager.AutoRollout And Not String.IsNullOrEmpty(licenseKey) Then

                Try
                    ProductManager.SilentMode = True
                    ProductManager.ActivateProduct(PRODUCTID_BASIC_DEBUGGER, licenseKey)
                    DebugToolEnabled = ProductManager.ProductActivated(PRODUCTID_BASIC_DEBUGGER)
                    If DebugToolEnabled Then
                        ' A successful silent activation counts as a completed first run, so the
                        ' first-run dialog is not shown later.
                        AppSettings.HasRunOnce = True
                    End If
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception

        End Try

        ' Expiry is judged by date only. The try/buy prompt is flagged at most once every 15 days:
        ' with the last check 10 days ago nothing happens, while at 15 days the prompt is flagged
        ' and the check date is reset to today.
        If Not DebugToolEnabled Then
            If Date.Today >= SketchBase.MustUpgradeBy Then
                IsExpired = True

            End If

            Try
                If IsExpired Or Date.Today.Subtract(AppSettings.LastPowerToolsDebuggerCheckDateTime).TotalDays >= 15 Then
                    If Date.Today.Subtract(AppSettings.LastPowerToolsDebuggerCheckDateTime).TotalDays >= 15 Then
                        AppSettings.LastPowerToolsDebuggerCheckDateTime = Date.Today
                        IsTryBuyPromptRequired = True
                        IsTryBuyPromptStarted = Date.Now
                    End If
                    If IsExpired And DebugToolEnabled Then
                        IsExpired = False
                    End If
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

#End Region

#Region "Product Locking"

    ''' <summary>
    ''' Rebuilds the extension list from three folders in turn: the project's
    ''' Debugger\Visualizations folder, the user's documents and the add-in's own folder. It returns
    ''' False on any exception or when shutdown begins between folders.
    ''' </summary>
    Friend Function ReloadDebuggerExtensions(ByRef debugMsg As String) As Boolean

        Try
            MicroDebugDataExtensionsFinder.ClearAll()

            MicroDebugDataExtensionsFinder.AddFromPath(Path.Combine(New FileInfo(VMProjectToBuild.FullName).Directory.FullName, "Debugger\Visualizations"))

            If IsShuttingDown Then Exit Function

            MicroDebugDataExtensionsFinder.AddFromPath(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function

            MicroDebugDataExtensionsFinder.AddFromPath(New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Directory.FullName & "\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Exit Function

            If MicroDebugDataExtensionsFinder.DataExtensions.Count > 0 Then
                ' The message is set only when at least one extension was found; otherwise the
                ' caller's string is left unchanged.
                debugMsg = "Visual micro found debugger extensions " & MicroDebugDataExtensionsFinder.DataExtensions.Count.ToString()
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

#End Region

    ''' <summary>
    ''' With tracing off and Force False, the listed categories and any category starting with
    ''' Create or Get are dropped. For example, Error with message X still shows "Visual Micro:
    ''' Error - X" in the status bar.
    ''' </summary>
    Friend Sub TraceWrite(ByVal c As String, ByVal s As String, Optional Force As Boolean = False)
        Try
            If AppSettings.AddInTrace = False And Force = False Then
                Select Case c
                    Case "Status", "Task", "Launch", "Adding", "Added", "Info", "Mode"
                        Exit Sub
                    Case Else
                        If c.IndexOf("Create") = 0 Or c.IndexOf("Get") = 0 Then
                            Exit Sub
                        End If
                End Select
            End If
            ' The message End clears the status bar instead of displaying text.
            If s = "End" Then
                VsPackage.StatusBarText = ""
            Else
                VsPackage.StatusBarText = "Visual Micro: " & c & " - " & s
            End If

        Catch ex As Exception

        End Try
        ' The trace pane and trace file are written only when tracing is on; Force does not affect
        ' this.
        If AppSettings.AddInTrace Then
            Try
                traceMessage(c & vbTab & s)
                ' Opened in append mode and closed after each message, so the file builds up
                ' across start-ups.
                Dim sw As New System.IO.StreamWriter(My.Application.Info.DirectoryPath() & "\visualmicro.trace.startup.txt", True)
                sw.WriteLine(c & vbTab & s)
                sw.Close()

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' The dialog appears only when the debugger is not enabled and the options or the preferences
    ''' map are not both in place.
    ''' </summary>
    Public Sub QueryUserOptionsIfRequired()
        If Not DebugToolEnabled Then
            If Not (optionsDone And MCUPreferencesMap.MapIsValid) Then
                IsTryBuyPromptRequired = False
                Try
                    AddinDialogs.UnlicensedDebuggerDialog(IsExpired)
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub


    ''' <summary>
    ''' Each launch step catches its own errors and logs them, so a failed Init still lets SetupUI
    ''' run.
    ''' </summary>
    Public Sub AddinLaunched()
        Try
            TraceWrite("Status", "Launched - Mcu Init")

            If Not McuApiLoaded Then
                Init()
            End If

        Catch ex As Exception
            TraceWrite("Launch", "McuApiLoad failed" & ex.Message)
        End Try

        If Not IsShuttingDown Then

            Try
                TraceWrite("Status", "Launched. Application configurations loaded = " & SketchBase.mcuApplications.Count.ToString())

            Catch ex As Exception
                TraceWrite("Error", "Unable to find or load the application configurations" & vbCrLf & ex.Message)
            End Try

            Try
                SetupUI()
            Catch ex As Exception
                TraceWrite("Launch", "SetupTempUI() failed" & ex.Message)
            End Try

            Try
                TraceWrite("Launch", "Complete")
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Declared WithEvents so that the Elapsed handler below is attached; with no synchronizing
    ''' object set, System.Timers.Timer raises Elapsed on a thread-pool thread.
    ''' </summary>
    Private WithEvents _UITimer As System.Timers.Timer
    Public Sub SetupUITimer()
        ' The timer is one-shot and is re-armed at the end of each tick, or by a reload running
        ' meanwhile, so ticks never overlap. The first tick comes after 500 ms and later ones
        ' every 1000 ms.
        _UITimer = New System.Timers.Timer(500)
        _UITimer.AutoReset = False
        _UITimer.Start()
    End Sub

    ''' <summary>
    ''' The early exits come before the Try, so the Finally does not re-arm the timer, and once
    ''' shutdown or a start-up UI error is seen no further ticks occur.
    ''' </summary>
    Private Sub _UITimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _UITimer.Elapsed
        If IsShuttingDown Then Exit Sub
        If StartUpUIError Then Exit Sub
        If IsShuttingDown Then Exit Sub
        Try
            _UITimer.Stop()
            ' Events are processed only after the delay time has passed; an earlier tick does
            ' nothing except re-arm the timer.
            If AppTimerDelayUntil < Date.Now Then
                _processTimerEvents()
            Else
                If IsShuttingDown Then Exit Sub
            End If

        Catch ex As Exception
        Finally
            Try
                Dim x = AppSettings.MicroDebugTutorialMode
            Catch ex As Exception

            End Try

            ' The timer is re-armed at 1000 ms only when no reload is active; otherwise the
            ' reload's Finally restarts it.
            SyncLock _uiTimerReloadLock
                If Not _uiTimerReloadActive Then
                    _UITimer.Interval = 1000
                    _UITimer.Start()
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Each bar is hidden when its own auto-hide setting is on; the project bar follows the
    ''' boards-bar setting.
    ''' </summary>
    Private Sub AutoHideBars()
        Try
            CommandBarHideIfAutoHide(VMicroToolBarvMicro, AppSettings.AutoHidevMicroBar)
            CommandBarHideIfAutoHide(VMicroToolBarPorts, AppSettings.AutoHideSerialBar)
            CommandBarHideIfAutoHide(VMicroToolBarBoards, AppSettings.AutoHideBoardsBar)
            CommandBarHideIfAutoHide(VMicroToolBarProject, AppSettings.AutoHideBoardsBar)
            CommandBarHideIfAutoHide(VMicroToolBarBoardOptions, AppSettings.AutoHideBoardOptionsBar)
            CommandBarHideIfAutoHide(VMicroToolBarBoardDebugOptions, AppSettings.AutoHideBoardDebugOptionsBar)
            CommandBarHideIfAutoHide(VMicroToolBarProgrammers, AppSettings.AutoHideProgrammersBar)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' When auto-hide is off, the bar's visibility is left as it is.
    ''' </summary>
    Private Sub CommandBarHideIfAutoHide(ByVal cmdBar As CommandBar, ByVal autoHide As Boolean)
        If autoHide Then
            CommandBarSetVisibility(cmdBar, False)
        End If
    End Sub

    Private Sub CommandBarSetVisibility(ByVal cmdBar As CommandBar, ByVal v As Boolean)
        If Not cmdBar Is Nothing Then
            Try
                If cmdBar.Visible Then
                    cmdBar.Visible = False
                End If
            Catch ex As System.Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Detects a change of the active solution configuration by comparing its name with the last
    ''' one seen. For example, switching from Debug to Release with per-configuration board and port
    ''' saving and force set drops the builder, refreshes intellisense at once and invalidates the
    ''' UI.
    ''' </summary>
    Friend Sub SwitchBoardIfRequired(forceIntellisenseRefresh As Boolean, oProject As Object)
        Try
            If Not _applicationObject.Solution Is Nothing Then
                Try
                    If Not _applicationObject.Solution.SolutionBuild.ActiveConfiguration Is Nothing AndAlso Not _applicationObject.Solution.SolutionBuild.ActiveConfiguration.Name = _lastConfigurationName Then
                        ProjectIntelliRefreshRequired = True
                        _lastConfigurationName = _applicationObject.Solution.SolutionBuild.ActiveConfiguration.Name
                        If AppSettings.ToolsSaveBoardPortPerConfig Then
                            ' Clearing the last sketch project makes the next check treat the
                            ' project as new for the newly active configuration.
                            _lastSketchProject = Nothing
                            If forceIntellisenseRefresh Then
                                BuilderWrapper = Nothing
                                RefreshIntellisenseOfSketch(oProject, Nothing)
                                RequireInvalidateUI = True
                            Else
                                ProjectIntelliRefreshRequired = True
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
        Catch ex As System.Exception

        End Try
    End Sub

End Class
