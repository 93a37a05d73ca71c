' Routes messages from the sketch build and upload engine into Visual Studio Output window panes
' and the task list, and runs the clean, compile, upload and debugger-launch steps for sketch
' projects. Most sinks that touch a pane first check ctlInvokable.InvokeRequired. When called from
' another thread, they re-invoke themselves through a matching delegate, so pane writes run on
' that control's thread. Plain text sinks funnel into statusMessage, exception sinks into
' runnerExceptionMessage, and both write to the compiler pane. Trace text goes to its own pane,
' and only while AddInTrace is set. The upload routines load the sketch into the shared
' SketchEditor when none is loaded, clear and show the compiler pane, then either hand the upload
' to an open serial viewer or upload directly.
Option Explicit On
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80

Partial Public Class AddInApp
    Implements System.Windows.Forms.IWin32Window
    Implements processing.app.debug.IdeMessageConsumer

#Region "performance transitory objects"
#End Region

#Region "windows message consoles"

    ''' <summary>
    ''' Delegate used to re-enter the single-string sinks (traceMessage, statusMessage) on the UI
    ''' thread through Control.Invoke.
    ''' </summary>
    Private Delegate Sub outputMessageConsumer(ByVal s As String)


#Region "trace message"

    ''' <summary>
    ''' The AddInTrace check comes before any thread marshalling, so trace calls cost nothing while
    ''' tracing is off; whitespace-only text is dropped.
    ''' </summary>
    Public Sub traceMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.traceMessage
        If Not AppSettings.AddInTrace Then Return
        If s.Trim() = "" Then Return
        ' Invoke blocks the calling thread until the UI-thread call returns; that nested call sees
        ' InvokeRequired as False and takes the Else branch.
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf traceMessage), New Object() {s})
        Else
            Try
                ' Text is trimmed and given one newline, so each trace message takes exactly one
                ' line; pane errors are swallowed so tracing can never break the caller.
                TraceOutputWindowPane.OutputString(s.Trim & System.Environment.NewLine)
                TraceOutputWindowPane.ForceItemsToTaskList()
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region


#Region "Message"

    ''' <summary>
    ''' Application messages share the compiler pane with build output.
    ''' </summary>
    Public Sub appMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.appMessage
        statusMessage(s)
    End Sub
#End Region

#Region "status message"
    ''' <summary>
    ''' Unlike traceMessage, the text is written untrimmed; only blank input is skipped, and the
    ''' check runs before marshalling.
    ''' </summary>
    Public Sub statusMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.statusMessage
        If s.Trim() = "" Then Return
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf statusMessage), New Object() {s})
        Else
            Try
                CompilerOutputWindowPane.OutputString(s & System.Environment.NewLine)
                CompilerOutputWindowPane.ForceItemsToTaskList()
                ' UIYield runs after every status line, so each message passes through it before
                ' the caller continues.
                UIYield()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes s as a task-list entry tied to re.FileFullName and re.CodeLine, with re.Message as
    ''' the task description, so the entry can navigate to the failing source line.
    ''' </summary>
    Public Sub runnerExceptionMessage(ByVal s As String, ByVal re As processing.app.debug.RunnerException) Implements processing.app.debug.IdeMessageConsumer.runnerExceptionMessage
        If s.Trim() = "" Then Return
        If ctlInvokable.InvokeRequired Then
            ' Uses the two-argument delegate runnerExceptionMessageConsumer declared further down.
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf runnerExceptionMessage), New Object() {s, re})
        Else
            Try
                CompilerOutputWindowPane.OutputTaskItemString(s.Trim & System.Environment.NewLine, _
                                                              vsTaskPriority.vsTaskPriorityHigh, _
                                                              "BuildCompile", _
                                                              vsTaskIcon.vsTaskIconCompile, _
                                                              re.FileFullName, _
                                                              re.CodeLine, _
                                                              re.Message, _
                                                              True)
                ' In VB a Nothing string compares equal to "", so a missing detail is skipped like
                ' an empty one; the detail becomes a second task whose description is the original
                ' s.
                If re.MessageVerboseDetail <> "" Then
                    CompilerOutputWindowPane.OutputTaskItemString(re.MessageVerboseDetail.Trim, _
                                                                  vsTaskPriority.vsTaskPriorityHigh, _
                                                                  "BuildCompile", _
                                                                  vsTaskIcon.vsTaskIconCompile, _
                                                                  re.FileFullName, _
                                                                  re.CodeLine, _
                                                                  s, _
                                                                  True)
                End If
                CompilerOutputWindowPane.ForceItemsToTaskList()
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region
#End Region

#Region "manage upload"

    ''' <summary>
    ''' Upload progress text goes through the same path as status messages.
    ''' </summary>
    Public Sub uploaderMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.uploaderMessage
        statusMessage(s)
    End Sub
    ''' <summary>
    ''' Delegate for sinks taking a message plus a RunnerException, used by every exception sink
    ''' when marshalling.
    ''' </summary>
    Private Delegate Sub runnerExceptionMessageConsumer(ByVal s As String, ByVal re As processing.app.debug.RunnerException)

    ''' <summary>
    ''' Marshals first and then delegates, so the InvokeRequired check inside runnerExceptionMessage
    ''' is already False when it runs.
    ''' </summary>
    Public Sub uploaderExceptionMessage(ByVal s As String, ByVal re As processing.app.debug.RunnerException) Implements processing.app.debug.IdeMessageConsumer.uploaderExceptionMessage
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf uploaderExceptionMessage), New Object() {s, re})
        Else
            runnerExceptionMessage(s, re)
        End If
    End Sub

    ''' <summary>
    ''' Builder text is written the same way as status text.
    ''' </summary>
    Public Sub builderMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.builderMessage
        statusMessage(s)
    End Sub

    ''' <summary>
    ''' The message s is not written; only the folder is shown, as a file URI.
    ''' </summary>
    Public Sub builderFolderMessage(ByVal s As String, ByVal pn As String) Implements processing.app.debug.IdeMessageConsumer.builderFolderMessage
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFolderMessage), New Object() {s, pn})
        Else
            pn = New System.Uri(pn).ToString().Replace(" ", "%20")
            CompilerOutputWindowPane.OutputString("Build folder: " & pn & System.Environment.NewLine)
        End If
    End Sub

    ''' <summary>
    ''' Adds a task item in the Misc category pointing at fn, using s as both the text and the
    ''' description.
    ''' </summary>
    Public Sub builderFileMessage(ByVal s As String, ByVal fn As String) Implements processing.app.debug.IdeMessageConsumer.builderFileMessage
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFileMessage), New Object() {s, fn})
        Else
            ' The line number is fixed at 100 rather than taken from the message.
            CompilerOutputWindowPane.OutputTaskItemString(s & System.Environment.NewLine, _
                                                          vsTaskPriority.vsTaskPriorityHigh, _
                                                          "Misc", _
                                                          vsTaskIcon.vsTaskIconCompile, _
                                                          fn, _
                                                          100, _
                                                          s, _
                                                          True)
            CompilerOutputWindowPane.ForceItemsToTaskList()
        End If
    End Sub

    ''' <summary>
    ''' Writes the same task as the first part of runnerExceptionMessage. There is no blank check,
    ''' trimming, verbose detail or try block, so a pane error or a Nothing re reaches the caller.
    ''' </summary>
    Public Sub builderFileExceptionMessage(ByVal s As String, ByVal re As processing.app.debug.RunnerException) Implements processing.app.debug.IdeMessageConsumer.builderFileExceptionMessage
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf builderFileExceptionMessage), New Object() {s, re})
        Else
            CompilerOutputWindowPane.OutputTaskItemString(s & System.Environment.NewLine, _
                                                          vsTaskPriority.vsTaskPriorityHigh, _
                                                          "BuildCompile", _
                                                          vsTaskIcon.vsTaskIconCompile, _
                                                          re.FileFullName, _
                                                          re.CodeLine, _
                                                          re.Message, _
                                                          True)
            CompilerOutputWindowPane.ForceItemsToTaskList()
        End If
    End Sub
#End Region

#Region "compile message"

    ''' <summary>
    ''' Overload for callers that have no file or path; it forwards an empty string.
    ''' </summary>
    Public Sub disassemblyViewResult(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.disassemblyViewResult
        disassemblyViewResult(s, "")
    End Sub

    ''' <summary>
    ''' Blank output leaves the disassembly pane untouched; otherwise the pane is cleared first so
    ''' each result replaces the previous one.
    ''' </summary>
    Public Sub disassemblyViewResult(ByVal s As String, ByVal fileOrpath As String) Implements processing.app.debug.IdeMessageConsumer.disassemblyViewResult
        If s.Trim() = "" Then Return
        Try
            DisassemblyWindowPaneReset()
            DisassemblyOutputWindowPane.OutputString(s.Trim())
            Dim ed As TextSelection = DisassemblyOutputWindowPane.TextDocument.Selection
            ed.GotoLine(1)
            ' After writing, the compiler pane is the one brought forward, not the disassembly
            ' pane.
            CompilerWindowPaneActivate()
            UIYield()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compiler text reaches the pane through statusMessage.
    ''' </summary>
    Public Sub compilerMessage(ByVal s As String) Implements processing.app.debug.IdeMessageConsumer.compilerMessage
        statusMessage(s)
    End Sub

    ''' <summary>
    ''' Accepts file messages from the interface and writes nothing.
    ''' </summary>
    Public Sub compilerFileMessage(s As String) Implements processing.app.debug.IdeMessageConsumer.fileMessage
    End Sub

    ''' <summary>
    ''' The task text is "FileName:Message", and the description is "Sketch " followed by
    ''' re.MessageType, for example "Sketch error" when MessageType is "error".
    ''' </summary>
    Public Sub compilerFileExceptionMessage(s As String, re As processing.app.debug.RunnerException) Implements processing.app.debug.IdeMessageConsumer.compilerFileExceptionMessage
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf compilerFileExceptionMessage), New Object() {s, re})
        Else
            Try
                CompilerOutputWindowPane.OutputTaskItemString(re.FileName + ":" + re.Message + System.Environment.NewLine, _
                                                              vsTaskPriority.vsTaskPriorityHigh, _
                                                              "BuildCompile", _
                                                              vsTaskIcon.vsTaskIconCompile, _
                                                              re.FileFullName, _
                                                              re.CodeLine, _
                                                              "Sketch " & re.MessageType, _
                                                              True)
            Catch ex As Exception
            End Try
        End If
    End Sub


#End Region

#Region "manage output windows"

    ''' <summary>
    ''' Shows the Output tool window before selecting the pane, since a pane can only be shown
    ''' inside that window; this routine does not marshal to the UI thread.
    ''' </summary>
    Private Sub DisassemblyWindowPaneActivate()
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DisassemblyOutputWindowPane.Activate()
            traceMessage("Activate Disassembly Window Pane")
        Catch ex As Exception
            'dont trace as routine can fail if in design mode
        End Try
    End Sub

    ''' <summary>
    ''' Same Output-window-then-pane order as DisassemblyWindowPaneActivate, but marshalled to the
    ''' UI thread first.
    ''' </summary>
    Private Sub CompilerWindowPaneActivate()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneActivate))
        Else
            Try
                App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
                CompilerOutputWindowPane.Activate()
                traceMessage("Activate Compiler Window Pane")
            Catch ex As Exception
                'dont trace as routine can fail if in design mode
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears only the disassembly pane; other panes keep their text.
    ''' </summary>
    Private Sub DisassemblyWindowPaneReset()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DisassemblyWindowPaneReset))
        Else
            Try
                DisassemblyOutputWindowPane.Clear()
                traceMessage("Reset Disassembly Window Pane")
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called before each compile, clean and upload so the pane shows only the current run.
    ''' </summary>
    Private Sub CompilerWindowPaneReset()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneReset))
        Else
            Try
                CompilerOutputWindowPane.Clear()
                traceMessage("Reset Compiler Window Pane")
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Unlike the other reset routines there is no try block, so an error from Clear reaches the
    ''' caller.
    ''' </summary>
    Private Sub TraceReset()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf TraceReset))
        Else
            TraceOutputWindowPane.Clear()
        End If
    End Sub
#Region "Debug Window Pane"
    ''' <summary>
    ''' Shows the debug trace pane; failures are ignored like the other activators.
    ''' </summary>
    Public Sub DebugTraceWindowPaneActivate()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneActivate))
        Else
            Try
                App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
                DebugTraceOutputWindowPane.Activate()

                traceMessage("Activate Debug Trace Window Pane")
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Clears the debug trace pane and records the reset in the trace pane.
    ''' </summary>
    Public Sub DebugTraceWindowPaneReset()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneReset))
        Else
            Try
                DebugTraceOutputWindowPane.Clear()
                traceMessage("Reset Debug Trace Window Pane")
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shows the text message pane inside the Output window.
    ''' </summary>
    Public Sub DebugTextMsgWindowPaneActivate()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTextMsgWindowPaneActivate))
        Else
            Try
                App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
                DebugTextMsgOutputWindowPane.Activate()
                traceMessage("Activate Text Message Window Pane")
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Clears the text message pane and records the reset in the trace pane.
    ''' </summary>
    Public Sub DebugTextMsgWindowPaneReset()
        If Me.ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTextMsgWindowPaneReset))
        Else
            Try
                DebugTextMsgOutputWindowPane.Clear()
                traceMessage("Reset Text Message Window Pane")
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region
#End Region

#Region "prepare for compilation"

    ''' <summary>
    ''' Saves every open document first, so the build reads the editor's current text rather than
    ''' older files on disk.
    ''' </summary>
    Private Function CompileBegin() As Boolean
        App.Documents.SaveAll()
        Dim b As Boolean
        ' The pending IntelliSense refresh flag is read into a local and cleared, so a request is
        ' consumed by one compile.
        Dim ipRefreshRequired As Boolean = ProjectIntelliRefreshRequired
        ProjectIntelliRefreshRequired = False
        ' Reset comes before activate so the pane is already empty when it is shown.
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()

        Return b
    End Function

#Region "clean compile"

    ''' <summary>
    ''' Deletes the sketch's temporary build folder. If no sketch name resolves, it exits before
    ''' reporting completion; any other error is swallowed and completion is still reported.
    ''' </summary>
    Private Sub ProjectCleanLastBuildTemp(oProject As EnvDTE.Project)
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        compilerMessage("Build Clean '" & oProject.Name & "'")
        Try
            Dim SketchFullName As String = GetSketchFullName(oProject)
            If SketchFullName = "" Then Exit Sub

            ' The board is assigned before LoadSketch, the same order the upload routines use.
            SketchEditor.SelectedBoard = SelectedBoard(oProject)
            Dim s As processing.app.SketchBuilder = SketchEditor.LoadSketch(SketchFullName)

            Dim di As New System.IO.DirectoryInfo(s.BuildPath)
            If di.Exists Then
                ' The folder is removed recursively only when it directly contains a .vm_sys
                ' subfolder, which marks it as a folder this code manages.
                If di.GetDirectories(".vm_sys").Length > 0 Then
                    di.Delete(True)
                    compilerMessage("Deleted temporary build folder '" & di.FullName & "'")
                Else
                    'better not delete a folder not created by us
                End If
            End If
        Catch ex As Exception
        End Try
        compilerMessage("Build Clean Complete")
    End Sub
#End Region

    ''' <summary>
    ''' CompileBegin saves files and resets the pane before CompileDo runs.
    ''' </summary>
    Private Function Compile(ByVal oProject As Project, Optional IsDebugStartCommand As Boolean = False) As Boolean
        CompileBegin()
        Try
            Return CompileDo(oProject, IsDebugStartCommand)
        Catch ex As Exception
            ' The exception text goes to the compiler pane; the function then ends without a
            ' Return and yields False, VB's default Boolean.
            compilerMessage(ex.ToString)
        End Try
    End Function

#Region "load styles"
    ''' <summary>
    ''' Applies the Visual Studio text editor font to a tool window control. If lookup fails, the
    ''' family is "" and the size 0, the Font constructor rejects a size of 0, and the control keeps
    ''' its current font.
    ''' </summary>
    Friend Sub ToolWindowTextControlSetStyle(ByVal ctl As System.Windows.Forms.Control)

        Try
            Dim fnt As New System.Drawing.Font(ToolWindowTextFontFamily(), ToolWindowTextFontSize())
            ctl.Font = fnt
        Catch ex As Exception
        End Try
    End Sub
    Friend Function ToolWindowTextFontFamily() As String
        Try
            ' Reads the FontFamily item from the FontsAndColors/TextEditor property page; any
            ' failure returns "".
            Return CType(App.Properties("FontsAndColors", "TextEditor").Item("FontFamily").Value, String)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Friend Function ToolWindowTextFontSize() As Integer
        Try
            ' The size is read as a String and then converted with CInt; any failure, including a
            ' non-numeric value, returns 0.
            Return CInt(CType(App.Properties("FontsAndColors", "TextEditor").Item("FontSize").Value, String))
        Catch ex As Exception
            Return 0
        End Try
    End Function
#End Region

#End Region

#Region "prepare for upload"

    ''' <summary>
    ''' Runs up to two external commands, a pre-init and a start, described by the board preferences
    ''' of the last build. Nothing runs when ps is Nothing or the preference map is missing or
    ''' empty.
    ''' </summary>
    Friend Sub LaunchDebuggerForLastBuild(ps As ProgramConfiguration.ProgramSettings)
        If ps Is Nothing Then Exit Sub

        Dim dico As Utils.MCUPreferencesMap = Utils.MCUPreferencesMap.FromXmlNode(ps.Board)
        If dico Is Nothing Then Exit Sub
        If dico.Count = 0 Then Exit Sub

        ' Names the tool whose keys are looked up below; for a tool named mytool the start pattern
        ' key is debug.tools.mytool.start.pattern.
        Dim Tool As String = dico.get("debug.tool")

        Dim ToolPreInit As String = "debug.tools." + Tool + ".pre_init"
        Dim ToolPreInitValue As String = dico.get(ToolPreInit + ".pattern")
        ' An empty pattern, which also covers a missing key if get returns "", skips this phase.
        If ToolPreInitValue = "" Then GoTo DoneWithPreInit
        ' path and cmd are overwritten in the shared map so the pattern's placeholders expand to
        ' this phase's values; the start phase later overwrites them again.
        dico.put("path", dico.get(ToolPreInit + ".path"))
        dico.put("cmd", dico.get(ToolPreInit + ".cmd"))
        Dim PreInitCmdLine As New List(Of String)
        ' formatAndSplit expands the pattern against the map and splits it into command-line
        ' arguments for the process runner.
        PreInitCmdLine.InsertRange(0, Utils.CompilerStringReplacer.formatAndSplit(ToolPreInitValue, dico, True))
        Try
            LibShared.ProcessRunner.StartUIProcess(PreInitCmdLine)
        Catch ex As Exception
            ' A launch failure is reported with the full command line, and the start phase is
            ' still attempted.
            builderMessage("Unable to run debug pre-init " & String.Join(" ", PreInitCmdLine.ToArray) & vbCrLf & ex.Message)
        End Try
DoneWithPreInit:

        ' Same steps as the pre-init phase, using the .start keys.
        Dim ToolStart As String = "debug.tools." + Tool + ".start"
        Dim ToolStartValue As String = dico.get(ToolStart + ".pattern")
        If ToolStartValue = "" Then GoTo DoneWithStart
        dico.put("path", dico.get(ToolStart + ".path"))
        dico.put("cmd", dico.get(ToolStart + ".cmd"))
        Dim StartCmdLine As New List(Of String)
        StartCmdLine.InsertRange(0, Utils.CompilerStringReplacer.formatAndSplit(ToolStartValue, dico, True))
        Try
            LibShared.ProcessRunner.StartUIProcess(StartCmdLine)
        Catch ex As Exception
            ' The failure message includes the expanded start command line and the exception text.
            builderMessage("Unable to run debug start " & String.Join(" ", StartCmdLine.ToArray) & vbCrLf & ex.Message)
        End Try
DoneWithStart:

    End Sub

#End Region

#Region "sketchbook upload"

    ''' <summary>
    ''' Uploads the sketch's web files to the board over the project's port; it does nothing when
    ''' the startup or active project is not a sketch.
    ''' </summary>
    Private Sub UploadWwwFiles()
        Dim vmSketchProject As EnvDTE.Project = StartupOrActiveProject
        If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub
        ' A sketch already loaded in SketchEditor is reused; otherwise it is loaded with the
        ' project's board, and a project with no sketch name ends the routine.
        If SketchEditor.SketchFullName = "" Then
            Dim SketchFullName As String = GetSketchFullName(vmSketchProject)
            If SketchFullName = "" Then Exit Sub
            SketchEditor.SelectedBoard = SelectedBoard(vmSketchProject)
            Dim s As processing.app.SketchBuilder = SketchEditor.LoadSketch(SketchFullName)
        End If
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        ' The port is always re-read from the project, even when the sketch was already loaded.
        SketchEditor.SerialUploadPortName = GetProjectPort(vmSketchProject)

        Try
            Dim bSuccess As Boolean = False
            ' A False result and any exception are reported to the build output.
            bSuccess = SketchEditor.UploadWwwFiles(AppSettings.CompilerVerbose)
            If Not bSuccess Then builderMessage("Unable to upload web files")
        Catch ex As Exception
            builderMessage("Unable to upload web files" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads the last build of the startup or active sketch project. It either hands off to a
    ''' serial viewer that has the upload port open, or uploads directly and then may start the
    ''' debugger.
    ''' </summary>
    Private Sub UploadLastBuild()
        Dim vmSketchProject As EnvDTE.Project = StartupOrActiveProject

        If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub
        If SketchEditor.SketchFullName = "" Then
            Dim SketchFullName As String = GetSketchFullName(vmSketchProject)
            If SketchFullName = "" Then Exit Sub
            SketchEditor.SelectedBoard = SelectedBoard(vmSketchProject)
            Dim s As processing.app.SketchBuilder = SketchEditor.LoadSketch(SketchFullName)
        End If
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        ' Port, programmer and programmer upload mode are copied into SketchEditor before the
        ' upload settings are loaded.
        SketchEditor.SerialUploadPortName = GetProjectPort(vmSketchProject)
        SketchEditor.ProgrammerName = SelectedProgrammerName
        SketchEditor.ProgrammerUploadUsing = AppSettings.ProgrammerUploadUsing

        Dim ps As ProgramConfiguration.ProgramSettings
        Try
            ' Loads the settings saved for the last upload; a failure here offers to fall back to
            ' the last compile.
            ps = New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Upload")
        Catch ex As Exception
            If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
            Try
                ps = New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Compile")
                ' The compile settings are saved as Upload and then reloaded, so ps is the stored
                ' Upload copy; if either step fails the user is told and nothing is uploaded.
                ps.SaveAsType("Upload")
                ps = New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Upload")
            Catch ex2 As Exception
                MsgBox("Unable to upload because a previous build could not be located")
                Exit Sub
            End Try
        End Try

        Try
            ' The hand-off needs every condition to hold: a port name, a viewer registered for it,
            ' not disposed, on the same port, with an open SerialPort.
            If Not SketchEditor.SerialUploadPortName = "" Then
                Dim index As Integer = SerialViewerIndexOfPort(SketchEditor.SerialUploadPortName)
                If index > -1 Then
                    ' The matched viewer and its tool window become the current ones in these
                    ' shared fields even when the hand-off does not happen.
                    _SerialViewerUserControl = SerialViewerUserControls(index)
                    _SerialViewerToolWindow = _SerialViewerToolWindows(index)
                    If Not _SerialViewerUserControl Is Nothing Then
                        If Not _SerialViewerUserControl.IsDisposed Then
                            If _SerialViewerUserControl.PortName = SketchEditor.SerialUploadPortName Then
                                If Not _SerialViewerUserControl.SerialPort Is Nothing Then
                                    If _SerialViewerUserControl.SerialPort.IsOpen Then
                                        ' ps is kept in PSUploaded before the viewer takes over;
                                        ' the routine returns at once, so the debugger check below
                                        ' does not run on this path.
                                        PSUploaded = ps
                                        _SerialViewerUserControl.SuspendAndUpload(SketchEditor)
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            Try
                Dim bSuccess As Boolean = False
                bSuccess = SketchEditor.Upload(AppSettings.CompilerVerbose)
                ' AndAlso means the debug property is read only after a successful upload, and the
                ' debugger starts only when that property is exactly "1".
                If bSuccess AndAlso ps.GetDebugProperty("DebugEnabled") = "1" Then
                    OpenOrReStartDebuggerAfterUpload(vmSketchProject, ps)
                End If
            Catch ex As Exception
                ' Upload exceptions are reported to the build output; anything else thrown in this
                ' block is swallowed by the outer handler.
                builderMessage("Upload failed: " & ex.Message)
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the DebuggerAutoEnable setting is on and the configuration name does
    ''' not contain "release" in any letter case, so "Debug" gives True while "Release" or
    ''' "MyRelease2" give False.
    ''' </summary>
    Private Function DebuggerIsAutoEnabled(cfgName As String) As Boolean
        If Not AppSettings.DebuggerAutoEnable Then Return False
        If cfgName.ToLower.IndexOf("release") <> -1 Then Return False
        Return True
    End Function

#End Region

End Class
