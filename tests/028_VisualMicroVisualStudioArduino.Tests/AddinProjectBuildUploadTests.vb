Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Xml.Linq
Imports Microsoft.Win32

' The add-in keeps one engine per process and its settings in the user registry: the test classes
' that start it or rewrite those settings must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Sketch projects, build, upload and burn bootloader, intellisense data and
''' the convert-to-Linux command, run as the user runs them: the host example starts, loads
''' the package and clicks the commands, with Debian's IDE tree set as the Arduino location. The
''' licence stand-in always refuses; for such a user the add-in's status check
''' (Helper.QueryStatus: SketchBase.SupportBronze) hides every command but new and open sketch.
''' </summary>
Public Class AddinProjectBuildUploadTests
    Implements IDisposable

    Private Const LocationsKey As String = "Software\Visual Micro\Options\Locations"
    Private Const UserInterfaceKey As String = "Software\Visual Micro\Options\User Interface"
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "vm-projects-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _sketchDir As String
    Private ReadOnly _sketchbook As String

    Public Sub New()
        _sketchDir = Path.Combine(_root, "Blink")
        Directory.CreateDirectory(_sketchDir)
        File.WriteAllText(Path.Combine(_sketchDir, "Blink.ino"), "void setup() {" & vbLf & "  pinMode(13, OUTPUT);" & vbLf & "}" & vbLf & "void loop() {}" & vbLf)
        _sketchbook = Path.Combine(_root, "sketchbook")
        Directory.CreateDirectory(_sketchbook)
        ' What the options page keeps once the user has set the Arduino IDE and sketchbook folders,
        ' and what the add-in keeps after its first start (which asks for that configuration).
        Using key = Registry.CurrentUser.CreateSubKey(LocationsKey)
            key.SetValue("Arduino Application", "/usr/share/arduino")
            key.SetValue("Arduino Sketchbook", _sketchbook)
        End Using
        Using key = Registry.CurrentUser.CreateSubKey(UserInterfaceKey)
            key.SetValue("Has Run Once 3", "True")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(LocationsKey, False)
        Using key = Registry.CurrentUser.CreateSubKey(UserInterfaceKey)
            key.DeleteValue("Has Run Once 3", False)
        End Using
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>Starts the host example with the given command line; its output is read as it comes.</summary>
    Private Shared Function StartHostExample(output As Text.StringBuilder, ParamArray args As String()) As Process
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "VisualStudio", "HostExample", "bin", "Debug", "net48", "HostExample.exe"))
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetDirectoryName(exe)}
        Dim p = Process.Start(info)
        AddHandler p.OutputDataReceived, Sub(s, e)
                                             SyncLock output
                                                 output.AppendLine(e.Data)
                                             End SyncLock
                                         End Sub
        p.BeginOutputReadLine()
        Return p
    End Function

    Private Shared Function RunHostExample(ParamArray args As String()) As String
        Dim output As New Text.StringBuilder()
        Using p = StartHostExample(output, args)
            Assert.True(p.WaitForExit(120000), "the host example did not end")
            p.WaitForExit()
        End Using
        Return output.ToString()
    End Function

    ''' <summary>
    ''' The user's answer to a dialog the add-in opens in the host example: the keys typed into the
    ''' window with that title (xdotool, on the X display the host example shows its windows on), then Enter.
    ''' </summary>
    Private Shared Sub Answer(windowTitle As String, text As String)
        Dim window = ""
        For i = 1 To 120
            window = Xdotool("search", "--onlyvisible", "--name", windowTitle).Trim()
            If window <> "" Then Exit For
            Thread.Sleep(500)
        Next
        Assert.True(window <> "", "no window " & windowTitle)
        window = window.Split({ControlChars.Lf})(0)
        Xdotool("windowfocus", "--sync", window)
        Xdotool("type", "--delay", "20", text)
        Xdotool("key", "Return")
    End Sub

    Private Shared Function Xdotool(ParamArray args As String()) As String
        Using p = Process.Start(New ProcessStartInfo("xdotool", String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>Runs the host example with one command and answers the dialog it opens.</summary>
    Private Shared Function RunHostExampleAnswering(command As String, windowTitle As String, reply As String) As String
        Dim output As New Text.StringBuilder()
        Using p = StartHostExample(output, "--exit-after", "15", command)
            Answer(windowTitle, reply)
            Assert.True(p.WaitForExit(120000), "the host example did not end")
            p.WaitForExit()
        End Using
        Return output.ToString()
    End Function

    ''' <summary>The project's compiler settings for intellisense, as the VCProjectEngine calls left them in the .vcxproj.</summary>
    Private Shared Function IntellisenseSetting(project As String, name As String) As String
        Return XDocument.Load(project).Descendants().First(Function(e) e.Name.LocalName = "ClCompile" AndAlso e.Parent.Name.LocalName = "ItemDefinitionGroup").Elements().First(Function(e) e.Name.LocalName = name).Value
    End Function

    ''' <summary>The project's intellisense include folders, each as the full path $(ProjectDir) resolves to; every one must be on disk.</summary>
    Private Shared Function IncludeFolders(project As String) As String()
        Dim folders = IntellisenseSetting(project, "AdditionalIncludeDirectories").Split(";"c).Select(Function(d) Path.GetFullPath(d.Replace("$(ProjectDir)", Path.GetDirectoryName(project) & "/"))).ToArray()
        Assert.All(folders, Sub(d) Assert.True(Directory.Exists(d), d))
        Return folders
    End Function

    <Fact>
    Public Sub A_New_Sketch_Project_Is_Made_On_Disk_And_In_The_Solution_With_Its_Intellisense_Data()
        Dim output = RunHostExampleAnswering("SolutionNewArduinoSketch", "Create a new arduino sketch project?", "Blinky")

        ' The sketch folder under the sketchbook, with the sketch and its project.
        Dim folder = Path.Combine(_sketchbook, "Blinky", "Blinky")
        Dim project = Path.Combine(folder, "Blinky.vcxproj")
        Assert.Contains("void setup()", File.ReadAllText(Path.Combine(folder, "Blinky.ino")))
        Assert.Contains("<ClCompile Include=""Blinky.ino"" />", File.ReadAllText(project))
        Assert.Contains("Solution: " & Path.Combine(folder, "Blinky.sln") & " " & project, output)
        ' The board's core and variant folders, the sketch folder, the toolchain's include folders gcc reports and the defines, written
        ' through the project engine's compiler tool.
        Dim includes = IncludeFolders(project)
        Assert.Contains("/usr/share/arduino/hardware/arduino/avr/cores/arduino", includes)
        Assert.Contains(includes, Function(d) Path.GetDirectoryName(d) = "/usr/share/arduino/hardware/arduino/avr/variants")
        Assert.Contains(folder, includes)
        Assert.Contains("/usr/lib/avr/include", includes)
        Assert.Contains("ARDUINO=10819", IntellisenseSetting(project, "PreprocessorDefinitions"))
        Assert.Contains("F_CPU=16000000L", IntellisenseSetting(project, "PreprocessorDefinitions"))
        Assert.EndsWith(";$(ProjectDir)__vm/.Blinky.vsarduino.h", IntellisenseSetting(project, "ForcedIncludeFiles"))
        Assert.True(File.Exists(Path.Combine(folder, "__vm", ".Blinky.vsarduino.h")))
    End Sub

    <Fact>
    Public Sub An_Existing_Sketch_Picked_In_The_Open_Dialog_Gets_Its_Project_In_The_Solution()
        Dim sketch = Path.Combine(_sketchDir, "Blink.ino")
        File.WriteAllText(sketch, "#include <EEPROM.h>" & vbLf & File.ReadAllText(sketch))
        Dim output = RunHostExampleAnswering("SolutionOpenArduinoSketch", "Open Arduino Sketch", sketch)

        Dim project = Path.Combine(_sketchDir, "Blink.vcxproj")
        Assert.Contains("<ClCompile Include=""Blink.ino"" />", File.ReadAllText(project))
        Assert.Contains("Solution: " & Path.Combine(_sketchDir, "Blink.sln") & " " & project, output)
        ' The folder of the library the sketch includes and the toolchain's are among the include folders.
        Dim includes = IncludeFolders(project)
        Assert.Contains("/usr/share/arduino/hardware/arduino/avr/libraries/EEPROM/src", includes)
        Assert.Contains("/usr/lib/avr/include", includes)
        ' The sketch itself is left as it was.
        Assert.StartsWith("#include <EEPROM.h>" & vbLf & "void setup() {", File.ReadAllText(sketch))
    End Sub

    <Fact>
    Public Sub An_Existing_Sketch_In_Its_Projects_Src_Folder_Gets_Its_Project_In_The_Project_Folder()
        Dim sketch = Path.Combine(_sketchDir, "src", "Blink.ino")
        Directory.CreateDirectory(Path.GetDirectoryName(sketch))
        File.Move(Path.Combine(_sketchDir, "Blink.ino"), sketch)
        Dim output = RunHostExampleAnswering("SolutionOpenArduinoSketch", "Open Arduino Sketch", sketch)

        Dim project = Path.Combine(_sketchDir, "Blink.vcxproj")
        Assert.Contains("Solution: " & Path.Combine(_sketchDir, "Blink.sln") & " " & project, output)
    End Sub

    <Fact>
    Public Sub An_Existing_Sketch_With_Its_Project_Opens_In_A_New_Solution_Saved_Beside_It()
        Dim project = Path.Combine(_sketchDir, "Blink.vcxproj")
        Dim projectText = "<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003""><ItemGroup><ClCompile Include=""Blink.ino"" /></ItemGroup></Project>"
        File.WriteAllText(project, projectText)

        Dim output = RunHostExampleAnswering("SolutionOpenArduinoSketch", "Open Arduino Sketch", Path.Combine(_sketchDir, "Blink.ino"))

        Assert.Contains("Solution: " & Path.Combine(_sketchDir, "Blink.sln") & " " & project, output)
        Assert.StartsWith("Microsoft Visual Studio Solution File", File.ReadAllText(Path.Combine(_sketchDir, "Blink.sln")).Trim())
        Assert.Equal(projectText, File.ReadAllText(project))
        Assert.DoesNotContain("failed to open", output)
    End Sub

    <Fact>
    Public Sub An_Existing_Sketch_Whose_Solution_Lists_Its_Project_Opens_In_That_Solution_Left_As_It_Was()
        Dim project = Path.Combine(_sketchDir, "Blink.vcxproj")
        File.WriteAllText(project, "<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003""><ItemGroup><ClCompile Include=""Blink.ino"" /></ItemGroup></Project>")
        Directory.CreateDirectory(Path.Combine(_sketchDir, "Tools"))
        File.WriteAllText(Path.Combine(_sketchDir, "Tools", "Tools.vcxproj"), "<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"" />")
        ' The user's solution beside the sketch: its project and one more of theirs.
        Dim solution = Path.Combine(_sketchDir, "Blink.sln")
        Dim solutionText = "Microsoft Visual Studio Solution File, Format Version 12.00" & vbLf &
            "Project(""{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"") = ""Blink"", """ & project & """, ""{5E0B7B3A-1F0C-4C36-9A43-0D6C1E1A2B01}""" & vbLf & "EndProject" & vbLf &
            "Project(""{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"") = ""Tools"", ""Tools\Tools.vcxproj"", ""{5E0B7B3A-1F0C-4C36-9A43-0D6C1E1A2B02}""" & vbLf & "EndProject" & vbLf
        File.WriteAllText(solution, solutionText)

        Dim output As New Text.StringBuilder()
        Using p = StartHostExample(output, "--exit-after", "15", "SolutionOpenArduinoSketch")
            Answer("Open Arduino Sketch", Path.Combine(_sketchDir, "Blink.ino"))
            ' The add-in says the sketch's project is in the solution already.
            Answer("VisualMicroVisualStudioArduino", "")
            Assert.True(p.WaitForExit(120000), "the host example did not end")
            p.WaitForExit()
        End Using

        Assert.Contains("Solution: " & solution & " " & project & " " & Path.Combine(_sketchDir, "Tools", "Tools.vcxproj"), output.ToString())
        Assert.Equal(solutionText, File.ReadAllText(solution))
    End Sub

    <Fact>
    Public Sub An_Unlicensed_User_Cannot_Add_A_File_Build_Upload_Burn_Or_Convert()
        ' A solution and project of the older kind, which the convert command would rewrite.
        File.WriteAllText(Path.Combine(_sketchDir, "Blink.sln"), "Microsoft Visual Studio Solution File, Format Version 12.00" & vbLf)
        File.WriteAllText(Path.Combine(_sketchDir, "Blink.vcxproj"), "<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003""><PropertyGroup Label=""Globals""><Keyword>Win32Proj</Keyword></PropertyGroup></Project>")
        Dim before = Directory.GetFiles(_sketchDir, "*", SearchOption.AllDirectories).ToDictionary(Function(f) f, Function(f) File.ReadAllText(f))

        Dim output = RunHostExample("--sketch", _sketchDir, "StandardAddItemArduinoCode", "SketchCompile", "SketchCompileUpload",
                                    "SketchUploadLastBuild", "ToolsBurnBootloader", "ToolsConvertSolutionToLinuxIntellisense")

        ' The add-in started (its build pane is there), yet none of the commands ran.
        Assert.Contains("Output panes: Micro Build", output)
        For Each commandName In {"StandardAddItemArduinoCode", "SketchCompile", "SketchCompileUpload", "SketchUploadLastBuild", "ToolsBurnBootloader", "ToolsConvertSolutionToLinuxIntellisense"}
            Assert.Contains(commandName & ": not available", output)
        Next
        Assert.DoesNotContain("avr-g++", output)
        Assert.DoesNotContain("avrdude", output)
        ' No code file was added, no build output written, the solution not converted.
        Dim after = Directory.GetFiles(_sketchDir, "*", SearchOption.AllDirectories)
        Assert.Equal(before.Keys.OrderBy(Function(f) f), after.OrderBy(Function(f) f))
        Assert.All(after, Sub(f) Assert.Equal(before(f), File.ReadAllText(f)))
    End Sub

End Class
