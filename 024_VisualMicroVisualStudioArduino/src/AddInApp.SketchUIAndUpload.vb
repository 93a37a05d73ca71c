' Manages Visual Studio's handling of Arduino sketch projects: spotting sketch projects, editing a
' project's assembly reference search paths, toggling sketch-only menus, tearing down the add-in's
' command bar UI, and compiling then uploading. A project counts as a sketch project when it holds
' a .pde or .ino item named after the project. IsSketchProject caches the last such project and
' its status bar text in _lastSketchProject and _lastStatusBarMessage, and menu, build and upload
' code all rely on it. Upload runs in a fixed order: Compile, copy the "Compile" settings to
' "Upload", then upload through an open serial viewer or SketchEditor, and finally start the
' serial or external debugger if asked.
Imports System.IO
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports processing.app
Imports processing.app.debug
Imports Visual.Micro.ProgramConfiguration

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Any exception from the lookup, such as an unknown property name, is swallowed and the
    ''' function returns Nothing instead.
    ''' </summary>
    Private Function FindPropertyByName(ByVal oProperties As EnvDTE.Properties, ByVal sName As String) As EnvDTE.Property
        Try
            Return oProperties.Item(sName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes only when the value is non-empty, so an already empty property is left alone; a
    ''' project without this property throws, and the exception is ignored.
    ''' </summary>
    Public Sub ClearProjectReferences(ByVal oProject As Project)
        Try
            If (oProject.Properties.Item("AssemblyReferenceSearchPaths").Value <> "") Then
                oProject.Properties.Item("AssemblyReferenceSearchPaths").Value = ""
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The write happens only when the value differs; if the compare or write throws, the
    ''' assignment is tried once more outside any handler, so a second failure reaches the caller.
    ''' </summary>
    Public Sub SetProjectReferences(ByVal oProject As Project, ByVal paths As String)
        Try
            If (oProject.Properties.Item("AssemblyReferenceSearchPaths").Value <> paths) Then
                oProject.Properties.Item("AssemblyReferenceSearchPaths").Value = paths
            End If
        Catch ex As Exception
            oProject.Properties.Item("AssemblyReferenceSearchPaths").Value = paths
        End Try
    End Sub

    ''' <summary>
    ''' Appends one quoted, lower-cased path to the semicolon-separated list unless it already
    ''' appears; e.g. refs "c:\a" plus C:\B becomes "c:\a";"c:\b".
    ''' </summary>
    Public Sub AddProjectReference(ByVal oProject As Project, ByVal pathToAdd As String)

        ' Quoting and lower-casing here make the membership test below a case-insensitive match of
        ' the whole quoted path, not a bare substring.
        pathToAdd = Chr(34) + pathToAdd.ToLower + Chr(34)
        Dim refs As String = oProject.Properties.Item("AssemblyReferenceSearchPaths").Value.ToString
        Dim alreadyThere As Boolean = refs.ToLower.ToLower.IndexOf(pathToAdd) <> -1

        If alreadyThere Then Return

        ' A separator is added only when the list holds more than spaces, so an empty list never
        ' starts with a semicolon.
        If refs.Trim(" "c) <> "" Then
            refs = refs + ";"
        End If
        refs = refs + pathToAdd

        Try
            If (oProject.Properties.Item("AssemblyReferenceSearchPaths").Value <> refs) Then
                oProject.Properties.Item("AssemblyReferenceSearchPaths").Value = refs
            End If
        Catch ex As Exception
            oProject.Properties.Item("AssemblyReferenceSearchPaths").Value = refs
        End Try
    End Sub

    Private Sub _events_ProjectAdded(ByVal Project As EnvDTE.Project)
    End Sub

    ''' <summary>
    ''' When a lone sketch file opens outside any saved solution, asks whether to open its sketch
    ''' project and records the document to close and the sketch to open.
    ''' </summary>
    Private Sub DocumentEvents_DocumentOpened(ByVal Document As EnvDTE.Document)
        If VMConfigIsNotValid Then Return

        ' The flag suppresses exactly one open event and is cleared here, so the next open is
        ' handled normally.
        If SilentFileOpen Then
            SilentFileOpen = False
            Return
        End If
        traceMessage("OnDocumenetOpened: " + Document.FullName)
        Dim fileName As String = Document.FullName
        ' The sketch is already queued, so the user is not asked twice.
        If _SketchToAutoOpen = fileName Then Return
        If Not AppSettings.AutoOpen And Not AppSettings.AutoCreate Then Return

        If Not (fileName.ToLower.EndsWith(".pde") Or fileName.ToLower.EndsWith(".ino")) Then
            ' do nothing
        Else
            Try
                ' Continues only when the solution and its first project have no file and that
                ' project holds one item; any exception, such as there being no project, aborts.
                If Not ((AppObject.Solution).FullName = "") Then Exit Sub
                If Not ((AppObject.Solution).Projects.Item(1).FullName = "") Then Exit Sub
                If ((AppObject.Solution).Projects.Item(1).ProjectItems.Count <> 1) Then Exit Sub

            Catch ex As Exception
                Exit Sub
            End Try

            Dim pdeFileInfo As New System.IO.FileInfo(Document.FullName)
            Dim fullProjectNameBase As String = pdeFileInfo.DirectoryName + "\" + pdeFileInfo.Directory.Name
            Dim pdeFullPathFileName As String = fullProjectNameBase & ".pde"
            Dim inoFullPathFileName As String = fullProjectNameBase & ".ino"

            If Not pdeFileInfo.FullName.ToLower = pdeFullPathFileName.ToLower And Not pdeFileInfo.FullName.ToLower = inoFullPathFileName.ToLower Then
                ' this file is neither a pde or ino of the proceessing subfolder.
                pdeFileInfo = Nothing

                Dim inoFileInfo As New System.IO.FileInfo(inoFullPathFileName)
                Dim ipdeFileInfo As New System.IO.FileInfo(pdeFullPathFileName)

                If ipdeFileInfo.Exists Then pdeFileInfo = ipdeFileInfo
                ' When both candidates exist, the .ino file wins because it is assigned second.
                If inoFileInfo.Exists Then pdeFileInfo = inoFileInfo

                If pdeFileInfo Is Nothing Then Exit Sub

            End If

            If Not pdeFileInfo.Exists Then Exit Sub
            ' The queued sketch is the folder's main file even when another file in that folder
            ' was opened.
            fileName = pdeFileInfo.FullName

            If MsgBox("Would you like to open a project for sketch '" + pdeFileInfo.Directory.Name + "'?", vbYesNo) = vbNo Then Exit Sub
            _DocToAutoClose = Document
            _SketchToAutoOpen = fileName
        End If
    End Sub

    ''' <summary>
    ''' With no active document the sketch UI is turned off; a document in a project follows
    ''' IsSketchProject of that project; a loose document counts when its name contains ".pde" or
    ''' ".ino" anywhere.
    ''' </summary>
    Private Sub Activated_UIConfigureForSketch()
        If AppObject.ActiveDocument Is Nothing Then

            UIConfigureForSketch(False)
        Else
            If AppObject.ActiveDocument.ProjectItem IsNot Nothing Then

                UIConfigureForSketch(IsSketchProject(AppObject.ActiveDocument.ProjectItem.ContainingProject))
            Else

                If AppObject.ActiveDocument.Name.ToLower.IndexOf(".pde") <> -1 Or AppObject.ActiveDocument.Name.ToLower.IndexOf(".ino") <> -1 Then
                    UIConfigureForSketch(True)

                Else
                    UIConfigureForSketch(False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the given flag in sketchProjectUIEnabled, but the two popup menus follow the project
    ''' of the Solution Explorer selection instead.
    ''' </summary>
    Public Sub UIConfigureForSketch(ByVal isSketch As Boolean)
        If IsShuttingDown Then Return
        ' Before the UI has been built there is nothing to show or hide.
        If Not _UIIsSet Then Return

        ' do this check always.
        If sketchProjectUIEnabled <> isSketch Then
            sketchProjectUIEnabled = isSketch
        End If


        ' The parameter is reused here: from this point it means whether the selected Solution
        ' Explorer project is a sketch.
        isSketch = False
        Dim oProj As Project = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem)
        If Not oProj Is Nothing Then
            isSketch = IsSketchProject(oProj)
        End If

        If IsShuttingDown Then Return

        Dim button As Microsoft.VisualStudio.CommandBars.CommandBarPopup = Nothing
        button = GetMenuBarProjectAddLibsMenu
        ' In a single-line If, every statement after the colon is conditional too, so a missing
        ' popup is never touched.
        If button IsNot Nothing Then button.Visible = isSketch : button.Enabled = isSketch

        button = Nothing
        button = GetMenuBarProjectNewItemMenu
        If button IsNot Nothing Then button.Visible = isSketch : button.Enabled = isSketch

    End Sub

    ''' <summary>
    ''' Deletes created controls, and commands when the setting allows it; unless bTemporary, it
    ''' also removes every command whose name starts with ApplicationRootClass and the two toolbars.
    ''' Clearing _UIIsSet makes UIConfigureForSketch and a second cleanup do nothing.
    ''' </summary>
    Public Sub UICleanUp(Optional ByVal bTemporary As Boolean = False)
        If Not _UIIsSet Then Return

        _SerialPortsList = ""

        Try
            For Each entry As DictionaryEntry In ControlsCreated
                Try
                    CType(entry.Value, CommandBarControl).Delete(False)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        Finally
            ' The table is reset in Finally, so controls already handled are not deleted again
            ' even when the loop throws.
            ControlsCreated = New Hashtable()
        End Try

        If AppSettings.OnShutdownDeleteCommands Then
            Try
                For Each entry As DictionaryEntry In CommandsCreated
                    Try
                        CType(entry.Value, Command).Delete()
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            Finally
                CommandsCreated = New Hashtable()
            End Try
        End If


        If Not bTemporary Then
            Try
                Dim ctr As Integer
                ' Walking from Count down to 1 keeps the remaining indexes valid while items are
                ' deleted.
                For ctr = Commands.Count To 1 Step -1
                    Dim obj As Command = Commands.Item(ctr, -1)
                    ' IndexOf equal to 0 means the name begins with the prefix; a match found
                    ' further into the name is not deleted.
                    If obj.Name.IndexOf(ApplicationRootClass) = 0 Then
                        Dim ex2 As Exception = Nothing
                        Try
                            obj.Delete()
                        Catch ex As Exception
                            ex2 = ex
                        End Try

                    End If
                Next

            Catch ex As Exception
                Try
                Catch ex2 As Exception
                End Try
            End Try
        End If


        Try
            If Not bTemporary Then
                Try
                    ' The field is cleared only after Delete succeeds; if Delete throws, the
                    ' reference stays.
                    If Not (TorveZaToolBarBoards Is Nothing) Then TorveZaToolBarBoards.Delete() : TorveZaToolBarBoards = Nothing
                Catch ex As Exception
                End Try

                Try
                    If Not (TorveZaToolBarPorts Is Nothing) Then TorveZaToolBarPorts.Delete() : TorveZaToolBarPorts = Nothing
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
        _UIIsSet = False
    End Sub

    ''' <summary>
    ''' Checks the active project.
    ''' </summary>
    Public Function IsSketchProject() As Boolean
        Return IsSketchProject(ActiveProject)
    End Function

    Public Function IsSketchProject(ByVal oProject As EnvDTE.Project) As Boolean
        Try

            If oProject Is Nothing Then Return False

            ' For the same project with a cached message, it returns True at once and only
            ' restores the status bar text if it was cleared, skipping the board and port lookups.
            If Not _lastSketchProject Is Nothing Then
                If _lastSketchProject.Equals(oProject) And Not _lastStatusBarMessage = "" Then
                    If _applicationObject.StatusBar.Text = "" Then
                        _applicationObject.StatusBar.Text = _lastStatusBarMessage
                    End If
                    Return True
                End If
            End If

            ' Exit Function returns the default False when the project file name lacks
            ' ProjectFileExt.
            If oProject.FullName.IndexOf(ProjectFileExt) = -1 Then Exit Function

            Dim Mine As Boolean = False
            Try
                ' Item throws for a missing name, so each probe is wrapped; e.g. project Blink
                ' matches on an item Blink.pde or Blink.ino.
                If Not (oProject.ProjectItems.Item(oProject.Name & ".pde") Is Nothing) Then Mine = True
            Catch ex As Exception
            End Try
            If Mine = False Then
                Try
                    If Not (oProject.ProjectItems.Item(oProject.Name & ".ino") Is Nothing) Then Mine = True
                Catch ex As Exception
                End Try
            End If

            If Mine Then
                _lastSketchProject = oProject
                Try
                    Dim brd As Board = SelectedBoard(oProject)
                    ' DefaultBoard changes only when the project has a board selected; otherwise
                    ' the message below shows the previous default.
                    If Not brd Is Nothing Then DefaultBoard = SelectedBoard(oProject)
                    _lastStatusBarMessage = oProject.Name & " on board '" & DefaultBoard.BoardDesc & "'"
                    Dim port As String = GetProjectPort(oProject)
                    If port <> "" Then
                        SelectedPort = port
                    End If
                    ' Either the programmer or the port is added, e.g. "Blink on board '...' using
                    ' COM3"; an error in this block still returns True because the project was
                    ' recognized.
                    If AppSettings.ProgrammerUploadUsing And Not SelectedProgrammerName = "" Then
                        _lastStatusBarMessage = _lastStatusBarMessage & " using " & SelectedProgrammerName
                    ElseIf Not SelectedPort = "" And Not AppSettings.ProgrammerUploadUsing Then
                        _lastStatusBarMessage = _lastStatusBarMessage & " using " & SelectedPort
                    End If


                    _applicationObject.StatusBar.Text = _lastStatusBarMessage
                Catch ex As Exception
                End Try
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    Private Sub _DocEvents_DocumentSaved(ByVal Document As EnvDTE.Document)
        If VMConfigIsNotValid Then Return

        ' Only sketch files set the refresh flag; saving other files leaves it unchanged.
        If Document.FullName.ToLower.EndsWith(".pde") Or Document.FullName.ToLower.EndsWith(".ino") Then
            ProjectIntelliRefreshRequired = True
        End If
    End Sub

    Private Sub ActivateExistingSerial(ByVal sPortName As String)
    End Sub

    ''' <summary>
    ''' Nothing is uploaded unless Compile succeeds; the project's port, programmer and upload mode
    ''' are copied into SketchEditor first.
    ''' </summary>
    Private Sub CompileAndUpload(ByVal oProject As EnvDTE.Project, Optional ByVal IsDebugStartCommand As Boolean = False, Optional ByVal IsUploadLast As Boolean = False)

        If oProject Is Nothing Then
            Return
        End If


        If Compile(oProject, IsDebugStartCommand) Then

            SketchEditor.SerialUploadPortName = GetProjectPort(oProject)
            SketchEditor.ProgrammerName = SelectedProgrammerName
            SketchEditor.ProgrammerUploadUsing = AppSettings.ProgrammerUploadUsing
            Dim psCompiled As New ProgramSettings(SketchEditor.SketchFullName, "Compile")
            ' The compile settings are saved as "Upload" before ps is built, so ps reads the
            ' settings just produced by this compile.
            psCompiled.SaveAsType("Upload")
            Dim ps As New ProgramSettings(SketchEditor.SketchFullName, "Upload")

            Try
                If SketchEditor.SerialUploadPortName <> "" Then
                    ' If a serial viewer has the upload port open, it is handed the upload and
                    ' PSUploaded keeps the settings; the method then returns without a direct
                    ' upload or starting a debugger.
                    Dim ndx As Integer = SerialViewerIndexOfPort(SketchEditor.SerialUploadPortName)
                    If ndx > -1 Then
                        _SerialViewerUserControl = SerialViewerUserControls.Item(ndx)
                        _SerialViewerToolWindow = _SerialViewerToolWindows.Item(ndx)

                        If (Not _SerialViewerUserControl Is Nothing) AndAlso (Not _SerialViewerUserControl.IsDisposed) AndAlso _SerialViewerUserControl.PortName = SketchEditor.SerialUploadPortName _
                            AndAlso Not _SerialViewerUserControl.SerialPort Is Nothing AndAlso _SerialViewerUserControl.SerialPort.IsOpen Then

                            PSUploaded = ps
                            _SerialViewerUserControl.SuspendAndUpload(SketchEditor)
                            Return
                        End If
                    End If
                End If

                Try
                    Dim IsUploaded As Boolean = False
                    IsUploaded = SketchEditor.Upload(AppSettings.CompilerVerbose)
                    If IsUploaded Then
                        ' When DebugEnabled is "1", the serial debugger restarts only for a
                        ' debug-start command; otherwise an external tool starts only if the board
                        ' names one and the compile was a debug start.
                        If ps.GetDebugProperty("DebugEnabled") = "1" Then
                            If IsDebugStartCommand Then
                                OpenOrReStartDebuggerAfterUpload(oProject, ps)
                            End If

                        ElseIf DebugToolEnabled AndAlso (ps.GetBoardProperty("debug.tool") <> "" And ps.GetCompileProperty("IsDebugStart") = "1") Then
                            LaunchDebuggerForLastBuild(ps)
                        End If
                    End If
                Catch ex As Exception
                    ' Upload errors are shown to the user, while errors from the viewer branch
                    ' above are ignored.
                    MsgBox("Upload failed: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the debug LocalPort, or the upload port if none is set, reuses that port's serial
    ''' viewer at the debug speed and reconnects it; if no viewer exists, it opens one.
    ''' </summary>
    Friend Sub OpenOrReStartDebuggerAfterUpload(ByVal oProject As EnvDTE.Project, ByVal psUploaded As ProgramSettings)
        If Not DebugToolEnabled Then Return

        Dim localPort As String = ""
        Dim localSpeed As String = ""

        localPort = psUploaded.GetDebugProperty("LocalPort")
        localSpeed = psUploaded.GetDebugProperty("LocalPortSpeed")
        If localPort = "" Then localPort = SketchEditor.SerialUploadPortName

        Dim ndx As Integer = SerialViewerIndexOfPort(localPort)

        If ndx > -1 Then
            _SerialViewerUserControl = SerialViewerUserControls.Item(ndx)
            _SerialViewerToolWindow = _SerialViewerToolWindows.Item(ndx)
        End If

        If ndx > -1 Then
            If Not _SerialViewerUserControl Is Nothing Then
                If Not _SerialViewerUserControl.IsDisposed Then
                    _SerialViewerToolWindow.Visible = True
                    _SerialViewerUserControl.IsCloseing = False
                    Dim newSpeed As Integer = 0
                    ' TryParse leaves 0 when parsing fails, so "abc" or "" becomes 115200, while
                    ' "9600" stays 9600.
                    Integer.TryParse(localSpeed, newSpeed)
                    If newSpeed = 0 Then
                        newSpeed = 115200
                    End If

                    _SerialViewerUserControl.CanSavePortSpeed = False

                    ' The speed is added first so IndexOf below finds a valid index to select.
                    If _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(newSpeed.ToString) = -1 Then
                        _SerialViewerUserControl.txtPortSpeed.Items.Add(newSpeed.ToString)
                    End If
                    ' Changing speed on an open port unchecks the connect button, so the check at
                    ' the next test fails and the viewer reconnects at the new speed.
                    If _SerialViewerUserControl.txtPortSpeed.SelectedIndex <> _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(newSpeed.ToString) Then
                        _SerialViewerUserControl.txtPortSpeed.SelectedIndex = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(newSpeed.ToString)
                        If Not _SerialViewerUserControl.SerialPort Is Nothing Then
                            If _SerialViewerUserControl.SerialPort.IsOpen Then
                                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                            End If
                        End If
                    ElseIf SketchEditor.SerialUploadPortName = localPort Then
                        If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                            Return
                        End If
                    End If
                    ' With the speed unchanged, a viewer already connected to the upload port is
                    ' left alone.
                    If SketchEditor.SerialUploadPortName = localPort Then
                        If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                            Return
                        End If
                    End If

                    _SerialViewerUserControl.ReStartDebugSession(oProject)

                    ' A disconnected viewer is connected after the restart; a connected one drops
                    ' input received before the restart.
                    If Not _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                        _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
                    Else
                        If Not _SerialViewerUserControl.SerialPort Is Nothing AndAlso Not _SerialViewerUserControl.IsDisposed Then
                            _SerialViewerUserControl.SerialPort.DiscardInBuffer()
                        End If
                    End If
                    Return
                End If
            End If
        Else
            ' A new viewer gets 115200 when no debug speed is set.
            If localSpeed = "" Then localSpeed = "115200"
            ShowSerialToolWindow(localPort, localSpeed)
        End If
    End Sub

    ''' <summary>
    ''' Clears ShouldBuild for each sketch project in the active solution configuration, so Visual
    ''' Studio's own build skips them.
    ''' </summary>
    Private Sub RemoveSketchProjectsFromVSBuilds()
        For Each SolutionContext As EnvDTE.SolutionContext In (AppObject.Solution).SolutionBuild.ActiveConfiguration.SolutionContexts
            Dim oProject As EnvDTE.Project = (AppObject.Solution).Projects.Item(SolutionContext.ProjectName)
            If IsSketchProject(oProject) Then
                SolutionContext.ShouldBuild = False
            End If
        Next
    End Sub

End Class
