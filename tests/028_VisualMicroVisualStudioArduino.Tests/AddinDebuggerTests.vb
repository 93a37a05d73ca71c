Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports VisualStudio.StandIn
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Visual.Studio.Arduino

''' <summary>
''' The serial monitor, the serial debugger, its visualizations and the GDB launch,
''' started as the user starts them: the host loads the package, opens a sketch and runs the commands.
''' The board's port is a socat pty pair under a name the port discovery lists; the modem-line
''' stand-in (stubs/ModemLines, preloaded by test.sh) lets the program's own serial port open it.
''' </summary>
Public Class AddinDebuggerTests
    Inherits OptionsTestBase

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "vm-dbg-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _sketchDir As String
    Private ReadOnly _ino As String
    Private ReadOnly _host As Host
    Private _board As Process
    Private _port As String
    ''' <summary>The message boxes and dialogs the add-in showed, closed as a user would close them.</summary>
    Private ReadOnly _messages As New List(Of String)
    Private _dialogs As System.Windows.Forms.Timer

    Public Sub New()
        _sketchDir = Path.Combine(_root, "Blink")
        _ino = Path.Combine(_sketchDir, "Blink.ino")
        Directory.CreateDirectory(_sketchDir)
        File.WriteAllLines(_ino, {"int x;", "void setup() {}", "void loop() { x++; }"})
        File.WriteAllText(Path.Combine(_sketchDir, "Blink.vcxproj"), "<Project/>")
        ' The IDE folder the user set on the options page: Debian's IDE tree.
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(OptionsKey & "\Locations")
            key.SetValue("Arduino Application", "/usr/share/arduino")
        End Using
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(OptionsKey & "\General")
            key.SetValue("Application Name", "arduino16x")
        End Using
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(OptionsKey & "\User Interface")
            key.SetValue("Has Run Once 3", "True")
        End Using
        AddinWindowsHost.NewProcessStatics()
        _host = New Host(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VisualMicroStudio.vsct"))
        _host.Shell.Invoke(Sub() CloseDialogs())
        _host.Load(GetType(Global.Visual.Micro.Studio.Visual_Micro_StudioPackage))
        _host.OpenSketch(_sketchDir)
    End Sub

    ''' <summary>A timer of the shell's thread (it ticks inside a message box's own loop too).</summary>
    Private Sub CloseDialogs()
        _dialogs = New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler _dialogs.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                    Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    SyncLock _messages
                        _messages.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                    End SyncLock
                    f.Close()
                Next
            End Sub
        _dialogs.Start()
    End Sub

    Public Overrides Sub Dispose()
        Try
            _host.Shell.Invoke(Sub() _dialogs.Dispose())
            _host.Close()
        Catch
        End Try
        Global.Visual.Micro.TorneZaAPI.SketchBase.discoveredPorts = Nothing
        If _board IsNot Nothing Then
            _board.Kill()
            _board.WaitForExit()
            File.Delete(_port)
        End If
        MyBase.Dispose()
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' What the debug build leaves for the serial debugger (it runs behind the licence check):
    ''' the editor's breakpoint x={x} in the sketch's upload settings, debugging on the given port,
    ''' the analog pin reports on.
    ''' </summary>
    Private Sub WriteDebugBuildSettings(port As String, Optional report As String = "AutoReportAnalogPins")
        _host.Dte.Debugger.Set(_ino, 3, "x={x}")
        Dim ps As New ProgramSettings(_ino, "Upload")
        _host.Shell.Invoke(Sub() AddInSketchDebugInfo.GetSketchBreakPoints(_host.Dte.Object, ps, Helper.AddInApp.StartupOrActiveProject))
        ps.SetCompileProperty("IncludeDebug", "1")
        ps.SetDebugProperty("LocalPort", port)
        ps.SetDebugProperty("LocalPortSpeed", "115200")
        ps.SetDebugProperty(report, "1")
        ps.Save()
    End Sub

    ''' <summary>A socat pty pair stands in for the board: the add-in opens one end, the test writes the board's lines into the other.</summary>
    Private Function BoardBehindPort(Optional name As String = "board") As String
        _port = "/dev/ttyUSB" & New Random().Next(100, 999)
        Dim boardEnd = Path.Combine(_root, name)
        _board = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & _port & " pty,raw,echo=0,link=" & boardEnd) With {.UseShellExecute = False})
        For i = 1 To 50
            If File.Exists(_port) AndAlso File.Exists(boardEnd) Then Exit For
            Thread.Sleep(100)
        Next
        Return boardEnd
    End Function

    Private Sub Send(boardEnd As String, ParamArray lines As String())
        Using w As New StreamWriter(New FileStream(boardEnd, FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
            For Each l In lines
                w.Write(l & vbLf)
            Next
        End Using
    End Sub

    ''' <summary>Lets the shell run what the add-in queued until the condition holds or 10 s pass.</summary>
    Private Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For i = 1 To 200
            If _host.Shell.Invoke(Function()
                                      Application.DoEvents()
                                      Return condition()
                                  End Function) Then Return True
            Thread.Sleep(50)
        Next
        Return False
    End Function

    ''' <summary>What the windows, message boxes and serial monitors showed, for a failing assertion.</summary>
    Private Function Seen() As String
        Return _host.Shell.Invoke(Function() String.Join(", ", _host.UiShell.Frames.Select(Function(f) f.Caption)) & " / " & String.Join(" / ", _messages) & " / " &
            String.Join(" / ", _host.UiShell.Frames.Select(Function(f) TryCast(f.Tool, Control)).Where(Function(c) c IsNot Nothing).SelectMany(Function(c) c.Controls.Find("txtSerialData", True)).Select(Function(t) t.Text)))
    End Function

    ''' <summary>
    ''' The serial monitor on the board's port once the add-in's port discovery lists it; the
    ''' monitor opens the port with the program's own serial port class (the modem-line stand-in preloaded).
    ''' </summary>
    Private Sub OpenSerialMonitor()
        Assert.True(WaitFor(Function() If(Global.Visual.Micro.TorneZaAPI.SketchBase.discoveredPorts?.ContainsKey(_port), False)), "discovery did not list " & _port)
        _host.Shell.Invoke(Sub() Helper.AddInApp.ShowSerialToolWindow(_port, "115200"))
    End Sub

    ''' <summary>
    ''' The serial debugger as the monitor starts it when the board's port opens after a debug
    ''' build: the add-in opens the monitor on the board's port and the listener starts its debug session.
    ''' </summary>
    Private Function StartSerialDebugger(Optional report As String = "AutoReportAnalogPins") As String
        Dim boardEnd = BoardBehindPort()
        WriteDebugBuildSettings(_port, report)
        OpenSerialMonitor()
        Assert.True(WaitFor(Function() Helper.AddInApp.ActiveDebugListener IsNot Nothing), Seen())
        Return boardEnd
    End Function

    ''' <summary>What the board end of the pty receives after the user's action on the shell, until it holds the text or 10 s pass.</summary>
    Private Function ReceivedAfter(boardEnd As String, text As String, action As Action) As String
        Using board As New IO.Ports.SerialPort(boardEnd)
            board.Open()
            _host.Shell.Invoke(action)
            Dim got = ""
            WaitFor(Function()
                        If board.BytesToRead > 0 Then got &= board.ReadExisting()
                        Return got.Contains(text)
                    End Function)
            Return got
        End Using
    End Function

    Private Function Window(Of T)() As T
        Return _host.Shell.Invoke(Function() _host.UiShell.Frames.Select(Function(f) f.Tool).OfType(Of T)().LastOrDefault())
    End Function

    ''' <summary>The control as the screen shows it.</summary>
    Private Function Snapshot(control As Control) As Drawing.Bitmap
        Return _host.Shell.Invoke(
            Function()
                control.FindForm().Activate()
                control.Refresh()
                Application.DoEvents()
                Dim image As New Drawing.Bitmap(control.Width, control.Height)
                Using g = Drawing.Graphics.FromImage(image)
                    g.CopyFromScreen(control.PointToScreen(Drawing.Point.Empty), Drawing.Point.Empty, control.Size)
                End Using
                Return image
            End Function)
    End Function

    Private Shared Function SameImage(a As Drawing.Bitmap, b As Drawing.Bitmap) As Boolean
        For x = 0 To a.Width - 1
            For y = 0 To a.Height - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' F5 on the sketch: the add-in takes the IDE's Debug.Start over for the debug build and upload,
    ''' and its licence check stops an unlicensed user there (the licence stand-in refuses): no build,
    ''' no upload, no debug session; the build pane says why.
    ''' </summary>
    <Fact>
    Public Sub F5_Stops_At_The_Licence_Check_Before_The_Debug_Build()
        _host.Dte.Debugger.Set(_ino, 3, "x={x}")

        Assert.True(_host.ExecIde("Debug.Start"))

        Assert.True(WaitFor(Function() _host.Dte.Panes.Text("Micro Build").Contains("License has expired, or is not valid")))
        Assert.Null(Helper.AddInApp.ActiveDebugListener)
        Assert.False(File.Exists(Path.Combine(_sketchDir, "__vm", "Upload.vmps.xml")))
    End Sub

    ''' <summary>
    ''' The serial monitor (behind its command's licence check) on the port the add-in's discovery
    ''' lists: it shows what the board writes, and the text the user sends reaches the board.
    ''' </summary>
    <Fact>
    Public Sub The_Serial_Monitor_Shows_What_The_Board_Writes_And_Sends_The_Users_Text_To_It()
        Dim boardEnd = BoardBehindPort()
        OpenSerialMonitor()
        Dim monitor = Window(Of SerialViewer)()
        Assert.True(WaitFor(Function() monitor.SerialPort IsNot Nothing AndAlso monitor.SerialPort.IsOpen), Seen())
        Assert.IsType(Of Global.Visual.Micro.ConsolePortUtils.ConsoleSerialPortBase)(monitor.SerialPort)

        Send(boardEnd, "hello from the board")
        Assert.True(WaitFor(Function() Seen().Contains("hello from the board")), Seen())

        ' The user types into the send box (first on the send bar) and clicks Send.
        Assert.Contains("hello board", ReceivedAfter(boardEnd, "hello board",
            Sub()
                monitor.ToolStrip1.Items(0).Text = "hello board"
                monitor.BtnSendData.PerformClick()
            End Sub))
    End Sub

    ''' <summary>
    ''' Three monitors, the first one disconnected by the user: in the third, the user picks the
    ''' second's port in the echo list, and what the third's board writes reaches the second's board.
    ''' </summary>
    <Fact>
    Public Sub The_Echo_List_Echoes_To_The_Picked_Port_While_An_Earlier_Monitor_Is_Disconnected()
        Dim earlier As New List(Of Tuple(Of Process, String))
        Dim boardEnds As New List(Of String)
        Dim monitors As New List(Of SerialViewer)
        Try
            For i = 1 To 3
                If _board IsNot Nothing Then earlier.Add(Tuple.Create(_board, _port))
                boardEnds.Add(BoardBehindPort("board" & i))
                OpenSerialMonitor()
                Dim monitor = Window(Of SerialViewer)()
                Assert.True(WaitFor(Function() monitor.SerialPort IsNot Nothing AndAlso monitor.SerialPort.IsOpen), Seen())
                monitors.Add(monitor)
            Next
            _host.Shell.Invoke(
                Sub()
                    monitors(0).BtnConnectDisconnect.PerformClick()
                    monitors(2).listPassthrough.ComboBox.DroppedDown = True
                    monitors(2).listPassthrough.ComboBox.DroppedDown = False
                    monitors(2).listPassthrough.SelectedItem = earlier(1).Item2
                End Sub)
            ' A monitor takes echoed text only two seconds after its port opened.
            Thread.Sleep(2000)

            Assert.Contains("echo me", ReceivedAfter(boardEnds(1), "echo me", Sub() Send(boardEnds(2), "echo me")))
        Finally
            For Each board In earlier
                board.Item1.Kill()
                board.Item1.WaitForExit()
                File.Delete(board.Item2)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub The_Serial_Debugger_Shows_The_Boards_Breakpoint_Values_In_The_Variables_Window()
        Dim boardEnd = StartSerialDebugger()

        Send(boardEnd, "VMDPV_1|1_VMDPV", "VMDPE_1:0:10000|42_VMDPE")

        Dim variables = Window(Of MicroDebugVariablesWindow)()
        Assert.True(variables IsNot Nothing, Seen())
        Dim grid = variables.Controls.Find("VariablesList", True).OfType(Of DataGridView)().Single()
        Assert.True(WaitFor(Function() grid.Rows.Cast(Of DataGridViewRow)().Any(Function(r) "42".Equals(r.Cells(1).Value))))
    End Sub

    ''' <summary>
    ''' A user whose numbers are written with a decimal comma: the variables window reads the board's
    ''' values with their decimal point, so after 2.5 and 1.5 the minimum shown is 1.5.
    ''' </summary>
    <Fact>
    Public Sub The_Variables_Window_Shows_The_Minimum_Of_The_Boards_Decimal_Values_Under_A_Decimal_Comma_Culture()
        _host.Shell.Invoke(Sub() Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE"))
        Dim boardEnd = StartSerialDebugger()

        Send(boardEnd, "VMDPV_1|1_VMDPV", "VMDPE_1:0:10000|2.5_VMDPE", "VMDPE_1:0:10100|1.5_VMDPE")

        Dim variables = Window(Of MicroDebugVariablesWindow)()
        Assert.True(variables IsNot Nothing, Seen())
        Dim grid = variables.Controls.Find("VariablesList", True).OfType(Of DataGridView)().Single()
        Dim row As DataGridViewRow = Nothing
        Assert.True(WaitFor(Function()
                                row = grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) "1.5".Equals(r.Cells("VariableValue").Value))
                                Return row IsNot Nothing
                            End Function))
        Assert.Equal("1.5", _host.Shell.Invoke(Function() CStr(row.Cells("VariableValueMin").Value)))
    End Sub

    ''' <summary>
    ''' The analog pins visualization (MicroExtension.xml beside the add-in) opens as a debugger tool
    ''' window when the session starts and draws the board's automatic analog report.
    ''' </summary>
    <Fact>
    Public Sub The_Analog_Pins_Visualization_Opens_With_The_Debugger_And_Draws_The_Boards_Report()
        Dim boardEnd = StartSerialDebugger()
        Dim graph = Window(Of Global.Visual.Micro.Debugger.Extensions.MicroDebugDataVisualizationControlBase)()
        Assert.True(graph IsNot Nothing AndAlso graph.GetType().Name = "AnalogGraphWindow", Seen())
        Dim waiting = Snapshot(graph)

        Send(boardEnd, "VMDPR_||100:1023:800|_VMDPR", "VMDPR_||300:900:600|_VMDPR")

        Assert.True(WaitFor(Function() Not SameImage(waiting, Snapshot(graph))))
    End Sub

    ''' <summary>
    ''' The GDB launch after a debug upload (behind the licence check of F5): the engine's builder
    ''' for the sketch, on a board whose debug tool is an external MI debugger with the project's
    ''' debugger_launch.json; the package writes the launch settings, points the project's debugger
    ''' at its launch provider, and the provider hands the MI engine its target.
    ''' </summary>
    <Fact>
    Public Sub The_Gdb_Launch_Hands_The_Projects_Launch_Settings_To_The_Debugger()
        Dim user = Path.Combine(_sketchDir, "Blink.vcxproj.user")
        File.WriteAllText(user, "<Project><PropertyGroup><DebuggerFlavor>WindowsLocalDebugger</DebuggerFlavor></PropertyGroup></Project>")
        File.WriteAllText(Path.Combine(_sketchDir, "debugger_launch.json"), "{""MIMode"": ""gdb"", ""miDebuggerPath"": ""/usr/bin/avr-gdb"", ""miDebuggerServerAddress"": ""localhost:1234""}")

        _host.Shell.Invoke(
            Sub()
                Dim app = Helper.AddInApp
                app.BuilderWrapper = app.BuilderWrapperCreate(app.StartupOrActiveProject)
                Dim board = app.BuilderWrapper.getBoardPreferences()
                board.put("debug.tool", "dbg_external")
                Helper.VSPackage.LaunchLocalDebugger(board)
            End Sub)

        Dim target = _host.Debugger.Launched.Single()
        Assert.Equal(New Guid("ea6637c6-17df-45b5-a183-0951c54243bc"), target.guidLaunchDebugEngine)
        Assert.Contains("localhost:1234", target.bstrOptions)
        Assert.Contains("VisualMicroDebugger", File.ReadAllText(user))
    End Sub

    ''' <summary>
    ''' A builder made for a second sketch opened after the first takes that sketch's folder as the
    ''' project folder the GDB launch reads ({build.project_path}), not the first sketch's.
    ''' </summary>
    <Fact>
    Public Sub A_Builder_For_A_Second_Sketch_Takes_Its_Own_Project_Folder()
        Dim other = Path.Combine(_root, "Other")
        Directory.CreateDirectory(other)
        File.WriteAllLines(Path.Combine(other, "Other.ino"), {"void setup() {}", "void loop() {}"})
        File.WriteAllText(Path.Combine(other, "Other.vcxproj"), "<Project/>")
        _host.Shell.Invoke(Sub() Helper.AddInApp.getNewSketchBuilder(Helper.AddInApp.StartupOrActiveProject))
        _host.OpenSketch(other)

        Dim projectPath = _host.Shell.Invoke(
            Function()
                Dim builder = Helper.AddInApp.getNewSketchBuilder(_host.Dte.Solution.Projects.Item(2))
                Return builder.Editor.SelectedBoard.get("build.project_path")
            End Function)

        Assert.Equal(other, projectPath)
    End Sub

    ''' <summary>Visual Studio's macro evaluation of the launch settings (the project stand-in has none): leaves the text as it is.</summary>
    Private Class NoMacros
        Implements Global.Visual.Micro.VSInterfaces.IVMPropertyEvaluationVS
        Public Function VSBuildPropertyEvaluate(project As Object, value As String) As String Implements Global.Visual.Micro.VSInterfaces.IVMPropertyEvaluationVS.VSBuildPropertyEvaluate
            Return value
        End Function
    End Class

    ''' <summary>
    ''' The GDB launch settings for a board whose debug tool names a debug server without an
    ''' address: the debugger is pointed at the server's default address, localhost:3333.
    ''' </summary>
    <Fact>
    Public Sub The_Gdb_Launch_Gives_A_Debug_Server_Without_An_Address_Its_Default_Address()
        Dim launch = Path.Combine(_sketchDir, "mi_launch.json")
        File.WriteAllText(launch, "{""MIMode"": ""gdb"", ""miDebuggerServerAddress"": ""$(miDebuggerServerAddress)""}")

        Dim options = _host.Shell.Invoke(
            Function()
                Dim app = Helper.AddInApp
                app.BuilderWrapper = app.BuilderWrapperCreate(app.StartupOrActiveProject)
                Dim board = app.BuilderWrapper.getBoardPreferences()
                board.put("debug.tool", "test_gdb")
                board.put("tools.test_gdb.cmd", "avr-gdb")
                board.put("tools.test_gdb.server", "test_server")
                board.put("tools.test_server.cmd", "openocd")
                board.put("tools.mi.default.launch", launch)
                Dim launcher As New Global.Visual.Micro.UIDebug.DebugLauncherHelper()
                launcher.LaunchPrepareLocalDebugger(New NoMacros(), app.BuilderWrapper, "Release", app, app.StartupOrActiveProject)
                Return launcher.MILaunchProps
            End Function)

        Assert.Contains("""localhost:3333""", options)
    End Sub

    ''' <summary>While the IDE's own debugger is in a break, F5 continues it: the add-in leaves the command to the IDE.</summary>
    <Fact>
    Public Sub F5_In_A_Break_Of_The_Ides_Debugger_Is_Left_To_The_Ide()
        _host.Dte.Debugger.CurrentMode = EnvDTE.dbgDebugMode.dbgBreakMode

        Assert.False(_host.ExecIde("Debug.Start"))
        Assert.DoesNotContain("License has expired", _host.Dte.Panes.Text("Micro Build"))
    End Sub

    ''' <summary>The monitor does not open the board's port while the IDE's debugger is in a break, so no debug session starts.</summary>
    <Fact>
    Public Sub The_Serial_Debugger_Does_Not_Start_While_The_Ides_Debugger_Is_In_A_Break()
        _host.Dte.Debugger.CurrentMode = EnvDTE.dbgDebugMode.dbgBreakMode
        BoardBehindPort()
        WriteDebugBuildSettings(_port)

        _host.Shell.Invoke(Sub() Helper.AddInApp.ShowSerialToolWindow(_port, "115200"))

        Assert.True(WaitFor(Function() Seen().Contains("Ensure debugger is not in break mode")), Seen())
        Assert.Null(Helper.AddInApp.ActiveDebugListener)
    End Sub

    ''' <summary>A click on a pin of the digital pins visualization (003) sends the board the toggle through the debugger's port.</summary>
    <Fact>
    Public Sub A_Click_On_A_Pin_Of_The_Digital_Pins_Visualization_Toggles_It_On_The_Board()
        Dim boardEnd = StartSerialDebugger("AutoReportDigitalPins")
        Dim pins = Window(Of Global.Visual.Micro.Debugger.Extensions.MicroDebugDataVisualizationControlBase)()
        Assert.True(pins IsNot Nothing AndAlso pins.GetType().Name = "DigitalPinsControl", Seen())
        Dim waiting = Snapshot(pins)
        Send(boardEnd, "VMDPR_|0:1:0:1||_VMDPR")
        Assert.True(WaitFor(Function() Not SameImage(waiting, Snapshot(pins))))

        ' The user clicks the first pin's tile (drawn off).
        Dim received = ReceivedAfter(boardEnd, "d0:1",
            Sub()
                Cursor.Position = pins.PointToScreen(New Drawing.Point(7, 7))
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pins, {EventArgs.Empty})
            End Sub)

        Assert.Contains("d0:1", received)
    End Sub

End Class
