' Part of the AddInApp class that connects the IDE automation model to sketch projects. It finds
' output panes and writes exception traces, reacts to project-added, document-opened and
' document-saved events, shows or hides the add-libraries and new-item menus, and removes the
' controls, commands and toolbars it created. IsSketchProject is the hub most paths go through: it
' caches the last project confirmed as a sketch and the last one checked, and as a side effect
' updates the default board, selected port and status bar text. DocumentEvents_DocumentOpened
' opens nothing itself; it leaves its decision in _DocToAutoClose and _SketchToAutoOpen.
' CompileAndUpload compiles, uploads through an open serial viewer or directly, and may then hand
' off to OpenOrReStartDebuggerAfterUpload.
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ProgramConfiguration

Partial Public Class AddInApp
    Inherits TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

#Region "Constants"
#End Region

#Region "Variable Construtors"
#End Region

#Region "Var & Properites"

#End Region

#Region "Exception Message"

    Public Function GetOutputWindow(ByVal guidType As String) As EnvDTE.OutputWindowPane
        Dim oWindow As EnvDTE.Window = Me.AppObject.Windows.Item("{34E76E81-EE4A-11D0-AE2E-00A0C90FFFC3}")
        ' The window's automation object is cast to OutputWindow so its panes can be enumerated.
        Dim oOutputWindow As EnvDTE.OutputWindow = CType(oWindow.Object, EnvDTE.OutputWindow)
        For Each oPane As EnvDTE.OutputWindowPane In oOutputWindow.OutputWindowPanes
            ' Pane GUIDs are compared after upper-casing both sides, so callers may pass the GUID
            ' in either case.
            If oPane.Guid.ToUpper = guidType.ToUpper Then
                Return oPane
            End If
        Next
        ' Callers get an exception, never Nothing, when no pane has the requested GUID.
        Throw New Exception("Output window not found: " & guidType)
    End Function

    Public Sub TraceException(ByVal sMsg As String, ByVal ex As Exception)
        ' Writes to whichever pane is currently active, through late binding on AppObject. The
        ' message and the full exception text, including the stack trace, go out as two
        ' consecutive strings with no separator added here.
        CObj(Me.AppObject).ToolWindows.OutputWindow.ActivePane.OutputString(sMsg)
        CObj(Me.AppObject).ToolWindows.OutputWindow.ActivePane.OutputString(ex.ToString)
    End Sub
#End Region

#Region "project properties helpers"

    Private Function GetPropertyString(ByVal oProperties As Properties, ByVal sName As String) As String
        ' Any exception from the lookup or from ToString on a null value is swallowed and yields
        ' an empty string, so callers cannot tell a missing property from an empty one.
        Try
            Return oProperties.Item(sName).Value.ToString
        Catch ex As Exception
        End Try
        Return ""
    End Function


    'depreciated
    Private Function FindPropertyByName(ByVal oProperties As Properties, ByVal sName As String) As EnvDTE.Property
        ' Returns Nothing instead of throwing when the lookup fails for the given name.
        Try
            Return oProperties.Item(sName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region

#Region "IDE Events"

    Private Sub _events_ProjectAdded(ByVal Project As EnvDTE.Project)
        ' A new project can change which project is the sketch, so both IsSketchProject caches are
        ' cleared to force a fresh check.
        Me._lastSketchProject = Nothing
        Me._lastSketchProjectChecked = Nothing
    End Sub

    Private Sub DocumentEvents_DocumentOpened(ByVal Document As EnvDTE.Document)
        If Me.VMConfigIsNotValid Then Exit Sub
        ' SilentFileOpen suppresses exactly one open event; it is reset here so the next open is
        ' handled normally.
        If Me.SilentFileOpen = True Then
            Me.SilentFileOpen = False
            Exit Sub
        End If

        Me.traceMessage("OnDocumenetOpened: " & Document.FullName)
        Dim sFullName As String = Document.FullName
        ' A file already queued for auto-open is ignored, so the user is not prompted twice for
        ' it.
        If Me._SketchToAutoOpen = sFullName Then Exit Sub
        ' Continues only when at least one of the AutoOpen or AutoCreate settings is on.
        If Me.AppSettings.AutoOpen = False And Me.AppSettings.AutoCreate = False Then Exit Sub
        If sFullName.ToLower.EndsWith(".pde") = False And sFullName.ToLower.EndsWith(".ino") = False Then Exit Sub
        Try
            ' Continues only when no solution file is loaded and the first project has no file
            ' path and holds exactly one item. Any exception here, such as there being no project
            ' at index 1, also exits.
            If Me.AppObject.Solution.FullName <> "" Then Exit Sub
            If Me.AppObject.Solution.Projects.Item(1).FullName <> "" Then Exit Sub
            If Me.AppObject.Solution.Projects.Item(1).ProjectItems.Count <> 1 Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        Dim oFI As New IO.FileInfo(Document.FullName)
        ' Builds the expected main sketch path as folder plus folder name. For example,
        ' C:\s\Blink\Foo.ino gives base C:\s\Blink\Blink, with candidates Blink.pde and Blink.ino.
        Dim sBase As String = oFI.DirectoryName & "\" & oFI.Directory.Name
        Dim sPDE As String = sBase & ".pde"
        Dim spino As String = sBase & ".ino"
        ' When the opened file is not itself the main sketch, the main file in the same folder is
        ' used instead. The .ino check runs last, so it wins when both extensions exist; if
        ' neither exists, nothing is offered.
        If oFI.FullName.ToLower = sPDE.ToLower = False And oFI.FullName.ToLower = spino.ToLower = False Then
            oFI = Nothing
            Dim pdeFi As New IO.FileInfo(spino)
            Dim otherPdeFi As New IO.FileInfo(sPDE)
            If otherPdeFi.Exists Then oFI = otherPdeFi
            If pdeFi.Exists Then oFI = pdeFi
            If oFI Is Nothing Then Exit Sub
        End If
        ' Covers the case where the opened file is itself the main sketch but is not present on
        ' disk.
        If oFI.Exists = False Then Exit Sub
        sFullName = oFI.FullName
        ' Answering No leaves both auto-open fields untouched; Yes records the opened document to
        ' close and the main sketch path to open.
        If MsgBox("Would you like to open a project for sketch '" & oFI.Directory.Name & "'?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
        Me._DocToAutoClose = Document
        Me._SketchToAutoOpen = sFullName
    End Sub

#End Region

#Region "UI Config"

    Private Sub Activated_UIConfigureForSketch()
        ' Sketch mode is decided from the active document. A document inside a project defers to
        ' IsSketchProject. A loose document counts as a sketch if its name contains .pde or .ino
        ' anywhere (IndexOf, not EndsWith). No active document means not a sketch.
        If AppObject.ActiveDocument Is Nothing Then
            UIConfigureForSketch(False)
        Else
            If Not AppObject.ActiveDocument.ProjectItem Is Nothing Then
                UIConfigureForSketch(Me.IsSketchProject(AppObject.ActiveDocument.ProjectItem.ContainingProject))
            Else
                If AppObject.ActiveDocument.Name.ToLower.IndexOf(".pde") <> -1 Or AppObject.ActiveDocument.Name.ToLower.IndexOf(".ino") <> -1 Then
                    UIConfigureForSketch(True)
                Else
                    UIConfigureForSketch(False)
                End If
            End If
        End If
    End Sub

    Public Sub UIConfigureForSketch(ByVal isSketch As Boolean)
        If Me.IsShuttingDown Then Exit Sub
        ' _UIIsSet is cleared by UICleanUp, so after cleanup this does nothing until the UI is set
        ' up again.
        If Not _UIIsSet Then Exit Sub
        If sketchProjectUIEnabled <> isSketch Then
            sketchProjectUIEnabled = isSketch
        End If
        ' The argument only updates sketchProjectUIEnabled; menu visibility below is recomputed
        ' from the Solution Explorer selection instead.
        isSketch = False

        Dim prj = Me.GetProjectofSolutionExplorerItem(Me.GetSelectedSolutionExplorerItem)
        If Not prj Is Nothing Then
            isSketch = Me.IsSketchProject(prj)
        End If

        ' Rechecked after the IsSketchProject call so the menus are not touched once shutdown has
        ' begun.
        If Me.IsShuttingDown Then Exit Sub

        ' Together with the lines above, any selected item that resolves to a project makes
        ' isSketch True, so the menus are shown for non-sketch projects as well. Only an empty or
        ' non-project selection hides them.
        If Not isSketch And Not prj Is Nothing Then
            isSketch = True
        End If

        Dim menuItemLib As CommandBarPopup = Nothing
        Dim menuItemNew As CommandBarPopup = Nothing
        ' Either menu lookup may return Nothing, in which case that menu is left as it is.
        menuItemLib = Me.GetMenuBarProjectAddLibsMenu
        If Not menuItemLib Is Nothing Then
            menuItemLib.Visible = isSketch
            menuItemLib.Enabled = isSketch
        End If
        menuItemNew = Me.GetMenuBarProjectNewItemMenu
        If Not menuItemNew Is Nothing Then
            menuItemNew.Visible = isSketch
            menuItemNew.Enabled = isSketch
        End If
    End Sub

    ''' <summary>
    ''' With bTemporary True, the IDE commands prefixed with ApplicationRootClass and the two
    ''' toolbars are kept. Only the controls this instance created are removed, plus its commands
    ''' when OnShutdownDeleteCommands is on.
    ''' </summary>
    Public Sub UICleanUp(Optional ByVal bTemporary As Boolean = False)
        If Not _UIIsSet Then Exit Sub
        _SerialPortsList = ""
        Dim oControlEntry As DictionaryEntry
        Dim oControl As CommandBarControl
        Dim oCommandEntry As DictionaryEntry
        Dim oCommand As EnvDTE.Command
        Dim i As Integer
        Dim oVsCommand As EnvDTE.Command

        Try
            ' Each control is deleted in its own Try so one failure does not stop the rest, and
            ' the Finally always replaces the table so deleted entries are not reused.
            For Each oControlEntry In Me.ControlsCreated
                Try
                    oControl = CType(oControlEntry.Value, CommandBarControl)
                    oControl.Delete(False)
                Catch ex As Exception
                Finally
                End Try
            Next
        Catch ex As Exception
        Finally
            Me.ControlsCreated = New Hashtable
        End Try

        If Me.AppSettings.OnShutdownDeleteCommands Then
            Try
                ' Same per-item pattern as the controls: failures are ignored and the table is
                ' reset afterwards.
                For Each oCommandEntry In Me.CommandsCreated
                    Try
                        oCommand = CType(oCommandEntry.Value, EnvDTE.Command)
                        oCommand.Delete()
                    Catch ex As Exception
                    Finally
                    End Try
                Next
            Catch ex As Exception
            Finally
                Me.CommandsCreated = New Hashtable
            End Try
        End If

        If Not bTemporary Then
            Try
                ' Counts down from the last index so deletions do not disturb the indices still to
                ' be visited. Only commands whose name starts with ApplicationRootClass (IndexOf
                ' returns 0) are removed.
                For i = Me.Commands.Count To 1 Step -1
                    oVsCommand = Me.Commands.Item(i, -1)
                    If oVsCommand.Name.IndexOf(ApplicationRootClass) = 0 Then
                        Try
                            oVsCommand.Delete()
                        Catch ex As Exception
                        Finally
                        End Try
                    End If
                Next
            Catch ex As Exception
            Finally
            End Try
        End If

        Try
            If Not bTemporary Then
                Try
                    ' Each toolbar is deleted and its field cleared in a separate Try, so a
                    ' failure on the boards bar does not prevent removing the ports bar.
                    If Not Me.TorveZaToolBarBoards Is Nothing Then
                        Me.TorveZaToolBarBoards.Delete()
                        Me.TorveZaToolBarBoards = Nothing
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Not Me.TorveZaToolBarPorts Is Nothing Then
                        Me.TorveZaToolBarPorts.Delete()
                        Me.TorveZaToolBarPorts = Nothing
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
        ' The UI is marked as torn down even if deletions failed, which makes UIConfigureForSketch
        ' and any further UICleanUp exit early.
        _UIIsSet = False
    End Sub

#End Region

#Region "Project Config"

    Public Function IsSketchProject() As Boolean
        ' Checks ActiveProject, with the same caching and side effects as the overload below.
        Return Me.IsSketchProject(Me.ActiveProject)
    End Function

    Public Function IsSketchProject(ByVal oProject As EnvDTE.Project) As Boolean
        Try
            If oProject Is Nothing Then Return False
            Dim bOk As Boolean
            ' Fast path: a project with the same name as the last confirmed sketch is accepted
            ' without reading its items again. If the status bar has been emptied, the saved
            ' message is restored. An exception while reading the cached project drops both
            ' caches.
            If Not Me._lastSketchProject Is Nothing Then
                Try
                    If Me._lastSketchProject.Name = oProject.Name Then
                        If Me._applicationObject.StatusBar.Text = "" And Me._lastStatusBarMessage <> "" Then
                            Me.SetStatusbarMessage(Me._lastStatusBarMessage, False)
                        End If
                        Return True
                    End If
                Catch ex As Exception
                    Me._lastSketchProject = Nothing
                    Me._lastSketchProjectChecked = Nothing
                End Try
            End If

            ' Negative cache: a project with the same name as the last one checked returns False
            ' at once. A confirmed sketch sits in both caches, but the positive cache above is
            ' consulted first.
            If Not Me._lastSketchProjectChecked Is Nothing Then
                Try
                    If Me._lastSketchProjectChecked.Name = oProject.Name Then
                        Return False
                    End If
                Catch ex As Exception
                    Me._lastSketchProjectChecked = Nothing
                End Try
            End If
            Me._lastSketchProjectChecked = oProject

            ' A project whose path lacks ProjectFileExt leaves through Exit Function, which
            ' returns the default False.
            If oProject.FullName.IndexOf(Me.ProjectFileExt) = -1 Then Exit Function
            bOk = False
            Try
                ' A sketch project must contain an item named after the project with .pde or,
                ' failing that, .ino; for example, project Blink needs Blink.pde or Blink.ino. An
                ' exception from the lookup counts as not found.
                If Not (oProject.ProjectItems.Item(oProject.Name & ".pde") Is Nothing) Then bOk = True
            Catch ex As Exception
            End Try
            If bOk = False Then
                Try
                    If Not (oProject.ProjectItems.Item(oProject.Name & ".ino") Is Nothing) Then bOk = True
                Catch ex As Exception
                End Try
            End If

            If bOk = True Then
                Me._lastSketchProject = oProject

                ' Board, port and status text are refreshed here. A failure in this block is
                ' ignored, and the project is still reported as a sketch.
                Try
                    Dim board = Me.SelectedBoard(oProject)
                    If Not board Is Nothing Then Me.DefaultBoard = Me.SelectedBoard(oProject)

                    ' Example result: "Sketch 'Blink' on board 'B' using COM3" when uploading by
                    ' port. When ProgrammerUploadUsing is on and a programmer is selected, the
                    ' programmer name is appended instead.
                    Me._lastStatusBarMessage = ("Sketch '" & oProject.Name & "' on board '" & Me.DefaultBoard.BoardDesc & "'")
                    Dim projectPort As String = Me.GetProjectPort(oProject)
                    ' An empty project port leaves the current SelectedPort unchanged.
                    If projectPort <> "" Then Me.SelectedPort = projectPort
                    If Me.AppSettings.ProgrammerUploadUsing And Me.SelectedProgrammerName <> "" Then
                        Me._lastStatusBarMessage &= " using " & Me.SelectedProgrammerName
                    ElseIf Me.SelectedPort <> "" And Not Me.AppSettings.ProgrammerUploadUsing Then
                        Me._lastStatusBarMessage &= " using " & Me.SelectedPort
                    End If
                    Me.SetStatusbarMessage(Me._lastStatusBarMessage, False)
                Catch ex As Exception
                End Try
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Sub _DocEvents_DocumentSaved(ByVal Document As EnvDTE.Document)
        If Me.VMConfigIsNotValid Then Exit Sub
        ' Only sketch files (.pde or .ino, any case) set ProjectIntelliRefreshRequired; saving
        ' other files changes nothing.
        If Document.FullName.ToLower.EndsWith(".pde") Or Document.FullName.ToLower.EndsWith(".ino") Then
            Me.ProjectIntelliRefreshRequired = True  ' a refresh is rquired
        End If
    End Sub

#End Region

#Region "Serial Ports"
    Private Sub ActivateExistingSerial(sPortName As String)

    End Sub

#End Region


    Private Sub CompileAndUpload(ByVal oProject As EnvDTE.Project, Optional ByVal IsDebugStartCommand As Boolean = False, Optional ByVal IsUploadLast As Boolean = False)
        ' The upload happens only after a successful Compile. IsDebugStartCommand is passed to
        ' Compile and also decides whether the serial debugger is reopened afterwards.
        If oProject Is Nothing Then Exit Sub

        If Me.Compile(oProject, IsDebugStartCommand) = False Then
            Exit Sub
        End If

        ' The editor's upload settings are taken from the project port and the current programmer
        ' settings before any upload starts.
        Me.SketchEditor.SerialUploadPortName = Me.GetProjectPort(oProject)
        Me.SketchEditor.ProgrammerName = Me.SelectedProgrammerName
        Me.SketchEditor.ProgrammerUploadUsing = Me.AppSettings.ProgrammerUploadUsing

        ' The sketch's Compile settings are saved as type Upload and then reloaded, so
        ' psUploadUsing reflects what was just compiled.
        Dim psUploadUsing As ProgramSettings = New ProgramSettings(Me.SketchEditor.SketchFullName, "Compile")
        psUploadUsing.SaveAsType("Upload")
        psUploadUsing = New ProgramSettings(Me.SketchEditor.SketchFullName, "Upload")

        Try
            ' When uploading by port and a viewer already has that port open, the viewer does the
            ' upload through SuspendAndUpload, with the settings left in PSUploaded. This method
            ' then returns without running the debugger steps below.
            If Me.SketchEditor.SerialUploadPortName <> "" And Me.SketchEditor.ProgrammerUploadUsing = False Then
                Dim iWindoePos As Integer = Me.SerialViewerIndexOfPort(Me.SketchEditor.SerialUploadPortName)
                If iWindoePos > -1 Then
                    Me._SerialViewerUserControl = Me.SerialViewerUserControls(iWindoePos)
                    Me._SerialViewerToolWindow = Me._SerialViewerToolWindows(iWindoePos)
                    If Not Me._SerialViewerUserControl Is Nothing AndAlso Not Me._SerialViewerUserControl.IsDisposed Then
                        If Me._SerialViewerUserControl.PortName = Me.SketchEditor.SerialUploadPortName AndAlso
                            Not Me._SerialViewerUserControl.SerialPort Is Nothing Then
                            If Me._SerialViewerUserControl.SerialPort.IsOpen Then
                                Me.PSUploaded = psUploadUsing
                                Me._SerialViewerUserControl.SuspendAndUpload(Me.SketchEditor)
                                Exit Sub
                            End If
                            ' A matching viewer whose port is not open is only flagged
                            ' JustUploaded, and the direct upload below proceeds.
                            Me._SerialViewerUserControl.JustUploaded = True
                        End If
                    End If
                End If
            End If

            Try
                Dim bOk As Boolean = False
                ' A programmer with this exact name uploads by running the Tools.DeviceProgramming
                ' IDE command. If that command throws, the normal SketchEditor.Upload path runs
                ' instead.
                If Me.SketchEditor.ProgrammerUploadUsing AndAlso Me.SketchEditor.ProgrammerName = "atmel_studio_device_programming" Then

                    Try
                        Me.AppObject.ExecuteCommand("Tools.DeviceProgramming", "")
                        bOk = True
                    Catch ex As Exception
                    End Try
                End If

                If Not bOk Then
                    bOk = Me.SketchEditor.Upload(Me.AppSettings.CompilerVerbose)
                End If
                If bOk Then
                    ' After a successful upload: with DebugEnabled set to 1, the serial debugger
                    ' is opened only for a debug-start command. Otherwise an external debug tool
                    ' is launched when DebugToolEnabled is on, the board defines debug.tool, and
                    ' the compile was marked IsDebugStart.
                    If psUploadUsing.GetDebugProperty("DebugEnabled") = "1" Then
                        If IsDebugStartCommand Then
                            OpenOrReStartDebuggerAfterUpload(oProject, psUploadUsing)
                        End If
                    Else
                        If Me.DebugToolEnabled AndAlso (psUploadUsing.GetBoardProperty("debug.tool") <> "" And psUploadUsing.GetCompileProperty("IsDebugStart") = "1") Then
                            LaunchDebuggerForLastBuild(psUploadUsing)
                        End If
                    End If

                End If
            Catch ex As Exception
                ' Upload and debugger errors are shown to the user; the outer Try silently absorbs
                ' failures in the serial viewer lookup above.
                MsgBox("Upload failed: " & ex.Message, MsgBoxStyle.Exclamation)
            End Try
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Friend Sub OpenOrReStartDebuggerAfterUpload(ByVal oProject As EnvDTE.Project, ByVal psUploaded As ProgramSettings)
        ' Reopens or restarts the serial viewer used for debugging, on the port and speed recorded
        ' in the uploaded settings.
        If Not Me.DebugToolEnabled Then Exit Sub
        Dim sLocalPort As String = ""
        Dim sLocalDebugSpeed As String = ""

        sLocalPort = (psUploaded.GetDebugProperty("LocalPort"))
        sLocalDebugSpeed = (psUploaded.GetDebugProperty("LocalPortSpeed"))
        ' Falls back to the upload port when no local debug port was stored, and to
        ' RemotePortSpeedWrittenToDebugSource when no local speed was stored.
        If sLocalPort = "" Then sLocalPort = Me.SketchEditor.SerialUploadPortName
        If sLocalDebugSpeed = "" Then
            Dim checkPort = psUploaded.GetDebugProperty("RemotePortSpeedWrittenToDebugSource")
            If checkPort <> "" Then sLocalDebugSpeed = checkPort
        End If
        Dim iIndexOfPort As Integer = Me.SerialViewerIndexOfPort(sLocalPort)

        If iIndexOfPort > -1 Then
            Me._SerialViewerUserControl = Me.SerialViewerUserControls(iIndexOfPort)
            Me._SerialViewerToolWindow = Me._SerialViewerToolWindows(iIndexOfPort)
        End If

        If iIndexOfPort > -1 Then
            If Not Me._SerialViewerUserControl Is Nothing Then
                If Not Me._SerialViewerUserControl.IsDisposed Then
                    Me._SerialViewerToolWindow.Visible = True
                    Me._SerialViewerUserControl.IsCloseing = False
                    Dim l As Integer = 0
                    ' A missing or unparsable speed leaves l at 0, which then becomes 115200. For
                    ' example, "" gives 115200 and "9600" gives 9600.
                    Integer.TryParse(sLocalDebugSpeed, l)
                    If l = 0 Then l = 115200
                    With Me._SerialViewerUserControl
                        .CanSavePortSpeed = False
                        ' The speed is added to the list if absent and then selected. If the
                        ' selection changed while the port was open, the connect checkbox is
                        ' cleared before the session restarts.
                        If .txtPortSpeed.Items.IndexOf(l.ToString) = -1 Then .txtPortSpeed.Items.Add(l.ToString)
                        If .txtPortSpeed.SelectedIndex <> .txtPortSpeed.Items.IndexOf(l.ToString) Then
                            .txtPortSpeed.SelectedIndex = .txtPortSpeed.Items.IndexOf(l.ToString)
                            If Not Me._SerialViewerUserControl.SerialPort Is Nothing Then
                                If .SerialPort.IsOpen Then
                                    .SetCheckboxState(.BtnConnectDisconnect, False)
                                End If
                            End If
                        Else
                            If Me.SketchEditor.SerialUploadPortName = sLocalPort AndAlso .BtnConnectDisconnect.Checked = True Then Exit Sub
                        End If
                        ' Still connected on the upload port with the checkbox set, so the method
                        ' stops without restarting the session.
                        If Me.SketchEditor.SerialUploadPortName = sLocalPort AndAlso .BtnConnectDisconnect.Checked = True Then Exit Sub
                        .ReStartDebugSession(oProject)

                        ' After the restart, an unchecked button is checked to connect; an already
                        ' connected port instead discards input buffered before the restart.
                        If Not .BtnConnectDisconnect.Checked Then
                            .SetCheckboxState(.BtnConnectDisconnect, True)
                        Else
                            If Not Me._SerialViewerUserControl.SerialPort Is Nothing AndAlso Not Me._SerialViewerUserControl.IsDisposed Then
                                Me._SerialViewerUserControl.SerialPort.DiscardInBuffer()
                            End If
                        End If
                    End With
                End If
            End If
        Else
            ' No viewer exists for this port yet, so one is opened at the stored speed, defaulting
            ' to "115200".
            If sLocalDebugSpeed = "" Then sLocalDebugSpeed = "115200"
            Me.ShowSerialToolWindow(sLocalPort, sLocalDebugSpeed)
        End If
    End Sub

    Private Sub RemoveSketchProjectsFromVSBuilds()
        ' Get each solution context object from active configuration
        Dim oProject As EnvDTE.Project
        ' Turns off ShouldBuild for each sketch project in the active solution configuration. Each
        ' IsSketchProject call here also updates its caches and the status bar.
        For Each oCntxt As SolutionContext In Me.AppObject.Solution.SolutionBuild.ActiveConfiguration.SolutionContexts
            ' Get the project object using its unique name
            oProject = Me.AppObject.Solution.Projects.Item(oCntxt.ProjectName)
            If Me.IsSketchProject(oProject) Then
                ' Found the arduino sketch project; set it to not build
                oCntxt.ShouldBuild = False
            End If
        Next
    End Sub


End Class
