' Dispatches the add-in's IDE menu and toolbar commands. ExecCmd turns the incoming command name
' into a short tag, and one Select Case routes that tag to an action. Most branches flip a Boolean
' in AppSettings or a per-project string property and report the new state through builderMessage.
' Other branches create sketch folders and code files, publish a library into the sketchbook, open
' help pages in the shell's browser, or start builds, uploads and debug sessions through other
' members of the partial AddInApp class. Tags with no exact Case go through prefix checks that
' send library, board, serial-port and programmer picks to their own handlers. Any exception that
' escapes a branch is caught at the bottom and written to the build output, and it is not
' rethrown.
#Region " Imports "

Imports System.IO

Imports EnvDTE

Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Utils
Imports v = Visual.Micro.vTaskDialog.Forms

#End Region

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

#Region " _DTE Command Handlers "

    ''' <summary>
    ''' Entry point for every add-in command. The Select Case matches the tag from
    ''' AddInShared.TagOfCmdName, not the raw commandName. The result is 0 on every path: the only
    ''' explicit Return gives 0, and each Exit Function or fall-through leaves the Integer at its
    ''' default of 0. Callers therefore learn nothing from the value, and failures show up only as
    ''' dialogs or builder messages.
    ''' </summary>
    Public Function ExecCmd(ByVal commandName As String) As Integer
        Dim tag As String = ""
        ' Every Case below, and the prefix checks in Case Else, compare against this tag. A
        ' command whose name maps to a tag with no Case and no known prefix does nothing.
        tag = AddInShared.TagOfCmdName(commandName)

        Try
            'this is a huge case statement here, however the compiler will break this up into smaller if statements
            Select Case tag
                ' All help and home tags share one handler. The handler builds a single address
                ' from a common root plus an optional page chosen by the tag's ending.
                Case "VisualMicroHelpDebugWalkthrough", _
                    "ToolsVisualMicroHelp", _
                    "ToolsVisualMicroHome", _
                    "VisualMicroHelp", _
                    "VisualMicroHelpForum", _
                    "VisualMicroHome", _
                    "VisualMicroBuyRenewOrDonate", _
                    "VisualMicroHelpAutoUpdate", _
                    "VisualMicroReleaseNotes", _
                    "HelpAddItemImportLocalSources"

                    ' The address starts at the site root. Tags that match none of the suffix
                    ' tests below, such as "VisualMicroHome" or "ToolsVisualMicroHome", open this
                    ' root unchanged.
                    Dim url = "https://www.sketch-tools.example/"
                    ' EndsWith lets "VisualMicroHelp" and "ToolsVisualMicroHelp" share one page.
                    ' "VisualMicroHelpForum" does not end with "VisualMicroHelp", so it only gets
                    ' the forum suffix. The colon runs both appends under the same If, so the user
                    ' guide page and its query arrive together.
                    If tag.EndsWith("VisualMicroHelp") Then url += "page/User-Guide.aspx?doc=index" : url += "&ide=vs"
                    If tag.EndsWith("BuyRenewOrDonate") Then url += "page/shop.aspx?sr=ide"
                    If tag.EndsWith("ReleaseNotes") Then url += "page/Product-Version-History-Fixes-And-Additions.aspx"
                    If tag.EndsWith("HelpForum") Then url += "forums/"
                    If tag.EndsWith("AutoUpdate") Then url += "page/How-To-Configure-Auto-Update.aspx"
                    If tag.EndsWith("HelpDebugWalkthrough") Then url += "page/User-Guide.aspx?doc=Debugging-Walkthrough-Start.html"
                    If tag.EndsWith("HelpAddItemImportLocalSources") Then url += "page/Local-Project-Arduino-API-Source.aspx"
                    ' UseShellExecute must be True for a web address passed as FileName. With it,
                    ' the OS opens the address in the default browser instead of treating it as an
                    ' executable path.
                    dim processStartInfo as System.Diagnostics.Process = New System.Diagnostics.Process()
                    dim startInfo as ProcessStartInfo = processStartInfo.StartInfo
                    startInfo.UseShellExecute = True
                    startInfo.FileName = url
                    processStartInfo.Start
                Case "SolutionOpenArduinoSketch", _
                    "SolutionOpenArduinoSketch8bit", _
                    "FileAddExistingArduinoSketch", _
                    "SolutionOpenArduinoSketch2"
                    ' The check is wrapped so that an exception from reading CurrentMCUApplication
                    ' is swallowed. In that case the code does not stop and goes on to the file
                    ' picker. Only a Nothing application shows the message and leaves the Select.
                    Try
                        If CurrentMCUApplication Is Nothing Then
                            v.VDialog.Show("This feature requires an ide application to be selected", VMICRO_AppShortTitle)
                            Exit Select
                        End If
                    Catch ex As Exception
                        'ignore problems; in case VS is playing up
                    End Try


                    ' The picker gets the current application and the package. A Nothing result,
                    ' such as when the user cancels, ends the command without opening anything.
                    Dim file = SketchUtils.OpenSketchFilePicker(CurrentMCUApplication, Helper.VSPackage)
                    If file Is Nothing Then Exit Select

                    ' The chosen file's full path goes to OpenOrCreateSketch. That call either
                    ' opens it as a project or creates one around it.
                    OpenOrCreateSketch(file.FullName)

                Case "SolutionAddExistingArduinoSketch"

                Case "SolutionNewArduinoSketch", _
                    "SolutionNewArduinoSketch2", _
                    "FileAddNewArduinoSketch", _
                    "StandardNewArduinoSketch"

                    ' Unlike the open-sketch case above, a missing application here also opens the
                    ' platform explorer. This lets the user install board packages before trying
                    ' again.
                    If CurrentMCUApplication Is Nothing Then
                        v.VDialog.Show("Please install Arduino compatible board packages (or an Arduino IDE location) using the Micro Explorer", VMICRO_AppShortTitle)
                        ShowPlatformExplorerWindow()
                        Exit Function
                    End If


                    ' An empty sketchbook path stops the command. The new sketch folder is built
                    ' beneath this path, so without it the folder would resolve relative to the
                    ' current directory.
                    If CurrentMCUApplication.getSketchbookPath = "" Then
                        v.VDialog.Show("Please configure the location of the Arduino sketchbook folder by running the arduino.exe once", VMICRO_AppShortTitle)
                        Exit Function
                    End If

                    ' The InputBox answer passes through CleanNameForFileName before use. Cancel
                    ' yields an empty string, which the next line treats as "do nothing".
                    Dim name As String = CleanNameForFileName(InputBox("Enter a name for the new Arduino project", "Create a new arduino sketch project?"))
                    If name Is Nothing Or name = "" Then Exit Function
                    UIYield()

                    'http://arduino.cc/en/Tutorial/Sketch
                    Dim pdeSketchFolder As New IO.DirectoryInfo(CurrentMCUApplication.getSketchbookPath & "\" & name)
                    ' If the folder already exists, nothing new is created. The user may only open
                    ' an existing sketch inside it, and the function exits whether or not one is
                    ' found.
                    If pdeSketchFolder.Exists = True Then

                        Dim result As MsgBoxResult = MsgBox("A folder with this name already exists. Would you like to open the sketch if it exists?", MsgBoxStyle.OkCancel)
                        If result = MsgBoxResult.Ok Then
                            ' The sketch file is looked up by the folder's own name: first .pde,
                            ' then .ino. For folder "Blink", the code tries Blink.pde and then
                            ' Blink.ino. If neither exists, nothing is opened.
                            Dim inoSketchFile As New IO.FileInfo(pdeSketchFolder.FullName & "\" & pdeSketchFolder.Name & ".pde")
                            If Not inoSketchFile.Exists Then inoSketchFile = New IO.FileInfo(pdeSketchFolder.FullName & "\" & pdeSketchFolder.Name & ".ino")
                            If inoSketchFile.Exists Then OpenOrCreateSketch(inoSketchFile.FullName)
                        End If
                        ' This exits even after opening a sketch. The creation code below runs
                        ' only for a folder that did not exist.
                        Exit Function
                    End If

                    Try
                        ' The folder is created before the file path is built. StreamWriter below
                        ' needs the directory to exist.
                        pdeSketchFolder.Create()
                        ' The main file uses the folder name plus
                        ' SketchBase.DefaultSketchCodeExtension. This keeps the folder-name and
                        ' file-name pairing that the lookup above relies on.
                        Dim inoSketchFile As New IO.FileInfo(pdeSketchFolder.FullName & "\" & name & SketchBase.DefaultSketchCodeExtension)

                        'check for .pde also
                        If Not inoSketchFile.Exists Then
                            ' A same-named .pde file is preferred when one is already present, so
                            ' an existing sketch is not shadowed by a new file with the default
                            ' extension.
                            Dim inoFile As New IO.FileInfo(pdeSketchFolder.FullName & "\" & name & ".pde")
                            If inoFile.Exists Then inoSketchFile = inoFile
                        End If


                        'create the file
                        If Not inoSketchFile.Exists Then
                            ' Opening the StreamWriter creates the file. Everything written below
                            ' becomes the initial sketch content.
                            Dim sw As New StreamWriter(inoSketchFile.FullName)
                            ' In tutorial mode, a two-line banner goes first so learners can see
                            ' which mode produced the template.
                            If AppSettings.MicroTutorialMode Then
                                sw.Write("// Visual Micro is in vMicro>General>Tutorial Mode" & vbCrLf)
                                sw.Write("// " & vbCrLf)
                            End If
                            Try
                                ' The header records the file name, the current local time and the
                                ' Windows account name. Its own Try means a failure here leaves
                                ' the file without a header and the template is still written.
                                sw.Write(String.Format("/*" & vbCrLf & "    Name:       {0}" & vbCrLf & "    Created:" & vbTab & "{1}" & vbCrLf & "    Author:     {2}" & vbCrLf & "*/" & vbCrLf & vbCrLf, inoSketchFile.Name, Date.Now.ToString, System.Security.Principal.WindowsIdentity.GetCurrent().Name))
                            Catch ex As Exception
                                'ignore: possibly security restrictions in deep corp LDAP environments
                            End Try


                            ' Tutorial mode writes setup() and loop() with guidance comments
                            ' between sections. Otherwise the Else branch writes the same two
                            ' empty functions with no guidance.
                            If AppSettings.MicroTutorialMode Then
                                sw.Write("// Define User Types below here or use a .h file" & vbCrLf)
                                sw.WriteLine("//")
                                sw.Write(vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("// Define Function Prototypes that use User Types below here or use a .h file" & vbCrLf)
                                sw.WriteLine("//")
                                sw.Write(vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("// Define Functions below here or use other .ino or cpp files" & vbCrLf)
                                sw.WriteLine("//")
                                sw.Write(vbCrLf)
                                sw.Write("// The setup() function runs once each time the micro-controller starts" & vbCrLf)
                                sw.Write("void setup()" & vbCrLf)
                                sw.Write("{" & vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("}" & vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("// Add the main program code into the continuous loop() function" & vbCrLf)
                                sw.Write("void loop()" & vbCrLf)
                                sw.Write("{" & vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("}" & vbCrLf)
                            Else
                                ' The plain template is a blank line followed by empty setup() and
                                ' loop() bodies separated by blank lines.
                                sw.Write(vbCrLf)
                                sw.Write("void setup()" & vbCrLf)
                                sw.Write("{" & vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("}" & vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("void loop()" & vbCrLf)
                                sw.Write("{" & vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write(vbCrLf)
                                sw.Write("}" & vbCrLf)
                            End If

                            ' The writer is flushed and closed before the project is created. This
                            ' ensures the file is complete on disk and no longer held open when
                            ' CreateNewSketchProject adds it.
                            sw.Flush()
                            sw.Close()
                            ' The project is created only when the sketch file was written in this
                            ' call. A False result ends the command, and the function returns 0 as
                            ' on every other path.
                            If CreateNewSketchProject(name, inoSketchFile) = False Then Exit Function
                        End If

                    Catch ex As Exception
                        ' Any failure while creating the folder, writing the file or creating the
                        ' project lands here. The user sees the exception message, and no cleanup
                        ' of a partly created folder takes place.
                        v.VDialog.Show("Unable to create new sketch" & vbCrLf & vbCrLf & ex.Message)
                        Exit Function
                    End Try

                ' Adds another sketch-code file to the current project using the default sketch
                ' extension. It is unlike the .cpp, .c and .s cases, which pass their own
                ' extensions.
                Case "ProjectNewPDE", _
                    "StandardAddItemArduinoCode", _
                    "ProjectMenuAddItemArduinoCode"
                    'we dont check for selected board as this takes a valid project after it is created
                    Dim name As String = InputBox("Enter a name for the new Arduino .ino file", "Create a new Arduino .ino file")
                    ' An empty answer, including Cancel, stops here. A name containing a dot is
                    ' then cut at its first dot, so "blink.pde" becomes "blink" and "a.b.c"
                    ' becomes "a". The extension always comes from the call below.
                    If name = "" Then Exit Function

                    'Beta 15 introduces the abilty to try to use the VS 2010 extension point for adding .ino files listed against the type of .ino system file
                    'when the user accidently puts a .pde extension this causes vs problems. There may be other issues also?
                    If name.IndexOf(".") > -1 Then name = name.Substring(0, name.IndexOf("."))

                    UIYield()
                    ' False is the same third argument the plain .cpp, .s and .c cases pass. Only
                    ' the C++ class tags pass True.
                    CreateNewProjectCodeFiles(name, SketchBase.DefaultSketchCodeExtension, False)


                Case "ToolsCreateCustomMIDebuggerJson"
                    ' Creates a board.txt holding a commented example of GDB and on-chip-debugger
                    ' properties. Every setting line starts with "#", so the file changes no build
                    ' behaviour until the user removes the marks and fills in a real board
                    ' configuration.
                    CreateNewProjectBoardTXT("" & vbCrLf & _
                                            vbCrLf & "## GDB:     Example..." & vbCrLf & _
                                            "##          Arduino compatible GDB build variables can be used in conjunction with an optional debugger_launch.json" & vbCrLf & _
                                            "##" & vbTab & vbTab & "    vNicro supports these settings as variables using the same as the microsoft mi json spec. " & vbCrLf & _
                                            "##" & vbTab & vbTab & vbTab & vbTab & "for example:- $(debugServerPath) is the full ocd exe file name and path" & vbCrLf & _
                                            "##" & vbTab & vbTab & vbTab & "Remove the # to activate these settings. This one variation of gdb + opencd as an example" & vbCrLf & _
                                            "##" & vbTab & vbTab & vbTab & "Actual settings might differ for the various hardware." & vbCrLf & _
                                            "##          Use 'vMicro>Compiler>Show Build Properties' to see existing build properties to assist" & vbCrLf & _
                                            "##" & vbCrLf & _
                                            "" & vbCrLf & _
                                            "#debug.tool=gdb" & vbCrLf & _
                                            "#tools.gdb.pre_init.tool=openocd" & vbCrLf & _
                                            "#tools.gdb.cmd=arm-none-eabi-gdb.exe" & vbCrLf & _
                                            "#tools.gdb.path={runtime.tools.arm-none-eabi-gcc.path}/bin" & vbCrLf & _
                                            "#tools.gdb.pattern=""{path}/{cmd}"" -interpreter=mi -d ""{build.project_path}""" & vbCrLf & _
                                            "#tools.gdb.openocd.cmd=bin-64/openocd.exe" & vbCrLf & _
                                            "#tools.gdb.openocd.path={runtime.vm.ide.tools.openocd.path}" & vbCrLf & _
                                            "#tools.gdb.openocd.params.verbose=-d2" & vbCrLf & _
                                            "#tools.gdb.openocd.args={params.verbose} -s""{path}/scripts/"" -f ""board/your_OCD_BOARD.cfg""")
                    ' The custom debugger JSON is created after the board.txt template, so both
                    ' files are added to the project by one command.
                    CreateLocalCustomMIDebugger()

                ' An empty string creates a board.txt with no template content.
                Case "StandardAddItemArduinoBoardTXT"
                    CreateNewProjectBoardTXT("")

                Case "StandardAddItemArduinoLibrary"

                    ' A library is created from one name with both .cpp and .h extensions. The
                    ' semicolon separates the extensions in the list the helper receives.
                    Dim name As String = InputBox("Enter a name for the new Arduino library", "")
                    If name = "" Then Exit Function

                    UIYield()
                    'no selected board required as our library Create Native command will have already selected a board/launched the selector if necessary
                    CreateNewProjectLibrary(name, ".cpp;.h", False)

                Case "ProjectNewCppandH", _
                    "StandardAddItemArduinoCppCode", _
                    "ProjectMenuAddItemArduinoCppCode", _
                    "StandardAddItemArduinoCppClass", _
                    "ProjectAddItemArduinoCppClass"
                    'we dont ensure we have a selected board as we will create a new sketch project
                    Dim name As String = InputBox("Enter a name for the new Arduino .cpp file", "Create new Arduino .cpp file and header")
                    If name = "" Then Exit Function

                    UIYield()

                    ' The flag becomes True only for the two "class" tags. The plain .cpp tags
                    ' create the same pair of files with the flag left False.
                    Dim b As Boolean = False
                    If tag = "StandardAddItemArduinoCppClass" Or tag = "ProjectAddItemArduinoCppClass" Then
                        b = True
                    End If
                    ' ".cpp;.h" asks for a source and header pair sharing the given name.
                    CreateNewProjectCodeFiles(name, ".cpp;.h", b)


                Case "StandardAddItemArduinoSCode"

                    ' Assembler files get a single ".s" extension, so no header is created.
                    Dim name As String = InputBox("Enter a name for the new .s file", "Create new Arduino assembler .s file")
                    If name = "" Then Exit Function

                    UIYield()

                    CreateNewProjectCodeFiles(name, ".s", False)

                Case "ProjectNewCandH", _
                    "StandardAddItemArduinoCCode", _
                    "ProjectMenuAddItemArduinoCCode"
                    'we dont ensure we have a selected board as we will create a new sketch project
                    Dim name As String = InputBox("Enter a name for the new .c file", "Create new Arduino .c file and header")
                    If name = "" Then Exit Function

                    UIYield()
                    ' As with C++, ".c;.h" produces a C source file and a matching header with the
                    ' same base name.
                    CreateNewProjectCodeFiles(name, ".c;.h", False)

                ' The setting and the message read in opposite senses. Turning
                ' MicroDebugDefaultBreakPause off reports "Trace only mode is On", because without
                ' break-pause the debugger only traces. Both messages note that the change needs a
                ' new debug build and upload.
                Case "ToolsDefaultDebugBreakPause"
                    If AppSettings.MicroDebugDefaultBreakPause Then
                        AppSettings.MicroDebugDefaultBreakPause = False
                        builderMessage("Trace only mode is On. The debugger will never break, regardless of breakpoint settings. This setting will take effect after the next debug compile and upload")
                    Else
                        AppSettings.MicroDebugDefaultBreakPause = True
                        builderMessage("Trace only mode is Off. The debugger will break if required by a breakpoint(s).This setting will take effect after the Next debug compile And upload")
                    End If

                Case "ToolsAllowLibraryDebugging"
                    ' A blank builder line separates this command's output from earlier messages.
                    builderMessage(" ")
                    If AppSettings.MicroDebugDefaultAllowLibraryDebugging Then
                        AppSettings.MicroDebugDefaultAllowLibraryDebugging = False
                        builderMessage("Library Debugging Off. Library code will be compiled from source.")
                    Else
                        AppSettings.MicroDebugDefaultAllowLibraryDebugging = True
                        builderMessage("Library Debugging On. Library code will be compiled from a copy located in the temp build folder.")
                    End If

                    ' After the toggle, the last build's temp data is cleaned for the active
                    ' sketch project. This makes the next build pick up the changed library source
                    ' location. Errors are ignored because the project may not be fully loaded.
                    Dim p As Project = ActiveProject
                    If p Is Nothing Then Exit Select
                    Try
                        If IsSketchProject(p) Then ProjectCleanLastBuildTemp(p, False)
                    Catch ex As Exception
                        ' not critical; may throw errors is cmd is run before project is fully initialised
                    End Try

                Case "ToolsDebugVisualDigitalPins"
                    Dim p As Project = ActiveProject
                    If p Is Nothing Then Exit Select
                    ' Each visualisation property is on only when it equals "1". Any other value,
                    ' including empty, counts as off, so the first toggle always stores "1".
                    ' Turning a visualisation off stores "" rather than "0".
                    If GetProjectStringProperty("debug.view.DigitalPins", p) = "1" Then
                        SetProjectStringProperty("debug.view.DigitalPins", p, "")
                    Else
                        SetProjectStringProperty("debug.view.DigitalPins", p, "1")
                    End If

                Case "ToolsDebugVisualAnalogPins"
                    Dim p As Project = ActiveProject
                    If p Is Nothing Then Exit Select
                    If GetProjectStringProperty("debug.view.AnalogPins", p) = "1" Then
                        SetProjectStringProperty("debug.view.AnalogPins", p, "")
                    Else
                        SetProjectStringProperty("debug.view.AnalogPins", p, "1")
                    End If

                Case "ToolsDebugVisualFreeMemory"
                    Dim p As Project = ActiveProject
                    If p Is Nothing Then Exit Select
                    If GetProjectStringProperty("debug.view.FreeMemory", p) = "1" Then
                        SetProjectStringProperty("debug.view.FreeMemory", p, "")
                    Else
                        SetProjectStringProperty("debug.view.FreeMemory", p, "1")
                    End If

                ' These Boolean settings flip silently with no builder message. The new value
                ' takes effect wherever the setting is read later.
                Case "ToolsDefaultDebugInBreakLiveView"
                    If AppSettings.MicroDebugDefaultInBreakLiveView Then
                        AppSettings.MicroDebugDefaultInBreakLiveView = False
                    Else
                        AppSettings.MicroDebugDefaultInBreakLiveView = True
                    End If

                Case "ToolsDefaultDebugPerfStats"
                    If AppSettings.MicroDebugDefaultPerfStats Then
                        AppSettings.MicroDebugDefaultPerfStats = False
                    Else
                        AppSettings.MicroDebugDefaultPerfStats = True
                    End If

                Case "ToolsDefaultDebugDelayOrDTR"
                    If AppSettings.MicroDebugDefaultDebugDelayOrDTR Then
                        AppSettings.MicroDebugDefaultDebugDelayOrDTR = False
                    Else
                        AppSettings.MicroDebugDefaultDebugDelayOrDTR = True
                    End If

                ' Turning full speed off points the user back to the project's own throttle
                ' settings. Turning it on explains the cost of unthrottled tracing in a dialog and
                ' then in the output.
                Case "ToolsDefaultDebugFullSpeedNoThrottle"
                    If AppSettings.MicroDebugDefaultFullSpeedNoThrottle Then
                        AppSettings.MicroDebugDefaultFullSpeedNoThrottle = False
                        builderMessage("The debugger will use the advanced message trottling settings Of the active project.")
                        builderMessage(" tip: To debug time critical applications this option must be enabled or the project property called 'Throttle Enabled' must be False.")
                    Else
                        AppSettings.MicroDebugDefaultFullSpeedNoThrottle = True
                        ' The MsgBox buttons argument is left empty, so it defaults to a single OK
                        ' button. The last argument is the dialog title.
                        MsgBox("High volumes of trace messages (and/or use of visualizations) might cause the debug display to fall behind real-time and pc cpu usage will be impacted." & vbCrLf & vbCrLf & _
                            "Tips:" & vbCrLf & vbCrLf & _
                        "Use conditional or timed trace points to limit the rate of debug messages." & vbCrLf & vbCrLf & _
                        "With some micro-controllers, auto-reset during upload might fail when the Serial port is heavily used (flooded) with messages." & vbCrLf & vbCrLf & _
                        "Flooding the pc with debug messages can overload the pc (become sluggish). In this case, stop the debugger by ensuring the Serial (terminal) tool window is closed (or disconected). Then change the tacepoint settings and upload again." & vbCrLf & vbCrLf & _
                        "Full speed debug is required for time critical applications or debug in ISR code." & vbCrLf & vbCrLf & _
                        "Enabling this property overrides the 'Throttle Enabled' advanced project property.", , "Full speed debugging is now enabled.")
                        builderMessage("Full speed debug has been enabled. To prevent the debugger display from falling behind real-time, try to avoid trace messages in fast loops for long periods of time")
                    End If

                ' Three independent warning switches exist: sketch code, library sources and core
                ' sources. Each one reports its new state right after flipping.
                Case "ToolsCompilerWarnings"
                    If AppSettings.CompilerVerboseWarnings Then
                        AppSettings.CompilerVerboseWarnings = False
                        builderMessage("Compiler warnings are Off")
                    Else
                        AppSettings.CompilerVerboseWarnings = True
                        builderMessage("Compiler warnings are On")
                    End If

                Case "ToolsCompilerWarningsLibrary"
                    If AppSettings.CompilerVerboseWarningsLibrary Then
                        AppSettings.CompilerVerboseWarningsLibrary = False
                        builderMessage("Compiler warnings for library sources are Off")
                    Else
                        AppSettings.CompilerVerboseWarningsLibrary = True
                        builderMessage("Compiler warnings for library sources are On")
                    End If

                Case "ToolsCompilerWarningsCore"
                    If AppSettings.CompilerVerboseWarningsCore Then
                        AppSettings.CompilerVerboseWarningsCore = False
                        builderMessage("Compiler warnings for core hardware sources are Off")
                    Else
                        AppSettings.CompilerVerboseWarningsCore = True
                        builderMessage("Compiler warnings for core hardware sources are On")
                    End If


                ' Publishing copies a library from the solution into the sketchbook libraries
                ' folder. It first takes a timestamped backup of any library with the same folder
                ' name that is already there.
                Case "PublishLibraryToSketchBook"
                    Try

                        Dim srcFolder As String = ""
                        ' The selected item is late-bound as Object. UIHierarchyItems and .Object
                        ' on the lines below are resolved at run time, and any failure falls to
                        ' this case's Catch.
                        Dim selectedItem As Object = GetSelectedSolutionExplorerItem()

                        Dim items As EnvDTE.UIHierarchyItems = selectedItem.UIHierarchyItems
                        ' A node with children is treated as a folder whose library.properties
                        ' child fixes the source folder. A childless node is treated as a single
                        ' file.
                        If items.Count > 0 Then
                            ' When a folder node has no library.properties child, srcFolder stays
                            ' empty and the "Unsupported Arduino Library path" message is shown
                            ' below.
                            If items.Item("library.properties") IsNot Nothing Then
                                Dim item As ProjectItem = items.Item("library.properties").Object
                                srcFolder = IO.Path.GetDirectoryName(item.FileNames(0))
                            End If
                        Else
                            ' Item is file
                            Dim item As ProjectItem = selectedItem.Object
                            ' A file's directory is used as the library root unless the directory
                            ' is named "src". For example, a file at ...\Foo\src\Foo.cpp gives
                            ' ...\Foo\src, which steps up to ...\Foo.
                            srcFolder = IO.Path.GetDirectoryName(item.FileNames(0))
                            If IO.Path.GetFileNameWithoutExtension(srcFolder) = "src" Then
                                Dim src As DirectoryInfo = New DirectoryInfo(srcFolder)
                                srcFolder = src.Parent.FullName
                            End If
                            Dim fldr As DirectoryInfo = New DirectoryInfo(srcFolder)
                            ' The resolved folder must contain library.properties. Without it the
                            ' command reports that this is not a library and copies nothing.
                            Dim fi() As FileInfo = fldr.GetFiles("library.properties")
                            If fi.Count() = 0 Then
                                builderMessage("This is not an Arduino Library")
                                Exit Select
                            End If

                        End If

                        'copy to destination folder
                        If srcFolder <> "" Then
                            ' GetFileName takes the last path segment whole, so a source
                            ' folder named "Servo.2" is published as "Servo.2".
                            Dim libdir As String = IO.Path.GetFileName(srcFolder)
                            ' The destination keeps the source's last folder name. For example,
                            ' ...\Foo is published to the sketchbook libraries folder as
                            ' ...\libraries\Foo.
                            Dim destFolder As String = IO.Path.Combine(CurrentMCUApplication.getSketchbookLibrariesFolder.FullName, libdir)
                            builderMessage("Publish Library: " & libdir & " : " & srcFolder & " to " & destFolder)

                            ' copy any existing library to the backup folder
                            Dim destDir As DirectoryInfo = New DirectoryInfo(destFolder)
                            If destDir.Exists() = True Then
                                Dim destFolderBAK As String = CurrentMCUApplication.getSketchbookPath + "\" + "_lib_bak" + "\" & libdir + "\" + Date.Now.ToFileTime.ToString + "\" + libdir

                                Dim destFolderBakDir As DirectoryInfo = New DirectoryInfo(destFolderBAK)
                                ' copy files in source folder to destination backup folder
                                Dim files() As String = Directory.GetFiles(destFolder, "*.*", SearchOption.AllDirectories)

                                For Each f As String In files
                                    ' Destination paths are made by swapping the folder prefix in
                                    ' each file's full path. For example,
                                    ' ...\libraries\Foo\src\a.h becomes <backup>\src\a.h. This
                                    ' works because Directory.GetFiles returns paths that begin
                                    ' with the folder exactly as it was passed.
                                    Dim dest As String = f.Replace(destFolder, destFolderBAK)
                                    Dim destFilefolder As String = IO.Path.GetDirectoryName(dest)
                                    If Not Directory.Exists(destFilefolder) Then
                                        Directory.CreateDirectory(destFilefolder)
                                    End If

                                    builderMessage("Backing up " + f + " to " + dest)
                                    ' True allows overwriting, although each backup folder is new.
                                    ' Missing subfolders are created just above, for each file.
                                    File.Copy(f, dest, True)
                                Next
                            End If

                            builderMessage("")

                            ' copy files in source folder to destination folder
                            Dim destDirInfo As DirectoryInfo = New DirectoryInfo(destFolder)
                            ' All source files, including subfolders, are copied with the same
                            ' prefix swap, from srcFolder to destFolder.
                            Dim filestoCopy() As String = Directory.GetFiles(srcFolder, "*.*", SearchOption.AllDirectories)
                            For Each f As String In filestoCopy
                                Dim dest As String = f.Replace(srcFolder, destFolder)
                                Dim destFilefolder As String = IO.Path.GetDirectoryName(dest)
                                If Not Directory.Exists(destFilefolder) Then
                                    Directory.CreateDirectory(destFilefolder)
                                End If

                                builderMessage("Copying " + f + " to " + dest)
                                ' Existing files with the same name are overwritten. Files in the
                                ' destination that are absent from the source are left in place,
                                ' because nothing is deleted first.
                                File.Copy(f, dest, True)
                            Next
                            builderMessage("Library " & libdir & " has been pulished. Building other Arduino projects will allow the new library code to be detected.")
                            Try
                                ' Reloading the core API lets other projects detect the newly
                                ' published library. A failure here does not undo the copy.
                                ReloadMcuApiCore()
                            Catch ex As Exception
                                'nvm
                            End Try
                        Else
                            builderMessage("Unsupported Arduino Library path")
                        End If

                    Catch ex As Exception
                        ' Any failure during resolution, backup or copy is reported here. Files
                        ' copied before the failure stay where they are.
                        builderMessage("Error copying library to destination: " + ex.Message)
                    End Try

                Case "ToolsUploadVerbose"
                    If AppSettings.UploadVerbose Then
                        AppSettings.UploadVerbose = False
                    Else
                        AppSettings.UploadVerbose = True
                    End If

                Case "ToolsUploadVerify"
                    If AppSettings.UploadVerify Then
                        AppSettings.UploadVerify = False
                    Else
                        AppSettings.UploadVerify = True
                    End If

                Case "ToolsUploadAutoOpenSerialMonitor"
                    If AppSettings.UploadAutoOpenSerialMonitor Then
                        AppSettings.UploadAutoOpenSerialMonitor = False
                    Else
                        AppSettings.UploadAutoOpenSerialMonitor = True
                    End If

                Case "ToolsVerboseMessages"
                    If AppSettings.CompilerVerbose Then
                        AppSettings.CompilerVerbose = False
                        builderMessage("Verbose messages are Off")
                    Else
                        AppSettings.CompilerVerbose = True
                        builderMessage("Verbose message are On")
                    End If


                Case "CompilerStopOnError"
                    If AppSettings.CompilerStopOnError Then
                        AppSettings.CompilerStopOnError = False
                    Else
                        AppSettings.CompilerStopOnError = True
                    End If

                Case "CompilerShowBuildFolder"
                    If AppSettings.CompilerShowBuildFolder Then
                        AppSettings.CompilerShowBuildFolder = False
                    Else
                        AppSettings.CompilerShowBuildFolder = True
                    End If

                Case "CompilerShowBuildProperties"
                    If AppSettings.CompilerShowBuildProperties Then
                        AppSettings.CompilerShowBuildProperties = False
                    Else
                        AppSettings.CompilerShowBuildProperties = True
                    End If
                Case "CompilerExportBinary"

                Case "CompilerIncludeProjectFolder"
                    If AppSettings.CompilerIncludeProjectFolder Then
                        AppSettings.CompilerIncludeProjectFolder = False
                    Else
                        AppSettings.CompilerIncludeProjectFolder = True
                    End If

                Case "CompilerIncludeLibraryLocations"
                    If AppSettings.CompilerIncludeLibraryLocations Then
                        AppSettings.CompilerIncludeLibraryLocations = False
                    Else
                        AppSettings.CompilerIncludeLibraryLocations = True
                    End If

                Case "CompilerIncludeSharedProjectFolders"
                    If AppSettings.CompilerIncludeSharedProjectFolders Then
                        AppSettings.CompilerIncludeSharedProjectFolders = False
                    Else
                        AppSettings.CompilerIncludeSharedProjectFolders = True
                    End If

                ' Switching the shared cache off makes each project use a private core cache. The
                ' shared root folder is deleted recursively so stale shared cores are not reused.
                Case "CompilerSharedCoresCache"
                    If AppSettings.CompilerSharedCoresCache Then
                        AppSettings.CompilerSharedCoresCache = False
                        builderMessage("Information: Each project will use a private cache for cores")

                        Try
                            ' remove any shared cores from folder
                            If Directory.Exists(SharedCoresCachePathRoot) Then
                                Directory.Delete(SharedCoresCachePathRoot, True)
                            End If
                        Catch ex As Exception
                            ' If deletion fails, the user gets a file URI built from the cache
                            ' path with System.Uri. The output window can use it to open the
                            ' folder for manual removal.
                            builderMessage(" Unable to fully clear the cache. The cache folder can be removed manually: file:///" & New System.Uri(SharedCoresCachePathRoot).AbsolutePath.ToString())

                        End Try


                    Else
                        AppSettings.CompilerSharedCoresCache = True
                        builderMessage("Information: Projects of similar architecture and settings will share a core")
                        builderMessage(" The shared cache will be maintained in: " & SharedCoresCachePathRoot)

                    End If

                ' Building inside the project's intermediate folder is risky if that folder lies
                ' inside a project, so the warning is shown only when the option is turned on.
                Case "CompilerBuildInProjectIntermediate"
                    If AppSettings.CompilerBuildInProjectBuildFolder Then
                        AppSettings.CompilerBuildInProjectBuildFolder = False
                    Else
                        AppSettings.CompilerBuildInProjectBuildFolder = True
                        builderMessage("WARNING: In Visual Studio, ensure that the 'Project>Intermediate Directory' is valid and does not point to a location in or below any project.")
                    End If

                Case "CompilerCopyOutputToProject"
                    If AppSettings.CompilerCopyOutputToProject Then
                        AppSettings.CompilerCopyOutputToProject = False
                        builderMessage("Information: Build output will not be copied to the 'Project>Intermediate Directory'. ")
                        builderMessage("    Tip: Switch on 'vMicro>Compiler>Show Build Folder' to see a builder message with link to the build output temp folder.")
                    Else
                        AppSettings.CompilerCopyOutputToProject = True
                        builderMessage("Information: After each build in Visual Studio the build output will be copied to 'Project>Property Pages>Intermediate Directory'. In Atmel Studio this will be the 'Project Propery Pages>Build Folder'.")
                    End If

                Case "CompilerExportCombinedProjectSourcesAsZipAuto"
                    If AppSettings.CompilerExportCombinedProjectZipAuto Then
                        AppSettings.CompilerExportCombinedProjectZipAuto = False

                    Else
                        AppSettings.CompilerExportCombinedProjectZipAuto = True
                    End If

                Case "CompilerExportWebDebugger"
                    If AppSettings.CompilerExportWebDebugger Then
                        AppSettings.CompilerExportWebDebugger = False

                    Else
                        AppSettings.CompilerExportWebDebugger = True
                        builderMessage("Information: After each build that includes Serial Debugging,  the files required to run the web debugger externally will be copied to the '__vm\web debugger' folder")
                        builderMessage("               The extact location of the web debugger folder will be shown at the end of each output.")
                        builderMessage("               tip: CTRL+Click on paths in the output window to view or run them.")
                    End If

                Case "CompilerExportBinaryAuto"
                    If AppSettings.CompilerExportBinaryAuto Then
                        AppSettings.CompilerExportBinaryAuto = False

                    Else
                        AppSettings.CompilerExportBinaryAuto = True
                        builderMessage("Information: After each build the final export will be to the Project>Property Pages>Output Directory")
                        builderMessage("               If empty then export will be to the current project folder.")
                    End If


                ' Runs the IDE's Tools.Options command with the add-in's options page GUID as the
                ' argument, so the dialog opens on that page.
                Case "ToolsToolsOptions"
                    _applicationObject.ExecuteCommand("Tools.Options", "79C5F3EF-EE0A-4EB9-ADFC-792484CA31B5")

                Case "ToolsTutorialMode"
                    If AppSettings.MicroTutorialMode Then
                        AppSettings.MicroTutorialMode = False
                        builderMessage("Tutorial mode Is Off.")
                    Else
                        AppSettings.MicroTutorialMode = True
                        builderMessage("Tutorial mode Is On. An example debugger breakpoint will be created if breakpoints do Not exist. More help messages And options for learners will be available.")
                    End If

                ' DebuggerGdbEnabled chooses between the IDE's GDB debugging and the add-in's
                ' software debugger. Both flags below are raised after either change, so project
                ' IntelliSense and the UI are refreshed in both directions.
                Case "ToolsAlwaysUseVisualStudioDebugger"
                    If AppSettings.DebuggerGdbEnabled Then
                        AppSettings.DebuggerGdbEnabled = False
                        builderMessage("Visual Micro will provide a software debugger if the hardware is supported (contact our forum for new hardware requests)")
                    Else
                        AppSettings.DebuggerGdbEnabled = True
                        builderMessage("Visual Studio will provide GDB debugging")
                    End If
                    ProjectIntelliRefreshRequired = True
                    RequireInvalidateUI = True

                Case "ToolsInstallVisualMicroGDBDebugger"
                    ' The page address carries the running IDE version from AppObject.Version as a
                    ' query value.
                    ShowWebPageInNewWindow("https://www.sketch-tools.example/page/Install-Arduino-GDB-for-Visual-Studio.aspx?vs_ver=" + AppObject.Version)

                Case "ToolsAlwaysUseDebugger"
                    If AppSettings.DebuggerAutoEnable Then
                        AppSettings.DebuggerAutoEnable = False
                        builderMessage("tip: To use soft debugging, either 'Automatic Debugging' must be enabled and the 'Debug' configuration selected OR select 'vMicro>Debugger>Debug>Serial'. Read more https://www.sketch-tools.example/page/User-Guide.aspx?doc=Project-Properties-Reference.html)")
                    Else
                        AppSettings.DebuggerAutoEnable = True
                        builderMessage("tip: The soft/serial debugger will automatically be enabled if the configuration name contains 'Debug'. Altenatively, you can enable 'vMicro>Debugger>Debug>Serial'")
                    End If


                Case "ToolsSelectedGetCATID"
                    ShowSelectedCATID()

                Case "ToolsReloadCurrentCore"
                    Try
                        ReloadMcuApiCore()
                    Catch ex As Exception
                        'nvm
                    End Try

                Case "ToolsConfigurationManager", "ToolsConfigurationManagerIfNoBoards"

                    ' The configuration dialog is preselected with the current application's name
                    ' when one exists. With no application, DefaultMcuAppKey is left unset.
                    Dim dialog As New AddinDialogs
                    Dim selected As String = ""

                    If CurrentMCUApplication IsNot Nothing Then
                        selected = CurrentMCUApplication.Name
                        dialog.DefaultMcuAppKey = selected
                    End If

                    dialog.ConfigurePluginDialog()
                    ' Only a reported configuration change sets McuAppConfigChanged and raises
                    ' OnAddInPropertiesChanged with fresh tool options. Closing the dialog without
                    ' changes does nothing further.
                    If dialog.AppConfigHasChanged Then
                        McuAppConfigChanged = True
                        OnAddInPropertiesChanged(New AddInToolsOptions)
                    End If

                Case "ToolsAutoHideBoardsBarUI"
                    ' Each single-bar command passes False. The "all bars" commands below pass
                    ' False for manual visibility and True for automatic visibility.
                    CommandBarToggleAutoHideBoards(False)

                Case "ToolsAutoHideBoardOptionsBarUI"
                    CommandBarToggleAutoHideBoardOptions(False)

                Case "ToolsAutoHideBoardDebugOptionsBarUI"
                    CommandBarToggleAutoHideBoardDebugOptions(False)

                Case "ToolsAutoHideProgrammersBarUI"
                    CommandBarToggleAutoHideProgrammersBar(False)

                Case "ToolsAllowSolutionLibraryClone"
                    If AppSettings.CloneSolutionLibrarySharedProjectWhenSelected Then
                        AppSettings.CloneSolutionLibrarySharedProjectWhenSelected = False
                    Else
                        AppSettings.CloneSolutionLibrarySharedProjectWhenSelected = True
                    End If

                Case "ToolsAllowProjectLibraryClone"
                    If AppSettings.CloneProjectLibrarySharedProjectWhenSelected Then
                        AppSettings.CloneProjectLibrarySharedProjectWhenSelected = False
                    Else
                        AppSettings.CloneProjectLibrarySharedProjectWhenSelected = True
                    End If

                Case "ToolsAllowVersionLibraryClone"
                    If AppSettings.CloneVersionNumberWithLibraries Then
                        AppSettings.CloneVersionNumberWithLibraries = False
                    Else
                        AppSettings.CloneVersionNumberWithLibraries = True
                    End If

                Case "ToolsAllowLibraryEditAndDebug"
                    If AppSettings.CreateLibrarySharedProjectWhenSelected Then
                        AppSettings.CreateLibrarySharedProjectWhenSelected = False
                    Else
                        AppSettings.CreateLibrarySharedProjectWhenSelected = True
                    End If

                Case "ToolsActiveCodeTakesPriority"
                    If AppSettings.AlwaysBuildCodeEditorProject Then
                        AppSettings.AlwaysBuildCodeEditorProject = False
                    Else
                        AppSettings.AlwaysBuildCodeEditorProject = True
                    End If

                Case "ToolsIDEFastStart"
                    If AppSettings.IDEFastStart Then
                        AppSettings.IDEFastStart = False
                    Else
                        AppSettings.IDEFastStart = True
                    End If

                Case "ToolsSaveBoardPortPerConfig"
                    If AppSettings.ToolsSaveBoardPortPerConfig Then
                        AppSettings.ToolsSaveBoardPortPerConfig = False
                    Else
                        AppSettings.ToolsSaveBoardPortPerConfig = True
                    End If

                Case "ToolsAutoSwitchBoardPort"
                    If AppSettings.AutoSwitchBoardPort Then
                        AppSettings.AutoSwitchBoardPort = False
                    Else
                        AppSettings.AutoSwitchBoardPort = True
                    End If


                ' This sets four bars to manual visibility: vMicro, serial, boards and
                ' board-debug-options. The board-options and programmers bars keep their own
                ' settings.
                Case "ToolsManualVsibilityAllBars"
                    CommandBarToggleAutoHidevMicro(False)
                    CommandBarToggleAutoHideSerial(False)
                    CommandBarToggleAutoHideBoards(False)
                    CommandBarToggleAutoHideBoardDebugOptions(False)

                    If AppSettings.MicroTutorialMode Then
                        builderMessage("Tutorial Mode: Toolbar visibility is now set to manual mode. Use the standard Visual Studio customization commands to show or hide toolbars of your choice.")
                        builderMessage("               Tip: Individual toolbar visibility settings are also available below.")
                    End If


                ' This mirrors the manual case with True for the same four bars. Both cases show a
                ' tutorial explanation only in tutorial mode.
                Case "ToolsAutoHideAllBars"
                    CommandBarToggleAutoHidevMicro(True)
                    CommandBarToggleAutoHideSerial(True)
                    CommandBarToggleAutoHideBoards(True)
                    CommandBarToggleAutoHideBoardDebugOptions(True)

                    If AppSettings.MicroTutorialMode Then
                        builderMessage("Tutorial Mode: Toolbars will have automatic visibility when a Visual Micro project is open. Alternatively, the visibility of the Visual Micro toolbars can be set, by you, in the same way as all Visual Studio toolbars. Using auto visibility, for the bars that you want to use, prevents Visual Micro from always loading when the IDE starts, instead Visual Micro will load only when required.")
                        builderMessage("               Tip: Individual toolbar visibility settings are also available below.")
                    End If

                Case "ToolsAutoHidevMicroBarUI"
                    CommandBarToggleAutoHidevMicro(False)

                Case "ToolsAutoHideSerialBarUI"
                    CommandBarToggleAutoHideSerial(False)

                Case "ToolsBUYUpgrade"
                    AddinDialogs.UnlicensedDebuggerDialog(False)

                Case "PlatformExplorer", "ToolsPlatformExplorer"
                    ShowPlatformExplorerWindow()

                Case "ToolsActiveDebugContinue"
                    ' Continue does nothing without a debug listener.
                    If ActiveDebugListener Is Nothing Then Exit Select
                    Try
                        ' A session counts as debugging when either the listener says so or the
                        ' IDE debugger is not in design mode. Resuming then happens only if the
                        ' listener is also in a break state. All errors on this path are
                        ' swallowed.
                        If ActiveDebugListener.InDebugMode = True Or _applicationObject.Debugger.CurrentMode <> dbgDebugMode.dbgDesignMode Then
                            If ActiveDebugListener.InBreakState Then
                                Try
                                    ActiveDebugListener.OnAppStartWithDebugClicked()
                                Catch ex As Exception
                                    'nvm
                                End Try
                            End If
                        End If
                    Catch
                    End Try


                Case "ToolsActiveDebugState"

                    Try
                        ' In design mode, this command changes the add-in's own debug state and
                        ' hides the listener's serial window. Outside design mode it stops the IDE
                        ' debugger instead.
                        If AppObject.Debugger.CurrentMode = dbgDebugMode.dbgDesignMode Then
                            Try
                                If ActiveDebugListener IsNot Nothing Then
                                    Try
                                        DoChangeDebugState()
                                        ' even when not in builds we should hide
                                        ActiveDebugListener.ParentSerialViewer.ParentWindow.ViewHelper.SafeHideToolWindow()
                                    Catch ex As Exception
                                        'ignore
                                    End Try
                                End If
                            Catch ex As Exception
                                'ignore
                            End Try
                        Else
                            AppObject.ExecuteCommand("Debug.StopDebugging", "")
                        End If
                    Catch ex As Exception
                    End Try

                Case "DebuggerLocalSerialMonitor"
                    ' The local serial monitor uses the last known sketch project. Its
                    ' "debug.local.portname" property chooses the port to open.
                    Dim prj = CType(GetLastSketchProjectIfKnown(), EnvDTE.Project)
                    If prj Is Nothing Then Exit Select

                    Dim port = GetProjectStringProperty("debug.local.portname", prj)
                    ShowSerialToolWindow(port, "")

                Case "SerialMonitor", "ToolsSerialMonitor", "ToolsSerialMonitor2"
                    ' Empty port and speed arguments are passed here, unlike the local-debug
                    ' monitor above, which supplies the project's debug port.
                    ShowSerialToolWindow("", "")

                Case "ToolsBurnBootloader"

                    ' A selected programmer is required before anything else happens.
                    If SelectedProgrammerName = "" Then
                        v.VDialog.Show("Please select a hardware programmer from the programmers list and then try again.", "Hardware programmer required")
                        Exit Function
                    End If

                    'clear our taskList in the error list
                    CompilerWindowPaneReset()

                    ' The selected port is copied into the editor's upload port and then into the
                    ' board preferences, so the burn uses that port.
                    SketchEditor.SerialUploadPortName = SelectedPort

                    'we always use uploadwithprogrammer here as we might not be in upload w programmer mode
                    Dim UsingProgrammerFlag As Boolean = AppSettings.ProgrammerUploadUsing
                    ' Programmer upload is forced on for the burn. The original value is kept so
                    ' that Finally can restore it.
                    If Not UsingProgrammerFlag Then AppSettings.ProgrammerUploadUsing = True

                    'temporarily set the serial port to programmer port
                    CType(SketchEditor.boardPreferences, MCUPreferencesMap).put("serial.port.file", SketchEditor.SerialUploadPortName)
                    CType(SketchEditor.boardPreferences, MCUPreferencesMap).put("serial.port", SketchEditor.SerialUploadPortName)

                    Try
                        SketchEditor.BurnBootLoader(SelectedProgrammerName, AppSettings.CompilerVerbose)
                    Finally
                        ' The setting is reset only if it was off before. For example, False
                        ' becomes True for the burn and back to False even if BurnBootLoader
                        ' throws. A value that was already True is left alone.
                        If Not UsingProgrammerFlag Then AppSettings.ProgrammerUploadUsing = False
                    End Try

                Case "ViewVMProjectProperties"
                    ShowProjectProperties()

                Case "ToolsDebugProjectReset"
                    ' Clears the project's local and remote debug ports and speeds and its three
                    ' visualisation switches. The project is the active one or, failing that, the
                    ' startup project.
                    Dim p As Project = ActiveOrStartUpProject
                    SetProjectStringProperty("debug.local.portname", p, "")
                    SetProjectStringProperty("debug.local.portspeed", p, "")
                    SetProjectStringProperty("debug.remote.portname", p, "")
                    SetProjectStringProperty("debug.remote.portspeed", p, "")

                    SetProjectStringProperty("debug.view.FreeMemory", p, "")
                    SetProjectStringProperty("debug.view.AnalogPins", p, "")
                    SetProjectStringProperty("debug.view.DigitalPins", p, "")

                    ' DebuggerAutoEnable is an AppSettings value, not a project property.
                    ' Resetting one project therefore also turns automatic debugging back on for
                    ' all projects.
                    AppSettings.DebuggerAutoEnable = True
                    builderMessage("The Global debug settings For this project have been reset To Default.")
                    builderMessage("The debugger will use configuration specific settings If specified In the project properties.")
                    builderMessage("With Automatic Debug enabled, debug will be of OFF when in 'Release' mode and ON at all other times.")
                    builderMessage("If debug is enabled and settings are empty the default is Serial on the upload port at 115200.")


                Case "SketchCompile", "SketchRebuild"
                    ' If a build is already marked busy, this command clears the flag and leaves
                    ' without starting another build.
                    If IsBusyBuilding Then
                        IsBusyBuilding = False
                        Exit Select
                    End If

                    Dim p As Project = VMProjectToBuild
                    Dim rebuild As Boolean = False
                    ' Any tag containing "Rebuild", here only "SketchRebuild", asks for a full
                    ' rebuild. "SketchCompile" keeps rebuild False.
                    If tag.IndexOf("Rebuild") > -1 Then rebuild = True 'also rebuild
                    Dim databaseBased As Boolean = True 'as per CTRL+SHIFT+B default

                    ' The cached builder is dropped so that BuilderWrapperCreate builds a new one
                    ' for this project. A Nothing result means no build is needed, and the
                    ' function returns 0 at once.
                    BuilderWrapper = Nothing  ' force new builder as things have changed

                    ' if no builder wrapper object then build is not needed
                    Dim builder = BuilderWrapperCreate(p)
                    If builder Is Nothing Then Return 0
                    Compile(p, databaseBased, rebuild, False)


                Case "SketchCompileUpload", "SelectedProjectUpload"
                    ' The same busy check as compile. A repeat command while building clears the
                    ' flag instead of starting a second upload.
                    If IsBusyBuilding Then
                        IsBusyBuilding = False
                        Exit Select
                    End If
                    Dim p As Project = CType(VMProjectToBuild, EnvDTE.Project)
                    ' Upload is only attempted for sketch projects. Any other project leaves the
                    ' Select quietly.
                    If Not IsSketchProject(p) Then Exit Select
                    Dim databaseBased As Boolean = True

                    CompileAndUpload(p, databaseBased, False, False, False)

                Case "SketchParallelBuild"
                    If AppSettings.CompilerParallelBuild Then
                        AppSettings.CompilerParallelBuild = False

                    Else
                        AppSettings.CompilerParallelBuild = True
                    End If


                Case "SketchAutoDiscoverIncludesCache"

                    ' Both include-discovery toggles need an active or startup project that is a
                    ' sketch project. Otherwise they do nothing.
                    Dim p As Project = ActiveOrStartUpProject
                    If p Is Nothing Then Exit Select

                    If Not IsSketchProject(p) Then Exit Select

                    If GetProjectAutoDiscoverIncludesCache(p) Then
                        SetProjectAutoDiscoverIncludesCache(False, p)

                    Else
                        SetProjectAutoDiscoverIncludesCache(True, p)
                    End If


                Case "SketchAllowLibrarySourceOverride"

                    Dim p As Project = ActiveOrStartUpProject
                    If p Is Nothing Then Exit Select
                    If Not IsSketchProject(p) Then Exit Select

                    If GetSketchAllowLibrarySourceOverride(p) Then
                        SetSketchAllowLibrarySourceOverride(False, p)

                    Else
                        SetSketchAllowLibrarySourceOverride(True, p)

                    End If

                    Try
                        ' After the library-source override changes, the last build's temp data is
                        ' cleaned so the next build does not reuse sources chosen under the old
                        ' setting.
                        ProjectCleanLastBuildTemp(p, False)
                    Catch ex As Exception
                        'nvm
                    End Try

                Case "SketchAutoDiscoverIncludes"

                    Dim p As Project = ActiveOrStartUpProject
                    If p Is Nothing Then Exit Select
                    If Not IsSketchProject(p) Then Exit Select
                    If GetProjectAutoDiscoverIncludes(p) Then
                        SetProjectAutoDiscoverIncludes(False, p)

                    Else
                        SetProjectAutoDiscoverIncludes(True, p)
                    End If

                    Try
                        ProjectCleanLastBuildTemp(p, False)

                    Catch ex As Exception
                        'nvm
                    End Try

                Case "SketchOpenProject"

                Case "ToolsInstallLibraryFromLibManager"
                    ' Installing from the library manager only opens the platform explorer, and
                    ' only when an application is selected.
                    If CurrentMCUApplication Is Nothing Then Exit Select
                    ShowPlatformExplorerWindow()
                Case "ToolsInstallFromZip", "ToolsInstallLibraryFromZip"
                    If CurrentMCUApplication Is Nothing Then Exit Select

                    ' Zip installs go straight to the current application. Without one, the
                    ' command does nothing.
                    CurrentMCUApplication.ExtractLibraryFromZip()

                Case "LibsMenuRefresh"
                    ReloadMcuApiCore()

                Case "SketchLaunchDebugTool"
                    Try
                        ' When the licence check fails, the upgrade dialog is shown. The check is
                        ' then repeated, so the command continues if the dialog changed the
                        ' licence state.
                        If SketchBase.SupportBronze = False Then
                            AddinDialogs.UnlicensedDebuggerDialog(False)
                            If SketchBase.SupportBronze = False Then
                                Exit Select
                            End If
                        End If

                        Dim prj As EnvDTE.Project = StartupOrActiveProject
                        ' The sketch-project test and the project used below both come from
                        ' StartupOrActiveProject. A non-sketch project ends the command.
                        If IsSketchProject(StartupOrActiveProject) = False Then Exit Function

                        ' If the editor has no sketch loaded yet, it is set up from the project.
                        ' Build folder mode, configuration name and board are set before the
                        ' full-compile setup and the sketch load.
                        If SketchEditor.SketchFullName = "" Then
                            Dim sketchFullname As String = GetSketchFullName(prj)
                            If sketchFullname = "" Then Exit Function

                            SketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
                            SketchEditor.ConfigurationName = GetSolutionPlatform()
                            SketchEditor.SelectedBoard = SelectedBoard(prj)
                            Try
                                SetEditorForFullCompile(prj, SketchEditor)
                            Catch ex As Exception
                                ' Because of the colon, both the message and the Exit Select
                                ' depend on VerboseMessages. When it is off, the exception is
                                ' swallowed and the sketch is loaded anyway.
                                If SketchEditor.VerboseMessages Then builderMessage("Unable to set full compile. System was probably busy. Please try again." & ex.Message) : Exit Select
                            End Try
                            SketchEditor.LoadSketch(sketchFullname)
                        End If

                        Dim programDetails As ProgramSettings = Nothing
                        Try
                            Dim programmer As String = "Upload"

                            ' Settings from the last upload are read by sketch name under the
                            ' "Upload" key. An empty "debug.tool" board property shows a warning,
                            ' but the launch below still happens.
                            programDetails = New ProgramSettings(SketchEditor.SketchFullName, programmer)
                            ' The warning suggests the USB debugger but does not stop the command.
                            If programDetails.GetBoardProperty("debug.tool") = "" Then v.VDialog.Show("A debug tool has not been assigned to this board or platform. You could try switching on the usb debugger if the current platform is supported.", VMICRO_AppShortTitle)
                        Catch ex As Exception
                            'we dont have any program data saved
                            If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Function
                        End Try

                        ' If the constructor threw and the user answered Yes, programDetails is
                        ' still Nothing here. LaunchDebuggerForLastBuild then receives Nothing.
                        LaunchDebuggerForLastBuild(programDetails)

                    Catch ex As Exception
                        builderMessage("Error starting hardware debug tool " & ex.Message)
                    End Try



                Case "SketchUploadLastBuild"
                    ' False is passed through to UploadLastBuild unchanged.
                    UploadLastBuild(False)

                Case "SketchUploadWwwFiles"
                    UploadWwwFiles()

                ' Two tags share each of these toggles, so the project menu and the add-item menu
                ' run the same handler.
                Case "ExecCmdShowAllToggle", "StandardAddItemShowAllFiles"
                    ExecCmdShowAllToggle()
                Case "StandardAddExistingCore", "StandardAddItemImportAllFiles"
                    ExecCmdImportAllToggle()

                Case "StandardAddItemImportAllLibFiles"
                    ExecCmdImportAllLibsToggle()

                Case "ToolsSetUploadUsingProgrammer"

                    ' The upload-using-programmer toggle is stored per project and board as the
                    ' board option "vm.upload.useprogrammer". AppSettings.ProgrammerUploadUsing is
                    ' kept in step with it.
                    ResetLastStatusBarMessage()
                    Dim p As Project = ActiveOrStartUpProject
                    If p Is Nothing Then Exit Select
                    If IsSketchProject(p) Then
                        Dim b As Board = SelectedBoard(p)

                        ' Only "1" counts as on. Any other value, including empty, switches to
                        ' programmer upload on this call.
                        If GetProjectBoardOptionProperty("vm.upload.useprogrammer", p, b) = "1" Then
                            AppSettings.ProgrammerUploadUsing = False
                            If p Is Nothing Then Exit Select
                            SetProjectBoardOptionProperty("vm.upload.useprogrammer", p, b, "0")

                        Else
                            ' Enabling needs a selected programmer. Without one, an explanatory
                            ' dialog is shown and nothing changes. Disabling never needs one.
                            If SelectedProgrammerName = "" Then
                                v.VDialog.Show("You need to select a hardware programmer before you can override Arduino uploads using a programmer." & vbCrLf & vbCrLf & "Tip: Standard Arduino upload uses a Usb cable or Network. This does not involve the use of a programmer.", "This option requires a hardware programmer")
                                Exit Select
                            End If

                            ' While programmer upload is on, a highlighted status-bar hint tells
                            ' the user how to return to normal USB upload.
                            Helper.VSPackage.StatusBarText = "Untick this menu item for normal usb upload."
                            App.StatusBar.Highlight(True)

                            AppSettings.ProgrammerUploadUsing = True
                            SetProjectBoardOptionProperty("vm.upload.useprogrammer", p, b, "1")
                        End If

                    Else
                        p = Nothing
                    End If

                Case Else

                    ' Dynamic menu entries carry their data in the tag after a fixed prefix.
                    ' IndexOf(...) = 0 means "starts with", so each check matches only its own
                    ' prefix.
                    If tag.IndexOf("LibFolder_") = 0 Then
                        ExecCmdAddCustomLib(tag, True)
                        Exit Function
                    End If

                    'handle library import by selection..
                    If tag.IndexOf("LibFolderUser_") = 0 Then
                        ' "LibFolderUser_x" is not caught by the "LibFolder_" test above, because
                        ' the character after "LibFolder" is "U", not "_".
                        ExecCmdAddCustomLibUser(tag, True)
                        Exit Function
                    End If

                    'handle board selection
                    If tag.IndexOf("VMBoard__") = 0 Then
                        ResetLastStatusBarMessage()
                        ' Board picks pass False and an empty string along with the tag. The
                        ' status bar message is reset before the handler runs.
                        ExecCmdBoardSelected(tag, False, "")
                        Exit Function
                    End If


                    'handle serial port
                    If tag.IndexOf("SerialPort_") = 0 Then
                        ResetLastStatusBarMessage()
                        ExecCmdSerialPortSelected(tag)
                        Exit Function
                    End If

                    'handle other serial port
                    If tag.IndexOf("OtherSerialPort_") = 0 Then
                        ExecCmdOtherSerialPortSelected(tag)
                        Exit Function
                    End If

                    'handle programmer selection
                    If tag.IndexOf("ToolsProgrammer_") = 0 Then
                        ResetLastStatusBarMessage()

                        ' Programmer picks are the last prefix tried. A tag matching none of these
                        ' prefixes falls out of the Select with no action.
                        ExecCmdProgrammerSelected(tag)
                    End If

            End Select
        Catch ex As Exception
            ' The outer handler reports the command name, the message and the full stack trace.
            ' The inner Try keeps a failure of builderMessage itself from escaping.
            Try
                builderMessage("Error during processing of the command. Please review or post the stack trace in the www.sketch-tools.example forum" & ex.Message & " (" & commandName & ")")
                builderMessage(ex.ToString)
            Catch

            End Try
        End Try
    End Function


#End Region
End Class
