' Routes build, upload, compile and disassembly output from the sketch tooling into IDE output
' window panes and the task list, and activates or clears those panes. Status text is held in a
' startup list until startup completes. It is then flushed through a buffered consumer that is
' created on first use. Messages that carry a RunnerException become task items tied to a file and
' line. Most entry points re-invoke themselves on the UI thread through ctlInvokable before
' touching a pane, and swallow exceptions so an output failure does not stop a build. Helpers also
' prepare a compile, delete a previous build folder, read editor font settings and launch a
' board's configured debug tools.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Collections.Generic
Imports EnvDTE80
Imports EnvDTE

Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' The order of the steps matters. Shutdown drops the message, startup defers it, pending
    ''' messages are flushed, and then the current message goes either to the status bar or to the
    ''' pane.
    ''' </summary>
    Public Sub statusMessage(ByVal s As String, ByVal highlight As Boolean, ByVal progressState As Boolean, ByVal progressLabel As String, ByVal progressAmount As Short, ByVal progressTotal As Short) Implements TorneZaAPI.debug.IdeMessageConsumer.statusMessage
        If IsShuttingDown Then Return
        ' Before startup completes only the text is kept: the highlight and progress arguments are
        ' discarded, and the text waits in StartupPreMessages.
        If Not StartupIsComplete Then StartupPreMessages.Add(s) : Return

        ' Created lazily after startup, when the compiler pane is available; all later pane text
        ' goes through this single buffer.
        If bufferedLogger Is Nothing Then bufferedLogger = New BufferedMessageConsumer(CompilerOutputWindowPane)
        ' Held messages are written before the current one, each with a newline appended, and the
        ' list is then replaced with an empty one so they are flushed only once.
        If StartupPreMessages.Count > 0 Then
            For Each p As String In StartupPreMessages
                bufferedLogger.compilerMessage(p & Environment.NewLine)
            Next
            StartupPreMessages = New List(Of String)()
        End If
        QueueBuiltinToolsStartupPromptOnce()

        Try
            ' A progressAmount of -1 or less means there is no progress update. A value of 0 or
            ' more (for example 3 of 10) goes only to the status bar, and s is not written. If
            ' that call throws, execution falls through and s is written to the pane.
            If progressAmount > -1 Then Helper.VSPackage.SetStatusInProgress(progressState, progressLabel, progressAmount, progressTotal) : Return
        Catch ex As Exception : End Try
        Try
            ' Whitespace-only text is skipped while the pane is still empty, so output does not
            ' start with blank lines; once text exists, blank lines pass through.
            If CompilerOutputWindowPane.TextDocument.EndPoint.AtStartOfDocument AndAlso s.Trim = "" Then Return
        Catch ex As Exception
        End Try
        ' VB strings have no escapes, so this collapses each literal doubled backslash, turning
        ' "C:\\sketch\\a.ino" into "C:\sketch\a.ino".
        Try : bufferedLogger.compilerMessage(s.Replace("\\", "\"))
        Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' Writes s as a high-priority task item carrying the file and line from re, with re.Message as
    ''' its description. If verbose detail exists, it is added as a second item that uses s as its
    ''' description.
    ''' </summary>
    Public Sub runnerExceptionMessage(ByVal s As String, ByVal re As TorneZaAPI.debug.RunnerException)
        If s.Trim = "" Then Return
        ' Re-runs itself on the control's thread with the same arguments and returns, so the pane
        ' calls below run only on the UI thread.
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf runnerExceptionMessage), New Object() {s, re}) : Return

        Try
            CompilerOutputWindowPane.OutputTaskItemString(s.Trim & Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
            If re.MessageVerboseDetail <> "" Then CompilerOutputWindowPane.OutputTaskItemString(re.MessageVerboseDetail.Trim(), vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, s, True)
            ' Pushes the items just written into the task list.
            CompilerOutputWindowPane.ForceItemsToTaskList()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Plain upload text follows the same path as status text, and any failure is swallowed.
    ''' </summary>
    Public Sub uploaderMessage(ByVal s As String) Implements TorneZaAPI.debug.IdeMessageConsumer.uploaderMessage
        Try : statusMessage(s) : Catch ex As Exception : End Try
    End Sub

    Public Sub uploaderExceptionMessage(ByVal s As String, ByVal re As TorneZaAPI.debug.RunnerException) Implements TorneZaAPI.debug.IdeMessageConsumer.uploaderExceptionMessage
        ' Marshals to the UI thread, then reuses runnerExceptionMessage, so its blank-message
        ' check still applies.
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf uploaderExceptionMessage), New Object() {s, re}) : Return
        runnerExceptionMessage(s, re)
    End Sub

    Public Sub builderMessage(ByVal s As String) Implements TorneZaAPI.debug.IdeMessageConsumer.builderMessage
        Try : statusMessage(s) : Catch ex As Exception : End Try
    End Sub

    Public Sub builderFolderMessage(ByVal s As String, ByVal pn As String) Implements TorneZaAPI.debug.IdeMessageConsumer.builderFolderMessage
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFolderMessage), New Object() {s, pn}) : Return
        pn = (New System.Uri(pn)).AbsoluteUri.ToString()
        builderMessage("Build Folder: """ & pn & """")
    End Sub

    Public Sub builderFileMessage(ByVal s As String, ByVal fn As String) Implements TorneZaAPI.debug.IdeMessageConsumer.builderFileMessage
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFileMessage), New Object() {s, fn}) : Return
        ' Uses the "Misc" category and passes 100 as the line, not a line taken from the message.
        CompilerOutputWindowPane.OutputTaskItemString(s & Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "Misc", vsTaskIcon.vsTaskIconCompile, fn, 100, s, True)
        CompilerOutputWindowPane.ForceItemsToTaskList()
    End Sub

    Public Sub builderFileExceptionMessage(ByVal s As String, ByVal re As TorneZaAPI.debug.RunnerException) Implements TorneZaAPI.debug.IdeMessageConsumer.builderFileExceptionMessage
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf builderFileExceptionMessage), New Object() {s, re}) : Return
        CompilerOutputWindowPane.OutputTaskItemString(s & Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
        CompilerOutputWindowPane.ForceItemsToTaskList()
    End Sub

    Public Overloads Sub disassemblyViewResult(ByVal s As String) Implements TorneZaAPI.debug.IdeMessageConsumer.disassemblyViewResult
        ' Forwards with an empty path; the two-argument version does not use the path.
        disassemblyViewResult(s, "")
    End Sub

    Public Overloads Sub disassemblyViewResult(ByVal s As String, ByVal fileOrpath As String) Implements TorneZaAPI.debug.IdeMessageConsumer.disassemblyViewResult
        ' Empty output leaves the current disassembly pane untouched.
        If s.Trim() = "" Then Return
        Try
            UIYield()
            DisassemblyWindowPaneReset()
            DisassemblyOutputWindowPane.OutputString(s.Trim())
            DisassemblyOutputWindowPane.TextDocument.Selection.GotoLine(1, False)
            ' The setting chooses whether the disassembly pane or the compiler pane is brought to
            ' the front.
            If AppSettings.DisassembledViewAutoActivate Then DisassemblyWindowPaneActivate() Else CompilerWindowPaneActivate()
            UIYield()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub compilerMessage(ByVal s As String) Implements TorneZaAPI.debug.IdeMessageConsumer.compilerMessage
        statusMessage(s)
    End Sub

    ''' <summary>
    ''' The file path is dropped; only the text reaches the pane.
    ''' </summary>
    Public Overloads Sub compilerFileMessage(ByVal s As String, ByVal filePath As String) Implements TorneZaAPI.debug.IdeMessageConsumer.compilerFileMessage
        statusMessage(s)
    End Sub

    Public Overloads Sub compilerFileMessage(ByVal s As String) Implements TorneZaAPI.debug.IdeMessageConsumer.compilerFileMessage
    End Sub

    Public Sub compilerFileExceptionMessage(ByVal s As String, ByVal re As TorneZaAPI.debug.RunnerException) Implements TorneZaAPI.debug.IdeMessageConsumer.compilerFileExceptionMessage
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf compilerFileExceptionMessage), New Object() {s, re}) : Return
        Try

            ' Builds a "file:line: " prefix. For FileName "a.ino", CodeLine 12 and message
            ' "expected ';'", it gives "a.ino:12: ". A name that already holds a colon, such as
            ' "C:\a.ino", gets no line number. A message with a colon at index 6 or earlier, such
            ' as "12:5: ...", is assumed to carry its own position. With no file name, the prefix
            ' is three spaces.
            Dim file_line_tolerant = ""
            If re.FileName <> "" Then
                file_line_tolerant = re.FileName
                If re.CodeLine > -1 AndAlso (file_line_tolerant.IndexOf(":") = -1 And (re.Message.IndexOf(":") = -1 Or re.Message.IndexOf(":") > 6)) Then
                    file_line_tolerant &= ":" & re.CodeLine.ToString()
                End If
                file_line_tolerant &= ": "
            Else
                file_line_tolerant &= "   "
            End If

            ' The check is case-insensitive. A match on MessageType "error", "error:" or
            ' "undefined reference " in the message gives a high-priority item with a squiggle
            ' icon; anything else is medium priority with a comment icon. Both kinds keep the file
            ' and line for navigation.
            If re.MessageType.ToLower().IndexOf("error") > -1 Or re.Message.ToLower().IndexOf("error:") > -1 Or re.Message.ToLower().IndexOf("undefined reference ") > -1 Then
                CompilerOutputWindowPane.OutputTaskItemString(file_line_tolerant & re.Message & Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconSquiggle, re.FileFullName, re.CodeLine, re.Message, True)
            Else
                CompilerOutputWindowPane.OutputTaskItemString(file_line_tolerant & re.Message & Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "BuildCompile", vsTaskIcon.vsTaskIconComment, re.FileFullName, re.CodeLine, re.Message, True)
            End If
            CompilerOutputWindowPane.ForceItemsToTaskList()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub DisassemblyWindowPaneActivate()
        Try
            ' The Output tool window is activated first so that the pane switch is visible.
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DisassemblyOutputWindowPane.Activate()
        Catch ex As Exception
        End Try
    End Sub

    Public Function CompilerWindowPaneIsAvailable() As Boolean
        Return If(CompilerOutputWindowPane Is Nothing, False, True)
    End Function

    ''' <summary>
    ''' Switches to the compiler pane only when the debug trace pane is the active one, so a pane
    ''' the user chose otherwise stays in front.
    ''' </summary>
    Public Sub CompilerWindowPaneActivateIfDebugTraceMsgIsActivated()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneActivateIfDebugTraceMsgIsActivated)) : Return
        Try
            Dim w = CType(CType(App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput), Window2).Object, OutputWindow)
            If w.ActivePane.Name = DebugTraceOutputWindowPane.Name Then CompilerWindowPaneActivate()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CompilerWindowPaneActivate()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneActivate)) : Return

        Try
            'special case when CompilerOutputWindowPane is not defined
            If CompilerOutputWindowPane Is Nothing Then Return

            Try
                App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
                CompilerOutputWindowPane.Activate()
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub


    Private Sub DisassemblyWindowPaneReset()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DisassemblyWindowPaneReset)) : Return
        Try : DisassemblyOutputWindowPane.Clear()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CompilerWindowPaneReset()
        ' Resets are ignored until startup completes, and this check runs before any marshaling.
        ' After the clear, BuildOrUploadCompleted runs.
        If StartupIsComplete = False Then Return

        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneReset)) : Return
        Try
            CompilerOutputWindowPane.Clear()
            BuildOrUploadCompleted()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TraceReset()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf TraceReset)) : Return
        TraceOutputWindowPane.Clear()
    End Sub

    Public Sub DebugTraceWindowPaneActivate()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneActivate)) : Return
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DebugTraceOutputWindowPane.Activate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the trace pane and writes a launch header; the tutorial hint lines are added only
    ''' when MicroTutorialMode is on.
    ''' </summary>
    Public Sub DebugTraceWindowPaneReset()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneReset)) : Return
        Try
            DebugTraceOutputWindowPane.Clear()
            DebugTraceOutputWindowPane.OutputString("Launching Debugger..." & Environment.NewLine)
            If AppSettings.MicroTutorialMode Then
                DebugTraceOutputWindowPane.OutputString("   - Serial debug will start immediately. WiFi (or gdb) debug will start a few seconds or a short time after the remote device connects to the network." & Environment.NewLine)
                DebugTraceOutputWindowPane.OutputString("   - Switch on 'vmicro>debugger>full speed' to prevent debugger message throttling. (read the docs)" & Environment.NewLine)
                DebugTraceOutputWindowPane.OutputString("   - If 'in-break live watch' is disabled, continue an existing paused debug session by sending the character 'c' to the board using the Serial window." & Environment.NewLine)
                DebugTraceOutputWindowPane.OutputString("   - If uploading on WiFi but debug is on Serial then it is possible the cpu will be in debug break when OTA upload is attempting connect. If this is the case then sending char 'c' using the serial/debug terminal will force the mcu to continue (like F5)." & Environment.NewLine)
                DebugTraceOutputWindowPane.OutputString("   - WiFi debug? Wifi debug is not fully supported yet. Use the vMicro>Debugger menu to set an alternative debug port such as Serial (default speed is 115k)" & Environment.NewLine)

                DebugTraceOutputWindowPane.OutputString("   - To view debug messages without trace messages use the 'message windows' option on the monitor window." & Environment.NewLine)
                DebugTraceOutputWindowPane.OutputString("   - Switch off this message and other Tutorial messages using the 'vMicro>General' menu" & Environment.NewLine)
            End If
        Catch ex As Exception

        End Try
    End Sub


    Public Sub DebugTextMsgWindowPaneActivate()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTextMsgWindowPaneActivate)) : Return
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DebugTextMsgOutputWindowPane.Activate()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DebugTextMsgWindowPaneReset()
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTextMsgWindowPaneReset)) : Return
        Try : DebugTextMsgOutputWindowPane.Clear()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the building flag and the runtime cache, and saves all documents so the build sees
    ''' unsaved edits; a failed save is ignored. It then clears and shows the compiler pane.
    ''' IsBuilding is set to True last, after the pane is ready.
    ''' </summary>
    Private Function CompileBegin() As Boolean
        If TorneZaAPI.SketchBase.IsBuilding Then
            TorneZaAPI.SketchBase.IsBuilding = False
        End If
        ClearLastRuntimeProjectCache()

        Try : App.ExecuteCommand("File.SaveAll")
        Catch ex As Exception
        End Try

        If ProjectIntelliRefreshRequired Then
            ProjectIntelliRefreshRequired = False
        End If

        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        TorneZaAPI.SketchBase.IsBuilding = True

    End Function

    Friend Sub ProjectCleanLastBuildTemp(ByVal oProject As Project, Optional silent As Boolean = False)

        Dim verbose = AppSettings.CompilerVerbose
        ' Silent overrides the verbose compiler setting, so nothing is written except the pane
        ' activation.
        If silent Then verbose = False

        CompilerWindowPaneActivate()
        If verbose Then compilerMessage("Build Clean '" & oProject.Name & "'")

        Try
            Dim oSketchEditor = BuilderWrapperCreate(oProject, False)
            Dim sketchfile = GetSketchFullName(oProject)
            ' With no sketch file found, nothing is deleted and nothing is reported.
            If sketchfile = "" Then Return

            Dim sb As TorneZaAPI.SketchBuilder = oSketchEditor.LoadSketch(sketchfile)
            Dim di As DirectoryInfo = New DirectoryInfo(sb.BuildPath)

            If AppSettings.CompilerBuildInProjectBuildFolder Then
                Dim bf = GetVSProjectOutputDirectory(oProject, "IntermediateDirectory")
                bf = bf.TrimEnd("\"c).TrimEnd("/"c)
                If oSketchEditor.getBoardPreferences().get("vm.build_path.use_board_name") <> "false" Then
                    bf &= String.Format("{0}_{1}{2}", Path.DirectorySeparatorChar, Path.DirectorySeparatorChar, oSketchEditor.getBoardPreferences().BoardName)
                End If
                di = New DirectoryInfo(bf)
            End If

            ' The folder is deleted recursively, and only when it has a ".vm_sys" subfolder; a
            ' folder without that marker is left in place.
            If di.Exists AndAlso di.GetDirectories(".vm_sys").Length > 0 Then
                di.Delete(True)
                If verbose Then compilerMessage("Deleted temporary build folder '" & di.FullName & "'")
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Overloads Function Compile(ByVal oProject As Object, ByVal IsDebugStartCommand As Boolean, ByVal IsRebuild As Boolean, Optional ByVal UseGdbIfAvailable As Boolean = False) As Boolean
        Dim b As Boolean
        Try
            ' Any exception from CompileDo is written to the compiler pane. The function then ends
            ' without a Return, so the caller gets False.
            b = CompileDo(oProject, IsDebugStartCommand, IsRebuild, UseGdbIfAvailable)
            Return b
        Catch ex As Exception
            compilerMessage(ex.ToString())
        End Try

    End Function

    Friend Sub ToolWindowTextControlSetStyle(ByVal ctl As System.Windows.Forms.Control)
        Dim userFont As System.Drawing.Font
        ' If reading the editor font or creating it fails, the control keeps its current font.
        Try
            userFont = New System.Drawing.Font(ToolWindowTextFontFamily(), CSng(ToolWindowTextFontSize()))
            ctl.Font = userFont
        Catch ex As Exception
        End Try
    End Sub

    Friend Function ToolWindowTextFontFamily() As String
        Try
            ' Reads the text editor font family from the IDE properties; a failed read returns an
            ' empty string.
            Return CStr(App.Properties("FontsAndColors", "TextEditor").Item("FontFamily").Value)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Friend Function ToolWindowTextFontSize() As Integer
        Try
            ' Reads the text editor font size from the same IDE property set.
            Return CInt(App.Properties("FontsAndColors", "TextEditor").Item("FontSize").Value)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Does nothing without settings or board preferences. For "dbg_external", it only shows the
    ''' tool's start message. Otherwise it runs two optional stages in order, pre_init and then
    ''' start, under keys such as "debug.tools.gdb.pre_init.pattern"; a stage with an empty pattern
    ''' is skipped.
    ''' </summary>
    Friend Sub LaunchDebuggerForLastBuild(ByVal ps As ProgramConfiguration.ProgramSettings)
        If ps Is Nothing Then Return

        Dim BoardPreferences As Utils.MCUPreferencesMap = Utils.MCUPreferencesMap.FromXmlNode(ps.Board)
        If BoardPreferences Is Nothing OrElse BoardPreferences.Count = 0 Then Return

        Dim debug_tool As String = BoardPreferences.get("debug.tool")
        If debug_tool = "dbg_external" Then uploaderMessage(BoardPreferences.getMergeAndToString(debug_tool & ".start_message")) : Return
        Dim templateName As String
        Dim template As String
        Dim l As List(Of String)

        templateName = "debug.tools." & debug_tool & ".pre_init"
        template = BoardPreferences.get(templateName & ".pattern")
        If template <> "" Then
            ' Overwrites the shared path and cmd keys with this stage's values so the pattern's
            ' placeholders resolve to this stage. The start stage overwrites them again.
            BoardPreferences.put("path", BoardPreferences.get(templateName & ".path"))
            BoardPreferences.put("cmd", BoardPreferences.get(templateName & ".cmd"))

            l = New List(Of String)
            l.InsertRange(0, Utils.CompilerStringReplacer.formatAndSplit(template, BoardPreferences, True, False))
            ' A launch failure is reported together with the expanded command line, and the start
            ' stage is still attempted.
            Try : LibShared.ProcessRunner.StartUIProcess(l)
            Catch ex As Exception
                builderMessage("Unable to run debug pre-init " & String.Join(" ", l.ToArray) & vbCrLf & ex.Message)
            End Try
        End If

        templateName = "debug.tools." & debug_tool & ".start"
        template = BoardPreferences.get(templateName & ".pattern")
        If template <> "" Then
            BoardPreferences.put("path", BoardPreferences.get(templateName & ".path"))
            BoardPreferences.put("cmd", BoardPreferences.get(templateName & ".cmd"))

            l = New List(Of String)
            l.InsertRange(0, Utils.CompilerStringReplacer.formatAndSplit(template, BoardPreferences, True, False))
            Try : LibShared.ProcessRunner.StartUIProcess(l)
            Catch ex As Exception
                builderMessage("Unable to run debug start " & String.Join(" ", l.ToArray) & vbCrLf & ex.Message)
            End Try
        End If

    End Sub

    Private ReadOnly Property CanUploadVerbose(ByVal oBoard As TorneZaAPI.Board) As Object
        Get
            ' Returns False when there is no board; otherwise it returns the UploadVerbose
            ' setting.
            Return If(oBoard Is Nothing, False, AppSettings.UploadVerbose)
        End Get
    End Property

End Class
