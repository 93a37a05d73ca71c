' Compiles an Arduino-style sketch from a Visual Studio project by resolving the sketch file and
' board, collecting project, configuration and application options into a ProgramSettings store,
' and then running a build and a compile through SketchBuilder and SketchCompilerArduino. When a
' debug start is requested and debugging is enabled, a second build of the same sketch follows,
' using a builder loaded with the saved settings, and it is compiled with debugging on. Settings
' are saved twice: first under "Configuration." plus the solution platform, then copied as type
' "Compile" and reopened, so the status flags IsCompiled, CompilerErrors and IncludesDebug are
' written to the Compile set. SketchEditor holds the shared state that both builds use: the
' selected board, the upload port and the current sketch.
Imports System.IO
Imports System.ComponentModel
Imports System.CodeDom.Compiler
Imports System.Environment
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports EnvDTE
Imports EnvDTE80
Imports System.Threading
Imports VG = Microsoft.VisualStudio.VCProjectEngine
Imports VC = Microsoft.VisualStudio.VCCodeModel

Imports processing.app
Imports processing.app.debug

Imports Visual.Micro.Utils
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Debugger.Data
Imports Visual.Micro.Debugger.Data.Extensions
Imports Visual.Micro.BreakPointManager
Imports Visual.Micro.McuUtils

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

#Region "Code Start Point"

    ''' <summary>
    ''' Compiles the current sketch and optionally adds a break point and builds the debug version.
    ''' </summary>
    Private Function CompileDo(ByVal oProject As Project, Optional ByVal IsDebugStartCommand As Boolean = False) As Boolean
        ' When IsExpired holds, the method returns False right after the dialog, before any
        ' sketch, board or settings are touched.
        If IsExpired Then
            ShowGlobalEventCancelledDialog()
            Return False
        End If

        ' TimeStart is the reference for the total duration traced at the very end of the method.
        Dim TimeStart As DateTime = Nothing
        TimeStart = DateTime.Now
        ' Trace stamps are minute and second without padding, so 10:05:07 gives "5:7 Compile
        ' Started".
        traceMessage(String.Format("{0}:{1} Compile Started", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
        Dim TimeBoardLoadStart As DateTime = DateTime.Now 'get the time 

        'get the project defined information
        Dim sCurrentSketchFilename = GetSketchFullName(oProject)
        ' An empty sketch name ends the compile with False and no builder message.
        If sCurrentSketchFilename = "" Then Return False

        'load the currently selected board
        Dim Board As Board = SelectedBoard(oProject)
        ' With no board resolved, nothing can be built, so the user is told and False is returned.
        If Board Is Nothing Then
            builderMessage("Unable to locate configuration data for this hardware. Please confirm you are using the correct ide (.exe) location")
            Return False
        End If

        Dim SolutionPlatform = GetSolutionPlatform()
        ' The settings section name is "Configuration." plus the solution platform, so a platform
        ' named Debug reads and writes "Configuration.Debug".
        Dim ProgramSettings As New ProgramSettings(sCurrentSketchFilename, "Configuration." & SolutionPlatform)

        ' The options are copied onto the board object before it is handed to SketchEditor, so the
        ' builder loaded below sees the user's choices.
        CopyUserSelectedBoardOptionsToBoardPrefs(Board, oProject, ProgramSettings)

        ' IIf yields an Object, so the put receives one of the strings "true" or "false" matching
        ' the verbose-warnings setting.
        Board.put("vm.runtime.compiler.showwarnings", IIf(AppSettings.CompilerVerboseWarnings, "true", "false"))

        ' Board and upload port go onto the shared SketchEditor before LoadSketch, which is called
        ' here without a settings argument.
        SketchEditor.SelectedBoard = Board
        SketchEditor.SerialUploadPortName = GetProjectPort(oProject)

        'load the sketch with the settings from the above
        Dim SketchBuilder As SketchBuilder = SketchEditor.LoadSketch(sCurrentSketchFilename)
        SketchBuilder.AllowLibsInSketchParent = AppSettings.AllowParentLibraries

        'ensures no parent conditions apply
        ProgramSettings.Board.RemoveAll()

        'check the solution or project for build options
        Dim bReCompileLib As String
        ' The recompile flags are strings, where "1" means on. Optimisation is allowed when either
        ' source-macro flag is "1", then vetoed when CompilerOptimiseLibs is False: libs "1" and
        ' core "0" with OptimiseLibs on gives True; the same flags with OptimiseLibs off give
        ' False.
        Dim bReCompileCore As String
        Dim bOkToOptimiseCompile As Boolean
        bReCompileLib = GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject)
        bReCompileCore = GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject)
        bOkToOptimiseCompile = False
        If bReCompileLib = "1" Or bReCompileCore = "1" Then
            bOkToOptimiseCompile = True
        End If

        If AppSettings.CompilerOptimiseLibs = False Then
            bOkToOptimiseCompile = False
        End If

        ' The six VM_ project properties are stored in the compile section under the same names
        ' without the VM_ prefix.
        ProgramSettings.SetCompileProperty("ReCompileCoreOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject))
        ProgramSettings.SetCompileProperty("ReCompileLibsOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject))
        ProgramSettings.SetCompileProperty("ReCompileLibsOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", oProject))
        ProgramSettings.SetCompileProperty("ReCompileCoreOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", oProject))
        ProgramSettings.SetCompileProperty("ReCompileCoreOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", oProject))
        ProgramSettings.SetCompileProperty("ReCompileLibsOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", oProject))

        ' IsDebugStart records which command started this compile as "1" or "0".
        If IsDebugStartCommand = True Then
            ProgramSettings.SetCompileProperty("IsDebugStart", "1")
        Else
            ProgramSettings.SetCompileProperty("IsDebugStart", "0")
        End If


        'load definitions
        Dim ProjectPreproc As String
        ' ProjectPreproc starts as the project's own definitions and grows into the full
        ' preprocessor list saved as AdditionalPreprocessor.
        ProjectPreproc = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject) 'get the project definitions

        Dim ConfigPreProc As String = ""
        ' A semicolon joins the two lists only when both are non-empty: "A=1" and "B" give
        ' "A=1;B", while "" and "B" give "B".
        ConfigPreProc = ProgramSettings.GetCompileProperty("ConfigurationAdditionalPreProcessor") 'get the solution configuration wide definitions

        'merge the two
        If Not ProjectPreproc = "" And Not ConfigPreProc = "" Then
            ProjectPreproc = ProjectPreproc & ";"
        End If
        ProjectPreproc = ProjectPreproc & ConfigPreProc

        ' This combined value is saved before _DEBUG and the debug extra flags are appended, so it
        ' holds only the project and configuration definitions.
        ProgramSettings.SetCompileProperty("CombinedProjectAdditionalPreProcs", ProjectPreproc)

        Dim sDebugLevel As String = ProgramSettings.GetCompileProperty("ConfigurationDefineDebugConstant")
        Dim iDebugLevel As Integer
        iDebugLevel = 0
        ' TryParse leaves 0 on failure, so an empty, non-numeric or negative value adds nothing,
        ' while "2" appends "_DEBUG=2" with the same semicolon rule.
        Integer.TryParse(sDebugLevel, iDebugLevel)
        If iDebugLevel > 0 Then
            If Not ProjectPreproc = "" Then
                ProjectPreproc &= ";"
            End If
            ProjectPreproc &= "_DEBUG=" & iDebugLevel.ToString()
        End If

        ' Board-specific debug flags are appended only for a debug start, and only when the board
        ' defines vm.debug.build.extra_flags.
        If IsDebugStartCommand AndAlso Not String.IsNullOrEmpty(Board.get("vm.debug.build.extra_flags")) Then
            If Not ProjectPreproc = "" Then
                ProjectPreproc &= ";"
            End If
            ProjectPreproc &= Board.get("vm.debug.build.extra_flags")
        End If


        'autogen prototypes
        Dim AutoGeneratePrototype As String = GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject)
        ' The project's prototype setting is passed through unchanged as AutoGeneratePrototypes.
        ProgramSettings.SetCompileProperty("AutoGeneratePrototypes", AutoGeneratePrototype)

        ' The status flags are reset before the first save, so an earlier successful result does
        ' not survive if this run stops early.
        ProgramSettings.SetCompileProperty("IsCompiled", "0")
        ProgramSettings.SetCompileProperty("CompilerErrors", "0")
        ProgramSettings.SetCompileProperty("ConfigurationName", SolutionPlatform)
        'save compiler options settings
        ProgramSettings.SetCompileProperty("AdditionalPreprocessor", ProjectPreproc)
        ' ExtraBuildFlags comes straight from the board's vm.extra_flags value.
        ProgramSettings.SetCompileProperty("ExtraBuildFlags", Board.get("vm.extra_flags"))
        Dim DebugEnabled As Boolean = False
        ' Debugging counts as enabled unless DebugMode is empty or "None", so "None" stores
        ' DebugEnabled as "0".
        Dim DebugMode As String = ProgramSettings.GetDebugProperty("DebugMode")
        If Not DebugMode = "" And Not DebugMode = "None" Then
            DebugEnabled = True
        End If

        Dim Enable As String = "0"
        If DebugEnabled = True Then Enable = "1"
        ProgramSettings.SetDebugProperty("DebugEnabled", Enable)

        'save application setting for debugger
        Dim EnableBreak = ProgramSettings.GetDebugProperty("EnableBreak")
        ' EnableBreak always follows the application-wide default pause setting, whatever value
        ' was stored before.
        If AppSettings.MicroDebugDefaultBreakPause = True Then
            EnableBreak = ("1")
        Else
            EnableBreak = ("0")
        End If

        ' A failure while writing the debug property is swallowed so the compile can continue.
        Try
            ProgramSettings.SetDebugProperty("EnableBreak", EnableBreak)
        Catch ex As Exception

        End Try


        ' When the debugger is auto-enabled for this platform on a debug start with the debug tool
        ' on, DebugEnabled is forced to "1". The local DebugEnabled keeps its DebugMode-based
        ' value, which the tutorial message further down relies on.
        If DebuggerIsAutoEnabled(SolutionPlatform) = True And IsDebugStartCommand = True And DebugToolEnabled() Then
            Try
                ProgramSettings.SetDebugProperty("DebugEnabled", "1")
            Catch ex As Exception

            End Try
        End If


        Dim AddMicroDebug As Boolean = False
        Dim AddMicroDebugPause As Boolean = False
        ' AddMicroDebug decides whether the debug build runs. AddMicroDebugPause, set when
        ' ValidationSkip is "1", skips the release build and goes straight to the debug build.
        If IsDebugStartCommand = True And DebugToolEnabled() Then

            If ProgramSettings.GetDebugProperty("DebugEnabled") = "1" Then
                AddMicroDebug = True
                If ProgramSettings.GetDebugProperty("ValidationSkip") = "1" Then
                    AddMicroDebugPause = True
                End If
            Else
                AddMicroDebug = False
            End If
        End If

        'determine and save the stop on error setting
        ProgramSettings.SetCompileProperty("StopOnError", AppSettings.CompilerStopOnError.ToString())
        ' The optimisation switches are stored as given by the application settings, alongside
        ' StopOnError.
        ProgramSettings.SetCompileProperty("OptimiseLibs", AppSettings.CompilerOptimiseLibs)
        ProgramSettings.SetCompileProperty("OptimiseCore", AppSettings.CompilerOptimiseCore)

        ' BuildPath records the release builder's output folder.
        ProgramSettings.SetCompileProperty("BuildPath", SketchBuilder.BuildPath)

        'save platform and IDE specific information
        ProgramSettings.SetPlatformProperty("Name", SketchEditor.SelectedBoard.Mcuapp.getName())
        ProgramSettings.SetPlatformProperty("Package", SketchEditor.SelectedBoard.TargetPackage.getName())
        ProgramSettings.SetPlatformProperty("Platform", SketchEditor.SelectedBoard.TargetPlatform.getName())
        ProgramSettings.SetPlatformProperty("Architecture", SketchEditor.SelectedBoard.ArchitectureName)

        ' The board properties copy identity and path information from the selected board into the
        ' Board node.
        ProgramSettings.SetBoardProperty("debug.tool", Board.get("debug.tool"))
        ProgramSettings.SetBoardProperty("Name", SketchEditor.SelectedBoard.BoardName)
        ProgramSettings.SetBoardProperty("Description", SketchEditor.SelectedBoard.BoardDesc)
        ProgramSettings.SetBoardProperty("CoreFolder", SketchEditor.SelectedBoard.CoreFolder)
        ProgramSettings.SetBoardProperty("VariantFullPath", SketchEditor.SelectedBoard.boardVariantFullPath)
        ProgramSettings.SetBoardProperty("McuIdePath", SketchEditor.SelectedBoard.Mcuapp.IdePath)
        ProgramSettings.SetBoardProperty("McuSketchBookPath", SketchEditor.SelectedBoard.Mcuapp.getSketchbookPath)

        ' The Board node was emptied earlier, so after this call it holds only the selected
        ' board's attributes and nothing from a parent section.
        SketchEditor.SelectedBoard.ToXmlAttributes(ProgramSettings.Board)

        ' This first save stores everything gathered so far under the configuration-specific
        ' section.
        ProgramSettings.Save()


        traceMessage(String.Format("{0}:{1} Runtime settings saved ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

        ' The raw board definition is written to the output pane only when build properties are
        ' requested.
        If AppSettings.CompilerShowBuildProperties = True Then
            CompilerOutputWindowPane.OutputString("Board Properties" & Environment.NewLine)
            CompilerOutputWindowPane.OutputString(SketchEditor.SelectedBoard.OriginalDefinition & Environment.NewLine)
        End If

        'save program settings
        ProgramSettings.SaveAsType("Compile")  'need this bit to make sure we setup the sketch additional preprocessor settings and the build settings
        ' After SaveAsType copies the settings as "Compile", the object is reopened on that type,
        ' so every later write and save goes to the Compile set.
        ProgramSettings = New ProgramSettings(sCurrentSketchFilename, "Compile")
        'reset these values to avoid incorrect lookup error conditions
        ProgramSettings.SetCompileProperty("IncludeDebug", "0")
        ' IncludeDebug is switched to "1" just before the debug builder is loaded; IncludesDebug
        ' records whether the finished compile contains debug code. Both start at "0" here.
        ProgramSettings.SetCompileProperty("IncludesDebug", "0")
        ProgramSettings.SetCompileProperty("IsCompiled", "0")
        ProgramSettings.SetCompileProperty("CompilerErrors", "0")
        ProgramSettings.SetCompileProperty("SketchName", SketchEditor.Sketch.getName())

        Try
            ' The macro node is emptied each run and refilled from the code model only when
            ' optimisation is allowed. Any exception in this block ends the compile with False and
            ' no message.
            Dim MacroNode = ProgramSettings.VCCodeMacros
            MacroNode.RemoveAll() 'ensures the node is empty
            'this ensures that intellisense gets updated if the c++ definitions change

            If bOkToOptimiseCompile = True Then
                Dim time1 As DateTime = Nothing
                time1 = DateTime.Now

                AddInSketchDebugInfo.ExtractFileCodeModel(_applicationObject, ProgramSettings, oProject)
                ' The extraction time is traced in seconds, for example 1.25.
                Dim x As TimeSpan = DateTime.Now - time1
                traceMessage("Extract code model took (secs): " & x.TotalSeconds.ToString())
            End If
        Catch ex As Exception
            Return False
        End Try


        'save program settings
        ProgramSettings.Save()
        traceMessage(String.Format("{0}:{1} Compile settings saved ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

        ' The release builder was loaded without settings, so it gets the Compile settings object
        ' here before building.
        SketchBuilder.ProgramSettings = ProgramSettings

        ' This release section runs only when AddMicroDebugPause is False; otherwise control goes
        ' directly to the debug build below.
        If AddMicroDebugPause = False Then
            ' Without the debug tool, and on passes where Helper.RandomCanDo allows it, two
            ' messages are shown and the build waits four seconds.
            If DebugToolEnabled() = False AndAlso Helper.RandomCanDo() Then
                builderMessage("This build would be faster if you upgraded to Sketchworks Gold Edition + USB debugger http://www.sketchworks.example ")
                builderMessage("Please wait ...")
                System.Threading.Thread.Sleep(4000)
            End If

            builderMessage("Compiling '" & SketchEditor.Sketch.getName() & "' for '" & SketchEditor.SelectedBoard.BoardDesc & "'")

            ' The build folder is shown when either the verbose or the show-build-folder setting
            ' is on.
            If AppSettings.CompilerVerbose = True Or AppSettings.CompilerShowBuildFolder = True Then
                builderFolderMessage("Build Folder: " & SketchBuilder.BuildPath, SketchBuilder.BuildPath)
            End If

            ' A failed build saves CompilerErrors "1" and returns False; IsCompiled is still "0"
            ' from the reset above.
            If SketchBuilder.build(True) = False Then
                builderMessage("Build Failed")
                ProgramSettings.SetCompileProperty("CompilerErrors", "1")
                ProgramSettings.Save()
                Return False
            End If
            traceMessage(String.Format("{0}:{1} Release build complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            ' Intellisense is refreshed after a successful build. A Nothing result from
            ' getBoardPreferences returns False even though the build succeeded, while an
            ' exception from that call is ignored.
            RefreshIntellisenseOfSketch(oProject, SketchBuilder)
            Try
                Dim x = SketchEditor.getBoardPreferences()
                If x Is Nothing Then
                    Return False
                End If
            Catch ex As Exception
            End Try

            traceMessage(String.Format("{0}:{1} Sketch intellisense force refresh complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            ' Preprocessor counts are printed only in verbose mode and only when the builder has a
            ' preprocessor.
            If Not SketchBuilder.pdePreProcessor Is Nothing AndAlso AppSettings.CompilerVerbose = True Then
                CompilerOutputWindowPane.OutputString("Summary: Header=" & SketchBuilder.pdePreProcessor.headerCount.ToString() & " Prototypes=" & SketchBuilder.pdePreProcessor.prototypeCount.ToString & " Imports=" & SketchBuilder.pdePreProcessor.programImports.Count.ToString & Environment.NewLine)
            End If

            ' The compiler's stop-on-error and skip options mirror the application settings saved
            ' above.
            Dim compiler As New SketchCompilerArduino
            traceMessage(String.Format("{0}:{1} Arduino compiler created ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
            compiler.StopOnError = AppSettings.CompilerStopOnError
            compiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
            compiler.SkipExistingCore = AppSettings.CompilerOptimiseCore

            ' The final argument is False for this release compile and True for the debug compile
            ' further down.
            If compiler.compile(SketchBuilder, SketchBuilder.getName(), AppSettings.CompilerVerbose, False) = True Then
                traceMessage(String.Format("{0}:{1} Release compile completed ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
                ' Without a debug build, success is saved and True is returned here. Otherwise
                ' control falls through to the debug build, and no success flags are saved yet.
                If AddMicroDebug = False Then
                    ProgramSettings.SetCompileProperty("IncludesDebug", "0")
                    ProgramSettings.SetCompileProperty("IsCompiled", "1")
                    ProgramSettings.SetCompileProperty("CompilerErrors", "0")
                    ProgramSettings.Save()
                    traceMessage(String.Format("{0}:{1} Exiting release compilation ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
                    Return True
                End If
            Else
                ' A failed release compile stores the error flags, rewrites SketchName and returns
                ' False, so no debug build is tried.
                ProgramSettings.SetCompileProperty("IncludesDebug", "0")
                ProgramSettings.SetCompileProperty("IsCompiled", "0")
                ProgramSettings.SetCompileProperty("CompilerErrors", "1")
                ProgramSettings.SetCompileProperty("SketchName", SketchEditor.Sketch.getName())
                ProgramSettings.Save()
                Return False
            End If
        End If

        ' This section builds and compiles the debug version, reusing the Compile settings object.
        If AddMicroDebug = True Then
            'load the debug version of the program

            If (String.IsNullOrEmpty(ProgramSettings.GetDebugProperty("RemotePort")) And Not SketchEditor.SerialUploadPortName = "") Then
                'note we cannot use a com port that is being used for data capture
                Dim transport As String = ProgramSettings.GetDebugProperty("RemotePortTransport")
                ' With no RemotePort set and an upload port present, an empty, HardwareSerial or
                ' Auto transport becomes "Bridge" when the port name contains a dot after its
                ' first character: "COM3" is left alone, while "abc.def" switches.
                If (String.IsNullOrEmpty(transport) Or transport = "HardwareSerial" Or transport = "Auto") AndAlso SketchEditor.SerialUploadPortName.IndexOf(".") > 0 Then
                    ProgramSettings.SetDebugProperty("RemotePortTransport", "Bridge")
                End If
            End If


            ' Everything from here on runs only when AddMicroDebug is True.
            traceMessage(String.Format("{0}:{1} Debug build begin ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
            ' The demo breakpoint is created only when the trace-point, tutorial and auto-enable
            ' settings are all on and the IDE has no breakpoints at all.
            Try
                If AppSettings.DebuggerAutoCreateTracePoint = True And AppSettings.MicroTutorialMode = True And AppSettings.DebuggerAutoEnable = True Then
                    Dim eDebugger As Debugger2 = _applicationObject.Debugger
                    If eDebugger.Breakpoints.Count = 0 Then
                        Dim Lines = IO.File.ReadAllLines(sCurrentSketchFilename)
                        Dim loopLocation As Integer = -1
                        Dim index As Integer = 0
                        For Each line In Lines
                            ' Spaces and tabs are removed before matching, so "void loop() {" and
                            ' "void  loop ( )" both match. The first match wins, and index is
                            ' zero-based, so a match on the third line gives loopLocation 3.
                            If line.Replace(" ", "").Replace(vbTab, "").IndexOf("voidloop(") = 0 Then
                                loopLocation = index + 1
                                Exit For
                            End If
                            index += 1
                        Next
                        ' If no loop line is found, loopLocation stays -1 and no breakpoint is
                        ' added, but the demo messages below are still printed.
                        If loopLocation > -1 Then
                            Dim tp As EnvDTE.Breakpoints

                            Dim HitCounterEnabled As Boolean = AppSettings.DebuggerAutoCreateHitCounterEnabled
                            Dim HitCounterFrequency As Integer = AppSettings.DebuggerAutoCreateHitCountFrequency
                            ' A configured frequency of 0 is treated as 250, so a counted
                            ' breakpoint then triggers on every 250th hit.
                            If HitCounterFrequency = 0 Then HitCounterFrequency = 250

                            ' There are four variants: with or without the condition expression,
                            ' each with either no hit count or a hit count that triggers on
                            ' multiples of HitCounterFrequency.
                            If AppSettings.DebuggerAutoCreateTracePointConditionEnabled Then
                                Dim TracePointExpression = AppSettings.DebuggerAutoCreateTracePointConditionalExpression
                                If String.IsNullOrEmpty(TracePointExpression) Then
                                    TracePointExpression = "millis()>0 || millis()>1"
                                End If
                                If Not HitCounterEnabled Then
                                    tp = eDebugger.Breakpoints.Add("", sCurrentSketchFilename, loopLocation, 1, TracePointExpression, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    tp = eDebugger.Breakpoints.Add("", sCurrentSketchFilename, loopLocation, 1, TracePointExpression, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", HitCounterFrequency, dbgHitCountType.dbgHitCountTypeMultiple)
                                End If
                            Else
                                If Not HitCounterEnabled Then
                                    tp = eDebugger.Breakpoints.Add("", sCurrentSketchFilename, loopLocation, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    tp = eDebugger.Breakpoints.Add("", sCurrentSketchFilename, loopLocation, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", HitCounterFrequency, dbgHitCountType.dbgHitCountTypeMultiple)
                                End If

                            End If
                            ' Item(1) takes the first breakpoint in the collection returned by
                            ' Add, and its message and break-on-hit are set only when the message
                            ' option is on.
                            Dim tpp As Breakpoint2 = tp.Item(1)
                            If AppSettings.DebuggerAutoCreateTracePointMessageEnabled Then
                                Dim Message = AppSettings.DebuggerAutoCreateTracePointMessage
                                ' An empty configured message is replaced by the built-in tutorial
                                ' text.
                                If String.IsNullOrEmpty(Message) Then
                                    Message = "  Millis is currently {millis()}." & vbCrLf & "  Press F5 to continue." & vbCrLf & "  Press Shift+F5 to stop debugging" & vbCrLf & vbCrLf & "Your code is stopped at the start of the loop() function, where you see a red dot." & vbCrLf & "The red dot is a ‘breakpoint’." & vbCrLf & "This breakpoint is automatically set by Sketchworks to demonstrate the Arduino debugger." & vbCrLf & "Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "Read more about the Sketchworks debugger at http://www.sketchworks.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "Take some time to learn about debugging, it’s worth it!" & vbCrLf & "To switch the demo breakpoint and other tips off, deselect Tools>Sketchworks>Tutorial Mode." & vbCrLf
                                End If
                                tpp.Message = Message
                                tpp.BreakWhenHit = True
                            End If
                        End If

                        ' These lines and the two-second pause run whenever there were no
                        ' breakpoints, including when no loop line was found.
                        builderMessage("-")
                        builderMessage("An example debugger breakpoint has been created.")
                        builderMessage("To switch the demo breakpoint off, deselect Tools>Sketchworks>Tutorial Mode.")

                        System.Threading.Thread.Sleep(2000)

                    End If

                End If
            Catch ex As Exception

            End Try

            ' The tutorial note appears when debugging came from auto-enable rather than from
            ' DebugMode, because the local DebugEnabled still holds the DebugMode result.
            If DebuggerIsAutoEnabled(SolutionPlatform) = True And DebugEnabled = False And AppSettings.MicroTutorialMode = True Then
                builderMessage(".")
                builderMessage("Tutorial Mode")
                builderMessage(".")
                builderMessage("The usb debugger has been activated in 'Automatic Debugging' mode. Switch off this feature? Untick 'Tools>Sketchworks>Automatic Debugging'")

                builderMessage("Any one of the following will stop the debugger:- Shift+F5, the blue square on the serial port tool bar, untick 'Connect', building the project.")
                builderMessage(".")
            End If

            'load the debug breakpoints
            Dim MyMicroDebugSketchData As BreakPointManager.BreakPointManager = AddInSketchDebugInfo.GetSketchBreakPoints(_applicationObject, ProgramSettings, oProject)
            ' Breakpoints are gathered with the Compile settings before IncludeDebug is raised for
            ' the debug builder.
            traceMessage(String.Format("{0}:{1} Breakpoints loaded ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            ' IncludeDebug "1" must be set before the second LoadSketch, which, unlike the first,
            ' receives the settings object.
            ProgramSettings.SetCompileProperty("IncludeDebug", "1")

            ' The debug builder is a separate object, so its build folder is reported and built on
            ' its own.
            Dim SketchBuilder2 = SketchEditor.LoadSketch(sCurrentSketchFilename, ProgramSettings)
            traceMessage(String.Format("{0}:{1} Loaded debug sketch builder ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            SketchBuilder2.AllowLibsInSketchParent = AppSettings.AllowParentLibraries
            builderMessage("Compiling debug version of '" & SketchEditor.Sketch.getName() & "' for '" & SketchEditor.SelectedBoard.BoardDesc & "'")

            If AppSettings.CompilerVerbose = True Or AppSettings.CompilerShowBuildFolder = True Then
                builderFolderMessage("Build Folder: " & SketchBuilder2.BuildPath, SketchBuilder2.BuildPath)
            End If

            ' A failed debug build is handled like a failed release build: errors are saved and
            ' False is returned.
            If (SketchBuilder2.build(True)) = False Then
                builderMessage("Debug build Failed")
                ProgramSettings.SetCompileProperty("CompilerErrors", "1")
                ProgramSettings.Save()
                Return False
            End If
            traceMessage(String.Format("{0}:{1} Build debug sketch complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            ' The debug compiler is configured from the same application settings as the release
            ' compiler.
            Dim debugcompiler As New SketchCompilerArduino
            traceMessage(String.Format("{0}:{1} Created debug arduino sketch compiler ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
            debugcompiler.StopOnError = AppSettings.CompilerStopOnError
            debugcompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
            debugcompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore


            debugcompiler.StopOnError = AppSettings.CompilerStopOnError
            debugcompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
            debugcompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore

            Dim BreakPointsJson As String = ""
            ' Debugger extensions are reloaded after the debug build and before the debug compile.
            ReloadDebuggerExtensions(BreakPointsJson)
            traceMessage(String.Format("{0}:{1} Loaded debugger extensions ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            ' The debug compile passes True as its last argument, and success records
            ' IncludesDebug and IsCompiled as "1".
            If debugcompiler.compile(SketchBuilder2, SketchBuilder2.getName(), AppSettings.CompilerVerbose, True) = True Then
                traceMessage(String.Format("{0}:{1} Debug compilation complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))


                ProgramSettings.SetCompileProperty("IncludesDebug", "1")
                ProgramSettings.SetCompileProperty("IsCompiled", "1")
                ProgramSettings.SetCompileProperty("CompilerErrors", "0")
                ProgramSettings.Save()

            Else
                ' On failure, the flags are saved before the message box, so the stored state
                ' shows the error even while the dialog is open.
                ProgramSettings.SetCompileProperty("IncludesDebug", "0")
                ProgramSettings.SetCompileProperty("CompilerErrors", "1")
                ProgramSettings.SetCompileProperty("IsCompiled", "0")
                ProgramSettings.Save()

                MsgBox("This program compiles correctly but there was a problem creating a debug version. Either the current board is not supported for debugging OR there is an error in a breakpoint." & vbCrLf & vbCrLf & "Tip: Debugging can be easily disabled by switching the tool bar configuration from 'Debug' to 'Release', alternatively use the 'Start without debugging' command." & vbCrLf & vbCrLf & "Please let us know at www.sketchworks.example if this is an unsupported board. Thank you.", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)

                Dim sDebuggerExecutable As String = ""
                Return False

            End If
        Else
            ProgramSettings.SetCompileProperty("IncludesDebug", "0")
            If AddMicroDebugPause = True Then
                ProgramSettings.SetCompileProperty("IsCompiled", "1")
            End If
            ProgramSettings.SetCompileProperty("CompilerErrors", "0")
            ProgramSettings.Save()
        End If

        ' The total duration is measured from TimeStart, so a run of twelve and a half seconds
        ' traces 12.5.
        Dim x2 As TimeSpan = DateTime.Now - TimeStart
        traceMessage(String.Format("{0}:{1} Compile Process Complete, Duration = {2} seconds ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString(), x2.TotalSeconds.ToString()))

        ' True is reached after a successful debug compile, since the release-only path returns
        ' earlier.
        Return True

    End Function
#End Region

End Class
