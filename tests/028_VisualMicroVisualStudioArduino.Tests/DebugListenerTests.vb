Imports System.IO
Imports VisualStudio.StandIn
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Visual.Studio.Arduino

''' <summary>
''' The serial debugger: breakpoints set in the editor are written into the sketch's upload
''' settings by the debug build, and the listener reads the board's breakpoint packets against them.
''' </summary>
Public Class DebugListenerTests
    Inherits OptionsTestBase

    Private ReadOnly _sketchDir As String = Path.Combine(Path.GetTempPath(), "vm-debug-" & Guid.NewGuid().ToString("N"), "Blink")

    ''' <summary>An editor breakpoint as the debugger model shows it.</summary>
    Public Class EditorBreakpoint
        Public Property Name As String = "Blink.ino, line 3"
        Public Property Tag As String = ""
        Public Property File As String
        Public Property FileLine As Integer = 3
        Public Property Message As String = "x={x}"
        Public Property Condition As String = ""
        Public Property FunctionName As String = "loop"
        Public Property Language As String = "C++"
        Public Property Enabled As Boolean = True
        Public Property BreakWhenHit As Boolean = False
    End Class

    Public Sub New()
        Directory.CreateDirectory(_sketchDir)
        File.WriteAllLines(Path.Combine(_sketchDir, "Blink.ino"), {"int x;", "void setup() {}", "void loop() { x++; }"})
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Directory.Delete(Path.GetDirectoryName(_sketchDir), True)
    End Sub

    ''' <summary>
    ''' Does what the debug build does with one editor breakpoint (x={x} on line 3), then hands
    ''' the board's packet to a listener of a serial monitor, as the monitor does.
    ''' </summary>
    Private Function ListenerAfterPacket(packet As String, Optional ByRef debugTrace As String = Nothing) As DebugListener
        Dim ino = Path.Combine(_sketchDir, "Blink.ino")
        Dim bp As New EditorBreakpoint With {.File = ino}
        Dim breakpoints = Proxy.Of(Of EnvDTE.Breakpoints)(New List(Of EnvDTE80.Breakpoint2) From {Proxy.Of(Of EnvDTE80.Breakpoint2)(bp)})
        Dim dte = Proxy.Of(Of EnvDTE80.DTE2)(New With {.Debugger = Proxy.Of(Of EnvDTE80.Debugger2)(New With {.Breakpoints = breakpoints})})
        Dim project = Proxy.Of(Of EnvDTE.Project)(New With {.Name = "Blink", .FullName = Path.Combine(_sketchDir, "Blink.vcxproj")})

        Dim ps As New ProgramSettings(ino, "Upload")
        AddInSketchDebugInfo.GetSketchBreakPoints(dte, ps, project)
        ps.SetCompileProperty("IncludeDebug", "1")
        ps.Save()

        Dim listener As DebugListener = Nothing
        Dim host As Dte = Nothing
        Shell.Start().Invoke(
            Sub()
                Dim viewer As New SerialViewer With {.AppObject = PortSelectionTests.StartedAddIn(host)}
                listener = New DebugListener(viewer, viewer)
                listener.LoadDebugSymbolsOfProject(project)
                listener.DebugOnNewBreakPointTextPacketArrived(packet)
            End Sub)
        debugTrace = host.Panes.Text("Micro Debug Trace")
        Return listener
    End Function

    <Fact>
    Public Sub A_Breakpoint_Packet_Updates_The_Breakpoint_With_The_Boards_Times_And_Values()
        ' Breakpoint 1, tag 2 (times relative to the board's clock): millis 10000, break started
        ' 300 and the previous one 200 before it; then the value of x.
        Dim hit = ListenerAfterPacket("1:2:10000:300:200|42").LastRuntimeBreakPointInBreak

        Assert.Equal(1L, hit.LastHitCounter)
        Assert.Equal(10000UL, hit.McuMillis)
        Assert.Equal(9700UL, hit.McuBreakStartedMillis)
        Assert.Equal(9500UL, hit.McuBreakPrevMillis)
        Assert.Equal({"42"}, hit.LastHitVariableArgs)
    End Sub

    <Fact>
    Public Sub A_Packet_For_A_Breakpoint_The_Build_Did_Not_Set_Is_Reported_And_Not_Taken_As_A_Hit()
        Dim debugTrace As String = Nothing
        Assert.Null(ListenerAfterPacket("2:0:10000|42", debugTrace).LastRuntimeBreakPointInBreak)
        Assert.Contains("Unable to locate breakpoint 2", debugTrace)
    End Sub

End Class
