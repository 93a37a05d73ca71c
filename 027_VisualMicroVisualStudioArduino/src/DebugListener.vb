' Turns debug packets that arrive from a serial monitor into IDE feedback: trace and message
' output, jumps to source, break state and updates to visualization tool windows.
' LoadDebugSymbolsOfProject must run first, because it builds the program settings and the
' breakpoint manager that the packet handlers read. DebugStart then prepares the output panes and
' opens the variables window and the built-in viewers. After that, the On… handlers and
' DebugOnNewBreakPointTextPacketArrived run as packets arrive. DebugStop and AppShuttingDown hide
' the windows again. InBreakState and InDebugMode are shared by all of these, and continue is sent
' only while both are true.
Imports EnvDTE
Imports EnvDTE80
Imports System.Threading
Imports System.Windows.Forms
Imports Visual.Micro.Debugger.Extensions
Imports Microsoft.VisualStudio.Shell
Imports Visual.Micro.BreakPointManager

''' <summary>
''' One listener serves one SerialViewer, whose port name becomes its caption. It owns the variables
''' window and a sorted list of visualization tool windows that stay open across debug sessions.
''' </summary>
Public Class DebugListener

    ''' <summary>
    ''' JumpToSource sets this, and SwitchOffCodeSelectedText collapses and clears it when the
    ''' program runs again.
    ''' </summary>
    Private LastProjectItemSelection As EnvDTE.TextSelection ' caching this stops the automatic scroll of source code that blocks the UI

    ''' <summary>
    ''' Pairs a hosted tool window with the control inside it. Both are held as Object and called
    ''' late-bound, so a misspelt member fails only at run time.
    ''' </summary>
    Public Class DebugToolWindowInfo

        Friend Window As Object
        Friend UIUserControl As Object
        ''' <summary>
        ''' Stays Nothing when the control does not implement the interface; the constructor
        ''' swallows the failed cast.
        ''' </summary>
        Friend UIMicroVisualization As IVisualizationExtensionBase
        ''' <summary>
        ''' Filled by DebugWindowGet or OpenOrGetVisualizationExtension for extension windows. It is
        ''' left unset for the variables window.
        ''' </summary>
        Friend MicroAssemblyInfo As MicroDebugDataExtensionAssemblyInfo

        Private Sub _SafeHideWindow()
            ' this method is not to be called directly to garantee own thread of the ToolWindow. Use SafeHideToolWindow on the windowinfo
            Window.ViewHelper.SafeHideToolWindow()
        End Sub

        Private Delegate Sub _SafeHideWindowConsumer()

        ''' <summary>
        ''' Control.Invoke runs the hide on the thread that created the control and blocks until it
        ''' finishes. UIUserControl must therefore be a live WinForms control.
        ''' </summary>
        Friend Sub SafeHideToolWindow()
            UIUserControl.Invoke(New _SafeHideWindowConsumer(AddressOf _SafeHideWindow))
        End Sub

        Friend ReadOnly Property VariablesContentWindow As MicroDebugVariablesWindow
            Get
                ' Valid only for the variables window; for any other control this cast throws
                ' InvalidCastException.
                Return CType(UIUserControl, MicroDebugVariablesWindow)
            End Get
        End Property

        Public Sub New(w As Object, ctl As Object)
            Window = w
            UIUserControl = ctl
            Try
                ' The cast throws when the control lacks the interface; the catch leaves
                ' UIMicroVisualization as Nothing, and callers guard for that.
                UIMicroVisualization = CType(UIUserControl, IVisualizationExtensionBase)
            Catch ex As Exception
            End Try
        End Sub
    End Class


    Friend ReadOnly Property ParentSerialViewer As SerialViewer
        Get
            Return _Parent
        End Get
    End Property

    Friend ReadOnly Property AppObject As AddInApp
        Get
            Return _AppObject
        End Get
    End Property

    Friend ReadOnly Property Project As Project
        Get
            Return _Project
        End Get
    End Property

    ''' <summary>
    ''' Gives the number of child nodes in the breakpoint manager's tree. It returns 0 before
    ''' symbols are loaded or when reading them fails.
    ''' </summary>
    Friend ReadOnly Property CountOfBreakpoints As Integer
        Get
            If _bpm IsNot Nothing Then
                Try
                    Return _bpm.BreakPoints.ChildNodes.Count()
                Catch ex As Exception

                End Try
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Created on first read. Loops that use the backing field directly depend on their own Try
    ''' blocks until this property has been read once.
    ''' </summary>
    Friend ReadOnly Property DebugViewerUserControls As SortedList(Of String, DebugToolWindowInfo)
        Get
            If _DebugViewerUserControls Is Nothing Then
                _DebugViewerUserControls = New SortedList(Of String, DebugToolWindowInfo)
            End If
            Return _DebugViewerUserControls
        End Get
    End Property

    Friend ReadOnly Property BreakpointManager As BreakPointManager.BreakPointManager
        Get
            Return _bpm
        End Get
    End Property

    Friend Sub OnWindowHiding()
        If IsNothing(_DebugVariablesUI) = False Then
        End If
    End Sub

    ''' <summary>
    ''' Handles one breakpoint hit. A first report writes a timestamped trace line and routes the
    ''' breakpoint's message text. A repeat, sent while already paused, skips both and only
    ''' refreshes variable values in the variables window and extensions.
    ''' </summary>
    Private Sub DebugOnTraceUpdate(bp As BreakPoint, Optional isRepeatBreakpoint As Boolean = False)
        ' Callback called when skipping a breakpoint
        If isRepeatBreakpoint = False Then
            Dim MCUtime As String = ""

            ' Uptime is shown only when the app setting is on and both timing values are nonzero.
            ' The packet handler sets them only for header flag "1" or "2".
            If (_AppObject.AppSettings.MicroDebugDefaultPerfStats) Then
                If (bp.McuBreakPrevMillis > 0) And (bp.McuBreakStartedMillis > 0) Then
                    ' Picks the widest unit present. For 3723456 ms the span is 1h 2m 3s, giving
                    ' "01h:02m:03s". For 125000 ms it gives "02m:05s". For 5123 ms it gives
                    ' "05s:123ms".
                    Dim span As TimeSpan = TimeSpan.FromMilliseconds(bp.McuMillis)
                    Dim outMcuMillis As Object
                    If (span.Hours > 0) Then
                        outMcuMillis = String.Format("{0:D2}h:{1:D2}m:{2:D2}s", span.Hours, span.Minutes, span.Seconds, span.Milliseconds)
                    Else
                        If (span.Minutes > 0) Then
                            outMcuMillis = String.Format("{1:D2}m:{2:D2}s", span.Hours, span.Minutes, span.Seconds, span.Milliseconds)
                        Else
                            outMcuMillis = String.Format("{2:D2}s:{3:D3}ms", span.Hours, span.Minutes, span.Seconds, span.Milliseconds)
                        End If
                    End If
                    ' The perf value is the difference the packet handler stored. For flag "2" it
                    ' equals the raw fifth header field; example: 500 − 200 = 300.
                    MCUtime &= String.Format("[up:{0} perf:{1}ms]", outMcuMillis, bp.McuBreakStartedMillis - bp.McuBreakPrevMillis)
                Else
                End If
            Else
            End If

            ' The last argument passes BreakWhenHit through as a Boolean.
            _AppObject.debugTraceMessage(Now.ToString("HH:mm:ss.fff") & " " & MCUtime & "   " & bp.PreProcessedTraceMsgFinal, bp.FileName, bp.FileLine, -1, (If(bp.BreakWhenHit = True, True, False)))
            ' Pumps the message queue so the output panes repaint between bursts of packets.
            Application.DoEvents()
        End If ' not repeat breakpoint

        ' send message to variables breakpoint
        If isRepeatBreakpoint = False Then
            ' The same text goes to every output checked on the parent: indented in the trace
            ' pane, plain in the message pane, and appended to the serial text buffer with its
            ' new-text flag raised.
            If bp.MessageTextType <> BreakPointMessageTextTypes.NoText Then
                Dim s As String = bp.PreProcessedTextMsgFinal
                If (_Parent.TraceOutputWindowToolStripMenuItem.Checked) Then
                    _AppObject.debugTraceMessage("   " & s, bp.FileName, bp.FileLine, -1, True)
                End If
                If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                    _AppObject.debugTextMsgMessage(s, bp.FileName, bp.FileLine, -1)
                End If
                If (_Parent.SerialTextAreaToolStripMenuItem.Checked) Then
                    _TextMessageProvider.SerTextBuffer_Append(s & vbNewLine)
                    _TextMessageProvider.SerTextHasNewTextInBuffer = True
                End If
            End If
        End If ' not repeat breakpoint

        If bp.Variables.Count > 0 Then
            Try
                ' The first exception stops the remaining extension updates for this hit and is
                ' reported with the breakpoint index.
                _DebugVariablesUI.VariablesContentWindow.OnDebugVariableMsgReceived(bp)

                If bp.RequiredExtensionList IsNot Nothing Then
                    For Each v In bp.RequiredExtensionList
                        If (v.Enabled) Then
                            ' On the first hit (LastHitCounter = 1) the flags are noInit False and
                            ' isDebugStart True, so the window is shown and initialised. Later
                            ' hits pass noInit True, which just returns the open window.
                            Dim dbg As DebugToolWindowInfo = OpenOrGetVisualizationExtension(v, If(bp.LastHitCounter = 1, False, True), If(bp.LastHitCounter = 1, True, False))
                            If dbg IsNot Nothing Then
                                If dbg.UIMicroVisualization IsNot Nothing Then
                                    ' Names and values are matched by position, so
                                    ' LastHitVariableArgs must list values in VariableNames order.
                                    dbg.UIMicroVisualization.SetExpressionValues(Me, bp.VariableNames.ToArray(), bp.LastHitVariableArgs)
                                End If
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                DebugOnErrorUpdate("Unable to update debugger variables " & bp.Index.ToString & vbNewLine & ex.Message)
            End Try
        End If ' bp.Variables.count>0

        ' send message to all breakpoints
        Try
            ' Every extension that watches all breakpoints gets this hit's values as well;
            ' failures there are ignored.
            RefreshWatchAllBreakpointExtensions(Me, bp.VariableNames, bp.LastHitVariableArgs)
        Catch ex2 As Exception

        End Try
    End Sub

    Private Sub DebugOnErrorUpdate(s As String)
        _AppObject.debugTraceMessage("Trace Error: " & s)
    End Sub

    Private Sub DebugOnVariableUpdate(varName As String, value As Object)
        _AppObject.debugTraceMessage("Variable: " & varName & vbTab & value.ToString())
    End Sub

    ''' <summary>
    ''' Finds the project item for the breakpoint's file, opens it if no view is open and brings it
    ''' to the front. For a positive FileLine it selects that whole line; GotoLine is called with
    ''' Select True. If FileLine is 0 or less, only the document is shown. Every failure is
    ''' swallowed.
    ''' </summary>
    Friend Sub JumpToSource(ByVal bp As BreakPoint)
        Try
            Dim itm As EnvDTE.ProjectItem = AddInApp.FindProjectItem(_Project, bp.FileName)

            If itm IsNot Nothing Then

                If itm.IsOpen(EnvDTE.Constants.vsViewKindAny) = False Then
                    Call itm.Open("{00000000-0000-0000-0000-000000000000}")
                End If
                If _Parent.AppObject.AppObject.ActiveDocument IsNot itm.Document Then
                    Call itm.Document.Activate() ' bring to front
                End If
                Dim goto_Line As Integer = 0
                If (bp.FileLine > 0) Then
                    goto_Line = bp.FileLine
                End If
                If goto_Line > 0 Then

                    Dim s As EnvDTE.TextSelection = itm.Document.Selection
                    s.GotoLine(goto_Line, True)
                    Try
                        ' this goes and hightlights the problem line in the IDE  
                        AppObject.ShowLastStatusbarMessage()

                    Catch ex As Exception
                    End Try
                    ' Kept so the highlighted line can be collapsed once execution continues.
                    LastProjectItemSelection = s
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The breakpoint of the latest hit. OnDebugVersionNotificationReceived sets it to Nothing for
    ''' a startup pause, which has no breakpoint.
    ''' </summary>
    Public LastRuntimeBreakPointInBreak As BreakPoint

    ''' <summary>
    ''' True while the board is stopped, either at a breakpoint or at a startup pause;
    ''' OnAppStartWithDebugClicked sends continue only in this state.
    ''' </summary>
    Public InBreakState As Boolean = False
    Public InDebugMode As Boolean = False
    Private _Parent As SerialViewer

    Private _AppObject As AddInApp
    Private _Project As EnvDTE.Project

    Private _bpm As BreakPointManager.BreakPointManager
    Private _Msg As String
    Private _TracePane As EnvDTE.OutputWindowPane

    Friend _ProgramSettings As ProgramConfiguration.ProgramSettings
    ''' <summary>
    ''' Taken from the debug properties in LoadDebugSymbolsOfProject. A non-empty port different
    ''' from this viewer's port means the symbols belong elsewhere.
    ''' </summary>
    Friend LocalDebugPortSpecificPort As String = ""
    Friend LocalDebugPortSpecificSpeed As String = ""

    Friend AttachedToPort As String = ""
    Public HasSymbols As Boolean = False

    ''' <summary>
    ''' Receives text for the serial text area; the constructor takes it separately from the parent.
    ''' </summary>
    Private _TextMessageProvider As SerialViewer
    Private _DebugViewerUserControls As SortedList(Of String, DebugToolWindowInfo)

    Private _DebugVariablesUI As DebugToolWindowInfo = Nothing

    ''' <summary>
    ''' Raised when an enabled breakpoint hits with auto-continue off. The next continue
    ''' notification reads it and resets it, to decide whether "Running" is printed.
    ''' </summary>
    Private LastBPWasEnabledForMessages As Boolean = False
    ''' <summary>
    ''' Minimum seconds between repeats of an unchanged I2C report in the trace pane.
    ''' </summary>
    Private iscTraceReportFrequencySeconds As Integer = 15

    ''' <summary>
    ''' Built-in extensions found for the automatic report names; LoadDebugSymbolsOfProject refills
    ''' it.
    ''' </summary>
    Private _RunningKnownBuiltInVisualizationKeyValueList As List(Of MicroDebugDataExtensionAssemblyInfo)
    ''' <summary>
    ''' The order is part of the protocol: the value at index i of an automatic report belongs to
    ''' the name at index i here.
    ''' </summary>
    Private AutomaticReportSpecialVarNames As List(Of String)

    ''' <summary>
    ''' Parses one breakpoint packet. Fields are split on "|", and the first is a ":" header of id,
    ''' flag, MCU millis and two timing values. Example: "3:2:10000:9500:300|12|abc" gives
    ''' breakpoint 3, flag "2", the timings 10000, 9500 and 300, and the values "12" and "abc". The
    ''' method then decides whether to print, pause, jump to source or continue.
    ''' </summary>
    Public Sub DebugOnNewBreakPointTextPacketArrived(ByRef Msg As String)

        _Msg = Msg

        Dim lastHitTime As DateTime = Now

        Try
            ' Captured before this packet changes the state, so a hit that arrives while already
            ' paused counts as a repeat.
            Dim lastState As Object = InBreakState

            Dim send() As String = _Msg.Split("|")

            Dim bpMes As String() = send(0).Split(":")
            Dim S1 As String = "" ' reserved S1
            Dim McuMillis As String = ""
            Dim BreakStartedMillisOrPreviousBPMicros As String = ""
            Dim BreakPrevMillisOrPreviousBPMillis As String = ""
            Dim iBpNo As Integer

            ' An id that is not numeric, or is 0, parses to 0 and the packet is ignored.
            Integer.TryParse(bpMes(0), iBpNo)
            If iBpNo = 0 Then
                Return
            End If
            If bpMes.Count > 1 Then
                S1 = bpMes(1)
            End If
            If bpMes.Count > 2 Then
                McuMillis = bpMes(2)
            End If
            If bpMes.Count > 3 Then
                BreakStartedMillisOrPreviousBPMicros = bpMes(3)
            End If
            If bpMes.Count > 4 Then
                BreakPrevMillisOrPreviousBPMillis = bpMes(4)
            End If

            ' The header length is used later to cut the values off the raw message.
            Dim startOfArgs As Integer = send(0).Length

            Dim enabled As Boolean = True
            Dim isMissing As Boolean = False

            Try
                ' The IDE breakpoint with the same number decides whether this hit is enabled. If
                ' it is absent, the lookup throws and the hit is treated as disabled and missing.
                enabled = _AppObject.AppObject.Debugger.Breakpoints.Item(iBpNo).Enabled

                If _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked Then
                    enabled = False
                End If

            Catch ex As Exception
                enabled = False
                isMissing = True
            End Try

            ' Ids 1 to count map to index id − 1; any larger id falls to the out-of-sync branch
            ' below.
            If iBpNo <= _bpm.BreakPoints.ChildNodes.Count() Then
                Dim bp As BreakPoint = _bpm.RuntimeBreakPoint(iBpNo - 1) ' 0 is not a breakpoint, 1 is breakpoint 1
                LastRuntimeBreakPointInBreak = bp ' helps us with debugging state and breakpoint repeat ability.
                bp.LastHitTime = lastHitTime
                bp.LastHitCounter += 1 ' this is for debugging reasons, for repeating breakpoint details to UI

                bp.McuMillis = 0
                ' A MCU time that is not numeric leaves 0, which turns off uptime display.
                ULong.TryParse(McuMillis, bp.McuMillis)
                bp.McuBreakStartedMillis = 0
                bp.McuBreakPrevMillis = 0

                Try
                    ' With flag "2" the two fields are offsets. Using the example: started = 10000
                    ' − 9500 = 500, then prev = 500 − 300 = 200. With flag "1" the raw values are
                    ' stored, and with any other flag both stay 0.
                    If S1 = "2" Then
                        ' variables included in packet (at the moment they are in the S1 space up front
                        ULong.TryParse(BreakStartedMillisOrPreviousBPMicros, bp.McuBreakStartedMillis)
                        ULong.TryParse(BreakPrevMillisOrPreviousBPMillis, bp.McuBreakPrevMillis)

                        bp.McuBreakStartedMillis = bp.McuMillis - bp.McuBreakStartedMillis
                        bp.McuBreakPrevMillis = bp.McuBreakStartedMillis - bp.McuBreakPrevMillis
                    Else
                        If S1 = "1" Then
                            ' variables included in packet (at the moment they are in the S1 space up front
                            ULong.TryParse(BreakStartedMillisOrPreviousBPMicros, bp.McuBreakStartedMillis)
                            ULong.TryParse(BreakPrevMillisOrPreviousBPMillis, bp.McuBreakPrevMillis)

                        End If
                    End If

                Catch
                End Try

                bp.LastHitPacket = _Msg
                ' LastHitAllArgs keeps the header as its first element. The re-split that follows
                ' drops the header, leaving only values ("12", "abc"). A packet with no "|" keeps
                ' the one-element header array.
                bp.LastHitAllArgs = send ' these are the id and the variables
                If send.Length > 1 Then
                    send = _Msg.Substring(startOfArgs + 1).Split("|")
                End If
                bp.LastHitVariableArgs = send

                ' The project's EnableBreak property wins. Only when it is empty does the app
                ' default decide, and that yields "1" or stays empty.
                Dim debugEnable As String = _ProgramSettings.GetDebugProperty("EnableBreak")
                If String.IsNullOrEmpty(debugEnable) Then
                    If AppObject.AppSettings.MicroDebugDefaultBreakPause Then
                        debugEnable = "1"
                    End If
                End If

                ' Output is suppressed only when breaking is off and the IDE breakpoint is
                ' disabled or missing.
                Dim bPrintBreakMessage As Boolean = True
                If debugEnable <> "1" And enabled = False Then
                    bPrintBreakMessage = False
                End If


                Dim rePrintBreakMessage As Boolean = False
                ' A repeat means breaking is on, this breakpoint breaks, and the board was already
                ' paused before this packet.
                If debugEnable = "1" AndAlso bp.BreakWhenHit = True AndAlso lastState = True Then
                    rePrintBreakMessage = True
                End If

                ' Repeats are dropped unless live view is on. With live view, values refresh but
                ' nothing is re-printed or re-jumped.
                If (rePrintBreakMessage AndAlso Not AppObject.AppSettings.MicroDebugDefaultInBreakLiveView) Then Return
                If bPrintBreakMessage Then DebugOnTraceUpdate(bp, rePrintBreakMessage)

                Dim activeWin As EnvDTE.Window = _Parent.AppObject.AppObject.ActiveWindow
                Dim stateTextMsg As String = ""
                Dim alreadyPointingToSource As Boolean = False


                ' lets reset this counter, it jumps up when we know there is a break stop
                If Not (_Parent.AutoContinueToolStripMenuItem.Checked) AndAlso enabled Then
                    LastBPWasEnabledForMessages = True
                End If

                ' this code assumes a break has been set with the break stop
                If debugEnable = "1" Then
                    ' Reached when the settings file changed after upload. The message is written
                    ' here, and the BreakWhenHit branch below then continues the board because
                    ' enabled is False.
                    If isMissing Then
                        ' in this case where coder changes the *.vmps file out side of the debugger runtime.
                        Try
                            stateTextMsg = String.Format("{0} missing breakpoint, auto continued at {1}", _ProgramSettings.GetProgramProperty("Name"), bp.Name)
                            If String.IsNullOrEmpty(bp.FunctionName) = False Then
                                stateTextMsg &= ", " & bp.FunctionName
                            End If
                            _AppObject.debugTraceMessage(stateTextMsg, bp.FileName, bp.FileLine, -1, True)

                        Catch
                        End Try
                    End If
                    If bp.BreakWhenHit Then
                        ' Set even when the hit is auto-continued below, since continue is only
                        ' sent while in break state.
                        InBreakState = True

                        If enabled = True Then
                            If Not (_Parent.AutoContinueToolStripMenuItem.Checked) Then
                                stateTextMsg = _ProgramSettings.GetProgramProperty("Name") & " is paused at " & bp.Name
                                If String.IsNullOrEmpty(bp.FunctionName) = False Then
                                    stateTextMsg &= ", " & bp.FunctionName
                                End If
                                If (_Parent.TraceOutputWindowToolStripMenuItem.Checked) AndAlso rePrintBreakMessage = False Then
                                    _AppObject.debugTraceMessage(stateTextMsg, bp.FileName, bp.FileLine, -1, True)
                                End If
                                If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) AndAlso rePrintBreakMessage = False Then
                                    _AppObject.debugTextMsgMessage(stateTextMsg, bp.FileName, bp.FileLine, -1)
                                End If
                                If (_Parent.SerialTextAreaToolStripMenuItem.Checked) AndAlso rePrintBreakMessage = False Then
                                    _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") & " Paused" & vbNewLine)
                                    _TextMessageProvider.SerTextHasNewTextInBuffer = True
                                End If

                                Application.DoEvents()
                            End If

                            Try
                                NotifyExtensionsOfDebugState(MicroDebuggerStates.DEBUG_IN_BREAK_STOP)
                            Catch ex4 As Exception
                            End Try

                            ' Jumping happens only on the first report of a pause; repeats leave
                            ' the editor alone.
                            If _Parent.JumpToSourceToolStripMenuItem.Checked Then
                                Try
                                    If (rePrintBreakMessage = False) Then
                                        JumpToSource(bp)
                                        alreadyPointingToSource = True
                                    End If
                                Catch ex3 As Exception
                                    ' not a biggie if this fails
                                End Try
                            Else
                                ' this gos to Arduino.vs.UI (for the break point)
                                If (rePrintBreakMessage = False) Then
                                    If bPrintBreakMessage Then
                                        If (_Parent.AutoContinueToolStripMenuItem.Checked = False) AndAlso String.IsNullOrEmpty(stateTextMsg) Then
                                            If (_Parent.TraceOutputWindowToolStripMenuItem.Checked) Then
                                                _AppObject.debugTraceMessage(stateTextMsg, bp.FileName, bp.FileLine, -1, True)
                                            End If
                                            If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                                                _AppObject.debugTextMsgMessage(stateTextMsg, bp.FileName, bp.FileLine, -1)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            Try
                                ' active the IDE, window , where ever the debugger break message displayed.
                                If Not alreadyPointingToSource And Not rePrintBreakMessage Then
                                    activeWin.Activate()
                                End If

                            Catch ex As Exception
                            End Try

                            ' With auto-continue on, continue is sent straight away.
                            If (_Parent.AutoContinueToolStripMenuItem.Checked) Then
                                Dim jumpToSource As Boolean = _Parent.JumpToSourceToolStripMenuItem.Checked
                                OnAppStartWithDebugClicked()
                            Else
                                Dim transientStatebarRuntimeText As String = stateTextMsg
                                ' Only the paused message gets the status-bar decoration. With
                                ' live view and flag "2", the elapsed pause is McuMillis −
                                ' started, for example 10000 − 500 = 9500, giving "Paused (9500ms)
                                ' …".
                                If (transientStatebarRuntimeText.IndexOf("is paused") > -1) Then
                                    Try
                                        If AppObject.AppSettings.MicroDebugDefaultInBreakLiveView Then
                                            If bp.McuBreakStartedMillis > 0 And bp.McuMillis > 0 Then
                                                Dim currBreakTime As Long = bp.McuMillis - bp.McuBreakStartedMillis

                                                transientStatebarRuntimeText = "Paused (" & currBreakTime.ToString & "ms) " & transientStatebarRuntimeText
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    transientStatebarRuntimeText &= " (press start (f5)/continue or close/disconnect monitor to stop)"
                                End If
                                _Parent.AppObject.SetStatusbarMessage(transientStatebarRuntimeText, True, False, 0, 0, 0)
                            End If
                        Else

                            Try
                                ' A disabled or missing breakpoint that still stopped the board is
                                ' continued at once.
                                OnAppStartWithDebugClicked()
                            Catch
                            End Try

                        End If
                    End If
                End If

                ' Trace points that do not break can still move the editor when "jump to trace
                ' points" is checked. The serial viewer window is brought back afterwards.
                If enabled = True AndAlso alreadyPointingToSource = False AndAlso rePrintBreakMessage = False Then
                    If _Parent.ToolStripJumpToTracePoints.Checked Then
                        JumpToSource(bp)
                        Try
                            _Parent.ParentWindow.Activate()
                        Catch
                        End Try
                    End If
                End If
            Else
                ' errors of this is because the vmps file and brds for this session not in sync
                ' this can happen if the vmps file is updated after compile and break points added/empty/deleted.
                If lastState = False Then
                    ' Reported only when not paused, so repeated packets from a mismatched session
                    ' do not flood the trace.
                    DebugOnErrorUpdate("Unable to locate breakpoint " & iBpNo.ToString) ' give a message then
                End If

            End If

        Catch ex As Exception
            ' Any parsing or UI failure in this handler ends up here with the raw packet text.
            DebugOnErrorUpdate("*Invalid debug data received. Local break-points do not match the remote: " & _Msg)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a session. It resets the I2C report state and the error-box flag, enters debug mode
    ''' and registers itself as the active listener. It then resets the output panes and opens the
    ''' variables window, the built-in viewers and the start-up extensions. Each window is sent
    ''' DEBUG_START, and the menu is rebuilt. Each optional step has its own Try, so one failure
    ''' does not stop the rest.
    ''' </summary>
    Public Sub DebugStart()
        debugVisualizationLoadErrorShown = False
        lastI2cReportText = ""
        ' Backdated one minute so the first I2C report passes the 15-second interval check.
        lastI2cReportTime = Now.AddMinutes(-1)
        onei2cReportComplete = False

        ' initialize trace interface
        Me.InBreakState = False
        Me.InDebugMode = True

        _AppObject.ActiveDebugListener = Me

        ' The pane activated last ends up in front. That is the message pane only when text
        ' messages or a startup pause exist, messages are checked and trace is not; otherwise it
        ' is the trace pane.
        If _bpm.HasTextMessages Or _ProgramSettings.GetDebugProperty("StartUpPause") = "1" Then
            If _Parent.MessageOutputWindowToolStripMenuItem.Checked And Not _Parent.TraceOutputWindowToolStripMenuItem.Checked Then

                _AppObject.DebugTraceWindowPaneActivate()
                _AppObject.DebugTraceWindowPaneReset()
                _AppObject.DebugTextMsgWindowPaneActivate()
                _AppObject.DebugTextMsgWindowPaneReset()

            Else
                _AppObject.DebugTextMsgWindowPaneActivate()
                _AppObject.DebugTextMsgWindowPaneReset()
                _AppObject.DebugTraceWindowPaneActivate()
                _AppObject.DebugTraceWindowPaneReset()
            End If
        Else
            _AppObject.DebugTextMsgWindowPaneActivate()
            _AppObject.DebugTextMsgWindowPaneReset()
            _AppObject.DebugTraceWindowPaneActivate()
            _AppObject.DebugTraceWindowPaneReset()
        End If
        System.Windows.Forms.Application.DoEvents()
        OpenDebugVariablesViewer()
        System.Windows.Forms.Application.DoEvents()
        Try
            _DebugVariablesUI.VariablesContentWindow.OnDebugStart(Me)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
        End Try
        Try
            OpenDigitalPinVisualizerViewer()
            System.Windows.Forms.Application.DoEvents()
        Catch
        End Try

        Try
            OpenAnalogPinVisualizerViewer()
        Catch ex As Exception
        End Try

        Try
            OpenPerformanceMonitorVisualizerViewer()
        Catch ex As Exception
        End Try

        Try

            OpenWhenDebugStartsExtensions()
        Catch ex As Exception

        End Try

        Try
            For Each v In _DebugViewerUserControls.Values
                Try
                    v.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DEBUG_START)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        End Try

        Try

            _Parent.AddOnUserDemandVisualizationsMenuItems()
        Catch ex As Exception
        End Try

        Try
            AppObject.ShowLastStatusbarMessage()
        Catch
        End Try
        Try
            If _Parent.AppObject.AppSettings.MicroTutorialMode OrElse _Parent.AppObject.AppSettings.CompilerVerbose Then

                ' In tutorial or verbose mode, the missed-breakpoint prompt counter is raised once
                ' when breaking is on and no upload just happened; otherwise the JustUploaded flag
                ' is cleared.
                If _ProgramSettings.GetDebugProperty("EnableBreak") = "1" And _Parent.JustUploaded = False And _Parent.UserPromptedMissedBreakPoint = 0 Then
                    _Parent.UserPromptedMissedBreakPoint += 1
                Else
                    _Parent.JustUploaded = False
                End If
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sends DEBUG_STOP to each visualization and hides every window this listener shows, each step
    ''' in its own Try so one failure does not stop the rest.
    ''' </summary>
    Public Sub AppShuttingDown()
        ' if vs is shutting down which can leave ghosts here
        ' lets get rid of the ghosts.
        Try
            For Each v In _DebugViewerUserControls.Values
                Try
                    v.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DEBUG_STOP)
                Catch ex As Exception
                End Try
                Try
                    v.Window.Visible = False
                Catch ex As Exception
                End Try

            Next
        Catch ex As Exception
        End Try
        Try
            _DebugVariablesUI.Window.Visible = False
        Catch ex As Exception
        End Try
        Try
            _Parent.ParentWindow.Visible = False
        Catch ex As Exception
        End Try
    End Sub
    Sub UnHideDebugVariablesViewerIfHiddenByVS()
        If IsNothing(_DebugVariablesUI) = False Then
            _DebugVariablesUI.Window.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' The first call creates the variables window, titled "Expressions on &lt;port&gt;"; later
    ''' calls only re-show it if hidden. The type name contains "variables", which sends
    ''' DebugWindowGet down its watch-expressions path.
    ''' </summary>
    Sub OpenDebugVariablesViewer()
        Application.DoEvents()

        If IsNothing(_DebugVariablesUI) = False Then
            If _DebugVariablesUI.Window.Visible = False Then
                _DebugVariablesUI.Window.Show()
            End If
        Else
            _DebugVariablesUI = DebugWindowGet("Debug Variables Viewer", GetType(MicroDebugVariablesWindow).FullName, "Expressions on " & Caption)
        End If
        Application.DoEvents()
    End Sub

    Private ReadOnly Property RunningKnownBuiltInVisualizationKeyValueList As List(Of MicroDebugDataExtensionAssemblyInfo)
        Get
            If _RunningKnownBuiltInVisualizationKeyValueList Is Nothing Then
                _RunningKnownBuiltInVisualizationKeyValueList = New List(Of MicroDebugDataExtensionAssemblyInfo)
            End If
            Return _RunningKnownBuiltInVisualizationKeyValueList
        End Get
    End Property

    ''' <summary>
    ''' Opens every built-in extension that watches the given special name. The default flags show
    ''' the window without the init call, which DebugStart then follows with DEBUG_START for every
    ''' window.
    ''' </summary>
    Private Sub OpenKnownBuiltInVisualization(forSpecialVarName As String)
        For Each v In RunningKnownBuiltInVisualizationKeyValueList()
            If v.WatchExpressions.IndexOf(forSpecialVarName) > -1 Then
                OpenOrGetVisualizationExtension(v)
            End If
        Next
    End Sub
    Private Sub OpenPerformanceMonitorVisualizerViewer()
        If _ProgramSettings.IncludesFreeMemoryReports Then
            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportFreeMemory")
        End If
    End Sub

    Private Sub OpenAnalogPinVisualizerViewer()
        If _ProgramSettings.IncludesAnalogPinReports Then
            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportAnalog")
        End If
    End Sub

    ''' <summary>
    ''' Extensions that watch all breakpoints are opened and initialised when the session starts.
    ''' </summary>
    Private Sub OpenWhenDebugStartsExtensions()
        For Each v In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList()
            If v.WatchAllBreakpoints = True Then
                OpenOrGetVisualizationExtension(v, False, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Passes noInit True. An open window just receives the values; a missing one is created and
    ''' initialised first, and then receives them.
    ''' </summary>
    Private Sub RefreshWatchAllBreakpointExtensions(sender As Object, varNames As List(Of String), parts() As String)
        Try
            For Each v In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList()
                Try
                    If v.WatchAllBreakpoints = True Then
                        Dim dbg As DebugToolWindowInfo = OpenOrGetVisualizationExtension(v, True, True)
                        If dbg IsNot Nothing Then
                            dbg.UIMicroVisualization.SetExpressionValues(Me, varNames.ToArray(), parts)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds or creates the tool window for an extension, keyed by "assembly:type:lowercase name".
    ''' An open window with noInit returns at once, with no show and no init. Without noInit it is
    ''' re-shown unless the project property VM.DebugExt.&lt;name&gt;.Visible is "0". A new window
    ''' comes from DebugWindowGet. The menu entry is then added, and with isDebugStart the extension
    ''' is initialised and sent DEBUG_START.
    ''' </summary>
    Function OpenOrGetVisualizationExtension(ai As MicroDebugDataExtensionAssemblyInfo, Optional noInit As Boolean = False, Optional ByVal isDebugStart As Boolean = False) As DebugToolWindowInfo
        Try
            Dim xIndex As Integer = DebugViewerUserControls.IndexOfKey(ai.FullAssemblyName & ":" & ai.FullTypeName & ":" & ai.Name.ToLower)
            Dim dbg As DebugToolWindowInfo
            If xIndex > -1 Then
                dbg = DebugViewerUserControls.Values(xIndex)
                dbg.MicroAssemblyInfo = ai
                If noInit Then
                    Return dbg
                End If
                If (_AppObject.GetProjectStringProperty("VM.DebugExt." & ai.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0") Then
                    dbg.Window.Show()
                End If
            Else
                dbg = DebugWindowGet(ai.Name, ai.FullTypeName, ai.Caption & " " & Caption, , ai.FullAssemblyName, ai)
                DebugViewerUserControls.Add(ai.FullAssemblyName & ":" & ai.FullTypeName & ":" & ai.Name.ToLower(), dbg)
            End If
            _AppObject.UIYield()
            Try
                _Parent.AddVisualizationMenu(dbg)
            Catch
            End Try

            If isDebugStart Then
                Try
                    dbg.UIMicroVisualization.NotifyDebugInit(Me, _ProgramSettings, dbg.MicroAssemblyInfo, Helper.VSPackage)
                Catch ex As Exception

                End Try
                Try
                    dbg.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DEBUG_START)
                Catch ex As Exception
                End Try
            End If

            _AppObject.UIYield()
            Return dbg
        Catch ex As Exception
            ' Disabling the extension stops DebugOnTraceUpdate from trying it again on later hits.
            ai.HasError = True
            ai.Enabled = False
            ' At most one error box per session, because DebugStart clears this flag and
            ' DebugWindowGet sets it too.
            If (debugVisualizationLoadErrorShown = False) Then
                MsgBox("Unable to load debugger visualization: " & ai.FullAssemblyName & ":" & ai.Name & vbNewLine & ex.Message)
                debugVisualizationLoadErrorShown = True
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Previous I2C list and time, used by OnDebugI2CDeviceListReceived to skip unchanged or
    ''' too-frequent reports.
    ''' </summary>
    Private lastI2cReportText As String = ""
    Private lastI2cReportTime As DateTime = Now.AddMinutes(-1)
    Private debugVisualizationLoadErrorShown As Boolean = False

    Sub OpenDigitalPinVisualizerViewer()
        If _ProgramSettings.IncludesDigitalPinReports Then
            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportDigital")
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Sends DEBUG_PAUSED to every window; any failure is ignored.
    ''' </summary>
    Public Sub DebugPause()
        Try
            For Each v In _DebugViewerUserControls.Values
                Try
                    v.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DEBUG_PAUSED)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Ends a session. It writes the exit line only if a session was active, and clears both state
    ''' flags. The variables window is hidden on its UI thread. Extensions are stopped and hidden
    ''' unless the IDE is shutting down, and finally the listener is unregistered.
    ''' </summary>
    Public Sub DebugStop()
        Try
            If Me.InDebugMode Then
                _AppObject.debugTraceMessage("Debugging has exited")
            End If

        Catch ex2 As Exception
        End Try

        Me.InBreakState = False
        Me.InDebugMode = False

        If _DebugVariablesUI IsNot Nothing Then
            Try
                _DebugVariablesUI.SafeHideToolWindow()
            Catch
            End Try
        End If

        Try
            For Each v In _DebugViewerUserControls.Values
                Try
                    If Not _AppObject.IsShuttingDown Then
                        Try
                            v.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DEBUG_STOP)
                            v.SafeHideToolWindow()
                        Catch ex As Exception
                        End Try

                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Try
            _AppObject.ActiveDebugListener = Nothing
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The port name is used both in window titles and as the config key for window GUIDs.
    ''' </summary>
    Public ReadOnly Property Caption As String
        Get
            Return _Parent.PortName
        End Get
    End Property

    ''' <summary>
    ''' The port is captured once here, so AttachedToPort does not follow later port changes on the
    ''' parent.
    ''' </summary>
    Public Sub New(parent As SerialViewer, TextMessageProvider As SerialViewer)

        _Parent = parent
        AttachedToPort = _Parent.PortName

        _AppObject = parent.AppObject
        _TextMessageProvider = TextMessageProvider
    End Sub
    Private _forceDTR As Boolean
    Friend ReadOnly Property ForceDTR As Boolean
        Get
            Return _forceDTR
        End Get
    End Property

    ''' <summary>
    ''' Loads the debug settings for a project and rebuilds the breakpoint manager. It works out the
    ''' DTR and port/speed rules and refreshes the built-in report extensions. Apart from resetting
    ''' break state, it does nothing unless the external paid-options flag is set.
    ''' </summary>
    Friend Sub LoadDebugSymbolsOfProject(Optional oProject As Project = Nothing)

        ' reset everything as if new
        Me.InBreakState = False
        ' this should be limited to paying users only.
        If TorneZaAPI.SketchBase.SupportPaidSerialViewerOptions Then

            HasSymbols = False
            ' The optional argument overrides the project chosen for build. With neither set,
            ' nothing further is loaded.
            _Project = _AppObject.VMProjectToBuild
            'via threading this asserts null ref exception is the setproject code below crashes
            'so to save us ignore the project = null to keep going.

            If Not oProject Is Nothing Then
                _Project = oProject
            End If
            If Not _Project Is Nothing Then
                ' get program settings for load time debug settings.
                Dim Program As ProgramConfiguration.ProgramSettings = New ProgramConfiguration.ProgramSettings(_AppObject.GetSketchFullName(_Project), "Upload")
                _ProgramSettings = Program

                ' A settings file that was just created holds no debug data, so the method exits
                ' before the breakpoint manager is rebuilt.
                If Program.SettingsIsNew Then
                    HasSymbols = False
                    Exit Sub
                End If

                ' The default is "Serial". A board id containing "STM_" switches it to "Serial1",
                ' and an explicit vm.debug.main_port_name overrides both.
                Dim serialPortSymbolNeeded As String = "Serial"
                '3rd party STM32 cores have a different serial
                If _ProgramSettings.GetBoardProperty("build.board").IndexOf("STM_") > -1 Then
                    serialPortSymbolNeeded = "Serial1" ' redirected Serial mapped to Serial1
                End If
                If _ProgramSettings.GetBoardProperty("vm.debug.main_port_name") <> "" Then
                    serialPortSymbolNeeded = _ProgramSettings.GetBoardProperty("vm.debug.main_port_name")
                End If

                ' DTR is forced only when the app setting is on, the StartUpDelayOrDtrEnabled
                ' property is not "0", and the remote port is empty or is the main port. The board
                ' property serial.disableDTR = "true" turns it off in every case.
                If AppObject.AppSettings.MicroDebugDefaultDebugDelayOrDTR Then
                    If (_ProgramSettings.GetDebugProperty("StartUpDelayOrDtrEnabled") <> "0") And ((_ProgramSettings.GetDebugProperty("RemotePort") = "") Or (_ProgramSettings.GetDebugProperty("RemotePort") = serialPortSymbolNeeded)) Then
                        ' delay is enabled, we can do or DTR
                        _forceDTR = True
                    Else
                        _forceDTR = False
                    End If
                Else
                    _forceDTR = False
                End If

                If _ProgramSettings.GetBoardProperty("serial.disableDTR") = "true" Then
                    _forceDTR = False
                End If

                LocalDebugPortSpecificPort = _ProgramSettings.GetDebugProperty("LocalPort")
                ' Symbols aimed at another port leave this listener without symbols and without a
                ' new breakpoint manager.
                If Not String.IsNullOrEmpty(LocalDebugPortSpecificPort) And LocalDebugPortSpecificPort <> ParentSerialViewer.PortName Then
                    ' symbols aiming at another port/terminal/serialviewer
                    HasSymbols = False
                    Exit Sub
                End If
                LocalDebugPortSpecificSpeed = _ProgramSettings.GetDebugProperty("LocalPortSpeed")

                ' lets try faith, alas serial port might be alien to our speed except when debug symbols come with their own speed
                If LocalDebugPortSpecificSpeed = "" Then ' faith or something from the program settings..
                    Dim LocalDebugPortSpecificSpeedToOpen As String = _ProgramSettings.GetDebugProperty("RemotePortSpeedWrittenToDebugSource")
                    If (LocalDebugPortSpecificSpeedToOpen <> "") Then
                        LocalDebugPortSpecificSpeed = LocalDebugPortSpecificSpeedToOpen
                    Else
                        ' we should get speed from the user, the IDE, as there is no faithful source of state to draw from.
                    End If
                End If

                _bpm = New BreakPointManager.BreakPointManager(Program)

                ' Index order: 0 I2C, 1 digital, 2 analog, 3 free memory, matching the positions
                ' of values in automatic report packets.
                AutomaticReportSpecialVarNames = New List(Of String)
                AutomaticReportSpecialVarNames.Add("@ReportI2C")
                AutomaticReportSpecialVarNames.Add("@ReportDigital")
                AutomaticReportSpecialVarNames.Add("@ReportAnalog")
                AutomaticReportSpecialVarNames.Add("@ReportFreeMemory")

                Try
                    RunningKnownBuiltInVisualizationKeyValueList().Clear()
                    RunningKnownBuiltInVisualizationKeyValueList().AddRange(
                    MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(AutomaticReportSpecialVarNames))
                Catch ex2 As Exception
                    MsgBox("Unable to find Nimbus Tools automatic debug visualizations" & vbNewLine & vbNewLine & ex2.Message)
                End Try

                ' Symbols count only when the program was built with debug included; otherwise
                ' HasSymbols stays False.
                If Program.IncludeDebug = True Then
                    HasSymbols = True
                End If

            End If
        End If

    End Sub



    Private _debugVersionOnBoard As String = "Unknown"
    Private Property DebugVersionOnBoard As String
        Get
            Return _debugVersionOnBoard
        End Get
        Set(value As String)
            _debugVersionOnBoard = value
        End Set
    End Property

    Private WaitingForDebugContinueConfirmationTime As DateTime

    ''' <summary>
    ''' Returns True when the request was handled. While paused, it writes "c" to the parent's
    ''' serial port, sends DEBUG_CONTINUED, and waits 50 ms. In debug mode but not paused it only
    ''' shows a tutorial hint. Outside debug mode it returns False. InBreakState is cleared by the
    ''' continue notification, not here, and on an error.
    ''' </summary>
    Friend Function OnAppStartWithDebugClicked() As Boolean
        Try
            If InDebugMode And InBreakState Then
                ' only used if debugg is enabled for vm
                _Parent.SerialPort.Write("c")
                NotifyExtensionsOfDebugState(MicroDebuggerStates.DEBUG_CONTINUED)
                System.Threading.Thread.Sleep(50) ' avoid excessive writes to IDE
                Return True
            Else
                If InDebugMode Then
                    If AppObject.AppSettings.MicroTutorialMode Then
                        _AppObject.debugTextMsgMessage("Disconnect or press Ctrl+F5 or the blue square to stop debugging")
                    End If
                    Return True
                End If
            End If

        Catch ex As Exception
            InBreakState = False
            AppObject.traceMessage("App start was clicked but we encountered an error processing the request" & vbNewLine & ex.Message)
        End Try
        Return False
    End Function

    Private onei2cReportComplete As Boolean = False

    ''' <summary>
    ''' Handles the board's confirmation that it is running again. It clears break state, the status
    ''' bar and the source highlight. With auto-continue and no force, it only echoes the last
    ''' output. Otherwise it prints "&lt;name&gt; Running" to the checked outputs, unless the last
    ''' stop was not enabled for messages or all breakpoints are disabled, and then echoes.
    ''' </summary>
    Friend Sub OnDebugContinueNotificationReceived(Optional bForce As Boolean = False, Optional SupressMsg As Boolean = False)
        Try
            If LastBPWasEnabledForMessages = False Then
                SupressMsg = True
            End If
            LastBPWasEnabledForMessages = False
            InBreakState = False
            AppObject.ClearStatusbarMessage()
            SwitchOffCodeSelectedText()

            If (_Parent.AutoContinueToolStripMenuItem.Checked) And bForce = False Then
                _Parent.DoEchoLast()
            Else
                If (SupressMsg = False) Then
                    If (_Parent.AutoContinueToolStripMenuItem.Checked = False) Then

                        Dim runningMessage As String = _ProgramSettings.GetProgramProperty("Name") & " Running"
                        If _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked = False Then
                            If (_Parent.TraceOutputWindowToolStripMenuItem.Checked) Then
                                _AppObject.debugTraceMessage(runningMessage)
                            End If
                            If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                                _AppObject.debugTextMsgMessage(runningMessage)
                            End If
                            If (_Parent.SerialTextAreaToolStripMenuItem.Checked) Then
                                _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") & " Running" & vbNewLine)
                                _TextMessageProvider.SerTextHasNewTextInBuffer = True
                            End If
                        End If
                    End If
                End If ' supress
                _Parent.DoEchoLast()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Routes an automatic report, whose parts are indexed like AutomaticReportSpecialVarNames.
    ''' Built-in extensions whose watched names all have empty parts are skipped; those without
    ''' watch expressions always receive data. Open windows are reused; missing ones are created but
    ''' not initialised.
    ''' </summary>
    Friend Sub OnAutomaticReportDataReceived(parts() As String)
        If parts.Length > 0 Then
            ' The I2C part is handled only until a non-empty list has arrived; after that, I2C
            ' reports stop for the session, because DebugStart is the only place that clears this
            ' flag.
            If Not onei2cReportComplete Then
                If Not String.IsNullOrEmpty(parts(0).Trim()) Then
                    onei2cReportComplete = True
                End If
                If _ProgramSettings.GetDebugProperty("AutoReportI2CScan") = "1" Then
                    OnDebugI2CDeviceListReceived(parts(0))
                End If
            End If

            For Each v In RunningKnownBuiltInVisualizationKeyValueList()
                If v.WatchExpressions.Count > 0 Then
                    Dim varIndex As Integer = 0
                    Dim hasValue As Object = False
                    For Each expression In v.WatchExpressions
                        varIndex = AutomaticReportSpecialVarNames.IndexOf(expression)
                        If varIndex <> -1 AndAlso parts.Length > varIndex AndAlso Not String.IsNullOrEmpty(parts(varIndex)) Then
                            hasValue = True
                        End If
                    Next
                    If hasValue = False Then
                        Continue For
                    End If
                End If
                Try
                    Dim dbg As DebugToolWindowInfo = OpenOrGetVisualizationExtension(v, True, False)
                    If dbg IsNot Nothing Then
                        dbg.UIMicroVisualization.SetExpressionValues(Me, AutomaticReportSpecialVarNames.ToArray(), parts)
                    End If
                Catch ex As Exception
                End Try
            Next

            RefreshWatchAllBreakpointExtensions(Me, AutomaticReportSpecialVarNames, parts)
        End If
    End Sub

    ''' <summary>
    ''' Formats a ":"-separated address list; surrounding colons are trimmed, so ":0x3C:0x68:"
    ''' counts 2 devices. An empty list prints "found = 0". The trace pane repeats an unchanged list
    ''' only every 15 seconds; the message pane and text area print only on change.
    ''' </summary>
    Friend Sub OnDebugI2CDeviceListReceived(ByRef xItems As String)
        Dim reportText As Object = ""
        Dim trimmedItems As Object = xItems.Trim()
        If Not String.IsNullOrEmpty(trimmedItems) Then
            Dim addresses As String() = xItems.Trim(":".ToCharArray()).Split(":")
            reportText += "I2C devices found = " & addresses.Length.ToString()
            reportText += vbNewLine & vbTab & vbTab & "address: " & String.Join(vbNewLine & "i2c=", addresses)
        Else
            reportText += "I2C devices found = 0"
        End If

        If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
            If lastI2cReportText <> trimmedItems Or (Now - lastI2cReportTime).TotalSeconds >= iscTraceReportFrequencySeconds Then
                _AppObject.debugTraceMessage(reportText)
                lastI2cReportTime = Now
            End If
        End If
        If _Parent.MessageOutputWindowToolStripMenuItem.Checked AndAlso lastI2cReportText <> trimmedItems Then
            _AppObject.debugTextMsgMessage(reportText)
        End If
        If _Parent.SerialTextAreaToolStripMenuItem.Checked AndAlso lastI2cReportText <> trimmedItems Then
            _TextMessageProvider.SerTextBuffer_Append(reportText + vbNewLine)
            _TextMessageProvider.SerTextHasNewTextInBuffer = True
        End If
        ' Updated last, so all three outputs compared against the previous list.
        If lastI2cReportText <> trimmedItems Then
            lastI2cReportText = trimmedItems
        End If
    End Sub

    ''' <summary>
    ''' Handles the board's start announcement. It enters debug mode, records the version and prints
    ''' the start-up message. With StartUpPause "1" it puts the prompt on the status bar and enters
    ''' break state with no breakpoint, so F5 sends continue.
    ''' </summary>
    Friend Sub OnDebugVersionNotificationReceived(xDebugVersionOnBoard As String)
        SwitchOffCodeSelectedText()
        InBreakState = False
        InDebugMode = True
        Try
            _AppObject.debugTraceMessage("Program Running '" & _ProgramSettings.GetProgramProperty("Name") & "'")
            DebugVersionOnBoard = xDebugVersionOnBoard
            Dim startUpMessage As String = _ProgramSettings.GetDebugProperty("StartUpMessage")
            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTraceMessage(startUpMessage)
            End If
            If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTextMsgMessage(startUpMessage)
            End If
            If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                _TextMessageProvider.SerTextBuffer_Append(startUpMessage & vbNewLine)
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If

            If _ProgramSettings.GetDebugProperty("StartUpPause") = "1" Then
                startUpMessage = _ProgramSettings.GetProgramProperty("Name") & " - Press 'Debug Start' (F5 to continue)"
                _AppObject.SetStatusbarMessage(startUpMessage, True, False, 0, 0, 0)
                Try
                    If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                        _AppObject.debugTraceMessage(startUpMessage)
                    End If
                    If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
                        _AppObject.debugTextMsgMessage(startUpMessage)
                    End If
                    If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                        _TextMessageProvider.SerTextBuffer_Append(startUpMessage & vbNewLine)
                        _TextMessageProvider.SerTextHasNewTextInBuffer = True
                    End If
                Catch ex As Exception
                End Try
                LastRuntimeBreakPointInBreak = Nothing
                InBreakState = True
                NotifyExtensionsOfDebugState(MicroDebuggerStates.DEBUG_IN_BREAK_STOP)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each window gets the state in its own Try. The variables window has no visualization
    ''' interface, so its null call is swallowed here.
    ''' </summary>
    Private Sub NotifyExtensionsOfDebugState(state As Integer)
        Try
            For Each v In _DebugViewerUserControls.Values
                Try
                    v.UIMicroVisualization.SetDebugState(Me, state)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the caret to the first column without selecting, which removes the line highlight,
    ''' then forgets the selection so later calls do nothing.
    ''' </summary>
    Private Sub SwitchOffCodeSelectedText()
        Try
            If Not LastProjectItemSelection Is Nothing Then
                LastProjectItemSelection.StartOfLine(EnvDTE.vsStartOfLineOptions.vsStartOfLineOptionsFirstColumn, False)
                LastProjectItemSelection = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub InitDebugWindowManager()
    End Sub

    ''' <summary>
    ''' Creates a hosted tool window with a GUID stored per window name and port in user config, so
    ''' the same window identity returns in later sessions. A type name containing "variables" uses
    ''' the watch-expressions window. Any other type is loaded from an assembly, instantiated and
    ''' hosted as a visualizer. Errors show one box per session and are rethrown to the caller.
    ''' </summary>
    Friend Function DebugWindowGet(ByRef name As String, ByRef wTypeString As String, ByRef Caption As String, Optional oAssembly As Reflection.Assembly = Nothing, Optional sAssemblyPath As String = "", Optional AssemblyInfo As MicroDebugDataExtensionAssemblyInfo = Nothing) As DebugToolWindowInfo
        Dim wins As Windows2 = _AppObject.AppObject.Windows

        ' With no path and no assembly given, the location of the executing assembly is used.
        sAssemblyPath = If(String.IsNullOrEmpty(sAssemblyPath), If(oAssembly Is Nothing, Reflection.Assembly.GetExecutingAssembly().Location, oAssembly.Location), sAssemblyPath)
        Dim windowGuid As String = AddInShared.UserConfigSettings.[Get](name, _Parent.PortName, "")

        If windowGuid = "" Then
            windowGuid = System.Guid.NewGuid.ToString()
            AddInShared.UserConfigSettings.[Set](name, _Parent.PortName, windowGuid)
        End If

        Try

            Dim o As Object
            Dim oControl As Object = Nothing
            If wTypeString.ToLower().Contains("variables") Then
                oControl = Nothing
                o = Helper.VSPackage.CreateToolWindowMicroDebugWatchExpressions(Caption, "{" & windowGuid & "}", oControl)
            Else
                ' Assembly.LoadFrom and GetType return Nothing for an unknown type name, and then
                ' CreateInstance throws, which ends in the catch below.
                Dim t As Type = Reflection.Assembly.LoadFrom(sAssemblyPath).GetType(wTypeString)
                oControl = Activator.CreateInstance(t)

                o = Helper.VSPackage.CreateToolWindowMicroDebugVisualizer(Caption, "{" & windowGuid & "}", oControl, t)
                Try
                    ' Late-bound; a control without this property is ignored.
                    oControl.VMRuntimePackage = Helper.VSPackage
                Catch
                End Try
                ' Falls back to a plain tool window when the visualizer factory returns Nothing.
                If o Is Nothing Then o = Helper.VSPackage.CreateToolWindow2(Caption, "{" & windowGuid & "}", oControl)
            End If
            Dim dbg As DebugToolWindowInfo = New DebugToolWindowInfo(o, oControl)
            If AssemblyInfo IsNot Nothing Then
                dbg.MicroAssemblyInfo = AssemblyInfo
                ' Extension windows stay hidden when the project property
                ' VM.DebugExt.<name>.Visible is "0"; windows created without extension info are
                ' always shown.
                If (_AppObject.GetProjectStringProperty("VM.DebugExt." & AssemblyInfo.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0") Then
                    dbg.Window.Show()
                End If
            Else
                dbg.Window.Show()
            End If
            Return dbg

        Catch ex As Exception
            If debugVisualizationLoadErrorShown = False Then
                Dim msg As String = ""
                If ex.GetBaseException() IsNot Nothing Then
                    msg = ex.GetBaseException().Message
                End If

                MsgBox("Nimbus Tools was unable to load a debugger extension" & vbNewLine &
                       "Assembly: " & sAssemblyPath & vbNewLine &
                       "Type: " & wTypeString & vbNewLine &
                       msg & vbNewLine &
                       ex.Message)
                debugVisualizationLoadErrorShown = True
            End If
            Throw ex
        End Try
    End Function
End Class
