Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Threading

''' <summary>
''' The toolbar combos (application, board, board option, port) and the serial monitor
''' (its command, or a pick in the other-ports combo), run as the user runs them: the host
''' example starts, loads the package and clicks, on Debian's IDE tree and a socat pty standing
''' in for a board's port. The licence stand-in always refuses, and the add-in's status check
''' hides these commands from an unlicensed user (Helper.QueryStatus: SketchBase.SupportBronze),
''' so the shell never opens them: that stop is what an unlicensed user gets.
''' </summary>
Public Class AddinBoardsSerialPortsTests
    Implements IDisposable

    Private ReadOnly _port As String = "/dev/ttyUSB" & New Random().Next(100, 999)
    Private ReadOnly _socat As Process

    ''' <summary>A socat pty pair; one end is linked where Mono looks for serial ports.</summary>
    Public Sub New()
        ' A user who has set the Arduino IDE folder at the add-in's first start.
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Visual Micro\Options\Locations")
            key.SetValue("Arduino Application", "/usr/share/arduino")
        End Using
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Visual Micro\Options\User Interface")
            key.SetValue("Has Run Once 3", "True")
        End Using
        _socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & _port & " pty,raw,echo=0") With {.UseShellExecute = False})
        For i = 1 To 50
            If File.Exists(_port) Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _socat.Kill()
        _socat.WaitForExit()
        File.Delete(_port)
    End Sub

    ''' <summary>Runs the host example with the given command line and returns what it prints.</summary>
    Private Shared Function RunHostExample(ParamArray args As String()) As String
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "VisualStudio", "HostExample", "bin", "Debug", "net48", "HostExample.exe"))
        Dim info As New ProcessStartInfo("mono", """" & exe & """ --exit-after 2 " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetDirectoryName(exe)}
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEndAsync()
            Assert.True(p.WaitForExit(120000), "the host example did not end")
            Return output.Result
        End Using
    End Function

    <Fact>
    Public Sub An_Unlicensed_User_Cannot_Open_The_Board_And_Port_Combos_Or_The_Serial_Monitor()
        Assert.Contains(_port, IO.Ports.SerialPort.GetPortNames())

        Dim output = RunHostExample("MicroAppsComboBox?", "ArduinoBoardsComboBox?", "ArduinoBoardOptionCombo1?",
                                    "ArduinoBoardsComboBox=Arduino UNO", "ArduinoSerialPortsComboBox?",
                                    "ArduinoSerialPortsComboBox=" & _port, "SerialMonitor", "ArduinoOtherSerialPortsComboBox=" & _port)

        ' The add-in started (its build pane is there), yet nothing of the toolbar or the monitor opened.
        Assert.Contains("Output panes: Micro Build", output)
        For Each commandName In {"MicroAppsComboBox", "ArduinoBoardsComboBox", "ArduinoBoardOptionCombo1", "ArduinoSerialPortsComboBox", "SerialMonitor", "ArduinoOtherSerialPortsComboBox"}
            Assert.Contains(commandName & ": not available", output)
        Next
        Assert.DoesNotContain(_port, output)
        Assert.DoesNotContain("(uno)", output)
    End Sub
End Class
