' Routes messages from the build, upload, compile and debug engine into Visual Studio output
' window panes and the task list by implementing the engine's IdeMessageConsumer interface. Many
' methods first check ctlInvokable.InvokeRequired and, when called from another thread, re-invoke
' themselves through a matching delegate, so pane writes run on the UI thread. Pane writes are
' generally wrapped in Try blocks whose Catch discards the exception, so a failed write does not
' reach the engine. The four debug and trace writers share the DoneOneBpTutorialMessage flag, so
' the breakpoint tutorial block is shown once and then stripped. The remaining helpers activate
' and clear panes, prepare the IDE before a build, delete a sketch's temporary build folder, and
' read the editor font for tool windows.
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80
Imports System
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.IO
Imports System.IO.File
Imports System.Windows
Imports System.Windows.Forms
Imports Atmel.Studio.Services
Imports Atmel.Studio.Services.Interfaces
Imports System.Math
Imports Visual.Micro.McuUtils
Imports Visual.Micro.TorneZaAPI.debug ' for debug breakpoint watches etc

Imports Visual.Micro.ComponentModel

Partial Public Class AddInApp
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

#Region " Message Helpers "
    ''' <summary>
    ''' Writes a debug text message to the text message pane. Blank or whitespace-only input is
    ''' dropped before any thread switch. When called off the UI thread, Invoke blocks until the UI
    ''' thread has run this same method with the same string. On that nested call InvokeRequired is
    ''' False, so the body runs exactly once.
    ''' </summary>
    Public Sub debugTextMsgMessage(ByVal s As String) Implements IdeMessageConsumer.debugTextMsgMessage
        If s.Trim() = "" Then Return
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTextMsgMessage), New Object() {s})
            Return
        End If
        Try
            ' This is an exact, case-sensitive substring match on the whole tutorial block,
            ' including the leading spaces and CRLF pairs. If the sender changes a single
            ' character or uses LF-only line endings, the block no longer matches and is written
            ' every time.
            If s.Contains("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf) Then
                ' DoneOneBpTutorialMessage is shared by all four message writers, so the first
                ' writer that sees the block consumes the one showing. For example, if the block
                ' first arrives in the text message pane, a later copy sent to the trace pane has
                ' it removed. Replace deletes every occurrence in s, and s.Trim() then removes the
                ' blank edges left behind.
                If DoneOneBpTutorialMessage Then
                    ' stop showing demo info to spare newbie headache
                    s = s.Replace("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf, "")
                Else
                    ' show once
                    DoneOneBpTutorialMessage = True
                End If
            End If
            'note we do not activate the window so that users do not mind the window popping up every time they build
            DebugTextMsgOutputWindowPane.OutputString(s.Trim() + Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' This overload does not marshal to the UI thread, so callers must already be on it. It writes
    ''' the text as a task item with medium priority in the "Misc" category, pointing at fileName
    ''' and linenum so the entry can navigate to that location. The untrimmed s becomes the task
    ''' description.
    ''' </summary>
    Public Sub debugTextMsgMessage(ByVal s As String, ByVal fileName As String, ByVal linenum As Integer, ByVal colindex As Integer)
        If s.Trim() = "" Then Return
        Try
            ' The same one-time tutorial filter as the single-argument overload, sharing the same
            ' flag.
            If s.Contains("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf) Then
                If DoneOneBpTutorialMessage Then
                    ' stop showing demo info to spare newbie headache
                    s = s.Replace("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf, "")
                Else
                    ' show once
                    DoneOneBpTutorialMessage = True
                End If
            End If
            'note we do not activate the window so that users do not mind the window popping up every time they build
            DebugTextMsgOutputWindowPane.OutputTaskItemString(s.Trim() + Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' This is the trace-pane counterpart of the file/line overload above and has the same rules:
    ''' no UI-thread marshalling, the blank check first, then a medium-priority "Misc" task item
    ''' aimed at fileName and linenum.
    ''' </summary>
    Public Sub debugTraceMessage(ByVal s As String, ByVal fileName As String, ByVal linenum As Integer, ByVal colindex As Integer)
        If s.Trim() = "" Then Return
        Try
            ' The tutorial block is matched and removed here exactly as in the text message
            ' writers. A block already shown by any of them is therefore stripped from trace
            ' output.
            If s.Contains("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf) Then
                If DoneOneBpTutorialMessage Then
                    ' stop showing demo info to spare newbie headache
                    s = s.Replace("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf, "")
                Else
                    ' show once
                    DoneOneBpTutorialMessage = True
                End If
            End If
            'note we do not activate the window so that users do not mind the window popping up every time they build
            DebugTraceOutputWindowPane.OutputTaskItemString(s.Trim() + Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes plain trace text to the debug trace pane, following the same order as
    ''' debugTextMsgMessage: blank check, then marshal to the UI thread, then the tutorial filter,
    ''' then the trimmed write.
    ''' </summary>
    Public Sub debugTraceMessage(ByVal s As String) Implements IdeMessageConsumer.debugTraceMessage
        If s.Trim() = "" Then Return
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTraceMessage), New Object() {s})
            Return
        End If
        Try
            If s.Contains("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf) Then
                If DoneOneBpTutorialMessage Then
                    ' stop showing demo info to spare newbie headache
                    s = s.Replace("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf, "")
                Else
                    ' show once
                    DoneOneBpTutorialMessage = True
                End If
            End If
            'note we do not activate the window so that users do not mind the window popping up every time they build
            DebugTraceOutputWindowPane.OutputString(s.Trim() + Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes internal diagnostics to the trace pane. It is used by the pane helpers below to log
    ''' their own actions. The AddInTrace check comes first, so when tracing is off nothing is
    ''' marshalled or written.
    ''' </summary>
    Public Sub traceMessage(ByVal s As String)
        If Not AppSettings.AddInTrace Then Return
        If s.Trim() = "" Then Return
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf traceMessage), New Object() {s})
            Return
        End If
        Try
            If s.Contains("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf) Then
                If DoneOneBpTutorialMessage Then
                    ' stop showing demo info to spare newbie headache
                    s = s.Replace("  " & vbCrLf & "    Press F5 to continue." & vbCrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & vbCrLf & "  " & vbCrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’." & vbCrLf & "    This breakpoint is automatically set by Fabrikam Tools to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Fabrikam Tools debugger at http://www.fabrikamtools.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Fabrikam Tools>Tutorial Mode." & vbCrLf, "")
                Else
                    ' show once
                    DoneOneBpTutorialMessage = True
                End If
            End If
            ' Only the trimmed text is written, followed by exactly one newline, so trailing blank
            ' lines from the sender are collapsed.
            TraceOutputWindowPane.OutputString(s.Trim() + Environment.NewLine)
            ' Pushes any task items pending in this pane onto the Visual Studio task list straight
            ' away, rather than leaving that to the pane.
            TraceOutputWindowPane.ForceItemsToTaskList()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Application messages are not given a pane of their own; they go through statusMessage into
    ''' the compiler pane.
    ''' </summary>
    Public Sub appMessage(ByVal s As String) Implements IdeMessageConsumer.appMessage
        statusMessage(s)
    End Sub
    ''' <summary>
    ''' Acts as the common sink for the app, uploader, builder and compiler messages that forward
    ''' here. Unlike the debug writers, it writes s untrimmed, so leading indentation in build
    ''' output is kept, and only whitespace-only input is dropped.
    ''' </summary>
    Public Sub statusMessage(ByVal s As String) Implements IdeMessageConsumer.statusMessage
        If s.Trim() = "" Then Return
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New outputMessageConsumer(AddressOf statusMessage), New Object() {s})
            Return
        End If
        Try
            ' Each call adds exactly one line ending, so a message that already ends in a newline
            ' shows a blank line after it.
            CompilerOutputWindowPane.OutputString(s + Environment.NewLine)
            CompilerOutputWindowPane.ForceItemsToTaskList()
            UIYield()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reports a build or run failure as a high-priority "BuildCompile" task item. The item points
    ''' at re.FileFullName and re.CodeLine and uses re.Message as its task description, while s is
    ''' the text shown in the pane. Blank s is dropped even when re carries a message.
    ''' </summary>
    Public Sub runnerExceptionMessage(ByVal s As String, ByVal re As RunnerException) Implements IdeMessageConsumer.runnerExceptionMessage
        If s.Trim() = "" Then Return
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf runnerExceptionMessage), New Object() {s, re})
            Return
        End If
        Try
            'note we do not activate the window so that users do not mind the window popping up every time they build
            CompilerOutputWindowPane.OutputTaskItemString(s.Trim() + Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
            ' A second task item carrying the verbose detail is added only when there is one. VB
            ' string comparison treats Nothing as equal to "", so a Nothing detail is skipped as
            ' well. This second item swaps the roles of the texts: the detail is shown in the pane
            ' and s becomes its task description.
            If re.MessageVerboseDetail <> "" Then
                CompilerOutputWindowPane.OutputTaskItemString(re.MessageVerboseDetail.Trim(), vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, s, True)
            End If
            ' Flushes both task items to the task list together after they have been written.
            CompilerOutputWindowPane.ForceItemsToTaskList()
        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region " Extension Quirk workaround Helpers (see usage notes) "
    ''' <summary>
    ''' Uploader progress text shares the compiler pane with build output through statusMessage.
    ''' </summary>
    Public Sub uploaderMessage(ByVal s As String) Implements IdeMessageConsumer.uploaderMessage
        statusMessage(s)
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread and then hands off to runnerExceptionMessage. Upload failures
    ''' therefore appear exactly like build failures, including the blank check and the optional
    ''' second verbose-detail item.
    ''' </summary>
    Public Sub uploaderExceptionMessage(ByVal s As String, ByVal re As RunnerException) Implements IdeMessageConsumer.uploaderExceptionMessage
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf uploaderExceptionMessage), New Object() {s, re})
            Return
        Else
            runnerExceptionMessage(s, re)
        End If
    End Sub
    ''' <summary>
    ''' Builder progress text is forwarded to the compiler pane.
    ''' </summary>
    Public Sub builderMessage(ByVal s As String) Implements IdeMessageConsumer.builderMessage
        statusMessage(s)
    End Sub
    Public Sub builderFolderMessage(ByVal s As String, ByVal pn As String) Implements IdeMessageConsumer.builderFolderMessage
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFolderMessage), New Object() {s, pn})
            Return
        End If
        pn = New Uri(pn).ToString().Replace(" ", "%20")
        CompilerOutputWindowPane.OutputString("Build folder: " + pn + Environment.NewLine)
    End Sub
    ''' <summary>
    ''' Writes s as a high-priority "Misc" task item for file fn. The line number passed is always
    ''' 100, whatever the file. Unlike the other writers there is no blank check and no Try, so a
    ''' failure propagates to the caller.
    ''' </summary>
    Public Sub builderFileMessage(ByVal s As String, ByVal fn As String) Implements IdeMessageConsumer.builderFileMessage
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFileMessage), New Object() {s, fn})
            Return
        End If
        CompilerOutputWindowPane.OutputTaskItemString(s + Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "Misc", vsTaskIcon.vsTaskIconCompile, fn, 100, s, True)
        CompilerOutputWindowPane.ForceItemsToTaskList()
    End Sub
    ''' <summary>
    ''' This is a reduced form of runnerExceptionMessage: one high-priority task item built from
    ''' re's file, line and message, with no blank check, no verbose-detail item and no Try.
    ''' </summary>
    Public Sub builderFileExceptionMessage(ByVal s As String, ByVal re As RunnerException) Implements IdeMessageConsumer.builderFileExceptionMessage
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf builderFileExceptionMessage), New Object() {s, re})
            Return
        End If
        CompilerOutputWindowPane.OutputTaskItemString(s + Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
        CompilerOutputWindowPane.ForceItemsToTaskList()
    End Sub

    ''' <summary>
    ''' The path-less form forwards with an empty path.
    ''' </summary>
    Public Sub disassemblyViewResult(ByVal s As String) Implements IdeMessageConsumer.disassemblyViewResult
        disassemblyViewResult(s, "")
    End Sub

    Public Sub disassemblyViewResult(ByVal s As String, ByVal fileOrpath As String) Implements IdeMessageConsumer.disassemblyViewResult
        If s.Trim() = "" Then Return
        Try
            ' The reset marshals itself to the UI thread, but the writes that follow run on the
            ' caller's thread.
            DisassemblyWindowPaneReset()
            DisassemblyOutputWindowPane.OutputString(s.Trim())

            Dim selection As TextSelection = DisassemblyOutputWindowPane.TextDocument.Selection
            ' Without this step the caret would stay at the end of the freshly written text.
            selection.GotoLine(1)
            CompilerWindowPaneActivate()
            UIYield()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Compiler text reaches the compiler pane through statusMessage, as do the app, uploader and
    ''' builder messages.
    ''' </summary>
    Public Sub compilerMessage(ByVal s As String) Implements IdeMessageConsumer.compilerMessage
        statusMessage(s)
    End Sub
    ''' <summary>
    ''' Discards s; file-level compiler messages produce no output.
    ''' </summary>
    Public Sub compilerFileMessage(ByVal s As String) Implements IdeMessageConsumer.compilerFileMessage
    End Sub
    ''' <summary>
    ''' Turns one parsed compiler diagnostic into a task item labelled "file:message". It is classed
    ''' as an error when re.MessageType contains "error" or re.Message contains "error:", both
    ''' checked case-insensitively through ToLower. For example, a MessageType of "warning" with the
    ''' message "12: error: x undeclared" is still treated as an error.
    ''' </summary>
    Public Sub compilerFileExceptionMessage(ByVal s As String, ByVal re As RunnerException) Implements IdeMessageConsumer.compilerFileExceptionMessage
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf compilerFileExceptionMessage), New Object() {s, re})
            Return
        End If
        Try
            ' Errors get high priority and the squiggle icon. Everything else, such as warnings or
            ' notes, gets medium priority and the comment icon. Both kinds use the "BuildCompile"
            ' category and point at re.FileFullName and re.CodeLine.
            If re.MessageType.ToLower.IndexOf("error") <> -1 Or re.Message.ToLower.IndexOf("error:") <> -1 Then
                CompilerOutputWindowPane.OutputTaskItemString(re.FileName + ":" + re.Message + Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconSquiggle, re.FileFullName, re.CodeLine, re.Message, True)
            Else
                CompilerOutputWindowPane.OutputTaskItemString(re.FileName + ":" + re.Message + Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "BuildCompile", vsTaskIcon.vsTaskIconComment, re.FileFullName, re.CodeLine, re.Message, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Command Helpers "
    ''' <summary>
    ''' Shows the Output tool window first and then selects the disassembly pane inside it. This
    ''' method does not marshal to the UI thread.
    ''' </summary>
    Private Sub DisassemblyWindowPaneActivate()
        Try
            ' Activating the pane by itself only selects it within the Output window; this first
            ' call brings the Output window forward.
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DisassemblyOutputWindowPane.Activate()

            traceMessage("Activate Disassembly Window Pane")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same two-step activation for the compiler pane, marshalled to the UI thread through the
    ''' parameterless delegate.
    ''' </summary>
    Private Sub CompilerWindowPaneActivate()
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneActivate))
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
    ''' Clears the disassembly pane on the UI thread. disassemblyViewResult calls it before writing
    ''' a new listing.
    ''' </summary>
    Private Sub DisassemblyWindowPaneReset()
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DisassemblyWindowPaneReset))
            Return
        End If
        Try
            DisassemblyOutputWindowPane.Clear()
            traceMessage("Reset Disassembly Window Pane")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears the compiler pane on the UI thread. CompileBegin and ProjectCleanLastBuildTemp both
    ''' call it before activating the pane.
    ''' </summary>
    Private Sub CompilerWindowPaneReset()
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf CompilerWindowPaneReset))
            Return
        End If
        Try
            CompilerOutputWindowPane.Clear()
            traceMessage("Reset Compiler Window Pane")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears the trace pane. There is no Try here, so an exception from Clear reaches the caller.
    ''' </summary>
    Private Sub TraceReset()
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf TraceReset))
            Return
        End If
        TraceOutputWindowPane.Clear()
    End Sub

    ''' <summary>
    ''' The public activate and reset pairs for the debug trace and text message panes follow the
    ''' same pattern: marshal, then show the Output window before selecting the pane, and log the
    ''' action through traceMessage.
    ''' </summary>
    Public Sub DebugTraceWindowPaneActivate()
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneActivate))
            Return
        End If
        Try
            App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Activate()
            DebugTraceOutputWindowPane.Activate()
            traceMessage("Activate Debug Trace Window Pane")
        Catch ex As Exception
        End Try
    End Sub
    Public Sub DebugTraceWindowPaneReset()
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTraceWindowPaneReset))
            Return
        End If
        Try
            DebugTraceOutputWindowPane.Clear()
            traceMessage("Reset Debug Trace Window Pane")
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
            DebugTextMsgOutputWindowPane.Activate()
            traceMessage("Activate Text Message Window Pane")
        Catch ex As Exception
        End Try
    End Sub
    Public Sub DebugTextMsgWindowPaneReset()
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf DebugTextMsgWindowPaneReset))
            Return
        End If
        Try
            DebugTextMsgOutputWindowPane.Clear()
            traceMessage("Reset Text Message Window Pane")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prepares for a build. It saves every open document so the build reads the editor's current
    ''' text, then clears the compiler pane and brings it forward. It returns the
    ''' ProjectIntelliRefreshRequired value captured before clearing it, so the flag is reported
    ''' once. For example, if the flag is True, the first call returns True and a second call
    ''' returns False unless something sets it again.
    ''' </summary>
    Private Function CompileBegin() As Boolean
        Dim debug As Boolean
        Dim doRefreshLast As Boolean

        App.Documents.SaveAll()
        debug = False
        ' The flag must be read before it is reset on the next line; swapping the order would make
        ' this method always return False.
        doRefreshLast = ProjectIntelliRefreshRequired
        ' clear last project flag so we dont invalidate intellisense every time we build or debug
        ProjectIntelliRefreshRequired = False
        ' The reset must come before the activation so the pane comes forward already empty.
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        Return doRefreshLast
    End Function

    ''' <summary>
    ''' Deletes the project's temporary build folder. It resolves the sketch path, assigns the
    ''' project's board to SketchEditor before loading the sketch, and takes the folder to delete
    ''' from the loaded sketch's BuildPath.
    ''' </summary>
    Private Sub ProjectCleanLastBuildTemp(ByVal oProject As Project)
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        If AppSettings.CompilerVerbose Then
            compilerMessage("Build Clean '" + oProject.Name + "'")
        End If
        Try
            Dim path = GetSketchFullName(oProject)
            ' An empty sketch path leaves the method from inside the Try, which skips the
            ' completion message written at the end.
            If path = "" Then Return

            SketchEditor.SelectedBoard = SelectedBoard(oProject)
            Dim LoadedSketch As TorneZaAPI.SketchBuilder = SketchEditor.LoadSketch(path)

            Dim tempFolder As DirectoryInfo = New DirectoryInfo(LoadedSketch.BuildPath)
            If tempFolder.Exists Then
                ' The folder is deleted recursively only if it contains a subdirectory named
                ' ".vm_sys", which limits the delete to folders that carry that marker. A missing
                ' folder, or one without the marker, is left alone with no message.
                If tempFolder.GetDirectories(".vm_sys").Length > 0 Then
                    tempFolder.Delete(True)
                    If AppSettings.CompilerVerbose Then
                        compilerMessage("Deleted temporary build folder '" & tempFolder.FullName & "'")
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        If AppSettings.CompilerVerbose Then compilerMessage("Build Clean Complete") Else compilerMessage("Build Clean Complete")
    End Sub

    ''' <summary>
    ''' Runs CompileBegin first (save all, clear and show the compiler pane) and then returns the
    ''' result of CompileDo. An exception is written in full to the compiler pane, and the function
    ''' then returns False, the Boolean default.
    ''' </summary>
    Private Function Compile(ByVal oProject As Project, Optional ByVal IsDebugStartCommand As Boolean = False) As Boolean
        Dim doRefreshLast As Boolean = CompileBegin()
        Try
            Return CompileDo(oProject, IsDebugStartCommand)
        Catch ex As Exception
            compilerMessage(ex.ToString())
        End Try
    End Function
#End Region

#Region "ToolWindow messages"
    ''' <summary>
    ''' Gives a tool-window control the same font family and size as the Visual Studio text editor.
    ''' If reading either value or creating the Font fails, the control keeps its current font.
    ''' </summary>
    Friend Sub ToolWindowTextControlSetStyle(ByVal ctl As Control)
        Try
            Dim myFont As New Font(ToolWindowTextFontFamily(), ToolWindowTextFontSize())
            ctl.Font = myFont
        Catch ex As Exception
        End Try
    End Sub
    Friend Function ToolWindowTextFontFamily() As String
        Try
            ' Reads the font family through DTE's Properties collection for the "FontsAndColors" /
            ' "TextEditor" category, and returns "" if that lookup fails.
            Return CStr(App.Properties("FontsAndColors", "TextEditor").Item("FontFamily").Value)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Friend Function ToolWindowTextFontSize() As Integer
        Try
            ' The size comes from the same property category and is converted to an Integer with
            ' CInt.
            Return CInt(App.Properties("FontsAndColors", "TextEditor").Item("FontSize").Value)
        Catch ex As Exception
            Return CInt("")
        End Try
    End Function
#End Region

End Class
