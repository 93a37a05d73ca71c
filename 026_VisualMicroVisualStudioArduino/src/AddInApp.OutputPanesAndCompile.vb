' Sends the add-in's build, upload, debugger and trace messages to separate Visual Studio Output
' window panes and the Task List. It also drives the clean, compile, debugger-launch and web-file
' upload steps for a sketch project. Most handlers check ctlInvokable.InvokeRequired and, when
' called off its owner thread, re-enter themselves through Invoke so that every pane write runs on
' that thread. The app, uploader, builder and compiler text messages all pass through
' statusMessage. Messages that carry a RunnerException become Task List items tied to that
' exception's file and line. The debug and trace handlers share DoneOneBpTutorialMessage, so the
' tutorial breakpoint text is shown once and removed from later messages.
Imports System.IO
Imports System.Resources
Imports System.Management
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports stdole
Imports LibShared
Imports Outline_Options

Imports processing.app
Imports processing.app.debug
Imports Visual.Micro.ProjectConfiguration
Imports Visual.Micro.Utils
Imports Visual.Micro.ProgramConfiguration

Partial Public Class AddInApp
    Implements IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' The marshalling target for the handlers: its InvokeRequired and Invoke decide whether a
    ''' handler writes now or is re-posted to the thread that created this control. It must be
    ''' assigned before any handler that checks it is called.
    ''' </summary>
    Public ctlInvokable As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Shared sketch loader. The clean and upload steps set SelectedBoard before LoadSketch so that
    ''' the sketch and its BuildPath are resolved for the project's board.
    ''' </summary>
    Friend SketchEditor As processing.app.SketchEditor
    ''' <summary>
    ''' CompileBegin reads this flag and clears it at the start of every compile.
    ''' </summary>
    Friend ProjectIntelliRefreshRequired As Boolean
    ''' <summary>
    ''' Shared by debugTextMsgMessage, both debugTraceMessage overloads and traceMessage. The first
    ''' message from any of them that contains the tutorial block sets the flag and keeps the text.
    ''' In every later match the block is removed.
    ''' </summary>
    Private DoneOneBpTutorialMessage As Boolean


#Region " AddIn IDE User Outputs "

#Region " IdeMessageConsumer "

    ''' <summary>
    ''' Writes a debugger text message to the text-message pane as a Task List item linked to
    ''' fileName and linenum. It has no InvokeRequired check, so it runs on the caller's thread. Any
    ''' exception is swallowed and the message is lost.
    ''' </summary>
    Public Sub debugTextMsgMessage(ByVal s As String, fileName As String, linenum As Integer, colindex As Integer) Implements IdeMessageConsumer.debugTextMsgMessage
        If (s.Trim() = "") Then Return
        Try
            ' The match is exact, CRLF line endings included. A message whose tutorial block uses
            ' bare LF line breaks never matches and passes through unchanged every time.
            If (s.Contains("  Press F5 to continue." & vbCrLf & _
                           "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                           "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                           "The red dot is a ‘breakpoint’." & vbCrLf & _
                           "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                           "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                           "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                           "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                           "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf)) Then
                ' Worked case: on the first match the flag is False, so it is set and the text is
                ' kept. On the second match the flag is True, so the block is replaced by "" and
                ' any text around it is kept.
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("  Press F5 to continue." & vbCrLf & _
                                  "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                                  "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                                  "The red dot is a ‘breakpoint’." & vbCrLf & _
                                  "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                                  "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                                  "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                                  "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                                  "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf, "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If
            ' The pane gets the trimmed text plus a newline, while the untrimmed s becomes the
            ' task description. If the message was only the tutorial block, s is now "" and just a
            ' newline is written. Force is False, so the Task List may not show the item until a
            ' later ForceItemsToTaskList call.
            DebugTextMsgOutputWindowPane.OutputTaskItemString(s.Trim() & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityMedium, "Misc", EnvDTE.vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The same tutorial filtering and task-item output as debugTextMsgMessage, but sent to the
    ''' debug trace pane. It also runs on the caller's thread.
    ''' </summary>
    Public Sub debugTraceMessage(s As String, fileName As String, linenum As Integer, colindex As Integer) Implements IdeMessageConsumer.debugTraceMessage
        If (s.Trim() = "") Then Return
        Try
            If (s.Contains("  Press F5 to continue." & vbCrLf & _
                           "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                           "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                           "The red dot is a ‘breakpoint’." & vbCrLf & _
                           "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                           "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                           "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                           "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                           "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf)) Then
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("  Press F5 to continue." & vbCrLf & _
                                  "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                                  "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                                  "The red dot is a ‘breakpoint’." & vbCrLf & _
                                  "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                                  "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                                  "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                                  "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                                  "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf, "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If
            DebugTraceOutputWindowPane.OutputTaskItemString(s.Trim() & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityMedium, "Misc", EnvDTE.vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
        Catch ex As Exception

        End Try
    End Sub

#If Not Global_External = 4 Then
    ''' <summary>
    ''' String-only overload: no file or line is given, so the text goes to the debug trace pane
    ''' with plain OutputString and creates no Task List item.
    ''' </summary>
    Public Sub debugTraceMessage(s As String) Implements IdeMessageConsumer.debugTraceMessage
        If s.Trim() = "" Then Return

        ' Invoke is synchronous: the worker thread waits while the UI thread runs this same
        ' method. The Return stops the worker's own pass so the message is not written twice.
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New outputMessageConsumer(AddressOf Me.debugTraceMessage), s) : Return

        Try
            If (s.Contains("  Press F5 to continue." & vbCrLf & _
                           "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                           "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                           "The red dot is a ‘breakpoint’." & vbCrLf & _
                           "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                           "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                           "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                           "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                           "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf)) Then
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("  Press F5 to continue." & vbCrLf & _
                                  "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                                  "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                                  "The red dot is a ‘breakpoint’." & vbCrLf & _
                                  "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                                  "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                                  "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                                  "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                                  "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf, "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If
            DebugTraceOutputWindowPane.OutputString(s.Trim() & Environment.NewLine)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks AddInTrace first, so while tracing is off a message costs no thread marshalling and
    ''' no string matching.
    ''' </summary>
    Public Sub traceMessage(s As String) Implements IdeMessageConsumer.traceMessage
        If Not AppSettings.AddInTrace Then Return
        If s.Trim() = "" Then Return

        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New outputMessageConsumer(AddressOf Me.traceMessage), s) : Return

        Try
            If (s.Contains("  Press F5 to continue." & vbCrLf & _
                           "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                           "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                           "The red dot is a ‘breakpoint’." & vbCrLf & _
                           "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                           "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                           "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                           "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                           "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf)) Then
                If DoneOneBpTutorialMessage Then
                    s = s.Replace("  Press F5 to continue." & vbCrLf & _
                                  "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & _
                                  "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & _
                                  "The red dot is a ‘breakpoint’." & vbCrLf & _
                                  "This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf & _
                                  "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & _
                                  "Read more about the Visual Micro debugger at http://www.mcu-debugger.example/page/Debugging-for-Arduino.aspx" & vbCrLf & _
                                  "Take some time to learn about debugging, it’s worth it!" & vbCrLf & _
                                  "To switch the demo breakpoint and other tips off, deselect Tools>Visual Micro>Tutorial Mode." & vbCrLf, "")
                Else
                    DoneOneBpTutorialMessage = True
                End If
            End If
            ' Pushes each trace line to the Task List as well as to the pane.
            TraceOutputWindowPane.OutputString(s.Trim() & Environment.NewLine)
            ' Switch this on to send the debug trace info out to the task window. Nice for debugging!
            TraceOutputWindowPane.ForceItemsToTaskList()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' App messages are treated exactly like status messages.
    ''' </summary>
    Public Sub appMessage(s As String) Implements IdeMessageConsumer.appMessage
        statusMessage(s)
    End Sub


    ''' <summary>
    ''' Central sink for plain build, upload and compile text. A message that is empty or only
    ''' whitespace is dropped, but non-empty text is written untrimmed. The Task List is forced
    ''' after every line and UIYield is called before returning.
    ''' </summary>
    Public Sub statusMessage(s As String) Implements IdeMessageConsumer.statusMessage
        If s.Trim() = "" Then Return

        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New outputMessageConsumer(AddressOf Me.statusMessage), s) : Return
        Try
            CompilerOutputWindowPane.OutputString(s & Environment.NewLine)
            CompilerOutputWindowPane.ForceItemsToTaskList()
            UIYield()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Writes a high-priority compile item linked to re.FileFullName and re.CodeLine. re must not
    ''' be Nothing: otherwise the member access throws inside the Try and nothing is written.
    ''' </summary>
    Public Sub runnerExceptionMessage(s As String, re As RunnerException) Implements IdeMessageConsumer.runnerExceptionMessage
        If s.Trim() = "" Then Return

        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf Me.runnerExceptionMessage), s, re) : Return

        Try
            CompilerOutputWindowPane.OutputTaskItemString(s.Trim() & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", EnvDTE.vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
            ' A second item carrying the verbose detail is added only when that detail is
            ' non-empty. It uses s as its description and points to the same file and line.
            If re.MessageVerboseDetail <> "" Then
                CompilerOutputWindowPane.OutputTaskItemString(re.MessageVerboseDetail.Trim(), EnvDTE.vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", EnvDTE.vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, s, True)
            End If
            CompilerOutputWindowPane.ForceItemsToTaskList()
        Catch ex As Exception

        End Try
    End Sub
#End If

    ''' <summary>
    ''' Uploader text messages go straight to statusMessage.
    ''' </summary>
    Public Sub uploaderMessage(s As String) Implements IdeMessageConsumer.uploaderMessage
        statusMessage(s)
    End Sub

#If Not Global_External = 4 Then
    ''' <summary>
    ''' Marshals first and then delegates, so when runnerExceptionMessage runs it needs no invoke.
    ''' The empty-message check happens there.
    ''' </summary>
    Public Sub uploaderExceptionMessage(s As String, re As RunnerException) Implements IdeMessageConsumer.uploaderExceptionMessage
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf Me.uploaderExceptionMessage), s, re) : Return
        runnerExceptionMessage(s, re)
    End Sub
#End If

    ''' <summary>
    ''' Builder text messages go straight to statusMessage.
    ''' </summary>
    Public Sub builderMessage(s As String) Implements IdeMessageConsumer.builderMessage
        statusMessage(s)
    End Sub


    Public Sub builderFolderMessage(s As String, pn As String)
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf Me.builderFolderMessage), s, pn) : Return

        pn = New Uri(pn).ToString.Replace(" ", "%20")
        CompilerOutputWindowPane.OutputString("Build folder: " & pn & Environment.NewLine)
    End Sub


    ''' <summary>
    ''' Adds a high-priority item linked to fn with a fixed line value of 100 rather than one
    ''' supplied by the caller. It then forces the Task List. There is no Try, so pane errors reach
    ''' the caller.
    ''' </summary>
    Public Sub builderFileMessage(s As String, fn As String)
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf Me.builderFileMessage), s, fn) : Return

        CompilerOutputWindowPane.OutputTaskItemString(s & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityHigh, "Misc", EnvDTE.vsTaskIcon.vsTaskIconCompile, fn, 100, s, True)
        CompilerOutputWindowPane.ForceItemsToTaskList()
    End Sub

#If Not Global_External = 4 Then
    ''' <summary>
    ''' Like runnerExceptionMessage but simpler: there is no empty-message check, no verbose-detail
    ''' item and no Try. s is written as given, plus a newline.
    ''' </summary>
    Public Sub builderFileExceptionMessage(s As String, re As RunnerException)
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf Me.builderFileExceptionMessage), s, re) : Return

        CompilerOutputWindowPane.OutputTaskItemString(s & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", EnvDTE.vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
        CompilerOutputWindowPane.ForceItemsToTaskList()
    End Sub
#End If
    ''' <summary>
    ''' Delegates to the two-argument overload with an empty path.
    ''' </summary>
    Public Sub disassemblyViewResult(s As String) Implements IdeMessageConsumer.disassemblyViewResult
        disassemblyViewResult(s, "")
    End Sub

#If Not Global_External = 4 Then
    ''' <summary>
    ''' Replaces the disassembly pane's contents with the trimmed listing, so the pane only ever
    ''' holds the latest result. Whitespace-only input returns before the pane is cleared, which
    ''' leaves the previous listing in place.
    ''' </summary>
    Public Sub disassemblyViewResult(s As String, fileOrpath As String) Implements IdeMessageConsumer.disassemblyViewResult


        If s.Trim = "" Then Return
        Try

            ' Clearing must come before the write, or the new listing would be appended to the old
            ' one. The reset helper handles its own thread marshalling.
            DisassemblyWindowPaneReset()
            DisassemblyOutputWindowPane.OutputString(s.Trim)
            Dim ts As EnvDTE.TextSelection = DisassemblyOutputWindowPane.TextDocument.Selection
            ts.GotoLine(1)
            CompilerWindowPaneActivate()

            UIYield()
        Catch ex As Exception

        End Try
    End Sub


    Public Sub compilerMessage(s As String) Implements IdeMessageConsumer.compilerMessage
        statusMessage(s)
    End Sub

    Public Sub compilerFileMessage(s As String) Implements IdeMessageConsumer.compilerFileMessage

    End Sub

    ''' <summary>
    ''' Classifies a compiler diagnostic as an error when MessageType contains "error" or Message
    ''' contains "error:", ignoring case. Errors get high priority and the squiggle icon; anything
    ''' else gets medium priority and the comment icon. Example: MessageType "warning" with Message
    ''' "x.cpp:12: error: expected ';'" counts as an error.
    ''' </summary>
    Public Sub compilerFileExceptionMessage(s As String, re As RunnerException) Implements IdeMessageConsumer.compilerFileExceptionMessage
        If ctlInvokable.InvokeRequired Then ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf Me.compilerFileExceptionMessage), s, re) : Return

        Try
            ' Or does not short-circuit, so both properties are always read. A Nothing value in
            ' either one throws, is swallowed, and no item is written.
            If re.MessageType.ToLower.IndexOf("error") <> -1 Or re.Message.ToLower.IndexOf("error:") <> -1 Then
                CompilerOutputWindowPane.OutputTaskItemString(re.FileName & ":" & re.Message & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", EnvDTE.vsTaskIcon.vsTaskIconSquiggle, re.FileFullName, re.CodeLine, re.Message, True)
            Else
                CompilerOutputWindowPane.OutputTaskItemString(re.FileName & ":" & re.Message & Environment.NewLine, EnvDTE.vsTaskPriority.vsTaskPriorityMedium, "BuildCompile", EnvDTE.vsTaskIcon.vsTaskIconComment, re.FileFullName, re.CodeLine, re.Message, True)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End If

#Region " Reset "
    ''' <summary>
    ''' Activates the Output tool window first so the pane becomes visible, then selects the pane.
    ''' It has no InvokeRequired check, unlike the other activate helpers.
    ''' </summary>
    Private Sub DisassemblyWindowPaneActivate()
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DisassemblyOutputWindowPane.Activate()
            traceMessage("Activate Disassembly Window Pane")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Brings the Output window forward and selects the compiler pane. Compile, clean, upload and
    ''' the disassembly view all call it after resetting so that new output is visible.
    ''' </summary>
    Private Sub CompilerWindowPaneActivate()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.CompilerWindowPaneActivate))
            Return
        End If
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            CompilerOutputWindowPane.Activate()
            traceMessage("Activate Compiler Window Pane")
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Empties the disassembly pane on the UI thread. Failures are swallowed.
    ''' </summary>
    Private Sub DisassemblyWindowPaneReset()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.DisassemblyWindowPaneReset))
            Return
        End If
        Try
            DisassemblyOutputWindowPane.Clear()
            traceMessage("Reset Disassembly Window Pane")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Empties the compiler pane. It is paired with CompilerWindowPaneActivate before each clean,
    ''' compile or upload so that the output starts on an empty, visible pane.
    ''' </summary>
    Private Sub CompilerWindowPaneReset()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.CompilerWindowPaneReset))
            Return
        End If
        Try
            CompilerOutputWindowPane.Clear()
            traceMessage("Reset Compiler Window Pane")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Empties the trace pane. There is no Try here, so a failure reaches the caller.
    ''' </summary>
    Private Sub TraceReset()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.TraceReset))
            Return
        End If
        TraceOutputWindowPane.Clear()
    End Sub

    ''' <summary>
    ''' Shows the Output window and selects the debug trace pane, marshalling to the UI thread if
    ''' needed.
    ''' </summary>
    Public Sub DebugTraceWindowPaneActivate()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.DebugTraceWindowPaneActivate))
            Return
        End If
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DebugTraceOutputWindowPane.Activate()
            traceMessage("Activate Debug Trace Window Pane")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the debug trace pane on the UI thread and logs the reset through traceMessage.
    ''' </summary>
    Public Sub DebugTraceWindowPaneReset()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.DebugTraceWindowPaneReset))
            Return
        End If
        Try
            DebugTraceOutputWindowPane.Clear()
            traceMessage("Reset Debug Trace Window Pane")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the Output window and selects the debugger text-message pane.
    ''' </summary>
    Public Sub DebugTextMsgWindowPaneActivate()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.DebugTextMsgWindowPaneActivate))
            Return
        End If
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DebugTextMsgOutputWindowPane.Activate()
            traceMessage("Activate Text Message Window Pane")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the debugger text-message pane. Its tutorial filter flag is not reset here, so a
    ''' block already shown stays suppressed.
    ''' </summary>
    Public Sub DebugTextMsgWindowPaneReset()
        If (ctlInvokable.InvokeRequired) Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf Me.DebugTextMsgWindowPaneReset))
            Return
        End If
        Try
            DebugTextMsgOutputWindowPane.Clear()
            traceMessage("Reset Text Message Window Pane")
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Prepares every compile. All open documents are saved first, so the build reads files on disk
    ''' that match the editors. Then the compiler pane is cleared and shown.
    ''' </summary>
    Private Function CompileBegin() As Boolean

        App.Documents.SaveAll()

        Dim ret As Boolean
        Dim wasIntelliRefreshRequired = ProjectIntelliRefreshRequired
        ' Consumes any pending refresh request at the start of the compile; its earlier value is
        ' held in a local.
        ProjectIntelliRefreshRequired = False

        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()

        Return ret

    End Function

    ''' <summary>
    ''' Deletes the last build's temporary folder for the project and reports progress to the
    ''' compiler pane. The sketch is loaded with the project's board selected so that BuildPath
    ''' points to that board's build folder.
    ''' </summary>
    Private Sub ProjectCleanLastBuildTemp(oProject As EnvDTE.Project)
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        If AppSettings.CompilerVerbose Then
            compilerMessage("Build Clean '" & oProject.Name & "'")
        End If
        Try
            Dim sketchFullName As String = GetSketchFullName(oProject)
            ' No sketch means nothing to clean. This Return inside the Try also skips the final
            ' completion message.
            If (sketchFullName = "") Then
                Return
            End If

            SketchEditor.SelectedBoard = SelectedBoard(oProject)
            Dim sketch = SketchEditor.LoadSketch(sketchFullName)

            Dim dirInfo As New DirectoryInfo(sketch.BuildPath)
            If dirInfo.Exists Then
                ' The folder is deleted only if it contains a .vm_sys subdirectory. Without one,
                ' the folder at BuildPath is left untouched.
                If dirInfo.GetDirectories(".vm_sys").Length > 0 Then
                    ' A recursive delete: every file and subfolder under the build path is
                    ' removed. Any failure is swallowed, and the completion message is still
                    ' written.
                    dirInfo.Delete(True)
                    If AppSettings.CompilerVerbose Then
                        compilerMessage("Deleted temporary build folder '" & dirInfo.FullName & "'")
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        If AppSettings.CompilerVerbose Then
            compilerMessage("Build Clean Complete")
        Else
            compilerMessage("Build Clean Complete")
        End If
    End Sub


#If Not Global_External = 4 Then
    ''' <summary>
    ''' Runs CompileBegin and then CompileDo. Any exception from the build is written to the
    ''' compiler pane in full, stack trace included, and the result is False.
    ''' </summary>
    Private Function Compile(oProject As EnvDTE.Project, Optional IsDebugStartCommand As Boolean = False) As Boolean
        CompileBegin()
        Dim ret As Boolean
        Try
            ret = CompileDo(oProject, IsDebugStartCommand)
        Catch ex As Exception
            compilerMessage(ex.ToString)
        End Try
        Return ret
    End Function
#End If


    ''' <summary>
    ''' Applies the text editor's font settings from Visual Studio to a WinForms control. If reading
    ''' the settings or creating the font fails, the control keeps its current font.
    ''' </summary>
    Friend Sub ToolWindowTextControlSetStyle(ctl As Control)
        Try
            Dim fnt = New System.Drawing.Font(ToolWindowTextFontFamily(), ToolWindowTextFontSize())
            ctl.Font = fnt
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the editor font family from the Fonts and Colors "TextEditor" property page and
    ''' returns "" if that page or property cannot be read.
    ''' </summary>
    Friend Function ToolWindowTextFontFamily() As String
        Try
            Return App.Properties("FontsAndColors", "TextEditor").Item("FontFamily").Value
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads the editor font size from the same property page. ToolWindowTextControlSetStyle passes
    ''' it as the Font size, which System.Drawing treats as points by default.
    ''' </summary>
    Friend Function ToolWindowTextFontSize() As Integer
        Try
            Return App.Properties("FontsAndColors", "TextEditor").Item("FontSize").Value
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Starts the board's debug tool in up to two phases, pre_init and then start, from the board
    ''' properties in ps. Each phase is skipped when its pattern is empty or Nothing, since VB
    ''' compares Nothing equal to "". The start phase still runs if launching pre_init failed.
    ''' </summary>
    Friend Sub LaunchDebuggerForLastBuild(ps As ProgramSettings)

        If ps Is Nothing Then Return

        Dim environment = MCUPreferencesMap.FromXmlNode(ps.Board)
        If environment Is Nothing Then Return
        If environment.Count = 0 Then Return

        ' Every later key is built from this tool name. Example: tool "gdb" gives
        ' "debug.tools.gdb.pre_init.pattern", then ".path" and ".cmd", and later the same keys
        ' with ".start".
        Dim tool = environment.get("debug.tool")
        Dim key As String = "debug.tools." & tool & ".pre_init"

        Dim pattern = environment.get(key & ".pattern")
        Dim commandList As List(Of String)

        If (pattern <> "") Then
            ' Copies the phase-specific path and cmd into the generic "path" and "cmd" entries
            ' that the pattern's placeholders refer to. They are overwritten for the start phase,
            ' so each phase formats with its own values.
            environment.put("path", environment.get(key & ".path"))
            environment.put("cmd", environment.get(key & ".cmd"))
            commandList = New List(Of String)()
            ' formatAndSplit fills in the pattern from the board properties and splits the result
            ' into the argument list passed to StartUIProcess.
            commandList.InsertRange(0, CompilerStringReplacer.formatAndSplit(pattern, environment, True))
            Try
                ProcessRunner.StartUIProcess(commandList)
            Catch ex As Exception
                ' A launch failure is reported along with the formatted command line joined by
                ' spaces, so the exact command can be checked.
                builderMessage("Unable to run debug pre-init " & String.Join(" ", commandList.ToArray()) & vbCrLf & ex.Message)
            End Try
        End If


        key = "debug.tools." & tool & ".start"
        pattern = environment.get(key & ".pattern")

        If (pattern <> "") Then
            environment.put("path", environment.get(key & ".path"))
            environment.put("cmd", environment.get(key & ".cmd"))
            commandList = New List(Of String)
            commandList.InsertRange(0, CompilerStringReplacer.formatAndSplit(pattern, environment, True))

            Try
                ProcessRunner.StartUIProcess(commandList)
            Catch ex As Exception
                builderMessage("Unable to run debug start " & String.Join(" ", commandList.ToArray()) & vbCrLf & ex.Message)
            End Try
        End If


    End Sub
    ''' <summary>
    ''' Uploads the sketch's web files over the project's serial port. A disabled debug tool first
    ''' shows the licensing dialog; the upload continues only if the tool is enabled after the
    ''' dialog closes.
    ''' </summary>
    Private Sub UploadWwwFiles()

        If Not DebugToolEnabled Then
            AddinDialogs.UnlicensedDebuggerDialog(False)
            If Not DebugToolEnabled Then Return
        End If

        Dim oProject As EnvDTE.Project = StartupOrActiveProject
        If Not IsSketchProject(StartupOrActiveProject) Then
            Return
        End If


        ' A sketch is loaded here only when the editor has none. If one is already loaded, it is
        ' used as is and the project's board is not reapplied.
        If (SketchEditor.SketchFullName = "") Then
            Dim sketchFullName As String = GetSketchFullName(oProject)
            If (sketchFullName = "") Then
                Return
            End If

            SketchEditor.SelectedBoard = SelectedBoard(oProject)
            Dim sketch = SketchEditor.LoadSketch(sketchFullName)
        End If

        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()

        Dim port As String

        ' The project's port is set on the editor before the upload so that the upload uses this
        ' project's serial port.
        port = GetProjectPort(oProject)
        SketchEditor.SerialUploadPortName = port
        Try
            Dim uploadSuccess = False

            ' A False result and any exception are reported to the build output.
            uploadSuccess = SketchEditor.UploadWwwFiles(AppSettings.CompilerVerbose)
            If Not uploadSuccess Then builderMessage("Unable to upload web files")
        Catch ex As Exception
            builderMessage("Unable to upload web files" & vbCrLf & ex.Message)
        End Try

    End Sub

#End Region
#End Region

End Class
