' Serial monitor tool window behaviour. It sends typed text to the open SerialPort with a chosen
' line ending, applies toolbar port settings, paints controls in Visual Studio theme colours, can
' echo to another viewer's port, and prepares per-file log buffers. InitUI must run first, on the
' UI thread through InitUIViaInvoke: it creates the send combobox, fills the setting lists and
' wires the message delegates and theme handler that later code calls. A send starts at the Enter
' key-up or the send button, goes through manualSendRequested and then DoSendData, which writes to
' SerialPort, logs to "conversation.txt" and updates the send history. IsCloseing, set when the
' parent form closes, stops the setting handlers from touching the port.
Imports System.IO
Imports System.IO.Ports
Imports EnvDTE80
Imports Visual.Micro.LibShared.SerialIO
Imports Visual.Micro.MicroManager
Imports Visual.Micro.McuUtils
Imports Visual.Micro.Visual.Studio.Arduino.Debug

Imports EnvDTE
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.PlatformUI

Partial Class SerialViewer
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Builds the outbound string from the send box plus the selected line ending, writes it, logs
    ''' it and moves it to the top of the history. It returns early while normal events are
    ''' suppressed, the port is missing or closed, or the window is closing.
    ''' </summary>
    Private Sub DoSendData()
        If IsBusyStopNormalEvents Then Return
        If SerialPort Is Nothing OrElse Not SerialPort.IsOpen OrElse IsCloseing Then Return
        Dim lnend As String = ""
        Dim sOurStr As String = txtSendData.Text
        ' The indexes match the item order added in InitUI: 0 none, 1 LF, 2 CR, 3 CR LF. Any other
        ' index, such as -1 after the user types text that matches no item, sends that typed text
        ' as the ending. For example, index 3 with "AT" writes "AT" followed by CR LF.
        Select Case LineEndings.SelectedIndex
            Case 1
                lnend = vbLf
            Case 2
                lnend = vbCr
            Case 3
                lnend = vbCrLf
            Case 0
                lnend = ""
            Case Else
                lnend = LineEndings.Text
        End Select

        Try
            ' Clears the receive view before sending when the setting is on. A failure here,
            ' including a delegate not yet set by InitUI, is swallowed so the send still happens.
            If _AppObject.AppSettings.ComAutoClearOnSend Then
                SerialMsgResetDelegate()
            End If
        Catch ex As Exception
        End Try
        Try
            ' Write throws a TimeoutException after 500 ms instead of blocking the UI thread.
            ' The outer Catch reports that, and the text is not added to the history below.
            SerialPort.WriteTimeout = 500
            ' In CStr mode the text is first converted by StringFromCSharpLiteral. A conversion or
            ' write failure shows its message and returns before the history update. The log
            ' records the converted text, not what was typed.
            If _AppObject.AppSettings.ComUseCStrOutput Then
                Try
                    Dim sD As String = sOurStr
                    sD = Global.Visual.Micro.McuUtils.MicroIO.StringHelper.StringFromCSharpLiteral(sOurStr)
                    SerialPort.Write(sD + lnend)
                    DataLogAppend("conversation.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "Sent" & vbTab & sD + lnend)
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, "Visual Micro | Unable to send serial data")
                    Exit Sub 'do not add sOurStr to combobox, since sending failed with string format
                End Try
            Else
                SerialPort.Write(sOurStr + lnend)
                DataLogAppend("conversation.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "Sent" & vbTab & sOurStr + lnend)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Unable to send serial data")
            Exit Sub 'do not add sOurStr to combobox, since sending failed
        End Try

        Try
            ' Empty sends still go out as just the line ending, but they are not added to the
            ' history.
            If sOurStr = "" Then Exit Sub
            'insert or move item at top of combobox
            If txtSendData.Items.IndexOf(sOurStr) > -1 Then
                txtSendData.Items.Remove(sOurStr)
            End If
            txtSendData.Items.Insert(0, sOurStr)
            txtSendData.SelectedIndex = 0
            txtSendData.SelectAll()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub manualSendRequested()
        ' When the menu option is checked, unread inbound bytes are dropped, so anything read
        ' afterwards arrived after this manual send began.
        If (DiscardInboundWhenSendingToolStripMenuItem.Checked) AndAlso SerialPort IsNot Nothing AndAlso SerialPort.IsOpen Then
            SerialPort.DiscardInBuffer()
        End If
    End Sub

    Private Sub BtnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSendData.Click
        manualSendRequested()
        DoSendData()
        txtSendData.Focus() 'for some reason, the focus is not set to the combobox destination downlist editbox
    End Sub

    ''' <summary>
    ''' Reads the current theme colours into textCol, backCol, buttonHighlight and borderColor, then
    ''' applies them to the window, the panels, both tool strips and the text boxes. Any failure
    ''' inside the outer Try leaves the remaining controls in their previous colours.
    ''' </summary>
    Private Sub SetCtlTextStyles()
        Try

            AppObject.ToolWindowTextControlSetStyle(txtSerialData)

            'InitializeThemeColors
            textCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)
            backCol = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientMiddleColorKey)
            buttonHighlight = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowButtonHoverActiveColorKey)
            borderColor = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBorderColorKey)
            Me.BackColor = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey)
            Me.ForeColor = textCol

            Panel1.BackColor = backCol
            Panel1.ForeColor = textCol
            Panel1.BorderStyle = System.Windows.Forms.BorderStyle.None

            txtSendData.BackColor = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxBackgroundColorKey)
            txtSendData.ForeColor = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxTextColorKey)

            txtSerialData.BackColor = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey)
            txtSerialData.ForeColor = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)

            SetRuntimeTerminalFont()

            'Set toolstripcontainer color
            backCol = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientMiddleColorKey)
            ToolStripContainer1.BottomToolStripPanel.BackColor = backCol
            ToolStripContainer1.BottomToolStripPanel.ForeColor = textCol
            ToolStripContainer1.TopToolStripPanel.BackColor = backCol
            ToolStripContainer1.TopToolStripPanel.ForeColor = textCol
            ToolStripContainer1.ContentPanel.BackColor = backCol
            ToolStripContainer1.ContentPanel.ForeColor = textCol
            ToolStripContainer1.BackColor = backCol
            ToolStripContainer1.ForeColor = textCol
            ' Both tool strips get the themed renderer before SetToolStripStyle colours the
            ' controls they host.
            ToolStrip1.Renderer = New WinFormProfessionalRenderer(New WinFormProfessionalRenderer.VisualMicroVSThemeColorTable)
            SetToolStripStyle(ToolStrip1)
            Try
                ' Walks from ToolStrip1 up through each parent using late binding. Each level has
                ' its own Try, so an ancestor without a BorderStyle property is skipped but the
                ' walk continues to the top.
                Dim tool As Object = ToolStrip1
                While tool IsNot Nothing
                    Try
                        tool.BackColor = backCol
                        tool.ForeColor = textCol
                        tool.BorderStyle = System.Windows.Forms.BorderStyle.None
                    Catch ex As Exception
                    End Try
                    tool = tool.Parent
                End While
            Catch ex As Exception
            End Try

            ToolStrip2.Renderer = New WinFormProfessionalRenderer(New WinFormProfessionalRenderer.VisualMicroVSThemeColorTable)
            SetToolStripStyle(ToolStrip2)
            Try
                If ToolStrip2.ContextMenuStrip IsNot Nothing Then
                    ToolStrip2.ContextMenuStrip.ForeColor = textCol
                    ToolStrip2.ContextMenuStrip.BackColor = backCol
                End If
            Catch ex As Exception
            End Try
            Try
                ' Unlike the ToolStrip1 walk, one Try wraps this whole loop, so the first ancestor
                ' that rejects a colour ends the walk there.
                Dim tool As Object = ToolStrip2
                While tool IsNot Nothing
                    tool.BackColor = backCol
                    tool.ForeColor = textCol
                    tool = tool.Parent
                End While
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' Ignore if color/theme definitions not working
        End Try


    End Sub

    ''' <summary>
    ''' Colours each hosted control of the given strip. Controls whose type name contains
    ''' "ToolStripComboBox" get the combobox theme colours, and all others get backCol and textCol.
    ''' Each control has its own Try, so a control without BorderStyle keeps the colours already set
    ''' and the loop goes on.
    ''' </summary>
    Private Sub SetToolStripStyle(ByVal tool As Object)
        For Each c As Object In tool.Controls
            Try
                If c.GetType.ToString.Contains("ToolStripComboBox") Then
                    c.BackColor = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxBackgroundColorKey)
                    c.ForeColor = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxTextColorKey)
                Else
                    c.BackColor = backCol
                    c.ForeColor = textCol
                End If
                c.BorderStyle = System.Windows.Forms.BorderStyle.None
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Registered in InitUI, so a Visual Studio theme switch repaints the window without reopening
    ''' it.
    ''' </summary>
    Private Sub VSColorTheme_ThemeChanged(e As ThemeChangedEventArgs)
        SetCtlTextStyles()
    End Sub

    Private Sub RefreshColors()
        SetCtlTextStyles()
    End Sub
    ''' <summary>
    ''' InitUI creates controls and changes ToolStrip items, so a call from another thread is
    ''' marshalled to the thread that owns txtSerialData.
    ''' </summary>
    Sub InitUIViaInvoke()
        If txtSerialData.InvokeRequired Then
            txtSerialData.Invoke(New InitUIConsumer(AddressOf InitUI))
        Else
            InitUI()
        End If
    End Sub
    Sub InitUI()
        ' txtSendData is named in Handles clauses, so assigning a new instance here connects its
        ' KeyDown and KeyUp handlers. Inserting at index 0 makes it the first item on ToolStrip1.
        txtSendData = New ToolStripComboBoxStreched
        txtSendData.ToolTipText = "Data to send to the remote port/device." & vbCrLf &
                                 " Press the ENTER key to send or use the post message button next to this textbox." & vbCrLf &
                                 " Pro users can include escape characters within the outbound data when the 'CStr' button is enabled."
        ToolStrip1.Items.Insert(0, txtSendData)

        ' Inside this branch bEnable is always False, so every paid-only control is disabled. When
        ' paid options are supported, the designer's Enabled values stand.
        If Not TorneZaAPI.SketchBase.SupportPaidSerialViewerOptions Then
            Dim bEnable As Boolean = TorneZaAPI.SketchBase.SupportPaidSerialViewerOptions
            chkEnableLogging.Enabled = bEnable
            mnuLogOptions.Enabled = bEnable
            lbUseCStrParser.Enabled = bEnable
            SerialReConnect.Enabled = bEnable
        End If
        ' DoSendData relies on this item order to pick the line ending by index.
        LineEndings.Items.AddRange(New Object() {"No line ending", "Line Feed", "Carriage Return", "Both CR & LF"})

        ' Select to no passthrough
        listPassthrough.SelectedIndex = 0
        Try
            ' These delegates are what DoSendData and the receive path call. Until this line runs
            ' they are not set.
            SerialMsgReceivedDelegate = AddressOf SerialMsgReceivedHandler
            SerialMsgBytesReceivedDelegate = AddressOf SerialMsgBytesReceivedHandler
            SerialMsgResetDelegate = AddressOf SerialMsgResetHandler
            ' load standard baud rates
            For Each vt As Integer In StandardBaudRates
                txtPortSpeed.Items.Add(vt.ToString())
            Next

            ' load standard parities.
            For Each vt As String In StandardParities
                txtPortParity.Items.Add(vt.ToString())
            Next

            ' load standard stop bits.
            For Each vt As String In StandardStopBits
                txtPortStopBits.Items.Add(vt.ToString())
            Next

            ' load standard screen buffer sizes.
            For Each vi As Integer In StandardScreenBufferSizes
                txtScreenBuffer.Items.Add(vi.ToString())
            Next
            ' The handler is added last inside the Try, so if loading any list throws, theme
            ' changes are not followed.
            AddHandler VSColorTheme.ThemeChanged, AddressOf VSColorTheme_ThemeChanged
        Catch ex As Exception
            MsgBox("Visual micro unable to load the serial window" & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' IsCloseing is set before SerialEnd, so the setting handlers that fire during shutdown exit
    ''' without touching the port.
    ''' </summary>
    Private Sub _parentWindow_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs)
        IsCloseing = True
        SerialEnd(False)
    End Sub


    Private Sub cbLoopBack_CheckedChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Handles both TextChanged and SelectedIndexChanged, so a typed baud rate applies on every
    ''' keystroke while the port is open. A value the port rejects throws and is ignored. The rate
    ''' is saved to settings only when CanSavePortSpeed allows it.
    ''' </summary>
    Private Sub txtPortSpeed_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPortSpeed.TextChanged, txtPortSpeed.SelectedIndexChanged
        If Not IsCloseing Then
            Try
                If SerialPort Is Nothing Then Exit Sub
                If Not SerialPort.IsOpen Then Exit Sub
                SerialPort.BaudRate = PortSpeed
                If CanSavePortSpeed Then
                    AppObject.AppSettings.ComBaudRate = PortSpeed
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Applied only to an open port and not written to settings here, unlike the baud rate.
    ''' </summary>
    Private Sub txtPortParity_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPortParity.TextChanged, txtPortParity.SelectedIndexChanged
        If Not IsCloseing Then
            Try
                If SerialPort Is Nothing Then Exit Sub
                If Not SerialPort.IsOpen Then Exit Sub
                SerialPort.Parity = PortParity
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub txtPortStopBits_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPortStopBits.TextChanged, txtPortStopBits.SelectedIndexChanged
        If Not IsCloseing Then
            Try
                If SerialPort Is Nothing Then Exit Sub
                If Not SerialPort.IsOpen Then Exit Sub
                SerialPort.StopBits = PortStopBits
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The buffer size is saved whenever a SerialPort object exists, open or not. Nothing is
    ''' applied to the port itself.
    ''' </summary>
    Private Sub txtScreenBuffer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtScreenBuffer.TextChanged, txtScreenBuffer.SelectedIndexChanged
        If Not IsCloseing Then
            Try
                If SerialPort Is Nothing Then Exit Sub
                AppObject.AppSettings.ComScreenBufferSize = ScreenBuffer
            Catch ex As Exception
            End Try
        End If
    End Sub


    Private Sub LineEndings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LineEndings.SelectedIndexChanged
        ' The raw index is stored. For typed text it can be -1, the case DoSendData treats as a
        ' custom ending.
        AppObject.AppSettings.ComLineEndings = LineEndings.SelectedIndex
    End Sub

    ''' <summary>
    ''' Enter is swallowed on key-down only to stop the invalid-input beep. The actual send happens
    ''' on key-up in txtSendData_KeyUpX.
    ''' </summary>
    Private Sub txtSendData_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSendData.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True ' after entering serial text input and pressing enter, avoid sound notification that input is invalid
            e.SuppressKeyPress = True
        Else
            e.Handled = False : Exit Sub
        End If
    End Sub

    'there was a conflict capturing keydown events for sending strings
    Private Sub txtSendData_KeyUpX(sender As Object, e As KeyEventArgs) Handles txtSendData.KeyUp
        e.SuppressKeyPress = False
        ' Shift+F5 alone, while the debug listener is in debug mode, runs the active-debug-state
        ' command instead of affecting the send box.
        If e.KeyCode = Keys.F5 And e.Shift = True And e.Alt = False And e.Control = False Then
            If DebugListener IsNot Nothing AndAlso DebugListener.InDebugMode Then
                AppObject.AppObject.DTE.ExecuteCommand("Visual.Micro.Visual.Studio.Arduino.Helper.ToolsActiveDebugState", "")
                e.Handled = True
            End If
        ElseIf e.KeyCode <> Keys.F5 AndAlso e.KeyCode = Keys.Enter Then
            e.Handled = True ' after entering serial text input and pressing enter, avoid sound notification that input is invalid
            If DebugListener IsNot Nothing AndAlso DebugListener.InBreakState Then
                _AppObject.SetStatusbarMessage("The port is in a debug break state. This might conflict with your own serial transmitions. 'Debug Start' (F5/ALT+F5) to continue", True, False, 0, 0, 0)
            End If
            manualSendRequested()
            DoSendData()
        End If
    End Sub

    ''' <summary>
    ''' The setting is saved and applied only when a SerialPort object exists. Otherwise the check
    ''' box change is not recorded.
    ''' </summary>
    Private Sub chk_rts_CheckedChanged(sender As Object, e As EventArgs) Handles chk_rts.CheckedChanged
        If SerialPort IsNot Nothing Then
            AppObject.AppSettings.ComRts = chk_rts.Checked
            SerialPort.RtsEnable = chk_rts.Checked
        End If
    End Sub

    Private Sub chk_dtr_CheckedChanged(sender As Object, e As EventArgs) Handles chk_dtr.CheckedChanged
        If SerialPort IsNot Nothing Then
            AppObject.AppSettings.ComDtr = chk_dtr.Checked
            SerialPort.DtrEnable = chk_dtr.Checked
        End If
    End Sub


    ''' <summary>
    ''' Turning auto scroll on switches to vertical-only scroll bars and scrolls to the caret, then
    ''' flushes the buffered text into the view. Turning it off without word wrap shows both scroll
    ''' bars so long lines can be scrolled sideways.
    ''' </summary>
    Private Sub cbAutoScroll_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutoScroll.CheckedChanged
        If cbAutoScroll.Checked Then
            If txtSerialData.ScrollBars <> ScrollBars.Vertical AndAlso txtSerialData.TextLength > 0 Then
                GetFirstCharPosOfLastTextBoxLine(txtSerialData)
                txtSerialData.ScrollBars = ScrollBars.Vertical
                txtSerialData.ScrollToCaret()
            End If
            SerTextBuffer_Flush()
        Else
            If (Not cbWrapText.Checked) AndAlso (txtSerialData.TextLength > 0) Then
                GetFirstCharPosOfLastTextBoxLine(txtSerialData)
                If txtSerialData.ScrollBars <> System.Windows.Forms.ScrollBars.Both Then
                    txtSerialData.ScrollBars = System.Windows.Forms.ScrollBars.Both
                End If
                txtSerialData.ScrollToCaret()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the echo list only when the open-port list is reported as changed. "Echo Off" is
    ''' always index 0, and the open port names follow, including this viewer's own port if it is
    ''' open.
    ''' </summary>
    Private Sub ShowAvailablePassThroughPorts()
        GetOpenPortNamesList()
        Dim portNames As List(Of String) = OpenPortNamesList
        If HaveAvailablePassThroughPortsChanged(portNames) Then
            listPassthrough.Items.Clear()
            listPassthrough.Items.Add("Echo Off")
            If portNames.Count > 0 Then
                Dim ports(portNames.Count - 1) As String
                portNames.CopyTo(ports)
                listPassthrough.Items.AddRange(ports)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any Nothing on either side counts as a change. Otherwise the two lists are compared by their
    ''' ToString results. The stored list is updated only on the path that returns False.
    ''' </summary>
    Private Function HaveAvailablePassThroughPortsChanged(newPortNames As List(Of String)) As Boolean
        If (_AvailablePassThoughPortNamesList Is Nothing) And (newPortNames Is Nothing) Then
            Return True
        End If

        If (_AvailablePassThoughPortNamesList IsNot Nothing) And (newPortNames Is Nothing) Then
            Return True
        End If

        If (_AvailablePassThoughPortNamesList Is Nothing) And (newPortNames IsNot Nothing) Then
            Return True
        End If

        If _AvailablePassThoughPortNamesList.ToString <> newPortNames.ToString Then
            Return True
        End If
        _AvailablePassThoughPortNamesList = newPortNames
        Return False
    End Function


    ''' <summary>
    ''' Collects the port names of every viewer in AppObject.SerialViewerUserControls whose
    ''' SerialPort exists and is open, through late binding. An empty list means no viewer has an
    ''' open port.
    ''' </summary>
    Private Sub GetOpenPortNamesList()
        Dim ports As New List(Of String)

        Dim allSerialConns As List(Of Object) = AppObject.SerialViewerUserControls
        If allSerialConns IsNot Nothing Then
            For Each u As Object In allSerialConns
                If u.SerialPort IsNot Nothing AndAlso u.SerialPort.IsOpen <> False Then
                    ports.Add(u.SerialPort.PortName)
                End If
            Next
        End If
        OpenPortNamesList = ports
    End Sub

    ''' <summary>
    ''' Refreshed on each drop-down so the list shows ports opened or closed since the last look.
    ''' </summary>
    Private Sub listPassthrough_DropDown(sender As Object, e As EventArgs) Handles listPassthrough.DropDown
        ShowAvailablePassThroughPorts()
    End Sub

    Private Sub listPassthrough_Click(sender As Object, e As EventArgs) Handles listPassthrough.Click
    End Sub

    Private Sub SetParentWindowTitle(sTitle As String)
        ParentWindow.Title = sTitle
    End Sub

    ''' <summary>
    ''' Index 0 stops echoing, and the title is reset only if an echo target was set. Any other
    ''' index finds the first open viewer with that port name, routes echo writes to its
    ''' SerialMsgRequestWriteHandler, and adds "  Echo to " plus the port name to the title. Errors
    ''' are swallowed.
    ''' </summary>
    Private Sub listPassthrough_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listPassthrough.SelectedIndexChanged
        Try
            If listPassthrough.SelectedIndex = 0 Then
                If _SerPassThruViewer IsNot Nothing Then
                    _SerPassThruViewer = Nothing
                    SetParentWindowTitle(_defaultWindowName)
                End If
            Else
                ' Index 0 is "Echo Off"; other entries are port names of open viewers.
                Dim selName As String = CStr(listPassthrough.Items(listPassthrough.SelectedIndex))
                _SerPassThruViewer = Nothing
                For Each u As Object In AppObject.SerialViewerUserControls
                    If u.SerialPort IsNot Nothing AndAlso u.SerialPort.IsOpen <> False AndAlso u.SerialPort.PortName = selName Then
                        _SerPassThruViewer = u
                        Exit For
                    End If
                Next
                SerialMsgEchoRequestWriteDelegate = AddressOf _SerPassThruViewer.SerialMsgRequestWriteHandler
                SetParentWindowTitle(_defaultWindowName + "  Echo to " + listPassthrough.Items(listPassthrough.SelectedIndex))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates a fresh dictionary, so each call discards earlier buffers. Keys are log file names,
    ''' and DataLogAppend callers such as DoSendData must use these exact keys. Paid installs also
    ''' get trace and watch buffers.
    ''' </summary>
    Private Function DataLogInit() As Boolean
        If Not IsDataLoggerEnabled Then Return False
        DataLoggers = New Generic.Dictionary(Of String, System.Text.StringBuilder)
        DataLoggers.Add("inbound.txt", New System.Text.StringBuilder)
        DataLoggers.Add("conversation.txt", New System.Text.StringBuilder)
        If TorneZaAPI.SketchBase.SupportPaidSerialViewerOptions Then
            DataLoggers.Add("debug-trace.txt", New System.Text.StringBuilder)
            DataLoggers.Add("debug-watched.json", New System.Text.StringBuilder)
        End If
        Return True
    End Function

    Private ReadOnly Property IsDataLoggerEnabled As Boolean
        Get
            ' Logging needs all three conditions: a config path, paid options support and the
            ' logging check box checked.
            IsDataLoggerEnabled = Not String.IsNullOrEmpty(VMConfigPath) And TorneZaAPI.SketchBase.SupportPaidSerialViewerOptions And chkEnableLogging.Checked
        End Get
    End Property

    Private ReadOnly Property VMConfigPath As String
        Get
            Dim path As String = AppObject.AppSettings.MyVisualMicroConfigPath
            If String.IsNullOrEmpty(path) Then
                ' Falls back to a "Visual Micro" folder under the user's documents folder when no
                ' config path is set.
                path = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Visual Micro"
            End If
            Return path
        End Get
    End Property

    Private ReadOnly Property DataLoggerLogsPath As String
        Get
            Dim path As String = ""
            If Not String.IsNullOrEmpty(AppObject.AppSettings.ComLogsLocation) Then
                path = AppObject.AppSettings.ComLogsLocation
            End If
            If String.IsNullOrEmpty(path) Then
                ' With no custom logs location, logs go to "Micro Logs\Ports" under VMConfigPath.
                path = IO.Path.Combine(VMConfigPath, "Micro Logs\Ports")
            End If
            Return path
        End Get
    End Property

    Private Function DataLogMakeUniqueName() As String
        ' Path separators, dots and colons in the port name become underscores. For example,
        ' "\\.\COM10" becomes "___COM10". The session start time is then appended as
        ' year-month-day hour-minute-second, each part after the year padded to two digits, so
        ' month 3 gives "03".
        Dim path As String = String.Format(PortName.Replace(".", "_").Replace(":", "_").Replace("\", "_").Replace("/", "_"))
        path += " " + _DataLogStartTime.Year.ToString + "-" + _DataLogStartTime.Month.ToString("D2") + "-" + _DataLogStartTime.Day.ToString("D2") & " " & _DataLogStartTime.Hour.ToString("D2") + "-" + _DataLogStartTime.Minute.ToString("D2") + "-" + _DataLogStartTime.Second.ToString("D2")
        Return path
    End Function

    Private Sub DataLogBegin()
        If Not IsDataLoggerEnabled Then Return
        DataLogInit()
        ' The start time is set once per session, so every log file saved for this session gets
        ' the same name from DataLogMakeUniqueName.
        _DataLogStartTime = DateTime.Now
        _DataLogStarted = True
    End Sub

    Private Sub DataLogEnd()
        ' Only a session started by DataLogBegin is saved. Otherwise ending does nothing.
        If Not _DataLogStarted Then Return
        DataLogSave()
    End Sub


End Class
