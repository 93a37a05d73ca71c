' Runs the add-in's periodic housekeeping from a timer tick and reacts to IDE solution events.
' _processTimerEvents consumes request flags and fields set elsewhere in the class
' (RequireInvalidateUI, CmdRequestTerminateMIDebug, SelectedPlatformChanged, _SketchToAutoOpen,
' _SketchToAutoCreate, ProjectIntelliRefreshRequired) in a fixed order, and rechecks
' IsShuttingDown and AppTimerDelayUntil between stages so later stages can be cut short. Solution
' open, close and selection-change handlers call UIConfigureForSketch and reset the remembered
' projects (_lastSketchProject, _lastSolChangedProject). Two helpers read a project's reference
' search paths and find an output window pane by GUID.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.Utils
Imports Visual.Micro.TorneZaAPI.debug

Imports FileIO = System.IO.File
Imports Process = System.Diagnostics.Process

Imports EnvDTE
Imports EnvDTE100
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.Win32
Imports VisualMicroHostManagedProvider
Imports Visual.Micro.DebugHelpers
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports System.Net.NetworkInformation
Imports Visual.Micro.Processing.Sketch
Imports Timer = System.Timers.Timer
Imports Visual.Micro.Arduino.VS
Imports Newtonsoft.Json.Linq
Imports Microsoft.VisualStudio.Threading
Imports Microsoft.VisualStudio.VCProjectEngine.CPPLanguageStandard
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports BuildEvents = EnvDTE.BuildEvents
Imports Visual.Micro.TorneZaAPI.arduino
Imports Visual.Micro.Arduino.VS.Commands
Imports Visual.Micro.Arduino.VS.Utils
Imports Visual.Micro.Processing.Utils
Imports System.ComponentModel.Design

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer
    Implements IWin32Window

#Region "timer control and events"

    ''' <summary>
    ''' Every call into async work goes through JoinableTaskFactory.Run, which blocks until that
    ''' task finishes, so the stages below run strictly one after another within a tick. Stages
    ''' wrapped in their own Try let the tick go on after a failure; an exception from an unwrapped
    ''' stage ends the tick in the outer Catch.
    ''' </summary>
    Sub _processTimerEvents()
        Try
            ' First tick only. AppHasLaunched is set before AddinLaunched runs, so a throwing
            ' launch is never retried, and RequireInvalidateUI is then left unset.
            If Not Me.AppHasLaunched Then
                Me.AppHasLaunched = True
                AddinLaunched()
                RequireInvalidateUI = True
            End If
        Catch ex As Exception

        End Try
        Try
            ' The flag is cleared before UpdateUITask runs, so a refresh requested while it runs
            ' stays True and is handled on the next tick instead of being lost.
            If RequireInvalidateUI Then
                RequireInvalidateUI = False
                ThreadHelper.JoinableTaskFactory.Run(AddressOf UpdateUITask)
            End If
        Catch ex As Exception

        End Try

        Try
            ' Until SetupUI reports success, nothing below runs, so no other stage can touch
            ' toolbars that are not ready yet.
            If Not SetupUI() Then
                Return
            End If

            If IsShuttingDown Then
                Return
            End If

            ' During a build every later stage is skipped, including the debugger stop, discovery,
            ' toolbar and update-check stages.
            If SketchBase.IsBuilding Then
                Return
            End If

            ' Stopping an MI debug session spreads over several ticks. If the board's debug tool
            ' asks for a break and the debugger is running, the first tick only issues
            ' Debug.BreakAll. Later ticks send one stop command per tick, and then stop the
            ' session. Example with stop.commands "a;b": load sets count 2, tick sends a (count
            ' 1), tick sends b (count 0), next tick stops (count -1).
            If CmdRequestTerminateMIDebug Then
                Try
                    Dim debugToolName = BuilderWrapper.getBoardPreferences.get("debug.tool")
                    Dim breakRequired As String = BuilderWrapper.getBoardPreferences.get("tools." & debugToolName & ".midebugger.stop.break")
                    If App.Debugger.CurrentMode = dbgDebugMode.dbgRunMode And breakRequired.ToLower = "true" Then
                        App.ExecuteCommand("Debug.BreakAll", "")
                    Else
                        If App.Debugger.CurrentMode = dbgDebugMode.dbgBreakMode Or
                            App.Debugger.CurrentMode = dbgDebugMode.dbgRunMode Then
                            ' A count of -1 means the command list for this stop request has not
                            ' been loaded yet.
                            If miCmdsToRun = -1 Then
                                Dim cmdList As String = BuilderWrapper.getBoardPreferences.get("tools." & debugToolName & ".midebugger.stop.commands")
                                miCmdList = cmdList.Split(";"c)
                                If miCmdList IsNot Nothing Then
                                    ' Splitting an empty preference yields a single empty element,
                                    ' which is treated as no commands so the session is stopped on
                                    ' this same tick.
                                    If miCmdList.Length = 1 And miCmdList(0) = "" Then
                                        miCmdsToRun = 0
                                    Else
                                        miCmdsToRun = miCmdList.Length
                                        miCmdNextToRun = 0
                                    End If
                                Else
                                    miCmdsToRun = 0
                                End If
                            End If

                            ' With no commands left, the session is stopped with termination of
                            ' the debuggee, and leftover child debugger processes are killed.
                            If miCmdsToRun = 0 Then
                                App.Debugger.Stop(True)
                                MIDebugHelpers.KillChildDebuggingProcesses()
                            Else
                                ' A blank entry, for example the middle of "a;;b", sends nothing
                                ' but still uses up a tick and one count.
                                If miCmdList(miCmdNextToRun).ToString.Trim <> "" Then
                                    App.ExecuteCommand("Debug.MIDebugExec", miCmdList(miCmdNextToRun).ToString.Trim)
                                End If
                                miCmdNextToRun += 1
                            End If
                            ' The count goes down in both branches, so after Stop it is -1 and a
                            ' later stop request reloads the command list.
                            miCmdsToRun -= 1
                        Else
                            ' Once the debugger is neither running nor in break mode, the stop has
                            ' finished and the request is dropped.
                            CmdRequestTerminateMIDebug = False
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure while reading preferences or sending commands abandons the whole
                    ' stop request.
                    CmdRequestTerminateMIDebug = False
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If

            ' Includes are only added, and the list only cleared, when at least one library is
            ' pending. The list is cleared even when the setting is off, so those libraries never
            ' get includes added later.
            Try
                ' Includes are only added, and the list only cleared, when at least one library
                ' is pending.
                If SketchBase.LibrariesJustInstalled.Count > 0 Then
                    If AppSettings.AddIncludesWhenInstallingLibs Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf RunDelayedStartupAndSync_exp)
                    End If
                    SketchBase.LibrariesJustInstalled.Clear()
                End If
            Catch ex As Exception
            End Try

            ' After a toolchain reload the tick ends; the remaining stages wait for the next tick.
            If SketchBase.ToolChainReloadRequired Then
                ThreadHelper.JoinableTaskFactory.Run(AddressOf ReloadMcuApi)
                Return
            End If

            If IsShuttingDown Then
                Return
            End If

            ' Other code can postpone the rest of the tick by setting AppTimerDelayUntil in the
            ' future. It is rechecked after later stages as well.
            If Now < AppTimerDelayUntil Then
                Return
            End If

            ' A full platform change wins over a platform-only change. If both are set, only the
            ' full one is handled now and the other waits for a later tick.
            If SelectedPlatformChanged Then
                SelectedPlatformChanged = False
                ThreadHelper.JoinableTaskFactory.Run(AddressOf UIMcuTargetPlatformChangedAsync)
            ElseIf SelectedPlatformChangedOnly Then
                SelectedPlatformChangedOnly = False
                ThreadHelper.JoinableTaskFactory.Run(AddressOf UIMcuTargetPlatformChangedOnlyAsync)
            End If

            If Now < AppTimerDelayUntil Then
                Return
            End If

            If IsShuttingDown Then
                Return
            End If

            If projectToRename IsNot Nothing Then
                RenameSketch()
            End If

            ' The pending path is copied and the field cleared before opening. If
            ' OpenOrCreateSketch throws, the same sketch is therefore not retried on every tick.
            ' The document close prompts the user to save, and _DocToAutoClose itself is not reset
            ' here.
            If Not _SketchToAutoOpen = "" Then
                If Not _DocToAutoClose Is Nothing Then
                    _DocToAutoClose.Close(vsSaveChanges.vsSaveChangesPrompt)
                End If
                Dim sSketch As String = _SketchToAutoOpen
                _SketchToAutoOpen = ""
                OpenOrCreateSketch(sSketch)
            End If

            ' Cleared before creating for the same reason as the auto-open above, so a failing
            ' create is attempted only once.
            If Not _SketchToAutoCreate = "" Then
                Dim sSketch As String = _SketchToAutoCreate
                _SketchToAutoCreate = ""
                OnCreateArduinoProjectDo(sSketch)
            End If

            If IsShuttingDown Then
                Return
            End If

            ' Discovery refreshes on every fourth tick: the counter goes 1, 2, 3, 4, and at 4
            ' (greater than 3) it resets to 0 and refreshes. After a discovery error the flag
            ' below keeps discovery off for the remaining ticks.
            If Not _NetworkDiscoveryInErrorMissingBonjour Then
                If AppSettings.AllowNetworkDiscovery Then
                    nIpTimerLoops += 1
                    Dim networkTimerFrequency = 3
                    If nIpTimerLoops > networkTimerFrequency Then
                        nIpTimerLoops = 0
                        Try
                            ' Friendly serial names are turned off only when both settings are
                            ' off; either one on enables them.
                            If Not AppSettings.ComFriendlyPortNames And Not AppSettings.ComFriendlyPortNamesOnMenus Then
                                SketchBase.serialFriendlyNames = False
                            Else
                                SketchBase.serialFriendlyNames = True
                            End If

                            SketchBase.discoveryManager.refresh()
                            ' A serial port lookup error is only recorded in the settings. Unlike
                            ' an exception from refresh, it does not disable discovery.
                            Try    'make sure that discovery component works nicely with generic serial devices "COMx","USB x (x)"
                                If Not SketchBase.discoveryManager.serialPortLookupError Is Nothing Then
                                    AppSettings.ComDiscoveryLastError = SketchBase.discoveryManager.serialPortLookupError.ToString
                                End If
                            Catch ex As Exception

                            End Try
                        Catch ex As Exception
                            ' ------------------------------------
                            ' pop up and warn user missing bonjour
                            ' ------------------------------------
                            _NetworkDiscoveryInErrorMissingBonjour = True
                            ' The message box appears once, because the error flag set above stops
                            ' any later refresh from reaching this Catch.
                            Dim message As String = "Port and Network Discovery Error: " & vbNewLine & ex.Message
                            AppSettings.ComDiscoveryLastError = ex.Message

                            MessageBox.Show(SketchBase.ParentWin32window, message, "Visual Micro - WMI or Bonjour Error")
                            TraceWrite("ERROR USB/NET", message, False)
                        End Try
                    End If
                End If
            End If

            If Now < AppTimerDelayUntil Then
                Return
            End If

            ' Runs on every tick that reaches this point, unlike discovery, which only refreshes
            ' every fourth tick.
            Me.AddSerialPortsList()

            If IsShuttingDown Then
                Return
            End If

            If Now < AppTimerDelayUntil Then
                Return
            End If

            If IsShuttingDown Then
                Return
            End If

            ' The call is wrapped only by the outer Try, so an exception here ends the tick.
            SwitchBoardIfRequired(False, Nothing)

            If IsShuttingDown Then
                Return
            End If

            If Now < AppTimerDelayUntil Then
                Return
            End If

            If IsShuttingDown Then
                Return
            End If

            ' The defaults mean "hide". When there is no active project, none of the flags or
            ' settings is on, or the check throws, any auto-hidden toolbar below is hidden.
            Dim menusDocStateChanged As Boolean = False
            Dim menusDocStateHide As Boolean = True

            Try
                ' The editor-window check runs only when something below will use its result. A
                ' True result means show the toolbars, and hide is just its negation.
                If ActiveProject IsNot Nothing AndAlso (ProjectIntelliRefreshRequired Or AppSettings.AutoHideBoardsBar Or AppSettings.AutoHidevMicroBar Or AppSettings.AutoHideProgrammersBar Or AppSettings.AutoHideBoardOptionsBar Or AppSettings.AutoHideBoardDebugOptionsBar Or AppSettings.AutoHideSerialBar) Then
                    menusDocStateChanged = ThreadHelper.JoinableTaskFactory.Run(Of Boolean)(AddressOf UpdateEditorWindowIsopen)
                    menusDocStateHide = Not menusDocStateChanged
                End If
            Catch ex As Exception
            End Try

            ' The ports toolbar is shown or hidden along with the boards toolbar. With
            ' AutoHideSerialBar also on, the same ports call runs a second time further down.
            If AppSettings.AutoHideBoardsBar Then
                Try
                    If menusDocStateChanged Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf ToolbarboardShowAsync)
                        If IsShuttingDown Then
                            Return
                        End If
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarPortsShow)
                        If IsShuttingDown Then
                            Return
                        End If
                    ElseIf menusDocStateHide Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf ToolbarboardHideAsync)
                        If IsShuttingDown Then
                            Return
                        End If
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarPortsHide)
                    End If
                Catch ex As Exception
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If

            If AppSettings.AutoHidevMicroBar Then
                Try
                    If menusDocStateChanged Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf VMicroToolBar)
                    ElseIf menusDocStateHide Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf VMicroDisableToolBar)
                    End If
                Catch ex As Exception
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If

            If AppSettings.AutoHideSerialBar Then
                Try
                    If menusDocStateChanged Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarPortsShow)
                    ElseIf menusDocStateHide Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarPortsHide)
                    End If
                Catch ex As Exception
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If

            ' The board options and programmers bars check Visible before acting, so they are only
            ' toggled when their state differs. The other bars are shown or hidden on every tick.
            If AppSettings.AutoHideBoardOptionsBar Then
                Try
                    If menusDocStateChanged Then
                        If Not VMicroToolBarBoardOptions.Visible Then
                            ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarOptionsShow)
                        End If
                    ElseIf menusDocStateHide AndAlso VMicroToolBarBoardOptions.Visible Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarOptionsHide)
                    End If
                Catch ex As Exception
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If

            If AppSettings.AutoHideBoardDebugOptionsBar Then
                Try
                    If menusDocStateChanged Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarDebugOptionsShow)
                    ElseIf menusDocStateHide Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarDebugOptionsHide)
                    End If
                Catch ex As Exception
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If

            If AppSettings.AutoHideProgrammersBar Then
                Try
                    If menusDocStateChanged Then
                        If Not VMicroToolBarProgrammers.Visible Then
                            ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarProgrammersShow)
                        End If
                    ElseIf menusDocStateHide AndAlso VMicroToolBarProgrammers.Visible Then
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf TorveZaToolBarProgrammersHide)
                    End If
                Catch ex As Exception
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If


            ' IntelliSense is reloaded only when the editor check returned True, and the flag is
            ' not cleared here. If the reload throws, a UI refresh is forced instead.
            If ProjectIntelliRefreshRequired Then
                Try
                    If Not ActiveProject Is Nothing Then
                        If menusDocStateChanged Then
                            ThreadHelper.JoinableTaskFactory.Run(AddressOf UpdateReleodIntelliSense)
                        End If
                    End If
                Catch ex As Exception
                    Try
                        ThreadHelper.JoinableTaskFactory.Run(AddressOf UpdateUITask) ' force ui update
                    Catch

                    End Try
                End Try
            End If

            If IsShuttingDown Then
                Return
            End If

            Try
                Try
                    ' A check recorded within the last day counts as done for this session. For
                    ' example, a check 20 hours ago marks it done and no request is made.
                    If Not HasCheckForUpdate Then
                        Dim today = System.DateTime.Now
                        Dim lastChecked = AppSettings.LastUpdateCheckDateTime
                        Dim daysSinceLastCheck As TimeSpan = (today - lastChecked)
                        If daysSinceLastCheck.TotalDays < 1 Then
                            HasCheckForUpdate = True
                        End If
                    End If
                Catch ex As Exception

                End Try

                If IsShuttingDown Then
                    Return
                End If

                ' Waits until more than two minutes after checkForUpdateTime. The timestamp and
                ' the flag are set before AutoUpdateCheck runs, so a failing check is not repeated
                ' this session.
                If Not HasCheckForUpdate Then
                    Dim today = System.DateTime.Now
                    Dim minutesSinceLastUpdateCheck As TimeSpan = (today - checkForUpdateTime)
                    If minutesSinceLastUpdateCheck.TotalMinutes > 2 AndAlso AppSettings.CheckForUpdates Then
                        AppSettings.LastUpdateCheckDateTime = System.DateTime.Now
                        HasCheckForUpdate = True
                        Dim updateChecker As New AppAutoUpdate(Me)
                        updateChecker.AutoUpdateCheck()
                    End If
                End If
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Solution Open and Close events"

    ''' <summary>
    ''' After the solution closes, the UI is switched back to its non-sketch layout. The handler
    ''' does nothing if the configuration is invalid or the IDE is shutting down.
    ''' </summary>
    Private Sub _AppEvents_AfterClosing() Handles _AppEvents.AfterClosing
        Try
            If VMConfigIsNotValid Then
                Return
            End If

            If IsShuttingDown Then
                Return
            End If

            Try
                UIConfigureForSketch(False)
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Forgets the last sketch project before the solution closes, so nothing keeps a reference to
    ''' a project from the closed solution.
    ''' </summary>
    Private Sub _AppEvents_BeforeClosing() Handles _AppEvents.BeforeClosing
        _lastSketchProject = Nothing
    End Sub

#End Region

#Region "_solutionselectionevents_OnChange"

    ''' <summary>
    ''' Reconfigures the UI only when selection moves to a project with a different name than the
    ''' last one handled; repeated events for the same project return early.
    ''' </summary>
    Private Sub _solutionselectionevents_OnChange() Handles _SolutionSelectionEvents.OnChange
        Try
            If VMConfigIsNotValid Then
                Return
            End If

            If IsShuttingDown Then
                Return
            End If

            Dim currentProject As EnvDTE.Project = ActiveOrStartUpProject
            If currentProject Is Nothing Then Return 'yes this happens

            ' Projects are compared by Name, so two projects with the same name are treated as the
            ' same project and the second one does not reconfigure the UI.
            If _lastSolChangedProject IsNot Nothing AndAlso _lastSolChangedProject.Name = currentProject.Name Then
                Return
            End If

            Try
                'check that ativeproject is arduino / visual micro else show arduino / visual micro windows
                _lastSolChangedProject = currentProject
                UIConfigureForSketch(IsSketchProject(_lastSolChangedProject))
            Catch ex As Exception
            End Try


        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " _events_Opened"

    ''' <summary>
    ''' On solution open the remembered sketch project is reset and each project in the solution is
    ''' checked with IsSketchProject. An empty solution, or any exception during that loop, returns
    ''' before the UI is reconfigured.
    ''' </summary>
    Private Sub _events_Opened() Handles _AppEvents.Opened
        If VMConfigIsNotValid Then
            Return
        End If

        If IsShuttingDown Then
            Return
        End If

        _lastSketchProject = Nothing
        Try
            If AppObject.Solution.Projects.Count = 0 Then
                Return
            End If

            For Each prjProject As EnvDTE.Project In AppObject.Solution.Projects
                IsSketchProject(prjProject)
            Next
        Catch ex As Exception
            Return
        End Try


        UIConfigureForSketch(IsSketchProject(ActiveProject))
        Dim openedProject As Object = ActiveProject 'quick way of detecting project activation (activeProject never returns to nothing)
        ' Asks the timer's IntelliSense stage to reload once an editor window is detected.
        ProjectIntelliRefreshRequired = True
    End Sub

#End Region

    ''' <summary>
    ''' Reads the AssemblyReferenceSearchPaths property only when the DTE version string starts with
    ''' 8 or 9, for example "9.0". Every other version, and a Nothing project, gives an empty
    ''' string.
    ''' </summary>
    Public Function GetProjectReferences(ByVal oProject As EnvDTE.Project) As String
        If oProject Is Nothing Then Return ""

        If oProject.DTE.Version.Substring(0, 1) = "8" Or oProject.DTE.Version.Substring(0, 1) = "9" Then
            Return CStr(oProject.Properties.Item("AssemblyReferenceSearchPaths").Value)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Compares pane GUID strings without regard to case, and throws when no pane matches instead
    ''' of returning Nothing, so callers must handle the exception.
    ''' </summary>
    Public Function GetOutputWindow(ByVal guidType As String) As EnvDTE.OutputWindowPane

        Dim ow As EnvDTE.OutputWindow = AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Object
        For Each owp As EnvDTE.OutputWindowPane In ow.OutputWindowPanes
            If owp.Guid.ToUpper = guidType.ToUpper Then
                Return owp
            End If
        Next

        Throw New Exception("Output window not found: " & guidType)
    End Function


End Class
