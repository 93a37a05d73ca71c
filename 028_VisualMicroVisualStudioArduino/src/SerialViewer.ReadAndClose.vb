' Reads incoming serial text and, while debugging is active, separates embedded debugger packets
' (wrapped in VMDPC_, VMDPR_, VMDPV_ or VMDPE_ markers) from ordinary output, which goes into a
' shared text buffer that SerTextBuffer_Flush later moves into the text box. DoEchoLast logs the
' last batch and forwards it to a pass-through viewer, and is deferred while the debug listener
' reports a break. Closing goes through SerialEnd, which runs CloseSerialThreaded on the text
' box's thread. That method stops the debug listener, discards the buffers and closes the port. If
' SuspendAndUpload stored an uploader, it then runs the upload and decides whether to reopen the
' port or start the debugger. Small helpers use Invoke when a control update arrives from a thread
' other than the one that created the control.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Imports EnvDTE
Imports System.IO
Imports System.IO.Ports
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Utils
Imports Visual.Micro.TorneZaAPI
Imports System.Text.RegularExpressions
Imports Visual.Micro.Debugger
Imports EmbedIt.Plugin.Serial
Imports System.Text
Imports Microsoft.VisualStudio.Shell

Partial Public Class SerialViewer
    Inherits UserControl

    ''' <summary>
    ''' Returns early unless the port exists, is open, has no outgoing bytes still queued, and has
    ''' bytes waiting to be read. Only the Text data format is handled; any other format reads
    ''' nothing here. The result is appended to the shared text buffer, and the same batch is kept
    ''' in Pending_outStrWriter for echoing.
    ''' </summary>
    Private Sub SerialPort_ReadBuffer()
        Dim sbSerial As IO.StringWriter

        If IsCloseing Then
            Exit Sub
        End If
        If SerialPort Is Nothing Then
            Exit Sub
        End If
        If Not SerialPort.IsOpen Then
            Exit Sub
        End If
        If SerialPort.BytesToWrite > 0 Then
            Exit Sub
        End If
        If SerialPort.BytesToRead = 0 Then
            Exit Sub
        End If

        ' While the application shuts down, the port is closed instead of read, and any close
        ' failure is ignored.
        If AppObject.IsShuttingDown Then
            Try
                SerialPort.Close()
            Catch ex As Exception
                'don't care
            End Try
            Exit Sub
        End If

        'reading data as bytes unsupported currently. it requires automatically sending stop 1 bit back
        If SerialDataFormat = SerialDataFormats.Text Then
            sbSerial = New IO.StringWriter

            Dim s As String

            ' With the debugger On or Paused, data is read line by line so packets can be
            ' recognised. In any other state, the remaining branch takes everything buffered in
            ' one ReadExisting call.
            If (DebugState = DebugStates.On Or DebugState = DebugStates.Paused) Then
                Try
                    Dim Line As String
                    Dim iCount = 0
                    Dim sleepcount = 0
                    Do While SerialPort.BytesToRead > 0
                        ' sleepcount reaches 5 at the start of the sixth pass, so UIYield runs on
                        ' the 6th, 11th, 16th pass and so on, keeping the UI responsive during a
                        ' long burst.
                        If sleepcount >= 5 Then
                            AppObject.UIYield()
                            sleepcount = 0
                        End If
                        sleepcount += 1
                        If AppObject.IsShuttingDown Then
                            SerialPort.Close()
                            Exit Sub
                        End If

                        iCount = iCount + 1
                        ' iCount is incremented before the test, so the 100th pass exits without
                        ' reading: at most 99 lines are handled per call, and the rest waits for
                        ' the next call.
                        If iCount >= 100 Then
                            Exit Do
                        End If

                        Try
                            If SerialPort Is Nothing Then Exit Do
                            If Not SerialPort.IsOpen Then Exit Do
                            If AppObject.IsShuttingDown Then
                                Try
                                    SerialPort.Close()
                                Catch ex As Exception
                                    'don't care
                                End Try
                                Exit Sub
                            End If

                            ' Marks when a burst of reading began. The read-failure handler below
                            ' compares this time with the current time to decide whether a
                            ' partial, unterminated line has waited too long.
                            If Not newDataIsAvailable Then
                                lastBufReadTime = Now
                                newDataIsAvailable = True
                            End If

                            Line = ""
                            Try
                                ' ReadLine waits for a newline or the port's read timeout. If it
                                ' throws, one retry is made after 10 ms. A second failure escapes
                                ' to the outer Catch, which ends the loop.
                                Line = SerialPort.ReadLine
                                If Not String.IsNullOrEmpty(Line) Then
                                    Line = Line.TrimEnd(vbCrLf)
                                End If
                            Catch e As Exception
                                System.Threading.Thread.Sleep(10)
                                Line = SerialPort.ReadLine.TrimEnd(vbCrLf)
                            End Try
                            'in a mixed mode serial, readline can swallow the start (and therfore the detector) of a debug message, so we need to get it back somehow. take it off and send it to the outstring
                            If Not String.IsNullOrEmpty(Line.Trim()) Then
                                Dim deltaS As String = ""
                                If Line.IndexOf("VMDPR_") > 0 Then
                                    deltaS = "VMDPR_"
                                ElseIf Line.IndexOf("VMDPV_") > 0 Then
                                    deltaS = "VMDPV_"
                                ElseIf Line.IndexOf("VMDPE_") > 0 Then
                                    deltaS = "VMDPE_"
                                ElseIf Line.IndexOf("VMDPC_") > 0 Then
                                    deltaS = "VMDPC_"
                                End If
                                If Not String.IsNullOrEmpty(deltaS) Then
                                    sbSerial.Write(Line.Substring(0, Line.IndexOf(deltaS)))
                                    Line = Line.Substring(Line.IndexOf(deltaS))
                                End If
                            End If

                        Catch ex As Exception
                            ' Reached when reading fails, typically a timeout on a line with no
                            ' terminator. Only a burst already in progress is evaluated here.
                            If Me.newDataIsAvailable Then
                                Try
                                    ' For port names that contain a dot but lack the \\.\ prefix,
                                    ' the timer is reset here, so the 3-second test below never
                                    ' passes for them.
                                    If SerialPort.PortName.IndexOf(".") > 0 And SerialPort.PortName.IndexOf("\\.\") = -1 Then
                                        lastBufReadTime = Now
                                    End If
                                    ' A burst that started 3500 ms ago gives TotalMilliseconds
                                    ' 3500 > 3000, which counts as having been a while. A burst
                                    ' that started 2000 ms ago does not.
                                    Dim hasBeenAwhile As Boolean = ((Now - lastBufReadTime).TotalMilliseconds > 3000)

                                    ' The advice message appears only when the wait was long, at
                                    ' least one breakpoint exists, and the feedback-message
                                    ' setting is on.
                                    If hasBeenAwhile And Me.DebugListener.CountOfBreakpoints <> 0 AndAlso _AppObject.AppSettings.MicroDebugDefaultSystemFeedbackMessages Then

                                        _AppObject.debugTraceMessage("User Experience: The serial debugger was delayed waiting for an incoming line of data. tips: Use WhenHit>=millis to limit the packet data rate. Dont overload the serial by sending your own serial from a fast loop. If the Serial.print() command is used between breakpoints, then ensure that a line termnator is sent using .println() or .print(""\r\n""). Optionally, use #if defined(VM_DEBUG) to add code that is only active when debugging. (if this is expected then switch this user experience message off in tools>options>visual micro>micro debug)")
                                    End If
                                    ' After a long wait, or when there are no breakpoints at all,
                                    ' the unterminated text still in the driver buffer is taken as
                                    ' plain output. newDataIsAvailable is reset so the next burst
                                    ' starts a fresh timer.
                                    If hasBeenAwhile Or Me.DebugListener.CountOfBreakpoints = 0 Then
                                        Me.newDataIsAvailable = False
                                        Dim s2 = SerialPort.ReadExisting()
                                        sbSerial.Write(s2) 'Return a partial buffer. hang onto everything that was already read so the data is not lost
                                        Me.DebugListener.InBreakState = False 'serial is not debug, so better assume that debug is not in break or something has set the break to false as there is now a new break packet
                                        Exit Do
                                    End If
                                Catch eeor As Exception
                                    'don't care
                                End Try
                            End If
                            ' Every read failure ends this call's loop and clears the break flag,
                            ' whichever branch above ran.
                            Me.DebugListener.InBreakState = False 'serial is not debug, so better assume that debug is not in break or something has set the break  as there is now a new break packet
                            Exit Do
                        End Try

                        ' Any state other than On, including Paused, clears the break flag. Packet
                        ' parsing below runs only when On.
                        If DebugState <> DebugStates.On Then
                            Me.DebugListener.InBreakState = False
                        End If

                        ' A packet is recognised only when the trimmed line ends with the closing
                        ' marker and contains the opening one. Both markers are removed with
                        ' Replace, which removes every occurrence. Because the split above usually
                        ' leaves the opening marker at index 0, the i > 0 prefix write here rarely
                        ' applies. VMDPC_ reports that execution continued.
                        If (DebugState = DebugStates.On) Then
                            Dim i As Int32 = Line.IndexOf("VMDPC_")
                            If Line.Trim().EndsWith("_VMDPC") And i > -1 Then
                                Me.DebugListener.InBreakState = False
                                Line = Line.Replace("_VMDPC", "").Trim
                                If i > 0 Then sbSerial.Write(Line.Substring(0, i)) : Line = Line.Substring(i)
                                Line = Line.Replace("VMDPC_", "")
                                Me.DebugListener.OnDebugContinueNotificationReceived(False, False)
                            Else
                                i = Line.IndexOf("VMDPR_")
                                ' Report packet: "VMDPR_12|34_VMDPR" becomes "12|34" and is passed
                                ' on as the two fields "12" and "34".
                                If Line.Trim().EndsWith("_VMDPR") And i > -1 Then
                                    Me.DebugListener.InBreakState = False
                                    Line = Line.Replace("_VMDPR", "").Trim
                                    If i > 0 Then sbSerial.Write(Line.Substring(0, i)) : Line = Line.Substring(i)
                                    Line = Line.Replace("VMDPR_", "")
                                    If Line <> "" Then
                                        Dim parts As String() = Line.Split("|"c)
                                        If parts.Length > 0 Then Me.DebugListener.OnAutomaticReportDataReceived(parts)
                                    End If
                                Else
                                    i = Line.IndexOf("VMDPV_")
                                    ' Version packet: only the text before the first pipe is
                                    ' passed on, so "VMDPV_abc|def_VMDPV" yields "abc".
                                    If Line.Trim().EndsWith("_VMDPV") And i > -1 Then
                                        Me.DebugListener.InBreakState = False
                                        Line = Line.Replace("_VMDPV", "").Trim
                                        If i > 0 Then sbSerial.Write(Line.Substring(0, i)) : Line = Line.Substring(i)
                                        Line = Line.Replace("VMDPV_", "")
                                        If Line.IndexOf("|") > -1 Then
                                            Line = Line.Substring(0, Line.IndexOf("|"))
                                        End If
                                        Me.DebugListener.OnDebugVersionNotificationReceived(Line)
                                    Else
                                        i = Line.IndexOf("VMDPE_")
                                        ' Breakpoint text packet. This branch leaves InBreakState
                                        ' unchanged, unlike the other three packet types.
                                        If Line.Trim().EndsWith("_VMDPE") And i > -1 Then
                                            Line = Line.Replace("_VMDPE", "").Trim
                                            If i > 0 Then sbSerial.Write(Line.Substring(0, i)) : Line = Line.Substring(i)
                                            Line = Line.Replace("VMDPE_", "")
                                            Me.DebugListener.DebugOnNewBreakPointTextPacketArrived(Line)
                                        Else 'if this is the last line of seial in the buffer and serialhit does not end with a CrLf then is has our breakhit signal on the end of it.. 
                                            ' Any line that is not a complete packet is treated as
                                            ' ordinary output and gets its newline back.
                                            Me.DebugListener.InBreakState = False 'serial is not debug, so better assume that debug is not in break or something has set the break as there is now a new line read that is not part of a break
                                            sbSerial.WriteLine(Line)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' The loop also stops as soon as the port closes or outgoing bytes are
                        ' queued, matching the entry checks.
                        If SerialPort Is Nothing Then Exit Do
                        If Not SerialPort.IsOpen Then Exit Do
                        If SerialPort.BytesToWrite > 0 Then Exit Do
                    Loop
                Catch ex As Exception
                    'don't care
                End Try
            Else
                ' Non-debug path: one yield, a shutdown check, then a single non-blocking read of
                ' everything buffered.
                If SerialPort Is Nothing Then Exit Sub
                If Not SerialPort.IsOpen Then Exit Sub

                AppObject.UIYield()
                If AppObject.IsShuttingDown Then
                    Try
                        SerialPort.Close()
                    Catch ex As Exception
                        'don't care
                    End Try
                    Exit Sub
                End If

                sbSerial.Write(SerialPort.ReadExisting())

            End If

            ' Line endings are normalised by dropping every CR and expanding every LF. For
            ' example, "a\r\nb\n" becomes "a\r\nb\r\n", and a lone "\r" disappears.
            s = sbSerial.ToString().Replace(vbCr, "").Replace(vbLf, vbCrLf)
            If s <> "" Then
                ' The text goes into the shared buffer, and the flag tells SerTextBuffer_Flush
                ' there is something to move into the text box.
                SerTextBuffer_Append(s)
                _SerTextHasNewTextInBuffer = True
                Dim inBreakNow As Boolean = False

                If Not (Me.DebugListener Is Nothing) Then
                    inBreakNow = Me.DebugListener.InBreakState
                End If
                ' The batch is kept for DoEchoLast. While in a break, the echo is not done here. A
                ' later call assigns a new writer in its place.
                Pending_outStrWriter = sbSerial
                If Not inBreakNow Then DoEchoLast()
            End If
        End If
    End Sub

    Private Function todoSavePartialDebugPacket(ByVal v As String) As Char
    End Function

    ''' <summary>
    ''' Logs the pending batch to inbound.txt, then echoes it to the pass-through viewer when that
    ''' viewer's port is open. The pending writer is set to Nothing only inside the pass-through
    ''' branch. Finally also runs when Exit Try leaves early because that port is missing or closed.
    ''' </summary>
    Friend Sub DoEchoLast()
        If Me.Pending_outStrWriter IsNot Nothing Then
            DataLogAppend("inbound.txt", Me.Pending_outStrWriter.ToString())

            If Not (_SerPassThruViewer Is Nothing) Then
                Try
                    If _SerPassThruViewer.SerialPort Is Nothing Then Exit Try
                    If _SerPassThruViewer.SerialPort.IsOpen = False Then Exit Try
                    SerialMsgEchoRequestWriteDelegate.Invoke(Me.Pending_outStrWriter.ToString())
                Catch ex As Exception
                    'don't no what to do here. there is probably not a _srcSerialViewer.SerialPort if its not debug
                Finally
                    Me.Pending_outStrWriter = Nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the accumulated buffer into the text box and starts a new buffer, but only while
    ''' auto-scroll is checked. When it is unchecked, text keeps accumulating in the buffer.
    ''' </summary>
    Private Sub SerTextBuffer_Flush()
        If IsCloseing Then
            Exit Sub
        End If
        If (Me.cbAutoScroll.Checked And _SerTextHasNewTextInBuffer) Then
            Dim s As String = SerTextBuffer.ToString()
            AppendTextToSerialDataTextBox(s) 'a threaded text box consumer
            _SerTextHasNewTextInBuffer = False 'no longer new as we flushed it out to the text box
            _SerTextBuffer = New StringWriter
        End If
        If (Not Me.cbAutoScroll.Checked) AndAlso _SerTextHasNewTextInBuffer Then
            System.Windows.Forms.Application.DoEvents() 'it will be processed by the users call to serialRead using seratextbuffer.flush()
        End If
    End Sub

    'a threaded consumer (callable from other threads) - additional thread safety code is required if writing serial buffer from more than one threaded thread.
    Public Sub SetText(ByVal control As Control, ByVal text As String)
        'InvokeRequired required compares the thread ID of the
        'calling thread to the thread ID of the creating thread.
        'If these threads are different, it returns true.
        If control.InvokeRequired() Then
            ' Re-enters SetText through a delegate on the control's creating thread. Invoke blocks
            ' until that call has finished.
            Dim d As ControlStringConsumer = AddressOf SetText
            control.Invoke(d, New Object() {control, text})
        Else
            control.Text = text
        End If
    End Sub
    ''' <summary>
    ''' A ToolStripButton is not a Control and has no InvokeRequired, so the thread check and Invoke
    ''' go through txtSerialData, which lives on the same UI thread.
    ''' </summary>
    Public Sub SetCheckboxState(ByVal control As ToolStripButton, ByVal bState As Boolean)
        'InvokeRequired required compares the thread ID of the
        'calling thread to the thread ID of the creating thread.
        'If these threads are different, it returns true.
        If Me.txtSerialData.InvokeRequired Then
            Dim d As ControlCheckStateConsumer = AddressOf SetCheckboxState
            Me.txtSerialData.Invoke(d, New Object() {control, bState})
        Else
            control.Checked = bState
        End If
    End Sub
    Public Sub SetButtonEnabled(ByVal control As Button, ByVal bState As Boolean)
        'InvokeRequired required compares the thread ID of the
        'calling thread to the thread ID of the creating thread.
        'If these threads are different, it returns true.
        If control.InvokeRequired() Then
            ' Same marshalling pattern as SetText, applied to the button's Enabled property.
            Dim d As ControlButtonEnabledConsumer = AddressOf SetButtonEnabled
            control.Invoke(d, New Object() {control, bState})
        Else
            control.Enabled = bState
        End If
    End Sub

    ''' <summary>
    ''' Clears the status bar, then unregisters the application-wide active debug listener only if
    ''' it is attached to this viewer's port. It then stops this viewer's own listener and sets the
    ''' debug state to Off. If DebugStop throws, the state is not changed.
    ''' </summary>
    Private Sub CloseDebugListener()
        'remove serialdebug listener
        Try
            AppObject.ClearStatusbarMessage()
        Catch ex As Exception
            'don't care
        End Try
        Try
            If Not (Me.DebugListener Is Nothing) Then
                If (_AppObject.ActiveDebugListener IsNot Nothing) Then
                    If _AppObject.ActiveDebugListener.AttachedToPort = Me.PortName Then
                        _AppObject.ActiveDebugListener = Nothing
                        Try
                            _AppObject.OnUIDebugStopped()
                        Catch ex As Exception
                            'don't care
                        End Try
                    End If
                End If
                Me.DebugListener.DebugStop()
                Me.DebugState = DebugStates.Off
            End If
        Catch ex As Exception
            'don't care
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the text box's thread. Before appending, the text box is trimmed, and placeholder
    ''' tokens in the text are expanded. The text is also logged, and the whole box is scanned for
    ''' crash markers that control the resolve-exceptions button.
    ''' </summary>
    Private Sub AppendTextToSerialDataTextBox(ByRef s As String)
        If Me.txtSerialData.InvokeRequired Then
            Dim d As AppendTextToSerialDataTextBoxConsumer = AddressOf AppendTextToSerialDataTextBox
            Me.txtSerialData.Invoke(d, New Object() {s})
        Else

            Me.txtSerialData.SuspendLayout()
            ' Trimming happens only when the incoming chunk fits the buffer and the box already
            ' exceeds it. With a buffer size of 10000 and 12000 characters shown, only the last
            ' 2500 characters are kept.
            If s.Length < Me.settingsComScreenBufferSize Then
                If Me.txtSerialData.TextLength > Me.settingsComScreenBufferSize Then
                    Dim s2 As Integer = Me.settingsComScreenBufferSize / 4
                    Dim s1 As String = Me.txtSerialData.Text
                    s1 = s1.Substring(s1.Length - s2)
                    Me.txtSerialData.Clear()
                    Me.txtSerialData.AppendText(s1)
                End If
            End If
            Dim length As Integer = Me.txtSerialData.SelectionLength
            Dim sdate As String = Now.ToString("yy-MM-dd")
            Dim stime As String = Now.ToString("HH:mm:ss:fff")

            ' With a date of 24-03-05 and a time of 14:02:07:123, "<<dt>>" becomes "24-03-05
            ' 14:02:07:123". "<<dt>>" does not contain "<<d>>" or "<<t>>", so the replacement
            ' order does not matter.
            s = s.Replace("<<d>>", sdate)
            s = s.Replace("<<t>>", stime)
            s = s.Replace("<<dt>>", sdate + " " + stime)

            ' The timestamp prefix is added only when the box currently ends at a line break. Its
            ' format uses the 12-hour "hh", unlike the 24-hour "HH" used for placeholders.
            If (Me.txtSerialData.Text.EndsWith(vbCr) Or Me.txtSerialData.Text.EndsWith(vbCrLf)) AndAlso settingsComShowTimestamp Then
                Me.txtSerialData.AppendText(Now.ToString("hh:mm:ss:fff -> "))
            End If

            ' An oversized chunk is replaced by the warning plus its last
            ' settingsComScreenBufferSize characters. With a buffer of 10000 and a 15000-character
            ' chunk, the last 10000 characters are shown.
            If s.Length < Me.settingsComScreenBufferSize Then
                Me.txtSerialData.AppendText(s)
            Else
                Me.txtSerialData.AppendText(vbCrLf & "!! Truncated by Visual Micro. Too much data! Either increase the Visual Micro screen buffer size (Tools>Options>Visual Micro>Communications) or send less data or ignore this message." + vbCrLf)
                Me.txtSerialData.AppendText(s.Substring(s.Length - Me.settingsComScreenBufferSize))
            End If

            Me.DataLogAppendLine("conversation.txt", Now.ToString("yyyy-MM-dd HH:mm:ss") + vbTab + "Message" & vbTab & s.TrimEnd())

            Dim allText As String = Me.txtSerialData.Text
            ' The whole box is scanned rather than the new chunk, so the button stays visible
            ' until the marker text is trimmed or cleared. It is shown only if the board
            ' preference exceptions.serial.enabled is "true".
            Dim isAnError As Boolean = allText.Contains("Backtrace: ") Or allText.Contains("Backtrace:0x") Or allText.Contains("Exception (") Or allText.Contains(">>>stack>>>") Or allText.Contains(vbCrLf & "Stack memory:" + vbCrLf)
            If isAnError Then
                If AppObject Is Nothing Then Exit Sub
                If AppObject.SketchEditor.getBoardPreferences().Get("exceptions.serial.enabled") = "true" Then
                    If Me.cbResolveExceptions.Visible = False Then
                        Me.cbResolveExceptions.Visible = True
                        Me.ToolStripSeparator18.Visible = True
                    End If
                ElseIf Me.cbResolveExceptions.Visible Then
                    Me.cbResolveExceptions.Visible = False
                    Me.ToolStripSeparator18.Visible = False
                End If
            Else
                If Me.cbResolveExceptions.Visible Then
                    Me.cbResolveExceptions.Visible = False
                    Me.ToolStripSeparator18.Visible = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requires an active sketch project. When board preferences exist, it runs an
    ''' IntelliSense-only build and stops if that build returns False. The monitor text is then
    ''' decoded by MCUExceptionHelper, and each resulting line is posted to the compiler output in
    ''' Visual Studio's error format. Any failure is reported as a builder message.
    ''' </summary>
    Private Sub TryResolveSerialHardwareException()
        Try
            Dim allText As String = Me.txtSerialData.Text
            Dim sc As SketchEditor = AppObject.SketchEditor
            If sc Is Nothing Then Exit Sub
            AppObject.CompilerWindowPaneReset()
            AppObject.CompilerWindowPaneActivate()
            If AppObject.ActiveProject Is Nothing Then
                AppObject.SketchEditor.PostBuilderMessage("A valid Visual Micro project needs to be active to use this feature.")
                Exit Sub
            End If
            If Not AppObject.IsSketchProject(AppObject.ActiveProject) Then
                AppObject.SketchEditor.PostBuilderMessage("A valid Visual Micro project needs to be active to use this feature.")
                Exit Sub
            End If
            Dim sb As SketchBuilder = AppObject.getNewSketchBuilder(AppObject.ActiveProject)
            If sc.getBoardPreferences IsNot Nothing Then
                Try
                    If sb.buildForIntellisenseOnly(False) = False Then Exit Sub
                Catch ex As Exception
                    'don't care. we have not build
                End Try
            End If
            Dim prefs As MCUPreferencesMap = sc.getBoardPreferences
            If prefs.Get("exceptions.serial.enabled") <> "true" Then
                Exit Sub
            Else
                Dim ex As MicroExceptionHelper.MCUExceptionHelper = New MicroExceptionHelper.MCUExceptionHelper(prefs)
                Dim processedErrorText As String = ex.ProcessErrorText(allText)
                If (String.IsNullOrEmpty(processedErrorText)) Then
                    Exit Sub
                Else
                    sb.pdePreProcessor.nPrototypeLines = sb.pdePreProcessor.prototypeCount + 2
                    ' Splitting on LF and trimming each piece also removes any CR left at the end
                    ' of a line.
                    Dim lines As String() = processedErrorText.Split(vbLf)
                    For Each v As String In lines
                        sb.Editor.PostCompilerMessage(ReformatHardwareExceptionForVS(v.Trim()))
                    Next
                End If
            End If
        Catch ex As Exception
            AppObject.SketchEditor.PostBuilderMessage("Failed to resolve hardware exception from the monitor text" + vbCrLf + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Turns a decoder line of the form path:line:::address:descriptor into "file(line): error
    ''' address:descriptor", which the Visual Studio output window recognises as a source location.
    ''' Lines that do not match, or that fail to parse, are returned unchanged.
    ''' </summary>
    Function ReformatHardwareExceptionForVS(ByVal msg As String) As String
        Dim rtn As String
        Try
            '<file-path>:<line>:<column>: error|warning: <message>
            '<file-path>:<line>:<column>: note: <message>
            Dim nameregx As String = "\w:\\.*:\d+[ \(discriminator\d+\)]*:::0x.+:\w+" 'dirty hack to match extra messages from exception decoder #e:\work\arduino\avrs\arduino-1.6.5\libraries\spi\spi.cpp:164:::0x000003be:14
            Dim matchcount As Integer = Regex.Matches(msg.Trim(), nameregx, RegexOptions.IgnoreCase).Count
            If matchcount > 0 Then
                Dim filterregx = "\w:\\.+:\d+[ \(discriminator\d+\)]*:" 'format e:\work\arduino\avrs\arduino-1.6.5\libraries\spi\spi.cpp:164: 
                ' For "c:\src\a.cpp:164:::0x1234:7", the "0x" stops later colons from matching, so
                ' Path becomes "c:\src\a.cpp:164" after the trailing colon is trimmed.
                Dim Path = Regex.Match(msg.Trim(), filterregx, RegexOptions.IgnoreCase).ToString.Trim(":")
                ' Splitting on ':' gives "c", "\src\a.cpp", "164". Index 2 is the line number only
                ' because the path starts with a drive letter, which the pattern requires.
                Dim line As String = Regex.Replace(Path, "\b [ \(discriminator\d+\)]*$", "").Split(":")(2)
                Dim file As String = Regex.Replace(Path, "\b [ \(discriminator\d+\)]*$", "").Replace(":" & line, "")
                ' The remainder "0x1234:7" yields address "0x1234" and descriptor "7". The example
                ' result is "c:\src\a.cpp(164): error 0x1234:7".
                Dim right As String = msg.Trim().Replace(Path & ":::", "")
                Dim address As String = right.Split(":")(0)
                Dim descType As String = right.Split(":")(1)
                rtn = String.Format("{0}({1}): error {2}:{3}", file, line, address, descType)
            Else
                rtn = msg
            End If
        Catch
            rtn = msg
        End Try
        Return rtn
    End Function

    Public Sub ClearUploaderObject()
        If txtSerialData.InvokeRequired Then
            Dim d As ClearUploaderMethodConsumer = AddressOf ClearUploaderObject
            txtSerialData.Invoke(d)
        Else
            UploaderObject = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Stores the uploader and turns auto-scroll on, then closes the port. The upload itself runs
    ''' inside CloseSerialThreaded and only if the port was open. The return value is True in every
    ''' case.
    ''' </summary>
    Public Function SuspendAndUpload(ByVal UploaderObject As Object) As Boolean
        Me.UploaderObject = UploaderObject
        If Not Me.cbAutoScroll.Checked Then
            'turns on scrolling
            SetCheckboxState(Me.cbAutoScroll, True)
        End If
        SerialEnd()
        Return True
    End Function

    ''' <summary>
    ''' Does nothing unless the port is open. IsBusyStopNormalEvents is held True from the listener
    ''' shutdown through the upload.
    ''' </summary>
    Private Sub CloseSerialThreaded()
        'thread safe way of closing the serial port which disables queued events as closing the port fires messages and then reenables events after the upload object has started
        Try
            If Me.SerialPort.IsOpen Then

                Me.IsBusyStopNormalEvents = True
                Try
                    'remove serialdebug listener
                    CloseDebugListener()
                Catch ex As Exception
                    'don't care
                End Try
                Try
                    ' Both driver buffers are emptied before Close, so stale bytes are neither
                    ' delivered nor sent.
                    Me.SerialPort.DiscardInBuffer()
                    Me.SerialPort.DiscardOutBuffer()
                    Me.SerialPort.Close()
                    If IsCloseing = False Then
                        SerialMsgReceivedDelegate.Invoke(Environment.NewLine + "Port closed" + Environment.NewLine)
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Catch ex As Exception
                    'don't care
                End Try
                If UploaderObject IsNot Nothing Then
                    Try
                        Try
                            SerialMsgReceivedDelegate.Invoke("Uploading to I/O board" + Environment.NewLine)
                            System.Windows.Forms.Application.DoEvents()
                            ' JustUploaded is set whenever Upload returns without throwing,
                            ' whether it succeeded or not.
                            Dim ok As Boolean = UploaderObject.Upload(_AppObject.AppSettings.CompilerVerbose)
                            Me.JustUploaded = True
                            ' After a successful upload, the debugger is started only when the
                            ' uploaded configuration has DebugEnabled "1" and names a local port
                            ' other than this one. Every other success case reopens this port
                            ' automatically. On failure the connect button is unchecked, and its
                            ' change handler then finds the port already closed.
                            If ok Then
                                If Not (_AppObject.PSUploaded Is Nothing) Then
                                    If (_AppObject.PSUploaded.GetDebugProperty("DebugEnabled") = "1") Then
                                        If (_AppObject.PSUploaded.GetDebugProperty("LocalPort") <> "") And (_AppObject.PSUploaded.GetDebugProperty("LocalPort") <> Me.PortName) Then
                                            _AppObject.DebugerStarterDelegate.Invoke()
                                        Else
                                            Me.DoAutoOpenSerial = True
                                        End If
                                    Else
                                        Me.DoAutoOpenSerial = True
                                    End If
                                Else
                                    Me.DoAutoOpenSerial = True
                                End If
                            Else
                                SetCheckboxState(Me.BtnConnectDisconnect, False)
                            End If
                        Catch ex As Exception
                            MsgBox("Unexpected error during upload" + Environment.NewLine + ex.Message)
                        End Try

                    Finally
                        ' The uploader is cleared on the UI thread even after an error, so a later
                        ' close does not upload again.
                        ClearUploaderObject()
                    End Try
                End If
                Me.IsBusyStopNormalEvents = False
            End If
        Catch ex As System.IO.IOException
            'don't care
        Catch ex As Exception
            Try
                SerialMsgReceivedDelegate.Invoke("Error in delayed close: " & ex.Message + Environment.NewLine)
            Catch
                'don't care
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Refuses to run while Visual Studio's debugger is in break mode. With force, the port closes
    ''' on the calling thread. Otherwise the close is run on the text box's thread, through Invoke
    ''' when called from elsewhere.
    ''' </summary>
    Public Sub SerialEnd(Optional force As Boolean = False)
        If (AppObject.AppObject.DTE.Debugger.CurrentMode = EnvDTE.dbgDebugMode.dbgBreakMode) Then
            SerialMsgReceivedDelegate.Invoke("Ensure debugger is not in break mode when attempting to open/close the serial port." + Environment.NewLine)
            Exit Sub
        End If
        Try
            ' These steps can throw when the viewer has not been initialised, so they are isolated
            ' from the close below.
            AppObject.ClearStatusbarMessage()
            Me.BtnConnectDisconnect.ForeColor = Me.textCol
            Me.DataLogEnd()
        Catch ex As Exception
            'nevermind serial.end called before InitializePort
        End Try
        Try
            If Not Me.SerialPort Is Nothing AndAlso Me.SerialPort.IsOpen Then
                'BUG in existing .net serial driver - in win 7 closeport does not guarantee serail port release. as such doing a serialport.close in in breaked state can cause the serial port not be be be released forcing a user to restart. so threaded testing version placed on secondary thread.
                If force Then
                    CloseSerialThreaded()
                Else
                    If Not Me.txtSerialData.InvokeRequired Then 'so dont close the port if we are on the same thread as the serial for fear of net won't release problem.
                        CloseSerialThreaded()
                    Else
                        Dim d As CloseSerialConsumer = AddressOf CloseSerialThreaded
                        Me.txtSerialData.Invoke(d)
                    End If
                End If
            End If
        Catch ex As Exception
            'nevermind serial.end called before InitializePort
        End Try
    End Sub

    ''' <summary>
    ''' Checking the button opens the port and unchecking it closes it. Programmatic changes made
    ''' through SetCheckboxState trigger the same handler.
    ''' </summary>
    Private Sub BtnConnectDisconnect_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnConnectDisconnect.CheckedChanged
        If Not BtnConnectDisconnect.Checked Then
            SerialEnd()
        Else
            SerialBegin(False)
        End If
    End Sub

    'this method is threaded. it is called by the serial port
    Private Sub SerialPort_BinaryMessage(ByVal b As Byte())
        ' Once IsCloseing is set, incoming bytes are dropped.
        If IsCloseing Then Exit Sub
        Try
            ' If marshalling to the UI fails, the viewer is treated as closing. This silences
            ' every later message, and the bytes are not forwarded.
            txtSerialData.Invoke(Me.SerialMsgBytesReceivedDelegate, New Object() {b})
        Catch ex As Exception
            'don't care
            Me.IsCloseing = True
            Exit Sub
        End Try

        ' Forwards the raw bytes to the pass-through viewer only when its port is open.
        If Not (_SerPassThruViewer Is Nothing) Then
            Try
                If _SerPassThruViewer.SerialPort Is Nothing Then Exit Try
                If _SerPassThruViewer.SerialPort.IsOpen = False Then Exit Try
                SerialMsgBytesRequestWriteDelegate.Invoke(b)
            Catch ex As Exception
                'don't no what to do here. there is probably not a _srcSerialViewer.SerialPort if its not debug
            End Try
        End If
    End Sub

    'this method is threaded. it is called by the serial port
    Private Sub SerialPort_uiMessage(ByVal s As String)
        ' Same flow as the binary handler, but for text, with logging added.
        If Me.IsCloseing Then Exit Sub
        Try
            txtSerialData.Invoke(Me.SerialMsgReceivedDelegate, New Object() {s})
        Catch ex As Exception
            'don't care
            Me.IsCloseing = True
            Exit Sub
        End Try
        ' IsCloseing is checked again because it may have been set while the UI call was running.
        If IsCloseing Then Exit Sub
        ' Text is logged and forwarded only after the UI received it successfully.
        DataLogAppend("inbound.txt", s)
        If Not (_SerPassThruViewer Is Nothing) Then

            Try
                If _SerPassThruViewer.SerialPort Is Nothing Then Exit Try
                If _SerPassThruViewer.SerialPort.IsOpen = False Then Exit Try
                SerialMsgEchoRequestWriteDelegate.Invoke(s)
            Catch ex As Exception
                'don't no what to do here. there is probably not a _srcSerialViewer.SerialPort if its not debug
            End Try
        End If
    End Sub
End Class
