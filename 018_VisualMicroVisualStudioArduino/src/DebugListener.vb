' Turns debug packets that a microcontroller program sends over a serial connection into Visual
' Studio debugger behaviour: trace output, pausing at breakpoints, jumping to source, and feeding
' data to visualization tool windows. LoadDebugSymbolsOfProject must run first. It reads the
' project's upload settings, builds the BreakPointManager and picks the port, speed and DTR
' options. DebugStart then opens the output panes, the variables viewer and the visualization
' windows. Each incoming packet is handled by DebugOnNewBreakPointTextPacketArrived,
' OnAutomaticReportDataReceived or the version and continue notifications, which all share
' InBreakState and InDebugMode. A break sets InBreakState, and OnAppStartWithDebugClicked resumes
' the board by writing "c" to the serial port.
Imports System.Reflection
Imports Visual.Micro.BreakPointManager
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Debugger.Extensions

''' <summary>
''' Each instance is bound to one SerialViewer. That viewer's port name appears in window captions
''' and in the keys that give each tool window a stable GUID.
''' </summary>
Public Class DebugListener
    ''' <summary>
    ''' Remembers the editor selection made by JumpToSource, so SwitchOffCodeSelectedText can
    ''' collapse it when the program resumes or restarts.
    ''' </summary>
    Private LastProjectItemSelection As EnvDTE.TextSelection
    ''' <summary>
    ''' True while the board is stopped at a breakpoint or at the startup pause; only in that state
    ''' does OnAppStartWithDebugClicked send the continue command.
    ''' </summary>
    Public InBreakState As Boolean = False
    ''' <summary>
    ''' Set on every breakpoint packet, and set to Nothing when the startup pause breaks without any
    ''' breakpoint.
    ''' </summary>
    Public LastRuntimeBreakPointInBreak As BreakPoint
    Public InDebugMode As Boolean = False
    Private _Parent As SerialViewer
    Private _AppObject As AddInApp
    Private _Project As EnvDTE.Project
    Private _bpm As BreakPointManager.BreakPointManager
    Private _Msg As String
    Private _TracePane As EnvDTE.OutputWindowPane
    Friend _ProgramSettings As ProgramSettings
    ''' <summary>
    ''' Filled from the LocalPort and LocalPortSpeed debug properties by LoadDebugSymbolsOfProject;
    ''' an empty string means no specific port or speed was configured.
    ''' </summary>
    Friend LocalDebugPortSpecificPort As String = ""
    Friend LocalDebugPortSpecificSpeed As String = ""
    ''' <summary>
    ''' Captured from the parent's port name at construction and not updated afterwards.
    ''' </summary>
    Friend AttachedToPort As String = ""
    Public HasSymbols As Boolean
    Private _TextMessageProvider As SerialViewer
    ''' <summary>
    ''' Cache of visualization windows keyed "assembly:type:lowercase name"; it is created only by
    ''' the lazy DebugViewerUserControls property, so loops that read the field directly run inside
    ''' a Try.
    ''' </summary>
    Private _DebugViewerUserControls As SortedList(Of String, DebugToolWindowInfo)
    ''''' <summary>
    ''''' UI control for view variables
    ''''' </summary>
    Private _DebugVariablesUI As DebugToolWindowInfo = Nothing
    ''' <summary>
    ''' Set to True when an enabled breakpoint hits while auto-continue is off;
    ''' OnDebugContinueNotificationReceived reads and resets it to decide whether to print the
    ''' "Running" message.
    ''' </summary>
    Private LastBPWasEnabledForMessages As Object = False
    ''' <summary>
    ''' Minimum number of seconds between repeated identical I2C reports written to the trace pane.
    ''' </summary>
    Private iscTraceReportFrequencySeconds As Integer = 15
    ''''' <summary>
    ''''' Holds the known visualization debug extensions that are 
    ''''' automatically activated by the visual micro debugger 
    ''''' </summary>
    Private _RunningKnownBuiltInVisualizationKeyValueList As List(Of MicroDebugDataExtensionAssemblyInfo)
    ''' <summary>
    ''' The order is significant: OnAutomaticReportDataReceived treats the position of each name as
    ''' the index of its value in an automatic report packet.
    ''' </summary>
    Private AutomaticReportSpecialVarNames As List(Of String)
    ''' <summary>
    ''' Decided in LoadDebugSymbolsOfProject from the startup delay/DTR debug property and the
    ''' remote port setting.
    ''' </summary>
    Private _forceDTR As Boolean
    Private _debugVersionOnBoard As String = "Unknown"
    Private WaitingForDebugContinueConfirmationTime As Date

#Region " Self Initiated Events "

    Friend ReadOnly Property ParentSerialViewer() As SerialViewer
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

#End Region

    ''' <summary>
    ''' Counts every breakpoint node known to the manager, enabled or not. It returns 0 when symbols
    ''' were never loaded or when reading the nodes throws.
    ''' </summary>
    Friend ReadOnly Property CountOfBreakpoints() As Integer
        Get
            If Not _bpm Is Nothing Then
                Try
                    'This needs to be a count of all breakpoints rather then active breakpoints
                    Return _bpm.BreakPoints.ChildNodes.Count
                Catch ex As Exception

                End Try
            End If
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Creates the cache on first use. Code that must see every window should go through this
    ''' property rather than the field.
    ''' </summary>
    Friend ReadOnly Property DebugViewerUserControls() As SortedList(Of String, DebugToolWindowInfo)
        Get
            If _DebugViewerUserControls Is Nothing Then
                _DebugViewerUserControls = New SortedList(Of String, DebugToolWindowInfo)
            End If
            Return _DebugViewerUserControls
        End Get
    End Property

    Friend ReadOnly Property BreakpointManager() As BreakPointManager.BreakPointManager
        Get
            Return _bpm
        End Get
    End Property
    Friend Sub OnWindowHiding()
        Dim x As Boolean = IsNothing(_DebugVariablesUI)
    End Sub

    ''' <summary>
    ''' Writes a breakpoint hit to the outputs. The trace line always goes to the trace pane with an
    ''' HH:mm:ss.fff timestamp. Any non-trace text message is sent to each output whose menu item is
    ''' checked. Variable values go to the variables viewer and to the extensions the breakpoint
    ''' requires. Extensions that watch all breakpoints are refreshed last.
    ''' </summary>
    Private Sub DebugOnTraceUpdate(ByVal bp As BreakPoint)

        _AppObject.debugTraceMessage(Date.Now.ToString("HH:mm:ss.fff") + " " + bp.PreProcessedTraceMsgFinal, bp.FileName, bp.FileLine, -1)
        ' A pure trace message has already been written above, so only breakpoints that also carry
        ' a text message repeat it. In the trace pane it is indented by five spaces under the
        ' timestamped line.
        If bp.MessageTextType <> BreakPointMessageTextTypes.TraceMessage Then
            Dim msg As String = bp.PreProcessedTextMsgFinal
            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTraceMessage("     " + msg, bp.FileName, bp.FileLine, -1)
            If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTextMsgMessage(msg, bp.FileName, bp.FileLine, -1)
            If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                _TextMessageProvider.SerTextBuffer_Append(msg + ControlChars.CrLf)
                ' Raising the flag tells the serial viewer that new buffered text is waiting to be
                ' shown.
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If
        End If


        If bp.Variables.Count > 0 Then
            Try
                _DebugVariablesUI.VariablesContentWindow.OnDebugVariableMsgReceived(bp)

                'update any extensions watching this
                If Not bp.RequiredExtensionList Is Nothing Then
                    For Each mi In bp.RequiredExtensionList
                        If (mi.Enabled) Then
                            ' On the breakpoint's first recorded hit (counter 1), noInit is False
                            ' and isDebugStart is True, so the window is shown and initialized. On
                            ' later hits the cached window is returned untouched.
                            Dim ctl = OpenOrGetVisualizationExtension(mi, IIf(bp.LastHitCounter = 1, False, True), IIf(bp.LastHitCounter = 1, True, False))
                            If ctl IsNot Nothing AndAlso Not ctl.UIMicroVisualization Is Nothing Then
                                ctl.UIMicroVisualization.SetExpressionValues(Me, bp.VariableNames.ToArray, bp.LastHitVariableArgs)
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                ' A failure in the viewer or in an extension is reported in the trace pane, with
                ' the breakpoint index, rather than aborting packet handling.
                DebugOnErrorUpdate("Unable to update debugger variables " + bp.Index.ToString + ControlChars.CrLf + ex.Message)
            End Try
        End If
        ' Runs whether or not the breakpoint carried variables, so watch-all extensions see every
        ' hit.
        Try
            'refresh extensions that require watching all breakpoints
            RefreshWatchAllBreakpointExtensions(Me, bp.VariableNames, bp.LastHitVariableArgs)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DebugOnErrorUpdate(ByVal s As String)
        _AppObject.debugTraceMessage("Trace Error: " + s)
    End Sub

    Private Sub DebugOnVariableUpdate(ByVal varName As String, ByVal value As Object)
        ' value must not be Nothing, because ToString is called on it directly.
        _AppObject.debugTraceMessage("Variable: " + varName + ControlChars.Tab + value.ToString)
    End Sub

    ''' <summary>
    ''' Opens the breakpoint's file if needed, activates it and selects its line, then keeps the
    ''' selection for later clearing. A FileLine of 0 or less only opens the document. Errors, such
    ''' as a file not in the project, are ignored.
    ''' </summary>
    Friend Sub JumpToSource(ByVal bp As BreakPoint)

        Try
            Dim oProjectItem As EnvDTE.ProjectItem = AddInApp.FindProjectItem(_Project, bp.FileName)
            If Not oProjectItem Is Nothing Then
                If Not oProjectItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                    oProjectItem.Open()
                End If

                If _Parent.AppObject.AppObject.ActiveDocument IsNot oProjectItem.Document Then
                    oProjectItem.Document.Activate()
                End If

                Dim LineNumber As Integer = 0
                If bp.FileLine > 0 Then LineNumber = bp.FileLine

                If (LineNumber > 0) Then
                    Dim currentSelection As EnvDTE.TextSelection = oProjectItem.Document.Selection
                    ' GotoLine with True selects the whole line; StartOfLine with True then
                    ' extends the selection to the first non-blank character, highlighting where
                    ' the program stopped.
                    currentSelection.GotoLine(LineNumber, True)
                    currentSelection.StartOfLine(EnvDTE.vsStartOfLineOptions.vsStartOfLineOptionsFirstText, True)
                    Try
                        AppObject.ShowLastStatusbarMessage()
                    Catch ex As Exception
                    End Try
                    LastProjectItemSelection = currentSelection
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Handles a packet of the form "index|value1|value2…", where index is the 1-based breakpoint
    ''' number. It records the hit, posts trace output, and, when breaking is enabled and the
    ''' breakpoint breaks, either pauses with a status bar message or continues at once. Any parse
    ''' or processing error is reported as an invalid packet.
    ''' </summary>
    Public Sub DebugOnNewBreakPointTextPacketArrived(ByRef Msg As String)

        _Msg = Msg
        Dim debugArrivalTime As Date = Date.Now
        Try

            Dim packetItems() As String = _Msg.Split("|")
            ' Convert.ToInt16 throws on text that is not a number or is outside the Int16 range;
            ' the outer Catch reports that as an invalid packet.
            Dim bpIndex As Integer = Convert.ToInt16(packetItems(0))
            Dim bpPacketLenth As Integer = packetItems(0).Length

            ' Only an index at or below the number of known breakpoints is processed; anything
            ' larger is reported as "Unable to locate breakpoint".
            If bpIndex <= _bpm.BreakPoints.ChildNodes.Count Then
                Dim bpIsEnabled As Boolean = False
                Dim threadID As String = ""

                Try
                    Dim dte2 As EnvDTE80.Debugger2 = _AppObject.AppObject.Debugger
                    ' The IDE's collection is read to get the live enabled flag. If the item
                    ' cannot be read, for example because the breakpoint was deleted, the packet
                    ' is dropped silently.
                    Dim bp As EnvDTE80.Breakpoint2 = dte2.Breakpoints.Item(bpIndex) 'this is the 1 based index of the breakpoint 
                    bpIsEnabled = bp.Enabled
                    ' The "disable all" menu option overrides every breakpoint's own enabled flag.
                    If _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked Then bpIsEnabled = False
                Catch ex As Exception
                    'possibly the break point has been deleted 
                    Return
                End Try

                ' The manager's runtime list is 0-based, so packet index 3 maps to
                ' RuntimeBreakPoint(2).
                Dim objBp As BreakPoint = _bpm.RuntimeBreakPoint(bpIndex - 1) 'this is the 0 based index of the breakpoint 
                LastRuntimeBreakPointInBreak = objBp
                objBp.LastHitTime = debugArrivalTime
                objBp.LastHitCounter += 1
                objBp.LastHitPacket = _Msg
                objBp.LastHitAllArgs = packetItems


                ' Example: for "3|12|abc", bpPacketLenth is 1 and Substring(2) gives "12|abc", so
                ' the variable args are {"12","abc"}. For "3" alone the split is kept, so the args
                ' hold just {"3"}.
                If packetItems.Length > 1 Then
                    'some break points may hit with no vars 
                    packetItems = _Msg.Substring(bpPacketLenth + 1).Split("|")
                End If
                objBp.LastHitVariableArgs = packetItems

                ' Debug properties are strings; only "1" counts as break enabled.
                Dim bBreak As String = _ProgramSettings.GetDebugProperty("EnableBreak")

                ' if EnableBreak was never set and the global defaults
                ' are to break, then assume yes
                If String.IsNullOrEmpty(bBreak) AndAlso _AppObject.AppSettings.MicroDebugDefaultBreakPause Then bBreak = "1"

                Dim bPostTraceData As Boolean = True
                ' Trace data is skipped only when breaking is off and the breakpoint is disabled.
                ' With EnableBreak "1", a disabled breakpoint still posts its trace.
                If bBreak <> "1" And Not bpIsEnabled Then bPostTraceData = False
                If bPostTraceData Then DebugOnTraceUpdate(objBp)


                Dim oWindow As EnvDTE.Window = _Parent.AppObject.AppObject.ActiveWindow
                Dim sCaption As String = ""
                Dim bJustJumpedToFileLine As Boolean = False

                If Not _Parent.AutoContinueToolStripMenuItem.Checked AndAlso bpIsEnabled Then
                    LastBPWasEnabledForMessages = True
                End If
                ' Pausing needs both the project-wide EnableBreak setting and the breakpoint's own
                ' BreakWhenHit flag.
                If bBreak = "1" AndAlso objBp.BreakWhenHit Then

                    ' Set before the extensions are notified and before any UI work, so that the
                    ' continue path in OnAppStartWithDebugClicked sees the break state.
                    InBreakState = True 'make sure the incoming debug packets are ignored while the processing is done.
                    NotifyExtensionsOfDebugState(MicroDebuggerStates.Breaked)

                    If bpIsEnabled Then
                        'show watch caption only if trace window caption has not been set.

                        If Not _Parent.AutoContinueToolStripMenuItem.Checked Then
                            ' Example caption: "Blink is paused at <breakpoint name>, <function
                            ' name>"; the function part is added only when known.
                            sCaption = _ProgramSettings.GetProgramProperty("Name") + " is paused at " + objBp.Name
                            If Not String.IsNullOrEmpty(objBp.FunctionName) Then sCaption += ", " + objBp.FunctionName

                            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTraceMessage(sCaption, objBp.FileName, objBp.FileLine, -1)
                            If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTextMsgMessage(sCaption, objBp.FileName, objBp.FileLine, -1)
                            If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                                _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") + " Paused" + ControlChars.CrLf)
                                _TextMessageProvider.SerTextHasNewTextInBuffer = True
                            End If
                        End If

                        If _Parent.JumpToSourceToolStripMenuItem.Checked Then
                            Try
                                JumpToSource(objBp)
                                bJustJumpedToFileLine = True
                            Catch

                            End Try
                        Else
                            If bPostTraceData AndAlso Not _Parent.AutoContinueToolStripMenuItem.Checked AndAlso String.IsNullOrEmpty(sCaption) Then
                                If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTraceMessage(sCaption, objBp.FileName, objBp.FileLine, -1)
                                If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTextMsgMessage(sCaption, objBp.FileName, objBp.FileLine, -1)
                            End If
                        End If

                        'BP Config Window is hiding the trace window so as the user 
                        ' can see the trace window
                        Try
                            ' Re-activating the window that was active when the packet arrived
                            ' keeps the trace window in view. It is skipped after a jump, so focus
                            ' is not taken away from the source line.
                            If Not bJustJumpedToFileLine Then oWindow.Activate()

                        Catch
                        End Try

                        If _Parent.AutoContinueToolStripMenuItem.Checked Then
                            If _Parent.JumpToSourceToolStripMenuItem.Checked Then

                            End If
                            ' With auto-continue on, the board is resumed at once by sending the
                            ' continue command, even though the pause was reported.
                            OnAppStartWithDebugClicked()
                        Else
                            'set the new caption on the app statusbar
                            Dim s As String = sCaption
                            ' The resume hint is appended only to a paused caption; with
                            ' auto-continue off, sCaption always contains "is paused".
                            If s.IndexOf("is paused") > -1 Then s += " (Press F5 or Start>Debug to Continue, Disconnect to stop)"

                            _Parent.AppObject.SetStatusbarMessage(s, True)
                            'UI is locked waiting for this breakpoint to finish 
                        End If
                    Else
                        'the break point has been disabled 
                        Try
                            ' A disabled breakpoint that breaks on the board is resumed
                            ' immediately, so the program does not stay stopped where the user
                            ' cannot see a pause.
                            OnAppStartWithDebugClicked()
                        Catch

                        End Try
                    End If

                End If

                ' For enabled breakpoints not already shown, the "jump to trace points" option
                ' opens the source line and then gives focus back to the serial viewer's window.
                If bpIsEnabled And Not bJustJumpedToFileLine Then
                    If _Parent.ToolStripJumpToTracePoints.Checked Then
                        JumpToSource(objBp)
                        Try
                            _Parent.ParentWindow.Activate()
                        Catch

                        End Try
                    End If

                    Exit Sub
                End If

            Else
                'The break point was not found
                DebugOnErrorUpdate("Unable to locate breakpoint " + bpIndex.ToString)
            End If
        Catch ex As Exception
            DebugOnErrorUpdate("*Invalid debug text packet: " + _Msg + ControlChars.CrLf + ex.Message)
        End Try


    End Sub

#Region " Normal Debug "
    ''' <summary>
    ''' Starts a debug session: it resets per-session I2C and error-dialog state, registers this
    ''' listener with the add-in, prepares the output panes, and opens the variables viewer and
    ''' visualization windows. It then tells every cached window that debugging started. Each step
    ''' is wrapped separately so one failing window does not stop the others.
    ''' </summary>
    Public Sub DebugStart()
        debugVisualizationLoadErrorShown = False
        lastI2cReportText = ""
        ' One minute in the past, so the first I2C trace report of the session passes the
        ' 15-second repeat check.
        lastI2cReportTime = Date.Now.AddMinutes(-1)
        onei2cReportComplete = False

        InBreakState = False
        InDebugMode = True
        _AppObject.ActiveDebugListener = Me

        Try
        Catch ex As Exception
        End Try


        ' The pane activated second is the one left in front. When text messages or a startup
        ' pause are expected and only the message output is enabled, the text message pane ends up
        ' active; otherwise the trace pane does.
        If (_bpm.HasTextMessages Or _ProgramSettings.GetDebugProperty("StartUpPause") = "1") And _Parent.MessageOutputWindowToolStripMenuItem.Checked And Not _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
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
        ' Processes pending window messages so each tool window finishes appearing before the next
        ' one is created.
        Application.DoEvents()
        OpenDebugVariablesViewer()
        Application.DoEvents()
        Try
            _DebugVariablesUI.VariablesContentWindow.OnDebugStart(Me)
            Application.DoEvents()
        Catch

        End Try
        Try
            OpenDigitalPinVisualizerViewer()
            Application.DoEvents()
        Catch
        End Try
        Try
            OpenAnalogPinVisualizerViewer()
        Catch
        End Try

        Try
            OpenPerformanceMonitorVisualizerViewer()
        Catch
        End Try

        'if project has any debug extensions 
        Try
            OpenWhenDebugStartsExtensions()
        Catch

        End Try

        Try
            For Each dbg In _DebugViewerUserControls.Values
                Try
                    dbg.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.Started)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        End Try
        Try
            _Parent.AddOnUserDemandVisualizationsMenuItems()
        Catch ex As Exception
            'ignore the menu items not being added
        End Try
        Try
            AppObject.ShowLastStatusbarMessage()
        Catch ex As Exception
        End Try
        Try
            If _Parent.AppObject.AppSettings.MicroTutorialMode Or _Parent.AppObject.AppSettings.CompilerVerbose Then
                ' In tutorial or verbose mode, a reminder is sent to the serial text while the
                ' prompt counter is at most 8. Right after an upload the reminder is skipped once,
                ' and the JustUploaded flag is cleared.
                If _ProgramSettings.GetDebugProperty("EnableBreak") = "1" And Not _Parent.JustUploaded And _Parent.UserPromptedMissedBreakPoint <= 8 Then
                    _Parent.UserPromptedMissedBreakPoint += 1
                    _Parent.SerialMsgReceivedDelegate.Invoke("Debug break is enabled" + Environment.NewLine)
                Else
                    _Parent.JustUploaded = False
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Hides every debug window and tells each extension the host is shutting down, ignoring errors
    ''' per window.
    ''' </summary>
    Public Sub AppShuttingDown()
        Try
            For Each dbg In _DebugViewerUserControls.Values
                Try
                    dbg.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.ShuttingDown)
                Catch ex As Exception
                End Try
                Try
                    dbg.Window.Visible = False
                Catch
                End Try
            Next
        Catch
        End Try
        Try
            _DebugVariablesUI.Window.Visible = False
        Catch
        End Try
        Try
            _Parent.ParentWindow.Visible = False
        Catch
        End Try
    End Sub

    Public Sub UnHideDebugVariablesViewerIfHiddenByVS()
        If Not IsNothing(_DebugVariablesUI) Then
            _DebugVariablesUI.Window.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reuses the existing variables viewer, making it visible again if hidden. Otherwise it
    ''' creates one from this assembly, captioned "&lt;project&gt; | Expressions on &lt;port&gt;".
    ''' </summary>
    Public Sub OpenDebugVariablesViewer()
        Application.DoEvents()
        If Not IsNothing(_DebugVariablesUI) Then
            If _DebugVariablesUI.Window.Visible = False Then _DebugVariablesUI.Window.Visible = True
        Else
            _DebugVariablesUI = DebugWindowGet("Debug Variables Viewer", GetType(MicroDebugVariablesWindow).FullName, _Project.Name + " | Expressions on " + Caption)

        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Holds the known visualization debug extensions that are 
    ''' automatically activated by the visual micro debugger 
    ''' </summary>
    Private ReadOnly Property RunningKnownBuiltInVisualizationKeyValueList() As List(Of MicroDebugDataExtensionAssemblyInfo)
        Get
            If _RunningKnownBuiltInVisualizationKeyValueList Is Nothing Then
                _RunningKnownBuiltInVisualizationKeyValueList = New List(Of MicroDebugDataExtensionAssemblyInfo)
            End If
            Return _RunningKnownBuiltInVisualizationKeyValueList
        End Get
    End Property

    ''' <summary>
    ''' Opens every known built-in visualization whose watch expressions include the given special
    ''' name. Windows are shown (subject to their Visible project setting) but not initialized,
    ''' because isDebugStart stays False.
    ''' </summary>
    Private Sub OpenKnownBuiltInVisualization(ByVal forSpecialVarName As String)
        For Each mi In RunningKnownBuiltInVisualizationKeyValueList
            If mi.WatchExpressions.IndexOf(forSpecialVarName) > -1 Then
                OpenOrGetVisualizationExtension(mi, False)
            End If
        Next
    End Sub
    Private Sub OpenPerformanceMonitorVisualizerViewer()
        ' Opened only when the settings say the program includes free memory reports; digital and
        ' analog pin reports follow the same pattern.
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
    ''' Opens and initializes, with isDebugStart True, every start-time extension that watches all
    ''' breakpoints.
    ''' </summary>
    Private Sub OpenWhenDebugStartsExtensions()
        For Each mi In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList
            If mi.WatchAllBreakpoints Then
                Dim ctl = OpenOrGetVisualizationExtension(mi, , True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pushes one set of names and values to every extension that watches all breakpoints. Because
    ''' noInit is True, an existing window is returned as is, and initialization only happens if the
    ''' window must first be created. A failure in one extension does not stop the rest.
    ''' </summary>
    Private Sub RefreshWatchAllBreakpointExtensions(ByVal sender As Object, ByVal varNames As List(Of String), ByVal parts() As String)
        Try
            For Each mi In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList
                Try
                    If mi.WatchAllBreakpoints Then
                        Dim ctl = OpenOrGetVisualizationExtension(mi, True, True)
                        If ctl IsNot Nothing Then
                            ctl.UIMicroVisualization.SetExpressionValues(Me, varNames.ToArray, parts)
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Returns the cached window for an extension, or creates and caches it. With noInit, a cached
    ''' window is returned immediately, skipping the visibility, menu and initialization steps. If
    ''' anything fails, the extension is marked in error and disabled, one message box per session
    ''' is shown, and Nothing is returned.
    ''' </summary>
    Public Function OpenOrGetVisualizationExtension(ByVal ai As MicroDebugDataExtensionAssemblyInfo, Optional ByVal noInit As Boolean = False, Optional ByVal isDebugStart As Boolean = False) As DebugToolWindowInfo
        Try
            'mark table that we have loaded it 
            Dim ct As Integer = DebugViewerUserControls.IndexOfKey(ai.FullAssemblyName + ":" + ai.FullTypeName + ":" + ai.Name.ToLower)
            Dim ctl As DebugToolWindowInfo
            If (ct > -1) Then
                ctl = DebugViewerUserControls.Values(ct)
                ctl.MicroAssemblyInfo = ai
                If noInit Then Return ctl

                ' we should not mark the UI as active more than once
                ' once the first chart window is active we need to keep it open
                If _AppObject.GetProjectStringProperty("VM.DebugExt." + ai.Name + ".Visible", _AppObject.StartupOrActiveProject) <> "0" Then
                    If ctl.Window.Visible = False Then
                        ctl.Window.Visible = True
                    End If
                End If
            Else
                ' The assembly name is passed as the assembly path argument; the optional Assembly
                ' argument is left empty.
                ctl = DebugWindowGet(ai.Name, ai.FullTypeName, _Project.Name + " | " + ai.Caption + " " + Caption, , ai.FullAssemblyName, ai)
                DebugViewerUserControls.Add(ai.FullAssemblyName + ":" + ai.FullTypeName + ":" + ai.Name.ToLower, ctl)
            End If

            _AppObject.UIYield()
            Try
                _Parent.AddVisualizationMenu(ctl)
            Catch ex As Exception

            End Try
            Try
                If isDebugStart Then
                    ' Initialization passes the program settings and assembly info before the
                    ' Started state, so the extension is configured before it sees that state.
                    ctl.UIMicroVisualization.NotifyDebugInit(Me, _ProgramSettings, ctl.MicroAssemblyInfo)
                    ctl.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.Started)
                End If
            Catch
            End Try
            _AppObject.UIYield()
            Return ctl
        Catch ex As Exception
            ai.HasError = True
            ai.Enabled = False
            If Not debugVisualizationLoadErrorShown Then
                MsgBox("Unable to load debugger visualization: " + ai.FullAssemblyName + ":" + ai.Name + ControlChars.CrLf + ex.Message)
                debugVisualizationLoadErrorShown = True
            End If
            Return Nothing
        End Try
    End Function

    Public Sub OpenDigitalPinVisualizerViewer()
        If _ProgramSettings.IncludesDigitalPinReports Then
            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportDigital")
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Tells every cached visualization window that debugging is paused; errors per window are
    ''' ignored.
    ''' </summary>
    Public Sub DebugPause()
        Try
            For Each dbg In _DebugViewerUserControls.Values
                Try
                    dbg.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.Paused)
                Catch ex As Exception
                End Try
            Next
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Ends the session. It clears both state flags, hides the variables viewer, and, unless the
    ''' add-in is shutting down, notifies and hides each visualization window. Finally it
    ''' unregisters this listener from the add-in.
    ''' </summary>
    Public Sub DebugStop()

        InBreakState = False
        InDebugMode = False

        If Not _DebugVariablesUI Is Nothing Then
            Try
                _DebugVariablesUI.Window.Visible = False
            Catch
            End Try
        End If
        Try
            For Each dbg In _DebugViewerUserControls.Values
                Try
                    If Not _AppObject.IsShuttingDown Then
                        Try
                            dbg.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.ShuttingDown)
                            dbg.Window.Visible = False
                        Catch ex As Exception

                        End Try
                    End If
                Catch

                End Try
            Next
        Catch
        End Try
        Try
            _AppObject.ActiveDebugListener = Nothing
        Catch
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' The parent's port name, appended to tool window captions.
    ''' </summary>
    Public ReadOnly Property Caption() As String
        Get
            Return _Parent.PortName
        End Get
    End Property

    ''' <summary>
    ''' parent supplies the port, menu options and add-in, while text output goes to
    ''' TextMessageProvider; the two may be different viewers.
    ''' </summary>
    Public Sub New(ByVal parent As SerialViewer, ByVal TextMessageProvider As SerialViewer)
        _Parent = parent
        AttachedToPort = _Parent.PortName
        _AppObject = parent.AppObject
        _TextMessageProvider = TextMessageProvider
    End Sub
    Friend ReadOnly Property ForceDTR() As Boolean
        Get
            Return _forceDTR
        End Get
    End Property
    ''' <summary>
    ''' Loads debug settings for the given project, or else the startup or active project. It
    ''' creates a fresh BreakPointManager and resets the port, speed, DTR and built-in visualization
    ''' state. It stops early, leaving the previous manager in place, when the debug tool is off,
    ''' when there is no project, or when the upload settings are new.
    ''' </summary>
    Friend Sub LoadDebugSymbolsOfProject(Optional ByVal oProject As EnvDTE.Project = Nothing)
        InBreakState = False
        If Not _AppObject.DebugToolEnabled Then Exit Sub
        HasSymbols = False
        _Project = _AppObject.StartupOrActiveProject

        If Not oProject Is Nothing Then _Project = oProject
        If _Project Is Nothing Then Exit Sub

        Dim s As New ProgramSettings(_AppObject.GetSketchFullName(_Project), "Upload")
        _ProgramSettings = s
        If s.SettingsIsNew Then
            HasSymbols = False
            Exit Sub
        End If

        ' The board's main debug port defaults to "Serial". It can be overridden by the board
        ' property, and native USB boards always use "SerialUSB", since that check runs last.
        Dim vmSerialPort As String = "Serial"
        If Not _ProgramSettings.GetBoardProperty("vm.debug.main_port_name") = "" Then
            vmSerialPort = _ProgramSettings.GetBoardProperty("vm.debug.main_port_name")
        End If

        If _ProgramSettings.GetBoardProperty("upload.native_usb") = "true" Then
            vmSerialPort = "SerialUSB"
        End If

        ' original implementation was to just force the DTR
        ' but the board settings define what the dtr settings will be per ide
        ' default
        If _ProgramSettings.GetDebugProperty("StartUpDelayOrDtrEnabled") <> "0" And ((_ProgramSettings.GetDebugProperty("RemotePort") = "") Or _ProgramSettings.GetDebugProperty("RemotePort") = vmSerialPort) Then
            _forceDTR = True
        Else
            _forceDTR = False
        End If


        LocalDebugPortSpecificPort = _ProgramSettings.GetDebugProperty("LocalPort")
        LocalDebugPortSpecificSpeed = _ProgramSettings.GetDebugProperty("LocalPortSpeed")

        ' older projects have the speed in the remote port speed, now they are specific to the trace port
        If LocalDebugPortSpecificSpeed = "" Then
            Dim lds = _ProgramSettings.GetDebugProperty("RemotePortSpeedWrittenToDebugSource")
            If Not lds = "" Then LocalDebugPortSpecificSpeed = lds
        End If


        _bpm = New BreakPointManager.BreakPointManager(s)

        ' Index order 0 = I2C, 1 = digital, 2 = analog, 3 = free memory, matching the positions in
        ' automatic report packets.
        AutomaticReportSpecialVarNames = New List(Of String)
        AutomaticReportSpecialVarNames.Add("@ReportI2C")
        AutomaticReportSpecialVarNames.Add("@ReportDigital")
        AutomaticReportSpecialVarNames.Add("@ReportAnalog")
        AutomaticReportSpecialVarNames.Add("@ReportFreeMemory")

        Try
            ' The list is rebuilt on every load, so visualizations found for a previous project do
            ' not remain.
            RunningKnownBuiltInVisualizationKeyValueList.Clear()
            RunningKnownBuiltInVisualizationKeyValueList.AddRange(MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(AutomaticReportSpecialVarNames))
        Catch ex As Exception
            MsgBox("Unable to find visual micro automatic debug visualizations" + ControlChars.CrLf + ControlChars.CrLf + ex.Message)
        End Try

        If s.IncludeDebug Then
            HasSymbols = True
        End If
    End Sub

    Private Property DebugVersionOnBoard() As String
        Set(ByVal value As String)
            _debugVersionOnBoard = value
        End Set

        Get
            Return _debugVersionOnBoard
        End Get
    End Property

    ''' <summary>
    ''' Handles the user's start/continue command. In a break, it sends "c" to resume the board,
    ''' tells the extensions, waits 50 ms and returns True. In debug mode without a break, it only
    ''' returns True. It returns False when not debugging or on error, and an error also clears
    ''' InBreakState.
    ''' </summary>
    Friend Function OnAppStartWithDebugClicked() As Boolean

        Try
            If InDebugMode And InBreakState Then
                _Parent.SerialPort.Write("c")
                NotifyExtensionsOfDebugState(MicroDebuggerStates.Continue)
                Threading.Thread.Sleep(50)
                Return True
            ElseIf InDebugMode Then
                If AppObject.AppSettings.MicroTutorialMode Then
                    ' am not in break state.. not much we can do here
                    _AppObject.debugTextMsgMessage("Disconnect or press Ctrl+F5 or the blue square to stop debugging")
                End If
                Return True
            End If
        Catch ex As Exception
            ' in release mode for a broken user, it is important that just 
            ' by chance the program does not jump into a watchdog loop
            InBreakState = False
            AppObject.traceMessage("App start was clicked but we encountered an error processing the request" + ControlChars.CrLf + ex.Message)
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Called when the board confirms it resumed. It clears the break state, status bar and source
    ''' highlight. With auto-continue on and no bForce, it only echoes and returns. Otherwise it
    ''' prints "&lt;name&gt; Running" to the enabled outputs, unless suppressed.
    ''' </summary>
    Friend Sub OnDebugContinueNotificationReceived(Optional ByVal bForce As Boolean = False, Optional ByVal SupressMsg As Boolean = False)
        Try
            ' Suppression also applies when the last hit was not an enabled breakpoint with
            ' auto-continue off, since only that case sets the flag to True.
            If LastBPWasEnabledForMessages = False Then
                ' the last break point that hit was disabled by the code
                ' the message to the user will be surpressed
                SupressMsg = True
            End If
            LastBPWasEnabledForMessages = False

            InBreakState = False
            AppObject.ClearStatusbarMessage()
            SwitchOffCodeSelectedText()
            If _Parent.AutoContinueToolStripMenuItem.Checked And Not bForce Then
                _Parent.DoEchoLast()
                Exit Sub
            End If
            If Not SupressMsg And Not _Parent.AutoContinueToolStripMenuItem.Checked And Not _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked Then
                Dim sCaption = _ProgramSettings.GetProgramProperty("Name") + " Running"
                If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTraceMessage(sCaption)
                If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTextMsgMessage(sCaption)
                If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                    _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") + " Running" + ControlChars.CrLf)
                    _TextMessageProvider.SerTextHasNewTextInBuffer = True
                End If
            End If
            _Parent.DoEchoLast()
        Catch ex As Exception
            'ignore this error
        End Try
    End Sub

    ''' <summary>
    ''' Becomes True after the first report whose I2C field is non-empty; until then each report may
    ''' print the device list. DebugStart resets it for every session.
    ''' </summary>
    Private onei2cReportComplete As Object = False
    Private lastI2cReportText As String = ""


    ''' <summary>
    ''' parts holds one value per special name in AutomaticReportSpecialVarNames order. Each known
    ''' built-in visualization gets the values when at least one of its watch expressions has a
    ''' non-empty value; a visualization with no watch expressions always gets them. Watch-all
    ''' extensions are refreshed afterwards.
    ''' </summary>
    Friend Sub OnAutomaticReportDataReceived(ByVal parts() As String)
        If parts.Length = 0 Then Exit Sub

        If onei2cReportComplete = False Then
            ' The I2C list is still printed on the report that sets the flag, because the check
            ' above has already passed.
            If Not String.IsNullOrEmpty(parts(0).Trim) Then onei2cReportComplete = True

            If Me._ProgramSettings.GetDebugProperty("AutoReportI2CScan") = "1" Then
                OnDebugI2CDeviceListReceived(parts(0))
            End If

        End If

        For Each mi In RunningKnownBuiltInVisualizationKeyValueList

            If mi.WatchExpressions.Count > 0 Then
                Dim watchExp = 0
                Dim exists As Boolean = False
                For Each bltin As String In mi.WatchExpressions
                    watchExp = AutomaticReportSpecialVarNames.IndexOf(bltin)
                    ' Example: a visualization watching "@ReportAnalog" maps to index 2, so it is
                    ' updated when parts has at least 3 items and parts(2) is non-empty.
                    If watchExp <> -1 AndAlso parts.Length > watchExp AndAlso Not String.IsNullOrEmpty(parts(watchExp)) Then
                        exists = True
                    End If
                Next
                If Not exists Then Continue For
            End If

            Try

                ' noInit True: an existing window is updated without being re-shown or
                ' re-initialized.
                Dim ctl = OpenOrGetVisualizationExtension(mi, True)
                If ctl IsNot Nothing Then
                    ctl.UIMicroVisualization.SetExpressionValues(Me, AutomaticReportSpecialVarNames.ToArray, parts)
                End If
            Catch ex As Exception

            End Try

        Next
        RefreshWatchAllBreakpointExtensions(Me, AutomaticReportSpecialVarNames, parts)
    End Sub

    ''' <summary>
    ''' Builds a device report from a colon-separated list. Example: ":A:B:" is trimmed to "A:B" and
    ''' gives "I2C devices found = 2", a line "address: A", then "i2c=B". Blank input reports 0
    ''' devices.
    ''' </summary>
    Friend Sub OnDebugI2CDeviceListReceived(ByRef xItems As String)
        Dim report As String = ""
        Dim oneDevice = xItems.Trim
        If Not String.IsNullOrEmpty(oneDevice) Then
            Dim subItems() As String = xItems.Trim(":".ToCharArray).Split(":")
            report += "I2C devices found = " + subItems.Length.ToString + ControlChars.CrLf + Chr(9) + Chr(9) + "address: " _
              + String.Join(ControlChars.CrLf + "i2c=", subItems)
        Else
            report += "I2C devices found = 0"
        End If

        If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
            ' The trace pane repeats an unchanged report at most every
            ' iscTraceReportFrequencySeconds, while the other outputs print only when the list
            ' changes. lastI2cReportTime is updated only when the trace pane is written.
            If lastI2cReportText <> oneDevice Or (Date.Now - lastI2cReportTime).TotalSeconds >= iscTraceReportFrequencySeconds Then
                _AppObject.debugTraceMessage(report)
                lastI2cReportTime = Date.Now
            End If
        End If
        If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
            If lastI2cReportText <> oneDevice Then
                _AppObject.debugTextMsgMessage(report)
            End If
        End If
        If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
            If lastI2cReportText <> oneDevice Then

                _TextMessageProvider.SerTextBuffer_Append(report + ControlChars.CrLf)
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If
        End If
        ' Updated last, so every output above compares against the previous report.
        If lastI2cReportText <> oneDevice Then
            lastI2cReportText = oneDevice
        End If
    End Sub
    Private lastI2cReportTime As Date = Date.Now.AddMinutes(-1)

    ''' <summary>
    ''' Handles the board's start announcement: it enters debug mode, records the board's debug
    ''' version and prints the configured startup message. When StartUpPause is "1", it also enters
    ''' a break with no breakpoint, so the next start command sends "c" through
    ''' OnAppStartWithDebugClicked.
    ''' </summary>
    Friend Sub OnDebugVersionNotificationReceived(ByVal xDebugVersionOnBoard As String)
        SwitchOffCodeSelectedText()
        InBreakState = False
        InDebugMode = True
        Try
            _AppObject.debugTraceMessage("Program Started '" + _ProgramSettings.GetProgramProperty("Name") + "'")
            DebugVersionOnBoard = xDebugVersionOnBoard
            Dim s = _ProgramSettings.GetDebugProperty("StartUpMessage")
            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTraceMessage(s)
            If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTextMsgMessage(s)
            If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                _TextMessageProvider.SerTextBuffer_Append(s + ControlChars.CrLf)
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If
            If _ProgramSettings.GetDebugProperty("StartUpPause") = "1" Then
                s = _ProgramSettings.GetProgramProperty("Name") + " - Press 'Debug Start' (F5 to continue"
                _AppObject.SetStatusbarMessage(s, True)

                Try
                    If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTraceMessage(s)
                    If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then _AppObject.debugTextMsgMessage(s)
                    If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                        _TextMessageProvider.SerTextBuffer_Append(s + ControlChars.CrLf)
                        _TextMessageProvider.SerTextHasNewTextInBuffer = True
                    End If
                Catch ex As Exception
                End Try
                LastRuntimeBreakPointInBreak = Nothing
                InBreakState = True
                NotifyExtensionsOfDebugState(MicroDebuggerStates.Breaked)
            End If

        Catch
        End Try
    End Sub


    ''' <summary>
    ''' state is a MicroDebuggerStates value passed as an Integer. Each window is notified inside
    ''' its own Try, and the outer Try covers a cache that has not been created yet.
    ''' </summary>
    Private Sub NotifyExtensionsOfDebugState(ByVal state As Integer)
        Try
            For Each dbg In _DebugViewerUserControls.Values
                Try
                    dbg.UIMicroVisualization.SetDebugState(Me, state)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    Private Sub SwitchOffCodeSelectedText()
        Try
            If Not LastProjectItemSelection Is Nothing Then
                ' Moving to the first column without extending collapses the highlight left by
                ' JumpToSource; the reference is cleared so this happens once.
                LastProjectItemSelection.StartOfLine(EnvDTE.vsStartOfLineOptions.vsStartOfLineOptionsFirstColumn, False)
                LastProjectItemSelection = Nothing
            End If
        Catch
        End Try

    End Sub


#Region "Window Declarations"


    Private debugVisualizationLoadErrorShown As Boolean = False

    Public Sub InitDebugWindowManager()

    End Sub
    ''' <summary>
    ''' Pairs a created tool window with its hosted control. UIMicroVisualization is the same
    ''' control viewed as IVisualizationExtensionBase, and it stays Nothing when the control does
    ''' not implement that interface.
    ''' </summary>
    Public Class DebugToolWindowInfo
        Friend Window As Object
        Friend UIUserControl As Object
        Friend UIMicroVisualization As IVisualizationExtensionBase
        Friend ReadOnly Property VariablesContentWindow() As MicroDebugVariablesWindow
            Get
                ' Returns the hosted control as the variables window; meaningful only for the
                ' window created by OpenDebugVariablesViewer.
                Return Me.UIUserControl
            End Get
        End Property
        Friend MicroAssemblyInfo As MicroDebugDataExtensionAssemblyInfo
        Public Sub New(ByVal w As Object, ByVal ctl As Object)
            Window = w
            UIUserControl = ctl
            Try
                UIMicroVisualization = CType(UIUserControl, IVisualizationExtensionBase)
            Catch ex As Exception
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Creates a tool window hosting type wTypeString from sAssemblyPath, or else from oAssembly's
    ''' location, or else from this assembly's location. The window's GUID is kept in user settings
    ''' per window name and port, so the same name on the same port reuses one identity. On failure
    ''' it shows one message box per session and rethrows.
    ''' </summary>
    Friend Function DebugWindowGet(ByRef name As String, ByRef wTypeString As String, ByRef Caption As String, Optional ByVal oAssembly As System.Reflection.Assembly = Nothing, Optional ByVal sAssemblyPath As String = "", Optional ByVal AssemblyInfo As MicroDebugDataExtensionAssemblyInfo = Nothing) As DebugToolWindowInfo

        Dim oWindow2 As Object = CType(_AppObject.AppObject.Windows, EnvDTE80.Windows2)
        Dim asmPath As String = sAssemblyPath
        If asmPath = "" Then
            If oAssembly Is Nothing Then oAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            asmPath = oAssembly.Location
        End If
        Dim sGuid As String = AddInShared.UserConfigSettings.Get(name, _Parent.PortName, "")
        If sGuid = "" Then
            sGuid = Guid.NewGuid.ToString
            AddInShared.UserConfigSettings.Set(name, _Parent.PortName, sGuid)
        End If

        Dim ctl As Object = Nothing
        Try
            ' CreateToolWindow2 returns the window and fills ctl, passed ByRef, with the instance
            ' of the hosted user control.
            Dim tw As Object = oWindow2.CreateToolWindow2(_AppObject.AddInInstance, asmPath, wTypeString, Caption, "{" + sGuid + "}", ctl)
            Dim twinfoObj As New DebugToolWindowInfo(tw, ctl)
            If Not AssemblyInfo Is Nothing Then
                twinfoObj.MicroAssemblyInfo = AssemblyInfo
                ' Extension windows follow the per-project "VM.DebugExt.<Name>.Visible" setting;
                ' windows created without assembly info, such as the variables viewer, are always
                ' shown.
                If _AppObject.GetProjectStringProperty("VM.DebugExt." + AssemblyInfo.Name + ".Visible", _AppObject.StartupOrActiveProject) <> "0" Then
                    twinfoObj.Window.Visible = True
                End If
            Else
                twinfoObj.Window.Visible = True
            End If
            Return twinfoObj
        Catch ex As Exception
            If Not debugVisualizationLoadErrorShown Then
                Dim s As String = ""
                If ex.GetBaseException IsNot Nothing Then
                    s = ex.GetBaseException.Message
                End If
                MsgBox("Visual micro was unable to load a debugger extension" + ControlChars.CrLf _
                              + "Assembly: " + asmPath + ControlChars.CrLf _
                              + "Type: " + wTypeString + ControlChars.CrLf _
                              + s + ControlChars.CrLf _
                              + ex.Message)
                debugVisualizationLoadErrorShown = True
            End If
            ' Rethrown so OpenOrGetVisualizationExtension can mark the extension as failed and
            ' disable it.
            Throw ex
        End Try

    End Function

#End Region

End Class
