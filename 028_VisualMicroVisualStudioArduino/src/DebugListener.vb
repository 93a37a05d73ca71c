' Runs a serial-port debugging session for a microcontroller program. It loads the project's
' breakpoint and debug settings, decodes the breakpoint and report packets that arrive from the
' board, and sends the results to the IDE's trace and message panes, the serial viewer's text
' buffer and a set of variable and visualization tool windows. The owning SerialViewer supplies
' the port, the menu check states that pick each output, and the serial port used to send the
' continue command. LoadDebugSymbolsOfProject must run before packets arrive, because it creates
' the breakpoint manager, the program settings and the built-in visualization list that the
' handlers read. A session then goes DebugStart, packets and continue notifications, then
' DebugStop, with InDebugMode and InBreakState carrying state between those calls; extension
' windows are cached so each one is created only once per listener.
Imports EnvDTE
Imports Visual.Micro
Imports Visual.Micro.BreakPointManager
Imports Visual.Micro.Debugger.Extensions
Imports Visual.Micro.ProgramConfiguration

Public Class DebugListener

#Region "Constructor"

    ''' <summary>
    ''' The parent and the text provider share a type but are kept apart, so text output can go to a
    ''' different viewer. AttachedToPort keeps the port name as it was at construction, while
    ''' Caption always reads the parent's current port name.
    ''' </summary>
    Public Sub New(ByVal parent As SerialViewer, ByVal TextMessageProvider As SerialViewer)
        _Parent = parent
        AttachedToPort = _Parent.PortName
        _AppObject = parent.AppObject
        _TextMessageProvider = TextMessageProvider
    End Sub

#End Region

#Region "Event Handling"

    Friend Sub OnWindowHiding()
        Dim bSafeDebugMode As Boolean = IsNothing(_DebugVariablesUI)
    End Sub

    ''' <summary>
    ''' Writes the hit to the outputs and then pushes variable values to the tool windows. A repeat
    ''' hit, one that arrives while the listener is already paused, skips the trace and text lines
    ''' but still updates the variable windows. This is what gives the in-break live view.
    ''' </summary>
    Private Sub DebugOnTraceUpdate(ByVal bp As Global.Visual.Micro.BreakPointManager.BreakPoint, Optional ByVal isRepeatBreakpoint As Boolean = False)
        If Not isRepeatBreakpoint Then
            Dim TraceStats = ""
            ' Perf stats appear only when the setting is on and both break timestamps are
            ' non-zero. Those timestamps are filled only by packets whose special tag is "1" or
            ' "2".
            If AppObject.AppSettings.MicroDebugDefaultPerfStats AndAlso (bp.McuBreakPrevMillis > 0 And bp.McuBreakStartedMillis > 0) Then
                Dim appUptime As TimeSpan = TimeSpan.FromMilliseconds(bp.McuMillis)
                Dim runTime As Object
                ' The format picks units by uptime. For example, McuMillis 10000 gives 0 hours and
                ' 0 minutes, so it uses the seconds form "10s:000ms". 3,700,000 ms would give
                ' "01h:01m:40s". The unused format arguments are ignored by String.Format.
                If appUptime.Hours > 0 Then
                    runTime = String.Format("{0:D2}h:{1:D2}m:{2:D2}s", appUptime.Hours, appUptime.Minutes, appUptime.Seconds, appUptime.Milliseconds)
                ElseIf appUptime.Minutes > 0 Then
                    runTime = String.Format("{1:D2}m:{2:D2}s", appUptime.Hours, appUptime.Minutes, appUptime.Seconds, appUptime.Milliseconds)
                Else
                    runTime = String.Format("{2:D2}s:{3:D3}ms", appUptime.Hours, appUptime.Minutes, appUptime.Seconds, appUptime.Milliseconds)
                End If
                ' perf is the started value minus the previous value. For a tag "2" packet with
                ' millis 10000, current 400 and prev 150, the stored values are 9600 and 9450, so
                ' this shows "perf:150ms", which is the prev figure the board sent.
                TraceStats &= String.Format("[up:{0} perf:{1}ms]", runTime, bp.McuBreakStartedMillis - bp.McuBreakPrevMillis)
            End If
            ' Breakpoints that pause are reported with the error flag; trace-only breakpoints
            ' (BreakWhenHit False) are not.
            Dim isError As Boolean = True
            If bp.BreakWhenHit = False Then
                isError = False
            End If
            _AppObject.debugTraceMessage(Date.Now.ToString("HH:mm:ss.fff") & " " & TraceStats & "   " & bp.PreProcessedTraceMsgFinal, bp.FileName, bp.FileLine, -1, isError)
        End If

        ' A text message is emitted once per first report, to every output whose menu item is
        ' checked. The trace-pane copy is indented so it sits under the timestamped trace line
        ' written above.
        If Not isRepeatBreakpoint AndAlso bp.MessageTextType <> BreakPointMessageTextTypes.None Then
            Dim p As String = bp.PreProcessedTextMsgFinal
            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTraceMessage("   " & p, bp.FileName, bp.FileLine, -1, True)
            End If

            If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                _AppObject.debugTextMsgMessage(p, bp.FileName, bp.FileLine, -1)
            End If
            If (_Parent.SerialTextAreaToolStripMenuItem.Checked) Then
                _TextMessageProvider.SerTextBuffer_Append(p & vbNewLine)
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If
        End If

        ' The variables window is assumed to exist here; if it does not, the exception is caught
        ' and reported as a failed variable update for this breakpoint index.
        If bp.Variables.Count > 0 Then
            Try
                _DebugVariablesUI.VariablesContentWindow.OnDebugVariableMsgReceived(bp)
                If bp.RequiredExtensionList IsNot Nothing Then
                    For Each micodebugExtensionsAssemblyInfo In bp.RequiredExtensionList
                        If micodebugExtensionsAssemblyInfo.Enabled Then
                            ' On the first hit of a breakpoint (LastHitCounter = 1) the extension
                            ' is fully shown and initialised as a debug start. On later hits it is
                            ' only fetched from the cache, with no re-show or re-init.
                            Dim microDebugVisual = OpenOrGetVisualizationExtension(micodebugExtensionsAssemblyInfo, CBool(IIf(bp.LastHitCounter = 1, False, True)), CBool(IIf(bp.LastHitCounter = 1, True, False)))
                            If microDebugVisual IsNot Nothing AndAlso microDebugVisual.UIMicroVisualization IsNot Nothing Then
                                microDebugVisual.UIMicroVisualization.SetExpressionValues(Me, bp.VariableNames.ToArray, bp.LastHitVariableArgs)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                DebugOnErrorUpdate("Unable to update debugger variables " & bp.Index.ToString & vbNewLine & ex.Message)
            End Try
        End If

        ' Extensions that watch every breakpoint are refreshed for each packet that reaches here,
        ' even when this breakpoint has no variables. Their failures are ignored so they cannot
        ' stop packet handling.
        Try
            RefreshWatchAllBreakpointExtensions(Me, bp.VariableNames, bp.LastHitVariableArgs)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' All decode and update failures are sent to the trace pane with a fixed prefix rather than
    ''' shown as dialogs.
    ''' </summary>
    Private Sub DebugOnErrorUpdate(ByVal s As String)
        _AppObject.debugTraceMessage("Trace Error: " & s)
    End Sub

    Private Sub DebugOnVariableUpdate(ByVal varName As String, ByVal value As Object)
        _AppObject.debugTraceMessage("Variable: " & varName & Chr(9) & value.ToString)
    End Sub

    ''' <summary>
    ''' Opens the breakpoint's file in the editor if it is not already open, brings it to the front,
    ''' and selects the breakpoint line. The selection is remembered so SwitchOffCodeSelectedText
    ''' can collapse it when execution continues. Every failure, including a file not found in the
    ''' project, is silently ignored.
    ''' </summary>
    Friend Sub JumpToSource(ByVal bp As Global.Visual.Micro.BreakPointManager.BreakPoint)

        Dim row As Integer = 0
        Try
            Dim projItem As EnvDTE.ProjectItem = AddInApp.FindProjectItem(_Project, bp.FileName)
            If projItem IsNot Nothing Then
                ' The document is opened only when it is not already open in the given view, so an
                ' open editor is reused rather than duplicated.
                If Not projItem.IsOpen("{FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF}") Then
                    projItem.Open("{00000000-0000-0000-0000-000000000000}")
                End If
                If _Parent.AppObject.AppObject.ActiveDocument IsNot projItem.Document Then
                    projItem.Document.Activate()
                End If
                ' Line numbers of zero or less leave row at 0, so the document is activated but no
                ' line is selected.
                If bp.FileLine > 0 Then row = bp.FileLine
                If row > 0 Then
                    Dim textSelection As EnvDTE.TextSelection = projItem.Document.Selection
                    ' The second argument makes GotoLine select the whole line, which acts as the
                    ' highlight of the paused location.
                    textSelection.GotoLine(row, True)
                    Try
                        AppObject.ShowLastStatusbarMessage()
                    Catch ex As Exception
                    End Try
                    LastProjectItemSelection = textSelection
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub GetDebugIndexWhenDynamic(ByRef bpIndex As Integer)
        'Note: bp indexes through VCCD are not the same as the index we output. We persist the index relative to what is written to disk in the project.
        'only used for output before Arduino 1.6.5 not sure if needed anymore
        Dim fixedId As Integer = 0
        Dim ccdbps As EnvDTE.Breakpoints = _AppObject.AppObject.Debugger.Breakpoints
        Dim ccdIndex As Integer = 0
        Dim bpFileLine = ""
        Dim bpFile = ""

        For Each bp As System.Xml.XmlNode In _ProgramSettings.BreakPoints
            If bp.Attributes("Index").Value.ToString = bpIndex.ToString Then
                bpFileLine = bp.Attributes("FileLine").Value.ToString
                bpFile = bp.Attributes("File").Value.ToString.ToLower
                Exit For
            End If
        Next

        For Each bp As EnvDTE80.Breakpoint2 In ccdbps
            If bpFileLine = bp.FileLine.ToString And bpFile = bp.File.ToString.ToLower Then
                fixedId = (ccdIndex + 1)
                Exit For
            End If
            ccdIndex += 1
        Next
        bpIndex = fixedId
    End Sub

    ''' <summary>
    ''' The selection made by the last JumpToSource; it is cleared once the highlight has been
    ''' collapsed.
    ''' </summary>
    Private LastProjectItemSelection As EnvDTE.TextSelection
    ''' <summary>
    ''' True while the board is paused at a breakpoint, or at the start-up pause. It lets
    ''' OnAppStartWithDebugClicked send the continue command, and it marks repeat hits.
    ''' </summary>
    Public InBreakState As Boolean = False
    ''' <summary>
    ''' The last breakpoint that was decoded; it is set to Nothing for the start-up pause, which has
    ''' no breakpoint.
    ''' </summary>
    Public LastRuntimeBreakPointInBreak As Global.Visual.Micro.BreakPointManager.BreakPoint
    Public InDebugMode As Boolean = False

    ''' <summary>
    ''' Decodes one breakpoint packet. The header before the first '|' is
    ''' "index:tag:millis:current:prev", and everything after it holds the variable values. For
    ''' "3:2:10000:400:150|a|b" the index is 3, the tag is "2" and the values are {"a","b"}. The
    ''' method updates the breakpoint's hit data, then decides from the break preference, the IDE's
    ''' enabled state and the current break state whether to trace, pause, jump to source or
    ''' continue straight away. Any unhandled exception is reported as a mismatch between the local
    ''' and remote breakpoints.
    ''' </summary>
    Public Sub DebugOnNewBreakPointTextPacketArrived(ByRef Msg As String)
        _Msg = Msg
        Dim NewBreakpointStartDate As Date = Date.Now
        Try
            Dim WasInBreakState As Boolean = InBreakState

            Dim splitBangChar As String() = _Msg.Split("|"c)
            Dim initialData As String() = splitBangChar(0).Split(":"c)

            Dim specialTag As String = ""
            Dim bpMillis As String = ""
            Dim bpBreakTimeCurrent As String = ""
            Dim bpBreakTimePrev As String = ""

            Dim bpIndexNum As Integer = 0
            ' A header that does not parse leaves the index at 0, so such packets are dropped here
            ' in the same way as real index-0 packets.
            Int32.TryParse(initialData(0), bpIndexNum)
            If bpIndexNum = 0 Then
                'trap for threaded jtag output.
                Exit Sub
            End If

            ' The header fields after the index are optional; any that are missing stay as empty
            ' strings and later parse to 0.
            If initialData.Count > 1 Then
                specialTag = initialData(1)
            End If

            If initialData.Count > 2 Then
                bpMillis = initialData(2)
            End If

            If initialData.Count > 3 Then
                bpBreakTimeCurrent = initialData(3)
            End If

            If initialData.Count > 4 Then
                bpBreakTimePrev = initialData(4)
            End If

            ' The header length is kept so the variable part can be split again from the raw
            ' message without the header. For the example packet it is 16, so the substring starts
            ' at 17.
            Dim rePacketizedLength As Integer = splitBangChar(0).Length

            'prepare
            Dim EnabledInVM As Boolean = True
            Dim HitUnknownBreakPoint As Boolean = False
            Try
                ' The packet index is also used to look up the IDE's own breakpoint collection. If
                ' the lookup fails, the breakpoint counts as disabled and unknown, and a break
                ' preference later reports it as auto-continued.
                EnabledInVM = CType(_AppObject.AppObject.Debugger.Breakpoints.Item(bpIndexNum), EnvDTE80.Breakpoint2).Enabled
                If _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked Then EnabledInVM = False
            Catch ex As Exception
                EnabledInVM = False
                HitUnknownBreakPoint = True
            End Try

            'end prepare

            If bpIndexNum > _bpm.BreakPoints.ChildNodes.Count Then
                ' During a break the board can resend packets, so an out-of-range index is
                ' reported only when the listener was not already paused.
                If Not WasInBreakState Then
                    DebugOnErrorUpdate("Unable to locate breakpoint " & bpIndexNum.ToString)
                End If
                Exit Sub
            End If

            ' Packet indexes are 1-based, while RuntimeBreakPoint takes a 0-based position, hence
            ' the minus one.
            Dim bp As Global.Visual.Micro.BreakPointManager.BreakPoint = _bpm.RuntimeBreakPoint(bpIndexNum - 1)
            LastRuntimeBreakPointInBreak = bp
            bp.LastHitTime = NewBreakpointStartDate
            bp.LastHitCounter += 1
            ' The timing fields are reset for each hit, so a packet without timing data never
            ' shows the figures from an earlier hit.
            bp.McuMillis = 0
            UInt64.TryParse(bpMillis, bp.McuMillis)
            bp.McuBreakStartedMillis = 0UL
            bp.McuBreakPrevMillis = 0UL
            Try
                ' Tag "2" sends durations and turns them into absolute times. With millis 10000,
                ' current 400 and prev 150, started becomes 10000-400 = 9600 and prev becomes
                ' 9600-150 = 9450. Tag "1" sends the two times as they are. Any error during this
                ' conversion is swallowed.
                If (specialTag = "2") Then
                    UInt64.TryParse(bpBreakTimeCurrent, bp.McuBreakStartedMillis)
                    UInt64.TryParse(bpBreakTimePrev, bp.McuBreakPrevMillis)
                    bp.McuBreakStartedMillis = bp.McuMillis - bp.McuBreakStartedMillis
                    bp.McuBreakPrevMillis = bp.McuBreakStartedMillis - bp.McuBreakPrevMillis
                ElseIf (specialTag = "1") Then
                    UInt64.TryParse(bpBreakTimeCurrent, bp.McuBreakStartedMillis)
                    UInt64.TryParse(bpBreakTimePrev, bp.McuBreakPrevMillis)
                End If
            Catch
            End Try
            bp.LastHitPacket = _Msg
            bp.LastHitAllArgs = splitBangChar
            ' When variables are present, the re-split drops the header element. For
            ' "3:2:10000:400:150|a|b" the values become {"a","b"}. With no '|', the values stay as
            ' the single header element.
            If splitBangChar.Length > 1 Then
                splitBangChar = _Msg.Substring(rePacketizedLength + 1).Split("|"c)
            End If
            bp.LastHitVariableArgs = splitBangChar

            Dim doBreakPreference = _ProgramSettings.GetDebugProperty("EnableBreak")
            ' A program-level "EnableBreak" setting wins; if it is empty, the global default-pause
            ' setting turns pausing on.
            If String.IsNullOrEmpty(doBreakPreference) AndAlso AppObject.AppSettings.MicroDebugDefaultBreakPause Then doBreakPreference = "1"

            Dim showTraces As Boolean = True
            ' Traces are hidden only when pausing is off and the breakpoint is disabled in the
            ' IDE. So with pausing on, disabled breakpoints still trace.
            If doBreakPreference <> "1" And Not EnabledInVM Then
                showTraces = False
            End If

            Dim doRepeatBreak As Boolean = False
            ' A repeat break is a pausing breakpoint hit again while already paused. For example,
            ' the board resends the packet while it waits for continue.
            If doBreakPreference = "1" AndAlso bp.BreakWhenHit Then
                If WasInBreakState Then
                    doRepeatBreak = True
                End If
            End If

            ' Without live view, repeat packets stop here after updating the hit counters and
            ' values, so no output or window is touched.
            If doRepeatBreak AndAlso Not AppObject.AppSettings.MicroDebugDefaultInBreakLiveView Then Exit Sub

            If showTraces Then DebugOnTraceUpdate(bp, doRepeatBreak)

            'actions
            Dim activeWindow As EnvDTE.Window = _Parent.AppObject.AppObject.ActiveWindow
            Dim TraceMessage As String = ""
            Dim DidJumpToSource As Boolean = False
            ' Records that this hit may print the "Running" message when the continue arrives.
            ' OnDebugContinueNotificationReceived reads this flag and then clears it.
            If Not _Parent.AutoContinueToolStripMenuItem.Checked AndAlso EnabledInVM Then
                LastBPWasEnabledForMessages = True
            End If

            If doBreakPreference = "1" Then
                ' An unknown breakpoint keeps the decoded data but is announced as auto-continued.
                ' The continue itself is sent by the disabled-breakpoint path further down.
                If HitUnknownBreakPoint Then
                    Try
                        TraceMessage = String.Format("{0} missing breakpoint, auto continued at {1}", _ProgramSettings.GetProgramProperty("Name"), bp.Name)
                        If Not String.IsNullOrEmpty(bp.FunctionName) Then TraceMessage &= ", " & bp.FunctionName
                        _AppObject.debugTraceMessage(TraceMessage, bp.FileName, bp.FileLine, -1, True)
                    Catch ex As Exception
                    End Try
                End If

                If bp.BreakWhenHit Then
                    ' InBreakState is set before the enabled check, so the immediate continue for
                    ' a disabled breakpoint passes the break-state test in
                    ' OnAppStartWithDebugClicked and really sends the command.
                    InBreakState = True

                    If EnabledInVM Then

                        If Not _Parent.AutoContinueToolStripMenuItem.Checked Then
                            TraceMessage = _ProgramSettings.GetProgramProperty("Name") & " is paused at " & bp.Name
                            If Not String.IsNullOrEmpty(bp.FunctionName) Then TraceMessage &= ", " & bp.FunctionName
                            If _Parent.TraceOutputWindowToolStripMenuItem.Checked AndAlso Not doRepeatBreak Then
                                _AppObject.debugTraceMessage(TraceMessage, bp.FileName, bp.FileLine, -1, True)
                            End If

                            If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) AndAlso Not doRepeatBreak Then
                                ' Write to the debug buffer.
                                _AppObject.debugTextMsgMessage(TraceMessage, bp.FileName, bp.FileLine, -1)
                            End If
                            If (_Parent.SerialTextAreaToolStripMenuItem.Checked) AndAlso Not doRepeatBreak Then
                                ' Write to the serial buffer.
                                _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") & " Paused" & vbNewLine)
                                _TextMessageProvider.SerTextHasNewTextInBuffer = True
                            End If

                            ' Lets the UI paint the pause messages before the window and focus
                            ' changes that follow.
                            Application.DoEvents()
                        End If

                        Try
                            NotifyExtensionsOfDebugState(MicroDebuggerStates.InBreak)
                        Catch ex As Exception
                        End Try

                        ' Jumping to source happens only on the first hit of a pause; repeat
                        ' packets leave the editor where the user has moved it.
                        If _Parent.JumpToSourceToolStripMenuItem.Checked Then
                            Try
                                If Not doRepeatBreak Then
                                    JumpToSource(bp)
                                    DidJumpToSource = True
                                End If
                            Catch ex As Exception
                            End Try
                        Else
                            If Not doRepeatBreak Then
                                If showTraces AndAlso Not _Parent.AutoContinueToolStripMenuItem.Checked AndAlso String.IsNullOrEmpty(TraceMessage) Then
                                    If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                                        _AppObject.debugTraceMessage(TraceMessage, bp.FileName, bp.FileLine, -1, True)
                                    End If
                                    If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                                        ' Write to the debug buffer.
                                        _AppObject.debugTextMsgMessage(TraceMessage, bp.FileName, bp.FileLine, -1)
                                    End If
                                End If
                            End If
                        End If
                        Try
                            ' When no jump was made, focus goes back to the window that was active
                            ' when the packet arrived, so the pause does not steal focus.
                            If DidJumpToSource = False And (Not doRepeatBreak) Then activeWindow.Activate()
                        Catch ex As Exception
                        End Try

                        ' In auto-continue mode the board is resumed at once. Otherwise the pause
                        ' is shown in the status bar until the user continues.
                        If _Parent.AutoContinueToolStripMenuItem.Checked Then
                            OnAppStartWithDebugClicked()
                        Else
                            Dim tempStatusMessage = TraceMessage
                            If tempStatusMessage.IndexOf("is paused") > -1 Then
                                Try
                                    ' With live view and timing data, the status shows how long
                                    ' the board has been paused. For example, McuMillis 10000 with
                                    ' a start of 9600 gives "Paused (400ms) ...".
                                    If AppObject.AppSettings.MicroDebugDefaultInBreakLiveView AndAlso (bp.McuBreakStartedMillis > 0 And bp.McuMillis > 0) Then
                                        Dim go As Long = CLng(bp.McuMillis - bp.McuBreakStartedMillis)
                                        tempStatusMessage = "Paused (" & go.ToString & "ms) " & tempStatusMessage
                                    End If
                                Catch ex As Exception
                                End Try
                                tempStatusMessage &= " (press start (f5)/continue or close/disconnect monitor to stop)"
                            End If
                            _Parent.AppObject.SetStatusbarMessage(tempStatusMessage, True, False, 0, 0, 0)
                        End If
                    Else
                        Try
                            ' A pausing breakpoint that is disabled in the IDE is resumed at once,
                            ' so the board does not stay halted on a breakpoint the user switched
                            ' off.
                            OnAppStartWithDebugClicked()
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If

            ' Trace points that did not pause can still move the editor when "jump to trace
            ' points" is checked. Focus then goes back to the viewer's window.
            If EnabledInVM And (Not DidJumpToSource) And (Not doRepeatBreak) Then
                If _Parent.ToolStripJumpToTracePoints.Checked Then
                    JumpToSource(bp)
                    Try
                        _Parent.ParentWindow.Activate()
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            DebugOnErrorUpdate("*Invalid debug data received. Local break-points do not match the remote: " & _Msg)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a session. It resets the per-session flags, registers this listener with the add-in,
    ''' prepares the output panes and opens the variable, built-in and start-up visualization
    ''' windows. Every window step is guarded on its own, so a failing extension cannot stop the
    ''' others or the session.
    ''' </summary>
    Public Sub DebugStart()
        debugVisualizationLoadErrorShown = False
        lastI2cReportText = ""
        ' Setting the last I2C report time a minute back makes the first I2C report of the session
        ' pass the 15-second check and reach the trace pane.
        lastI2cReportTime = Date.Now.AddMinutes(-1)
        onei2cReportComplete = False
        InBreakState = False
        InDebugMode = True
        _AppObject.ActiveDebugListener = Me
        ' Both branches activate and reset the same two panes; only the order differs. The
        ' text-message pane is handled last when messages go only to the message window.
        If (_bpm.HasTextMessages Or (_ProgramSettings.GetDebugProperty("StartUpPause") = "1")) And (_Parent.MessageOutputWindowToolStripMenuItem.Checked And Not _Parent.TraceOutputWindowToolStripMenuItem.Checked) Then
            ' Ensure the output windowexists and is written to when debugging.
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
        Application.DoEvents()

        OpenDebugVariablesViewer()
        Application.DoEvents()
        Try
            _DebugVariablesUI.VariablesContentWindow.OnDebugStart(Me)
            Application.DoEvents()
        Catch ex As Exception
        End Try
        Try
            OpenDigitalPinVisualizerViewer()
            Application.DoEvents()
        Catch ex As Exception
        End Try
        Try
            OpenAnalogPinVisualizerViewer()
        Catch ex As Exception
        End Try
        Try
            OpenPerformanceMonitorVisualizerViewer()
        Catch ex As Exception
        End Try

        'Open any extensions that we want to see early
        Try
            OpenWhenDebugStartsExtensions()
        Catch ex As Exception
        End Try

        Try
            For Each microcontrolles In _DebugViewerUserControls.Values
                Try
                    ' Existing extension windows, kept from an earlier session, are told that
                    ' debugging has started again.
                    microcontrolles.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DebugStart)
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
        Catch ex As Exception
        End Try

        Try
            ' In tutorial or verbose mode, this counts a missed-breakpoint prompt only once: when
            ' pausing is on, no upload has just happened, and no prompt has been counted yet. In
            ' every other case it clears the just-uploaded flag.
            If _Parent.AppObject.AppSettings.MicroTutorialMode Or _Parent.AppObject.AppSettings.CompilerVerbose Then
                If _ProgramSettings.GetDebugProperty("EnableBreak") = "1" And Not _Parent.JustUploaded And _Parent.UserPromptedMissedBreakPoint = 0 Then
                    _Parent.UserPromptedMissedBreakPoint += 1
                Else
                    _Parent.JustUploaded = False
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hides every debug window as the IDE shuts down. Each window is guarded on its own so one
    ''' failure does not leave the others visible.
    ''' </summary>
    Public Sub AppShuttingDown()
        Try
            For Each microcontrolles In _DebugViewerUserControls.Values
                Try
                    microcontrolles.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DebugStop)
                Catch ex As Exception
                End Try
                Try
                    microcontrolles.Window.Visible = False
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

#Region "multiple instance winodw creation"

    ''' <summary>
    ''' Shows the variables window again when it exists, for cases where it was hidden by something
    ''' other than this listener.
    ''' </summary>
    Public Sub UnHideDebugVariablesViewerIfHiddenByVS()
        If Not IsNothing(_DebugVariablesUI) Then
            _DebugVariablesUI.Window.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reuses the variables window if one exists and shows it if it is hidden; otherwise creates it
    ''' once, with a caption taken from the current port name.
    ''' </summary>
    Public Sub OpenDebugVariablesViewer()
        Application.DoEvents()
        If Not IsNothing(_DebugVariablesUI) Then
            If _DebugVariablesUI.Window.Visible = False Then
                _DebugVariablesUI.Window.Show()
            End If
        Else
            _DebugVariablesUI = DebugWindowGet("Debug Variables Viewer", GetType(MicroDebugVariablesWindow).FullName, "Expressions on " & Caption)
        End If
        Application.DoEvents()
    End Sub

    Private _RunningKnownBuiltInVisualizationKeyValueList As List(Of MicroDebugDataExtensionAssemblyInfo)
    ''' <summary>
    ''' Created on first use; LoadDebugSymbolsOfProject refills it with the extensions that watch
    ''' the automatic report variables.
    ''' </summary>
    Private ReadOnly Property RunningKnownBuiltInVisualizationKeyValueList() As List(Of MicroDebugDataExtensionAssemblyInfo)
        Get
            If _RunningKnownBuiltInVisualizationKeyValueList Is Nothing Then _RunningKnownBuiltInVisualizationKeyValueList = New List(Of MicroDebugDataExtensionAssemblyInfo)
            Return _RunningKnownBuiltInVisualizationKeyValueList
        End Get
    End Property

    ''' <summary>
    ''' Opens every built-in extension whose watch expressions include the given special variable
    ''' name, using the default show-and-refresh behaviour.
    ''' </summary>
    Private Sub OpenKnownBuiltInVisualization(ByVal forSpecialVarName As String)
        For Each v In RunningKnownBuiltInVisualizationKeyValueList
            If v.WatchExpressions.IndexOf(forSpecialVarName) > -1 Then
                OpenOrGetVisualizationExtension(v)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the free-memory visualization only when the program settings say the board sends
    ''' free-memory reports.
    ''' </summary>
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
    ''' Start-up extensions that watch all breakpoints are opened and initialised as a debug start
    ''' when the session begins.
    ''' </summary>
    Private Sub OpenWhenDebugStartsExtensions()
        For Each micodebugExtensionsAssemblyInfo In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList
            If micodebugExtensionsAssemblyInfo.WatchAllBreakpoints Then OpenOrGetVisualizationExtension(micodebugExtensionsAssemblyInfo, False, True)
        Next
    End Sub

    ''' <summary>
    ''' Pushes the same names and values to every start-up extension that watches all breakpoints.
    ''' noInit keeps already-open windows from being re-shown; only windows created here get the
    ''' start-up initialisation.
    ''' </summary>
    Private Sub RefreshWatchAllBreakpointExtensions(sender As Object, varNames As List(Of String), parts As String())
        Try
            For Each micodebugExtensionsAssemblyInfo In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList
                Try
                    If micodebugExtensionsAssemblyInfo.WatchAllBreakpoints Then
                        Dim microDebugVisual = OpenOrGetVisualizationExtension(micodebugExtensionsAssemblyInfo, True, True)
                        If microDebugVisual IsNot Nothing Then
                            microDebugVisual.UIMicroVisualization.SetExpressionValues(Me, varNames.ToArray, parts)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached tool window for an extension, or creates it. The cache key is assembly,
    ''' type and lowercased name. With noInit, a cached window is returned unchanged. Otherwise it
    ''' is shown unless the project property "VM.DebugExt.&lt;name&gt;.Visible" is "0", its menu
    ''' entry is added, and with isDebugStart it is initialised and told that debugging has started.
    ''' If loading fails, the extension is marked as failed and disabled, so the Enabled checks skip
    ''' it later. The method then returns Nothing.
    ''' </summary>
    Public Function OpenOrGetVisualizationExtension(ai As MicroDebugDataExtensionAssemblyInfo, Optional noInit As Boolean = False, Optional isDebugStart As Boolean = False) As DebugToolWindowInfo
        Try
            Dim micro As DebugToolWindowInfo
            Dim index As Integer = DebugViewerUserControls.IndexOfKey(ai.FullAssemblyName & ":" & ai.FullTypeName & ":" & ai.Name.ToLower)
            If index > -1 Then
                micro = DebugViewerUserControls.Values(index)
                ' The assembly info is refreshed on the cached entry so later calls see the
                ' caller's current settings object.
                micro.MicroAssemblyInfo = ai
                If noInit Then
                    Return micro
                End If
                If (_AppObject.GetProjectStringProperty("VM.DebugExt." & ai.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0") Then
                    micro.Window.Show()
                End If
            Else
                ' The assembly name goes in the path parameter, so DebugWindowGet loads the
                ' extension from that location instead of the executing assembly.
                micro = DebugWindowGet(ai.Name, ai.FullTypeName, ai.Caption & " " & Caption, , ai.FullAssemblyName, ai)
                DebugViewerUserControls.Add(ai.FullAssemblyName & ":" & ai.FullTypeName & ":" & ai.Name.ToLower, micro)
            End If
            _AppObject.UIYield()
            Try
                _Parent.AddVisualizationMenu(micro)
            Catch ex As Exception
            End Try
            If isDebugStart Then
                Try
                    micro.UIMicroVisualization.NotifyDebugInit(Me, _ProgramSettings, micro.MicroAssemblyInfo, Helper.VSPackage)
                Catch ex As Exception
                End Try

                Try
                    micro.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DebugStart)
                Catch ex As Exception
                End Try
            End If


            _AppObject.UIYield()
            Return micro
        Catch ex As Exception
            ai.HasError = True
            ai.Enabled = False
            ' Only one load-error dialog is shown per session; DebugStart resets the flag.
            If Not debugVisualizationLoadErrorShown Then
                MsgBox("Unable to load debugger visualization: " & ai.FullAssemblyName & ":" & ai.Name & vbNewLine & ex.Message)
                debugVisualizationLoadErrorShown = True
            End If
        End Try
        Return Nothing
    End Function

    Public Sub OpenDigitalPinVisualizerViewer()
        If _ProgramSettings.IncludesDigitalPinReports Then
            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportDigital")
            Application.DoEvents()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Tells every cached extension window that debugging is paused. If no extension window has
    ''' been created yet, the list field is Nothing and the outer Try absorbs it, so nothing is
    ''' notified.
    ''' </summary>
    Public Sub DebugPause()
        Try
            For Each microcontrolles In _DebugViewerUserControls.Values
                Try
                    microcontrolles.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DebugPause)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Ends the session. It clears both state flags, hides the variable and extension windows
    ''' unless the IDE is closing, and removes the registration made in DebugStart. The exit message
    ''' is written only if a session was actually running.
    ''' </summary>
    Public Sub DebugStop()
        Try
            If InDebugMode Then _AppObject.debugTraceMessage("Debugging has exited")
        Catch ex As Exception
        End Try

        InBreakState = False
        InDebugMode = False
        If Not (_DebugVariablesUI Is Nothing) Then
            Try
                _DebugVariablesUI.SafeHideToolWindow()
            Catch ex As Exception
            End Try

        End If
        Try
            If _DebugViewerUserControls IsNot Nothing Then
                For Each microcontrolles In _DebugViewerUserControls.Values
                    Try
                        'the following fails if visual studio is closing
                        If Not _AppObject.IsShuttingDown Then
                            Try
                                microcontrolles.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.DebugStop)
                                microcontrolles.SafeHideToolWindow()
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception
        End Try

        Try
            _AppObject.ActiveDebugListener = Nothing
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Class Members"

    Public ReadOnly Property Caption() As String
        Get
            Return _Parent.PortName
        End Get
    End Property

    Public ReadOnly Property ParentSerialViewer() As SerialViewer
        Get
            Return _Parent
        End Get
    End Property

    Friend ReadOnly Property AppObject() As AddInApp
        Get
            Return _AppObject
        End Get
    End Property

    Friend ReadOnly Property Project() As EnvDTE.Project
        Get
            Return _Project
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no breakpoint manager has been loaded, or when reading the node count fails.
    ''' </summary>
    Friend ReadOnly Property CountOfBreakpoints() As Integer
        Get
            If _bpm IsNot Nothing Then
                Try
                    Return _bpm.BreakPoints.ChildNodes.Count
                Catch ex As Exception
                End Try
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Created on first use; some other methods read the private field directly and so see Nothing
    ''' until this property or a window creation has run.
    ''' </summary>
    Friend ReadOnly Property DebugViewerUserControls() As SortedList(Of String, DebugToolWindowInfo)
        Get
            If _DebugViewerUserControls Is Nothing Then _DebugViewerUserControls = New SortedList(Of String, DebugToolWindowInfo)
            Return _DebugViewerUserControls
        End Get
    End Property

    Friend ReadOnly Property BreakpointManager() As Global.Visual.Micro.BreakPointManager.BreakPointManager
        Get
            Return _bpm
        End Get
    End Property

#End Region

#Region "Private objects"

    Private _Parent As SerialViewer
    Private _AppObject As AddInApp
    Private _Project As EnvDTE.Project
    Private _bpm As Global.Visual.Micro.BreakPointManager.BreakPointManager
    Private _Msg As String
    Private _TracePane As EnvDTE.OutputWindowPane
    ''' <summary>
    ''' Set by LoadDebugSymbolsOfProject; the packet and notification handlers assume it is loaded
    ''' before data arrives.
    ''' </summary>
    Friend _ProgramSettings As ProgramSettings
    ''' <summary>
    ''' A non-empty local port in the debug settings ties the symbols to that port;
    ''' LoadDebugSymbolsOfProject refuses symbols on any other viewer.
    ''' </summary>
    Friend LocalDebugPortSpecificPort As String = ""
    Friend LocalDebugPortSpecificSpeed As String = ""

    'When the data was set to be attached to this serial port
    Friend AttachedToPort As String = ""
    ''' <summary>
    ''' True only after settings have loaded, the port check passes and the program was built with
    ''' debug included.
    ''' </summary>
    Public HasSymbols As Boolean = False
    Private _TextMessageProvider As SerialViewer

    Private _DebugViewerUserControls As SortedList(Of String, DebugToolWindowInfo)
    Private _DebugVariablesUI As DebugToolWindowInfo = Nothing

#End Region

    ''' <summary>
    ''' Set by a breakpoint hit that may announce "Running" on continue, and cleared by the continue
    ''' handler.
    ''' </summary>
    Private LastBPWasEnabledForMessages As Boolean = False

    ''' <summary>
    ''' Minimum number of seconds between repeated trace-pane copies of an unchanged I2C device
    ''' list.
    ''' </summary>
    Private iscTraceReportFrequencySeconds As Integer = 15

    Friend ReadOnly Property ForceDTR() As Boolean
        Get
            Return _forceDTR
        End Get
    End Property

    ''' <summary>
    ''' Loads the debug configuration for the given project, or for the project to build when none
    ''' is given, but only when the paid serial viewer options are supported. New or unsaved
    ''' settings, or a local-port mismatch, leave HasSymbols False and return before a breakpoint
    ''' manager is created. Otherwise it works out DTR forcing and port speed, builds the breakpoint
    ''' manager, and collects the built-in extensions for the automatic report variables.
    ''' </summary>
    Friend Sub LoadDebugSymbolsOfProject(Optional oProject As EnvDTE.Project = Nothing)
        InBreakState = False

        If TorneZaAPI.SketchBase.SupportPaidSerialViewerOptions Then
            HasSymbols = False
            _Project = DirectCast(_AppObject.VMProjectToBuild, EnvDTE.Project)
            If oProject IsNot Nothing Then
                _Project = oProject
            End If
            If _Project IsNot Nothing Then
                Dim p As New Global.Visual.Micro.ProgramConfiguration.ProgramSettings(_AppObject.GetSketchFullName(_Project), "Upload")

                _ProgramSettings = p
                If _ProgramSettings.SettingsIsNew Then
                    HasSymbols = False
                    Exit Sub
                End If

                Dim defaultPort = "Serial"
                ' The default remote port is "Serial", or "Serial1" for boards whose build.board
                ' contains "STM_"; a board-level main port name overrides both.
                If _ProgramSettings.GetBoardProperty("build.board").IndexOf("STM_") > -1 Then defaultPort = "Serial1"

                If (_ProgramSettings.GetBoardProperty("vm.debug.main_port_name") <> "") Then
                    defaultPort = _ProgramSettings.GetBoardProperty("vm.debug.main_port_name")
                End If

                If AppObject.AppSettings.MicroDebugDefaultDebugDelayOrDTR Then
                    ' DTR is forced only when the global setting is on, the start-up delay/DTR
                    ' option is not "0", and the remote port is empty or the default one. For
                    ' example, RemotePort "Serial1" on an "STM_" board forces DTR, while "Serial2"
                    ' does not. A board that disables DTR always wins.
                    If _ProgramSettings.GetDebugProperty("StartUpDelayOrDtrEnabled") <> "0" And (_ProgramSettings.GetDebugProperty("RemotePort") = "" Or _ProgramSettings.GetDebugProperty("RemotePort") = defaultPort) Then
                        _forceDTR = True
                    Else
                        _forceDTR = False
                    End If
                Else
                    _forceDTR = False
                End If

                If _ProgramSettings.GetBoardProperty("serial.disableDTR") = "true" Then _forceDTR = False

                LocalDebugPortSpecificPort = _ProgramSettings.GetDebugProperty("LocalPort")
                If Not String.IsNullOrEmpty(LocalDebugPortSpecificPort) And LocalDebugPortSpecificPort <> ParentSerialViewer.PortName Then
                    HasSymbols = False
                    Exit Sub
                End If

                ' The local port speed falls back to the speed written into the debug source when
                ' no local speed is set.
                LocalDebugPortSpecificSpeed = _ProgramSettings.GetDebugProperty("LocalPortSpeed")
                If LocalDebugPortSpecificSpeed = "" Then
                    Dim developerSpecifiedHostPortSpeed As String = _ProgramSettings.GetDebugProperty("RemotePortSpeedWrittenToDebugSource")
                    If developerSpecifiedHostPortSpeed <> "" Then
                        LocalDebugPortSpecificSpeed = developerSpecifiedHostPortSpeed
                    End If
                End If

                _bpm = New Global.Visual.Micro.BreakPointManager.BreakPointManager(p)
                ' The order of these names is the position of each value in an automatic report
                ' packet: I2C at 0, digital at 1, analog at 2 and free memory at 3.
                ' OnAutomaticReportDataReceived relies on it.
                AutomaticReportSpecialVarNames = New List(Of String)
                AutomaticReportSpecialVarNames.Add("@ReportI2C")
                AutomaticReportSpecialVarNames.Add("@ReportDigital")
                AutomaticReportSpecialVarNames.Add("@ReportAnalog")
                AutomaticReportSpecialVarNames.Add("@ReportFreeMemory")
                Try
                    RunningKnownBuiltInVisualizationKeyValueList.Clear()
                    RunningKnownBuiltInVisualizationKeyValueList.AddRange(MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(AutomaticReportSpecialVarNames))
                Catch ex As Exception
                    MsgBox("Unable to find visual micro automatic debug visualizations" & vbNewLine & vbNewLine & ex.Message)
                End Try

                If p.IncludeDebug Then
                    HasSymbols = True
                End If


            End If
        End If
    End Sub

#Region "On Specific Acton"
    Private _forceDTR As Boolean
    ''' <summary>
    ''' Stays "Unknown" until a version notification arrives from the board.
    ''' </summary>
    Private _debugVersionOnBoard As String = "Unknown"
    Private Property DebugVersionOnBoard As String
        Get
            Return _debugVersionOnBoard
        End Get
        Set(ByVal Value As String)
            _debugVersionOnBoard = Value
        End Set
    End Property

    Private WaitingForDebugContinueConfirmationTime As Date

    ''' <summary>
    ''' Handles the start/continue command. While paused it sends "c" over the serial port, tells
    ''' the extensions the break is ending and waits 50 ms, but leaves InBreakState set until the
    ''' board's continue notification clears it. While running it only shows a tutorial hint.
    ''' Outside a session it returns False, and an error clears the break state and also returns
    ''' False.
    ''' </summary>
    Friend Function OnAppStartWithDebugClicked() As Boolean
        Try
            If (InDebugMode And InBreakState) Then

                'Tell remote bootloader
                _Parent.SerialPort.Write("c")
                NotifyExtensionsOfDebugState(MicroDebuggerStates.AboutToExitBreakState)
                System.Threading.Thread.Sleep(50)
                Return True
            Else
                If (InDebugMode) Then
                    If (AppObject.AppSettings.MicroTutorialMode) Then _AppObject.debugTextMsgMessage("Disconnect or press Ctrl+F5 or the blue square to stop debugging")
                    Return True
                End If
            End If
        Catch ex As Exception
            InBreakState = False
            AppObject.traceMessage("App start was clicked but we encountered an error processing the request" & vbNewLine & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Tracks I2C reporting: whether a non-empty scan has been seen, and the text and time of the
    ''' last trace output, used to stop repeats.
    ''' </summary>
    Private onei2cReportComplete As Boolean = False
    Private lastI2cReportText As String = ""
    Private lastI2cReportTime As Date = Date.Now.AddMinutes(-1)


    ''' <summary>
    ''' Called when the board confirms that it has resumed. It clears the pause state, the status
    ''' bar and the source highlight. It prints "&lt;Name&gt; Running" to the checked outputs unless
    ''' messages are suppressed, all breakpoints are disabled, or auto-continue is on. The message
    ''' is also suppressed whenever the last hit was not allowed to announce it. Auto-continue
    ''' without bForce skips the message entirely but still echoes the last input.
    ''' </summary>
    Friend Sub OnDebugContinueNotificationReceived(Optional ByVal bForce As Boolean = False, Optional ByVal SupressMsg As Boolean = False)
        Try
            If Not LastBPWasEnabledForMessages Then SupressMsg = True
            LastBPWasEnabledForMessages = False
            InBreakState = False
            AppObject.ClearStatusbarMessage()
            SwitchOffCodeSelectedText()
            If _Parent.AutoContinueToolStripMenuItem.Checked And Not bForce Then
                _Parent.DoEchoLast()
                Exit Sub
            End If

            If Not SupressMsg And Not (_Parent.AutoContinueToolStripMenuItem.Checked) And Not (_Parent.DisableAllBreakpointsToolsStripMenuItem.Checked) Then
                Dim TraceMessage As String = _ProgramSettings.GetProgramProperty("Name") & " Running"
                If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                    _AppObject.debugTraceMessage(TraceMessage)
                End If
                If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                    ' Write to the debug buffer.
                    _AppObject.debugTextMsgMessage(TraceMessage)
                End If
                If (_Parent.SerialTextAreaToolStripMenuItem.Checked) Then
                    ' Write to the serial buffer.
                    _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") & " Running" & vbNewLine)
                    _TextMessageProvider.SerTextHasNewTextInBuffer = True
                End If
            End If

            _Parent.DoEchoLast()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Filled in LoadDebugSymbolsOfProject; its order maps each special variable to its position in
    ''' report packets.
    ''' </summary>
    Private AutomaticReportSpecialVarNames As List(Of String)

    ''' <summary>
    ''' Handles an automatic report packet whose positions follow AutomaticReportSpecialVarNames.
    ''' The I2C element is handled only until the first non-blank scan arrives. Built-in extensions
    ''' that watch special variables are updated only when at least one of their variables has a
    ''' non-empty value in this packet. For example, an analog-only extension needs parts(2) to be
    ''' present and non-empty. Extensions with no watch expressions are always updated.
    ''' </summary>
    Friend Sub OnAutomaticReportDataReceived(ByVal parts As String())
        If parts.Length = 0 Then
            Exit Sub
        End If
        If Not onei2cReportComplete Then
            If Not String.IsNullOrEmpty(parts(0).Trim) Then onei2cReportComplete = True
            ' Blank scans before the first device is found are still reported when I2C scan
            ' reporting is on, and show as zero devices.
            If _ProgramSettings.GetDebugProperty("AutoReportI2CScan") = "1" Then OnDebugI2CDeviceListReceived(parts(0))
        End If

        For Each i In RunningKnownBuiltInVisualizationKeyValueList
            If i.WatchExpressions.Count > 0 Then
                'if the debug sketch does not include the graphs desired do not auto display
                Dim argLocation As Integer = 0
                Dim hasChangedVariable As Boolean = False
                For Each varName In i.WatchExpressions
                    argLocation = AutomaticReportSpecialVarNames.IndexOf(varName)
                    If argLocation <> -1 Then
                        If parts.Length > argLocation Then
                            If Not String.IsNullOrEmpty(parts(argLocation)) Then
                                hasChangedVariable = True
                            End If
                        End If
                    End If
                Next
                If Not hasChangedVariable Then Continue For
            End If
            Try
                Dim microDebugVisual = OpenOrGetVisualizationExtension(i, True)
                If microDebugVisual IsNot Nothing Then
                    microDebugVisual.UIMicroVisualization.SetExpressionValues(Me, AutomaticReportSpecialVarNames.ToArray, parts)
                End If
            Catch ex As Exception
            End Try
        Next

        RefreshWatchAllBreakpointExtensions(Me, AutomaticReportSpecialVarNames, parts)
    End Sub

    ''' <summary>
    ''' Formats the I2C scan list and writes it to the checked outputs. For ":8:60:" the outer
    ''' colons are trimmed and the rest is split into 2 devices, giving "I2C devices found = 2",
    ''' then "address: 8" and a new line with "i2c=60". The trace pane repeats an unchanged list at
    ''' most every 15 seconds; the message window and serial buffer are written only when the list
    ''' changes.
    ''' </summary>
    Friend Sub OnDebugI2CDeviceListReceived(ByRef xItems As String)
        Dim sItems As String = ""
        Dim trimmedItems As String = xItems.Trim

        If Not String.IsNullOrEmpty(trimmedItems) Then
            Dim devices As String() = xItems.Trim(":".ToCharArray).Split(":"c)
            sItems &= "I2C devices found = " & devices.Length.ToString
            sItems &= vbCrLf & Chr(9) & Chr(9) & "address: " & String.Join(vbNewLine & "i2c=", devices)
        Else
            sItems &= "I2C devices found = 0"
        End If
        If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
            If lastI2cReportText <> trimmedItems Or (Date.Now - lastI2cReportTime).TotalSeconds >= iscTraceReportFrequencySeconds Then
                _AppObject.debugTraceMessage(sItems)
                lastI2cReportTime = Date.Now
            End If
        End If
        If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
            If lastI2cReportText <> trimmedItems Then _AppObject.debugTextMsgMessage(sItems)
        End If
        If (_Parent.SerialTextAreaToolStripMenuItem.Checked) Then
            ' Write to the serial buffer.
            If lastI2cReportText <> trimmedItems Then
                _TextMessageProvider.SerTextBuffer_Append(sItems & vbNewLine)
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If
        End If
        ' The last text is updated only after every output has compared against it; updating
        ' earlier would hide a change from the later outputs.
        If lastI2cReportText <> trimmedItems Then lastI2cReportText = trimmedItems
    End Sub

    ''' <summary>
    ''' Handles the board's start-up version message. It sets debug mode even if DebugStart did not
    ''' run, prints the start-up message, and with "StartUpPause" set it puts the listener in a
    ''' break with no breakpoint. The board then waits until the user's start command sends "c".
    ''' </summary>
    Friend Sub OnDebugVersionNotificationReceived(ByVal xDebugVersionOnBoard As String)
        SwitchOffCodeSelectedText()
        InBreakState = False 'in case the debugstart did not fire.
        InDebugMode = True 'in case the debugstart did not fire.
        Try
            _AppObject.debugTraceMessage("Program Running '" & _ProgramSettings.GetProgramProperty("Name") & "'")
            DebugVersionOnBoard = xDebugVersionOnBoard
            Dim TraceMessage As String = _ProgramSettings.GetDebugProperty("StartUpMessage")
            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTraceMessage(TraceMessage)
            End If
            If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                ' Write to the debug buffer.
                _AppObject.debugTextMsgMessage(TraceMessage)
            End If
            If (_Parent.SerialTextAreaToolStripMenuItem.Checked) Then
                ' Write to the serial buffer.
                _TextMessageProvider.SerTextBuffer_Append(TraceMessage & vbNewLine)
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If

            If _ProgramSettings.GetDebugProperty("StartUpPause") = "1" Then
                TraceMessage = _ProgramSettings.GetProgramProperty("Name") & " - Press 'Debug Start' (F5 to continue)"
                _AppObject.SetStatusbarMessage(TraceMessage, True, False, 0, 0, 0)
                Try
                    If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                        _AppObject.debugTraceMessage(TraceMessage)
                    End If
                    If (_Parent.MessageOutputWindowToolStripMenuItem.Checked) Then
                        _AppObject.debugTextMsgMessage(TraceMessage)
                    End If
                    If (_Parent.SerialTextAreaToolStripMenuItem.Checked) Then
                        _TextMessageProvider.SerTextBuffer_Append(TraceMessage & vbNewLine)
                        _TextMessageProvider.SerTextHasNewTextInBuffer = True
                    End If
                Catch ex As Exception
                End Try

                LastRuntimeBreakPointInBreak = Nothing
                InBreakState = True 'do not allow to go forward until debug button is clicked

                NotifyExtensionsOfDebugState(MicroDebuggerStates.InBreak)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends a debug state to every cached extension window, each guarded on its own. If no
    ''' extension window exists yet, the list field is Nothing and the outer Try absorbs it.
    ''' </summary>
    Private Sub NotifyExtensionsOfDebugState(ByVal state As Integer)
        Try

            For Each microcontrolles In _DebugViewerUserControls.Values
                Try
                    microcontrolles.UIMicroVisualization.SetDebugState(Me, state)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Collapses the line selection left by JumpToSource by moving to the first column without
    ''' extending, so the paused-line highlight disappears once execution resumes.
    ''' </summary>
    Private Sub SwitchOffCodeSelectedText()
        Try
            If LastProjectItemSelection IsNot Nothing Then
                LastProjectItemSelection.StartOfLine(vsStartOfLineOptions.vsStartOfLineOptionsFirstColumn, False)
                LastProjectItemSelection = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Debugger Windows"

    Public Sub InitDebugWindowManager()
    End Sub

    ''' <summary>
    ''' Pairs a tool window with its hosted control. The control is cast to the visualization
    ''' interface when it implements it; otherwise that field stays Nothing, which the Nothing
    ''' checks and Try blocks elsewhere allow for.
    ''' </summary>
    Public Class DebugToolWindowInfo
        Friend Window As Object
        Friend UIUserControl As Object
        Friend UIMicroVisualization As IVisualizationExtensionBase
        Friend MicroAssemblyInfo As MicroDebugDataExtensionAssemblyInfo

        Friend Sub SafeHideToolWindow()
            ' Hiding is marshalled onto the control's UI thread through Invoke, because the stop
            ' and shutdown calls may come from another thread.
            UIUserControl.Invoke(New _SafeHideWindowConsumer(AddressOf _SafeHideWindow))
        End Sub

        Private Delegate Sub _SafeHideWindowConsumer()
        Private Sub _SafeHideWindow()
            Window.ViewHelper.SafeHideToolWindow()
        End Sub

        Friend ReadOnly Property VariablesContentWindow() As MicroDebugVariablesWindow
            Get
                Return DirectCast(UIUserControl, MicroDebugVariablesWindow)
            End Get
        End Property

        Public Sub New(ByVal w As Object, ByVal ctl As Object)
            Window = w
            UIUserControl = ctl
            Try
                UIMicroVisualization = DirectCast(UIUserControl, IVisualizationExtensionBase)
            Catch ex As Exception
            End Try

        End Sub
    End Class

    Private debugVisualizationLoadErrorShown As Boolean = False
    ''' <summary>
    ''' Creates a tool window for a debug view. The window's GUID is stored in the user config under
    ''' the view name and port, so each port reopens the same window across sessions. Types whose
    ''' name contains "variables" get the watch-expressions window. Any other type is loaded from
    ''' the assembly path by reflection and hosted in a visualizer window, with a generic window as
    ''' fallback. Load errors are shown once per session and then rethrown to the caller.
    ''' </summary>
    Friend Function DebugWindowGet(ByRef name As String, ByRef wTypeString As String, ByRef Caption As String, Optional ByVal oAssembly As System.Reflection.Assembly = Nothing, Optional ByVal sAssemblyPath As String = "", Optional AssemblyInfo As MicroDebugDataExtensionAssemblyInfo = Nothing) As DebugToolWindowInfo
        Dim w As EnvDTE80.Windows2 = _AppObject.AppObject.Windows
        Dim sDLLPath As String = sAssemblyPath
        ' Without an explicit path, the type is loaded from the given assembly or, failing that,
        ' from the executing assembly.
        If sDLLPath = "" Then
            If oAssembly Is Nothing Then
                oAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            End If
            sDLLPath = oAssembly.Location
        End If
        Dim sWindowGuid As String = AddInShared.UserConfigSettings.Get(name, _Parent.PortName, "")
        If (sWindowGuid = "") Then
            sWindowGuid = Guid.NewGuid().ToString()
            AddInShared.UserConfigSettings.Set(name, _Parent.PortName, sWindowGuid)
        End If

        Dim window_ As Object = Nothing, control_ As Object = Nothing
        Try
            If wTypeString.ToLower.Contains("variables") Then
                control_ = Nothing
                window_ = Helper.VSPackage.CreateToolWindowMicroDebugWatchExpressions(Caption, "{" & sWindowGuid & "}", control_)
            Else
                Dim wType As Object = System.Reflection.Assembly.LoadFrom(sDLLPath).GetType(wTypeString)
                control_ = System.Activator.CreateInstance(wType)
                window_ = Helper.VSPackage.CreateToolWindowMicroDebugVisualizer(Caption, "{" & sWindowGuid & "}", control_, wType)
                Try
                    ' The package is assigned late-bound; controls that do not expose this member
                    ' just skip it.
                    control_.VMRuntimePackage = Helper.VSPackage
                Catch
                End Try
                If window_ Is Nothing Then window_ = Helper.VSPackage.CreateToolWindow2(Caption, "{" & sWindowGuid & "}", control_)
            End If
            Dim dt As DebugToolWindowInfo = New DebugToolWindowInfo(window_, control_)
            ' Extension windows respect the per-project visibility property; windows without
            ' assembly info, such as the variables window, are always shown.
            If AssemblyInfo IsNot Nothing Then
                dt.MicroAssemblyInfo = AssemblyInfo
                If (_AppObject.GetProjectStringProperty("VM.DebugExt." & AssemblyInfo.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0") Then
                    dt.Window.Show()
                End If
            Else
                dt.Window.Show()
            End If
            Return dt
        Catch ex As Exception
            If Not debugVisualizationLoadErrorShown Then
                Dim OrgMessage As String = ""
                If ex.GetBaseException IsNot Nothing Then
                    OrgMessage = ex.GetBaseException.Message
                End If
                MsgBox("Visual micro was unable to load a debugger extension" & vbNewLine & "Assembly: " & sDLLPath & vbNewLine & "Type: " & wTypeString & vbNewLine & OrgMessage & vbNewLine & ex.Message)
                debugVisualizationLoadErrorShown = True
            End If
            Throw ex
        End Try
    End Function


#End Region
End Class
