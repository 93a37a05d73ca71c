' Detects Arduino sketches (.pde or .ino files) inside the Visual Studio add-in, drives the
' sketch-specific menus, and runs compile, upload and debug start. When a sketch file is opened on
' its own, DocumentEvents_DocumentOpened offers to open a project and records the document and
' sketch in _DocToAutoClose and _SketchToAutoOpen. IsSketchProject is the shared test, with a
' cache held in _lastSketchProject and _lastSketchProjectChecked that _events_ProjectAdded clears.
' CompileAndUpload uploads either through an open serial viewer, through the IDE's
' device-programming command or through SketchEditor.Upload, then may hand the uploaded settings
' to OpenOrReStartDebuggerAfterUpload.
#Region " Imports "

Imports System
Imports System.IO
Imports System.Collections
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Environment
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80
Imports processing.app
Imports processing.app.debug
Imports VMDebugData
Imports Visual.Micro.ProgramConfiguration

#End Region

Partial Public Class AddInApp : Implements IdeMessageConsumer, Windows.Forms.IWin32Window

#Region " Members "

#End Region

#Region " Prooerties "
#End Region

#Region " ToolWindow Code "
#End Region

#Region " Util "

#Region " Interesting Code Snippets"

    ''' <summary>
    ''' Writes the message and then the full exception text to whichever output pane is active at
    ''' call time, in that order, with no separator added between them.
    ''' </summary>
    Public Sub TraceException(ByVal sMsg As String, ByVal ex As Exception)
        CType(AppObject.ToolWindows.OutputWindow.ActivePane, EnvDTE.OutputWindowPane).OutputString(sMsg)
        CType(AppObject.ToolWindows.OutputWindow.ActivePane, EnvDTE.OutputWindowPane).OutputString(ex.ToString)
    End Sub

    ''' <summary>
    ''' Any failure reading the property, such as an unknown name or a Nothing value, yields an
    ''' empty string, so callers cannot tell a missing property from an empty one.
    ''' </summary>
    Private Function GetPropertyString(ByVal oProperties As EnvDTE.Properties, ByVal sName As String) As String
        Try
            Return oProperties.Item(sName).Value.ToString()
        Catch e As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns Nothing when the property is missing.
    ''' </summary>
    Private Function FindPropertyByName(ByVal oProperties As EnvDTE.Properties, ByVal sName As String) As EnvDTE.Property
        ' Properties.Item throws for an unknown name; that exception is swallowed here and turned
        ' into the Nothing result.
        Try
            Return oProperties.Item(sName)
        Catch e As Exception
        End Try
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Clears both sketch-detection caches so the next IsSketchProject call examines projects
    ''' afresh instead of matching a cached name.
    ''' </summary>
    Private Sub _events_ProjectAdded(ByVal Project As EnvDTE.Project)
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
    End Sub

    Private Sub DocumentEvents_DocumentOpened(ByVal Document As EnvDTE.Document)
        ' SilentFileOpen is a one-shot flag: the first document opened after it is set is skipped
        ' and the flag is reset.
        If VMConfigIsNotValid Then Return
        If SilentFileOpen Then
            SilentFileOpen = False
            Return
        End If

        traceMessage("OnDocumenetOpened: " & Document.FullName)

        Dim sSketchName As String = Document.FullName
        ' The sketch already queued for auto-open is ignored, so it does not prompt a second time
        ' when it opens.
        If _SketchToAutoOpen = sSketchName Then
            Return
        End If
        If Not (AppSettings.AutoOpen Or AppSettings.AutoCreate) Then Return

        ' The extension match is case-insensitive, so "Blink.INO" also qualifies.
        If sSketchName.ToLower.EndsWith(".pde") Or _
            sSketchName.ToLower.EndsWith(".ino") Then

            Dim bValidState As Boolean = False

            Try
                ' The state is accepted only when the solution is unsaved and its first project is
                ' unsaved with exactly one item, as when a loose file was opened. If any of these
                ' lookups throws, for example because there is no project, the handler quietly
                ' returns.
                bValidState = (AppObject.Solution.FullName = "") AndAlso (AppObject.Solution.Projects.Item(1).FullName = "") AndAlso (AppObject.Solution.Projects.Item(1).ProjectItems.Count = 1)
            Catch e As Exception
                Return
            End Try
            If Not bValidState Then Return

            Dim oFileInfo As IO.FileInfo = New IO.FileInfo(Document.FullName)

            Dim sBaseName As String = oFileInfo.DirectoryName & "\" & oFileInfo.Directory.Name
            Dim sPde As String = sBaseName & ".pde"
            Dim sIno As String = sBaseName & ".ino"
            If (oFileInfo.FullName.ToLower <> sPde.ToLower) And (oFileInfo.FullName.ToLower <> sIno.ToLower) Then
                oFileInfo = Nothing
                Dim ofiIno As IO.FileInfo = New IO.FileInfo(sIno)
                Dim ofiPde As IO.FileInfo = New IO.FileInfo(sPde)
                If ofiPde.Exists Then oFileInfo = ofiPde
                If ofiIno.Exists Then oFileInfo = ofiIno
                If oFileInfo Is Nothing Then Return
            End If
            ' Reached also when the opened file was already the main file, so a main file that no
            ' longer exists on disk ends the handler.
            If Not oFileInfo.Exists Then Return

            sSketchName = oFileInfo.FullName
            ' Declining leaves both auto-open fields untouched.
            If MsgBox("Would you like to open a project for sketch '" & oFileInfo.Directory.Name & "'?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return

            ' Records the opened document to close and the main sketch to open, which is the only
            ' output of this handler.
            _DocToAutoClose = Document
            _SketchToAutoOpen = sSketchName
        End If
    End Sub


    ''' <summary>
    ''' No active document means not a sketch. A document inside a project uses the project test. A
    ''' loose file counts as a sketch if its name contains ".pde" or ".ino" anywhere, because
    ''' IndexOf is used rather than EndsWith.
    ''' </summary>
    Private Sub Activated_UIConfigureForSketch()
        If (AppObject.ActiveDocument Is Nothing) Then
            UIConfigureForSketch(False)
        ElseIf (AppObject.ActiveDocument.ProjectItem IsNot Nothing) Then
            UIConfigureForSketch(IsSketchProject(AppObject.ActiveDocument.ProjectItem.ContainingProject()))
        Else
            If (AppObject.ActiveDocument.Name.ToLower.IndexOf(".pde") <> -1) Or (AppObject.ActiveDocument.Name.ToLower.IndexOf(".ino") <> -1) Then
                UIConfigureForSketch(True)
            Else
                UIConfigureForSketch(False)
            End If
        End If
    End Sub

    Public Sub UIConfigureForSketch(ByVal isSketch As Boolean)
        ' Does nothing during shutdown or before the add-in UI has been built.
        If IsShuttingDown Then Return

        If Not _UIIsSet Then Return

        If sketchProjectUIEnabled <> isSketch Then
            sketchProjectUIEnabled = isSketch
        End If

        ' The argument only updates sketchProjectUIEnabled. The menu state below is recomputed
        ' from the project of the Solution Explorer selection, so it can differ from the
        ' active-document result passed in.
        isSketch = False

        Dim oProject As EnvDTE.Project = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem())
        If Not oProject Is Nothing Then
            isSketch = IsSketchProject(oProject)
        End If
        ' The shutdown flag is checked again after the Solution Explorer lookups and before any
        ' command bar is touched.
        If IsShuttingDown Then Return

        Dim commandBarElement As Microsoft.VisualStudio.CommandBars.CommandBarPopup = Nothing
        commandBarElement = GetMenuBarProjectAddLibsMenu
        ' Each popup may be Nothing; when it is present, Visible and Enabled both follow the
        ' selection's sketch status.
        If Not commandBarElement Is Nothing Then
            commandBarElement.Visible = isSketch
            commandBarElement.Enabled = isSketch
        End If


        commandBarElement = Nothing
        commandBarElement = GetMenuBarProjectNewItemMenu
        If Not commandBarElement Is Nothing Then
            commandBarElement.Visible = isSketch
            commandBarElement.Enabled = isSketch
        End If


    End Sub

    ''' <summary>
    ''' With bTemporary set, the named add-in commands and both toolbars are kept and only the
    ''' created controls, plus commands if the setting allows, are removed.
    ''' </summary>
    Public Sub UICleanUp(Optional ByVal bTemporary As Boolean = False)
        If Not _UIIsSet Then Return

        _SerialPortsList = ""

        Try
            ' Each control is deleted inside its own Try, so one failure does not stop the rest.
            ' The Finally block replaces the table even when the enumeration itself fails.
            For Each oEntry As DictionaryEntry In ControlsCreated
                Try
                    Dim o As CommandBarControl = oEntry.Value
                    o.Delete(False)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        Finally
            ControlsCreated = New Hashtable
        End Try

        ' Entries in CommandsCreated are deleted only when the OnShutdownDeleteCommands setting is
        ' on; the table is then always replaced.
        If AppSettings.OnShutdownDeleteCommands Then
            Try
                For Each oEntry As DictionaryEntry In CommandsCreated
                    Try
                        Dim oComm As Command = CType(oEntry.Value, Command)
                        oComm.Delete()
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            Finally
                CommandsCreated = New Hashtable
            End Try
        End If

        If Not bTemporary Then
            Try
                ' Iterates from the end of the 1-based Commands collection because each deletion
                ' shifts later indexes. A command is deleted when its name starts with
                ' ApplicationRootClass (IndexOf returns 0).
                For nIndex As Integer = Commands.Count To 1 Step -1
                    Dim oCOmm As Command = Commands.Item(nIndex)
                    If oCOmm.Name().IndexOf(ApplicationRootClass) = 0 Then
                        Dim hold As Exception = Nothing
                        Try
                            oCOmm.Delete()
                        Catch ex As Exception
                            hold = ex
                        End Try
                    End If
                Next
            Catch ex As Exception
                Try
                Catch e As Exception

                End Try
            End Try
        End If


        Try
            If Not bTemporary Then
                Try
                    ' Each toolbar is deleted and its field set to Nothing separately, so a
                    ' failure on one does not keep the other.
                    If Not (TorveZaToolBarBoards Is Nothing) Then
                        TorveZaToolBarBoards.Delete()
                        TorveZaToolBarBoards = Nothing
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Not (TorveZaToolBarPorts Is Nothing) Then
                        TorveZaToolBarPorts.Delete()
                        TorveZaToolBarPorts = Nothing
                    End If
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
        End Try

        ' Cleared last, so that UIConfigureForSketch and UICleanUp both return immediately until
        ' the UI is set up again.
        _UIIsSet = False

    End Sub

#End Region

#Region " Enable Menu bar Commands "

    ''' <summary>
    ''' Applies the project test to ActiveProject.
    ''' </summary>
    Public Function IsSketchProject() As Boolean
        Return IsSketchProject(ActiveProject)
    End Function


    ''' <summary>
    ''' Keeps a two-entry cache compared by project Name: _lastSketchProject is the last project
    ''' found to be a sketch, and _lastSketchProjectChecked is the last project examined. A positive
    ''' hit also restores the saved status bar text if the bar has been cleared. An exception
    ''' reading a cached project's Name drops that cache entry.
    ''' </summary>
    Public Function IsSketchProject(ByVal oProject As EnvDTE.Project) As Boolean
        Try
            If oProject Is Nothing Then
                IsSketchProject = False
                Return False
            End If

            If Not _lastSketchProject Is Nothing Then
                Try
                    If _lastSketchProject.Name = oProject.Name Then
                        If _applicationObject.StatusBar.Text = "" And _lastStatusBarMessage <> "" Then SetStatusbarMessage(_lastStatusBarMessage, False)

                        Return True
                    End If
                Catch ex As Exception
                    _lastSketchProject = Nothing
                    _lastSketchProjectChecked = Nothing
                End Try
            End If

            ' A negative cache hit returns False without rechecking. The positive cache is
            ' consulted first, so a project cached as a sketch still returns True.
            If Not (_lastSketchProjectChecked Is Nothing) Then
                Try
                    If _lastSketchProjectChecked.Name = oProject.Name Then Return False
                Catch ex As Exception
                    _lastSketchProjectChecked = Nothing
                End Try
            End If
            ' Recorded before the checks below, so a repeat call for the same non-sketch project
            ' returns quickly.
            _lastSketchProjectChecked = oProject

            ' The project file path must contain ProjectFileExt anywhere in it.
            If oProject.FullName.IndexOf(ProjectFileExt) = -1 Then
                Return False
            End If

            Dim bProjectFound As Boolean = False
            Try
                ' The project needs an item named after itself, trying ".pde" first and then
                ' ".ino"; Item throws when the item is missing, and that is caught.
                If Not oProject.ProjectItems.Item(oProject.Name & ".pde") Is Nothing Then bProjectFound = True
            Catch ex As Exception
            End Try
            If Not bProjectFound Then
                Try
                    If Not oProject.ProjectItems.Item(oProject.Name & ".ino") Is Nothing Then bProjectFound = True
                Catch ex As Exception
                End Try
            End If

            If bProjectFound Then
                _lastSketchProject = oProject
                Try
                    ' Takes the project's board and port when they are set. This builds a message
                    ' such as "Sketch 'Blink' on board 'Uno' using COM3", with the programmer name
                    ' replacing the port when programmer upload is on. A failure here still
                    ' returns True.
                    Dim oBoard As Board = Me.SelectedBoard(oProject)
                    If oBoard IsNot Nothing Then
                        DefaultBoard = Me.SelectedBoard(oProject)
                    End If
                    _lastStatusBarMessage = "Sketch '" & oProject.Name & "' on board '" & DefaultBoard.BoardDesc & "'"
                    Dim sPort As String = GetProjectPort(oProject)
                    If sPort <> "" Then
                        SelectedPort = sPort
                    End If
                    If AppSettings.ProgrammerUploadUsing And SelectedProgrammerName <> "" Then
                        _lastStatusBarMessage &= " using " & SelectedProgrammerName
                    ElseIf (SelectedPort <> "" And Not AppSettings.ProgrammerUploadUsing) Then
                        _lastStatusBarMessage &= " using " & SelectedPort
                    End If
                    SetStatusbarMessage(_lastStatusBarMessage, False)
                Catch ex As Exception

                End Try
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region " document monitoring JIT recompile "

    Private Sub _DocEvents_DocumentSaved(ByVal Document As EnvDTE.Document)
        If VMConfigIsNotValid Then Return
        If Document.FullName.ToLower.EndsWith(".pde") Or Document.FullName.ToLower.EndsWith(".ino") Then
            ' Saving any sketch file sets the flag for an IntelliSense refresh; other files leave
            ' it unchanged.
            ProjectIntelliRefreshRequired = True
        End If
    End Sub

    Private Sub ActivateExistingSerial(ByVal sPortName As String)
    End Sub

#End Region

#Region " Enable Menu bar Commands "

    Private Sub CompileAndUpload(ByVal oProject As EnvDTE.Project, Optional ByVal IsDebugStartCommand As Boolean = False, Optional ByVal IsUploadLast As Boolean = False)

        If oProject Is Nothing Then Return
        ' Upload runs only after Compile succeeds. The upload port and programmer settings are
        ' copied to SketchEditor first, because both upload paths read them from there.
        If Compile(oProject, IsDebugStartCommand) Then


            SketchEditor.SerialUploadPortName = GetProjectPort(oProject)
            SketchEditor.ProgrammerName = SelectedProgrammerName
            SketchEditor.ProgrammerUploadUsing = AppSettings.ProgrammerUploadUsing

            ' The compile settings are saved as the "Upload" type and then reloaded, so
            ' psUploadSettings reflects this build.
            Dim psBuild As New ProgramSettings(SketchEditor.SketchFullName, "Compile")
            psBuild.SaveAsType("Upload")

            Dim psUploadSettings As New ProgramSettings(SketchEditor.SketchFullName, "Upload")

            Try
                ' For a serial upload, an open viewer already connected to the upload port
                ' performs the upload itself through SuspendAndUpload, with the settings stored in
                ' PSUploaded, and this method returns. A viewer on that port whose serial port is
                ' closed is marked JustUploaded, and the method goes on to the upload below.
                If SketchEditor.SerialUploadPortName <> "" And Not SketchEditor.ProgrammerUploadUsing Then
                    Dim portIndex As Integer = SerialViewerIndexOfPort(SketchEditor.SerialUploadPortName)
                    If portIndex > -1 Then
                        _SerialViewerUserControl = SerialViewerUserControls.Item(portIndex)
                        _SerialViewerToolWindow = _SerialViewerToolWindows(portIndex)
                        If Not _SerialViewerUserControl Is Nothing AndAlso Not _SerialViewerUserControl.IsDisposed Then
                            If _SerialViewerUserControl.PortName = SketchEditor.SerialUploadPortName Then
                                If Not _SerialViewerUserControl.SerialPort Is Nothing Then
                                    If _SerialViewerUserControl.SerialPort.IsOpen Then
                                        PSUploaded = psUploadSettings
                                        _SerialViewerUserControl.SuspendAndUpload(SketchEditor)
                                        Return
                                    Else
                                        _SerialViewerUserControl.JustUploaded = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' upload binary

                Try
                    Dim bDidDoAtmelUpload As Boolean = False
                    ' With the "atmel_studio_device_programming" programmer the IDE command is run
                    ' instead. If that command throws, SketchEditor.Upload is used.
                    If SketchEditor.ProgrammerUploadUsing AndAlso SketchEditor.ProgrammerName = "atmel_studio_device_programming" Then
                        Try
                            AppObject.ExecuteCommand("Tools.DeviceProgramming")
                            bDidDoAtmelUpload = True
                        Catch ex As Exception
                        End Try
                    End If
                    If Not bDidDoAtmelUpload Then
                        bDidDoAtmelUpload = SketchEditor.Upload(AppSettings.CompilerVerbose)
                    End If

                    ' The flag now means that either upload path succeeded. DebugEnabled "1"
                    ' restarts the serial debugger only for a debug start. Otherwise a board with
                    ' a debug.tool and a compile with IsDebugStart "1" launches the debugger for
                    ' the last build.
                    If bDidDoAtmelUpload Then
                        If psUploadSettings.GetDebugProperty("DebugEnabled") = "1" Then
                            If IsDebugStartCommand Then
                                OpenOrReStartDebuggerAfterUpload(oProject, psUploadSettings)
                            End If
                        ElseIf DebugToolEnabled Then
                            If psUploadSettings.GetBoardProperty("debug.tool") <> "" And psUploadSettings.GetCompileProperty("IsDebugStart") = "1" Then
                                LaunchDebuggerForLastBuild(psUploadSettings)
                            End If
                        End If
                    End If
                    ' Upload exceptions are reported to the user below.
                    Return
                Catch ex As Exception
                    ' Upload exceptions are reported in a message box; any failure outside this
                    ' inner block is swallowed.
                    MsgBox("Upload failed: " & ex.Message, MsgBoxStyle.Exclamation)
                End Try

            Catch ex As System.Exception
            Finally
            End Try
        End If
    End Sub

    Friend Sub OpenOrReStartDebuggerAfterUpload(ByVal oProject As EnvDTE.Project, ByVal psUploaded As ProgramSettings)
        If Not DebugToolEnabled Then Return
        Dim sPortName As String = ""
        Dim sPortSpeed As String = ""
        ' The port comes from the LocalPort setting and otherwise from the upload port. The speed
        ' comes from LocalPortSpeed and otherwise from RemotePortSpeedWrittenToDebugSource.
        sPortName = psUploaded.GetDebugProperty("LocalPort")
        sPortSpeed = psUploaded.GetDebugProperty("LocalPortSpeed")
        If sPortName = "" Then sPortName = SketchEditor.SerialUploadPortName
        If sPortSpeed = "" Then
            Dim sTemp As String = psUploaded.GetDebugProperty("RemotePortSpeedWrittenToDebugSource")
            If sTemp <> "" Then
                sPortSpeed = sTemp
            End If
        End If

        Dim nIndex As Integer = SerialViewerIndexOfPort(sPortName)
        ' An existing viewer for the port becomes the current viewer and tool window; with no
        ' viewer, the final branch opens a new serial window.
        If nIndex > -1 Then
            _SerialViewerUserControl = SerialViewerUserControls.Item(nIndex)
            _SerialViewerToolWindow = CType(_SerialViewerToolWindows(nIndex), EnvDTE80.Window2)
        End If
        If nIndex > -1 Then
            If Not _SerialViewerUserControl Is Nothing Then
                If Not _SerialViewerUserControl.IsDisposed Then
                    _SerialViewerToolWindow.Visible = True
                    _SerialViewerUserControl.IsCloseing = False

                    Dim nportspeed As Integer = 0
                    Integer.TryParse(sPortSpeed, nportspeed)
                    ' TryParse leaves 0 for an empty or non-numeric speed, so "" or "abc" becomes
                    ' 115200.
                    If nportspeed = 0 Then nportspeed = 115200
                    _SerialViewerUserControl.CanSavePortSpeed = False
                    ' The speed is added to the list when it is absent, so the IndexOf lookups
                    ' below always find it.
                    If _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nportspeed.ToString) = -1 Then
                        _SerialViewerUserControl.txtPortSpeed.Items.Add(nportspeed.ToString)
                    End If
                    ' Changing the selected speed while the port is open unchecks the connect
                    ' button, and the reconnect below then applies the new speed.
                    If _SerialViewerUserControl.txtPortSpeed.SelectedIndex <> _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nportspeed.ToString) Then
                        _SerialViewerUserControl.txtPortSpeed.SelectedIndex = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nportspeed.ToString)
                        If Not _SerialViewerUserControl.SerialPort Is Nothing Then
                            If _SerialViewerUserControl.SerialPort.IsOpen Then
                                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                            End If
                        End If
                    Else
                        If SketchEditor.SerialUploadPortName = sPortName Then
                            If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                                Return
                            End If
                        End If
                    End If
                    ' A viewer on the upload port that is still connected is left as is, and the
                    ' method returns without restarting the debug session.
                    If SketchEditor.SerialUploadPortName = sPortName Then
                        If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                            Return
                        End If
                    End If

                    ' After the restart, an unchecked connect button is checked. Otherwise only
                    ' buffered input is discarded; that branch runs only when the viewer's port
                    ' differs from the upload port.
                    _SerialViewerUserControl.ReStartDebugSession(oProject)
                    If Not _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                        _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
                    Else
                        If Not _SerialViewerUserControl.SerialPort Is Nothing Then
                            If Not _SerialViewerUserControl.IsDisposed Then
                                _SerialViewerUserControl.SerialPort.DiscardInBuffer()
                            End If
                        End If
                    End If

                    Return
                End If
            End If
        Else
            ' With no viewer for the port, a new serial tool window is opened, defaulting to
            ' 115200 when no speed is known.
            If sPortSpeed = "" Then sPortSpeed = "115200"
            ShowSerialToolWindow(sPortName, sPortSpeed)
        End If
    End Sub

    ''' <summary>
    ''' RemoveSketchProjectsFromVSBuilds
    ''' </summary>
    Private Sub RemoveSketchProjectsFromVSBuilds()
        ' Each project context in the active solution configuration is looked up by name, and
        ' sketch projects are excluded from the Visual Studio build. The IsSketchProject cache
        ' applies to these lookups.
        For Each nextconfig As Object In AppObject.Solution.SolutionBuild.ActiveConfiguration.SolutionContexts
            Dim ctx As SolutionContext = CType(nextconfig, SolutionContext)


            Dim proj As Project = AppObject.Solution.Projects.Item(ctx.ProjectName)
            If IsSketchProject(proj) Then
                ctx.ShouldBuild = False
            End If
        Next
    End Sub

#End Region

#End Region

End Class
