' A Windows Forms control that connects to one serial port, or to an SSH console when the port
' name has a dot after its first character, shows what arrives, sends typed lines, and passes
' embedded debugger packets to a DebugListener. Incoming data does not go straight to the text
' box: UITimer_Tick polls SerialPort_ReadBuffer, which appends to a locked StringWriter, and
' SerTextBuffer_Flush later swaps that buffer out and appends it on the UI thread. Work from other
' threads is routed through the delegate fields and the Invoke-marshalling helpers. Closing runs
' CloseSerialThreaded on a worker thread, which also performs any pending upload, and SerialBegin
' waits for that thread before reopening.
Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports EnvDTE
Imports EnvDTE80
Imports System.Drawing
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Partial Public Class SerialViewer
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Selects how SerialPort_ReadBuffer treats incoming data; only Text has a branch there, so
    ''' with any other value the pending bytes are left in the port.
    ''' </summary>
    Public Enum SerialDataFormats
        Text
        Binary
        Text2
    End Enum

    ''' <summary>
    ''' On and Paused both switch SerialPort_ReadBuffer to line-by-line reads; only On looks for
    ''' debugger packets in those lines.
    ''' </summary>
    Public Enum DebugStates
        Off
        [On]
        Paused
    End Enum

    Friend JustUploaded As Boolean = False
    Friend UserPromptedMissedBreakPoint As Integer = 0
    ''' <summary>
    ''' Starts as Text, which is the only value SerialPort_ReadBuffer acts on.
    ''' </summary>
    Private SerialDataFormat As SerialDataFormats = SerialDataFormats.Text
    Public VMWindowId As String
    Friend IsOpen As Boolean = False
    Friend CanSavePortSpeed As Boolean = True
    ''' <summary>
    ''' While True, each UITimer_Tick pulls pending data through SerialPort_ReadBuffer before
    ''' flushing the text buffer.
    ''' </summary>
    Private ManualReceive As Boolean = True
    Public DebugState As DebugStates
    Private SerDataTextBoxSuspendAutoScroll As Boolean
    ''' <summary>
    ''' Late-bound uploader. While it is set, CloseSerialThreaded calls its Upload after closing the
    ''' port, and UITimer_Tick skips auto-reconnect so the upload keeps the port.
    ''' </summary>
    Public UploaderObject = Nothing
    ''' <summary>
    ''' Replaced with a new instance on every SerialBegin; the concrete class depends on whether
    ''' PortName contains a dot.
    ''' </summary>
    Public SerialPort As Global.Visual.Micro.ConsolePortUtils.ConsolePortBase = Nothing
    Private _portName As String = ""

    ''' <summary>
    ''' Once True, the reset, write, receive and flush paths all return at once. It is set when the
    ''' parent form closes or when an Invoke onto the text box throws.
    ''' </summary>
    Public IsCloseing As Boolean = False

    Private _parentWindow As EnvDTE80.Window2

    Private DebugListener As DebugListener

    Delegate Sub ParentWindowSetVisibilityConsumer(ByVal Visibility As Boolean)

    ''' <summary>
    ''' Re-invokes itself on the UI thread through txtSerialData. With a VS package present it calls
    ''' Show or Hide late-bound, and only when the visibility really changes; otherwise it sets
    ''' Visible directly, again only on a change.
    ''' </summary>
    Public Sub WindowSetVisibility(ByVal Visibility As Boolean)
        If txtSerialData.InvokeRequired Then
            txtSerialData.Invoke(New ParentWindowSetVisibilityConsumer(AddressOf WindowSetVisibility), New Object() {Visibility})
        Else

            If Not Helper.VSPackage Is Nothing Then
                If Not ParentWindow.Visible And Visibility Then
                    CObj(ParentWindow).Show()
                End If
                If ParentWindow.Visible And Not Visibility Then
                    CObj(ParentWindow).Hide()
                End If
            Else
                If ParentWindow.Visible <> Visibility Then ParentWindow.Visible = Visibility
            End If
        End If
    End Sub

    Delegate Sub ParentWindowActivateConsumer()
    ''' <summary>
    ''' Marshals to the UI thread like WindowSetVisibility. It activates the parent window only when
    ''' no VS package is loaded; with a package it does nothing.
    ''' </summary>
    Public Sub WindowActivate()
        If txtSerialData.InvokeRequired Then
            txtSerialData.Invoke(New ParentWindowActivateConsumer(AddressOf WindowActivate))
        Else
            If Not Helper.VSPackage Is Nothing Then
            Else
                ParentWindow.Activate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The setter also records the window caption as the default window name, so the caption must
    ''' be readable when the window is assigned.
    ''' </summary>
    Public Property ParentWindow As EnvDTE80.Window2
        Set(value As EnvDTE80.Window2)
            _parentWindow = value
            _defaultWindowName = _parentWindow.Caption
        End Set
        Get
            Return _parentWindow
        End Get
    End Property

    ''' <summary>
    ''' Created on first access and replaced by a fresh writer on each flush; every write and swap
    ''' happens under SerTextBufferLock.
    ''' </summary>
    Private _SerTextBuffer As IO.StringWriter
    Private ReadOnly SerTextBufferLock As New Object
    ''' <summary>
    ''' Holds the most recent close thread started by SerialEnd so SerialBegin can wait for it to
    ''' finish.
    ''' </summary>
    Private SerialCloseThread As Threading.Thread
    Private ReadOnly Property SerTextBuffer As System.IO.StringWriter
        Get
            If _SerTextBuffer Is Nothing Then
                _SerTextBuffer = New IO.StringWriter
            End If
            Return _SerTextBuffer
        End Get
    End Property

    'the host object
    Private _AppObject As AddInApp
    ''' <summary>
    ''' Assigning the host immediately runs OnCoreReady, so the debug context menu follows the
    ''' host's DebugToolEnabled flag from that moment on.
    ''' </summary>
    Public Property AppObject As AddInApp
        Set(value As AddInApp)
            _AppObject = value
            OnCoreReady()
        End Set
        Get
            Return _AppObject
        End Get
    End Property

    Public Sub OnCoreReady()
        ContextMenuStrip1.Enabled = AppObject.DebugToolEnabled
    End Sub

    'some other serial view to echo the serial data to
    Private _SerPassThruViewer As SerialViewer
    ''' <summary>
    ''' Reset to zero by SerialBegin each time a connection is attempted.
    ''' </summary>
    Private _SerPacketCounter As UInt64

    'data server and viewers constructs
    Friend _SerTextHasNewTextInBuffer As Boolean

    ''' <summary>
    ''' Set by the receive handlers after they append text, and cleared by SerTextBuffer_Flush when
    ''' it takes the buffer under the lock.
    ''' </summary>
    Friend Property SerTextHasNewTextInBuffer As Boolean
        Get
            Return _SerTextHasNewTextInBuffer
        End Get
        Set(value As Boolean)
            _SerTextHasNewTextInBuffer = value
        End Set
    End Property

    ''' <summary>
    ''' Writers on other threads and the UI-thread flush share the buffer; the lock stops a write
    ''' from landing in a writer that the flush has already swapped out.
    ''' </summary>
    Friend Sub SerTextBuffer_Append(ByVal s As String)
        SyncLock SerTextBufferLock
            SerTextBuffer.Write(s)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stamped when a port opens successfully; SerialMsgRequestWriteHandler ignores writes for the
    ''' first two seconds after this time.
    ''' </summary>
    Private _SerPortOpenedAtTime As Date
    Public Property PortName As String
        Get
            Return _portName
        End Get
        Set(value As String)
            _portName = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to 115200 when the box is empty, holds a value below 600, or is not numeric; the
    ''' last case also shows a message box. Example: "300" gives 115200, "9600" gives 9600, "abc"
    ''' shows the message and gives 115200.
    ''' </summary>
    Public ReadOnly Property PortSpeed As Integer
        Get
            Try
                If txtPortSpeed.Text = "" Then Return 115200
                Dim i As Integer = Convert.ToInt32(txtPortSpeed.Text)
                If i < 600 Then Return 115200
                Return i
            Catch ex As Exception
                MsgBox("Invalid port speed (baud)")
                Return 115200
            End Try
        End Get
    End Property

    Delegate Sub ReStartDebugSessionConsumer(oProject As EnvDTE.Project)
    ''' <summary>
    ''' Marshals to the UI thread through txtSendData. It clears the app-wide listener, stops and
    ''' reloads symbols for the given project, and starts debugging again only if symbols were
    ''' found. Any exception, including a missing DebugListener, is reported in the serial text.
    ''' </summary>
    Public Sub ReStartDebugSession(ByVal oProject As EnvDTE.Project)
        Try
            If Me.txtSendData.InvokeRequired Then
                Me.txtSendData.Invoke(New ReStartDebugSessionConsumer(AddressOf ReStartDebugSession), New Object() {oProject})
                Exit Sub
            End If

            ' The app-wide listener is cleared before stopping. Debugging restarts only when
            ' the project has symbols, and any exception ends the restart with a message.
            _AppObject.ActiveDebugListener = Nothing
            DebugListener.DebugStop()
            DebugState = SerialViewer.DebugStates.Off

            ' Symbols must be reloaded before HasSymbols is read, so the decision below reflects
            ' the given project.
            DebugListener.LoadDebugSymbolsOfProject(oProject)
            If DebugListener.HasSymbols Then
                BtnDebug.Enabled = True
                DebugListener.DebugStart()
                DebugState = SerialViewer.DebugStates.On
                OnUIDebugStarted()
            Else
                OnUIDebugStopped()
            End If
        Catch ex As Exception
            Try
                SerialMsgReceivedDelegate.Invoke("Unable to restart debugging: " & ex.Message & Environment.NewLine)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Start is disabled and Pause and Stop are enabled, matching a running session. In tutorial
    ''' mode a hint about auto-reset boards is written to the serial text.
    ''' </summary>
    Private Sub OnUIDebugStarted()
        StartToolStripMenuItem.Enabled = False
        PauseToolStripMenuItem.Enabled = True
        StopToolStripMenuItem.Enabled = True
        AppObject.OnUIDebugStarted()
        If AppObject.AppSettings.MicroTutorialMode Then
            SerialMsgReceivedDelegate.Invoke("Debug on" & Environment.NewLine)
            SerialMsgReceivedDelegate.Invoke(Environment.NewLine & "Tutorial mode is on" & Environment.NewLine)
            SerialMsgReceivedDelegate.Invoke("  Send char 'c' if the hardware does not support auto-reset and was paused at a breakpoint when the debugger started" & Environment.NewLine & Environment.NewLine)
            tutorialMsgDone = True
        End If
    End Sub

    ''' <summary>
    ''' Restores the idle menu state, where only Start is enabled, and informs the host.
    ''' </summary>
    Private Sub OnUIDebugStopped()
        StartToolStripMenuItem.Enabled = True
        PauseToolStripMenuItem.Enabled = False
        StopToolStripMenuItem.Enabled = False

        If AppObject.AppSettings.MicroTutorialMode Then SerialMsgReceivedDelegate.Invoke("Debug off" & Environment.NewLine)
        AppObject.OnUIDebugStopped()
    End Sub

    ''' <summary>
    ''' Start and Stop stay enabled so the user can resume or end the session. The message notes
    ''' that only the monitoring is paused.
    ''' </summary>
    Private Sub OnUIDebugPaused()
        StartToolStripMenuItem.Enabled = True
        PauseToolStripMenuItem.Enabled = False
        StopToolStripMenuItem.Enabled = True
        SerialMsgReceivedDelegate.Invoke("Debug monitoring paused (the hardware might continue)" & Environment.NewLine)
        AppObject.OnUIDebugPaused()
    End Sub
    ''' <summary>
    ''' Replaced by the window caption whenever ParentWindow is assigned.
    ''' </summary>
    Private _defaultWindowName As String = "Unknown"

    ''' <summary>
    ''' The item's Tag decides the path. If it holds a DebugToolWindowInfo, the first block toggles
    ''' the window, saves Enabled "1"/"0" for the project and switches the extension's debug state.
    ''' If it holds an extension definition, the first cast throws and is ignored; the second block
    ''' then opens or gets the extension's window, replaces the Tag with that window info, checks
    ''' the item and saves "1". Later clicks therefore take the toggle path. Items with no Tag are
    ''' ignored.
    ''' </summary>
    Private Sub OtherWindowsToolStripMenuItem_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles OtherWindowsToolStripMenuItem.DropDownItemClicked
        Try
            Dim SenderItem As ToolStripMenuItem = DirectCast(e.ClickedItem, ToolStripMenuItem)
            If SenderItem.Tag Is Nothing Then Exit Sub

            Try
                SenderItem.Checked = Not (SenderItem.Checked)

                'if our Tag is a 'DebugToolWindowInfo then this is a defined visualization
                Dim tw As DebugListener.DebugToolWindowInfo = DirectCast(SenderItem.Tag, DebugListener.DebugToolWindowInfo)
                tw.Window.Visible = SenderItem.Checked
                If Not SenderItem.Checked Then
                    _AppObject.SetProjectStringProperty("VM.DebugExt." & tw.MicroAssemblyInfo.Name & ".Enabled", _AppObject.StartupOrActiveProject, "0")
                    tw.UIMicroVisualization.SetDebugState(Me, Global.Visual.Micro.Debugger.Extensions.MicroDebuggerStates.Off)
                Else

                    _AppObject.SetProjectStringProperty("VM.DebugExt." & tw.MicroAssemblyInfo.Name & ".Enabled", _AppObject.StartupOrActiveProject, "1")
                    tw.UIMicroVisualization.SetDebugState(Me, Global.Visual.Micro.Debugger.Extensions.MicroDebuggerStates.DebugOn)
                End If

            Catch ex As Exception

            End Try

            'this event is ALSO called when commands are
            'chosen from this menu 
            Try
                Dim oVisDef As Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionAssemblyInfo = DirectCast(e.ClickedItem.Tag, Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionAssemblyInfo)
                Dim oVisInfo As DebugListener.DebugToolWindowInfo = DebugListener.OpenOrGetVisualizationExtension(oVisDef, False, True)
                SenderItem.Tag = oVisInfo
                SenderItem.Checked = True
                _AppObject.SetProjectStringProperty("VM.DebugExt." & oVisDef.Name & ".Enabled", _AppObject.StartupOrActiveProject, "1")
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Keeps the first two fixed entries and rebuilds the rest from the on-demand extension list,
    ''' so repeated calls do not stack duplicates.
    ''' </summary>
    Friend Sub AddOnUserDemandVisualizationsMenuItems()

        'delete all items on the menu after the first two
        For i As Integer = OtherWindowsToolStripMenuItem.DropDownItems.Count - 1 To 2 Step -1
            OtherWindowsToolStripMenuItem.DropDownItems.RemoveAt(i)
        Next

        'now go through the list adding in all commands etc on demand
        For Each vdef As Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionAssemblyInfo In Global.Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionsFinder.GetWhenUserDemandsExtensionList

            ' The Tag starts as the extension definition, which sends the first click down the
            ' open-extension path of the DropDownItemClicked handler.
            Dim toolStripMenuItem As ToolStripMenuItem = DirectCast(OtherWindowsToolStripMenuItem.DropDownItems.Add(vdef.Caption), ToolStripMenuItem)
            toolStripMenuItem.Tag = vdef
            If _AppObject.GetProjectStringProperty("VM.DebugExt." & vdef.Name & ".Enabled", _AppObject.StartupOrActiveProject) = "1" Then

                ' PerformClick raises the same dropdown-item click a user would, so extensions
                ' saved as enabled for the project are reopened on load.
                toolStripMenuItem.PerformClick()

            End If
        Next

    End Sub

    ''' <summary>
    ''' Only empties the menu; entries come back through AddVisualizationMenu as visualization
    ''' windows are registered after SerialBegin clears it.
    ''' </summary>
    Private Sub RedrawVisualizationMenu()
        VisualizationsToolStripMenuItem.DropDownItems.Clear()
    End Sub

    ''' <summary>
    ''' Entries are keyed by the extension's Name, so a second registration of the same extension
    ''' adds nothing. The item starts checked unless the project property Visible is exactly "0", so
    ''' a missing value counts as visible.
    ''' </summary>
    Friend Sub AddVisualizationMenu(ByVal tw As DebugListener.DebugToolWindowInfo)
        If Not VisualizationsToolStripMenuItem.DropDownItems.ContainsKey(tw.MicroAssemblyInfo.Name) Then
            Dim menuItem As ToolStripMenuItem = DirectCast(VisualizationsToolStripMenuItem.DropDownItems.Add(tw.MicroAssemblyInfo.Caption), ToolStripMenuItem)
            menuItem.Tag = tw
            menuItem.Name = tw.MicroAssemblyInfo.Name
            If _AppObject.GetProjectStringProperty("VM.DebugExt." & menuItem.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0" Then
                menuItem.Checked = True
            Else
                menuItem.Checked = False
            End If
        End If
    End Sub

    Dim tutorialMsgDone As Boolean = False

    ''' <summary>
    ''' Makes the reconnect hint appear once for the life of this control, however often opening
    ''' fails.
    ''' </summary>
    Private TipReconnectGiven As Boolean = False

    ''' <summary>
    ''' Opens the port in a known order: close any previous port and wait for the close thread,
    ''' create the port object, set up the debug listener, open, then set the button colour.
    ''' SilentErrors is the quiet retry path used by auto-reconnect. In that path the port is opened
    ''' before the debug setup and failures add no text; in the normal path it is opened after the
    ''' debug setup so a speed taken from the sketch is already applied.
    ''' </summary>
    Sub SerialBegin(Optional ByVal SilentErrors As Boolean = False)

        ' Restarts the read loop's timing for partial lines so a stale timestamp from an earlier
        ' session is not used.
        newDataIsAvailable = False

        Try
            AppObject.ClearStatusbarMessage()
        Catch ex As Exception

        End Try

        ' Menu checks and text styles are refreshed only on a user-driven open, not on every
        ' silent retry.
        If Not SilentErrors Then
            OnOpenWindow()
            SetCtlTextStyles()
        End If
        'set the serial port options
        BtnDebug.Enabled = False

        'If the button is not checked then return
        If Not BtnConnectDisconnect.Checked Then Exit Sub
        ' Auto-scroll is forced on so freshly received text is flushed to the box.
        If Not cbAutoScroll.Checked Then cbAutoScroll.Checked = True
        Try

            ' Keeps the checkbox in step with the stored setting; this runs before the checkbox is
            ' consulted further down.
            If SerialReConnect.Checked <> _AppObject.AppSettings.ComReConnect Then SerialReConnect.Checked = _AppObject.AppSettings.ComReConnect
        Catch ex As Exception

        End Try

        'ensure in a known state by closing the port
        SerialEnd()
        ' SerialEnd started a new close thread if the port was open. Join runs in 10 ms slices
        ' with DoEvents between them because the close thread Invokes onto the UI thread, which a
        ' plain Join would block.
        Dim closeThread As Threading.Thread = SerialCloseThread
        While closeThread IsNot Nothing AndAlso closeThread.IsAlive AndAlso Not closeThread.Join(10)
            Application.DoEvents()
        End While
        ' Button colours show the connection state: orange while opening, green open, red failed,
        ' purple on an unexpected error, black after SerialEnd.
        BtnConnectDisconnect.ForeColor = System.Drawing.Color.Orange

        'open the serial port
        If Not SilentErrors Then SerialMsgReceivedDelegate.Invoke("Opening port" & Environment.NewLine)


        ' A dot after the first character selects SSH. Example: "COM3" gives -1 and a serial port;
        ' "host.local" gives 4 and an SSH port; ".x" gives 0 and still a serial port.
        If PortName.IndexOf(".") <= 0 Then
            SerialPort = New Global.Visual.Micro.ConsolePortUtils.ConsoleSerialPortBase(PortName)
        Else
            SerialPort = New Global.Visual.Micro.ConsolePortUtils.ConsoleSSHPortBase(PortName)
        End If

        ' The debug setup below may replace this baud rate with the sketch's own speed.
        SerialPort.BaudRate = PortSpeed
        SerialPort.DtrEnable = AppObject.AppSettings.ComDtr

        Try

            _SerPacketCounter = 0
            If Not SilentErrors AndAlso cbAutoClear.Checked Then SerialMsgResetDelegate.Invoke()
            ' Without auto-reconnect, pending UI messages are pumped here, before the open can
            ' block.
            If Not AppObject.AppSettings.ComReConnect Then Application.DoEvents()

            ' Quiet path: SilentErrors is True inside this branch, so the open wait is 1. Result 0
            ' or below turns the button red; 0 ends the attempt; -1 with reconnect ticked also
            ' clears the reconnect tick and ends it. Any other failure falls through to the checks
            ' below.
            If SilentErrors Then
                Try

                    SerialPort.ReadTimeout = 100
                    SerialPort.ReadBufferSize = 40960
                    SerialPort.WriteBufferSize = 20480
                    SerialPort.DiscardNull = True
                    Dim MaxWaitTime As Long = If(SilentErrors, 1, 7000)
                    Dim openResult As Short = SerialPort.TryOpen(MaxWaitTime)
                    If openResult < 1 Then BtnConnectDisconnect.ForeColor = System.Drawing.Color.Red
                    If openResult = 0 Then Exit Sub
                    If openResult = -1 AndAlso SerialReConnect.Checked Then
                        SerialReConnect.Checked = False
                        Exit Sub
                    End If
                    If SerialPort Is Nothing Then Exit Sub
                    If Not SerialPort.IsOpen Then Exit Sub

                    Try
                        If SerialPort.IsOpen Then
                            SerialMsgReceivedDelegate.Invoke("Port open" & Environment.NewLine)
                            BtnConnectDisconnect.ForeColor = System.Drawing.Color.Green
                        End If
                    Catch ex As Exception

                    End Try
                Catch ex1 As Exception
                    SerialMsgReceivedDelegate.Invoke("Unknown or unexpected exception opening port: " + ex1.Message & Environment.NewLine)
                    BtnConnectDisconnect.ForeColor = System.Drawing.Color.Red
                    Exit Sub
                End Try
            End If

            'handle possible debugging
            Try
                If IsNothing(Me.DebugListener) Then
                    Try
                        Me.DebugListener = New DebugListener(Me, Me)
                    Catch ex As Exception
                        SerialMsgReceivedDelegate.Invoke("Visual Micro was unable to create a debug listener")
                    End Try
                End If

                If Me.DebugListener Is Nothing Then
                    Exit Try
                End If


                Dim S As String = ""

                _AppObject.ReloadDebuggerExtensions(S)

                RedrawVisualizationMenu()

                Me.DebugListener.LoadDebugSymbolsOfProject(Nothing)

                ' Without a sketch-specific debug port, the host's selected port is assumed to be
                ' the debug port.
                If _
                    Me.DebugListener.LocalDebugPortSpecificPort = "" Then _
                    Me.DebugListener.LocalDebugPortSpecificPort = _AppObject.SelectedPort

                ' A sketch-specific speed overrides the box. Example: the sketch says "9600" while
                ' the box gives 115200, so "9600" is added to the list if absent and the port runs
                ' at 9600. A non-numeric speed makes CDbl throw, and the outer catch reports that
                ' the listener could not be set up.
                If Me.DebugListener.LocalDebugPortSpecificSpeed <> "" Then
                    If CDbl(Me.DebugListener.LocalDebugPortSpecificSpeed) <> PortSpeed Then

                        Try
                            If Me.txtPortSpeed.Items.IndexOf(Me.DebugListener.LocalDebugPortSpecificSpeed) = -1 _
                                Then
                                ' add the baud rate from the sketch to the list
                                Me.txtPortSpeed.Items.Add(Me.DebugListener.LocalDebugPortSpecificSpeed)
                            End If

                            SerialPort.BaudRate = Convert.ToInt32(Me.DebugListener.LocalDebugPortSpecificSpeed)
                        Catch
                        End Try
                    End If

                    ' Selecting the entry raises txtPortSpeed_SelectedIndexChanged, which also
                    ' applies, and may save, the speed once the port is open.
                    If Me.txtPortSpeed.SelectedIndex <> Me.txtPortSpeed.Items.IndexOf(
                        Me.DebugListener.LocalDebugPortSpecificSpeed) Then
                        Try
                            Me.txtPortSpeed.SelectedIndex =
                                Me.txtPortSpeed.Items.IndexOf(Me.DebugListener.LocalDebugPortSpecificSpeed)
                            SerialPort.BaudRate = Convert.ToInt32(Me.DebugListener.LocalDebugPortSpecificSpeed)
                        Catch ex As Exception
                            SerialMsgReceivedDelegate.Invoke("Unable to select port speed for debugging")
                        End Try
                    End If
                End If

                If DebugListener.ForceDTR Then SerialPort.DtrEnable = True
                ' Debugging starts only on the viewer whose port equals the listener's debug port,
                ' and only when symbols were loaded; other viewers just show serial text.
                Select Case Me.DebugListener.LocalDebugPortSpecificPort
                    Case PortName
                        If DebugListener.HasSymbols Then
                            BtnDebug.Enabled = True
                            DebugListener.DebugStart()
                            DebugState = SerialViewer.DebugStates.On
                            OnUIDebugStarted()
                        End If

                End Select
            Catch ex As Exception
                SerialMsgReceivedDelegate.Invoke("Unable to setup debug listener" & vbNewLine)
            End Try


            ' Normal path: the open happens here, after the baud rate may have been changed by the
            ' debug settings, with a 5-second wait. A -1 result with reconnect ticked switches
            ' reconnect off.
            If (Not SilentErrors And Not SerialPort.IsOpen) Then

                SerialPort.ReadTimeout = 100
                SerialPort.ReadBufferSize = 40960
                SerialPort.WriteBufferSize = 20480
                SerialPort.DiscardNull = True
                Dim MaxWaitTime As Long = If(SilentErrors, 1, 5000)
                BtnConnectDisconnect.ForeColor = System.Drawing.Color.Orange
                If SerialPort.TryOpen(MaxWaitTime) = -1 AndAlso SerialReConnect.Checked Then SerialReConnect.Checked = False
                Try
                    If SerialPort.IsOpen Then
                        SerialMsgReceivedDelegate.Invoke("Port open" & Environment.NewLine)
                    End If
                Catch ex As Exception

                End Try
            End If


            ' On success the error flag is cleared, stale bytes in both directions are dropped,
            ' and the open time starts the two-second write guard.
            If SerialPort.IsOpen Then
                BtnConnectDisconnect.ForeColor = System.Drawing.Color.Green
                portInError = False
                SerialPort.DiscardInBuffer()
                SerialPort.DiscardOutBuffer()
                SerialPort.DiscardNull = True
                _SerPortOpenedAtTime = DateTime.Now 'will tell us how old the port is each read time
            Else
                BtnConnectDisconnect.ForeColor = System.Drawing.Color.Red
                'If debugging then stop debugging
                If Not DebugListener Is Nothing Then
                    BtnDebug.Enabled = False
                    DebugListener.DebugStop()
                    DebugState = SerialViewer.DebugStates.Off
                    OnUIDebugStopped()
                End If
                If Not SilentErrors Then
                    SerialMsgReceivedDelegate.Invoke("Port failed to open" & Environment.NewLine)
                    If Not AppObject.AppSettings.ComReConnect And Me.TipReconnectGiven = False Then
                        Me.TipReconnectGiven = True
                        SerialMsgReceivedDelegate.Invoke("To try connecting again untick and then tick the 'Connect' button or switch on communications 'Auto Reconnect' in the options" & Environment.NewLine)
                    End If
                End If
            End If

        Catch ex As Exception
            'Error opening port
            If Not SilentErrors Then
                SerialMsgReceivedDelegate.Invoke("Port open error: " + ex.Message & Environment.NewLine)
                BtnConnectDisconnect.ForeColor = System.Drawing.Color.Purple
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Delegate shapes used to re-invoke the control-update helpers on the UI thread.
    ''' </summary>
    Delegate Sub ControlStringConsumer(ByVal [control] As Control, ByVal [text] As String)
    Delegate Sub ControlListItemTextConsumer(ByVal [control] As Control, ByVal [text] As String)
    Delegate Sub ControlCheckStateConsumer([control] As CheckBox, bState As Boolean)
    Delegate Sub ControlButtonEnabledConsumer([control] As Button, bState As Boolean)


    ''' <summary>Called from other threads to clear the serial text</summary>
    Sub SerialMsgResetHandler()
        ' Sets the text box directly, so this must run on the UI thread; this file calls it from
        ' SerialBegin and cbAutoClear_CheckedChanged.
        If IsCloseing Then Exit Sub
        txtSerialData.Text = ""
    End Sub

    Public Delegate Sub SerialMsgReset()
    Public SerialMsgResetDelegate As SerialMsgReset = Nothing


    ''' <summary>Called from other threads to write to the serial port</summary>
    Sub SerialMsgRequestWriteHandler(ByVal o As Object)
        ' Writes are dropped while closing, with no port or a closed port, and during the first
        ' two seconds after opening. Example: opened at 10:00:00.0, a write at 10:00:01.5 is
        ' ignored, one at 10:00:02.1 is sent. Write errors are swallowed.
        If (IsCloseing) Then Exit Sub
        If SerialPort Is Nothing Then Exit Sub
        If Not SerialPort.IsOpen Then Exit Sub
        If (Date.Now - _SerPortOpenedAtTime).TotalSeconds < 2 Then Exit Sub 'give the port some time to settle down after opening

        Try
            SerialPort.Write(CStr(o))
        Catch ex As Exception

        End Try
    End Sub


    'allow an external object to write to the serial port
    Public Delegate Sub SerialMsgRequestWrite(ByVal o As Object)
    ''' <summary>
    ''' Used to forward received text to the pass-through viewer once its port is open.
    ''' </summary>
    Public SerialMsgEchoRequestWriteDelegate As SerialMsgRequestWrite = Nothing


    Public Delegate Sub SerialMsgBytesReceived(ByVal b() As Byte)
    Public SerialMsgBytesReceivedDelegate As SerialMsgBytesReceived = Nothing

    'allow an external object to write to the serial port
    Public Delegate Sub SerialMsgBytesRequestWrite(ByVal o As Object)
    Public SerialMsgBytesRequestWriteDelegate As SerialMsgBytesRequestWrite = Nothing

    Private _SerUtf8Decoder As System.Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()
    Sub SerialMsgBytesReceivedHandler(ByVal b() As Byte)
        ' Empty arrays are skipped before the char array is sized.
        If (IsCloseing) Then Exit Sub
        If b.Length = 0 Then Exit Sub
        ' Arrays share one decoder, so a UTF-8 character split across two arrays is joined up.
        Dim chars(_SerUtf8Decoder.GetCharCount(b, 0, b.Length) - 1) As Char
        _SerUtf8Decoder.GetChars(b, 0, b.Length, chars, 0)
        Dim s As String = New String(chars)

        ' CRs are removed and every LF becomes CRLF, so the text box sees uniform line breaks
        ' whatever the device sends. Example: "a\r\nb\n" becomes "a\r\nb\r\n".
        SerTextBuffer_Append(s.Replace(vbCr, "").Replace(vbLf, vbCrLf))
        ' The flag is set outside the lock; the flush only looks at it to decide whether to take
        ' the buffer.
        _SerTextHasNewTextInBuffer = True
    End Sub

    ''' <summary>send the received text from virtually any thread to 
    ''' our buffer</summary>
    Sub SerialMsgReceivedHandler(ByVal s As String)
        If (IsCloseing) Then Exit Sub
        ' Applies the same line-ending rules as the byte handler; empty strings are ignored.
        If s = "" Then Exit Sub
        SerTextBuffer_Append(s.Replace(vbCr, "").Replace(vbLf, vbCrLf))
        _SerTextHasNewTextInBuffer = True
    End Sub

    Public Delegate Sub SerialMsgReceived(ByVal s As String)
    ''' <summary>as all messages are bounced to UI thread
    '''  ... it means it has to handle all the 
    '''  intervening thread stuff</summary>
    Public SerialMsgReceivedDelegate As SerialMsgReceived = Nothing

    Private SerialTextReaderCarryOverChars() As IO.StringWriter

    Private newDataIsAvailable As Boolean

    ''' <summary>
    ''' Time of the first read attempt of a burst; the read loop compares against it to decide when
    ''' a line with no terminator is shown as-is.
    ''' </summary>
    Private lastBufReadTime As Date

    ''' <summary>
    ''' The last batch of received text waiting to be echoed; it is held back while the debugger is
    ''' in a break state.
    ''' </summary>
    Private Pending_outStrWriter As System.IO.StringWriter

    ''' <summary>reads the pending serial data and handles debugger packets while debugging</summary>
    Private Sub SerialPort_ReadBuffer()
        Dim BytesToRead As Integer
        If IsCloseing Then Exit Sub
        If SerialPort Is Nothing Then Exit Sub
        If Not SerialPort.IsOpen Then Exit Sub
        If SerialPort.BytesToWrite > 0 Then Exit Sub
        BytesToRead = SerialPort.BytesToRead
        If BytesToRead = 0 Then Exit Sub
        DebugListener.InBreakState = False


        'If the app is shutting down: close the serial port at this point
        ' to stop the pending read carrying on longer than it has to.
        If AppObject.IsShuttingDown Then
            Try
                SerialPort.Close()
            Catch ex As Exception

            End Try
        Else
            If SerialDataFormat = SerialDataFormats.Text Then


                Dim newOut As New IO.StringWriter

                ' Line mode is needed so each debugger packet is handled as a whole line.
                If DebugState = DebugStates.On Or DebugState = DebugStates.Paused Then
                    Try
                        Dim serialReadItirations As Integer = 0
                        While SerialPort.BytesToRead > 0

                            AppObject.UIYield()

                            If AppObject.IsShuttingDown Then
                                SerialPort.Close()
                                Exit Sub
                            End If
                            serialReadItirations += 1
                            ' Caps the work per timer tick. Example: with 50 lines waiting, 30 are
                            ' handled now and the rest on later ticks, so the UI keeps responding.
                            If serialReadItirations >= 30 Then Exit While

                            Dim OutString As String
                            Try
                                Select Case True
                                    Case SerialPort Is Nothing
                                        Exit While
                                    Case Not SerialPort.IsOpen
                                        Exit While
                                End Select

                                AppObject.UIYield()

                                If AppObject.IsShuttingDown Then
                                    Try
                                        SerialPort.Close()
                                    Catch
                                    End Try
                                    Exit Sub
                                End If

                                If Not newDataIsAvailable Then
                                    lastBufReadTime = DateTime.Now
                                    newDataIsAvailable = True
                                End If
                                ' ReadTimeout is 100 ms, so a partial line without a terminator
                                ' ends in the catch below.
                                OutString = SerialPort.ReadLine.Trim
                            Catch ex As Exception
                                If newDataIsAvailable Then
                                    Try
                                        ' A name with a dot means SSH; resetting the time here
                                        ' keeps the 3-second clause from ever firing for it,
                                        ' leaving only the no-breakpoints clause.
                                        If SerialPort.PortName.IndexOf(".") > 0 Then lastBufReadTime = DateTime.Now
                                        ' A partial line is kept waiting for its terminator while
                                        ' breakpoints exist, for up to 3 seconds from the first
                                        ' attempt. Example: with 2 breakpoints, a timeout 2 s in
                                        ' keeps waiting and one at 3.1 s shows the raw text. With
                                        ' 0 breakpoints it is shown at once.
                                        If (DateTime.Now - lastBufReadTime).TotalMilliseconds > 3000 Or DebugListener.CountOfBreakpoints = 0 Then
                                            newDataIsAvailable = False
                                            newOut.Write(SerialPort.ReadExisting)
                                            DebugListener.InBreakState = False
                                            'stop this loop
                                            Exit While
                                        End If
                                    Catch : End Try
                                End If
                                DebugListener.InBreakState = False
                                Exit While
                            End Try

                            DebugListener.InBreakState = False
                            If DebugState = DebugStates.On Then
                                Dim iDebugPI As Integer = OutString.IndexOf("VMDPC_")

                                ' Continue packet. Text before the marker is written without a
                                ' line break, and Substring(0, iDebugPI - 1) also drops the
                                ' character just before it. Example: "abc VMDPC_x_VMDPC" has
                                ' iDebugPI 4 and writes "abc". The payload is then unused.
                                If OutString.EndsWith("_VMDPC") And iDebugPI > -1 Then

                                    OutString = OutString.Replace("_VMDPC", "").Trim()
                                    If iDebugPI > 0 Then
                                        newOut.Write(OutString.Substring(0, iDebugPI - 1))
                                        OutString = OutString.Substring(iDebugPI)
                                    End If
                                    OutString = OutString.Replace("VMDPC_", "")
                                    DebugListener.OnDebugContinueNotificationReceived(False, False)
                                Else
                                    iDebugPI = OutString.IndexOf("VMDPR_")

                                    ' Report packet: the payload is split on "|" and passed as an
                                    ' array. Example: "VMDPR_a|b_VMDPR" yields {"a", "b"}; an
                                    ' empty payload is skipped.
                                    If OutString.EndsWith("_VMDPR") And iDebugPI > -1 Then
                                        'Automatic report info included in the breakpoint messages means we dont have to ask for it manually
                                        OutString = OutString.Replace("_VMDPR", "").Trim()
                                        If iDebugPI > 0 Then
                                            newOut.Write(OutString.Substring(0, iDebugPI - 1))
                                            OutString = OutString.Substring(iDebugPI)
                                        End If
                                        OutString = OutString.Replace("VMDPR_", "")
                                        Dim reports() As String
                                        If OutString <> "" Then
                                            reports = OutString.Split("|"c)
                                            If reports.Length > 0 Then
                                                DebugListener.OnAutomaticReportDataReceived(reports)
                                            End If
                                        End If

                                    Else

                                        iDebugPI = OutString.IndexOf("VMDPV_")

                                        ' Version packet: only the text before the first "|" is
                                        ' passed on. Example: "VMDPV_abc|def_VMDPV" passes "abc".
                                        If OutString.EndsWith("_VMDPV") And iDebugPI > -1 Then
                                            OutString = OutString.Replace("_VMDPV", "").Trim()
                                            If iDebugPI > 0 Then
                                                newOut.Write(OutString.Substring(0, iDebugPI - 1))
                                                OutString = OutString.Substring(iDebugPI)
                                            End If
                                            OutString = OutString.Replace("VMDPV_", "")
                                            If OutString.IndexOf("|") > -1 Then
                                                OutString = OutString.Substring(0, OutString.IndexOf("|"))
                                            End If
                                            DebugListener.OnDebugVersionNotificationReceived(OutString)
                                        Else
                                            iDebugPI = OutString.IndexOf("VMDPE_")
                                            ' Breakpoint packet: the remaining payload text goes
                                            ' to the listener as one breakpoint message.
                                            If OutString.EndsWith("_VMDPE") And iDebugPI > -1 Then
                                                OutString = OutString.Replace("_VMDPE", "").Trim
                                                If iDebugPI > 0 Then
                                                    newOut.Write(OutString.Substring(0, iDebugPI - 1))
                                                    OutString = OutString.Substring(iDebugPI)
                                                End If
                                                OutString = OutString.Replace("VMDPE_", "")
                                                DebugListener.DebugOnNewBreakPointTextPacketArrived(OutString)
                                            Else
                                                ' A line with no packet is shown as text; it was
                                                ' trimmed by ReadLine above, so leading and trailing
                                                ' spaces are lost.
                                                newOut.WriteLine(OutString)
                                            End If
                                        End If
                                    End If
                                End If
                            End If


                            ' After each line, the loop stops if the port disappeared or output is
                            ' waiting, matching the entry checks.
                            Select Case True

                                Case SerialPort Is Nothing
                                    Exit While
                                Case Not SerialPort.IsOpen
                                    Exit While
                                Case SerialPort.BytesToWrite > 0
                                    Exit While
                            End Select

                        End While

                    Catch ex As Exception
                    End Try
                Else

                    Select Case True

                        Case SerialPort Is Nothing
                            Exit Sub
                        Case Not SerialPort.IsOpen
                            Exit Sub
                    End Select

                    AppObject.UIYield()


                    If AppObject.IsShuttingDown Then
                        Try
                            SerialPort.Close()
                        Catch ex As Exception

                        End Try
                        Exit Sub
                    End If
                    ' Outside debug mode the raw stream is taken as it is, with no line splitting.
                    newOut.Write(SerialPort.ReadExisting)
                End If


                ' Uses the same CR/LF rules as the receive handlers; an empty batch ends the call
                ' without touching the buffer or the echo.
                Dim s As String = newOut.ToString.Replace(vbCr, "").Replace(vbLf, vbCrLf)
                If s = "" Then Exit Sub
                SerTextBuffer_Append(s)
                _SerTextHasNewTextInBuffer = True
                Dim IsBreaking As Boolean = False
                If Me.DebugListener IsNot Nothing Then IsBreaking = Me.DebugListener.InBreakState
                ' Only the newest batch is kept for echo, and it holds the text as read, before
                ' line-ending normalisation.
                Pending_outStrWriter = newOut
                If Not IsBreaking Then DoEchoLast()

            End If

        End If
    End Sub

    ''' <summary>
    ''' Sends the held batch to the pass-through viewer. Exit Sub inside the Try still runs the
    ''' Finally, so the batch is discarded when that viewer's port is missing or closed. With no
    ''' pass-through viewer at all, the batch stays held.
    ''' </summary>
    Friend Sub DoEchoLast()
        If Not Pending_outStrWriter Is Nothing Then

            If Not _SerPassThruViewer Is Nothing Then
                Try
                    If _SerPassThruViewer.SerialPort Is Nothing Then Exit Sub
                    If Not _SerPassThruViewer.SerialPort.IsOpen Then Exit Sub
                    SerialMsgEchoRequestWriteDelegate.Invoke(Pending_outStrWriter.ToString())
                Catch ex As Exception
                Finally
                    Pending_outStrWriter = Nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set by the close thread after an upload and acted on by the next UITimer_Tick, so
    ''' SerialBegin runs on the UI thread rather than the worker.
    ''' </summary>
    Private DoAutoOpenSerial As Boolean = False

    ''' <summary>
    ''' True while CloseSerialThreaded closes the port and uploads; DoSendData refuses to send
    ''' during that time.
    ''' </summary>
    Private IsBusyStopNormalEvents As Boolean = False

    ''' <summary>
    ''' Does nothing while auto-scroll is off, so received text piles up in the buffer until
    ''' auto-scroll is turned back on. The buffer is swapped under the lock and appended outside it,
    ''' so writers on other threads are not blocked by the text box update.
    ''' </summary>
    Private Sub SerTextBuffer_Flush()
        If IsCloseing Then Exit Sub
        'see if anything has to be sent to the UI
        If cbAutoScroll.Checked And _SerTextHasNewTextInBuffer Then
            Dim pendingText As String
            SyncLock SerTextBufferLock
                pendingText = SerTextBuffer.ToString
                _SerTextHasNewTextInBuffer = False
                _SerTextBuffer = New System.IO.StringWriter
            End SyncLock
            AppendTextToSerialDataTextBox(pendingText)
            Try
                Application.DoEvents()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Re-invokes itself on the control's thread when needed, so any thread can set a control's
    ''' text.
    ''' </summary>
    Sub SetText([control] As Control, ByVal [text] As String)

        If [control].InvokeRequired Then
            [control].Invoke(New ControlStringConsumer(AddressOf SetText), New Object() {[control], [text]})
        Else
            [control].Text = [text]
        End If
    End Sub

    ''' <summary>
    ''' Marshals like SetText; the close and upload paths use it to change checkboxes from the
    ''' worker thread.
    ''' </summary>
    Sub SetCheckboxState([control] As CheckBox, bState As Boolean)

        If [control].InvokeRequired Then
            [control].Invoke(New ControlCheckStateConsumer(AddressOf SetCheckboxState), New Object() {[control], bState})
        Else
            [control].Checked = bState
        End If
    End Sub

    Sub SetButtonEnabled([control] As Button, bState As Boolean)

        If [control].InvokeRequired Then
            [control].Invoke(New ControlButtonEnabledConsumer(AddressOf SetButtonEnabled), New Object() {[control], bState})
        Else
            [control].Enabled = bState
        End If
    End Sub

    ''' <summary>
    ''' The host's active listener is cleared only when it is attached to this viewer's port, so a
    ''' session on another port is left running. This viewer's own listener is always stopped.
    ''' </summary>
    Private Sub CloseDebugListener()

        Try
            AppObject.ClearStatusbarMessage()
        Catch ex As Exception

        End Try

        Try
            If Not DebugListener Is Nothing Then
                If Not _AppObject.ActiveDebugListener Is Nothing _
                    AndAlso _AppObject.ActiveDebugListener.AttachedToPort = PortName Then
                    _AppObject.ActiveDebugListener = Nothing
                    Try
                        _AppObject.OnUIDebugStopped()
                    Catch ex As Exception

                    End Try
                End If
                DebugListener.DebugStop()
                DebugState = DebugStates.Off
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread, then expands the date/time placeholders before appending. Example
    ''' at 2:05:09 PM: "&lt;&lt;t&gt;&gt;" becomes "02:05:09" (12-hour format, no AM/PM) and
    ''' "&lt;&lt;d&gt;&gt;" becomes two-digit year-month-day. "&lt;&lt;dt&gt;&gt;" does not contain
    ''' "&lt;&lt;d&gt;&gt;", so the order of replacement is harmless.
    ''' </summary>
    Private Sub AppendTextToSerialDataTextBox(ByVal s As String)

        If (txtSerialData.InvokeRequired) Then
            txtSerialData.Invoke(New AppendTextToSerialDataTextBoxConsumer(AddressOf AppendTextToSerialDataTextBox), New Object() {s})
        Else

            Dim d As String = DateTime.Now.ToString("yy-MM-dd")

            Dim t As String = DateTime.Now.ToString("hh:mm:ss")
            'only apply these replacments if we have to
            s = s.Replace("<<d>>", d)
            s = s.Replace("<<t>>", t)
            s = s.Replace("<<dt>>", d & " " & t)

            txtSerialData.AppendText(s)
        End If
    End Sub
    Delegate Sub AppendTextToSerialDataTextBoxConsumer(ByVal [text] As String)


    ''' <summary>
    ''' Marshals through cbAutoScroll so the field is cleared on the UI thread, where UITimer_Tick
    ''' reads it.
    ''' </summary>
    Public Sub ClearUploaderObject()
        If cbAutoScroll.InvokeRequired Then
            cbAutoScroll.Invoke(New ClearUploaderMethodConsumer(AddressOf ClearUploaderObject))
        Else
            UploaderObject = Nothing
        End If
    End Sub
    Delegate Sub ClearUploaderMethodConsumer()


    ''' <summary>called on another thread... mean this can be done at anytime incl. compiletime </summary>
    Public Function SuspendAndUpload(ByVal UploaderObject) As Boolean
        'Stop normal serial reading routine on the ui thread and prepare for
        'the Uploader object to take over. The uploaderobject is responsible 
        'for managing all serial operations during an upload
        Me.UploaderObject = UploaderObject
        If Not cbAutoScroll.Checked Then SetCheckboxState(cbAutoScroll, True)
        SerialEnd()

        Return True
    End Function

    ''' <summary>Can be called from various threads when compiling/uploading
    ''' or from the UI when the user presses the Disconnect serial button</summary>
    Private Sub CloseSerialThreaded()
        Try
            Dim DoOpenParentWindow As Boolean
            ' Nothing is done, not even the upload, when the port is already closed.
            If SerialPort.IsOpen Then

                'Stop the UI code
                IsBusyStopNormalEvents = True '(And don't start it back up again until you are told)

                Try
                    CloseDebugListener()
                Catch : End Try

                Try
                    SerialPort.DiscardInBuffer()
                    SerialPort.DiscardOutBuffer()

                    SerialPort.Close()
                    ' During form closing the "Port closed" message is skipped, as the control is
                    ' going away.
                    If Not IsCloseing Then
                        SerialMsgReceivedDelegate.Invoke(Environment.NewLine & "Port closed" & Environment.NewLine)
                        Application.DoEvents()
                    End If

                Catch ex As Exception
                End Try

                If Not UploaderObject Is Nothing Then
                    Try
                        SerialMsgReceivedDelegate.Invoke("Uploading to I/O board" & Environment.NewLine)

                        Application.DoEvents()

                        ' Upload gets exclusive use of the port here; its True result allows the
                        ' follow-up opening or debugging below.
                        DoOpenParentWindow = UploaderObject.Upload(_AppObject.AppSettings.CompilerVerbose)
                        JustUploaded = True
                        If DoOpenParentWindow And Not _AppObject.PSUploaded Is Nothing Then
                            If CType(_AppObject.PSUploaded, Global.Visual.Micro.ProgramConfiguration.ProgramSettingsReader).GetDebugProperty("DebugEnabled") = "1" Then
                                ' Debugging on a different local port is handed to the host's
                                ' debugger starter; an empty or matching port means this viewer
                                ' reopens and the SerialBegin debug setup starts the session.
                                If Not CType(_AppObject.PSUploaded, Global.Visual.Micro.ProgramConfiguration.ProgramSettingsReader).GetDebugProperty("LocalPort") = "" And Not CType(_AppObject.PSUploaded, Global.Visual.Micro.ProgramConfiguration.ProgramSettingsReader).GetDebugProperty("LocalPort") = PortName Then

                                    _AppObject.DebugerStarterDelegate.Invoke()
                                Else
                                    DoAutoOpenSerial = True
                                End If
                            Else
                                If _AppObject.DebugToolEnabled Then
                                    ' Without sketch debugging, a board debug tool is launched
                                    ' when the board defines one and the compile was a debug
                                    ' start; otherwise the port simply reopens.
                                    If Not CType(_AppObject.PSUploaded, Global.Visual.Micro.ProgramConfiguration.ProgramSettingsReader).GetBoardProperty("debug.tool") = "" And CType(_AppObject.PSUploaded, Global.Visual.Micro.ProgramConfiguration.ProgramSettingsReader).GetCompileProperty("IsDebugStart") = "1" Then
                                        _AppObject.LaunchDebuggerForLastBuild(_AppObject.PSUploaded)
                                    Else
                                        DoAutoOpenSerial = True
                                    End If
                                Else
                                    DoAutoOpenSerial = True
                                End If
                            End If

                        ElseIf DoOpenParentWindow Then
                            DoAutoOpenSerial = True

                        Else
                            ' Unticking raises BtnConnectDisconnect_CheckedChanged, which calls
                            ' SerialEnd; the port is already closed, so that does nothing more.
                            SetCheckboxState(Me.BtnConnectDisconnect, False)
                        End If
                    Catch ex As Exception
                        MsgBox("Unexpected error during upload" & Environment.NewLine & ex.Message)
                    Finally
                        ' Runs whether Upload succeeded or threw, so the timer's auto-reconnect is
                        ' not blocked afterwards.
                        ClearUploaderObject()
                    End Try
                End If

                'Allow the UI code to be started back up
                IsBusyStopNormalEvents = False

            End If

        Catch ex As System.IO.IOException

        Catch ex As Exception
            Try
                SerialMsgReceivedDelegate.Invoke("Error in delayed close: " + ex.Message & Environment.NewLine)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' With force the close runs on the calling thread; otherwise a new thread is started and
    ''' remembered so SerialBegin can wait for it. Nothing happens when no port is open.
    ''' </summary>
    Sub SerialEnd(Optional ByVal force As Boolean = False)
        Try
            AppObject.ClearStatusbarMessage()
            BtnConnectDisconnect.ForeColor = System.Drawing.Color.Black
        Catch ex As Exception

        End Try

        Try
            If Not SerialPort Is Nothing Then
                If SerialPort.IsOpen Then
                    If force Then
                        CloseSerialThreaded()
                    Else
                        Dim t As New Threading.Thread(AddressOf CloseSerialThreaded)
                        SerialCloseThread = t
                        t.Start()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Connect toggle is the single switch between SerialBegin and SerialEnd, including when
    ''' code changes Checked.
    ''' </summary>
    Private Sub BtnConnectDisconnect_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnConnectDisconnect.CheckedChanged
        If Not BtnConnectDisconnect.Checked Then
            SerialEnd()
        Else
            SerialBegin()
        End If
    End Sub

    ''' <summary>
    ''' Invoke blocks until the UI thread has run the byte handler. If it throws, the control is
    ''' treated as closing and later messages are ignored. The bytes are then forwarded to an open
    ''' pass-through port.
    ''' </summary>
    Private Sub SerialPort_BinaryMessage(ByVal b() As Byte)
        If IsCloseing Then Exit Sub

        Try
            txtSerialData.Invoke(
                SerialMsgBytesReceivedDelegate,
                New Object() {b})
        Catch ex As Exception
            IsCloseing = True
            Exit Sub
        End Try

        If Not _SerPassThruViewer Is Nothing Then
            Try

                If _SerPassThruViewer.SerialPort Is Nothing Then Exit Sub
                If Not _SerPassThruViewer.SerialPort.IsOpen Then Exit Sub


                SerialMsgBytesRequestWriteDelegate.Invoke(b)
            Catch ex As Exception
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same flow as SerialPort_BinaryMessage, for text.
    ''' </summary>
    Private Sub SerialPort_uiMessage(ByVal s As String)
        If IsCloseing Then Exit Sub

        Try
            txtSerialData.Invoke(
                SerialMsgReceivedDelegate,
                New Object() {s})
        Catch ex As Exception
            IsCloseing = True
            Exit Sub
        End Try

        If Not _SerPassThruViewer Is Nothing Then
            Try

                If _SerPassThruViewer.SerialPort Is Nothing Then Exit Sub
                If Not _SerPassThruViewer.SerialPort.IsOpen Then Exit Sub


                SerialMsgEchoRequestWriteDelegate.Invoke(s)
            Catch ex As Exception
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Sends the box text plus the chosen ending: index 0 none, 1 LF, 2 CR, 3 CRLF. Example:
    ''' "hello" with index 3 sends "hello\r\n". An empty box still sends the ending alone but is not
    ''' added to history. A sent entry moves to the top of the history with no duplicate, and
    ''' auto-scroll is forced on.
    ''' </summary>
    Private Sub DoSendData()
        If IsBusyStopNormalEvents Then Exit Sub
        If SerialPort Is Nothing Then Exit Sub
        If Not SerialPort.IsOpen Then Exit Sub
        If IsCloseing Then Exit Sub
        Dim sInput As String = txtSendData.Text
        Dim le As String = ""
        Select Case LineEndings.SelectedIndex
            Case 0 ' no Line ending
            Case 1 'NL
                le = vbLf
            Case 2 'CR
                le = vbCr
            Case 3 'NL+CR
                le = vbCrLf
        End Select
        Try
            ' A 500 ms write timeout stops a stalled device from freezing the UI; write errors are
            ' swallowed.
            SerialPort.WriteTimeout = 500
            SerialPort.Write(sInput & le)
        Catch ex As Exception

        End Try

        Try
            If sInput = "" Then Exit Sub
            If txtSendData.Items.IndexOf(sInput) > -1 Then txtSendData.Items.Remove(sInput)
            txtSendData.Items.Insert(0, sInput)
            txtSendData.SelectedIndex = 0
            txtSendData.SelectAll()
            cbAutoScroll.Checked = True
        Catch ex As Exception

        End Try
    End Sub


    Private Sub manualSendRequested()
        ' With the menu option ticked, unread input is dropped so the reply to this send is not
        ' mixed with older data.
        If DiscardInboundWhenSendingToolStripMenuItem.Checked AndAlso SerialPort IsNot Nothing AndAlso SerialPort.IsOpen Then SerialPort.DiscardInBuffer()
    End Sub

    Private Sub BtnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSend.Click
        manualSendRequested()
        DoSendData()
        txtSendData.Focus()
    End Sub

    Private Sub SetCtlTextStyles()
        Try
            AppObject.ToolWindowTextControlSetStyle(txtSendData)
            AppObject.ToolWindowTextControlSetStyle(txtSerialData)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The receive and reset delegates are bound before the control is used, since other threads
    ''' and SerialBegin call through them. The baud list comes from the shared standard rates.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        SetCtlTextStyles()
        Try
            SerialMsgReceivedDelegate = AddressOf SerialMsgReceivedHandler
            SerialMsgBytesReceivedDelegate = AddressOf SerialMsgBytesReceivedHandler
            SerialMsgResetDelegate = AddressOf SerialMsgResetHandler
            For Each s As Integer In LibShared.SerialIO.StandardBaudRates
                txtPortSpeed.Items.Add(s.ToString())
            Next
        Catch ex As Exception
            MsgBox("Visual micro unable to load the serial window" & vbNewLine & vbNewLine & ex.Message)
        End Try
        AddHandler listPassthrough.SelectedIndexChanged, AddressOf listPassthrough_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' IsCloseing is set before SerialEnd, so the close thread skips the "Port closed" message and
    ''' the handlers stop accepting text.
    ''' </summary>
    Private Sub _parentWindow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        IsCloseing = True
        SerialEnd()
    End Sub

    Private Sub cbLoopBack_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Also fires on TextChanged, so each keystroke applies while the port is open. Example: typing
    ''' "9600" applies 115200 for "9" and "96" (below 600), then 960, then 9600. The speed is saved
    ''' only when CanSavePortSpeed is True.
    ''' </summary>
    Private Sub txtPortSpeed_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPortSpeed.SelectedIndexChanged, txtPortSpeed.TextChanged
        If IsCloseing Then Exit Sub

        Try
            If SerialPort Is Nothing Then Exit Sub
            If Not SerialPort.IsOpen Then Exit Sub
            SerialPort.BaudRate = PortSpeed
            If CanSavePortSpeed Then AppObject.AppSettings.ComBaudRate = PortSpeed
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LineEndings_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LineEndings.SelectedIndexChanged
        AppObject.AppSettings.ComLineEndings = LineEndings.SelectedIndex
    End Sub


    ''' <summary>
    ''' Shift+F5 in debug mode runs the host's debug-state command; plain F5 is ignored. Enter sends
    ''' the line and warns in the status bar if the device is held at a break.
    ''' </summary>
    Private Sub txtSendData_KeyUpX(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSendData.KeyUp
        If e.KeyCode = Keys.F5 And e.Shift And Not e.Alt And Not e.Control AndAlso Not DebugListener Is Nothing AndAlso DebugListener.InDebugMode Then
            AppObject.AppObject.DTE.ExecuteCommand("Visual.Micro.Visual.Studio.Arduino.Helper.ToolsActiveDebugState", "")
            e.Handled = True
            Exit Sub
        End If
        If e.KeyCode = Keys.F5 Then Exit Sub
        If e.KeyCode = Keys.Enter Then

            e.Handled = True
            If Not DebugListener Is Nothing Then
                If DebugListener.InBreakState Then _AppObject.SetStatusbarMessage("The port is in a debug break state. This might conflict with your own serial transmitions. 'Debug Start' (F5/ALT+F5) to continue", True)
            End If
            manualSendRequested()

            DoSendData()
        End If

    End Sub

    Private Sub chk_dtr_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chk_dtr.CheckedChanged
        ' The setting is saved and applied only once a port object exists; SerialBegin reads the
        ' saved value when it creates the next port.
        If Not SerialPort Is Nothing Then


            AppObject.AppSettings.ComDtr = chk_dtr.Checked
            SerialPort.DtrEnable = chk_dtr.Checked
        End If
    End Sub


    Private Sub cbAutoScroll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbAutoScroll.CheckedChanged
        ' Turning auto-scroll back on flushes whatever piled up while it was off.
        If cbAutoScroll.Checked Then
            SerTextBuffer_Flush()
        End If
    End Sub

    Private _AvailablePassThoughPortNamesList As List(Of String) = Nothing

    ''' <summary>
    ''' Rebuilds the list with "None" first, followed by the names of every viewer's open port, this
    ''' one included.
    ''' </summary>
    Private Sub ShowAvailablePassThroughPorts()

        GetOpenPortNamesList()

        Dim openNames As List(Of String) = OpenPortNamesList
        If HaveAvailablePassThroughPortsChanged(openNames) Then
            listPassthrough.Items.Clear()
            listPassthrough.Items.Add("None")
            If openNames.Count = 0 Then Exit Sub

            Dim sa(openNames.Count - 1) As String
            openNames.CopyTo(sa)
            listPassthrough.Items.AddRange(sa)
        End If
    End Sub

    ''' <summary>
    ''' A Nothing list on either side counts as a change, and the dropdown is rebuilt.
    ''' </summary>
    Private Function HaveAvailablePassThroughPortsChanged(ByVal newPortNames As List(Of String)) As Boolean
        If _AvailablePassThoughPortNamesList Is Nothing And newPortNames Is Nothing Then Return True
        If Not _AvailablePassThoughPortNamesList Is Nothing And newPortNames Is Nothing Then Return True
        If _AvailablePassThoughPortNamesList Is Nothing And _
           Not newPortNames Is Nothing Then Return True

        If _AvailablePassThoughPortNamesList.ToString <> newPortNames.ToString Then Return True

        _AvailablePassThoughPortNamesList = newPortNames
        Return False
    End Function

    Public OpenPortNamesList As List(Of String)

    ''' <summary>
    ''' A viewer contributes its port name only while its port object exists and is open.
    ''' </summary>
    Private Sub GetOpenPortNamesList()
        Dim openNames As New List(Of String)

        Dim sa As List(Of SerialViewer) = AppObject.SerialViewerUserControls
        If Not sa Is Nothing Then
            For Each CompareSerailPort As SerialViewer In sa
                Select Case True
                    Case CompareSerailPort.SerialPort Is Nothing
                    Case Not CompareSerailPort.SerialPort.IsOpen
                    Case Else
                        openNames.Add(CompareSerailPort.SerialPort.PortName)
                End Select
            Next
        End If
        OpenPortNamesList = openNames
    End Sub

    Private Sub listPassthrough_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles listPassthrough.DropDown
        ShowAvailablePassThroughPorts()
    End Sub

    Private Sub listPassthrough_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles listPassthrough.Click
    End Sub


    ''' <summary>
    ''' Set when the port is found closed or the availability probe fails; while set, each timer
    ''' tick makes a silent SerialBegin retry. A successful open clears it.
    ''' </summary>
    Dim portInError As Boolean = False

    ''' <summary>
    ''' The timer is disabled on entry and re-enabled at the end, so ticks cannot overlap even
    ''' though UIYield and DoEvents pump messages. Each tick handles shutdown, a deferred auto-open,
    ''' waits until the window has been visible once, closes the port while the window is hidden,
    ''' checks auto-reconnect, then reads and flushes data.
    ''' </summary>
    Private Sub UITimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles UITimer.Tick
        UITimer.Enabled = False
        Try

            'dont ever come in here twice!
            If AppObject.IsShuttingDown Then Exit Sub

            'periodically add the serial data to the viewer
            If AppObject.IsShuttingDown Then
                Try
                    SerialEnd()
                Catch ex As Exception

                End Try

                Try
                    If Not Me.DebugListener Is Nothing Then
                        Me.DebugListener.AppShuttingDown()
                    End If
                Catch ex As Exception

                End Try

                Exit Sub
            End If

            If Not DebugListener Is Nothing Then
                If DebugListener.InDebugMode Then
                    Try
                        AppObject.ShowLastStatusbarMessage()
                    Catch ex As Exception

                    End Try
                End If
            End If


            ' Performs the reopen requested by the close thread after an upload, now on the UI
            ' thread.
            If DoAutoOpenSerial Then
                DoAutoOpenSerial = False
                SerialBegin()
            End If

            'Once visible push the button only once
            If Not IsOpen AndAlso ParentWindow.Visible Then
                IsOpen = True
            End If


            'If not yet in a open state then try again later
            If Not IsOpen Then
                UITimer.Enabled = True
                Exit Sub
            End If

            AppObject.UIYield()
            If AppObject.IsShuttingDown Then
                Try
                    SerialEnd()
                Catch ex As Exception

                End Try

                Try
                    If Not Me.DebugListener Is Nothing Then
                        Me.DebugListener.AppShuttingDown()
                    End If
                Catch : End Try

                Exit Sub
            End If

            ' Hiding the window closes the port but keeps the timer running, so showing it again
            ' can reconnect.
            If Not ParentWindow.Visible AndAlso Not SerialPort Is Nothing Then
                'default to off when off screen.. saves cpu cycles when window is hidden too
                If SerialPort.IsOpen Then
                    SerialEnd()
                End If
                UITimer.Enabled = True
                Exit Sub
            End If
            AppObject.UIYield()
            AppObject.UIYield()
            If AppObject.IsShuttingDown Then
                Try
                    SerialEnd()
                Catch ex As Exception

                End Try

                Try
                    If Not DebugListener Is Nothing Then DebugListener.AppShuttingDown()
                Catch ex As Exception

                End Try

                Exit Sub
            End If

            ' Reconnect runs only with the option on and no upload in progress, and only while
            ' Connect is ticked.
            If AppObject.AppSettings.ComReConnect And UploaderObject Is Nothing Then
                'Dont ever dismantle the port while an upload is involved
                Try

                    If (BtnConnectDisconnect.Checked And IsOpen) Then
                        'remain open as user wants it but only try reopen if it is not open and the port is not in error mode
                        If Not SerialPort.IsOpen Then portInError = True
                        Try
                            If portInError Then
                                SerialBegin(True)
                            Else

                                ' For a real serial port that reports open, a second instance of
                                ' the same name is opened and closed as a probe. An IOException
                                ' means the device is busy or gone, so the port is closed and
                                ' marked in error for retries; an UnauthorizedAccessException
                                ' leaves the port as it is.
                                If PortName.IndexOf(".") <= 0 AndAlso Not SerialPort Is Nothing AndAlso SerialPort.IsOpen And Not portInError Then
                                    'Already open ... is it possible the com port is no longer available so the next read or write will fail

                                    Try
                                        Dim testPort As Global.Visual.Micro.ConsolePortUtils.ConsolePortBase
                                        If PortName.IndexOf(".") <= 0 Then
                                            testPort = New Global.Visual.Micro.ConsolePortUtils.ConsoleSerialPortBase(PortName)
                                        Else
                                            testPort = New Global.Visual.Micro.ConsolePortUtils.ConsoleSSHPortBase(PortName)
                                        End If

                                        testPort.DtrEnable = False
                                        testPort.Open()
                                        testPort.Close()
                                        testPort.Dispose()
                                        testPort = Nothing
                                        AppObject.UIYield()
                                    Catch ex1 As IO.IOException
                                        'file is busy... or in fact missing
                                        portInError = True
                                        SerialEnd()
                                        AppObject.UIYield()
                                        SerialMsgReceivedDelegate.Invoke("Port no longer available" & vbNewLine)
                                    Catch ex1 As UnauthorizedAccessException
                                    Catch ex1 As Exception
                                        'another type of error
                                    End Try

                                End If
                            End If
                        Catch : End Try
                    End If
                Catch : End Try
            End If
            'lets not check when shutting down
            If Not AppObject.IsShuttingDown Then
                'check serial buffer
                Try
                    ' Reading always comes before flushing, so data read on this tick appears on
                    ' this tick.
                    If ManualReceive Then SerialPort_ReadBuffer()
                    SerTextBuffer_Flush()

                Catch
                End Try
            End If

            If AppObject.IsShuttingDown Then
                'Shutting down

                Try
                    SerialEnd()
                Catch ex As Exception

                End Try
                Try
                    If Not DebugListener Is Nothing Then DebugListener.AppShuttingDown()
                Catch ex As Exception

                End Try
                Exit Sub
            End If
            AppObject.UIYield()
            'Finally rechain us...
            AppObject.UIYield()

            ' Re-arming last keeps one pass in flight at a time.
            If Not AppObject.IsShuttingDown Then UITimer.Enabled = True

        Catch
        End Try
    End Sub

    Private Sub cbAutoClear_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbAutoClear.CheckedChanged
        ' The setting is saved, and ticking it also clears the text and forces auto-scroll on.
        AppObject.AppSettings.ComAutoClear = cbAutoClear.Checked
        If cbAutoClear.Checked Then
            SerialMsgResetDelegate.Invoke()
            cbAutoScroll.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Starts monitoring directly; any failure, including no listener, is ignored and the menu
    ''' stays unchanged.
    ''' </summary>
    Private Sub StartToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartToolStripMenuItem.Click
        Try
            DebugListener.DebugStart()
            DebugState = SerialViewer.DebugStates.On
            OnUIDebugStarted()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PauseToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PauseToolStripMenuItem.Click
        ' Pausing is refused while the device is already stopped at a break, since resuming must
        ' go through Debug Start.
        If DebugListener.InBreakState Then
            MsgBox("The debugger is already paused in a break/wait state. Press 'Debug Start' (F5/ALT+F5) to continue")
            Exit Sub
        End If
        OnUIDebugPaused()
        DebugState = SerialViewer.DebugStates.Paused
        DebugListener.DebugPause()
    End Sub

    ''' <summary>
    ''' Only hides the window and resets the menu. The hidden window leads UITimer_Tick to call
    ''' SerialEnd, whose close thread runs CloseDebugListener and stops the listener.
    ''' </summary>
    Public Sub DoDebugStop()
        ParentWindow.Visible = False
        OnUIDebugStopped()
    End Sub

    Private Sub StopToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StopToolStripMenuItem.Click
        DoDebugStop()
    End Sub

    Private Sub StartToolStripMenuItem_DisplayStyleChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>the window is being hidden so do related work</summary>
    Friend Sub OnWindowHiding()
        Try
            If Not IsNothing(DebugListener) Then DebugListener.OnWindowHiding()
        Catch : End Try
    End Sub

    Private Sub splitContainer3_Panel1_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        txtSendData.Width = splitterSerialHeaderControlsInner.Panel1.Width - 3
    End Sub

    Private Sub txtSendData_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSendData.KeyPress
        e.Handled = False
    End Sub

    Private Sub txtSerialData_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSerialData.KeyPress
        e.Handled = False
    End Sub

    ''' <summary>
    ''' Shift+F5 behaves as in the send box. Navigation keys leave auto-scroll unchanged; any other
    ''' key with the caret at or one character before the end turns auto-scroll back on.
    ''' </summary>
    Private Sub txtSerialData_KeyUpX(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSerialData.KeyUp
        If e.KeyCode = Keys.F5 And e.Shift And Not e.Alt And Not e.Control AndAlso Not DebugListener Is Nothing AndAlso DebugListener.InDebugMode Then
            AppObject.AppObject.DTE.ExecuteCommand("Visual.Micro.Visual.Studio.Arduino.Helper.ToolsActiveDebugState", "")
            e.Handled = True
            Exit Sub
        End If

        If txtSerialData.TextLength > 0 And (e.KeyCode = Keys.Up Or e.KeyCode = Keys.PageUp Or e.KeyCode = Keys.Left Or e.KeyCode = Keys.Home Or e.KeyCode = Keys.F5) Then
            If e.KeyCode = Keys.F5 Then Exit Sub
        Else
            If txtSerialData.SelectionStart >= txtSerialData.TextLength - 1 Then
                If Not cbAutoScroll.Checked Then cbAutoScroll.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' A click at the end, or in an empty box, resumes auto-scroll. A click in earlier text stops
    ''' it, so new data waits in the buffer instead of moving the view while the user reads or
    ''' selects.
    ''' </summary>
    Private Sub txtSerialData_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSerialData.MouseDown
        If txtSerialData.SelectionStart >= txtSerialData.TextLength Or txtSerialData.TextLength = 0 Then
            If Not cbAutoScroll.Checked Then cbAutoScroll.Checked = True
        Else
            If cbAutoScroll.Checked Then cbAutoScroll.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Navigating back through existing text stops auto-scroll, which holds new data in the buffer
    ''' until the caret returns to the end.
    ''' </summary>
    Private Sub txtSerialData_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSerialData.KeyDown
        If txtSerialData.TextLength > 0 And (e.KeyCode = Keys.Up Or e.KeyCode = Keys.PageUp Or e.KeyCode = Keys.Left Or e.KeyCode = Keys.Home) Then
            If cbAutoScroll.Checked Then cbAutoScroll.Checked = False
        Else
            If txtSerialData.SelectionStart >= txtSerialData.TextLength - 1 Then
                If Not cbAutoScroll.Checked Then cbAutoScroll.Checked = True
            End If
        End If
    End Sub

    Private Sub AutoContinueToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoContinueToolStripMenuItem.Click
        ' Auto-continue and jump-to-source are kept exclusive: choosing auto-continue unticks
        ' jump-to-source.
        JumpToSourceToolStripMenuItem.Checked = False
    End Sub

    Private Sub BtnDebug_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDebug.Click
        ' Opens the debug menu 20 pixels below the button's top-left corner.
        ContextMenuStrip1.Show(BtnDebug, New Point(0, 20))
    End Sub

    Friend Sub OnViewerDisplayed()
        If Not DebugListener Is Nothing Then
            ' Brings back the variables viewer only when the user asked for it and the host had
            ' hidden it.
            If ToolStripMenuItemShowVariables.Checked Then DebugListener.UnHideDebugVariablesViewerIfHiddenByVS()
        End If
    End Sub


    Private Sub ToolStripMenuItemShowVariables_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemShowVariables.Click
        If Not DebugListener Is Nothing Then DebugListener.OpenDebugVariablesViewer()

    End Sub

    ''' <summary>
    ''' Toggles the visualization window and stores the state as the project's Visible property,
    ''' which AddVisualizationMenu reads when the item is created again.
    ''' </summary>
    Private Sub VisualizationsToolStripMenuItem_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles VisualizationsToolStripMenuItem.DropDownItemClicked

        Try
            Dim SenderItem As ToolStripMenuItem = DirectCast(e.ClickedItem, ToolStripMenuItem)

            Dim tw As DebugListener.DebugToolWindowInfo = DirectCast(SenderItem.Tag, DebugListener.DebugToolWindowInfo)

            If Not SenderItem.Checked Then
                tw.Window.Visible = True
                SenderItem.Checked = True
                _AppObject.SetProjectStringProperty("VM.DebugExt." & tw.MicroAssemblyInfo.Name & ".Visible", _AppObject.StartupOrActiveProject, "1")
            Else
                tw.Window.Visible = False
                SenderItem.Checked = False
                _AppObject.SetProjectStringProperty("VM.DebugExt." & tw.MicroAssemblyInfo.Name & ".Visible", _AppObject.StartupOrActiveProject, "0")
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Both menu items are handled here, but the value saved always comes from
    ''' MessageOutputWindowToolStripMenuItem.
    ''' </summary>
    Private Sub ToolStripMenuItem9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MessageOutputWindowToolStripMenuItem.Click, ToolStripMenuItem9.Click
        _AppObject.SetProjectStringProperty("VM.DebugTextMessages.MessageWindow", _AppObject.StartupOrActiveProject, IIf(MessageOutputWindowToolStripMenuItem.Checked, "1", "0"))
    End Sub

    Private Sub SerialTextAreaToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SerialTextAreaToolStripMenuItem.Click
        _AppObject.SetProjectStringProperty("VM.DebugTextMessages.SerialWindow", _AppObject.StartupOrActiveProject, IIf(SerialTextAreaToolStripMenuItem.Checked, "1", "0"))

    End Sub

    Private Sub TraceOutputWindowToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TraceOutputWindowToolStripMenuItem.Click
        _AppObject.SetProjectStringProperty("VM.DebugTextMessages.TraceWindow", _AppObject.StartupOrActiveProject, IIf(TraceOutputWindowToolStripMenuItem.Checked, "1", "0"))
    End Sub

    Private Sub SerialReConnect_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SerialReConnect.CheckedChanged
        Try
            _AppObject.AppSettings.ComReConnect = SerialReConnect.Checked
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The message and serial-area outputs are on only when the project property is "1"; trace
    ''' output is on unless it is exactly "0", so a missing value leaves trace on.
    ''' </summary>
    Sub OnOpenWindow()
        Dim bd As Boolean
        bd = IIf(_AppObject.GetProjectStringProperty("VM.DebugTextMessages.MessageWindow", _AppObject.StartupOrActiveProject) = "1", True, False)
        MessageOutputWindowToolStripMenuItem.Checked = bd

        bd = IIf(_AppObject.GetProjectStringProperty("VM.DebugTextMessages.SerialWindow", _AppObject.StartupOrActiveProject) = "1", True, False)
        SerialTextAreaToolStripMenuItem.Checked = bd

        bd = IIf(_AppObject.GetProjectStringProperty("VM.DebugTextMessages.TraceWindow", _AppObject.StartupOrActiveProject) <> "0", True, False)
        TraceOutputWindowToolStripMenuItem.Checked = bd
    End Sub

    Private Sub SerialViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Blue marks the state before any connect attempt; later states use the colours set in
        ' SerialBegin and SerialEnd.
        BtnConnectDisconnect.Text = "&Connect"
        BtnConnectDisconnect.ForeColor = System.Drawing.Color.Blue
    End Sub
End Class
