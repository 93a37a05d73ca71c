' Manages the add-in's startup and UI lifecycle: launching loads the MCU API if needed and then
' sets up the UI once, while a one-shot timer repeatedly reschedules itself to process deferred
' work. A toolchain reload pauses that timer under a shared lock so the elapsed handler cannot
' restart it mid-reload. The reload then clears builder and discovery state, reloads the platform
' API and board list, and re-enables the timer. Debugger licensing is refreshed and, when
' auto-rollout allows, activated silently; otherwise expiry and a 15-day try/buy prompt cycle are
' tracked. Trace output goes to the status bar and, when tracing is enabled, to a startup trace
' file.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Timers
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.CommandBars
Imports VisualMicro
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Debugger.Extensions
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports System.Threading.Tasks
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Utils
Imports Visual.Micro.Processing

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements debug.IdeMessageConsumer, System.Windows.Forms.IWin32Window


    ''' <summary>
    ''' Shared by ReloadMcuApiCore and _UITimer_Elapsed. While the flag is True the elapsed handler
    ''' does not restart the timer, so the timer stays off until the reload's Finally block turns it
    ''' back on.
    ''' </summary>
    Private ReadOnly _uiTimerReloadLock As New Object()
    Private _uiTimerReloadActive As Boolean = False

    ''' <summary>
    ''' When called off the UI thread, the method re-runs itself on that thread through ctlInvokable
    ''' and the calling thread returns. If the InvokeRequired check or the Invoke itself throws, the
    ''' error is swallowed and the reload continues on the current thread.
    ''' </summary>
    Friend Sub ReloadMcuApiCore()
        Try

            If ctlInvokable.InvokeRequired Then
                ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf ReloadMcuApiCore))
                Return
            End If
        Catch

        End Try

        Try
            ' The timer is disabled before any state is torn down, so timer-driven event
            ' processing never runs against a half-reloaded toolchain.
            SyncLock _uiTimerReloadLock
                _uiTimerReloadActive = True
                If _UITimer IsNot Nothing Then
                    _UITimer.Enabled = False
                End If
            End SyncLock

            ' Drops the builder and any discovered pluggables tied to the old toolchain. The
            ' discovery manager is touched only when it is available.
            BuilderWrapper = Nothing
            If SketchBase.discoveryManagerAvailable Then SketchBase.discoveryManager.RemovePluggables()
            Dim reloadError As Exception = Nothing
            Try
                ' A failure here is held rather than thrown. The later steps (board-change
                ' notification, flag reset, intellisense refresh request) still run, and the
                ' message reports the error instead of completion.
                OnLoadMCUPlatformSpecificAPI("")
                RefreshCommandBarBoards()
            Catch ex As Exception
                ' Reported below in place of the completion message; the flags are still cleared.
                reloadError = ex
            End Try


            Try
                If SketchEditor.SelectedBoard IsNot Nothing Then OnQueryUICurrentBoardChanged(SketchEditor.SelectedBoard)
            Catch

            End Try
            Try
                ' The explorer is not refreshed while a silent rescan is flagged. The flag is
                ' cleared just below, so the next reload does refresh it.
                If Not SketchBase.MCUAppsSilentRescanRequired Then
                    Helper.VSPackage.RefreshMicroPlatformExplorerIfOpen()
                End If
            Catch

            End Try

            ' Both flags are reset whether or not the reload succeeded, so a failed reload also
            ' leaves them cleared.
            SketchBase.MCUAppsSilentRescanRequired = False
            SketchBase.ToolChainReloadRequired = False
            Try
                Helper.AppNamesComboListData = Nothing
            Catch

            End Try

            If reloadError Is Nothing Then
                builderMessage("Toolchain reload complete")
            Else
                builderMessage("Error during toolchain reload" + vbCrLf + reloadError.Message)
            End If
            ' Requests a project intellisense refresh, because include paths may have changed with
            ' the toolchain.
            ProjectIntelliRefreshRequired = True


        Catch ex2 As Exception
            builderMessage("Error during toolchain reload" + vbCrLf + ex2.Message)
        Finally
            ' Runs even when the outer Try fails. The flag and Enabled change together under the
            ' lock, so the elapsed handler always sees them in a consistent state.
            SyncLock _uiTimerReloadLock
                _uiTimerReloadActive = False
                If _UITimer IsNot Nothing Then
                    _UITimer.Enabled = True
                End If
            End SyncLock
        End Try
    End Sub

    Private Sub xProjectAdded(ByVal o As EnvDTE.Project)

    End Sub

    ''' <summary>
    ''' Returns False only when the add-in is not installed or the app is shutting down. In every
    ''' other case it returns True, and a call after _UIIsSet is set returns at once without doing
    ''' anything.
    ''' </summary>
    Public Function SetupUI() As Boolean
        If _UIIsSet Then Return True
        If Not AppSettings.AddInInstalled Then
            Return False
        End If
        Dim sBar As String = ""
        SetupUI = False
        If IsShuttingDown Then Return False

        If IsShuttingDown Then Return False

        Try
            ' The flag is set before configuring, so a failed attempt is not retried on later
            ' calls. After this point the function returns True even on error. A failure to
            ' configure for the active document is ignored, since window and solution events
            ' configure again; StartUpUIError records any other failure and stops the UI timer.
            _UIIsSet = True
            If IsShuttingDown Then Return False
            Try
                Activated_UIConfigureForSketch()
            Catch

            End Try


            ' With tracing off, a category starting with "Create" makes TraceWrite exit early, so
            ' the status bar is left alone. With tracing on, the "End" text clears the status bar
            ' and the line is written to the trace file.
            TraceWrite("Create UI command items", "End")
        Catch ex As Exception
            If IsShuttingDown Then Return False
            Try
                TraceWrite("Unable to create UI command items", ex.Message)

            Catch

            End Try
            StartUpUIError = True
        End Try
        Try
            Helper.VSPackage.StatusBarText = sBar
        Catch
        End Try
        Return True
    End Function

    ''' <summary>
    ''' With TryActivateOnly, only DebugToolEnabled is refreshed before returning. If
    ''' ProductActivated throws, the Return is skipped and the full activation and expiry path runs.
    ''' </summary>
    Friend Sub TryActivateDebugger(ByVal TryActivateOnly As Boolean)
        Try
            DebugToolEnabled = ProductManager.ProductActivated(AddInApp.PRODUCTID_BASIC_DEBUGGER)
            If TryActivateOnly Then Return
        Catch

        End Try

        ' The key for "10002" is used by default. It is replaced by the key for "10003" when the
        ' Visual Studio version number evaluates to 18.
        Dim key As String = ProductManager.getLicenseKey("10002")
        If SketchBase.VSVersionAsInt(SketchBase.VS_VER) = 18 Then
            key = ProductManager.getLicenseKey("10003")
        End If
        Try
            ' Silent activation is attempted only when the debugger is not yet enabled,
            ' auto-rollout is on, and a key exists. The operator is And, not AndAlso, so all three
            ' operands are evaluated. HasRunOnce is set only when activation actually succeeds.
            If Not (DebugToolEnabled) And ProductManager.AutoRollout And Not String.IsNullOrEmpty(key) Then
                Try
                    ProductManager.SilentMode = True
                    ProductManager.ActivateProduct(AddInApp.PRODUCTID_BASIC_DEBUGGER, key)
                    DebugToolEnabled = ProductManager.ProductActivated(AddInApp.PRODUCTID_BASIC_DEBUGGER)
                    If DebugToolEnabled Then
                        AppSettings.HasRunOnce = True
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch

        End Try

        If Not (DebugToolEnabled) Then

            ' Expiry is a calendar check: once today reaches MustUpgradeBy, IsExpired is set.
            If Date.Today >= SketchBase.MustUpgradeBy Then
                IsExpired = True
            End If
            Try
                ' Example: if the last check was 20 days ago, TotalDays is 20, so the check date
                ' becomes today and a try/buy prompt is flagged as starting now. A call 3 days
                ' later finds 3 days and changes nothing. When expired but checked 3 days ago, the
                ' outer test passes but the inner one does not, so no prompt flags change.
                If IsExpired Or (Date.Today.Subtract(AppSettings.LastPowerToolsDebuggerCheckDateTime).TotalDays >= 15) Then
                    If Date.Today.Subtract(AppSettings.LastPowerToolsDebuggerCheckDateTime).TotalDays >= 15 Then
                        AppSettings.LastPowerToolsDebuggerCheckDateTime = Date.Today
                        IsTryBuyPromptRequired = True
                        IsTryBuyPromptStarted = Date.Now
                    End If
                    If (IsExpired) And (DebugToolEnabled) Then
                        IsExpired = False
                    End If
                End If
            Catch

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes licence guidance to the build output. The expiry line appears only when a non-empty
    ''' expiration date is returned. Trial keys get a single trial-ended hint, and other keys get
    ''' the full list of possible causes.
    ''' </summary>
    Public Sub ShowUnlicensedOutputWindowMessage()
        builderMessage("Visual Micro License has expired, or is not valid for this version or the trial has not been started.   [Tip: Press CTRL + Click to open links]")
        builderMessage("")
        Dim licenceexpirationDate As String = ProductManager.GetLicenseExpirationDateAsString()
        If Not String.IsNullOrEmpty(licenceexpirationDate) Then
            builderMessage($"License Expiration Date: {licenceexpirationDate}")
            builderMessage("")
        End If
        If Not Me.IsTrialLicenseKey Then
            builderMessage("This could happen for the following reasons:-")
            builderMessage("")
            builderMessage("- You have not yet started the full product trial?")
            builderMessage("Please use the torveZa menu to activate Visual Micro.")
            builderMessage("")
            builderMessage("- You have a license key but have not used it to activate Visual Micro?")
            builderMessage("Please use the torveZa menu to activate Visual Micro using your key.")
            builderMessage("")
            builderMessage("- You purchased an Annual / Yearly license 12 months ago?")
            builderMessage("Please Visit our Shop to purchase a New License at - https://www.visualmicro.com/page/shop.aspx")
            builderMessage("")
            builderMessage("- If you have a perpetual license, And you have installed updates, And the support has expired?")
            builderMessage("Please Visit our Shop to purchase Support at - https://www.visualmicro.com/page/shop.aspx#licInfo")
            builderMessage("")
            builderMessage("- If you have support, And you have re-installed your Operating System, Or have changed PC, Or do not expect license expiry?")
            builderMessage("Please contact us via email at mailto:license@visualmicro.com, with your license key, And any additional information you can provide.")
            builderMessage("")
        Else
            builderMessage("- Your Trial has Ended?")
            builderMessage("Please Visit our Shop to purchase a Full License at - https://www.visualmicro.com/page/shop.aspx")
            builderMessage("")
        End If
        builderMessage("- If you want to Uninstall the Visual Micro Extension please see:")
        builderMessage("https://www.visualmicro.com/page/How-to-uninstall-the-arduino-addin-for-visual-studio.aspx")
    End Sub

    ''' <summary>
    ''' Rebuilds the extension list from three folders in this order: the project's
    ''' Debugger\Visualizations folder, a folder under the user's Documents, and a folder beside the
    ''' executing assembly. It returns False on shutdown between steps or on any exception,
    ''' including a Nothing VMProjectToBuild. debugMsg is ByRef and is set only when at least one
    ''' extension was found; otherwise it keeps the caller's value.
    ''' </summary>
    Friend Function ReloadDebuggerExtensions(ByRef debugMsg As String) As Boolean
        Try
            MicroDebugDataExtensionsFinder.ClearAll()
            MicroDebugDataExtensionsFinder.AddFromPath(Path.Combine(New FileInfo(VMProjectToBuild.FullName).Directory.FullName, "Debugger\Visualizations"))
            If IsShuttingDown Then Return False
            MicroDebugDataExtensionsFinder.AddFromPath(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\Visual Micro\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Return False
            MicroDebugDataExtensionsFinder.AddFromPath(New FileInfo(Reflection.Assembly.GetExecutingAssembly.Location).Directory.FullName + "\Micro Extensions\Debugger Visualizations")
            If IsShuttingDown Then Return False

            If MicroDebugDataExtensionsFinder.DataExtensions.Count > 0 Then
                debugMsg = "Visual micro found debugger extensions " + MicroDebugDataExtensionsFinder.DataExtensions.Count.ToString
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' With tracing off and Force False, the listed categories and any category beginning with
    ''' "Create" or "Get" produce no output. Every other category updates the status bar, and s =
    ''' "End" clears it. With tracing on, each line also goes to traceMessage and is appended to a
    ''' startup trace file in the application directory. That file is opened and closed on every
    ''' call, and all errors are ignored.
    ''' </summary>
    Friend Sub TraceWrite(ByVal c As String, ByVal s As String, Optional ByVal Force As Boolean = False)
        Try
            If Not AppSettings.AddInTrace And Not Force Then
                Select Case c
                    Case "Adding", "Added", "Launch", "Task", "Status", "Info", "Mode"
                        Exit Sub
                End Select
                ' IndexOf = 0 means the category starts with the text, and the match is
                ' case-sensitive. For example, "Get boards" is suppressed, but "Reset Get" (index
                ' 6) is shown.
                If c.IndexOf("Create") = 0 Or c.IndexOf("Get") = 0 Then Exit Sub
            End If

            If (s = "End") Then
                Helper.VSPackage.StatusBarText = ""
            Else
                Helper.VSPackage.StatusBarText = ("Visual Micro: " & c & " - " & s)
            End If
        Catch

        End Try
        If AppSettings.AddInTrace Then
            Try
                traceMessage(c & vbTab & s)
                Dim myWriter As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\visualmicro.trace.startup.txt", True)
                myWriter.WriteLine(c & vbTab & s)
                myWriter.Close()

            Catch
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The dialog appears only when the debugger is not enabled and either options are not done or
    ''' the preferences map is invalid. The pending try/buy prompt is cleared first because this
    ''' dialog takes its place.
    ''' </summary>
    Public Sub QueryUserOptionsIfRequired()
        If DebugToolEnabled = False AndAlso ((optionsDone = False) Or (MCUPreferencesMap.MapIsValid = False)) Then
            IsTryBuyPromptRequired = False
            Try
                AddinDialogs.UnlicensedDebuggerDialog(IsExpired)
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Init runs only when the MCU API is not yet loaded. Its failure is traced under "Launch",
    ''' which TraceWrite suppresses when tracing is off. The "Error" category is not suppressed, so
    ''' a configuration load failure still reaches the status bar.
    ''' </summary>
    Public Sub AddinLaunched()
        Try
            TraceWrite("Status", "Launched - Mcu Init")

            If Helper.McuApiLoaded = False Then Init()

        Catch ex As Exception
            TraceWrite("Launch", "McuApiLoad failed" & ex.Message)
        End Try
        If Not IsShuttingDown Then
            Try
                TraceWrite("Status", "Launched. Application configurations loaded = " & SketchBase.mcuApplications.Count.ToString())
            Catch ex As Exception
                TraceWrite("Error", "Unable to find or load the application configurations" + Environment.NewLine + ex.Message)
            End Try
            Try
                SetupUI()
            Catch ex As Exception
                TraceWrite("Launch", "SetupTempUI() failed" & ex.Message)
            End Try
            Try
                TraceWrite("Launch", "Complete")
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The timer is one-shot at 500 ms (AutoReset False), so it fires once unless restarted. The
    ''' elapsed handler restarts it at 1500 ms on each pass.
    ''' </summary>
    Public Sub SetupUITimer()

        _UITimer = New System.Timers.Timer(500)
        _UITimer.AutoReset = False
        _UITimer.Start()
    End Sub

    ''' <summary>
    ''' The early returns for a busy debugger, shutdown or a startup UI error come before the Try,
    ''' so the Finally block never restarts the timer and polling stops. After the delay time has
    ''' passed, events are processed, and the Return inside the Try still runs the Finally block.
    ''' </summary>
    Private Sub _UITimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _UITimer.Elapsed
        If SketchBase.DebuggerIsBusy Then
            _UITimer.Stop()
            Return
        End If
        If IsShuttingDown Then Return
        If StartUpUIError Then Return

        If IsShuttingDown Then Return
        Try
            _UITimer.Stop()

            If AppTimerDelayUntil < Date.Now Then
                _processTimerEvents()
                Return
            End If
            If IsShuttingDown Then Return

        Catch ex As Exception
        Finally
            Try
                Dim _DebugTutorialMode As Boolean = AppSettings.MicroDebugTutorialMode
            Catch yy As Exception
            End Try
            ' During a reload, the timer is not restarted here; the reload's own Finally block
            ' re-enables it.
            SyncLock _uiTimerReloadLock
                If Not _uiTimerReloadActive Then
                    _UITimer.Interval = 1500
                    _UITimer.Start()
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Each bar is hidden only when its auto-hide setting is on. The project bar follows the
    ''' boards-bar setting, and a failure on one bar stops the bars after it.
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
    Private Sub CommandBarHideIfAutoHide(cmdBar As CommandBar, autoHide As Boolean)
        If autoHide Then
            CommandBarSetVisibility(cmdBar, False)
        End If
    End Sub
    ''' <summary>
    ''' Nothing bars are skipped, and a bar is hidden only when currently visible. COM errors from
    ''' the command bar are ignored.
    ''' </summary>
    Private Sub CommandBarSetVisibility(cmdBar As CommandBar, v As Boolean)
        If cmdBar IsNot Nothing Then
            Try
                If cmdBar.Visible Then
                    cmdBar.Visible = False
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the active solution configuration name differs from the last one seen.
    ''' Example: switching Debug to Release with per-configuration board/port saving on and
    ''' forceIntellisenseRefresh False stores "Release", clears _lastSketchProject and sets the
    ''' refresh flag, with no immediate refresh. With force True, oProject is cast to EnvDTE.Project
    ''' and refreshed at once; a failed cast is swallowed by the inner Catch.
    ''' </summary>
    Friend Sub SwitchBoardIfRequired(ByVal forceIntellisenseRefresh As Boolean, ByVal oProject As Object)
        Try
            If (_applicationObject.Solution IsNot Nothing) Then
                Try
                    If ((_applicationObject.Solution.SolutionBuild.ActiveConfiguration IsNot Nothing)) Then
                        If (Not (TorveZaProject.GetActiveSolutionConfigurationName(_applicationObject) = _lastConfigurationName)) Then 'only if the solution configuration changed
                            ProjectIntelliRefreshRequired = True
                            ' The new name is stored before any refresh, so a repeat call for the
                            ' same configuration does nothing.
                            _lastConfigurationName = TorveZaProject.GetActiveSolutionConfigurationName(_applicationObject)
                            If (AppSettings.ToolsSaveBoardPortPerConfig) Then
                                _lastSketchProject = Nothing
                                If forceIntellisenseRefresh Then
                                    BuilderWrapper = Nothing
                                    RefreshIntellisenseOfSketch(CType(oProject, EnvDTE.Project), Nothing)
                                    RequireInvalidateUI = True
                                Else
                                    ProjectIntelliRefreshRequired = True
                                End If
                            End If
                        End If
                    End If
                Catch ex2 As Exception
                End Try
            End If
        Catch ex As Exception

        End Try


    End Sub


End Class
