' Opens the viewer's connection to a board, turns received data into text in a shared buffer, and
' keeps the debug session and its visualization menus in step. SerialBegin wraps _SerialBegin.
' _SerialBegin refreshes settings, runs SerialEnd, picks a port class from the port name and
' discovery results, opens the port, and loads debug symbols to decide whether debugging starts on
' that port. Every debug start, stop or pause goes through the OnUIDebug helpers, which keep the
' Start, Pause and Stop items consistent and notify the app object. Visualization menu items keep
' their window or assembly info in Tag, and per-project string properties named
' VM.DebugExt.<name>.Enabled or .Visible store the user's choices.
Imports Visual.Micro
Imports Visual.Micro.TorneZaAPI
Imports System.Drawing
Imports System.Windows.Forms
Imports EnvDTE
Imports Visual.Micro.Debugger.Extensions

Partial Public Class SerialViewer
    Inherits System.Windows.Forms.UserControl

#Region "EventMessaging - ASync"

    ''' <summary>
    ''' This marshals to the UI thread with a synchronous Invoke and then re-enters on that thread.
    ''' Exceptions are reported in the serial text, and a failed restart leaves debugging off.
    ''' </summary>
    Public Sub ReStartDebugSession(oProject As EnvDTE.Project)
        Try
            If txtSerialData.InvokeRequired Then
                Dim d As New ReStartDebugSessionConsumer(AddressOf ReStartDebugSession)
                txtSerialData.Invoke(d, New Object() {oProject})
            Else
                ' Order matters: the listener is stopped and DebugState set to Off before symbols
                ' for oProject are loaded. Debugging therefore only comes back on when the new
                ' load yields symbols.
                _AppObject.ActiveDebugListener = Nothing
                Me.DebugListener.DebugStop()
                Me.DebugState = DebugStates.Off
                Me.DebugListener.LoadDebugSymbolsOfProject(oProject)
                ' Without symbols nothing can be debugged, so the menus are reset to the stopped
                ' layout.
                If Me.DebugListener.HasSymbols Then
                    Me.BtnDebug.Enabled = True
                    Me.DebugListener.DebugStart()
                    Me.DebugState = DebugStates.On
                    OnUIDebugStarted()
                Else
                    OnUIDebugStopped()
                End If
            End If
        Catch ex As Exception
            SerialMsgReceivedDelegate("Unable to restart debugging: " & ex.Message & Environment.NewLine)
        End Try
    End Sub
    ''' <summary>
    ''' While running, Start is disabled and Pause and Stop are enabled. In tutorial mode the
    ''' tutorial message is marked as done once debugging has started.
    ''' </summary>
    Private Sub OnUIDebugStarted()
        StartToolStripMenuItem.Enabled = False
        PauseToolStripMenuItem.Enabled = True
        StopToolStripMenuItem.Enabled = True
        AppObject.OnUIDebugStarted()

        If AppObject.AppSettings.MicroTutorialMode Then tutorialMsgDone = True
    End Sub
    ''' <summary>
    ''' This is the inverse of the started layout. The "Debug off" notice is written only in
    ''' tutorial mode.
    ''' </summary>
    Private Sub OnUIDebugStopped()
        StartToolStripMenuItem.Enabled = True
        PauseToolStripMenuItem.Enabled = False
        StopToolStripMenuItem.Enabled = False
        If AppObject.AppSettings.MicroTutorialMode Then SerialMsgReceivedDelegate("Debug off" & Environment.NewLine)
        AppObject.OnUIDebugStopped()
    End Sub
    ''' <summary>
    ''' Paused keeps Stop enabled so a paused session can still be ended, and re-enables Start so it
    ''' can be resumed.
    ''' </summary>
    Private Sub OnUIDebugPaused()
        StartToolStripMenuItem.Enabled = True
        PauseToolStripMenuItem.Enabled = False
        StopToolStripMenuItem.Enabled = True
        SerialMsgReceivedDelegate("Debug monitoring paused (the hardware might continue)" & Environment.NewLine)
        AppObject.OnUIDebugPaused()
    End Sub
    ''' <summary>
    ''' An item's Tag holds one of two types. A MicroDebugDataExtensionAssemblyInfo means the item
    ''' has not been opened yet, and a DebugToolWindowInfo means its window exists. The two Try
    ''' blocks below act as a type switch on that Tag.
    ''' </summary>
    Private Sub OtherWindowsToolStripMenuItem_DropDownItemClicked(sender As Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles OtherWindowsToolStripMenuItem.DropDownItemClicked
        Try
            Dim mnuBase = DirectCast(e.ClickedItem, ToolStripMenuItem)
            If mnuBase.Tag Is Nothing Then Return
            ' If Tag is already a window info, the click flips Checked, shows or hides the window
            ' and stores "1" or "0". If Tag is still an assembly info, the cast to window info
            ' throws after Checked was flipped, and the empty Catch passes control to the second
            ' block.
            Try
                mnuBase.Checked = Not mnuBase.Checked
                Dim tw = DirectCast(mnuBase.Tag, DebugListener.DebugToolWindowInfo)
                If mnuBase.Checked Then
                    tw.Window.Show()
                Else
                    tw.Window.Hide()
                End If
                If mnuBase.Checked = False Then
                    _AppObject.SetProjectStringProperty("VM.DebugExt." & tw.MicroAssemblyInfo.Name & ".Enabled", _AppObject.StartupOrActiveProject, "0")
                    ' Hiding also pauses the visualization and showing sets it running, so a
                    ' hidden window does not keep processing debug data.
                    tw.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.paused)
                Else
                    _AppObject.SetProjectStringProperty("VM.DebugExt." & tw.MicroAssemblyInfo.Name & ".Enabled", _AppObject.StartupOrActiveProject, "1")
                    tw.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.running)
                End If
            Catch
            End Try

            ' The cast to assembly info only succeeds for items not opened yet. It opens or gets
            ' the extension window, then swaps Tag to the window info so later clicks take the
            ' toggle path. Checked = True overrides the flip from the first block. For items
            ' already opened, the cast fails and the error is ignored.
            Try

                Dim extAssemblyInfo = DirectCast(e.ClickedItem.Tag, MicroDebugDataExtensionAssemblyInfo)
                Dim tw = Me.DebugListener.OpenOrGetVisualizationExtension(extAssemblyInfo, False, True)
                mnuBase.Tag = tw
                mnuBase.Checked = True
                _AppObject.SetProjectStringProperty("VM.DebugExt." & extAssemblyInfo.Name & ".Enabled", _AppObject.StartupOrActiveProject, "1")
            Catch
            End Try
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The first two drop-down entries are kept, and every entry from index 2 onward is rebuilt.
    ''' Removal runs backwards so RemoveAt does not shift indices still to be removed. With 5
    ''' entries it removes 4, then 3, then 2.
    ''' </summary>
    Friend Sub AddOnUserDemandVisualizationsMenuItems()
        For n = OtherWindowsToolStripMenuItem.DropDownItems.Count - 1 To 2 Step -1
            OtherWindowsToolStripMenuItem.DropDownItems.RemoveAt(n)
        Next
        For Each extAssemblyInfo In MicroDebugDataExtensionsFinder.GetWhenUserDemandsExtensionList

            Dim mnuBase = DirectCast(OtherWindowsToolStripMenuItem.DropDownItems.Add(extAssemblyInfo.Caption), ToolStripMenuItem)
            mnuBase.Tag = extAssemblyInfo
            ' Only an exact "1" counts as enabled. PerformClick replays a click, so the saved
            ' setting reopens the extension through the click handler above.
            If _AppObject.GetProjectStringProperty("VM.DebugExt." & extAssemblyInfo.Name & ".Enabled", _AppObject.StartupOrActiveProject) = "1" Then
                mnuBase.PerformClick()
            End If
        Next

    End Sub
    ''' <summary>
    ''' Only the visualizations menu is cleared. Entries come back one at a time through
    ''' AddVisualizationMenu.
    ''' </summary>
    Private Sub RedrawVisualizationMenu()
        VisualizationsToolStripMenuItem.DropDownItems.Clear()
    End Sub
    Friend Sub AddVisualizationMenu(tw As DebugListener.DebugToolWindowInfo)
        ' ContainsKey matches on item Name, which is set to the assembly name below, so each
        ' extension appears at most once.
        If VisualizationsToolStripMenuItem.DropDownItems.ContainsKey(tw.MicroAssemblyInfo.Name) Then Return
        Dim mnuBase = DirectCast(VisualizationsToolStripMenuItem.DropDownItems.Add(tw.MicroAssemblyInfo.Caption), ToolStripMenuItem)
        mnuBase.Tag = tw
        mnuBase.Name = tw.MicroAssemblyInfo.Name
        ' Visible is the reverse default from Enabled: any stored value other than "0" leaves the
        ' item checked.
        If _AppObject.GetProjectStringProperty("VM.DebugExt." & mnuBase.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0" Then
            mnuBase.Checked = True
        Else
            mnuBase.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' The defaults differ by window. The message and serial windows need an explicit "1", while
    ''' the trace window is on unless the value is "0".
    ''' </summary>
    Public Sub OnOpenWindow()
        Dim f As Boolean = IIf(_AppObject.GetProjectStringProperty("VM.DebugTextMessages.MessageWindow", _AppObject.StartupOrActiveProject) = "1", True, False)
        MessageOutputWindowToolStripMenuItem.Checked = f
        f = IIf(_AppObject.GetProjectStringProperty("VM.DebugTextMessages.SerialWindow", _AppObject.StartupOrActiveProject) = "1", True, False)
        SerialTextAreaToolStripMenuItem.Checked = f
        f = IIf(_AppObject.GetProjectStringProperty("VM.DebugTextMessages.TraceWindow", _AppObject.StartupOrActiveProject) <> "0", True, False)
        TraceOutputWindowToolStripMenuItem.Checked = f
    End Sub

    ''' <summary>
    ''' Exceptions from _SerialBegin are swallowed, so pauseSerialTimers is always cleared again.
    ''' UITimer is enabled even if the open fails.
    ''' </summary>
    Public Sub SerialBegin(Optional SilentErrors As Boolean = False)
        UITimer.Enabled = True
        pauseSerialTimers = True
        Try
            _SerialBegin(SilentErrors)
        Catch ex As Exception

        End Try
        pauseSerialTimers = False
    End Sub
    ''' <summary>
    ''' SilentErrors has no declared type, so it is an Object compared with Booleans at run time.
    ''' True selects the silent path, which opens early with a 1 ms wait and suppresses most
    ''' messages.
    ''' </summary>
    Public Sub _SerialBegin(SilentErrors)
        UITimer.Interval = _AppObject.AppSettings.ComReadFrequencyMs
        settingsComShowTimestamp = AppObject.AppSettings.ComShowTimestamp
        settingsComScreenBufferSize = AppObject.AppSettings.ComScreenBufferSize
        ' Each open starts a new StringWriter, so text buffered during an earlier session is
        ' dropped.
        _SerTextBuffer = New IO.StringWriter
        newDataIsAvailable = False
        Try
            AppObject.ClearStatusbarMessage()
        Catch
        End Try
        If SketchBase.SupportPaidSerialViewerOptions = False Then
            If cbResolveExceptions.Enabled Then
                cbResolveExceptions.Enabled = False
            End If
        Else
            If cbResolveExceptions.Enabled = False Then
                cbResolveExceptions.Enabled = True
            End If

        End If

        ' Silent opens skip reapplying the window choices and text styles.
        If SilentErrors = False Then
            OnOpenWindow()
            SetCtlTextStyles()
        End If
        ' Returns while the IDE debugger is in break mode. This check comes before BtnDebug is
        ' disabled, so that button keeps its previous state.
        If AppObject.AppObject.DTE.Debugger.CurrentMode = EnvDTE.dbgDebugMode.dbgBreakMode Then
            SerialMsgReceivedDelegate("Ensure debugger is not in break mode when attempting to open/close the serial port." & Environment.NewLine)
            Return
        End If

        BtnDebug.Enabled = False
        Try
            ' BtnDebug is disabled first, so returning here when Connect is unticked leaves
            ' debugging unavailable.
            If BtnConnectDisconnect.Checked = False Then Return
        Catch
        End Try

        Try
            If cbAutoScroll.Checked = False Then cbAutoScroll.Checked = True
        Catch
        End Try

        Try
            ' When the sketch does not support reconnect, the setting is forced off and the menu
            ' item stops toggling on click, so the check below mirrors False.
            If SketchBase.SupportSerialReconnect = False Then
                If _AppObject.AppSettings.ComReConnect Then
                    _AppObject.AppSettings.ComReConnect = False
                End If
                SerialReConnect.ForeColor = textCol
                SerialReConnect.CheckOnClick = False
            End If
            If SerialReConnect.Checked <> _AppObject.AppSettings.ComReConnect Then
                SerialReConnect.Checked = _AppObject.AppSettings.ComReConnect
            End If
        Catch
        End Try
        Try
            If SketchBase.SupportPaidSerialViewerOptions Then
                lbUseCStrParser.Enabled = True
            End If
        Catch
        End Try

        Try
            ' SerialEnd runs before a new SerialPort is assigned below. Any error from it is
            ' ignored so the open still proceeds.
            SerialEnd(False)
        Catch
        End Try

        Try
            DataLogBegin()
        Catch
        End Try

        Try
            ' Button colour tracks progress: yellow while opening, green when open, and textCol on
            ' failure or idle.
            BtnConnectDisconnect.ForeColor = Color.Yellow
        Catch
        End Try

        If SilentErrors = False Then
            SerialMsgReceivedDelegate("Opening port" & Environment.NewLine)
        End If

        Dim bp As Global.Visual.Micro.Utils.BoardPort = Nothing
        Dim IsBoardPort As Boolean = False
        ' A discovered port whose plugin supplies a console type is treated as a board port, and
        ' that type decides the port class.
        If (SketchBase.discoveredPorts IsNot Nothing AndAlso SketchBase.discoveredPorts.ContainsKey(PortName)) Then
            bp = SketchBase.discoveredPorts(PortName)
            If bp.MCUPluginDiscoverer IsNot Nothing AndAlso bp.MCUPluginDiscoverer.consoleType IsNot Nothing Then
                IsBoardPort = True
            End If
        End If
        Dim mon As MCUCommHelpers.MCUMonitorBase = Nothing

        Try
            If (SketchBase.discoveryManagerAvailable) Then
                ' A failed monitor lookup leaves mon as Nothing, so the port is simply not a
                ' monitor port.
                mon = SketchBase.discoveryManager.MonitorManager.ResolveMonitorByPortName(PortName)
            End If
        Catch
        End Try

        Dim IsMonitorPort As Boolean = mon IsNot Nothing AndAlso mon.consoleType IsNot Nothing

        ' The local branch runs when the name has no dot, or a dot at index 0, or when discovery
        ' supplied a type. "COM3" gives -1 and goes local. A name like "abc.def" gives 3 and goes
        ' to the network branch unless it was discovered.
        If PortName.IndexOf(".") <= 0 Or IsBoardPort Or IsMonitorPort Then
            ' Precedence is the board plugin type, then the monitor type, then the "usb:" prefix,
            ' then an ordinary serial port.
            If IsBoardPort Then
                Dim portType As System.Type = bp.MCUPluginDiscoverer.consoleType
                ' Activator passes PortName as the only constructor argument, so the console type
                ' must have a constructor that takes one name.
                SerialPort = CType(Activator.CreateInstance(portType, New Object() {PortName}), ConsolePortUtils.ConsolePortBase)
                If bp IsNot Nothing Then SerialPort.OwnerBoardPort = bp
                If SerialPort Is Nothing Then
                    SerialMsgReceivedDelegate(String.Format("Failed to create teensy discovered port '{0}' ", PortName) & Environment.NewLine)
                    BtnConnectDisconnect.ForeColor = textCol
                    Return
                End If
            ElseIf IsMonitorPort Then
                Dim portType As System.Type = mon.consoleType
                SerialPort = CType(Activator.CreateInstance(portType, New Object() {PortName}), ConsolePortUtils.ConsolePortBase)
                ' OwnerBoardPort is attached only when discovery also matched this name. In the
                ' monitor case bp may still be Nothing.
                If bp IsNot Nothing Then SerialPort.OwnerBoardPort = bp
                If SerialPort Is Nothing Then
                    SerialMsgReceivedDelegate(String.Format("Failed to create monitor port '{0}' ", PortName) & Environment.NewLine)
                    BtnConnectDisconnect.ForeColor = textCol
                    Return
                End If
            ElseIf PortName.IndexOf("usb:") = 0 Then
                SerialPort = New ConsolePortUtils.ConsoleTeensyPortBase(PortName)
                If SerialPort Is Nothing Then
                    SerialMsgReceivedDelegate(String.Format("Failed to create teensy port '{0}' ", PortName) & Environment.NewLine)
                    BtnConnectDisconnect.ForeColor = textCol
                    Return
                End If
            Else
                SerialPort = New ConsolePortUtils.ConsoleSerialPortBase(PortName)
                If SerialPort Is Nothing Then
                    SerialMsgReceivedDelegate(String.Format("Failed to create console port '{0}' ", PortName) & Environment.NewLine)
                    BtnConnectDisconnect.ForeColor = textCol
                    Return
                End If

            End If
        Else
            'extract host name
            'uses the default boards configs
            Try
                ' For network names the board preference upload.via_ssh set to "true" selects SSH.
                ' Otherwise a UDP client is built with build.mcu. Any exception here aborts the
                ' open with a message.
                If AppObject.SketchEditor.getBoardPreferences().[get]("upload.via_ssh") = "true" Then
                    SerialPort = New ConsolePortUtils.ConsoleSSHPortBase(PortName)
                    If SerialPort Is Nothing Then
                        SerialMsgReceivedDelegate(String.Format("Failed to create ssh port '{0}' ", PortName) & Environment.NewLine)
                        BtnConnectDisconnect.ForeColor = textCol
                        Return
                    End If
                Else
                    SerialPort = New ConsolePortUtils.ConsoleUDPClientBase(PortName, AppObject.SketchEditor.getBoardPreferences().[get]("build.mcu"))
                    If SerialPort Is Nothing Then
                        SerialMsgReceivedDelegate(String.Format("Failed to create console udp port '{0}' ", PortName) & Environment.NewLine)
                        BtnConnectDisconnect.ForeColor = textCol
                        Return
                    End If
                End If
            Catch ex2 As Exception
                SerialMsgReceivedDelegate(String.Format("Failed to create network port '{0}': {1}", PortName, ex2.Message) & Environment.NewLine)
                BtnConnectDisconnect.ForeColor = textCol
                Return
            End Try
        End If
        ' DTR and RTS come from the checkboxes into locals because TryOpen takes them as
        ' arguments, and ForceDTR may later raise DtrEnable.
        Dim DtrEnable As Boolean = chk_dtr.Checked
        Dim RtsEnable As Boolean = chk_rts.Checked
        ' Setting errors are ignored so that a port class that rejects a setting can still be
        ' opened.
        Try
            SerialPort.BaudRate = PortSpeed
            SerialPort.DtrEnable = DtrEnable
            SerialPort.RtsEnable = RtsEnable
            SerialPort.Parity = PortParity
            SerialPort.StopBits = PortStopBits
        Catch
        End Try

        Try
            _SerPacketCounter = 0
            If SilentErrors = False Then
                If cbAutoClear.Checked Then SerialMsgResetDelegate()
            End If
            ' When reconnect is off, DoEvents lets the UI repaint, for example the yellow button,
            ' before a blocking open.
            If AppObject.AppSettings.ComReConnect = False Then System.Windows.Forms.Application.DoEvents()
            ' Silent opens happen here, before the debug listener runs. Non-silent opens happen
            ' further down, after the symbols may have changed the baud rate and DTR.
            If SilentErrors = True Then
                Try
                    SerialPort.ReadTimeout = AppObject.AppSettings.ComReadTimeout
                    SerialPort.ReadBufferSize = 40960
                    SerialPort.WriteBufferSize = 1024 * 20
                    SerialPort.DiscardNull = True

                    Dim tw As Long
                    If SilentErrors = True Then
                        tw = 1
                    Else
                        tw = 5000
                    End If
                    ' TryOpen result: 0 aborts. -1 with reconnect ticked clears reconnect and
                    ' aborts. Any other value continues only if the port is actually open. r below
                    ' 1 resets the button colour. For example, -1 with reconnect unticked reaches
                    ' the else branch and returns if IsOpen is False.
                    Dim r = SerialPort.TryOpen(tw, RtsEnable, DtrEnable)
                    If r < 1 Then BtnConnectDisconnect.ForeColor = textCol
                    If r = 0 Then
                        Return
                    ElseIf r = -1 AndAlso SerialReConnect.Checked Then
                        SerialReConnect.Checked = False
                        Return
                    Else
                        If SerialPort Is Nothing Then Return
                        If SerialPort.IsOpen = False Then Return
                        Try
                            If SerialPort.IsOpen Then
                                SerialMsgReceivedDelegate("Port open" & Environment.NewLine)
                                BtnConnectDisconnect.ForeColor = Color.Green
                            End If
                        Catch
                        End Try
                    End If
                Catch portex As Exception
                    SerialMsgReceivedDelegate("Unexpected exception opening port: " & portex.Message & Environment.NewLine)
                    BtnConnectDisconnect.ForeColor = textCol
                    Return
                End Try
            End If

            UploadedProgramSettings = Nothing

            Try
                ' The listener is created once per control and reused on later opens.
                If IsNothing(DebugListener) Then
                    Try
                        Me.DebugListener = New DebugListener(Me, Me)
                    Catch ex As Exception
                        SerialMsgReceivedDelegate("Visual Micro was unable to create a debug listener")
                    End Try
                End If
                If Me.DebugListener IsNot Nothing Then
                    Dim reload = ""
                    _AppObject.ReloadDebuggerExtensions(reload)


                    ' Here symbols load with Nothing, while ReStartDebugSession passes a specific
                    ' project.
                    Me.DebugListener.LoadDebugSymbolsOfProject(Nothing)
                    If Me.DebugListener.HasSymbols Then
                        RedrawVisualizationMenu()
                        If Me.DebugListener.LocalDebugPortSpecificPort = "" Then
                            'not really needed
                            Me.DebugListener.LocalDebugPortSpecificPort = _AppObject.SelectedPort
                        End If
                        ' A speed stored with the symbols overrides the toolbar. Example: toolbar
                        ' 9600 and symbol speed "115200" adds "115200" to the list if missing,
                        ' sets BaudRate to 115200 and moves the selection. A non-numeric value
                        ' makes CDbl throw into the outer Catch.
                        If Me.DebugListener.LocalDebugPortSpecificSpeed <> "" Then
                            If (CDbl(Me.DebugListener.LocalDebugPortSpecificSpeed) <> PortSpeed) Then
                                'not responding to setting from toolbar here.
                                Try
                                    If txtPortSpeed.Items.IndexOf(Me.DebugListener.LocalDebugPortSpecificSpeed) = -1 Then txtPortSpeed.Items.Add(Me.DebugListener.LocalDebugPortSpecificSpeed)
                                    SerialPort.BaudRate = Convert.ToInt32(Me.DebugListener.LocalDebugPortSpecificSpeed)
                                Catch
                                End Try
                            End If
                            If txtPortSpeed.SelectedIndex <> txtPortSpeed.Items.IndexOf(Me.DebugListener.LocalDebugPortSpecificSpeed) Then
                                'reset the speed to the speed used in the program
                                Try
                                    txtPortSpeed.SelectedIndex = txtPortSpeed.Items.IndexOf(Me.DebugListener.LocalDebugPortSpecificSpeed)
                                    SerialPort.BaudRate = Convert.ToInt32(Me.DebugListener.LocalDebugPortSpecificSpeed)
                                Catch exd As Exception
                                    SerialMsgReceivedDelegate("Unable to select port speed for debugging")
                                End Try
                            End If
                        End If

                        ' Both the port and the local DtrEnable are updated, so the later TryOpen
                        ' also raises DTR.
                        If Me.DebugListener.ForceDTR Then
                            SerialPort.DtrEnable = True
                            DtrEnable = True
                        End If
                        ' Debugging starts only when the symbols' port equals this PortName. An
                        ' empty symbol port was filled with the selected port above.
                        If (Me.DebugListener.LocalDebugPortSpecificPort = PortName AndAlso Me.DebugListener.HasSymbols) Then
                            Me.BtnDebug.Enabled = True
                            Me.DebugListener.DebugStart()
                            Me.DebugState = DebugStates.On
                            OnUIDebugStarted()
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Listener failures are reported only when add-in tracing is on, and the open
                ' continues.
                If _AppObject.AppSettings.AddInTrace Then SerialMsgReceivedDelegate("Unable to setup debug listener" & vbCrLf)
            End Try

            ' This is the non-silent open: a 100 ms read timeout and a 5500 ms wait, because
            ' SilentErrors is False on this path.
            If SilentErrors = False And SerialPort.IsOpen = False Then
                SerialPort.ReadTimeout = 100
                SerialPort.ReadBufferSize = 40960
                SerialPort.WriteBufferSize = 1024 * 20
                SerialPort.DiscardNull = True

                Dim t As Long
                If SilentErrors = True Then
                    t = 1
                Else
                    t = 5500
                End If
                BtnConnectDisconnect.ForeColor = Color.Yellow

                If SerialPort.TryOpen(t, RtsEnable, DtrEnable) = -1 Then
                    If SerialReConnect.Checked Then
                        SerialReConnect.Checked = False
                    End If
                End If
                Try
                    If SerialPort.IsOpen Then
                        SerialMsgReceivedDelegate("Port open" & Environment.NewLine)
                    Else
                        SerialMsgReceivedDelegate(SerialPort.PortOpeningErrorMessage & Environment.NewLine)
                    End If
                Catch
                End Try
            End If
            ' On success, both buffers are discarded so bytes from before the open are not shown.
            ' The open time is recorded for the write delay in SerialMsgRequestWriteHandler.
            If SerialPort.IsOpen Then
                BtnConnectDisconnect.ForeColor = Color.Green
                portInError = False

                SerialPort.DiscardInBuffer()
                SerialPort.DiscardOutBuffer()
                SerialPort.DiscardNull = True

                _SerPortOpenedAtTime = DateTime.Now
            Else
                ' A failed open also stops any debug session and resets the debug menus.
                BtnConnectDisconnect.ForeColor = textCol
                If (DebugListener IsNot Nothing) Then
                    BtnDebug.Enabled = False
                    Me.DebugListener.DebugStop()
                    Me.DebugState = DebugStates.Off
                    OnUIDebugStopped()
                End If
                If SilentErrors = False Then
                    SerialMsgReceivedDelegate("Port failed to open" & Environment.NewLine)
                    ' TipReconnectGiven limits the retry tip to once per control instance.
                    If AppObject.AppSettings.ComReConnect = False And TipReconnectGiven = False Then
                        TipReconnectGiven = True
                        SerialMsgReceivedDelegate("To try connecting again untick and then tick the 'Connect' button or switch on communications 'Auto Reconnect' in the options" & Environment.NewLine)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Silent mode swallows the error without a message or a colour reset.
            If SilentErrors = False Then
                SerialMsgReceivedDelegate("Port open error: " & ex.Message & Environment.NewLine)
                BtnConnectDisconnect.ForeColor = textCol
            End If
        End Try

    End Sub



    ''' <summary>
    ''' Clearing is skipped once the control is closing.
    ''' </summary>
    Public Sub SerialMsgResetHandler()
        ': Be Invoke-ed
        If Not IsCloseing Then txtSerialData.Text = ""
    End Sub
    Public Sub SerialMsgRequestWriteHandler(ByVal o As Object)
        ': Be Invoke-ed

        If IsCloseing Then Return
        If SerialPort Is Nothing Then Return
        If SerialPort.IsOpen = False Then Return
        ' Writes are dropped for 2 seconds after opening. With the port opened at t=0, a write at
        ' t=1.5 s is discarded and one at t=2 s is sent.
        If (DateTime.Now - _SerPortOpenedAtTime).TotalSeconds < 2 Then Return
        'Catch the IO commands which will fail when not talking to a board with bootloader or terminal emulator
        Try
            SerialPort.Write(CStr(o))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The decoder is a field so its partial-character state survives from one received chunk to
    ''' the next.
    ''' </summary>
    Private _SerUtf8Decoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()
    Public Sub SerialMsgBytesReceivedHandler(b() As Byte)
        ': Be Invoke-ed
        If IsCloseing Then Return
        ' Empty chunks are skipped so the new-text flag is not raised without text.
        If b.Length <> 0 Then
            ' Chunks share one decoder, so a multi-byte UTF-8 character split across two
            ' calls is joined up.
            Dim chars(_SerUtf8Decoder.GetCharCount(b, 0, b.Length) - 1) As Char
            ' GetCharCount includes bytes held from the previous call. A 3-byte character split
            ' 2+1 yields no character on the first call and one character on the second.
            _SerUtf8Decoder.GetChars(b, 0, b.Length, chars, 0)
            Dim br As New String(chars)
            ' CR is stripped first and LF then becomes CRLF, so "a\r\nb", "a\nb" and "a\r\r\nb"
            ' all become "a\r\nb", and a lone CR disappears.
            Dim X As String = br.Replace(vbCr, "").Replace(vbLf, vbCrLf)
            SerTextBuffer_Append(X)
            _SerTextHasNewTextInBuffer = True
        End If
    End Sub
    ''' <summary>
    ''' Both receive handlers set this flag. Other code in the class can reset it after reading the
    ''' buffer.
    ''' </summary>
    Friend Property SerTextHasNewTextInBuffer As Boolean
        Get
            Return _SerTextHasNewTextInBuffer
        End Get
        Set(value As Boolean)
            _SerTextHasNewTextInBuffer = value
        End Set
    End Property
    Public Sub SerialMsgReceivedHandler(ByVal s As String)
        ': Be Invoke-ed
        'Catch the IO commands which will fail when not talking to a board with bootloader or terminal emulator
        If IsCloseing Then Return
        ' Null or empty strings are ignored. Unlike the byte handler, errors here are swallowed.
        If String.IsNullOrEmpty(s) Then Return
        Try
            Dim X As String = s.Replace(vbCr, "").Replace(vbLf, vbCrLf)
            SerTextBuffer_Append(X)
            _SerTextHasNewTextInBuffer = True
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Writes go through SerTextBuffer, and _SerialBegin replaces _SerTextBuffer on each open. The
    ''' ByRef string is not modified.
    ''' </summary>
    Friend Sub SerTextBuffer_Append(ByRef s As String)
        SerTextBuffer.Write(s)
    End Sub

#End Region

End Class
