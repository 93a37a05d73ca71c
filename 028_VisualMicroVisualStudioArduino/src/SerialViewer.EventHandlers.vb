' Handles the serial viewer's events and its periodic timer work: it buffers data logs per named
' stream and saves them to files, polls the port on each UI timer tick, and copies checkbox and
' menu choices into application settings and project properties. The timer tick is the centre of
' the work. It turns the timer off while it runs, opens the port on request, and waits until the
' parent window has been visible. It closes the port when that window hides, probes a port that is
' in error or may have vanished, and then flushes buffered text and turns the timer back on.
' Shutdown is checked several times so that a closing application stops the port and the debug
' listener instead of re-arming the timer. Keyboard and mouse handlers in the text area turn
' auto-scroll on when the caret is at the end and off when the user moves back to review.
Partial Public Class SerialViewer
    Inherits System.Windows.Forms.UserControl

#Region "DataLogs"

    ''' <summary>
    ''' Writes each non-empty log buffer to its own file in the logs folder. The file name is a
    ''' fresh DataLogMakeUniqueName result with the buffer's key added as the extension, so key
    ''' "txt" gives "&lt;unique&gt;.txt". Logging is marked stopped before any checks, so a missing
    ''' folder or a failed write still ends the session.
    ''' </summary>
    Private Sub DataLogSave()
        ' Returns at once when no session is running, so a second call after a save writes
        ' nothing.
        If Not _DataLogStarted Then Exit Sub
        _DataLogStarted = False

        Dim logfolder = DataLoggerLogsPath

        ' An unset location stops the save with a message. Buffered text is not cleared here.
        If String.IsNullOrEmpty(logfolder) Then
            MessageBox.Show(Me, "Data logger location not set", "Visual Micro | Log location has not been set")
            Exit Sub
        End If

        ' The folder is created on demand. If that fails, the path and exception text are shown
        ' and no buffer is written.
        If Not IO.Directory.Exists(logfolder) Then
            Try
                IO.Directory.CreateDirectory(logfolder)
            Catch ex As Exception
                MessageBox.Show(Me, logfolder & vbNewLine & vbNewLine & ex.Message, "Visual Micro | Unable to create a folder for the log")
                Exit Sub
            End Try
        End If

        For Each pair As KeyValuePair(Of String, Text.StringBuilder) In DataLoggers
            ' DataLogMakeUniqueName is called once for each buffer, and the dictionary key is
            ' appended after a dot.
            Dim fn = IO.Path.Combine(logfolder, DataLogMakeUniqueName() & "." & pair.Key)

            Try
                ' Empty buffers are skipped, so no zero-length files are written.
                If pair.Value.Length > 0 Then
                    IO.File.WriteAllText(fn, pair.Value.ToString())
                End If
            Catch ex As Exception
                ' The first failed write reports the path and exception, then leaves the loop, so
                ' any later buffers are not saved.
                MessageBox.Show(Me, fn & vbNewLine & vbNewLine & ex.Message, "Visual Micro | Unable to save log " & pair.Key)
                Exit Sub
            End Try
        Next
        _DataLogStarted = False

    End Sub

    ''' <summary>
    ''' Text is added only while a logging session is active; otherwise it is dropped.
    ''' </summary>
    Private Sub DataLogAppend(name As String, s As String)
        If _DataLogStarted Then
            DataLogItemStream(name).Append(s)
        End If
    End Sub

    ''' <summary>
    ''' Same as DataLogAppend, but adds a line terminator after the text.
    ''' </summary>
    Private Sub DataLogAppendLine(name As String, s As String)
        If _DataLogStarted Then
            DataLogItemStream(name).AppendLine(s)
        End If
    End Sub

    ''' <summary>
    ''' Picks a log buffer by key: a null or empty name selects the first entry of DataLoggers, and
    ''' any other name is looked up directly. First raises an exception when DataLoggers is empty,
    ''' so an unnamed append needs at least one registered logger.
    ''' </summary>
    Private Function DataLogItemStream(name As String) As System.Text.StringBuilder
        If String.IsNullOrEmpty(name) Then
            Return DataLoggers.First().Value
        Else
            Return DataLoggers.Item(name)
        End If
    End Function

#End Region


    ''' <summary>
    ''' Runs one pass of the viewer's polling. The timer stays off for the whole pass so a slow pass
    ''' cannot overlap the next tick. The Finally block turns it back on unless the application is
    ''' shutting down.
    ''' </summary>
    Private Sub _timerTick()

        UITimer.Enabled = False
        Try

            If AppObject.IsShuttingDown Then Exit Sub

            If AppObject.IsShuttingDown Then
                Try
                    SerialEnd(False)
                Catch ex As Exception
                End Try
                Try
                    If DebugListener IsNot Nothing Then DebugListener.AppShuttingDown()
                Catch ex As Exception
                End Try
                Exit Sub
            End If

            ' While debugging, each tick shows the last status bar message again.
            If DebugListener IsNot Nothing Then
                If DebugListener.InDebugMode Then
                    Try
                        AppObject.ShowLastStatusbarMessage()
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' A pending auto-open request is carried out once, then cleared so later ticks do not
            ' reopen the port.
            If DoAutoOpenSerial Then
                SerialBegin(False)
                DoAutoOpenSerial = False
            End If

            ' IsOpen here records that the viewer has been shown. It becomes true the first time
            ' the parent window is visible and is not reset in this method.
            If Not IsOpen Then
                Try
                    If ParentWindow.Visible = True Then
                        IsOpen = True
                    End If
                Catch ex As Exception

                End Try
            End If

            ' Until then the tick re-arms the timer and does nothing else, so port work starts
            ' only after the window has been displayed.
            If Not IsOpen Then
                'wait for me to get switched to the serial port window
                UITimer.Enabled = True
                Exit Sub
            End If

            ' Shutdown is checked again. The port and the debug listener are stopped in separate
            ' Try blocks so a failure in one does not skip the other, and the timer is left off.
            If AppObject.IsShuttingDown Then
                Try
                    SerialEnd(False)
                Catch ex As Exception
                End Try
                Try
                    If DebugListener IsNot Nothing Then DebugListener.AppShuttingDown()
                Catch ex As Exception
                End Try
                Exit Sub
            End If

            ' I have a visible and I am the current socket.
            ' detect if the visible is no longer there.
            Try

                ' When the window is hidden with the port open, the port is closed once.
                ' SerialShutDownRequested prevents repeat SerialEnd calls on later ticks and is
                ' cleared when the window is visible again. While a port object exists, the hidden
                ' tick ends here and skips reconnect and flushing.
                If ParentWindow.Visible = False Then
                    If SerialPort IsNot Nothing Then
                        If SerialPort.IsOpen And Not SerialShutDownRequested Then
                            SerialShutDownRequested = True
                            SerialEnd(False)
                        End If
                        UITimer.Enabled = True
                        Exit Sub
                    End If
                Else
                    SerialShutDownRequested = False
                End If
            Catch ex As Exception

            End Try


            ' Lets pending UI work run before the reconnect probe. Shutdown is checked again
            ' because it may have begun meanwhile.
            AppObject.UIYield()
            If AppObject.IsShuttingDown Then
                Try
                    SerialEnd(False)
                Catch ex As Exception
                End Try
                Try
                    If DebugListener IsNot Nothing Then DebugListener.AppShuttingDown()
                Catch ex As Exception
                End Try
                Exit Sub
            End If

            ' Reconnect handling runs only when the reconnect setting is on and UploaderObject is
            ' Nothing.
            If AppObject.AppSettings.ComReConnect And UploaderObject Is Nothing Then

                Dim portDetails As Utils.BoardPort = Nothing
                Dim useBuildMCUType As Boolean = Nothing
                ' If the shared discoveredPorts table has this port and its discoverer supplies a
                ' console type, that type is used for the probe. portDetails is kept so it can
                ' become the probe's owner.
                If Global.Visual.Micro.TorneZaAPI.SketchBase.discoveredPorts IsNot Nothing Then
                    If Global.Visual.Micro.TorneZaAPI.SketchBase.discoveredPorts.ContainsKey(PortName) Then
                        ' ran in the sketch editor BuildMCUConsoleType
                        portDetails = Global.Visual.Micro.TorneZaAPI.SketchBase.discoveredPorts.Item(PortName)
                        If portDetails.MCUPluginDiscoverer IsNot Nothing Then
                            If portDetails.MCUPluginDiscoverer.consoleType IsNot Nothing Then
                                useBuildMCUType = True
                            End If
                        End If
                    End If
                End If
                ' The discovery manager's monitor for this port name is a second source of a
                ' console type. Lookup failures leave monitor as Nothing.
                Dim monitor As MCUCommHelpers.MCUMonitorBase = Nothing
                Dim useMonitor As Boolean = Nothing
                Try
                    If Global.Visual.Micro.TorneZaAPI.SketchBase.discoveryManagerAvailable Then
                        monitor = Global.Visual.Micro.TorneZaAPI.SketchBase.discoveryManager.MonitorManager.ResolveMonitorByPortName(PortName)
                    End If
                Catch ex As Exception
                End Try
                useMonitor = monitor IsNot Nothing AndAlso monitor.consoleType IsNot Nothing
                ' The probe runs at most once every two seconds. lastAutoOpenAttempt is stamped
                ' after every attempt whatever the outcome, so with ticks at 0.5 s, 1.0 s and 2.1
                ' s after an attempt, only the last one probes.
                If (Date.Now - lastAutoOpenAttempt).TotalSeconds > 2 Then
                    Try

                        ' Only a connected, shown viewer is checked. A missing port object, or one
                        ' that reports itself closed, is flagged as in error.
                        If BtnConnectDisconnect.Checked And IsOpen Then
                            If SerialPort Is Nothing Then
                                portInError = True
                            Else
                                If SerialPort.IsOpen = False Then
                                    portInError = True
                                End If
                            End If

                            Try
                                ' A port in error is restarted with SerialBegin(True) only when it
                                ' still holds a valid auth key for this viewer.
                                If portInError Then
                                    If SerialPort IsNot Nothing Then
                                        'takes over running the port again. test that we have the right authkey for this dialog.
                                        If SerialPort.AuthKeyIsOK Then
                                            SerialBegin(True)
                                        End If
                                    End If
                                    If SerialPort Is Nothing Then
                                    End If
                                Else
                                    If (PortName.IndexOf(".") <= 0 Or useMonitor Or useBuildMCUType) AndAlso _
                                        SerialPort IsNot Nothing AndAlso _
                                        (SerialPort.CanOpenToTestIfPortIsOpen And
                                        SerialPort.IsOpen And
                                        Not portInError) Then

                                        ' test to see if the port is still available for use
                                        Dim test As ConsolePortUtils.ConsolePortBase = Nothing
                                        Try
                                            If useBuildMCUType Then
                                                ' Console types are created by reflection with the
                                                ' port name as the only constructor argument, so the
                                                ' type needs such a constructor. A plugin
                                                ' discoverer's type wins over the monitor's type.
                                                test = DirectCast(Activator.CreateInstance(portDetails.MCUPluginDiscoverer.consoleType, PortName), ConsolePortUtils.ConsolePortBase)
                                                If portDetails IsNot Nothing Then
                                                    test.OwnerBoardPort = portDetails
                                                End If

                                            ElseIf useMonitor Then
                                                test = DirectCast(Activator.CreateInstance(monitor.consoleType, PortName), ConsolePortUtils.ConsolePortBase)
                                                If portDetails IsNot Nothing Then
                                                    test.OwnerBoardPort = portDetails
                                                End If
                                            Else
                                                ' With no console type, the class comes from the
                                                ' name: a "usb:" prefix selects the Teensy class, a
                                                ' name with no dot after position 0 the serial
                                                ' class, and anything else the SSH class.
                                                If PortName.IndexOf("usb:") = 0 Then
                                                    test = New ConsolePortUtils.ConsoleTeensyPortBase(PortName)
                                                ElseIf PortName.IndexOf(".") <= 0 Then
                                                    test = New ConsolePortUtils.ConsoleSerialPortBase(PortName)
                                                Else
                                                    test = New ConsolePortUtils.ConsoleSSHPortBase(PortName)
                                                End If
                                            End If

                                            ' DTR stays off for the probe. RTS follows the
                                            ' checkbox unless the board preferences set
                                            ' serial.disableRTS to "true". A failed preference
                                            ' lookup leaves RTS at the object's default.
                                            test.DtrEnable = False
                                            Try
                                                If AppObject.SketchEditor.getBoardPreferences().get("serial.disableRTS") <> "true" Then
                                                    test.RtsEnable = chk_rts.Checked
                                                Else
                                                    test.RtsEnable = False
                                                End If
                                            Catch ex As Exception

                                            End Try
                                            ' The open itself is the test. An IOException from
                                            ' this open is treated as the port having gone, and a
                                            ' successful handle is released straight away.
                                            test.Open()
                                            If test.IsOpen Then test.Close()
                                            test.Dispose()
                                            test = Nothing
                                            AppObject.UIYield()
                                        Catch ioEx As IO.IOException
                                            ' The port is marked in error, the viewer's connection
                                            ' is ended, and a notice is printed into the serial
                                            ' text, so later throttled ticks take the error
                                            ' branch.
                                            portInError = True
                                            SerialEnd(False)
                                            AppObject.UIYield()
                                            SerialMsgReceivedDelegate.Invoke("Port no longer available" & vbNewLine)

                                        Catch authorisedEx As UnauthorizedAccessException
                                            ' can happen in certain firewall situations

                                        Catch otherEx As Exception
                                            ' this may not give the user enough information to be more specific.
                                        Finally
                                            ' test is set to Nothing after a normal dispose, so
                                            ' this cleanup only runs when the open, close or setup
                                            ' threw before that point.
                                            If test IsNot Nothing Then
                                                Try
                                                    test.Dispose()
                                                Catch ex As Exception
                                                End Try
                                                test = Nothing
                                            End If
                                        End Try

                                    End If
                                End If
                            Catch ex As Exception
                                'Some older but stable boards dont work 
                                ' UsbSerialPort may do this when working perfectly happily..  
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                    ' The stamp is taken even after a failed or skipped probe, which keeps the
                    ' two-second spacing.
                    lastAutoOpenAttempt = Date.Now
                End If
            End If
            ' check to bee not threaded
            If Not AppObject.IsShuttingDown Then
                Try


                    ' In manual receive mode, data is read from the port buffer before the text
                    ' buffer is flushed.
                    If ManualReceive Then
                        ' ntu
                        SerialPort_ReadBuffer()

                    End If

                    ' Buffered received text reaches the display only on ticks that get this far.
                    ' Hidden or not-yet-shown windows return earlier.
                    SerTextBuffer_Flush()
                Catch ex As Exception
                End Try
            End If
            If AppObject.IsShuttingDown Then
                Try
                    SerialEnd(False)
                Catch ex As Exception
                End Try
                Try
                    If DebugListener IsNot Nothing Then DebugListener.AppShuttingDown()
                Catch ex As Exception
                End Try
                Exit Sub
            End If

            If Not AppObject.IsShuttingDown Then
                UITimer.Enabled = True
            End If
        Catch ex As Exception
        Finally
            Try
                ' Re-arming in Finally covers every early Exit Sub above. The shutdown exits still
                ' leave the timer off because IsShuttingDown is true.
                If Not AppObject.IsShuttingDown Then
                    UITimer.Enabled = True
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Ticks are ignored while pauseSerialTimers is set. When the text box needs marshalling, the
    ''' pass runs synchronously on its thread through Invoke, so _timerTick always works with the
    ''' controls on their own thread.
    ''' </summary>
    Private Sub UITimer_Tick(sender As Object, e As EventArgs) Handles UITimer.Tick
        If pauseSerialTimers Then Exit Sub
        If (txtSerialData.InvokeRequired) Then
            txtSerialData.Invoke(New UITimerTickConsumer(AddressOf _timerTick))
        Else
            _timerTick()
        End If
    End Sub

    ''' <summary>
    ''' Returns nothing. It moves the caret to the start of the last line so that a following
    ''' ScrollToCaret shows the newest output. An empty text box is left alone, and index errors are
    ''' ignored.
    ''' </summary>
    Private Sub GetFirstCharPosOfLastTextBoxLine(txtBox As TextBox)
        If txtBox.Lines.Count() <> 0 Then
            Try
                txtBox.SelectionStart = txtBox.GetFirstCharIndexFromLine(txtBox.Lines.Count - 1)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The setting is saved only on user clicks. CheckedChanged also fires on programmatic changes
    ''' and does not save.
    ''' </summary>
    Private Sub cbWrapText_Click(sender As Object, e As EventArgs) Handles cbWrapText.Click
        AppObject.AppSettings.ComWrapText = cbWrapText.Checked
    End Sub

    Private Sub cbWrapText_CheckedChanged(sender As Object, e As EventArgs) Handles cbWrapText.CheckedChanged
        ' Changing wrap reflows the text, so the caret is put on the last line first and scrolled
        ' to afterwards to keep the end in view. Without auto-scroll, the horizontal scroll bar is
        ' shown only when wrapping is off.
        If txtSerialData.TextLength > 0 Then
            GetFirstCharPosOfLastTextBoxLine(txtSerialData)
            txtSerialData.WordWrap = cbWrapText.Checked
            If Not cbAutoScroll.Checked Then
                If cbWrapText.Checked Then
                    If txtSerialData.ScrollBars <> ScrollBars.Vertical Then
                        txtSerialData.ScrollBars = ScrollBars.Vertical
                    End If
                Else
                    If txtSerialData.ScrollBars <> ScrollBars.Both Then
                        txtSerialData.ScrollBars = ScrollBars.Both
                    End If
                End If
            End If
            txtSerialData.ScrollToCaret()
        End If
    End Sub

    Private Sub BtnTimestamp_CheckedChanged(sender As Object, e As EventArgs) Handles BtnTimestamp.CheckedChanged
        ' Both the stored setting and the cached field are set from the same checkbox so they stay
        ' equal.
        AppObject.AppSettings.ComShowTimestamp = BtnTimestamp.Checked
        settingsComShowTimestamp = BtnTimestamp.Checked
    End Sub

    Private Sub cbAutoClear_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutoClear.CheckedChanged
        AppObject.AppSettings.ComAutoClear = cbAutoClear.Checked
        ' Turning auto-clear on empties the display at once and forces auto-scroll on.
        If cbAutoClear.Checked Then
            SerialMsgResetDelegate.Invoke()
            cbAutoScroll.Checked = True
        End If
    End Sub

    Private Sub cbClearOnSend_CheckedChanged(sender As Object, e As EventArgs) Handles cbClearOnSend.CheckedChanged
        AppObject.AppSettings.ComAutoClearOnSend = cbClearOnSend.Checked
    End Sub
    Private Sub StartToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StartToolStripMenuItem.Click
        Try
            ' If DebugStart throws, the next two steps are skipped, so the debug state and UI do
            ' not switch to running.
            DebugListener.DebugStart()
            DebugState = DebugStates.[On]
            OnUIDebugStarted()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PauseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PauseToolStripMenuItem.Click
        ' Pausing while already in a break state only shows a message. Otherwise the UI and state
        ' change before the listener is told to pause.
        If DebugListener.InBreakState Then
            MsgBox("The debugger is already paused in a break/wait state. Press 'Debug Start' (F5/ALT+F5) to continue")
            Exit Sub
        End If
        OnUIDebugPaused()
        DebugState = DebugStates.Paused
        DebugListener.DebugPause()
    End Sub

    ''' <summary>
    ''' Hides the parent window and unchecks the connect button. The next timer tick sees the hidden
    ''' window and closes an open port.
    ''' </summary>
    Sub DoDebugStop()
        ParentWindow.Hide()
        BtnConnectDisconnect.Checked = False
        OnUIDebugStopped()
    End Sub

    Private Sub StopToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StopToolStripMenuItem.Click
        DoDebugStop()
    End Sub

    Private Sub StartToolStripMenuItem_DisplayStyleChanged(sender As Object, e As EventArgs)

    End Sub
    Friend Sub OnWindowHiding()
        Try
            ' Listener failures are swallowed so hiding the window never raises an exception.
            If Not IsNothing(DebugListener) Then DebugListener.OnWindowHiding()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub splitContainer3_Panel1_Resize(sender As Object, e As System.EventArgs)
    End Sub
#Region "txtSerialData  two way UML text overtype events"
    Private Sub txtSerialData_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtSerialData.KeyPress
        ' Keystrokes reach the text box unchanged; the handling happens in KeyDown and KeyUp.
        e.Handled = False
    End Sub


    Private Sub txtSerialData_KeyUpX(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSerialData.KeyUp
        ' Shift+F5 alone, while debugging, runs the host command for the active debug state. Enter
        ' is consumed, navigation keys and F5 do nothing here, and any other key turns auto-scroll
        ' back on near the end of the text.
        If (e.KeyCode = Keys.F5 And e.Shift And Not e.Alt And Not e.Control) AndAlso DebugListener IsNot Nothing AndAlso DebugListener.InDebugMode Then
            AppObject.AppObject.DTE.ExecuteCommand("Visual.Micro.Visual.Studio.Arduino.Helper.ToolsActiveDebugState", "")
            e.Handled = True
        ElseIf e.KeyCode = Keys.Enter Then
            e.Handled = True
        ElseIf txtSerialData.TextLength > 0 And (e.KeyCode = Keys.Up Or e.KeyCode = Keys.PageUp Or e.KeyCode = Keys.Left Or e.KeyCode = Keys.Home Or e.KeyCode = Keys.F5) Then
            If e.KeyCode = Keys.F5 Then
            End If
        Else
            ' The minus one counts a caret just before the final character as at the end: with
            ' length 100, a caret at 99 qualifies.
            If txtSerialData.SelectionStart >= txtSerialData.TextLength - 1 AndAlso Not cbAutoScroll.Checked Then
                cbAutoScroll.Checked = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles Click. A click at or past the end of the text, or in an empty box, turns auto-scroll
    ''' on. A click anywhere earlier turns it off so the view does not jump while the user reads.
    ''' </summary>
    Private Sub txtSerialData_MouseDown(sender As Object, e As System.EventArgs) Handles txtSerialData.Click
        ' An exception to enabling this might be that if at the End of the of Text and is not automatically scrolling, then mousedowns 
        ' on the UI could cause the text  to auto scroll - but an improvement would need stopping the TimerTick adding data while getting the  mouse selection start.
        If (txtSerialData.SelectionStart >= txtSerialData.TextLength Or txtSerialData.TextLength = 0) Then
            ' if at end then enable autoscrolling
            If Not cbAutoScroll.Checked Then
                cbAutoScroll.Checked = True
            End If
        Else
            If cbAutoScroll.Checked Then
                cbAutoScroll.Checked = False
            End If

        End If
    End Sub

    Private Sub txtSerialData_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSerialData.KeyDown
        ' Up, PageUp, Left or Home over non-empty text stops auto-scroll. Enter toggles it and is
        ' suppressed so no newline reaches the box. Other keys near the end turn it back on.
        If txtSerialData.TextLength > 0 And (e.KeyCode = Keys.Up Or e.KeyCode = Keys.PageUp Or e.KeyCode = Keys.Left Or e.KeyCode = Keys.Home) Then
            ' When the cursor key to move left is hit then disable auto scroll so as not to prevent review just in case data comes in.
            If cbAutoScroll.Checked Then
                cbAutoScroll.Checked = False
            End If

        ElseIf e.KeyCode = Keys.Enter Then
            cbAutoScroll.Checked = IIf(cbAutoScroll.Checked, False, True)
            e.Handled = True
            e.SuppressKeyPress = True
        Else

            If txtSerialData.SelectionStart >= txtSerialData.TextLength - 1 AndAlso Not cbAutoScroll.Checked Then
                ' When received data and it is recieved on a page at the End then start autoscrolling again.
                cbAutoScroll.Checked = True
            End If
        End If
    End Sub
#End Region

    Private Sub AutoContinueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoContinueToolStripMenuItem.Click
        ' Selecting auto-continue always unchecks jump-to-source.
        JumpToSourceToolStripMenuItem.Checked = False
    End Sub
    Friend Sub OnViewerDisplayed()
        If DebugListener IsNot Nothing Then
            ' If the show-variables option is checked, a variables viewer hidden by the host is
            ' shown again when this control is displayed.
            If ToolStripMenuItemShowVariables.Checked Then
                DebugListener.UnHideDebugVariablesViewerIfHiddenByVS()
            End If
        End If
    End Sub

    Private Sub ToolStripMenuItemShowVariables_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemShowVariables.Click
        If DebugListener IsNot Nothing Then
            DebugListener.OpenDebugVariablesViewer()
        End If
    End Sub

    Private Sub VisualizationsToolStripMenuItem_DropDownItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles VisualizationsToolStripMenuItem.DropDownItemClicked
        Try
            ' Each visualisation item holds its tool window info in Tag. A click toggles that
            ' window and stores "1" or "0" in a per-project property named after the extension
            ' assembly, such as VM.DebugExt.<name>.Visible. A Tag of another type makes the cast
            ' throw, and the click is ignored.
            Dim menu As ToolStripMenuItem = DirectCast(e.ClickedItem, ToolStripMenuItem)
            Dim info = DirectCast(menu.Tag, DebugListener.DebugToolWindowInfo)
            If Not menu.Checked Then
                info.Window.Show()
                menu.Checked = True
                _AppObject.SetProjectStringProperty("VM.DebugExt." & info.MicroAssemblyInfo.Name & ".Visible", _AppObject.StartupOrActiveProject, "1")
            Else
                info.SafeHideToolWindow()
                menu.Checked = False
                _AppObject.SetProjectStringProperty("VM.DebugExt." & info.MicroAssemblyInfo.Name & ".Visible", _AppObject.StartupOrActiveProject, "0")
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub ToolStripMenuItem9_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem9.Click,
                                                                                    MessageOutputWindowToolStripMenuItem.Click
        ' Both menu items write the same property, and the value comes from the message output
        ' item's checked state.
        _AppObject.SetProjectStringProperty("VM.DebugTextMessages.MessageWindow", _AppObject.StartupOrActiveProject, IIf(MessageOutputWindowToolStripMenuItem.Checked, "1", "0"))
    End Sub

    Private Sub SerialTextAreaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SerialTextAreaToolStripMenuItem.Click
        ' Stored per startup or active project as "1" when checked and "0" otherwise.
        _AppObject.SetProjectStringProperty("VM.DebugTextMessages.SerialWindow", _AppObject.StartupOrActiveProject, IIf(SerialTextAreaToolStripMenuItem.Checked, "1", "0"))
    End Sub

    Private Sub TraceOutputWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TraceOutputWindowToolStripMenuItem.Click
        _AppObject.SetProjectStringProperty("VM.DebugTextMessages.TraceWindow", _AppObject.StartupOrActiveProject, IIf(TraceOutputWindowToolStripMenuItem.Checked, "1", "0"))
    End Sub

    Private Sub SerialReConnect_Click(sender As Object, e As EventArgs) Handles SerialReConnect.Click
        Try
            ' Without the reconnect feature, the unlicensed dialog is shown. The setting itself is
            ' saved by the CheckedChanged handler.
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSerialReconnect Then
                AddinDialogs.UnlicensedDebuggerDialog(False)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub SerialReConnect_CheckedChanged(sender As Object, e As EventArgs) Handles SerialReConnect.CheckedChanged
        _AppObject.AppSettings.ComReConnect = SerialReConnect.Checked
    End Sub

    Private Sub SerialViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each load resets the connect button to its "&Connect" caption and text color.
        BtnConnectDisconnect.Text = "&Connect"
        BtnConnectDisconnect.ForeColor = textCol
    End Sub

    Private Sub OtherWindowsToolStripMenuItem_VisibleChanged(sender As Object, e As EventArgs) Handles OtherWindowsToolStripMenuItem.VisibleChanged

    End Sub

    Private Sub lbUseCStrParser_Click(sender As Object, e As EventArgs) Handles lbUseCStrParser.CheckedChanged
        If lbUseCStrParser.Checked Then
            ' Turning the C-string parser on needs the licensed feature. The dialog is offered,
            ' and if support is still missing afterwards, the stored setting is left unchanged.
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSerialCStr Then
                AddinDialogs.UnlicensedDebuggerDialog(False)
                If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSerialCStr Then
                    Exit Sub
                End If
            End If
            _AppObject.AppSettings.ComUseCStrOutput = True
        Else
            _AppObject.AppSettings.ComUseCStrOutput = False
        End If
    End Sub

    Private Sub chkEnableLogging_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableLogging.CheckedChanged
        ' The choice is saved, and a logging session is started or ended to match.
        AppObject.AppSettings.ComLogging = chkEnableLogging.Checked
        If chkEnableLogging.Checked Then
            DataLogBegin()
        Else
            DataLogEnd()
        End If
    End Sub

    Private Sub ViewLogsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        Try
            ' Opens the logs folder with the shell. An unset or missing path shows the path and
            ' the error text.
            Process.Start(DataLoggerLogsPath)
        Catch ex As Exception
            MessageBox.Show(Me, DataLoggerLogsPath & vbNewLine & vbNewLine & ex.Message, "Unable to open the log folder")
        End Try
    End Sub

    Private Sub ToolStripComboBox1_TextUpdate(sender As Object, e As EventArgs)
    End Sub

    Private Sub txtDataLogsLocation_TextUpdate(sender As Object, e As EventArgs) Handles txtDataLogsLocation2.TextChanged
        ' The location is saved on every text change, so partial paths are stored while the user
        ' types.
        AppObject.AppSettings.ComLogsLocation = txtDataLogsLocation2.Text
    End Sub
    Private Sub cbResolveExceptions_Click(sender As Object, e As EventArgs) Handles cbResolveExceptions.Click
        TryResolveSerialHardwareException()
    End Sub

    ''' <summary>
    ''' Applies the saved font string to the text area. An empty setting keeps the current font, and
    ''' an unparsable one is ignored.
    ''' </summary>
    Private Sub SetRuntimeTerminalFont()
        Try
            If Not String.IsNullOrEmpty(AppObject.AppSettings.TerminalFont) Then
                Dim fontConverter As New FontConverter()
                Dim fnt As Font = DirectCast(fontConverter.ConvertFromString(AppObject.AppSettings.TerminalFont), Font)
                txtSerialData.Font = fnt
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SerialDataSetFont_Click(sender As Object, e As EventArgs) Handles SerialDataSetFont.Click
        ' The dialog starts with the saved font when it can be parsed. On OK, the font is stored
        ' as a FontConverter string, the same form SetRuntimeTerminalFont reads back.
        Using fnd As New FontDialog()
            Try
                If Not String.IsNullOrEmpty(AppObject.AppSettings.TerminalFont) Then
                    Dim fontConverter As New FontConverter()
                    Dim fnt As Font = DirectCast(fontConverter.ConvertFromString(AppObject.AppSettings.TerminalFont), Font)
                    fnd.Font = fnt
                End If
            Catch ex As Exception
            End Try
            If fnd.ShowDialog(Me) = DialogResult.OK Then
                Try
                    Dim fontConverter As New FontConverter()
                    AppObject.AppSettings.TerminalFont = fontConverter.ConvertToString(fnd.Font)
                    txtSerialData.Font = fnd.Font
                Catch ex As Exception
                    ' A failed conversion is reported on the menu item's caption, and the font
                    ' setting is left as it was.
                    SerialDataSetFont.Text = "Unable to set font"
                End Try
            End If
        End Using
    End Sub

    Private Sub txtSerialData_DoubleClick(sender As Object, e As EventArgs) Handles txtSerialData.DoubleClick
        ' A double-click always turns auto-scroll back on.
        If (Not cbAutoScroll.Checked) Then
            cbAutoScroll.Checked = True
        End If
    End Sub

    Partial Public Class WinFormProfessionalRenderer
        Inherits ToolStripProfessionalRenderer

        ''' <summary>
        ''' Draws tool strips using the supplied color table.
        ''' </summary>
        Public Sub New(colors As VisualMicroVSThemeColorTable)
            MyBase.New(colors)
        End Sub

        Partial Public Class VisualMicroVSThemeColorTable
            Inherits ProfessionalColorTable

            Public Sub New()
                ' Turning system colors off makes the table use its own colors rather than the
                ' system ones.
                Me.UseSystemColors = False
            End Sub
        End Class
    End Class

End Class
