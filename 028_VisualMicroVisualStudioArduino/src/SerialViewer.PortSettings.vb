' Handles the serial viewer's window visibility and its port settings. Calls that arrive off the
' UI thread are passed onto it before they touch any control. FirstLoadAndStartMonitorToolWindow
' copies the saved app settings and the board's DTR/RTS flags into the toolbar controls. It then
' selects the baud rate, parity, stop bits and screen buffer, adding any missing baud or buffer
' value to its list. The PortSpeed, PortParity, PortStopBits and ScreenBuffer properties read
' those controls back and fall back to defaults on blank or bad text. Setting AppObject runs
' OnCoreReady, which reads AppObject.AppSettings.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.IO.Ports
Imports Visual.Micro.Visual.Studio
Imports Visual.Micro.MicroManager
Imports Visual.Micro.TorneZaAPI

Partial Public Class SerialViewer
    Inherits System.Windows.Forms.UserControl

    Public WithEvents txtDataLogsLocation2 As System.Windows.Forms.ToolStripTextBox
    Public WithEvents chkEnableLogging As System.Windows.Forms.ToolStripButton
    Private WithEvents txtSendData As ToolStripComboBoxStreched

#Region " Window Visibility "

    ''' <summary>
    ''' When called from another thread, this re-invokes itself through txtSerialData and returns,
    ''' so Show and Hide only run on the thread that owns the control. Exceptions from the
    ''' late-bound Show and Hide calls are swallowed, so a failure leaves the window as it was with
    ''' no error shown.
    ''' </summary>
    Public Sub WindowSetVisibility(ByVal Visibility As Boolean)
        If txtSerialData.InvokeRequired() Then
            txtSerialData.Invoke(New ParentWindowSetVisibilityConsumer(AddressOf WindowSetVisibility), Visibility)
            Return
        End If
        Try
            If Visibility = True Then
                ParentWindow.Show()
                Me.Invalidate()
            Else
                ParentWindow.Hide()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Like WindowSetVisibility, this re-enters itself on the UI thread when called from another
    ''' thread.
    ''' </summary>
    Public Sub WindowActivate()
        If txtSerialData.InvokeRequired() Then
            txtSerialData.Invoke(New ParentWindowActivateConsumer(AddressOf WindowActivate))
            Return
        End If
    End Sub

    ''' <summary>
    ''' The setter reads Title from the assigned object through late binding and keeps it as the
    ''' default window name. The object must therefore expose Title, and assigning Nothing throws
    ''' here.
    ''' </summary>
    Public Property ParentWindow() As Object
        Get
            Return _parentWindow
        End Get
        Set(ByVal value As Object)
            _parentWindow = value
            _defaultWindowName = _parentWindow.Title
        End Set
    End Property
#End Region

#Region " WinCom Object "
    Public Property PortName() As String
        Get
            Return _portname
        End Get
        Set(ByVal value As String)
            _portname = value
        End Set
    End Property
    ''' <summary>
    ''' The StringWriter is created on first read, and every later read returns that same instance
    ''' while _SerTextBuffer stays set.
    ''' </summary>
    Private ReadOnly Property SerTextBuffer As StringWriter
        Get
            If (_SerTextBuffer Is Nothing) Then
                _SerTextBuffer = New StringWriter()
            End If
            Return _SerTextBuffer
        End Get
    End Property

    Public Property AppObject As AddInApp
        Get
            Return _AppObject
        End Get
        Set(ByVal value As AddInApp)
            _AppObject = value
            OnCoreReady()
        End Set
    End Property

    ''' <summary>
    ''' The wrap setting goes to the checkbox first and then from the checkbox to the text box, so
    ''' the two always agree after this call.
    ''' </summary>
    Public Sub OnCoreReady()
        ContextMenuStrip1.Enabled = SketchBase.SupportPaidSerialViewerOptions
        cbWrapText.Checked = AppObject.AppSettings.ComWrapText
        txtSerialData.WordWrap = cbWrapText.Checked
    End Sub

    ''' <summary>
    ''' Blank text or a value below 600 gives 115200, so "300" yields 115200 and "9600" yields 9600.
    ''' Non-numeric or overflowing text shows a message box on each read and also returns 115200.
    ''' </summary>
    Public ReadOnly Property PortSpeed() As Integer
        Get
            Try
                If (txtPortSpeed.Text = "") Then
                    Return 115200
                End If
                Dim nConverted As Integer = Convert.ToInt32(txtPortSpeed.Text)
                If nConverted < 600 Then
                    Return 115200
                End If
                Return nConverted

            Catch ex As Exception
                MsgBox("Invalid port speed (baud)")
                Return 115200
            End Try
        End Get
    End Property
    Public ReadOnly Property PortParity() As Parity
        Get
            Try
                If (txtPortParity.Text = "") Then
                    Return Parity.None
                End If
                ' Enum.Parse takes a Parity member name such as "Even" or its numeric form. Text
                ' it rejects falls to the Catch and returns Parity.None.
                Return System.Enum.Parse(GetType(Parity), txtPortParity.Text)

            Catch ex As Exception
                Return Parity.None
            End Try
        End Get
    End Property
    Public ReadOnly Property PortStopBits() As StopBits
        Get
            Try
                If (txtPortStopBits.Text = "") Then
                    Return StopBits.One
                End If
                Return System.Enum.Parse(GetType(StopBits), txtPortStopBits.Text)

            Catch ex As Exception
                Return StopBits.One
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The value is clamped to the range 4000 to 250000. For example, "1000" gives 4000, "300000"
    ''' gives 250000, and blank text gives 10000. Non-numeric text shows a message box and returns
    ''' 10000.
    ''' </summary>
    Public ReadOnly Property ScreenBuffer() As Integer
        Get
            Try
                If (txtScreenBuffer.Text = "") Then
                    Return 10000
                End If
                Dim nConverted As Integer = Convert.ToInt32(txtScreenBuffer.Text)
                If nConverted < 4000 Then
                    Return 4000
                End If
                If nConverted > 250000 Then
                    Return 250000
                End If
                Return nConverted

            Catch ex As Exception
                MsgBox("Invalid Screen Buffer Size")
                Return 10000
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs FirstLoadAndStartMonitorToolWindow on the UI thread, either through Invoke or directly
    ''' when already on that thread.
    ''' </summary>
    Public Sub FirstLoadAndStartMonitorToolWindowViaInvoke(ByVal sPortName As String, ByVal sPortSpeed As String)
        If txtSerialData.InvokeRequired() Then
            txtSerialData.Invoke(New LoadAndStartMonitorToolWindowConsumer(AddressOf FirstLoadAndStartMonitorToolWindow), sPortName, sPortSpeed)
        Else
            FirstLoadAndStartMonitorToolWindow(sPortName, sPortSpeed)
        End If
    End Sub
    ''' <summary>
    ''' The outer Try reports any failure in a message box that names the port. The inner Try blocks
    ''' keep a failure in one optional step from stopping the steps after it; such a failure only
    ''' leaves that control as it was.
    ''' </summary>
    Public Sub FirstLoadAndStartMonitorToolWindow(ByVal sPortName As String, ByVal sPortSpeed As String)
        With Me
            Dim AppSettings = Helper.AddInApp.AppSettings
            Try
                .cbAutoScroll.Checked = True
                .cbAutoClear.Checked = AppSettings.ComAutoClear
                .cbClearOnSend.Checked = AppSettings.ComAutoClearOnSend
                .BtnTimestamp.Checked = AppSettings.ComShowTimestamp
                .PortName = sPortName
                .chkEnableLogging.Checked = AppSettings.ComLogging
                .lbUseCStrParser.Checked = AppSettings.ComUseCStrOutput
                .LineEndings.SelectedIndex = AppSettings.ComLineEndings
                .BtnConnectDisconnect.Checked = True
                .txtDataLogsLocation2.Text = AppSettings.ComLogsLocation
                .txtScreenBuffer.Text = AppSettings.ComScreenBufferSize
                Try
                    ' A board value of "true" for serial.disableDTR unticks DTR. Any other value,
                    ' or an exception while looking up the board, leaves DTR ticked. The RTS block
                    ' below follows the same rule.
                    If Helper.AddInApp.GetLastSketchProjectBoardIfKnown().get("serial.disableDTR") = "true" Then
                        .chk_dtr.Checked = False
                    Else
                        .chk_dtr.Checked = True
                    End If
                Catch ex As Exception
                    .chk_dtr.Checked = True
                End Try
                Try
                    If Helper.AddInApp.GetLastSketchProjectBoardIfKnown().get("serial.disableRTS") = "true" Then
                        .chk_rts.Checked = False
                    Else
                        .chk_rts.Checked = True
                    End If
                Catch ex As Exception
                    .chk_rts.Checked = True
                End Try

                ' The baud selection only changes while DebugState is Off. A caller-supplied speed
                ' clears CanSavePortSpeed even when it fails to parse. For example, "57600"
                ' selects 57600. If the text is blank or TryParse fails, nValue is 0, so
                ' ComBaudRate is used, and if that is also 0, 115200 is used.
                If (Me.DebugState = SerialViewer.DebugStates.Off) Then
                    Dim nValue As Integer = 0
                    If sPortSpeed <> "" Then
                        Integer.TryParse(sPortSpeed, nValue)
                        Me.CanSavePortSpeed = False
                    End If

                    If (nValue = 0) Then
                        nValue = AppSettings.ComBaudRate
                    End If
                    If (nValue = 0) Then
                        nValue = 115200
                    End If
                    ' Adding a missing value first means the IndexOf below finds a real index. A
                    ' saved rate of 250000 that is not in the list is appended and then selected.
                    If Me.txtPortSpeed.Items.IndexOf(nValue.ToString()) = -1 Then
                        Me.txtPortSpeed.Items.Add(nValue.ToString())
                    End If
                    Me.txtPortSpeed.SelectedIndex = Me.txtPortSpeed.Items.IndexOf(nValue.ToString())
                End If
                Try
                    ' Parity.None maps to "None" and any other setting to its enum name. If that
                    ' name is not in Items, IndexOf returns -1 and the combo box ends up with no
                    ' selection.
                    Dim sValue = "None"
                    If AppSettings.ComParity <> Parity.None Then
                        sValue = System.Enum.GetName(GetType(Parity), AppSettings.ComParity)
                    End If
                    Me.txtPortParity.SelectedIndex = Me.txtPortParity.Items.IndexOf(sValue.ToString())
                Catch ex As Exception
                End Try
                Try
                    ' A saved StopBits.None is shown as "One" rather than "None".
                    Dim sValue = "One"
                    If AppSettings.ComStopBits <> StopBits.None Then
                        sValue = System.Enum.GetName(GetType(StopBits), AppSettings.ComStopBits)
                    End If
                    Me.txtPortStopBits.SelectedIndex = Me.txtPortStopBits.Items.IndexOf(sValue.ToString())
                Catch ex As Exception
                End Try
                Try
                    ' A zero setting keeps the 10000 default. Any other setting is parsed, then
                    ' added to the list if missing and selected, the same way as the baud rate.
                    Dim nValue = 10000
                    If AppSettings.ComScreenBufferSize <> 0 Then
                        Integer.TryParse(AppSettings.ComScreenBufferSize, nValue)
                    End If
                    If Me.txtScreenBuffer.Items.IndexOf(nValue.ToString()) = -1 Then
                        Me.txtScreenBuffer.Items.Add(nValue.ToString())
                    End If
                    Me.txtScreenBuffer.SelectedIndex = Me.txtScreenBuffer.Items.IndexOf(nValue.ToString())
                Catch ex As Exception
                End Try

            Catch ex As Exception
                MsgBox("Unable to load serial viewer on " & sPortName & System.Environment.NewLine & ex.Message, , "Board Workbench")
            End Try
        End With
    End Sub
#End Region

End Class
