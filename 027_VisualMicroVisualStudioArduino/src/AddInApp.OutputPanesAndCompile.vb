' Routes builder, disassembly and debug messages into the IDE's Output window panes and task list,
' and runs the compile, file-system upload and debugger-launch steps for a sketch project. Message
' callbacks can arrive off the UI thread, so most pane methods first check
' ctlInvokable.InvokeRequired and, if needed, re-invoke themselves on that control's thread before
' touching a pane. A compile runs CompileBegin first, which saves documents, clears and shows the
' compiler pane and sets SketchBase.IsBuilding, and then runs CompileDo. Debugger launch reads the
' board preferences stored with the last upload and runs an optional pre-init command before a
' start command. Most IDE calls sit in empty Catch blocks, so a pane or window failure does not
' interrupt the caller.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Imports EnvDTE
Imports EnvDTE80

Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Debugger.Data

Imports Visual.Micro.Utils
Imports Visual.Micro.Debugger
Imports LibShared

Partial Public Class AddInApp
Inherits SketchAddInAppBase

#Region "Console Routing"

''' <summary>
''' Writes a builder error as a high-priority task item tied to re.FileFullName and re.CodeLine, so
''' it shows in both the compiler pane and the task list.
''' </summary>
Public Sub builderFileExceptionMessage(s As String, re As RunnerException) Implements debug.IdeMessageConsumer.builderFileExceptionMessage
    ' On a worker thread, the same call is marshalled with both arguments onto the control's
    ' thread and this call returns, so the pane is only written from that thread.
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf builderFileExceptionMessage), New Object() {s, re})
        Return
    End If
    Me.CompilerOutputWindowPane.OutputTaskItemString(s & System.Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
    ' Pushes the accumulated items to the task list straight away.
    Me.CompilerOutputWindowPane.ForceItemsToTaskList()
End Sub


''' <summary>
''' This overload has no path and forwards an empty one, which the two-argument version does not
''' read.
''' </summary>
Public Sub disassemblyViewResult(s As String) Implements debug.IdeMessageConsumer.disassemblyViewResult
    disassemblyViewResult(s, "")
End Sub

Public Sub disassemblyViewResult(s As String, fileOrpath As String) Implements debug.IdeMessageConsumer.disassemblyViewResult
    ' Whitespace-only output returns early, so the previous listing stays in the pane.
    If s.Trim() = "" Then Return
    Try
        UIYield()
        DisassemblyWindowPaneReset()
        Me.DisassemblyOutputWindowPane.OutputString(s.Trim)
        Me.DisassemblyOutputWindowPane.TextDocument.Selection.GotoLine(1, False)

        ' The setting decides which pane comes forward; when it is off, the compiler pane stays in
        ' front even though the disassembly pane was refreshed.
        If AppSettings.DisassembledViewAutoActivate Then
            DisassemblyWindowPaneActivate()
        Else
            CompilerWindowPaneActivate()
        End If
        UIYield()
    Catch ex As Exception
    End Try
End Sub
Public Sub compilerMessage(s As String) Implements debug.IdeMessageConsumer.compilerMessage
    ' Compiler messages go through the shared status message path rather than straight into a
    ' pane.
    statusMessage(s)
End Sub

Public Sub compilerFileMessage(s As String, filePath As String) Implements debug.IdeMessageConsumer.compilerFileMessage
    ' filePath is not used; only the text is forwarded.
    statusMessage(s)
End Sub

''' <summary>
''' Messages sent through this one-argument overload are dropped.
''' </summary>
Public Sub compilerFileMessage(s As String) Implements debug.IdeMessageConsumer.compilerFileMessage
End Sub

Public Sub compilerFileExceptionMessage(ByVal s As String, re As RunnerException) Implements debug.IdeMessageConsumer.compilerFileExceptionMessage
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf compilerFileExceptionMessage), New Object() {s, re})
        Return
    End If
    Try
        ' Builds a location prefix ahead of the message. For example, FileName 'a.cpp', CodeLine
        ' 12 and Message 'expected ;' give 'a.cpp:12: expected ;'.
        Dim folder As String = ""
        If re.FileName <> "" Then
            folder = re.FileName
            ' The line number is appended only when CodeLine is not below zero, the file name has
            ' no colon, and the message has no colon within its first seven characters (IndexOf is
            ' -1 or above 6). This keeps a location the message already carries from being added
            ' twice.
            If re.CodeLine > -1 AndAlso (folder.IndexOf(":") = -1 And (re.Message.IndexOf(":") = -1 Or re.Message.IndexOf(":") > 6)) Then
                folder = folder & ":" & re.CodeLine.ToString
            End If
            folder &= ": "
        Else
            ' Without a file name, three spaces indent the message instead of a prefix.
            folder &= "   "
        End If
        ' The item counts as an error, case-insensitively, when MessageType contains 'error' or
        ' the message contains 'error:' or 'undefined reference '. Errors get high priority and a
        ' squiggle icon; everything else gets medium priority and a comment icon.
        If (Not re.MessageType.ToLower.IndexOf("error") = -1) Or (Not re.Message.ToLower.IndexOf("error:") = -1) Or re.Message.ToLower.IndexOf("undefined reference ") > -1 Then
            Me.CompilerOutputWindowPane.OutputTaskItemString(folder & re.Message & System.Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconSquiggle, re.FileFullName, re.CodeLine, re.Message, True)
        Else
            Me.CompilerOutputWindowPane.OutputTaskItemString(folder & re.Message & System.Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "BuildCompile", vsTaskIcon.vsTaskIconComment, re.FileFullName, re.CodeLine, re.Message, True)
        End If
    Catch ex As Exception
    End Try
End Sub

Private Sub DisassemblyWindowPaneActivate()
    Try
        ' The Output tool window is activated first so the pane switch is visible.
        App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
        Me.DisassemblyOutputWindowPane.Activate()
    Catch ex As Exception
    End Try
End Sub

Public Function CompilerWindowPaneIsAvailable() As Boolean
    Return Not (CompilerOutputWindowPane Is Nothing)
End Function

Public Sub CompilerWindowPaneActivateIfDebugTraceMsgIsActivated() Implements debug.IdeMessageConsumer.CompilerWindowPaneActivateIfDebugTraceMsgIsActivated
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneActivateIfDebugTraceMsgIsActivated))
        Return
    End If
    Try
        ' Switches to the compiler pane only while the debug trace pane is the one being shown,
        ' leaving any other pane the user picked alone.
        Dim Win As OutputWindow = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Object
        If Win.ActivePane.Name = Me.DebugTraceOutputWindowPane.Name Then
            CompilerWindowPaneActivate()
        End If
    Catch ex As Exception
    End Try
End Sub

Public Sub CompilerWindowPaneActivate()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneActivate))
        Return
    End If
    Try
        ' Before the compiler pane exists there is nothing to activate.
        If Me.CompilerOutputWindowPane Is Nothing Then Return
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            Me.CompilerOutputWindowPane.Activate()
        Catch ex As Exception
        End Try
    Catch ex As Exception
    End Try
End Sub

Private Sub DisassemblyWindowPaneReset()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DisassemblyWindowPaneReset))
        Return
    End If
    Try
        Me.DisassemblyOutputWindowPane.Clear()
    Catch ex As Exception
    End Try
End Sub

Public Sub CompilerWindowPaneReset()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneReset))
        Return
    End If
    Try
        Me.CompilerOutputWindowPane.Clear()
        ' Clearing the pane also calls BuildOrUploadCompleted, so every reset marks the previous
        ' build or upload as finished.
        BuildOrUploadCompleted()
    Catch ex As Exception
    End Try
End Sub

Private Sub TraceReset()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf TraceReset))
        Return
    End If
    ' Unlike the other resets, this one has no Catch, so a failure from Clear reaches the caller.
    Me.TraceOutputWindowPane.Clear()
End Sub

Public Sub DebugTraceWindowPaneActivate()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneActivate))
        Return
    End If
    Try
        App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
        Me.DebugTraceOutputWindowPane.Activate()
    Catch ex As Exception
    End Try
End Sub

Public Sub DebugTraceWindowPaneReset()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneReset))
        Return
    End If
    Try
        Me.DebugTraceOutputWindowPane.Clear()
        ' Every debug session starts the pane with a launch line; the tips below are added only in
        ' tutorial mode.
        Me.DebugTraceOutputWindowPane.OutputString("Launching Debugger..." & System.Environment.NewLine)
        If Me.AppSettings.MicroTutorialMode Then
            Me.DebugTraceOutputWindowPane.OutputString("   - Serial debug will start immediately. WiFi (or gdb) debug will start a few seconds or a short time after the remote device connects to the network." & System.Environment.NewLine)
            Me.DebugTraceOutputWindowPane.OutputString("   - Switch on 'vmicro>debugger>full speed' to prevent debugger message throttling. (read the docs)" & System.Environment.NewLine)
            Me.DebugTraceOutputWindowPane.OutputString("   - If 'in-break live watch' is disabled, continue an existing paused debug session by sending the character 'c' to the board using the Serial window." & System.Environment.NewLine)
            Me.DebugTraceOutputWindowPane.OutputString("   - If uploading on WiFi but debug is on Serial then it is possible the cpu will be in debug break when OTA upload is attempting connect. If this is the case then sending char 'c' using the serial/debug terminal will force the mcu to continue (like F5)." & System.Environment.NewLine)
            Me.DebugTraceOutputWindowPane.OutputString("   - WiFi debug? Wifi debug is not fully supported yet. Use the vMicro>Debugger menu to set an alternative debug port such as Serial (default speed is 115k)" & System.Environment.NewLine)
            Me.DebugTraceOutputWindowPane.OutputString("   - To view debug messages without trace messages use the 'message windows' option on the monitor window." & System.Environment.NewLine)
            Me.DebugTraceOutputWindowPane.OutputString("   - Switch off this message and other Tutorial messages using the 'vMicro>General' menu" & System.Environment.NewLine)
        End If
    Catch ex As Exception
    End Try
End Sub

Public Sub DebugTextMsgWindowPaneActivate()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTextMsgWindowPaneActivate))
        Return
    End If
    Try
        App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
        Me.DebugTextMsgOutputWindowPane.Activate()
    Catch ex As Exception
    End Try
End Sub

Public Sub DebugTextMsgWindowPaneReset()
    If ctlInvokable.InvokeRequired Then
        ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTextMsgWindowPaneReset))
        Return
    End If
    Try
        Me.DebugTextMsgOutputWindowPane.Clear()
    Catch ex As Exception
    End Try
End Sub

#End Region

Private Function CompileBegin() As Boolean
    ' Any leftover building flag is cleared first, and the flag is set true again only after the
    ' pane has been reset and shown.
    If SketchBase.IsBuilding Then SketchBase.IsBuilding = False
    ClearLastRuntimeProjectCache()

    Try
        ' Saves all open documents so the build reads current source; a failed save does not stop
        ' the compile.
        App.Documents.SaveAll()
    Catch ex As Exception
    End Try

    Dim sz = ProjectIntelliRefreshRequired
    ProjectIntelliRefreshRequired = False

    ' Reset runs before activate, so BuildOrUploadCompleted has run and the pane is empty and in
    ' front before the build writes to it.
    Me.CompilerWindowPaneReset()
    Me.CompilerWindowPaneActivate()
    SketchBase.IsBuilding = True
End Function

Friend Sub ProjectCleanLastBuildTemp(oProject As EnvDTE.Project, Optional silent As Boolean = False)
    ' silent overrides the verbose setting and suppresses both progress messages.
    Dim verbose As Boolean = AppSettings.CompilerVerbose
    If silent Then verbose = False
    CompilerWindowPaneActivate()
    If verbose Then compilerMessage("Build Clean '" & oProject.Name & "'")
    Try
        Dim ino As String = GetSketchFullName(oProject)
        ' A project with no resolvable sketch file is left untouched.
        If ino = "" Then Exit Sub
        ' Sets the project's board on SketchEditor before loading the sketch, which returns the
        ' builder whose BuildPath is removed below.
        SketchEditor.SelectedBoard = SelectedBoard(oProject)
        Dim builder As SketchBuilder = SketchEditor.LoadSketch(ino)
        Dim di = New IO.DirectoryInfo(builder.BuildPath)
        If di.Exists Then
            ' The folder is deleted recursively only when it contains a '.vm_sys' subfolder.
            If di.GetDirectories(".vm_sys").Length > 0 Then
                ' assume but confirm vs hasnt done something silly
                di.Delete(True)
                If verbose Then compilerMessage("Deleted temporary build folder '" & di.FullName & "'")
            End If
        End If
    Catch ex As Exception
    End Try
End Sub

Private Function Compile(oProject As Object, IsDebugStartCommand As Boolean, IsRebuild As Boolean, Optional UseGdbIfAvailable As Boolean = False) As Boolean
    QueryUserOptionsIfRequired()
    ' With the debug tool not enabled, a notice goes to the builder output and False is returned
    ' before any document is saved or pane cleared.
    If Not DebugToolEnabled Then
        builderMessage("Please support Brightfield Labs and purchase a license. Thank you.")
        builderMessage("https://www.brightfieldlabs.example/page/shop.aspx")
        Return False
    End If

    CompileBegin()
    Try
        Return CompileDo(oProject, IsDebugStartCommand, IsRebuild, UseGdbIfAvailable)
    Catch ex As Exception
        ' An exception from CompileDo is written out as text, and the function then returns its
        ' default value, False.
        Me.compilerMessage(ex.ToString)
    End Try
End Function

Friend Sub ToolWindowTextControlSetStyle(ctl As Control)
    Try
        ' Uses the IDE text editor's font family and size so the control matches the editor; if
        ' the lookup or the Font constructor throws, the control keeps its current font.
        ctl.Font = New Font(ToolWindowTextFontFamily(), ToolWindowTextFontSize)
    Catch ex As Exception
    End Try
End Sub

Friend Function ToolWindowTextFontFamily() As String
    Try
        ' Reads the FontsAndColors/TextEditor property page of the IDE automation model.
        Return App.Properties("FontsAndColors", "TextEditor").Item("FontFamily").Value
    Catch ex As Exception
        Return ""
    End Try
End Function
Friend Function ToolWindowTextFontSize() As Integer
    Try
        Return App.Properties("FontsAndColors", "TextEditor").Item("FontSize").Value
    Catch ex As Exception
        Return ""
    End Try
End Function

Friend Sub LaunchDebuggerForLastBuild(ps As ProgramSettings)
    ' Nothing is launched when there are no settings or no board preferences.
    If ps Is Nothing Then Return
    Dim props As MCUPreferencesMap = MCUPreferencesMap.FromXmlNode(ps.Board)
    If props Is Nothing OrElse props.Count = 0 Then Return

    ' debug.tool names the tool whose keys are read below.
    Dim debugServer As String = props.get("debug.tool")
    ' For 'dbg_external' only the tool's start message is shown, with its placeholders merged, and
    ' no process is started.
    If debugServer = "dbg_external" Then
        uploaderMessage(props.getMergeAndToString(debugServer & ".start_message"))
        Return
    End If

    Dim part As String
    Dim key As String

    'first launch debugger if requested
    part = "debug.tools." & debugServer & ".pre_init"
    ' Keys follow 'debug.tools.<tool>.pre_init'; for tool 'x' the pattern comes from
    ' 'debug.tools.x.pre_init.pattern'. An empty pattern skips this step.
    key = props.get(part & ".pattern")
    If key <> "" Then
        ' path and cmd are copied into the shared map so the pattern's placeholders resolve to
        ' this step's values; the start step overwrites them later.
        props.put("path", props.get(part & ".path"))
        props.put("cmd", props.get(part & ".cmd"))
        Dim args As New List(Of String)(CompilerStringReplacer.formatAndSplit(key, props, True))
        Try
            ProcessRunner.StartUIProcess(args)
        Catch ex As Exception
            ' A failed launch is reported with the full command line and does not stop the start
            ' step.
            builderMessage("Unable to run debug pre-init " & String.Join(" ", args.ToArray()) & vbNewLine & ex.Message)
        End Try
    End If

    'then launch debugger if requested
    part = "debug.tools." & debugServer & ".start"
    key = props.get(part & ".pattern")
    If key <> "" Then
        props.put("path", props.get(part & ".path"))
        props.put("cmd", props.get(part & ".cmd"))
        Dim args As New List(Of String)(CompilerStringReplacer.formatAndSplit(key, props, True))
        Try
            ProcessRunner.StartUIProcess(args)
        Catch ex As Exception
            builderMessage("Unable to run debug start " & String.Join(" ", args.ToArray()) & vbNewLine & ex.Message)
        End Try
    End If
End Sub

Private ReadOnly Property CanUploadVerbose(oBoard As Board)
    Get
        ' With no board this is False; otherwise it follows the upload verbose setting.
        If oBoard Is Nothing Then
            Return False
        End If
        Return AppSettings.UploadVerbose
    End Get

End Property

Private Sub UploadWwwFiles()
    Dim oProject As EnvDTE.Project = CType(Me.VMProjectToBuild, EnvDTE.Project)

    If Not IsSketchProject(oProject) Then
        Exit Sub
    End If

    ' Discards the cached wrapper so a new one is created for this project.
    BuilderWrapper = Nothing
    Dim activeSketch = BuilderWrapperCreate(oProject)

    CompilerWindowPaneReset()
    CompilerWindowPaneActivate()
    Dim p As Object = Nothing
    Try
        Dim fs = New FSe(activeSketch)
        Try
            Dim portName As String = activeSketch.boardPreferences.get("serial.port")
            ' A port name with no dot is treated as a local serial port. Its serial viewer is
            ' disconnected during the upload so the port is free, and it is reconnected
            ' afterwards.
            If portName.IndexOf(".") = -1 And portName <> "" Then
                Dim index As Integer = SerialViewerAvailableIndex(portName)
                ' In single-instance mode the first viewer is used, whatever its port.
                If AppSettings.ComSingleInstance AndAlso SerialViewerToolWindows.Count > 0 Then
                    index = 0
                End If
                p = SerialViewerUserControls(index)
                ' p is kept only when the viewer was connected, so the end of the method
                ' reconnects only a viewer it disconnected.
                If p.BtnConnectDisconnect.Checked = False Then
                    p = Nothing
                Else
                    p.BtnConnectDisconnect.Checked = False
                End If
            End If
        Catch ex As Exception
        End Try
        fs.cancel = False
        ' Image creation runs on a task while this loop pumps UI messages, so the IDE and the
        ' status bar animation stay responsive.
        Dim uploadTask = New Task(AddressOf fs.CreateAndUploadFileSystemImage)
        AppObject.StatusBar.Animate(True, EnvDTE.vsStatusAnimation.vsStatusAnimationSync)
        uploadTask.Start()
        While Not uploadTask.IsCompleted
            ' A fault inside the task ends this loop without throwing; the Wait below then
            ' rethrows it into the Catch.
            System.Windows.Forms.Application.DoEvents()
        End While
        uploadTask.Wait()
    Catch ex As Exception
        builderMessage("Failed to create micro file system on " & activeSketch.getBoardPreferences().get("name"))
        If AppSettings.UploadVerbose Then builderMessage(ex.ToString)
    Finally
        ' The animation stops whether the upload succeeded or failed.
        AppObject.StatusBar.Animate(False, EnvDTE.vsStatusAnimation.vsStatusAnimationSync)
    End Try
    Try
        If p IsNot Nothing Then
            ' Reconnects the viewer that was disconnected above.
            p.BtnConnectDisconnect.Checked = True
        End If
    Catch ex As Exception
    End Try
End Sub

Private Function SerialDebugAttachToLast(ByVal oProject As EnvDTE.Project) As Boolean
    BuilderWrapper = Nothing
    Dim MCU = BuilderWrapperCreate(oProject)

    Dim ps As ProgramSettings
    Try
        ' These are the settings stored by the last upload; if they cannot be loaded there is
        ' nothing to attach to.
        ps = New ProgramSettings(MCU.SketchFullName, "Upload")
    Catch ex As Exception
        MsgBox("Software Debug Is Enabled: Unable to find information about the last upload. Please upload a debug build to the micro-controller.")
        Return False
    End Try

    ' Attaching goes ahead only when the last upload was a debug build, recorded as IncludesDebug
    ' '1'.
    If ps.GetCompileProperty("IncludesDebug") <> "1" Then
        MsgBox("Software Debug Is Enabled: Debug build information is not available. Please upload a debug version of the program to the micro-controller.")
        Return False
    End If
    ' Project port settings fill any debug ports missing from the stored settings before the
    ' debugger is opened.
    SetCompiledDebugPortOfProject(oProject, ps)
    OpenOrReStartDebuggerAfterUpload(oProject, ps)
    Return True
End Function

Private Sub SetCompiledDebugPortOfProject(oProject As EnvDTE.Project, ps As ProgramSettings)
    Dim remotePortName As String = GetProjectStringProperty("debug.remote.portname", oProject)

    Dim OSPortName As String = GetProjectStringProperty("debug.local.portname", oProject)
    ' Project values fill only blank entries, so values recorded at upload win. For example, a
    ' project local port 'COM3' is stored when LocalPort is empty, but a stored 'COM5' is kept.
    If OSPortName <> "" And ps.GetDebugProperty("LocalPort") = "" Then
        ps.SetDebugProperty("LocalPort", OSPortName)
    End If
    If remotePortName <> "" And ps.GetDebugProperty("RemotePort") = "" Then
        ps.SetDebugProperty("RemotePort", remotePortName)
    End If

    Dim OSPortSpeed As String = GetProjectStringProperty("debug.local.portspeed", oProject)
    If OSPortSpeed <> "" And ps.GetDebugProperty("LocalPortSpeed") = "" Then
        ps.SetDebugProperty("LocalPortSpeed", OSPortSpeed)
    End If
End Sub

End Class
