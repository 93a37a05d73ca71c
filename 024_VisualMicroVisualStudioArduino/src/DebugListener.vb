' Turns debug packets from a serial link to a microcontroller program into IDE effects: trace and
' message output, jumps to source lines, break and continue state, and updates to visualization
' tool windows. LoadDebugSymbolsOfProject must run first, because it loads the project's
' ProgramSettings, builds the breakpoint manager and gathers the built-in report extensions.
' DebugStart then opens the viewers. Packet handlers such as DebugOnNewBreakPointTextPacketArrived
' find the breakpoint that was hit, send its text out and decide whether to stay paused or send a
' continue command. Open tool windows sit in one keyed list and all learn the session state
' through SetDebugState. InBreakState and InDebugMode steer OnAppStartWithDebugClicked.
Imports Visual.Micro.BreakPointManager
Imports Visual.Micro.Debugger.Extensions
Imports Visual.Micro.McuUtils
Imports EnvDTE80
Imports EnvDTE
Imports System.Reflection
Imports Visual.Micro.ProgramConfiguration
Imports System.Threading
Public Class DebugListener
    ''' <summary>
    ''' Selection made by JumpToSource; SwitchOffCodeSelectedText collapses it and clears this field
    ''' once the program resumes or restarts.
    ''' </summary>
    Private LastProjectItemSelection As EnvDTE.TextSelection
    ''' <summary>
    ''' True while the board waits at a breakpoint or at the startup pause; with InDebugMode it
    ''' makes OnAppStartWithDebugClicked send a continue instead of starting a new build.
    ''' </summary>
    Public InBreakState As Boolean = False
    ''' <summary>
    ''' Set from each breakpoint packet; set to Nothing at a startup pause, because no breakpoint
    ''' caused that pause.
    ''' </summary>
    Public LastRuntimeBreakPointInBreak As BreakPoint
    Public InDebugMode As Boolean = False
    Private _Parent As SerialViewer
    Private _AppObject As AddInApp
    Private _Project As Project
    Private _bpm As BreakPointManager.BreakPointManager
    Private _Msg As String

    Private _TracePane As OutputWindowPane


    Friend _ProgramSettings As ProgramSettings
    ''' <summary>
    ''' Filled from the debug properties "LocalPort" and "LocalPortSpeed" in
    ''' LoadDebugSymbolsOfProject; empty until then.
    ''' </summary>
    Friend LocalDebugPortSpecificPort As String = ""
    Friend LocalDebugPortSpecificSpeed As String = ""
    ''' <summary>
    ''' Port name of the parent viewer, captured once in the constructor.
    ''' </summary>
    Friend AttachedToPort As String = ""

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

    Friend ReadOnly Property Project As EnvDTE.Project
        Get
            Return _Project
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no breakpoint manager exists yet or when reading the node count throws.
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
    ''' Keyed by "FullAssemblyName:FullTypeName", so each extension type gets at most one window.
    ''' DebugStart, DebugPause, DebugStop and the others read the backing field directly, so before
    ''' any window is opened their loops end inside their surrounding Try.
    ''' </summary>
    Private _DebugViewerUserControls As SortedList(Of String, DebugToolWindowInfo)
    Friend ReadOnly Property DebugViewerUserControls() As SortedList(Of String, DebugToolWindowInfo)
        Get
            If _DebugViewerUserControls Is Nothing Then
                _DebugViewerUserControls = New SortedList(Of String, DebugToolWindowInfo)
            End If
            Return _DebugViewerUserControls
        End Get
    End Property

    ''' <summary>
    ''' Host of the variables content control; created once by OpenDebugVariablesViewer and later
    ''' only shown or hidden.
    ''' </summary>
    Private _DebugVariablesUI As DebugToolWindowInfo
    Friend ReadOnly Property BreakpointManager() As BreakPointManager.BreakPointManager
        Get
            Return _bpm
        End Get
    End Property
    Friend Sub OnWindowHiding()
        If (IsNothing(_DebugVariablesUI)) Then
        End If
    End Sub

    ''' <summary>
    ''' Writes a breakpoint hit to the outputs chosen by the parent's menu checks, then pushes its
    ''' values to windows. The trace line is always written, prefixed with a millisecond timestamp
    ''' such as "14:03:07.125 ".
    ''' </summary>
    Private Sub DebugOnTraceUpdate(ByVal bp As BreakPoint)
        _AppObject.debugTraceMessage(DateTime.Now.ToString("HH:mm:ss.fff") & " " + bp.PreProcessedTraceMsgFinal, bp.FileName, bp.FileLine)

        Dim msg As String
        ' A trace-only breakpoint already produced its line above; every other message type also
        ' sends its text message to each checked destination.
        If (bp.MessageTextType <> BreakPointMessageTextTypes.Trace) Then
            msg = bp.PreProcessedTextMsgFinal
            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTraceMessage("     " + msg, bp.FileName, bp.FileLine)
            End If

            If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTextMsgMessage("" + msg, bp.FileName, bp.FileLine)
            End If
            If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                _TextMessageProvider.SerTextBuffer_Append(msg + vbCrLf)
                ' Setting this flag after the append lets the serial viewer know it has new text
                ' to show.
                _TextMessageProvider.SerTextHasNewTextInBuffer = True
            End If
        End If
        ' Only hits that carry variables update the variables window and the extensions the
        ' breakpoint lists; any failure is reported with the breakpoint index.
        If (bp.Variables.Count > 0) Then
            Try

                _DebugVariablesUI.VariablesContentWindow.OnDebugVariableMsgReceived(bp)
                If bp.RequiredExtensionList IsNot Nothing Then
                    For Each ai As MicroDebugDataExtensionAssemblyInfo In bp.RequiredExtensionList
                        If (ai.Enabled = False) Then Continue For
                        ' The first hit initializes the window as at debug start; later hits only
                        ' fetch it. For example, counter 1 gives noInit False and isDebugStart
                        ' True, while counter 3 gives noInit True and isDebugStart False.
                        Dim w As DebugToolWindowInfo = OpenOrGetVisualizationExtension(ai, bp.LastHitCounter <> 1, bp.LastHitCounter = 1)
                        If (w IsNot Nothing) Then
                            If (w.UIMicroVisualization IsNot Nothing) Then w.UIMicroVisualization.SetExpressionValues(Me, bp.VariableNames.ToArray, bp.LastHitVariableArgs)
                        End If
                    Next
                End If

            Catch ex As Exception
                DebugOnErrorUpdate("Unable to update debugger variables " & bp.Index.ToString() & vbCrLf & ex.Message)
            End Try
        End If

        Try
            ' Extensions that watch all breakpoints receive every hit, including hits with no
            ' variables; their errors are ignored.
            RefreshWatchAllBreakpointExtensions(Me, bp.VariableNames, bp.LastHitVariableArgs)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub DebugOnErrorUpdate(ByVal s As String)
        _AppObject.debugTraceMessage("Trace Error: " & s)

    End Sub

    ''' <summary>
    ''' value must not be Nothing, since ToString is called on it; a tab separates the name from the
    ''' value.
    ''' </summary>
    Private Sub DebugOnVariableUpdate(ByVal varName As String, ByVal value As Object)
        _AppObject.debugTraceMessage("Variable: " & varName & Chr(9) & value.ToString)

    End Sub

    ''' <summary>
    ''' Finds the project item by the breakpoint's file name, opens its code view when no view is
    ''' open, activates its document and selects the breakpoint line. A line of 0 or less only opens
    ''' the file, and all errors are swallowed.
    ''' </summary>
    Friend Sub JumpToSource(ByVal bp As BreakPoint)
        Try
            Dim oItem As ProjectItem = AddInApp.FindProjectItem(_Project, bp.FileName)
            If (oItem IsNot Nothing) Then
                If (oItem.IsOpen(Constants.vsViewKindAny) = False) Then oItem.Open(Constants.vsViewKindCode)
                If (_Parent.AppObject.AppObject.ActiveDocument Is oItem.Document = False) Then oItem.Document.Activate()

                Dim l As Integer = 0

                If (bp.FileLine > 0) Then l = bp.FileLine

                If (l > 0) Then
                    Dim oSelection As EnvDTE.TextSelection = oItem.Document.Selection
                    ' True extends the selection over the whole line; the selection is kept so it
                    ' can be collapsed on continue.
                    oSelection.GotoLine(l, True)
                    LastProjectItemSelection = oSelection
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The packet's first "|" field is the 1-based breakpoint number and the rest are variable
    ''' values. For example, "3|17|on" selects runtime breakpoint index 2 and stores all args
    ''' {"3","17","on"} and variable args {"17","on"}. A non-numeric field or one beyond Int16
    ''' throws, which is reported as an invalid packet. Numbers above the breakpoint count are
    ''' reported as not found.
    ''' </summary>
    Sub DebugOnNewBreakPointTextPacketArrived(ByRef Msg As String)
        _Msg = Msg
        Dim now As DateTime = DateTime.Now
        Dim bpHitCount As Integer


        'calculate variable.

        Try
            Dim bpNumberS() = _Msg.Split("|")
            bpHitCount = System.Convert.ToInt16(bpNumberS(0))
            Dim len As Integer = bpNumberS(0).Length

            If bpHitCount <= _bpm.BreakPoints.ChildNodes.Count Then
                Dim bpEnabledFromTools As Boolean = False
                Dim bpName As String = ""
                Try
                    ' Reads the IDE breakpoint with the same number to learn whether the user
                    ' enabled it. If the lookup fails the value stays False, so tracing and
                    ' jumping are skipped and a pausing breakpoint is continued at once.
                    Dim bpp2 As Breakpoint2 = CType(CType(_AppObject.AppObject.Debugger, Debugger2).Breakpoints.Item(bpHitCount), Breakpoint2)
                    bpEnabledFromTools = bpp2.Enabled
                Catch ex As Exception
                End Try

                Dim bp As BreakPoint = _bpm.RuntimeBreakPoint(bpHitCount - 1)
                LastRuntimeBreakPointInBreak = bp
                bp.LastHitTime = now
                bp.LastHitCounter += 1
                bp.LastHitPacket = _Msg

                bp.LastHitAllArgs = bpNumberS
                ' Re-splits the text after the first field. With a single field the array is left
                ' whole, so "5" gives variable args {"5"}.
                If (bpNumberS.Length > 1) Then bpNumberS = _Msg.Substring(len + 1).Split("|")
                bp.LastHitVariableArgs = bpNumberS

                If bpEnabledFromTools And _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked = False Then
                    DebugOnTraceUpdate(bp)
                End If

                Dim currentWindow As Window = _Parent.AppObject.AppObject.ActiveWindow
                Dim ctrlOut As String = ""
                Dim jumpedToSource As Boolean = False
                ' Pauses only when the project's EnableBreak property is "1" and the breakpoint is
                ' marked to break; windows are told Break before the continue decision is made.
                If (_ProgramSettings.GetDebugProperty("EnableBreak") = "1") AndAlso bp.BreakWhenHit Then
                    InBreakState = True
                    NotifyExtensionsOfDebugState(MicroDebuggerStates.MicroDebuggerState_Break)
                    ' The pause is announced only for breakpoints enabled in the IDE while
                    ' "disable all" is off, and only when auto-continue is off.
                    If (bpEnabledFromTools And _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked = False) Then
                        If _Parent.AutoContinueToolStripMenuItem.Checked = False Then
                            ctrlOut = _ProgramSettings.GetProgramProperty("Name") + " is paused at " + bp.Name
                            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                                _AppObject.debugTraceMessage(ctrlOut, bp.FileName, bp.FileLine)
                            End If

                            If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
                                _AppObject.debugTextMsgMessage(ctrlOut, bp.FileName, bp.FileLine)
                            End If
                            If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                                _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") & " Paused" & vbCrLf)
                                _TextMessageProvider.SerTextHasNewTextInBuffer = True

                            End If
                        End If
                        If (_Parent.JumpToSourceToolStripMenuItem.Checked = True) Then
                            JumpToSource(bp)
                            jumpedToSource = True
                        End If

                        ' currentWindow was captured before the jump, so activating it hands focus
                        ' back to the window the user was in.
                        Try : currentWindow.Activate() : Catch ex As Exception : End Try
                        ' With auto-continue the board is resumed at once; InBreakState was just
                        ' set, so a debug session sends "c". Otherwise the paused message stays on
                        ' the highlighted status bar.
                        If (_Parent.AutoContinueToolStripMenuItem.Checked = True) Then
                            Dim x As Boolean = (_Parent.JumpToSourceToolStripMenuItem.Checked = True)
                            OnAppStartWithDebugClicked()
                        Else
                            _Parent.AppObject.AppObject.StatusBar.Text = ctrlOut
                            _Parent.AppObject.AppObject.StatusBar.Highlight(True)
                        End If
                    Else
                        ' The breakpoint is disabled in the IDE or all breakpoints are off, but
                        ' the board is still waiting, so a continue is sent straight away.
                        Try
                            OnAppStartWithDebugClicked()
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Tracepoints jump only when no jump happened above, and focus then returns to the
                ' serial viewer's window.
                If bpEnabledFromTools And _Parent.DisableAllBreakpointsToolsStripMenuItem.Checked = False And jumpedToSource = False Then
                    If _Parent.ToolStripJumpToTracePoints.Checked = True Then
                        JumpToSource(bp)
                        Try : _Parent.ParentWindow.Activate() : Catch ex As Exception : End Try

                    End If
                End If

                Return
            Else

                DebugOnErrorUpdate("Unable to locate breakpoint " & bpHitCount.ToString())
            End If
            Return

        Catch ex As Exception
            DebugOnErrorUpdate("*Invalid debug text packet: " & _Msg & vbCrLf & ex.Message)

        End Try
        Return

    End Sub

    ''' <summary>
    ''' Marks the session as running, registers this listener, resets the output panes, opens the
    ''' variables viewer and the built-in and always-on visualizations, then tells every open
    ''' extension window it is running. Each step has its own Try, so one failing window does not
    ''' stop the rest.
    ''' </summary>
    Public Sub DebugStart()
        InBreakState = False
        InDebugMode = True

        _AppObject.ActiveDebugListener = Me

        Try
        Catch ex As Exception
        End Try

        ' The pane activated last ends up in front. The message pane wins when there are text
        ' messages or a startup pause and only message output is checked; otherwise the trace pane
        ' wins.
        If (_bpm.HasTextMessages Or _ProgramSettings.GetDebugProperty("StartUpPause") = "1") And (_Parent.MessageOutputWindowToolStripMenuItem.Checked = True And _Parent.TraceOutputWindowToolStripMenuItem.Checked = False) Then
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
        ' DoEvents lets the IDE process pending UI work between the window creations.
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

        Try
            OpenWhenDebugStartsExtensions()
        Catch ex As Exception

        End Try

        Try
            For Each window As DebugToolWindowInfo In _DebugViewerUserControls.Values
                Try
                    window.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.MicroDebuggerState_Running)

                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Try
            _Parent.AddOnUserDemandVisualizationsMenuItems()
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Tells every extension window it is stopped and hides it, then hides the variables window and
    ''' the parent window; each step ignores its own errors.
    ''' </summary>
    Public Sub AppShuttingDown()
        Try
            For Each window As DebugToolWindowInfo In _DebugViewerUserControls.Values
                Try
                    window.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.MicroDebuggerState_Stopped)
                Catch ex As Exception
                End Try
                Try
                    window.Window.Visible = False
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        Try : _DebugVariablesUI.Window.Visible = False : Catch ex As Exception : End Try

        Try : _Parent.ParentWindow.Visible = False : Catch ex As Exception
        End Try
    End Sub
    Public Sub UnHideDebugVariablesViewerIfHiddenByVS()
        If (IsNothing(_DebugVariablesUI) = False) Then
            _DebugVariablesUI.Window.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reuses the existing window by making it visible. The first call creates it with a caption of
    ''' project name and port, such as "Blink | Expressions on COM3".
    ''' </summary>
    Public Sub OpenDebugVariablesViewer()
        Application.DoEvents()
        If (IsNothing(_DebugVariablesUI) = False) Then
            If (_DebugVariablesUI.Window.Visible = False) Then _DebugVariablesUI.Window.Visible = True
        Else

            _DebugVariablesUI = DebugWindowGet("Debug Variables Viewer", GetType(MicroDebugVariablesWindow).FullName, _Project.Name & " | Expressions on " & Caption)
        End If
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Extensions found for the automatic report names; filled in LoadDebugSymbolsOfProject and
    ''' read when opening built-in viewers and when report data arrives.
    ''' </summary>
    Private _RunningKnownBuiltInVisualizationKeyValueList As List(Of MicroDebugDataExtensionAssemblyInfo)
    Private AutomaticReportSpecialVarNames As List(Of String)
    Private ReadOnly Property RunningKnownBuiltInVisualizationKeyValueList() As List(Of MicroDebugDataExtensionAssemblyInfo)

        Get
            If _RunningKnownBuiltInVisualizationKeyValueList Is Nothing Then
                _RunningKnownBuiltInVisualizationKeyValueList = New List(Of MicroDebugDataExtensionAssemblyInfo)
            End If
            Return _RunningKnownBuiltInVisualizationKeyValueList
        End Get
    End Property

    Private Sub OpenKnownBuiltInVisualization(ByVal forSpecialVarName As String)
        For Each ai As MicroDebugDataExtensionAssemblyInfo In RunningKnownBuiltInVisualizationKeyValueList
            If (ai.WatchExpressions.IndexOf(forSpecialVarName) > -1) Then
                OpenOrGetVisualizationExtension(ai)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the free-memory viewer only when the program settings include free memory reports.
    ''' </summary>
    Private Sub OpenPerformanceMonitorVisualizerViewer()
        If _ProgramSettings.IncludesFreeMemoryReports() Then
            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportFreeMemory")

        End If
    End Sub

    ''' <summary>
    ''' Opens the analog pin viewer only when the program settings include analog pin reports.
    ''' </summary>
    Private Sub OpenAnalogPinVisualizerViewer()
        If _ProgramSettings.IncludesAnalogPinReports() Then
            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportAnalog")

        End If
    End Sub

    ''' <summary>
    ''' isDebugStart True makes each watch-all extension initialize with the program settings and
    ''' switch to running.
    ''' </summary>
    Private Sub OpenWhenDebugStartsExtensions()

        For Each ai As MicroDebugDataExtensionAssemblyInfo In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList()
            If ai.WatchAllBreakpoints = True Then

                OpenOrGetVisualizationExtension(ai, False, True)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Called for every breakpoint hit and every automatic report. Existing windows come back
    ''' untouched because noInit is True; a missing one is created and initialized. Disabled
    ''' extensions are skipped, and a Nothing window throws inside that extension's own Try.
    ''' </summary>
    Private Sub RefreshWatchAllBreakpointExtensions(ByVal sender As Object, ByVal varNames As List(Of String), ByVal parts() As String)

        Try
            For Each ai As MicroDebugDataExtensionAssemblyInfo In MicroDebugDataExtensionsFinder.GetWhenDebugStartsExtensionList()
                Try
                    If ai.WatchAllBreakpoints = True AndAlso ai.Enabled Then
                        Dim w As DebugToolWindowInfo = OpenOrGetVisualizationExtension(ai, True, True)

                        w.UIMicroVisualization.SetExpressionValues(Me, varNames.ToArray, parts)

                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the window by "FullAssemblyName:FullTypeName". An existing window gets fresh
    ''' assembly info, returns at once when noInit is set, and is otherwise shown unless the project
    ''' property VM.DebugExt.&lt;Name&gt;.Visible is "0". A new window is created and stored under
    ''' the key. The menu entry is then added, and at debug start the extension is initialized and
    ''' set running. On failure the extension is marked errored and disabled, so callers that check
    ''' Enabled skip it later, and Nothing is returned.
    ''' </summary>
    Public Function OpenOrGetVisualizationExtension(ByVal ai As MicroDebugDataExtensionAssemblyInfo, Optional ByVal noInit As Boolean = False, Optional ByVal isDebugStart As Boolean = False) As DebugToolWindowInfo
        Try

            Dim x As Integer = DebugViewerUserControls.IndexOfKey(ai.FullAssemblyName & ":" & ai.FullTypeName)
            Dim w As DebugToolWindowInfo
            If (x > -1) Then
                w = DebugViewerUserControls.Values(x)
                w.MicroAssemblyInfo = ai
                If (noInit = True) Then Return w
                If (_AppObject.GetProjectStringProperty("VM.DebugExt." & ai.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0") Then
                    If (w.Window.Visible = False) Then w.Window.Visible = True

                End If
            Else

                w = DebugWindowGet(ai.Name, ai.FullTypeName, _Project.Name & " | " & ai.Caption & " " & Caption, Nothing, ai.FullAssemblyName, ai)
                DebugViewerUserControls.Add(ai.FullAssemblyName & ":" & ai.FullTypeName, w)

            End If
            ' UIYield gives the IDE a turn between creating the window and wiring it up.
            _AppObject.UIYield()

            Try
                _Parent.AddVisualizationMenu(w)
            Catch ex As Exception
            End Try
            Try
                If isDebugStart Then
                    w.UIMicroVisualization.NotifyDebugInit(Me, _ProgramSettings, w.MicroAssemblyInfo)
                    w.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.MicroDebuggerState_Running)
                End If
            Catch ex As Exception
            End Try
            _AppObject.UIYield()

            Return w
        Catch ex As Exception
            ai.HasError = True
            ai.Enabled = False
            MsgBox("Unable to load debugger visualization: " + ai.FullAssemblyName + vbCrLf + ex.Message)

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens the digital pin viewer only when the program settings include digital pin reports.
    ''' </summary>
    Public Sub OpenDigitalPinVisualizerViewer()
        If _ProgramSettings.IncludesDigitalPinReports() Then


            Application.DoEvents()
            OpenKnownBuiltInVisualization("@ReportDigital")
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Tells every open extension window the session is paused; errors from single windows are
    ''' ignored.
    ''' </summary>
    Public Sub DebugPause()
        Try
            For Each w As DebugToolWindowInfo In _DebugViewerUserControls.Values
                Try
                    w.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.MicroDebuggerState_Pause)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears both state flags and hides the variables window. Unless the app is shutting down,
    ''' every extension window is set to Stopped and hidden. The listener unregisters itself last.
    ''' </summary>
    Public Sub DebugStop()
        InBreakState = False
        InDebugMode = False
        If (IsNothing(_DebugVariablesUI) = False) Then
            Try
                _DebugVariablesUI.Window.Visible = False
            Catch ex As Exception
            End Try
        End If

        Try
            For Each w As DebugToolWindowInfo In _DebugViewerUserControls.Values
                Try
                    If (_AppObject.IsShuttingDown = False) Then

                        Try
                            w.UIMicroVisualization.SetDebugState(Me, MicroDebuggerStates.MicroDebuggerState_Stopped)
                            w.Window.Visible = False
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

        Try : _AppObject.ActiveDebugListener = Nothing : Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' The parent's port name, appended to tool window captions so windows from different ports can
    ''' be told apart.
    ''' </summary>
    Public ReadOnly Property Caption() As String
        Get
            Return _Parent.PortName()
        End Get
    End Property

    Private _TextMessageProvider As SerialViewer

    ''' <summary>
    ''' parent supplies the port and app object; TextMessageProvider receives the output meant for
    ''' the serial text area.
    ''' </summary>
    Public Sub New(ByVal parent As SerialViewer, ByVal TextMessageProvider As SerialViewer)

        _Parent = parent
        AttachedToPort = _Parent.PortName
        _AppObject = parent.AppObject
        _TextMessageProvider = TextMessageProvider
    End Sub

    ''' <summary>
    ''' Computed in LoadDebugSymbolsOfProject from the startup delay or DTR setting and the remote
    ''' port.
    ''' </summary>
    Private _forceDTR As Boolean
    Friend ReadOnly Property ForceDTR() As Boolean
        Get
            Return _forceDTR
        End Get
    End Property

    Public HasSymbols As Boolean = False

    ''' <summary>
    ''' Does nothing when the debug tool is disabled. Uses the given project, otherwise the startup
    ''' or active project. When the "Upload" settings are new, HasSymbols stays False and the
    ''' breakpoint manager and report extension list are not rebuilt, although _ProgramSettings is
    ''' already replaced.
    ''' </summary>
    Friend Sub LoadDebugSymbolsOfProject(Optional ByVal oProject As EnvDTE.Project = Nothing)
        InBreakState = False
        If Not _AppObject.DebugToolEnabled Then
            Exit Sub
        End If
        HasSymbols = False
        _Project = _AppObject.StartupOrActiveProject
        If (oProject IsNot Nothing) Then _Project = oProject
        If (_Project Is Nothing) Then
            Exit Sub

        End If

        Dim ps As New ProgramSettings(_AppObject.GetSketchFullName(_Project), "Upload")

        _ProgramSettings = ps
        If (ps.SettingsIsNew) Then
            HasSymbols = False
            Exit Sub

        End If
        ' The remote port defaults to "Serial" unless the board defines vm.debug.main_port_name.
        Dim defaultRemotePort As String = "Serial"
        If (_ProgramSettings.GetBoardProperty("vm.debug.main_port_name") <> "") Then defaultRemotePort = _ProgramSettings.GetBoardProperty("vm.debug.main_port_name")

        ' DTR is forced when StartUpDelayOrDtrEnabled is not "0" and the remote port is empty or
        ' the default. For example, "Serial" with no board override gives True, while "Serial1"
        ' gives False.
        If (_ProgramSettings.GetDebugProperty("StartUpDelayOrDtrEnabled") <> "0") And (_ProgramSettings.GetDebugProperty("RemotePort") = "" Or _ProgramSettings.GetDebugProperty("RemotePort") = defaultRemotePort) Then
            _forceDTR = True
        Else
            _forceDTR = False
        End If
        LocalDebugPortSpecificPort = _ProgramSettings.GetDebugProperty("LocalPort")
        LocalDebugPortSpecificSpeed = _ProgramSettings.GetDebugProperty("LocalPortSpeed")

        _bpm = New BreakPointManager.BreakPointManager(ps)

        ' These four names are also the expression names that OnAutomaticReportDataReceived passes
        ' with the report parts, in this order.
        AutomaticReportSpecialVarNames = New List(Of String)


        AutomaticReportSpecialVarNames.Add("@ReportI2C")
        AutomaticReportSpecialVarNames.Add("@ReportDigital")
        AutomaticReportSpecialVarNames.Add("@ReportAnalog")
        AutomaticReportSpecialVarNames.Add("@ReportFreeMemory")

        Try
            ' Clearing before refilling keeps repeated loads from adding the same extensions
            ' twice.
            RunningKnownBuiltInVisualizationKeyValueList.Clear()
            RunningKnownBuiltInVisualizationKeyValueList.AddRange(MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(AutomaticReportSpecialVarNames))

        Catch ex As Exception
            MsgBox("Unable to find visual micro automatic debug visualizations" & vbCrLf & vbCrLf & ex.Message)
        End Try
        ' HasSymbols becomes True only when the settings say the program was built with debug
        ' included.
        If (ps.IncludeDebug) Then
            HasSymbols = True
        End If

    End Sub
#Region "Debugging"


    Private _debugVersionOnBoard As String = "Unknown"
    Private Property DebugVersionOnBoard() As String
        Get
            Return _debugVersionOnBoard
        End Get
        Set(ByVal value As String)
            _debugVersionOnBoard = value
        End Set
    End Property




    ''' <summary>
    ''' Returns True when the start request was handled here. While paused it writes "c" to the
    ''' serial port, tells windows Continue and waits 50 ms. While running it asks for confirmation,
    ''' and No returns True to cancel. Yes, no session or an exception returns False, so the caller
    ''' goes on to build and upload; an exception also clears InBreakState.
    ''' </summary>
    Friend Function OnAppStartWithDebugClicked() As Boolean
        Try

            If (InDebugMode And InBreakState) Then
                _Parent.SerialPort.Write("c")
                NotifyExtensionsOfDebugState(MicroDebuggerStates.MicroDebuggerState_Continue)
                Thread.Sleep(50)
                Return True
            ElseIf (InDebugMode) Then
                If (MsgBox("A debug session is currently running. Are you sure you want to build and upload a new program?", MsgBoxStyle.YesNo) = MsgBoxResult.No) Then Return True
            End If
        Catch ex As Exception
            InBreakState = False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The board reported that it resumed. The break state, status bar and source selection are
    ''' cleared. With auto-continue, and no bForce, only the last line is echoed. Otherwise
    ''' "&lt;Name&gt; Running" goes to each checked destination, unless it is suppressed or all
    ''' breakpoints are disabled, and the last line is then echoed.
    ''' </summary>
    Friend Sub OnDebugContinueNotificationReceived(Optional ByVal bForce As Boolean = False, Optional ByVal SupressMsg As Boolean = False)
        Try
            InBreakState = False
            _Parent.AppObject.AppObject.StatusBar.Highlight(False)
            _Parent.AppObject.AppObject.StatusBar.Text = ""
            SwitchOffCodeSelectedText()

            If _Parent.AutoContinueToolStripMenuItem.Checked And bForce = False Then
                _Parent.DoEchoLast()

            Else
                If SupressMsg = False And _Parent.AutoContinueToolStripMenuItem.Checked = False And (_Parent.DisableAllBreakpointsToolsStripMenuItem.Checked = False) Then
                    Dim str As String = _ProgramSettings.GetProgramProperty("Name") & " Running"
                    If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                        _AppObject.debugTraceMessage(str)
                    End If

                    If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
                        _AppObject.debugTextMsgMessage(str)
                    End If

                    If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                        _TextMessageProvider.SerTextBuffer_Append(_ProgramSettings.GetProgramProperty("Name") & " Running" & vbCrLf)
                        _TextMessageProvider.SerTextHasNewTextInBuffer = True

                    End If
                End If

                _Parent.DoEchoLast()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Every known built-in extension gets the report parts paired with the four report names;
    ''' noInit True returns existing windows without showing them again. Watch-all extensions then
    ''' receive the same data.
    ''' </summary>
    Friend Sub OnAutomaticReportDataReceived(ByVal parts() As String)
        For Each ai As MicroDebugDataExtensionAssemblyInfo In RunningKnownBuiltInVisualizationKeyValueList
            Try
                Dim w As DebugToolWindowInfo = OpenOrGetVisualizationExtension(ai, True)
                w.UIMicroVisualization.SetExpressionValues(Me, AutomaticReportSpecialVarNames.ToArray, parts)
            Catch ex As Exception
            End Try
        Next
        RefreshWatchAllBreakpointExtensions(Me, AutomaticReportSpecialVarNames, parts)
    End Sub
    ''' <summary>
    ''' Leading and trailing colons are trimmed, then the rest is split. For example, ":20:68:"
    ''' gives {"20","68"}, and the message body becomes "address: 20", a line break and "i2c=68".
    ''' </summary>
    Friend Sub OnDebugI2CDeviceListReceived(ByRef xItems As String)
        Dim x As String = xItems.Trim(":".ToCharArray)
        Dim Items() As String = x.Split(":".ToCharArray)
        Dim msg As String = "---- i2c device list ----" + vbCrLf
        msg += Chr(9) + Chr(9) + "address: " + String.Join(vbCrLf + "i2c=", Items)
        If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
            _AppObject.debugTraceMessage(msg)
        End If
        If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
            _AppObject.debugTextMsgMessage(msg)
        End If
        If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
            _TextMessageProvider.SerTextBuffer_Append(msg & vbCrLf)
            _TextMessageProvider.SerTextHasNewTextInBuffer = True
        End If
    End Sub
    ''' <summary>
    ''' The board announced that the program started. This resets the break state, enters debug
    ''' mode, records the board's version and prints the start and StartUpMessage lines. With
    ''' StartUpPause "1" the board waits, so break state is set with no breakpoint and the next
    ''' Start sends the continue.
    ''' </summary>
    Friend Sub OnDebugVersionNotificationReceived(ByVal xDebugVersionOnBoard As String)
        _Parent.AppObject.AppObject.StatusBar.Highlight(False)
        _Parent.AppObject.AppObject.StatusBar.Text = ""
        SwitchOffCodeSelectedText()
        InBreakState = False
        InDebugMode = True

        Try
            _AppObject.debugTraceMessage("Program Started '" + _ProgramSettings.GetProgramProperty("Name") + "' Version " & xDebugVersionOnBoard)
            DebugVersionOnBoard = xDebugVersionOnBoard

            Dim ctrlOut As String = _ProgramSettings.GetDebugProperty("StartUpMessage")
            If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTraceMessage(ctrlOut)
            End If

            If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
                _AppObject.debugTextMsgMessage(ctrlOut)
            End If

            If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                _TextMessageProvider.SerTextBuffer_Append(ctrlOut + vbCrLf)
                _TextMessageProvider.SerTextHasNewTextInBuffer = True

            End If
            If _ProgramSettings.GetDebugProperty("StartUpPause") = "1" Then
                ctrlOut = _ProgramSettings.GetProgramProperty("Name") + " - Press 'Debug Start' (F5/ALT+F5) to continue"
                _AppObject.AppObject.StatusBar.Text = ctrlOut
                _AppObject.AppObject.StatusBar.Highlight(True)
                Try
                    If _Parent.TraceOutputWindowToolStripMenuItem.Checked Then
                        _AppObject.debugTraceMessage(ctrlOut)
                    End If

                    If _Parent.MessageOutputWindowToolStripMenuItem.Checked Then
                        _AppObject.debugTextMsgMessage(ctrlOut)
                    End If

                    If _Parent.SerialTextAreaToolStripMenuItem.Checked Then
                        _TextMessageProvider.SerTextBuffer_Append(ctrlOut & vbCrLf)
                        _TextMessageProvider.SerTextHasNewTextInBuffer = True

                    End If

                Catch ex As Exception
                End Try
                LastRuntimeBreakPointInBreak = Nothing
                InBreakState = True

                NotifyExtensionsOfDebugState(MicroDebuggerStates.MicroDebuggerState_Break)


            End If
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' state is passed unchanged to every open extension window; failures in single windows are
    ''' ignored.
    ''' </summary>
    Private Sub NotifyExtensionsOfDebugState(ByVal state As Int32)
        Try
            For Each w As DebugToolWindowInfo In _DebugViewerUserControls.Values
                Try
                    w.UIMicroVisualization.SetDebugState(Me, state)

                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moving to the first column collapses the whole-line selection left by JumpToSource.
    ''' </summary>
    Private Sub SwitchOffCodeSelectedText()
        Try
            If (LastProjectItemSelection IsNot Nothing) Then
                LastProjectItemSelection.StartOfLine(vsStartOfLineOptions.vsStartOfLineOptionsFirstColumn)
                LastProjectItemSelection = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub InitDebugWindowManager()

    End Sub

    ''' <summary>
    ''' Takes the assembly path from sAssemblyPath, otherwise from oAssembly's location, otherwise
    ''' from the executing assembly. The window GUID is stored per name and port in user config, so
    ''' the same tool window identity is reused later; a new GUID is made only the first time. The
    ''' window is shown unless the extension's project Visible property is "0". On failure a message
    ''' is shown and the exception is rethrown to the caller's Try.
    ''' </summary>
    Friend Function DebugWindowGet(ByRef name As String, ByRef wTypeString As String, ByRef Caption As String, Optional ByVal oAssembly As Assembly = Nothing, Optional ByVal sAssemblyPath As String = "", Optional ByVal AssemblyInfo As MicroDebugDataExtensionAssemblyInfo = Nothing) As DebugToolWindowInfo
        Dim oWindows1 As EnvDTE80.Windows2 = _AppObject.AppObject.Windows

        Dim oAsm = sAssemblyPath
        If oAsm = "" Then
            If IsNothing(oAssembly) Then oAssembly = System.Reflection.Assembly.GetExecutingAssembly
            oAsm = oAssembly.Location()
        End If
        Dim DebugVariablesWindowGuid As String = AddInShared.UserConfigSettings.Get(name, _Parent.PortName, "")
        If DebugVariablesWindowGuid = "" Then
            DebugVariablesWindowGuid = System.Guid.NewGuid.ToString()
            AddInShared.UserConfigSettings.Set(name, _Parent.PortName, DebugVariablesWindowGuid)
        End If


        Dim ctlObj As Object = Nothing
        Try
            Dim w2 As Window2 = oWindows1.CreateToolWindow2(_AppObject.AddInInstance, oAsm, wTypeString, Caption, "{" + DebugVariablesWindowGuid + "}", ctlObj)
            Dim debugWindowInfo As New DebugToolWindowInfo(w2, ctlObj)
            If AssemblyInfo IsNot Nothing Then
                debugWindowInfo.MicroAssemblyInfo = AssemblyInfo
                If (_AppObject.GetProjectStringProperty("VM.DebugExt." & AssemblyInfo.Name & ".Visible", _AppObject.StartupOrActiveProject) <> "0") Then

                    debugWindowInfo.Window.Visible = True
                End If
            Else
                debugWindowInfo.Window.Visible = True
            End If
            Return debugWindowInfo
        Catch ex As System.Exception
            Dim msg As String = "Visual micro was unable to load a debugger extension" + vbCrLf + "Assembly: " + oAsm + vbCrLf + "Type: " + wTypeString + vbCrLf + ex.Message
            MsgBox(msg)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Pairs an IDE tool window with its hosted control. VariablesContentWindow converts the
    ''' control to the variables window type on each read, while UIMicroVisualization holds the
    ''' control as a visualization extension.
    ''' </summary>
    Public Class DebugToolWindowInfo
        Friend Window As Window2
        Friend UIUserControl As Object
        Friend ReadOnly Property VariablesContentWindow() As MicroDebugVariablesWindow
            Get
                Return UIUserControl
            End Get
        End Property

        Friend UIMicroVisualization As IVisualizationExtensionBase
        Friend MicroAssemblyInfo As MicroDebugDataExtensionAssemblyInfo

        Public Sub New(ByVal w As Window2, ByVal ctl As Object)
            Window = w
            UIUserControl = ctl
            Try
                ' When the control does not implement the interface the cast throws and
                ' UIMicroVisualization stays Nothing, which callers absorb in their own Try
                ' blocks.
                UIMicroVisualization = CType(UIUserControl, IVisualizationExtensionBase)
            Catch ex As Exception
            End Try
        End Sub

    End Class


#End Region

End Class
