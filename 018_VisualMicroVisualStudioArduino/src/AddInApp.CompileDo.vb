' Builds an Arduino sketch project in the IDE. It checks expiry and the sketch path, resolves the
' selected board, and writes board, compiler and debugger options into a settings object stored
' against the sketch. Those settings are saved as a configuration section, then reopened as a
' compile section that holds the status flags IsCompiled, CompilerErrors and IncludesDebug. A
' release build and compile run first, unless a validation skip sends a debug start straight to
' the debug build. A debug build runs only for a debug start with debugging enabled, after an
' optional tutorial breakpoint on loop(). SketchEditor carries the selected board, port and sketch
' between these steps.
Imports System.Reflection
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.win32
Imports System.CodeDom.Compiler
Imports Microsoft.VisualStudio.CommandBars
Imports stdole
Imports System.Runtime.InteropServices
Imports VisualMicro
Imports Atmel.Studio.Services
Imports Atmel.Studio.Services.Interfaces
Imports Atmel.Studio.Toolchain.Interfaces
Imports Visual.Micro.BreakPointManager
Imports Visual.Micro.ConfigManager
Imports Visual.Micro.Debugger.Data
Imports Visual.Micro.Debugger.MessageHandlers
Imports Visual.Micro.AltaroBridge
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.TorneZaAPI.ManagedElf
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Utils
Imports Visual.Micro.Visual.Studio.Arduino.Personas.GrammarPersonas

Imports System.ComponentModel
Imports System.CodeDom

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Returns True only when the requested builds finish. IsDebugStartCommand is what allows a
    ''' second, debug build after the release build. Failed builds and compiles write CompilerErrors
    ''' "1" to the saved settings before returning False.
    ''' </summary>
    Private Function CompileDo(ByVal oProject As EnvDTE.Project, Optional ByVal IsDebugStartCommand As Boolean = False) As Boolean
        ' This check runs before anything else, so no settings are written and no files are
        ' touched when it fails.
        If IsExpired Then
            ShowGlobalEventCancelledDialog()
            Return False
        End If

        ' mark is the start time used for the total duration traced at the end.
        Dim mark As System.DateTime = Nothing
        mark = DateTime.Now

        ' Trace timestamps carry only minute and second, so a time of 14:05:07 appears as "5:7".
        traceMessage(String.Format("{0}:{1} Compile Started", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

        Dim buildStarts As DateTime = Now

        '--- GET FULL PATH OF PROJECT ----

        Dim sketchPath As String = Me.GetSketchFullName(oProject)
        ' An empty path from GetSketchFullName ends the compile with no message to the user.
        If (sketchPath = "") Then
            Return False
        End If

        '-------- GET BOARD SELECTED -----
        Dim BoardSelected_WorkingCopy As Board = Me.SelectedBoard(oProject)

        If BoardSelected_WorkingCopy Is Nothing Then
            builderMessage("Unable to locate configuration data for this hardware. Please confirm you are using the correct arduino ide (.exe) location or re-select the required board from the boards list")
            Return False
        End If

        '------ SAVE BOARD OPTIONS ---------------

        Dim solutionPlatform As String = GetSolutionPlatform()

        Dim vmBoardPreferences As MCUPreferencesMap = BoardSelected_WorkingCopy
        Dim configurationRuntimeFilename As String = sketchPath
        ' Settings are stored against the sketch path in a section named "Configuration." plus the
        ' solution platform, so each platform keeps its own board and debug options.
        Dim ps As ProgramSettings = New ProgramSettings(configurationRuntimeFilename, "Configuration." & solutionPlatform)

        ' The user's board option choices are copied before the recompile flags and board
        ' attributes below are written.
        CopyUserSelectedBoardOptionsToBoardPrefs(BoardSelected_WorkingCopy, oProject, ps)

        'link persistent sketch options from compiler panel with board options passed on to compiler
        vmBoardPreferences.put("vm.runtime.compiler.showwarnings", IIf(AppSettings.CompilerVerboseWarnings, "true", "false"))

        '------ SET BASE PATHS ---------------

        SketchEditor.SelectedBoard = BoardSelected_WorkingCopy
        ' The port is set before LoadSketch. The debug branch later reads SerialUploadPortName to
        ' choose a remote transport.
        SketchEditor.SerialUploadPortName = GetProjectPort(oProject)
        ' arduinoSketch is the release builder. A second builder is loaded from the compile
        ' settings for the debug build.
        Dim arduinoSketch As SketchBuilder = SketchEditor.LoadSketch(sketchPath)

        arduinoSketch.AllowLibsInSketchParent = AppSettings.AllowParentLibraries

        '------ SET CONFIGURATION RULES ---------------
        ps.Board.RemoveAll()

        Dim ReCompileLibsOnSourceMacroChange As String = GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject)
        Dim ReCompileCoreOnSourceMacroChange As String = GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject)
        Dim ReCompileLibsOnSourceMacroChange_bool As Boolean = False
        ' The local flag is True when either the libs or the core source-macro setting is "1". For
        ' example, libs "0" and core "1" gives True. This flag decides whether the code model is
        ' extracted further down.
        If (((ReCompileLibsOnSourceMacroChange = "1") Or (ReCompileCoreOnSourceMacroChange = "1"))) Then
            ReCompileLibsOnSourceMacroChange_bool = True
        End If
        ' With library optimisation off, the flag is forced False, so no code model extraction
        ' happens whatever the project says.
        If (AppSettings.CompilerOptimiseLibs = False) Then
            ReCompileLibsOnSourceMacroChange_bool = False
        End If

        ' The raw project values are stored unchanged, independent of the combined flag above.
        ps.SetCompileProperty("ReCompileCoreOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject))
        ps.SetCompileProperty("ReCompileLibsOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject))
        ps.SetCompileProperty("ReCompileLibsOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", oProject))
        ps.SetCompileProperty("ReCompileCoreOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", oProject))

        ps.SetCompileProperty("ReCompileCoreOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", oProject))
        ps.SetCompileProperty("ReCompileLibsOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", oProject))

        If IsDebugStartCommand Then
            ps.SetCompileProperty("IsDebugStart", "1")
        Else
            ps.SetCompileProperty("IsDebugStart", "0")
        End If

        '------ ADDITIONAL PREPROC ---------------
        Dim additionalProc As String = ""
        Dim projectAdditionalProcs As String = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)
        Dim configurationAdditionalProcs As String = ps.GetCompileProperty("ConfigurationAdditionalPreProcessor")

        ' Entries are joined with ";" only when both sides are non-empty. Project "A=1" and
        ' configuration "B=2" give "A=1;B=2", while an empty side leaves the other unchanged with
        ' no stray separator.
        If projectAdditionalProcs <> "" And configurationAdditionalProcs <> "" Then
            projectAdditionalProcs = projectAdditionalProcs & ";"
        End If
        projectAdditionalProcs = projectAdditionalProcs & configurationAdditionalProcs
        ' CombinedProjectAdditionalPreProcs is saved before the _DEBUG and debug extra flags are
        ' appended, so it holds only the project and configuration entries.
        ps.SetCompileProperty("CombinedProjectAdditionalPreProcs", projectAdditionalProcs)

        Dim DefineDebugConstant As String = ps.GetCompileProperty("ConfigurationDefineDebugConstant")
        Dim dbgLevel = 0
        ' TryParse leaves dbgLevel at 0 for empty or non-numeric text, so only a positive number
        ' adds a define. With "2", the list "A=1;B=2" becomes "A=1;B=2;_DEBUG=2".
        Int32.TryParse(DefineDebugConstant, dbgLevel)
        If dbgLevel > 0 Then
            If projectAdditionalProcs <> "" Then
                projectAdditionalProcs = projectAdditionalProcs & ";"
            End If
            projectAdditionalProcs = projectAdditionalProcs & "_DEBUG=" & dbgLevel.ToString
        End If

        ' The board's debug extra flags are appended only for a debug start, after any _DEBUG
        ' entry.
        If IsDebugStartCommand Then
            If Not String.IsNullOrEmpty(BoardSelected_WorkingCopy.get("vm.debug.build.extra_flags")) Then
                If Not projectAdditionalProcs = "" Then
                    projectAdditionalProcs = projectAdditionalProcs & ";"
                End If
                projectAdditionalProcs = projectAdditionalProcs & BoardSelected_WorkingCopy.get("vm.debug.build.extra_flags")
            End If
        End If
        '------ PROTOTYPES ---------------
        Dim AutoGeneratePrototypes As String = GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject)
        ps.SetCompileProperty("AutoGeneratePrototypes", AutoGeneratePrototypes)

        '----save values
        ps.SetCompileProperty("IsCompiled", "0")
        ps.SetCompileProperty("CompilerErrors", "0")

        ps.SetCompileProperty("ConfigurationName", solutionPlatform)

        ' AdditionalPreprocessor receives the fully combined list, including the _DEBUG and debug
        ' extra entries.
        ps.SetCompileProperty("AdditionalPreprocessor", projectAdditionalProcs)

        ' ExtraBuildFlags takes the board's vm.extra_flags as they stand, separate from the
        ' preprocessor list.
        ps.SetCompileProperty("ExtraBuildFlags", BoardSelected_WorkingCopy.get("vm.extra_flags"))

        '------ SET DEBUGGER RULES ---------------

        Dim debugEnabled As Boolean = False
        ' Any DebugMode other than empty or "None" turns debugging on. DebugEnabled is then stored
        ' as "1" or "0" to match.
        Dim debugMode As String = ps.GetDebugProperty("DebugMode")
        If debugMode <> "" And debugMode <> "None" Then
            debugEnabled = True
        End If

        Dim dbgValue = "0"
        If debugEnabled Then
            dbgValue = "1"
        End If

        ps.SetDebugProperty("DebugEnabled", dbgValue)

        '----debugger options 
        Dim enableBreak As String = ps.GetDebugProperty("EnableBreak")

        ' The value read from the settings is replaced by the application's default-pause setting,
        ' so the stored EnableBreak follows AppSettings. Errors while storing it are ignored.
        If (AppSettings.MicroDebugDefaultBreakPause = True) Then
            enableBreak = "1"
        Else
            enableBreak = "0"
        End If

        Try
            ps.SetDebugProperty("EnableBreak", enableBreak)
        Catch ex As Exception
        End Try
        'debug
        If DebuggerIsAutoEnabled(solutionPlatform) And IsDebugStartCommand And DebugToolEnabled = True Then
            Try
                ps.SetDebugProperty("DebugEnabled", "1")
            Catch ex As Exception
            End Try
        End If

        Dim currentSketchWillDebug As Boolean = False
        Dim currentSketchWillDebugSkip As Boolean = False

        ' currentSketchWillDebug needs all three conditions: a debug start command, the debug tool
        ' enabled, and DebugEnabled "1". ValidationSkip "1" on top of that sets
        ' currentSketchWillDebugSkip, which bypasses the release build and goes straight to the
        ' debug build.
        If (IsDebugStartCommand) And DebugToolEnabled = True Then
            If (ps.GetDebugProperty("DebugEnabled") = "1") Then
                currentSketchWillDebug = True
                If (ps.GetDebugProperty("ValidationSkip") = "1") Then
                    currentSketchWillDebugSkip = True
                End If
            Else
                currentSketchWillDebug = False
            End If
        End If

        '----save values
        ps.SetCompileProperty("StopOnError", AppSettings.CompilerStopOnError.ToString)
        ps.SetCompileProperty("OptimiseLibs", AppSettings.CompilerOptimiseLibs)
        ps.SetCompileProperty("OptimiseCore", AppSettings.CompilerOptimiseCore)

        ' BuildPath records the release builder's build folder.
        ps.SetCompileProperty("BuildPath", arduinoSketch.BuildPath)

        'lets remember where everthing is :-)
        ps.SetPlatformProperty("Name", SketchEditor.SelectedBoard.Mcuapp.getName())
        ps.SetPlatformProperty("Package", SketchEditor.SelectedBoard.TargetPackage.getName)
        ps.SetPlatformProperty("Platform", SketchEditor.SelectedBoard.TargetPlatform.getName)
        ps.SetPlatformProperty("Architecture", SketchEditor.SelectedBoard.ArchitectureName)
        'store the name of debugger info for vmdebugger to use more peristent than command line (needed because of solution per config)
        ps.SetBoardProperty("debug.tool", BoardSelected_WorkingCopy.get("debug.tool"))

        ps.SetBoardProperty("Name", SketchEditor.SelectedBoard.BoardName)
        ps.SetBoardProperty("Description", SketchEditor.SelectedBoard.BoardDesc)
        ps.SetBoardProperty("CoreFolder", SketchEditor.SelectedBoard.CoreFolder)
        ps.SetBoardProperty("VariantFullPath", SketchEditor.SelectedBoard.boardVariantFullPath)
        ps.SetBoardProperty("McuIdePath", SketchEditor.SelectedBoard.Mcuapp.IdePath)
        ps.SetBoardProperty("McuSketchBookPath", SketchEditor.SelectedBoard.Mcuapp.getSketchbookPath)
        ' ToXmlAttributes writes the board's attributes into ps.Board. That section was emptied by
        ' RemoveAll earlier, so attributes from a previously selected board do not linger.
        SketchEditor.SelectedBoard.ToXmlAttributes(ps.Board)

        ' This first Save persists the configuration section before the compile copy is made.
        ps.Save()

        traceMessage(String.Format("{0}:{1} Runtime settings saved ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))
        If AppSettings.CompilerShowBuildProperties Then
            CompilerOutputWindowPane.OutputString("Board Properties" & System.Environment.NewLine)
            CompilerOutputWindowPane.OutputString(SketchEditor.SelectedBoard.OriginalDefinition & System.Environment.NewLine)
        End If
        '------ FINALLY WE CAN COMPILE ---------------------------

        ps.SaveAsType("Compile")
        ps = New ProgramSettings(configurationRuntimeFilename, "Compile")
        ' The status flags start at not compiled, no errors and no debug. They are saved before
        ' any build starts, so a build that stops early never leaves an earlier success showing.
        ps.SetCompileProperty("IncludeDebug", "0")
        ps.SetCompileProperty("IncludesDebug", "0")
        ps.SetCompileProperty("IsCompiled", "0")
        ps.SetCompileProperty("CompilerErrors", "0")

        'extract code model info when source macro changes require libraries to be recompiled
        ps.SetCompileProperty("SketchName", SketchEditor.Sketch.getName)

        Try
            Dim codeProps = ps.VCCodeMacros

            ' Stored code macros are cleared on every compile, even when no extraction
            ' follows, so old macros never carry over. Any exception in this block is reported
            ' and ends the compile with False.
            codeProps.RemoveAll()
            ' Extraction runs only when the combined recompile flag survived the library
            ' optimisation check. Its duration is traced in seconds.
            If ReCompileLibsOnSourceMacroChange_bool Then
                Dim code_start As New DateTime
                code_start = DateTime.Now
                AddInSketchDebugInfo.ExtractFileCodeModel(_applicationObject, ps, oProject)

                Dim code_ends As TimeSpan = DateTime.Now - code_start
                traceMessage("Extract code model took (secs): " & code_ends.TotalSeconds.ToString)
            End If
        Catch ex As Exception
            builderMessage("Unable to extract code model: " & ex.Message)
            Return False
        End Try

        ps.Save()

        traceMessage(String.Format("{0}:{1} Compile settings saved ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

        ' The release builder is given the compile settings, so its build sees the flags just
        ' saved.
        arduinoSketch.ProgramSettings = ps

        ''compile - runtime build
        If Not currentSketchWillDebugSkip Then
            ' Without the debug tool, when Helper.RandomCanDo returns True, two messages are
            ' printed and the build pauses for four seconds before it starts.
            If (DebugToolEnabled = False) AndAlso Helper.RandomCanDo() Then
                builderMessage("This build would be faster if you upgraded to Sketchwright Gold Edition + USB debugger http://www.sketchwright.example ")
                builderMessage("Please wait ...")
                Thread.Sleep(4000)
            End If

            builderMessage("Compiling '" & SketchEditor.Sketch.getName & "' for '" & SketchEditor.SelectedBoard.BoardDesc & "'")

            If AppSettings.CompilerVerbose Or AppSettings.CompilerShowBuildFolder Then
                builderFolderMessage("Build Folder: " & arduinoSketch.BuildPath, arduinoSketch.BuildPath)
            End If

            ' build(True) prepares the sketch. A False result marks CompilerErrors "1" and returns
            ' before any compiler is created.
            If arduinoSketch.build(True) = False Then
                builderMessage("Build Failed")
                ps.SetCompileProperty("CompilerErrors", "1")
                ps.Save()
                Return False
            End If

            traceMessage(String.Format("{0}:{1} Release build complete ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            ' IntelliSense is refreshed from the built sketch before compiling. A missing board
            ' preference set after this ends the compile with False. An exception from that check
            ' is ignored, and the compile continues.
            RefreshIntellisenseOfSketch(oProject, arduinoSketch)
            Try
                If SketchEditor.getBoardPreferences() Is Nothing Then
                    Return False
                End If
            Catch ex As Exception
            End Try
            traceMessage(String.Format("{0}:{1} Sketch intellisense force refresh complete ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))
            ' The preprocessor summary needs PdePreProcessor to be present and verbose output to
            ' be on.
            If arduinoSketch.PdePreProcessor IsNot Nothing Then
                If AppSettings.CompilerVerbose Then
                    CompilerOutputWindowPane.OutputString("Summary: Header=" & arduinoSketch.PdePreProcessor.headerCount.ToString & " Prototypes=" & arduinoSketch.PdePreProcessor.prototypeCount.ToString & " Imports=" & arduinoSketch.PdePreProcessor.programImports.Count.ToString & System.Environment.NewLine)
                End If
            End If

            ' The compiler options mirror the application settings. This compile passes False as
            ' its last argument, where the debug compile below passes True.
            Dim myCompiler As SketchCompilerArduino = New SketchCompilerArduino()
            traceMessage(String.Format("{0}:{1} Arduino compiler created ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            myCompiler.StopOnError = AppSettings.CompilerStopOnError
            myCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
            myCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore

            Dim compilerRuns As Boolean
            compilerRuns = myCompiler.compile(arduinoSketch, arduinoSketch.getName(), AppSettings.CompilerVerbose, False)

            If compilerRuns Then
                Try
                    ' When the project's OutputDirectory for this platform differs from the
                    ' project folder, compared case-insensitively, the output is copied there. Any
                    ' failure in that copy is ignored and does not fail the compile.
                    Dim pHandle As IProjectHandle = oProject.Object
                    Dim outputDirectory As String = pHandle.GetProperty("OutputDirectory", solutionPlatform)
                    Dim outputDirectoryInfo As DirectoryInfo = New DirectoryInfo(outputDirectory)
                    If Not pHandle.ProjectFolder.ToLower = outputDirectory.ToLower Then
                        arduinoSketch.CopyOutputToFinalBuildFolder(outputDirectoryInfo)
                    End If
                Catch ex As Exception
                End Try
                traceMessage(String.Format("{0}:{1} Release compile completed ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

                ' Without debugging, the release compile is the final result: the status is saved
                ' as compiled with no errors, and True is returned. When debugging is requested,
                ' execution falls through to the debug build without saving here.
                If currentSketchWillDebug = False Then
                    ps.SetCompileProperty("IncludesDebug", "0")
                    ps.SetCompileProperty("IsCompiled", "1")
                    ps.SetCompileProperty("CompilerErrors", "0")
                    ps.Save()
                    traceMessage(String.Format("{0}:{1} Exiting release compilation ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))
                    Return True
                End If
            Else
                ' A failed release compile saves CompilerErrors "1" and returns False, so the
                ' debug build never runs on a sketch that does not compile.
                ps.SetCompileProperty("IncludesDebug", "0")
                ps.SetCompileProperty("IsCompiled", "0")
                ps.SetCompileProperty("CompilerErrors", "1")
                ps.SetCompileProperty("SketchName", SketchEditor.Sketch.getName)
                ps.Save()

                Return False
            End If
        End If

        '------ DEBUG BUILD (if required) ---------------------------

        If currentSketchWillDebug Then
            ' With no RemotePort configured and a serial port known, a port name with a "." after
            ' its first character switches an empty, "HardwareSerial" or "Auto" transport to
            ' "Bridge". "a.b" has IndexOf 1 and switches. "COM3" gives -1 and a name starting with
            ' "." gives 0, so neither switches.
            If String.IsNullOrEmpty(ps.GetDebugProperty("RemotePort")) And SketchEditor.SerialUploadPortName <> "" Then
                Dim remotePortTransport = ps.GetDebugProperty("RemotePortTransport")
                If (String.IsNullOrEmpty(remotePortTransport) Or _
                   remotePortTransport = "HardwareSerial" Or _
                   remotePortTransport = "Auto") AndAlso SketchEditor.SerialUploadPortName.IndexOf(".") > 0 Then
                    ps.SetDebugProperty("RemotePortTransport", "Bridge")
                End If
            End If
            traceMessage(String.Format("{0}:{1} Debug build begin ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            'Show tutorial breakpoint messages

            Try

                ' The tutorial breakpoint is added only when all three settings are on and the
                ' solution has no breakpoints yet. Any exception in this block is swallowed, so it
                ' never stops the debug build.
                If AppSettings.DebuggerAutoCreateTracePoint And AppSettings.MicroTutorialMode And AppSettings.DebuggerAutoEnable Then
                    Dim dbg As Debugger2 = _applicationObject.Debugger
                    If dbg.Breakpoints.Count = 0 Then

                        Dim loopIndex As Integer = -1
                        Dim lines As String() = File.ReadAllLines(sketchPath)
                        Dim cnt As Integer = 0
                        For Each line As String In lines
                            ' Spaces and tabs are stripped before matching, so "void  loop( )"
                            ' matches, but only at the start of a line. The first match wins.
                            If line.Replace(" ", "").Replace(ControlChars.Tab, "").IndexOf("voidloop(") = 0 Then
                                ' cnt is zero-based and Breakpoints.Add takes a one-based line, so
                                ' a loop on the third line gives cnt 2 and loopIndex 3.
                                loopIndex = cnt + 1
                                Exit For
                            End If
                            cnt += 1
                        Next

                        ' loopIndex stays -1 when no loop line is found. In that case no
                        ' breakpoint is added, although the messages below are still printed.
                        If loopIndex > -1 Then
                            Dim bpt As EnvDTE.Breakpoints
                            Dim dbgHitCounterEnabled = AppSettings.DebuggerAutoCreateHitCounterEnabled
                            Dim dbgHitCounterFrequency As Integer = AppSettings.DebuggerAutoCreateHitCountFrequency
                            ' A hit count frequency of zero falls back to 250.
                            If dbgHitCounterFrequency = 0 Then dbgHitCounterFrequency = 250

                            ' The four Add calls cover each pairing of a condition or none with a
                            ' "multiple" hit count at the chosen frequency or none. An empty
                            ' condition is replaced by a default that holds whenever millis() is
                            ' positive.
                            If AppSettings.DebuggerAutoCreateTracePointConditionEnabled Then
                                Dim dbgCondition = AppSettings.DebuggerAutoCreateTracePointConditionalExpression
                                If String.IsNullOrEmpty(dbgCondition) Then dbgCondition = "millis()>0 || millis()>1"
                                If Not dbgHitCounterEnabled Then
                                    bpt = dbg.Breakpoints.Add("", sketchPath, loopIndex, 1, dbgCondition, _
                                        dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, _
                                        dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    bpt = dbg.Breakpoints.Add("", sketchPath, loopIndex, 1, dbgCondition, _
                                       dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", dbgHitCounterFrequency, _
                                       dbgHitCountType.dbgHitCountTypeMultiple)
                                End If
                            Else
                                If Not dbgHitCounterEnabled Then
                                    bpt = dbg.Breakpoints.Add("", sketchPath, loopIndex, 1, "", _
                                       dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, _
                                       dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    bpt = dbg.Breakpoints.Add("", sketchPath, loopIndex, 1, "", _
                                       dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", dbgHitCounterFrequency, _
                                       dbgHitCountType.dbgHitCountTypeMultiple)
                                End If
                            End If

                            ' Item(1) is the first breakpoint in the collection returned by Add.
                            Dim bp As EnvDTE80.Breakpoint2 = bpt.Item(1)

                            ' Setting a message with BreakWhenHit True makes the tracepoint log
                            ' the text and still stop execution. An empty message falls back to
                            ' the built-in tutorial text.
                            If AppSettings.DebuggerAutoCreateTracePointMessageEnabled Then
                                Dim dbgMessage = AppSettings.DebuggerAutoCreateTracePointMessage
                                If String.IsNullOrEmpty(dbgMessage) Then dbgMessage = "  Millis is currently {millis()}." & ControlChars.CrLf & "  " & ControlChars.CrLf & "    Press F5 to continue." & ControlChars.CrLf & "    Press Ctrl+F5 to stop debugging or close/stop the Serial Monitor" & ControlChars.CrLf & "  " & ControlChars.CrLf & "    The code is stopped at the start of the loop() function, where you see a red dot." & ControlChars.CrLf & "    The red dot is a ‘breakpoint’." & ControlChars.CrLf & "    This breakpoint is automatically set by Sketchwright to demonstrate the Arduino debugger." & ControlChars.CrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & ControlChars.CrLf & "    Read more about the Sketchwright debugger at http://www.sketchwright.example/page/Debugging-for-Arduino.aspx" & ControlChars.CrLf & "    Take some time to learn about debugging, it’s worth it!" & ControlChars.CrLf & "    To switch the demo breakpoint and other tips off, deselect Sketchwright>Tutorial Mode." & ControlChars.CrLf
                                bp.Message = dbgMessage
                                bp.BreakWhenHit = True
                            End If

                        End If
                        builderMessage("-")
                        builderMessage("An example debugger breakpoint has been created.")
                        builderMessage("To switch the demo breakpoint off, deselect Tools>Sketchwright>Tutorial Mode.")
                        ' The pause keeps the tutorial messages visible before the debug build
                        ' output follows.
                        Thread.Sleep(2000)
                    End If
                End If
            Catch ex As Exception

            End Try

            ' This notice appears when debugging came from automatic enabling rather than from
            ' DebugMode, that is, when debugEnabled was False.
            If DebuggerIsAutoEnabled(solutionPlatform) And debugEnabled = False And AppSettings.MicroTutorialMode Then
                builderMessage(".")
                builderMessage("Tutorial Mode")
                builderMessage(".")
                builderMessage("The usb debugger has been activated in 'Automatic Debugging' mode. Switch off this feature? Untick 'Tools>Sketchwright>Automatic Debugging'")
                builderMessage("Any one of the following will stop the debugger:- Ctrl+F5, the blue square on the serial port tool bar, untick 'Connect', building the project.")
                builderMessage(".")
            End If

            ' The breakpoints are loaded after the tutorial step, so a breakpoint just added there
            ' is already in the IDE when this runs.
            Dim bpm As BreakPointManager.BreakPointManager = AddInSketchDebugInfo.GetSketchBreakPoints(_applicationObject, ps, oProject)
            traceMessage(String.Format("{0}:{1} Breakpoints loaded ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            ' IncludeDebug is set to "1" before the debug builder is loaded from ps. The release
            ' builder was created while it was "0".
            ps.SetCompileProperty("IncludeDebug", "1")

            '------------------------   debug compile
            Dim debug_arduinoSketch As SketchBuilder = SketchEditor.LoadSketch(sketchPath, ps)
            traceMessage(String.Format("{0}:{1} Loaded debug sketch builder ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))
            debug_arduinoSketch.AllowLibsInSketchParent = AppSettings.AllowParentLibraries

            builderMessage("Compiling debug version of '" & SketchEditor.Sketch.getName & "' for '" & SketchEditor.SelectedBoard.BoardDesc & "'")

            If (AppSettings.CompilerVerbose Or AppSettings.CompilerShowBuildFolder) Then
                builderFolderMessage("Build Folder: " & debug_arduinoSketch.BuildPath, debug_arduinoSketch.BuildPath)
            End If

            ' A failed debug build saves CompilerErrors "1". Unlike a release failure, it leaves
            ' IsCompiled unchanged here.
            If Not debug_arduinoSketch.build(True) Then
                builderMessage("Debug build Failed")
                ps.SetCompileProperty("CompilerErrors", "1")
                ps.Save()
                Return False
            End If

            traceMessage(String.Format("{0}:{1} Build debug sketch complete ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            Dim debugCompiler As SketchCompilerArduino = New SketchCompilerArduino()
            traceMessage(String.Format("{0}:{1} Created debug arduino sketch compiler ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            debugCompiler.StopOnError = AppSettings.CompilerStopOnError
            debugCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
            debugCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore

            debugCompiler.StopOnError = AppSettings.CompilerStopOnError
            debugCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
            debugCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore

            Dim Errors = ""
            ' The debugger extensions are reloaded right before the debug compile. The Errors text
            ' this call fills is not examined here.
            ReloadDebuggerExtensions(Errors)
            traceMessage(String.Format("{0}:{1} Loaded debugger extensions ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            ' A failed debug compile records no debug output and not compiled, shows a message
            ' box, and returns False even though the release compile succeeded.
            If debugCompiler.compile(debug_arduinoSketch, debug_arduinoSketch.getName(), AppSettings.CompilerVerbose, True) = False Then
                ps.SetCompileProperty("IncludesDebug", "0")
                ps.SetCompileProperty("CompilerErrors", "1")
                ps.SetCompileProperty("IsCompiled", "0")
                ps.Save()
                MsgBox("This program compiles correctly but there was a problem creating a debug version. Either the current board is not supported for debugging OR there is an error in a breakpoint." & ControlChars.CrLf & ControlChars.CrLf & "Tip: Debugging can be easily disabled by switching the tool bar configuration from 'Debug' to 'Release', alternatively use the 'Start without debugging' command." & ControlChars.CrLf & ControlChars.CrLf & "Please let us know at www.sketchwright.example if this is an unsupported board. Thank you.", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Dim err As String = ""
                Return False
            End If
            traceMessage(String.Format("{0}:{1} Debug compilation complete ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))

            ' Only a successful debug compile sets both IncludesDebug and IsCompiled to "1".
            ps.SetCompileProperty("IncludesDebug", "1")
            ps.SetCompileProperty("IsCompiled", "1")
            ps.SetCompileProperty("CompilerErrors", "0")
            ps.Save()

            'no debug
        Else
            ' This branch records no debug output and sets IsCompiled only when the validation
            ' skip flag is on.
            ps.SetCompileProperty("IncludesDebug", "0")
            If currentSketchWillDebugSkip Then
                ps.SetCompileProperty("IsCompiled", "1")
            End If
            ps.SetCompileProperty("CompilerErrors", "0")
            ps.Save()
        End If

        Dim ts As New TimeSpan
        ' The duration runs from the start mark and covers both builds and any pauses on the way.
        ts = DateTime.Now - mark
        traceMessage(String.Format("{0}:{1} Compile Process Complete, Duration = {2} seconds ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString, ts.TotalSeconds.ToString))

        Return True
    End Function

End Class
