' Runs the add-in's periodic timer work and answers Visual Studio solution, project and document
' events for sketch projects. _processTimerEvents does one step of queued work on each tick,
' taking requests that the event handlers leave in shared fields. DocumentEvents_DocumentOpened
' fills _SketchToAutoOpen and _DocToAutoClose, and a later tick closes that document and opens the
' sketch. The same tick also sends the debugger stop commands one at a time, refreshes port
' discovery, shows or hides toolbars, refreshes intellisense and checks for updates.
' IsShuttingDown and AppTimerDelayUntil are checked between steps, so any tick can stop part way.
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports System.Windows.Forms
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Resources
Imports Microsoft.VisualStudio.Threading
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.SketchBase
Imports Visual.Micro.TorneZaAPI.SketchExtensions
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualStudio.Shell

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Port list text, set back to empty by UICleanUp.
    ''' </summary>
    Private _SerialPortsList As String
    ''' <summary>
    ''' Document that opened a sketch file on its own; the timer closes it, with a save prompt,
    ''' before opening the sketch project.
    ''' </summary>
    Private _DocToAutoClose As Document
    ''' <summary>
    ''' Last project handled by the selection change handler; a selection with the same project name
    ''' is skipped.
    ''' </summary>
    Private _lastSolChangedProject As Project
    ''' <summary>
    ''' Debugger stop commands split from the board preferences, kept across ticks because only one
    ''' command is sent per tick.
    ''' </summary>
    Private miCmdList As System.Array
    Dim projectToRename As Project


    ''' <summary>
    ''' Takes the add-in's first tick as its launch point: AddinLaunched runs once and a UI
    ''' invalidate is queued. Each later group of work has its own Try so that one failure does not
    ''' stop the rest, and the outer Try keeps any exception inside the timer.
    ''' </summary>
    Public Sub _processTimerEvents()
        Try
            If Not (AppHasLaunched) Then
                AppHasLaunched = True
                AddinLaunched()
                RequireInvalidateUI = True
            End If
        Catch ex As Exception
        End Try
        Try
            If RequireInvalidateUI Then
                RequireInvalidateUI = False
                Helper.VSPackage.UiInvalidate()
            End If
        Catch ex As Exception
        End Try
        ' Set only when a toolbar auto-hide setting or an intellisense refresh needs it; otherwise
        ' it stays False, and no block that reads it runs.
        Dim hasSketchActiveProject As Boolean
        Try
            If Not SetupUI() Then Exit Sub
            If IsShuttingDown Then Exit Sub
            ' Stops an MI debug session across several ticks. miCmdsToRun = -1 means the command
            ' list is not read yet. For stop.commands "a;b" the list has 2 items: tick 1 runs "a"
            ' (count 2→1), tick 2 runs "b" (1→0), tick 3 calls Debugger.Stop and the count goes to
            ' -1, ready for the next request. Once the debugger leaves run or break mode the
            ' request flag is cleared.
            If CmdRequestTerminateMIDebug Then
                Try
                    If App.Debugger.CurrentMode = dbgDebugMode.dbgRunMode Or App.Debugger.CurrentMode = dbgDebugMode.dbgBreakMode Then
                        If miCmdsToRun = -1 Then
                            Dim sDebugger As String = BuilderWrapper.getBoardPreferences.get("debug.tool")
                            Dim sDebugCmds As String = BuilderWrapper.getBoardPreferences.get("tools." + sDebugger + ".midebugger.stop.commands")
                            miCmdList = sDebugCmds.Split(";")
                            If Not miCmdList Is Nothing Then
                                ' An empty setting splits into one empty item, so no command is
                                ' run and the debugger is stopped on this tick.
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
                        If miCmdsToRun = 0 Then
                            App.Debugger.Stop(True)
                        Else
                            ' Blank items, such as the one after a trailing ";", still use up a
                            ' tick but send nothing.
                            If (miCmdList(miCmdNextToRun)).ToString.Trim <> "" Then
                                App.ExecuteCommand("Debug.MIDebugExec", (miCmdList(miCmdNextToRun)).ToString.Trim)
                            End If
                            miCmdNextToRun += 1
                        End If
                        miCmdsToRun -= 1
                    Else
                        CmdRequestTerminateMIDebug = False
                    End If
                Catch ex As Exception
                    CmdRequestTerminateMIDebug = False
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            Try
                ' Adds includes for each library installed since the last tick when the setting
                ' allows it. The list is always cleared, so a library is handled only once even if
                ' adding its include fails.
                If LibrariesJustInstalled.Count > 0 Then
                    If AppSettings.AddIncludesWhenInstallingLibs Then
                        For Each si As String In LibrariesJustInstalled
                            Try
                                ExecCmdAddCustomLibUser(si, True)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                    LibrariesJustInstalled.Clear()
                End If
            Catch ex As Exception
            End Try
            ' A toolchain reload ends the tick; the rest of the work waits for the next tick.
            If ToolChainReloadRequired Then
                ReloadMcuApiCore()
                Exit Sub
            End If
            If IsShuttingDown Then Exit Sub
            ' AppTimerDelayUntil is checked again between later steps, so a delay set while this
            ' tick runs stops the work that remains.
            If AppTimerDelayUntil > Date.Now Then Exit Sub
            ' A full platform change takes priority; the "only" variant runs only when the full
            ' change is not pending in the same tick.
            If SelectedPlatformChanged Then
                SelectedPlatformChanged = False
                UIMcuTargetPlatformChanged()
            ElseIf SelectedPlatformChangedOnly Then
                SelectedPlatformChangedOnly = False
                UIMcuTargetPlatformChangedOnly()
            End If
            If AppTimerDelayUntil > Date.Now Then Exit Sub
            If IsShuttingDown Then Exit Sub
            If Not projectToRename Is Nothing Then RenameSketch()
            If _SketchToAutoOpen <> "" Then
                If Not _DocToAutoClose Is Nothing Then _DocToAutoClose.Close(vsSaveChanges.vsSaveChangesPrompt)
                ' The request is copied and cleared before the open, so a failing
                ' OpenOrCreateSketch is not retried on every tick.
                Dim s As String = _SketchToAutoOpen
                _SketchToAutoOpen = ""
                OpenOrCreateSketch(s)
            End If
            If IsShuttingDown Then Exit Sub
            If Not _NetworkDiscoveryInErrorMissingBonjour Then
                If AppSettings.AllowNetworkDiscovery Then
                    ' Discovery refreshes on every fourth tick: the counter goes 1, 2, 3, 4, and
                    ' on 4 it resets to 0 and refreshes.
                    nIpTimerLoops = nIpTimerLoops + 1
                    If nIpTimerLoops > 3 Then
                        nIpTimerLoops = 0
                        Try
                            ' Friendly serial names are turned off only when both the port-name
                            ' setting and the menu setting are off.
                            If Not AppSettings.ComFriendlyPortNames And Not AppSettings.ComFriendlyPortNamesOnMenus Then
                                serialFriendlyNames = False
                            Else
                                serialFriendlyNames = True
                            End If
                            discoveryManager.refresh()
                            Try
                                If Not discoveryManager.serialPortLookupError Is Nothing Then
                                    AppSettings.ComDiscoveryLastError = discoveryManager.serialPortLookupError.ToString
                                End If
                            Catch ex As Exception
                            End Try
                        Catch ex As Exception
                            ' After a discovery failure the flag blocks any more refresh attempts
                            ' while it stays set, so the message box is not shown again on each
                            ' fourth tick.
                            _NetworkDiscoveryInErrorMissingBonjour = True
                            Dim sError As String = "Port and Network Discovery Error: " + vbCrLf + ex.Message()
                            AppSettings.ComDiscoveryLastError = ex.Message()
                            MessageBox.Show(ParentWin32window, sError, "Boardwise - WMI or Bonjour Error")
                            TraceWrite("ERROR USB/NET", sError, False)
                        End Try
                    End If
                End If
            End If
            If AppTimerDelayUntil > Date.Now Then Exit Sub
            AddSerialPortsList()
            If IsShuttingDown Then Exit Sub
            If AppTimerDelayUntil > Date.Now Then Exit Sub
            If IsShuttingDown Then Exit Sub
            SwitchBoardIfRequired(False, Nothing)
            If IsShuttingDown Then Exit Sub
            ' IsSketchProject is only evaluated when a later block reads the result.
            If ProjectIntelliRefreshRequired Or AppSettings.AutoHideBoardsBar Or AppSettings.AutoHidevMicroBar Or AppSettings.AutoHideProgrammersBar Or AppSettings.AutoHideBoardOptionsBar Or AppSettings.AutoHideBoardDebugOptionsBar Or AppSettings.AutoHideSerialBar Then
                hasSketchActiveProject = IsSketchProject(ActiveProject)
            End If
            If AppTimerDelayUntil > Date.Now Then Exit Sub
            If IsShuttingDown Then Exit Sub
            If AppSettings.AutoHideBoardsBar Then
                Try
                    If hasSketchActiveProject Then
                        ' Visibility is written only when it differs from the wanted state, so a
                        ' tick with nothing to change sets no toolbar property.
                        If TorveZaToolBarBoards.Visible = False Then TorveZaToolBarBoards.Visible = True
                        If IsShuttingDown Then Exit Sub
                        If TorveZaToolBarProject.Visible = False Then TorveZaToolBarProject.Visible = True
                        If IsShuttingDown Then Exit Sub
                    Else
                        If TorveZaToolBarBoards.Visible = True Then TorveZaToolBarBoards.Visible = False
                        If IsShuttingDown Then Exit Sub
                        If TorveZaToolBarProject.Visible = True Then TorveZaToolBarProject.Visible = False
                    End If
                Catch ex As Exception
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            If AppSettings.AutoHidevMicroBar Then
                Try
                    If hasSketchActiveProject Then
                        If TorveZaToolBarvMicro.Visible = False Then TorveZaToolBarvMicro.Visible = True
                    Else
                        If TorveZaToolBarvMicro.Visible = True Then TorveZaToolBarvMicro.Visible = False
                    End If
                Catch ex As Exception
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            If AppSettings.AutoHideSerialBar Then
                Try
                    If hasSketchActiveProject Then
                        If TorveZaToolBarPorts.Visible = False Then TorveZaToolBarPorts.Visible = True
                    Else
                        If TorveZaToolBarPorts.Visible = True Then TorveZaToolBarPorts.Visible = False
                    End If
                Catch ex As Exception
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            If AppSettings.AutoHideBoardOptionsBar Then
                Try
                    If hasSketchActiveProject Then
                        If TorveZaToolBarBoardOptions.Visible = False Then TorveZaToolBarBoardOptions.Visible = True
                    Else
                        If TorveZaToolBarBoardOptions.Visible = True Then TorveZaToolBarBoardOptions.Visible = False
                    End If
                Catch ex As Exception
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            If AppSettings.AutoHideBoardDebugOptionsBar Then
                Try
                    If hasSketchActiveProject Then
                        If TorveZaToolBarBoardDebugOptions.Visible = False Then TorveZaToolBarBoardDebugOptions.Visible = True
                    Else
                        If TorveZaToolBarBoardDebugOptions.Visible = True Then TorveZaToolBarBoardDebugOptions.Visible = False
                    End If
                Catch ex As Exception
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            If AppSettings.AutoHideProgrammersBar Then
                Try
                    If hasSketchActiveProject Then
                        If Not TorveZaToolBarProgrammers.Visible Then TorveZaToolBarProgrammers.Visible = True
                    Else
                        If TorveZaToolBarProgrammers.Visible Then TorveZaToolBarProgrammers.Visible = False
                    End If
                Catch ex As Exception
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            ' Needs the active project to be a sketch project; the flag itself is not cleared
            ' here.
            If ProjectIntelliRefreshRequired Then
                Try
                    If Not ActiveProject Is Nothing Then
                        If hasSketchActiveProject Then
                            RefreshIntellisenseOfSketch(ActiveProject, Nothing)
                        End If
                    End If
                Catch ex As Exception
                    Helper.VSPackage.StatusBarText = "Boardwise intellisense refresh failed"
                End Try
            End If
            If IsShuttingDown Then Exit Sub
            Try
                Try
                    ' A check done less than a day ago counts as this session's check. For
                    ' example, last check at 10:00 yesterday and now 09:00 gives 0.96 days, so no
                    ' check is made.
                    If Not HasCheckForUpdate Then
                        If (Date.Now - AppSettings.LastUpdateCheckDateTime).TotalDays < 1.0 Then
                            HasCheckForUpdate = True
                        End If
                    End If
                Catch ex As Exception
                End Try
                If IsShuttingDown Then Exit Sub
                If Not HasCheckForUpdate Then
                    If AppSettings.CheckForUpdates Then
                        ' The date and flag are set before AutoUpdateCheck runs, so an exception
                        ' from it does not trigger another check on the next tick.
                        AppSettings.LastUpdateCheckDateTime = Date.Now
                        HasCheckForUpdate = True
                        Dim AppCheckForUpdate As AppAutoUpdate = New AppAutoUpdate(Me)
                        AppCheckForUpdate.AutoUpdateCheck()
                    End If
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' After the solution closes, the sketch UI is set back to the non-sketch state.
    ''' </summary>
    Private Sub _AppEvents_AfterClosing()
        Try
            If VMConfigIsNotValid Then Exit Sub
            If IsShuttingDown Then Exit Sub
            Try
                UIConfigureForSketch(False)
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the cached sketch project so it is not reused after the solution closes.
    ''' </summary>
    Private Sub _AppEvents_BeforeClosing()
        _lastSketchProject = Nothing
    End Sub

    ''' <summary>
    ''' Reconfigures the sketch UI only when the active or startup project changes. Projects are
    ''' compared by name, so two projects with the same name count as no change.
    ''' </summary>
    Private Sub _solutionselectionevents_OnChange()
        Try
            If VMConfigIsNotValid Then Exit Sub
            If IsShuttingDown Then Exit Sub
            Dim selectedProject As Project = ActiveOrStartUpProject
            If selectedProject Is Nothing Then Exit Sub
            If Not _lastSolChangedProject Is Nothing Then
                If _lastSolChangedProject.Name = selectedProject.Name Then
                    Exit Sub
                End If
            End If
            Try
                _lastSolChangedProject = selectedProject
                UIConfigureForSketch(IsSketchProject(_lastSolChangedProject))
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' On solution open, each sketch project gets its sketch files added unless the folder sources
    ''' setting is on. The UI is then configured for the active project, and an intellisense refresh
    ''' is queued for the timer.
    ''' </summary>
    Private Sub _events_Opened()
        If VMConfigIsNotValid Then Exit Sub
        If IsShuttingDown Then Exit Sub
        _lastSketchProject = Nothing
        Try
            If AppObject.Solution.Projects.Count = 0 Then
                Exit Sub
            End If
            For Each oProject As Project In AppObject.Solution.Projects
                If IsSketchProject(oProject) Then
                    Try
                        If Not AppSettings.AlwaysIncludeProjectFolderSources Then
                            EnsureSketchFilesInProject(oProject)
                        End If
                    Catch ex As Exception
                        Helper.VSPackage.StatusBarText = "Boardwise is unable to ensure project sketch files: " + ex.Message
                        ' Leaves the status bar error showing for a second before the loop moves
                        ' on to the next project.
                        Thread.Sleep(1000)
                    End Try
                End If
            Next
        Catch ex As Exception
            ' If the project walk fails, the UI setup and the intellisense request below are
            ' skipped.
            Exit Sub
        End Try
        UIConfigureForSketch(IsSketchProject(ActiveProject))
        Dim p = ActiveProject
        ProjectIntelliRefreshRequired = True
    End Sub

    ''' <summary>
    ''' Returns the search paths only when the DTE version string starts with "8" or "9". Other
    ''' versions, such as "10.0", which starts with "1", return an empty string, as does a missing
    ''' project.
    ''' </summary>
    Public Function GetProjectReferences(ByVal oProject As Project) As String
        If oProject Is Nothing Then Return ""
        If (oProject.DTE.Version.Substring(0, 1) = "8") Or (oProject.DTE.Version.Substring(0, 1) = "9") Then
            Return oProject.Properties.Item("AssemblyReferenceSearchPaths").Value
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Finds an output pane by its GUID, ignoring case, and throws when no pane matches.
    ''' </summary>
    Public Function GetOutputWindow(ByVal guidType As String) As EnvDTE.OutputWindowPane
        Dim oInputWnd As OutputWindow = AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Object
        For Each oWndw As OutputWindowPane In oInputWnd.OutputWindowPanes
            If oWndw.Guid.ToUpper = guidType.ToUpper Then
                Return oWndw
            End If
        Next
        Throw New Exception("Output window not found: " & guidType)
    End Function

    ''' <summary>
    ''' Uses late binding on AppObject to write the message and then the exception text, with no
    ''' separator, to the active output pane.
    ''' </summary>
    Public Sub TraceException(ByVal sMsg As String, ByVal ex As Exception)
        CObj(AppObject).ToolWindows.OutputWindow.ActivePane.OutputString(sMsg)
        CObj(AppObject).ToolWindows.OutputWindow.ActivePane.OutputString(ex.ToString)
    End Sub

    ''' <summary>
    ''' Any failure, such as a missing property or a Nothing value, gives an empty string.
    ''' </summary>
    Private Function GetPropertyString(ByVal oProperties As EnvDTE.Properties, ByVal sName As String) As String
        'Throws exception if property does not exist
        Try
            Return oProperties.Item(sName).Value.ToString()
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Private Function FindPropertyByName(ByVal oProperties As EnvDTE.Properties, ByVal sName As String) As EnvDTE.Property
        'Throws exception if property does not exist
        Try
            Return oProperties.Item(sName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A newly added project clears the cached sketch project so it is found again.
    ''' </summary>
    Private Sub _events_ProjectAdded(ByVal Project As EnvDTE.Project)
        _lastSketchProject = Nothing
    End Sub

    Private Sub DocumentEvents_DocumentOpened(ByVal Document As EnvDTE.Document)
        Dim sFullName As String
        Dim sSketchToOpen As String

        If VMConfigIsNotValid Then Exit Sub

        ' SilentFileOpen suppresses a single open event and is then cleared.
        If SilentFileOpen Then
            SilentFileOpen = False
            Exit Sub
        End If

        traceMessage("OnDocumenetOpened: " + Document.FullName)

        sFullName = Document.FullName
        ' The sketch that is already queued to auto-open is not offered again.
        If sFullName = _SketchToAutoOpen Then Exit Sub

        If Not AppSettings.AutoOpen And Not AppSettings.AutoCreate Then Exit Sub
        'AutoOpen.pde logic
        If Not sFullName.ToLower.EndsWith(".pde") And Not sFullName.ToLower.EndsWith(".ino") Then
            Exit Sub
        End If
        Dim o_file As FileInfo
        Dim sSketchFolder As String
        Dim sSketchPdeFileName As String
        Dim sSketchInoFileName As String
        ' Goes on only when the solution has no file and its first project has no file and exactly
        ' one item, so the .pde or .ino was opened on its own. Any error reading these also ends
        ' the handler.
        Try
            If AppObject.Solution.FullName <> "" Then Exit Sub
            If AppObject.Solution.Projects.Item(1).FullName <> "" Then Exit Sub
            If AppObject.Solution.Projects.Item(1).ProjectItems.Count <> 1 Then Exit Sub
        Catch
            Exit Sub
        End Try
        o_file = New FileInfo(Document.FullName)
        sSketchFolder = o_file.DirectoryName + "\" + o_file.Directory.Name
        sSketchPdeFileName = sSketchFolder + ".pde"
        sSketchInoFileName = sSketchFolder + ".ino"
        If o_file.FullName.ToLower <> sSketchPdeFileName.ToLower And o_file.FullName.ToLower <> sSketchInoFileName.ToLower Then
            o_file = Nothing
            Dim o_inoFile As New FileInfo(sSketchInoFileName)
            Dim o_pdeFile As New FileInfo(sSketchPdeFileName)
            If o_pdeFile.Exists Then
                o_file = o_pdeFile
            End If
            If o_inoFile.Exists Then 'ino file overriddes the pde file if both exist
                o_file = o_inoFile
            End If
            If o_file Is Nothing Then
                Exit Sub
            End If
        End If
        If o_file.Exists Then
            sSketchToOpen = o_file.FullName
            ' Only the request is stored here; the timer closes this document and opens the sketch
            ' on a later tick.
            If MsgBox("Would you like to open a project for sketch '" + o_file.Directory.Name + "'?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
            _DocToAutoClose = Document
            _SketchToAutoOpen = sSketchToOpen
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' A document in a project configures the UI from that project. Otherwise its name decides, and
    ''' a name that contains ".pde" or ".ino" anywhere, such as "x.ino.bak", counts as a sketch.
    ''' </summary>
    Private Sub Activated_UIConfigureForSketch()
        If AppObject.ActiveDocument Is Nothing Then
            UIConfigureForSketch(False)
        Else
            If Not AppObject.ActiveDocument.ProjectItem Is Nothing Then
                UIConfigureForSketch(IsSketchProject(AppObject.ActiveDocument.ProjectItem.ContainingProject))
                Return
            End If
            If AppObject.ActiveDocument.Name.ToLower.IndexOf(".pde") <> -1 Or AppObject.ActiveDocument.Name.ToLower.IndexOf(".ino") <> -1 Then
                UIConfigureForSketch(True)
            Else
                UIConfigureForSketch(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing before the UI is set up or during shutdown; otherwise it records whether the
    ''' sketch UI is enabled.
    ''' </summary>
    Public Sub UIConfigureForSketch(ByVal isSketch As Boolean)
        If IsShuttingDown Then Exit Sub
        If Not _UIIsSet Then Exit Sub
        If sketchProjectUIEnabled <> isSketch Then
            sketchProjectUIEnabled = isSketch
        End If
        isSketch = False
        Dim oProj As Project = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem)
        If oProj IsNot Nothing Then isSketch = IsSketchProject(oProj)
        If IsShuttingDown Then Exit Sub
    End Sub

    ''' <summary>
    ''' Clearing _UIIsSet makes later UIConfigureForSketch calls return early until the UI is set up
    ''' again.
    ''' </summary>
    Public Sub UICleanUp(Optional bTemporary As Boolean = False)
        If Not _UIIsSet Then Exit Sub
        _SerialPortsList = ""
        _UIIsSet = False
    End Sub

    ''' <summary>
    ''' Overload that tests the active project.
    ''' </summary>
    Public Function IsSketchProject() As Boolean
        Return IsSketchProject(ActiveProject)
    End Function

End Class
