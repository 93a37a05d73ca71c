' Routes add-in output to the IDE and controls when its toolbars show. The toggle methods flip or
' force a per-toolbar auto-hide setting in AppSettings, then show or hide the matching command
' bars depending on whether the active project is a sketch. The message methods first move calls
' from worker threads onto the UI thread through ctlInvokable. They then write to one of several
' output panes, some as clickable task-list items. All of the message writers share the
' DoneOneBpTutorialMessage flag, so the long tutorial breakpoint text appears once and is stripped
' from every later message in any pane. BuildOrUploadCompleted adds upgrade reminders to the build
' output once a trial deadline is near.
Imports EnvDTE
Imports EnvDTE80

Imports Microsoft.VisualStudio.CommandBars
Imports Solution = EnvDTE80.Solution2
Imports VB = Microsoft.VisualBasic

Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.SketchAddInAppBase
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.McuUtils
Imports Visual.Micro.Processing.Sketch
Imports Visual.Micro.RSAKey.Helper
Imports Visual.Micro.Visual.Studio.Arduino.TaskDialog
Imports Visual.Micro.Visual.Studio.Arduino.ComTaskDialogResult
Imports Visual.Micro.Visual.Studio.Arduino.ComTaskDialogIcon
Imports Visual.Micro.Visual.Studio.Arduino.ComTaskDialogButton
Imports Visual.Micro.Visual.Studio.Arduino.ComTaskDialogCommonButton
Imports Visual.Micro.Visual.Studio.Arduino.ComTaskDialogFlags
Imports Visual.Micro.Visual.Studio.Arduino.ComTaskDialogRadioButton


Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Threading
Imports System.Windows.Forms
Imports System.Design
Imports System.Media
Imports System.CodeDom.Compiler
Imports Microsoft.VisualStudio.Shell
Imports System.Net.NetworkInformation

Partial Public Class AddInApp
    Inherits SketchAddInAppBase

    ''' <summary>
    ''' The writers below look for this exact text as a substring of incoming messages. Any edit
    ''' here must match the text the debugger actually sends, or the show-once suppression stops
    ''' working.
    ''' </summary>
    Private Const TutorialBreakpointMessage As String =
        "    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
        "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
        "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
        "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
        "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
        "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
        "    This breakpoint is automatically set by Boardsmith to demonstrate the Arduino debugger." & vbCrLf &
        "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
        "    Read more about the Boardsmith debugger at https://www.boardsmith.example/page/Debugging-for-Arduino.aspx" & vbCrLf &
        "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
        "    To switch the demo breakpoint and other tips off, deselect Boardsmith>General>Tutorial Mode." & vbCrLf &
        "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'"

    ''' <summary>
    ''' Called with no argument, this flips AutoHideProgrammersBar. Called with True, it forces
    ''' auto-hide on, because v becomes False and the code falls through to the auto-hide branch.
    ''' For example, if the setting is True and no argument is given, it becomes False and the bar
    ''' is shown. With auto-hide on, the bar stays visible only while ActiveProject is a sketch.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideProgrammersBar(Optional v As Boolean = False)
        If v Then
            v = False
        Else
            v = AppSettings.AutoHideProgrammersBar
        End If
        If v Then
            AppSettings.AutoHideProgrammersBar = False
            TorveZaToolBarProgrammers.Visible = True
            Return
        End If
        AppSettings.AutoHideProgrammersBar = True
        If IsSketchProject(ActiveProject) Then
            TorveZaToolBarProgrammers.Visible = True
            Return
        End If
        TorveZaToolBarProgrammers.Visible = False
    End Sub

    ''' <summary>
    ''' Works the same way as the programmers toggle, but for the board debug options toolbar and
    ''' its AutoHideBoardDebugOptionsBar setting.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideBoardDebugOptions(Optional v As Boolean = False)
        If v Then
            v = False
        Else
            v = AppSettings.AutoHideBoardDebugOptionsBar
        End If
        If v Then
            AppSettings.AutoHideBoardDebugOptionsBar = False
            TorveZaToolBarBoardDebugOptions.Visible = True
            Return
        End If
        AppSettings.AutoHideBoardDebugOptionsBar = True
        If IsSketchProject(ActiveProject) Then
            TorveZaToolBarBoardDebugOptions.Visible = True
            Return
        End If
        TorveZaToolBarBoardDebugOptions.Visible = False
    End Sub

    ''' <summary>
    ''' Works the same way as the programmers toggle, but for the board options toolbar and
    ''' AutoHideBoardOptionsBar.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideBoardOptions(Optional v As Boolean = False)
        If v Then
            v = False
        Else
            v = AppSettings.AutoHideBoardOptionsBar
        End If
        If v Then
            AppSettings.AutoHideBoardOptionsBar = False
            TorveZaToolBarBoardOptions.Visible = True
            Return
        End If
        AppSettings.AutoHideBoardOptionsBar = True
        If IsSketchProject(ActiveProject) Then
            TorveZaToolBarBoardOptions.Visible = True
            Return
        End If
        TorveZaToolBarBoardOptions.Visible = False
    End Sub

    ''' <summary>
    ''' One setting, AutoHideBoardsBar, drives two toolbars, boards and project, so both always
    ''' change visibility together.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideBoards(Optional v As Boolean = False)
        If v Then
            v = False
        Else
            v = AppSettings.AutoHideBoardsBar
        End If
        If v Then
            AppSettings.AutoHideBoardsBar = False
            TorveZaToolBarBoards.Visible = True
            TorveZaToolBarProject.Visible = True
            Return
        End If
        AppSettings.AutoHideBoardsBar = True
        If IsSketchProject(ActiveProject) Then
            TorveZaToolBarBoards.Visible = True
            TorveZaToolBarProject.Visible = True
            Return
        End If
        TorveZaToolBarBoards.Visible = False
        TorveZaToolBarProject.Visible = False
    End Sub

    ''' <summary>
    ''' Same flip-or-force logic as the other toggles. Visibility goes through
    ''' Helper.VSPackage.CommandBarHide, which gets True when auto-hide is turned off or a sketch is
    ''' active, and False otherwise.
    ''' </summary>
    Private Sub CommandBarToggleAutoHideSerial(Optional v As Boolean = False)
        If v Then
            v = False
        Else
            v = AppSettings.AutoHideSerialBar
        End If
        If v Then
            AppSettings.AutoHideSerialBar = False
            Helper.VSPackage.CommandBarHide(TorveZaToolBarPorts, True)
            Return
        End If
        AppSettings.AutoHideSerialBar = True
        If IsSketchProject(ActiveProject) Then
            Helper.VSPackage.CommandBarHide(TorveZaToolBarPorts, True)
            Return
        End If
        Helper.VSPackage.CommandBarHide(TorveZaToolBarPorts, False)
    End Sub

    ''' <summary>
    ''' Same flip-or-force logic as the serial toggle, applied to the vMicro toolbar and
    ''' AutoHidevMicroBar.
    ''' </summary>
    Private Sub CommandBarToggleAutoHidevMicro(Optional v As Boolean = False)
        If v Then
            v = False
        Else
            v = AppSettings.AutoHidevMicroBar
        End If
        If v Then
            AppSettings.AutoHidevMicroBar = False
            Helper.VSPackage.CommandBarHide(TorveZaToolBarvMicro, True)
            Return
        End If
        AppSettings.AutoHidevMicroBar = True
        If IsSketchProject(ActiveProject) Then
            Helper.VSPackage.CommandBarHide(TorveZaToolBarvMicro, True)
            Return
        End If
        Helper.VSPackage.CommandBarHide(TorveZaToolBarvMicro, False)
    End Sub

    ''' <summary>
    ''' Nothing happens while paid menus are supported, or while today is 14 days or more before
    ''' MustUpgradeBy. `And` here does not short-circuit, so both conditions are always evaluated.
    ''' </summary>
    Private Sub BuildOrUploadCompleted()
        If Not SketchBase.SupportPaidMenus And DateTime.Compare(DateTime.Today, SketchBase.MustUpgradeBy.AddDays(-14.0)) > 0 Then
            ' On or after the deadline only the upgrade line is written. Before it, for example 10
            ' days before MustUpgradeBy, a second line with the expiry is added.
            If DateTime.Compare(DateTime.Today, SketchBase.MustUpgradeBy) >= 0 Then
                builderMessage("Please upgrade to the latest release of Boardsmith by clicking ""Tools>Extensions and Updates"" or by visting https://www.boardsmith.example/")
                Return
            End If
            builderMessage("Please upgrade to the latest release of Boardsmith by clicking ""Tools>Extensions And Updates"" or by visting https://www.boardsmith.example/")
            builderMessage(String.Format("   Trial capabilities of this software expire {0}.", SketchBase.MustUpgradeBy))
        End If
    End Sub

    Private Sub ShowWebPageInNewWindow(v As String)
        Dim browserProcess As New System.Diagnostics.Process()
        ' Shell execute lets FileName be a URL or document, opened by whatever handler is
        ' registered for it.
        browserProcess.StartInfo.UseShellExecute = True
        browserProcess.StartInfo.FileName = v
        browserProcess.Start()
        ' Dispose releases only this Process object. The launched browser keeps running.
        browserProcess.Dispose()
    End Sub

    ''' <summary>
    ''' o is late-bound, and each property tries three renderings, each in its own Try. A property
    ''' can therefore log zero to three lines, and a failing one does not stop the loop.
    ''' </summary>
    Private Sub TraceProperties(o As Object)
        For Each c As EnvDTE.Property In o.Properties
            Try
                traceMessage("Property: " & c.Name & " = " & c.Value.ToString())
            Catch ex As Exception
            End Try
            Try
                traceMessage("Property: " & c.Name & " = " & c.Object.Value.ToString())
            Catch ex As Exception
            End Try
            Try
                traceMessage("Property: " & c.Name & " = " & c.Object.GetType().ToString())
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only input is dropped before any thread hop or pane access.
    ''' </summary>
    Public Sub debugTextMsgMessage(s As String)
        If s.Trim() <> "" Then
            If ctlInvokable.InvokeRequired Then
                ' Re-enters this same overload on the UI thread, so the tutorial check and pane
                ' write below run there.
                ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTextMsgMessage), New Object() {s})
                Return
            End If
            Try
                ' The first tutorial text seen from any writer sets the shared flag and is printed
                ' in full. Every later occurrence is removed from the message.
                If s.Contains(TutorialBreakpointMessage) Then
                    If DoneOneBpTutorialMessage Then
                        s = s.Replace(TutorialBreakpointMessage, "")
                    Else
                        DoneOneBpTutorialMessage = True
                    End If
                End If
                ' Exceptions from the pane are swallowed, so a missing or closed pane never
                ' reaches the caller.
                DebugTextMsgOutputWindowPane.OutputString(s.Trim() & Environment.NewLine)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This overload writes a medium-priority task item linked to fileName and linenum, so the
    ''' entry can navigate to source. Unlike the one-argument overload, it does not marshal to the
    ''' UI thread itself.
    ''' </summary>
    Public Sub debugTextMsgMessage(s As String, fileName As String, linenum As Integer, colindex As Integer)
        If s.Trim() <> "" Then
            Try
                If s.Contains(TutorialBreakpointMessage) Then
                    If DoneOneBpTutorialMessage Then
                        s = s.Replace(TutorialBreakpointMessage, "")
                    Else
                        DoneOneBpTutorialMessage = True
                    End If
                End If
                DebugTextMsgOutputWindowPane.OutputTaskItemString(s.Trim() & Environment.NewLine, vsTaskPriority.vsTaskPriorityMedium, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a low-priority task item to the trace pane. TrimEnd keeps any leading indentation of
    ''' s.
    ''' </summary>
    Public Sub debugTraceMessage(s As String, fileName As String, linenum As Integer, colindex As Integer, Optional StatusBarUpdate As Boolean = True)
        If s.Trim() <> "" Then
            Try
                If s.Contains(TutorialBreakpointMessage) Then
                    If DoneOneBpTutorialMessage Then
                        s = s.Replace(TutorialBreakpointMessage, "")
                    Else
                        DoneOneBpTutorialMessage = True
                    End If
                End If
                DebugTraceOutputWindowPane.OutputTaskItemString(s.TrimEnd() & vbCrLf, vsTaskPriority.vsTaskPriorityLow, "Misc", vsTaskIcon.vsTaskIconNone, fileName, linenum, s, False)
                ' The status bar gets the fully trimmed text. Callers pass False to keep the
                ' status bar unchanged during bursts of trace output.
                If StatusBarUpdate Then
                    SetStatusbarMessage(s.Trim(), False, False, 0, 0, 0)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Plain-text variant of debugTraceMessage. It marshals to the UI thread and, unlike the
    ''' located overload, never touches the status bar.
    ''' </summary>
    Public Sub debugTraceMessage(s As String)
        If s.Trim() <> "" Then
            If ctlInvokable.InvokeRequired Then
                ctlInvokable.Invoke(New outputMessageConsumer(AddressOf debugTraceMessage), New Object() {s})
                Return
            End If
            Try
                If s.Contains(TutorialBreakpointMessage) Then
                    If DoneOneBpTutorialMessage Then
                        s = s.Replace(TutorialBreakpointMessage, "")
                    Else
                        DoneOneBpTutorialMessage = True
                    End If
                End If
                DebugTraceOutputWindowPane.OutputString(s.Trim() & Environment.NewLine)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes nothing at all unless AppSettings.AddInTrace is on. The setting is checked before
    ''' marshalling, so disabled tracing costs no Invoke.
    ''' </summary>
    Public Sub traceMessage(s As String)
        If AppSettings.AddInTrace AndAlso s.Trim() <> "" Then
            If ctlInvokable.InvokeRequired Then
                ctlInvokable.Invoke(New outputMessageConsumer(AddressOf traceMessage), New Object() {s})
                Return
            End If
            Try
                If s.Contains(TutorialBreakpointMessage) Then
                    If DoneOneBpTutorialMessage Then
                        s = s.Replace(TutorialBreakpointMessage, "")
                    Else
                        DoneOneBpTutorialMessage = True
                    End If
                End If
                TraceOutputWindowPane.OutputString(s.Trim() & Environment.NewLine)
                ' Pushes any task items produced by this pane into the Task List right away.
                TraceOutputWindowPane.ForceItemsToTaskList()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' appMessage, builderMessage and the three-or-fewer-argument statusMessage overloads all end
    ''' up in the six-argument statusMessage.
    ''' </summary>
    Public Sub appMessage(s As String)
        statusMessage(s)
    End Sub

    Public Sub statusMessage(s As String)
        statusMessage(s, False, False)
    End Sub

    Public Sub statusMessage(s As String, highlight As Boolean)
        ' A progressAmount of -1 means "no progress update", which makes the full overload write
        ' text instead.
        statusMessage(s, highlight, False, "", -1, -1)
    End Sub

    Public Sub statusMessage(s As String, highlight As Boolean, progressState As Boolean)
        statusMessage(s, highlight, progressState, "", -1, -1)
    End Sub

    Public Sub statusMessage(s As String, highlight As Boolean, progressState As Boolean, progressLabel As String, progressAmount As Short, progressTotal As Short)
        If ctlInvokable.InvokeRequired Then
            ' The lambda captures all six arguments and re-runs this overload on the UI thread.
            ctlInvokable.Invoke(New MethodInvoker(Sub() statusMessage(s, highlight, progressState, progressLabel, progressAmount, progressTotal)))
            Return
        End If
        Try
            ' Any progressAmount of 0 or more only updates the progress indicator and returns, so
            ' s is never written in that case.
            If progressAmount > -1 Then
                Helper.VSPackage.SetStatusInProgress(progressState, progressLabel, progressAmount, progressTotal)
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            ' Blank text is skipped while the compiler pane is still empty, so output does not
            ' start with empty lines. Once the pane has content, blank lines are written.
            If CompilerOutputWindowPane.TextDocument.EndPoint.AtStartOfDocument AndAlso s.Trim() = "" Then
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            CompilerOutputWindowPane.OutputString(s & Environment.NewLine)
            CompilerOutputWindowPane.ForceItemsToTaskList()
            ' UIYield after each line lets the IDE repaint during long builds.
            UIYield()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub runnerExceptionMessage(s As String, re As RunnerException)
        If s.Trim() <> "" Then
            If ctlInvokable.InvokeRequired Then
                ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf runnerExceptionMessage), New Object() {s, re})
                Return
            End If
            Try
                ' The first task item uses re.Message as its description and points at
                ' re.FileFullName and re.CodeLine.
                CompilerOutputWindowPane.OutputTaskItemString(s.Trim() & Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, re.Message, True)
                If re.MessageVerboseDetail <> "" Then
                    ' When verbose detail exists, a second high-priority item is added at the same
                    ' location, this time with s as its description.
                    CompilerOutputWindowPane.OutputTaskItemString(re.MessageVerboseDetail.Trim(), vsTaskPriority.vsTaskPriorityHigh, "BuildCompile", vsTaskIcon.vsTaskIconCompile, re.FileFullName, re.CodeLine, s, True)
                End If
                CompilerOutputWindowPane.ForceItemsToTaskList()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Wraps statusMessage so that no failure while writing reaches the uploader.
    ''' </summary>
    Public Sub uploaderMessage(s As String)
        Try
            statusMessage(s)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub uploaderExceptionMessage(s As String, re As RunnerException)
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New runnerExceptionMessageConsumer(AddressOf uploaderExceptionMessage), New Object() {s, re})
            Return
        End If
        ' By now the call is already on the UI thread, so the check inside runnerExceptionMessage
        ' finds no Invoke is needed.
        runnerExceptionMessage(s, re)
    End Sub

    Public Sub builderMessage(s As String)
        statusMessage(s)
    End Sub

    Public Sub builderFolderMessage(s As String, pn As String)
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFolderMessage), New Object() {s, pn})
            Return
        End If
        pn = New Uri(pn).AbsoluteUri.ToString()
        CompilerOutputWindowPane.OutputString("Build Folder: """ & pn & """" & Environment.NewLine)
    End Sub

    Public Sub builderFileMessage(s As String, fn As String)
        If ctlInvokable.InvokeRequired Then
            ctlInvokable.Invoke(New fileOrFolderMessageConsumer(AddressOf builderFileMessage), New Object() {s, fn})
            Return
        End If
        ' Adds a high-priority task item for fn, using a fixed line number of 100, with s as both
        ' the output text and the description.
        CompilerOutputWindowPane.OutputTaskItemString(s & Environment.NewLine, vsTaskPriority.vsTaskPriorityHigh, "Misc", vsTaskIcon.vsTaskIconCompile, fn, 100, s, True)
        CompilerOutputWindowPane.ForceItemsToTaskList()
    End Sub

End Class
