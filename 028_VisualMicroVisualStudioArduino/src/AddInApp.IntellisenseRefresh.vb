Imports System.IO
Imports Debugger = EnvDTE80.Debugger2
Imports Process = EnvDTE.Process
Imports EnvDTE

Imports System.Management

Imports ConditionEvaluator

Imports Microsoft.VisualStudio.OLE.Interop
Imports Microsoft.VisualStudio.Shell.Interop

Imports System.ComponentModel.Design
Imports Microsoft.VisualStudio.Shell

Imports Microsoft.VisualStudio.CommandBars
Imports System.Runtime.InteropServices

Imports Microsoft.VisualStudio.VCProjectEngine

Imports Visual.Micro.FlatTabControl
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.McuUtils
Imports Visual.Micro.Utils
Imports Visual.Micro.Debugger.Data.Extensions

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Takes the project as a late-bound Object plus an optional builder. Passing Nothing for sk
    ''' means a fresh builder is created for intellisense; passing a builder marks the run as a
    ''' compile or upload. A Nothing project ends the call at once.
    ''' </summary>
    Private Sub _RefreshIntellisenseOfSketch(ByVal oProject As Object, ByVal sk As SketchBuilder)
        If oProject Is Nothing Then Return
        ' The pending-refresh flag is cleared before any of the early returns below, so a refresh
        ' that stops part way still leaves it cleared.
        ProjectIntelliRefreshRequired = False
        traceMessage("Intellisense: Refresh for project")

        'Is this a (top level) compile (compile or upload)
        Dim buildingYES As Boolean = sk IsNot Nothing 'building is false when generating intellisense... even though it can take some time...
        If IsShuttingDown Then Return
        If IsShuttingDown Then Return

        Try
            ' IsDisposed is resolved late-bound on the project object; if the object lacks that
            ' member, the exception is ignored and the refresh goes on.
            Try
                If oProject.IsDisposed Then Return
            Catch ex As Exception
            End Try

            Dim vMProject As TorveZaProject = Nothing
            Try
                ' Wraps the IDE project. Any failure leaves vMProject as Nothing and the method
                ' returns, as it also does when no master sketch file name is found.
                vMProject = TorveZaProject.VMProject(oProject, AppObject)

            Catch ex As Exception

            End Try
            If vMProject Is Nothing Then Return

            Dim masterCodeSketchFilename As String = ""
            Try
                masterCodeSketchFilename = vMProject.GetMasterSketchFileFullName
            Catch ex As Exception
            End Try
            If masterCodeSketchFilename = "" Then Return

            Dim targetBoard As Board = Nothing
            Try
                ' A board lookup that throws is treated the same as no board, leaving targetBoard
                ' as Nothing.
                targetBoard = SelectedBoard(oProject)
            Catch ex As Exception
            End Try
            If IsShuttingDown Then Return

            ' With no board, help text goes to the compiler pane and
            ' HasDisplayedInvalidBoardWarning is set; the expected-board lines appear only when a
            ' missing board name was recorded. The next run that finds a board clears the flag and
            ' resets the pane once, so the warning stays visible until then.
            If targetBoard Is Nothing Then
                CompilerWindowPaneActivate()
                HasDisplayedInvalidBoardWarning = True
                builderMessage("- Nimbus Tools -")
                builderMessage("Intellisense was unable to find a board package.")
                If Not String.IsNullOrWhiteSpace(LastSelectedMissingBoardName) Then
                    builderMessage("Please install the board or select a different board from the tool bar or vMicro menu.")
                    builderMessage(String.Format("The expected board was '{0}'.", LastSelectedMissingBoardName))
                End If
                builderMessage("  To install hardware package(s) using 'Manage Boards', or configure an older Arduino 1x IDE location.")
                builderMessage("     example: install the 'AVR' package for 'Arduino Uno' and 'Mega' boards, or see the auto discovery list at the top of board manager for other suggestions.")
                builderMessage("Documentation can be found here https://www.nimbus.example/page/User-Guide.aspx")
                Return
            ElseIf HasDisplayedInvalidBoardWarning Then 'show warning until we see a valid channel
                HasDisplayedInvalidBoardWarning = False
                CompilerWindowPaneReset()
            End If

            targetBoard.LoadDiscoverersIfRequired()

            ' The header name comes from the sketch folder, and a master file inside a folder
            ' named src (any case) uses the parent folder instead. For C:\work\Blink\src\Blink.cpp
            ' the name is .Blink.vsarduino; a folder-only project always uses .vsarduino. The .h
            ' extension is appended later.
            Dim _masterFile As FileInfo = New FileInfo(masterCodeSketchFilename)
            Dim sketchRoot As DirectoryInfo = _masterFile.Directory
            If sketchRoot.Name.ToLower() = "src" Then
                sketchRoot = sketchRoot.Parent
            End If

            Dim projectFile As FileInfo = New FileInfo(vMProject.FullName)
            Dim preProcessoHeaderName As String = "." + sketchRoot.Name + ".vsarduino"
            If vMProject.IsFolderOnly Then preProcessoHeaderName = ".vsarduino"

            If IsShuttingDown Then Return
            ' From here on sk is never Nothing, which every later use of sk relies on.
            If sk Is Nothing Then
                sk = getNewSketchBuilder(oProject)
                If IsShuttingDown Then Return
            End If
            ' Board.txt values and the user's board option choices are copied into the board
            ' preferences before any property below is read; either copy may fail without stopping
            ' the refresh.
            Try
                CopyBoardTXTIntoPrefs(False, masterCodeSketchFilename, targetBoard, sk.Editor)
            Catch ex As Exception
            End Try
            If IsShuttingDown Then Return
            Try
                CopyUserSelectedBoardOptionsToBoardPrefs(targetBoard, oProject, Nothing)
            Catch ex As Exception
            End Try
            If IsShuttingDown Then Return
            Dim debugVariant As String = ""
            ' A debug variant exists only when debug.tool names something other than empty, auto,
            ' universal, no_debug or dbg_external. The variant is then the board property whose
            ' key is the tool value itself, so debug.tool=x reads property x.
            Dim debugTool As String = targetBoard.[get]("debug.tool")
            If Not debugTool = "" And Not debugTool = "auto" And Not debugTool = "universal" And Not debugTool = "no_debug" And Not debugTool = "dbg_external" Then
                debugVariant = targetBoard.[get](debugTool)
            End If

            Try
                ' NowInDebug is True when there is no debug listener or the listener is not in
                ' debug mode. Only then is the status bar replaced with the project, board and any
                ' debug variant, so a running debug session keeps its own status text.
                Dim NowInDebug As Boolean = True
                If Not ActiveDebugListener Is Nothing Then
                    NowInDebug = Not ActiveDebugListener.InDebugMode
                End If
                If NowInDebug Then
                    Dim StatusBarText As String = "Project '" & vMProject.Name & "' on board '" & targetBoard.BoardDescPretty & "'"
                    If Not debugVariant = "" Then StatusBarText = StatusBarText & "  (" & debugVariant & ")"
                    Helper.VSPackage.StatusBarText = StatusBarText
                End If
            Catch ex As Exception

            End Try


            Try
                ' A builder without a pde preprocessor is first checked with an intellisense-only
                ' build. A False result stops the refresh, but an exception only prints a message
                ' and the method continues.
                If sk.pdePreProcessor Is Nothing Then
                    Dim builds As Boolean = sk.buildForIntellisenseOnly(True)
                    If Not builds Then
                        If IsShuttingDown Then Return
                        builderMessage("Build validation failed for sketch '" + sk.getName + "'")
                        Return
                    End If
                End If
            Catch ex As Exception
                If IsShuttingDown Then Return
                builderMessage("Build validation failed for sketch '" + sk.getName + "': " + ex.Message + " Ide=" + targetBoard.Mcuapp.getCaption)
            End Try

            Try
                ' For a board with a named debug tool, every breakpoint known to the debugger
                ' whose message contains the built-in tutorial text is deleted, after the sketch
                ' breakpoints are loaded into a fresh Upload settings object. Any failure here is
                ' ignored.
                If Not debugTool = "" And Not debugTool = "auto" And Not debugTool = "universal" And Not debugTool = "no_debug" And Not debugTool = "dbg_external" Then
                    Dim vsDebugger As EnvDTE80.Debugger2 = CType(_applicationObject.Debugger, EnvDTE80.Debugger2)

                    Dim programSettingsBp As New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Upload")
                    AddInSketchDebugInfo.GetSketchBreakPoints(_applicationObject, programSettingsBp, oProject)
                    For Each currentBreakpoint As EnvDTE80.Breakpoint2 In vsDebugger.Breakpoints
                        ' will delete all Breakpoint messages in any sketch that contains this particular string
                        If currentBreakpoint.Message.Contains("    This tutorial debug trace point prints a message every 250ms" & vbCrLf &
                            "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf &
                            "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf &
                            "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf &
                            "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf &
                            "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf &
                            "    This breakpoint is automatically set by Visual Micro to demonstrate the Arduino debugger." & vbCrLf &
                            "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf &
                            "    Read more about the Visual Micro debugger at https://www.lanroren.com/page/Debugging-for-Arduino.aspx" & vbCrLf &
                            "    Take some time to learn about debugging, it’s worth it!" & vbCrLf &
                            "    To switch the demo breakpoint and other tips off, deselect Visual Micro>General>Tutorial Mode." & vbCrLf &
                            "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'") Then
                            currentBreakpoint.Delete()
                        End If
                    Next

                End If
            Catch
            End Try

            ' When src-library compatibility is on, the builder receives the project's local
            ' library paths. A failure here ends the refresh, with details printed only when
            ' exception tracing is enabled.
            If SketchBase.CompatibilitySupportSrcLibraries Then
                Try
                    'As of version 1.43 we have a new library include relationship.
                    'The method of extracting this from IDE.Build 1.6.6 is
                    'to build the sketch with .builder verbose on and then redirect the include paths intanciated by each library in to the log output.

                    'As we do not use the builder for debugging and uploading (for many reasons) it falls to us to ensure that we set the include paths for each project too.

                    'The method we will choose to instantiate the library include paths for a sketch will be to attempt to recognise the library pattern from the sketch source code include references.
                    'We will need to locate any and all known library locations (including the local src folder and hardware\libx) and instantiate the include paths of the library in order to add it to the sketch
                    sk.LocalSketchLibraryPathList = GetLocalSketchLibraryPaths(oProject)
                Catch ex As Exception
                    If AppSettings.ExceptionsTraceEnabled Then builderMessage("App Exceptions Trace: Project used library paths discovery" + vbCrLf + ex.ToString)
                    Return
                End Try
            End If
            ' Every later step reads SketchEditor.getBoardPreferences, so without preferences the
            ' refresh stops after telling the user in the output pane.
            If SketchEditor.getBoardPreferences Is Nothing Then
                CompilerOutputWindowPane.OutputString("Nimbus Tools found a missing or redundant board/ide selection" + Environment.NewLine)
                CompilerOutputWindowPane.OutputString("Please ensure a valid micro-controller application and board are selected" + Environment.NewLine)

                Return
            End If

            ' Later reads of SketchEditor.ActiveBuilder see the builder used for this refresh.
            SketchEditor.ActiveBuilder = sk

            If IsShuttingDown Then Return

            Dim vb As Boolean = False
            ' Verbose output is considered only for a builder that already has a pde preprocessor,
            ' and only when the run is not a compile or upload.
            If sk.pdePreProcessor IsNot Nothing Then vb = AppSettings.CompilerVerbose And Not buildingYES


            ' Project-based sketches migrate an older fixed-name subfolder. When that folder
            ' exists and the new one does not, its stale header is removed from the project and
            ' from disk, the folder is renamed to the new name, any leftover old tree is deleted
            ' and the project is refreshed. Each of these steps swallows its own errors.
            Dim folderInfo As New DirectoryInfo(projectFile.Directory.FullName & "\" & VMICRO_ProjectFolderName(vMProject))
            If Not vMProject.IsFolderOnly Then
                Dim cFolderInfo As New DirectoryInfo(projectFile.Directory.FullName + "\Visual Micro")
                If cFolderInfo.Exists Then
                    'cleanup - as of version 1.9.1 the old project sub folder is renamed, remove this tree insert the new and reload the project
                    If Not folderInfo.Exists Then
                        Try
                            Dim oldItem As ProjectItem = FindProjectItem(oProject, IO.Path.Combine(cFolderInfo.FullName, preProcessoHeaderName & ".h"))
                            If oldItem IsNot Nothing Then oldItem.Remove()
                            Try
                                ' Clears a read-only attribute so the delete below can succeed.
                                IO.File.SetAttributes(IO.Path.Combine(cFolderInfo.FullName, preProcessoHeaderName & ".h"), IO.FileAttributes.Normal)
                            Catch
                            End Try
                            IO.File.Delete(IO.Path.Combine(cFolderInfo.FullName, preProcessoHeaderName & ".h"))
                        Catch
                        End Try
                        Try
                            Microsoft.VisualBasic.FileIO.FileSystem.RenameDirectory(cFolderInfo.FullName, folderInfo.Name)
                            Dim oldname As String = cFolderInfo.FullName
                            cFolderInfo = Nothing
                            Try
                                If Directory.Exists(oldname) Then Directory.Delete(oldname, True)
                            Catch
                            End Try
                            oProject.Refresh()
                        Catch
                        End Try
                    End If
                End If
                If IsShuttingDown Then Return
            End If

            ' A new DirectoryInfo is built because the earlier instance keeps the Exists value it
            ' read before the rename.
            folderInfo = New DirectoryInfo(projectFile.Directory.FullName & "\" & VMICRO_ProjectFolderName(vMProject))
            Try
                ' The header folder must exist before the file is written; if it cannot be
                ' created, the user is told and the refresh stops.
                If Not folderInfo.Exists Then folderInfo.Create()
            Catch ex As Exception
                MsgBox("Unable to create folder: " + folderInfo.FullName)
                Return
            End Try

            'write the preprocesso to a header file

            Dim preprocessoFullPath As String = folderInfo.FullName & "\" & preProcessoHeaderName & ".h"

            Dim preprocessoInfo As FileInfo = New FileInfo(preprocessoFullPath)
            If Not vMProject.IsFolderOnly Then
                Try
                    ' When the header is not yet in the subfolder, an older copy at the project
                    ' root is made writable and deleted, and its project item is removed, so the
                    ' project does not list two headers.
                    If Not preprocessoInfo.Exists Then
                        Dim oldPreprocessoFullPath As String = projectFile.Directory.FullName + "\" + preProcessoHeaderName + ".h"
                        Dim oldPreprocessoInfo As FileInfo = New FileInfo(oldPreprocessoFullPath)
                        If oldPreprocessoInfo.Exists Then
                            oldPreprocessoInfo.Attributes = IO.FileAttributes.Normal
                            oldPreprocessoInfo.Delete()
                        End If
                        Dim piOld As ProjectItem = FindProjectItem(oProject, oldPreprocessoFullPath)
                        If piOld IsNot Nothing Then piOld.Remove()
                        piOld = Nothing
                    End If
                Catch ex As Exception
                End Try
            End If

            ' The header is assembled in memory in a fixed order: banner, the _VMICRO_INTELLISENSE
            ' block and _VSARDUINO_H_ guard, defines, diagnostic suppressions, platform text, the
            ' optional pre-fix header, core and variant includes, core redefines, the optional fix
            ' header, sketch includes and the two closing #endif lines.
            Dim sourceCodeWriter As New StringWriter()
            sourceCodeWriter.WriteLine("/* ")
            sourceCodeWriter.WriteLine(vbTab & "Editor: https://www.nimbus.example/")
            sourceCodeWriter.WriteLine(vbTab & vbTab & vbTab & "This file is for intellisense purpose only.")
            sourceCodeWriter.WriteLine(vbTab & vbTab & vbTab & "Nimbus Tools (and the arduino ide) ignore this code during compilation. This code is automatically maintained by Nimbus Tools, manual changes to this file will be overwritten")
            sourceCodeWriter.WriteLine(vbTab & vbTab & vbTab & "The contents of the _vm sub folder can be deleted prior to publishing a project")
            sourceCodeWriter.WriteLine(vbTab & vbTab & vbTab & "All non-arduino files created by Nimbus Tools and all visual studio project or solution files can be freely deleted and are not required to compile a sketch (do not delete your own code!).")
            sourceCodeWriter.WriteLine(vbTab & vbTab & vbTab & "Note: debugger breakpoints are stored in '.sln' or '.asln' files, knowledge of last uploaded breakpoints is stored in the upload.vmps.xml file. Both files are required to continue a previous debug session without needing to compile and upload again")
            sourceCodeWriter.WriteLine(vbTab)
            ' Board, platform and package names are part of the text, so switching boards always
            ' changes the content and forces a rewrite even when the defines match.
            sourceCodeWriter.WriteLine(vbTab & "Hardware: " + targetBoard.BoardDescPretty + ", Platform=" + targetBoard.TargetPlatform.Name + ", Package=" + targetBoard.TargetPackage.getName)
            sourceCodeWriter.WriteLine("*/")
            sourceCodeWriter.WriteLine()
            sourceCodeWriter.WriteLine("#if defined(_VMICRO_INTELLISENSE)")
            sourceCodeWriter.WriteLine()

            sourceCodeWriter.WriteLine("#ifndef _VSARDUINO_H_")
            sourceCodeWriter.WriteLine("#define _VSARDUINO_H_")

            ' Collects entries in NAME or NAME=VALUE form. Later steps add to it, and it is
            ' written both into the header and into the project settings.
            Dim preprocessorDefines As List(Of String) = New List(Of String)()

            ' Try to leave at least the MCU define in even if we do some weird
            ' replacements of the board.mcu value (To speed up intellisense)
            If Not targetBoard.PropertyValue("build.mcu").IndexOf("-") > -1 Then
                ' If the MCU value contains the family then use that
                ' (standard arduino ide setup)
                Dim arch As String
                ' A hyphenated architecture name falls back to the build.arch property.
                If targetBoard.ArchitectureName.IndexOf("-") > -1 Then
                    'if arch contains a - hyphen then it cannot be used as a preprocessordefine name
                    arch = targetBoard.[get]("build.arch")
                Else
                    arch = targetBoard.ArchitectureName
                End If
                If arch.IndexOf("-") <= -1 Then
                    Try
                        If arch.IndexOf(" ") = -1 And arch.IndexOf("(") = -1 And arch.IndexOf(" ") = -1 And arch.IndexOf(".") = -1 And arch.IndexOf(":") = -1 And arch.IndexOf("\") = -1 And arch.IndexOf("/") = -1 Then
                            Dim mcu As String = targetBoard.getMergeAndToString("build.mcu")
                            ' For arduino uno etc, mcu is atmega328p, as it is used as-is
                            ' for the compiler. But on visual studio, typically we would
                            ' expect the __AVR_ATmega328P__ symbol to be defined.  To add
                            ' both versions (correct for arduino ide + some fields people
                            ' expect), search for "mega" and make it upper-case.  If "mega"
                            ' isn't present, the upper-case and original string should be
                            ' identical, and only one will be added.
                            Dim mcuUpper As String = mcu.ToUpper().Replace("MEGA", "mega")
                            Dim arch2 As String = arch
                            ' The comparison is case-sensitive, so only an architecture of exactly
                            ' MEGAAVR becomes AVR, and only in preproc1; preproc2 keeps the
                            ' upper-cased original.
                            If arch2 = "MEGAAVR" Then arch2 = "AVR" 'new for avrSAM
                            Dim processorArchUpper As String = arch.ToUpper()
                            Dim preproc1 As String = "__" + arch2.ToUpper() + "_" + mcu + "__"
                            Dim preproc2 As String = "__" + processorArchUpper.ToUpper() + "_" + mcuUpper + "__"
                            preprocessorDefines.Add(preproc1)
                            If String.Compare(preproc2, preproc1) <> 0 Then
                                preprocessorDefines.Add(preproc2)
                            End If
                            Dim atPreproc1 As String = preproc1.Replace("_at", "_AT")
                            If preproc1 <> atPreproc1 And atPreproc1 <> preproc2 Then
                                preprocessorDefines.Add(preproc1.Replace("_at", "_AT")) ' might want None or some or all options
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' intellisense.extra_defines is a semicolon list, and a leading -D is stripped, so
            ' -DFOO=1 becomes FOO=1. Empty or already listed entries are skipped. A bare -D is too
            ' short to strip and is kept as it is.
            For Each preprocessorDefine As String In targetBoard.getMergeAndToString("intellisense.extra_defines").Split(";"c)
                If preprocessorDefine.IndexOf("-D") = 0 And preprocessorDefine.Length > 2 Then
                    preprocessorDefine = preprocessorDefine.Substring(2)
                End If
                If preprocessorDefines.IndexOf(preprocessorDefine) = -1 And preprocessorDefine <> "" Then preprocessorDefines.Add(preprocessorDefine)
            Next
            Dim f_cpu As String = targetBoard.PropertyValue("build.f_cpu")
            Dim preprocesso_sketch As String = ""
            If IsShuttingDown Then Return
            Try
                ' Sketch settings are read for the current solution platform configuration. This
                ' whole block is optional, and any error keeps the defines gathered so far.
                Dim optionsReader As ProgramConfiguration.ProgramSettings = New ProgramConfiguration.ProgramSettings(masterCodeSketchFilename, "Configuration." + GetSolutionPlatform)

                If IsShuttingDown Then Return
                preprocesso_sketch = optionsReader.GetCompileProperty("ConfigurationAdditionalPreProcessor")
                Dim debugLevel As String = optionsReader.GetCompileProperty("ConfigurationDefineDebugConstant")
                Dim debugLevelInt As Integer = 0
                ' A missing or non-numeric debug level parses to 0 and adds nothing; a level of 2
                ' adds _DEBUG=2.
                Integer.TryParse(debugLevel, debugLevelInt)
                If debugLevelInt > 0 Then
                    preprocessorDefines.Add("_DEBUG=" + debugLevelInt.ToString)
                End If
                If Not debugVariant = "" Then
                    Try
                        preprocessorDefines.Add("_VMDEBUG_TOOL_" + debugTool)
                    Catch ex As Exception
                    End Try
                End If
                ' _VMDEBUG=1 is added only when DebugEnabled is exactly "1".
                If optionsReader.GetDebugProperty("DebugEnabled") = "1" Then
                    preprocessorDefines.Add("_VMDEBUG=" & "1")
                End If
            Catch ex As Exception
            End Try


            ' With no cpp compile recipe, Arduino defaults are supplied: ARDUINO set to the IDE
            ' version, ARDUINO_MAIN, and the platform name in upper and original case, such as
            ' __AVR__ and __avr__. F_CPU is added too when build.f_cpu is set.
            If SketchEditor.getBoardPreferences.[get]("recipe.cpp.o.pattern") = "" Then
                ' If there are no build rules for our particular
                ' platform, then use the Arduino defaults for intellisense
                preprocessorDefines.Add("ARDUINO=" + SketchEditor.getBoardPreferences.[get]("runtime.ide.version"))
                preprocessorDefines.Add("ARDUINO_MAIN")
                Dim arduinoPlatformDefineName As String
                arduinoPlatformDefineName = SketchEditor.getBoardPreferences.[get]("vm.platformname.name", "avr")
                ' When writing non-arduino compatible code you can use the
                ' platform name to define your behaviour.    e.g. #ifdef __megaavr__
                preprocessorDefines.Add("__" + arduinoPlatformDefineName.ToUpper() + "__")
                preprocessorDefines.Add("__" + arduinoPlatformDefineName + "__")

                If f_cpu <> "" Then preprocessorDefines.Add("F_CPU=" + f_cpu)
            End If

            ' The project property and the sketch's additional preprocessor text are joined with
            ' one semicolon only when both are non-empty, so "A=1" and "B" give "A=1;B".
            Dim additionalCodeSenseDefinesString As String = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)
            If Not additionalCodeSenseDefinesString = "" And Not preprocesso_sketch = "" Then
                additionalCodeSenseDefinesString += ";"
            End If
            additionalCodeSenseDefinesString += preprocesso_sketch

            'allows pin swaws via board option platform definitions

            Try
                ' Defines taken from the compiler command line are merged in unless the sketch or
                ' project list already holds the same whole entry; wrapping both sides in
                ' semicolons stops FOO from matching FOOBAR. Names holding a hyphen, colon or dot
                ' are not appended, though the separator before them still is.
                Dim optionalDefines As List(Of String) = SketchEditor.getBoardPreferences.GetDefinesFromCompilerProperty(AppSettings.IntellisenseAllowCompilerStringDefines)

                For Each def As String In optionalDefines
                    Dim parts As String() = def.Split("="c)
                    If Not (";" + additionalCodeSenseDefinesString + ";").IndexOf(";" + parts(0) + ";") > -1 Then 'if set by sketch or preprocesso, do nothing
                        'just set it
                        If Not String.IsNullOrEmpty(additionalCodeSenseDefinesString) Then additionalCodeSenseDefinesString += ";"
                        If parts(0).IndexOf("-") = -1 And parts(0).IndexOf(":") = -1 And parts(0).IndexOf(".") = -1 Then additionalCodeSenseDefinesString += def
                    End If
                Next
            Catch ex As Exception
            End Try

            If Not additionalCodeSenseDefinesString = "" Then
                For Each additionalDefine As String In additionalCodeSenseDefinesString.Split(";"c)
                    ' Entries are trimmed, and empty ones, such as those left by doubled
                    ' semicolons, are dropped.
                    If Not additionalDefine.Trim() = "" Then preprocessorDefines.Add(additionalDefine.Trim())
                Next
            End If
            ' Normal projects get a fixed C++11 __cplusplus value. GCC_VERSION is built by
            ' replacing each dot of the toolchain version with 0, so 4.8.1 becomes 40801; if
            ' reading the version throws, 40801 is used.
            If vMProject.IsLinuxOrFolderOnlyProject = False Then
                preprocessorDefines.Add("__cplusplus=201103L")
                Try
                    If Not SketchEditor.getBoardPreferences.ToolChainVersion = "" Then
                        preprocessorDefines.Add("GCC_VERSION=" + SketchEditor.getBoardPreferences.ToolChainVersion.Replace(".", "0"))
                    End If
                Catch ex As Exception
                    preprocessorDefines.Add("GCC_VERSION=40801")
                End Try

            End If
            If SketchEditor.getBoardPreferences.[get]("recipe.cpp.o.pattern") = "" Then
                ' If there are no build rules for our particular
                ' platform, then use the Arduino defaults for intellisense
                If Not SketchEditor.getBoardPreferences.[get]("build.arch") = "" Then
                    'ARDUINO_ARCH_AVR
                    preprocessorDefines.Add("ARDUINO_ARCH_" + SketchEditor.getBoardPreferences.[get]("build.arch").Replace("-", "_").Replace(" ", "_").Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace(".", "_").Replace("-", "_").Replace(" ", "_").Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace("+", "_").Replace("\", "_").Replace(":", "_"))
                End If

                If Not SketchEditor.getBoardPreferences()("build.board") = "" Then
                    'ESP32_DEV
                    preprocessorDefines.Add("ARDUINO_" + SketchEditor.getBoardPreferences.[get]("build.board").Replace("-", "_").Replace(" ", "_").Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace(".", "_").Replace("+", "_").Replace("\", "_").Replace(":", "_"))
                End If
            End If

            If IsShuttingDown Then Return
            'set environment SKETCH variable used by pde source dir selector
            System.Environment.SetEnvironmentVariable("SKETCH", sk.getName)

            ' The board receives the assembled list here, after every other source has added to
            ' it.
            targetBoard.getPreProcessorsForCodeSense(preprocessorDefines)

            Dim previousPreprocessorDefines As List(Of String) = New List(Of String)()
            ' Except against an empty list yields a new list with duplicates removed. The project
            ' settings therefore get each define once, while the header below writes them from the
            ' original list.
            previousPreprocessorDefines = preprocessorDefines.Except(previousPreprocessorDefines).ToList()


            If vMProject.IsLinuxOrFolderOnlyProject = False Then
                'note: the preprocessor defines added here are usualy done so by the compiler options, for CodeSense these have to be passed in @ the top of the file in to the intellisense
                For Each define As String In preprocessorDefines
                    If define Is Nothing Then Continue For
                    ' NAME=VALUE becomes "#define NAME VALUE" and any /D is dropped.
                    ' F_CPU=16000000L gives #define F_CPU 16000000L, and ARDUINO_MAIN gives
                    ' #define ARDUINO_MAIN 1.
                    Dim intellipragma As String = define.Replace("=", " ").Replace("/D", "")
                    If intellipragma.Split(" "c).Length = 1 Then intellipragma += " 1" 'cheeky but visual studio will define a preprocessor with no value as "", an try to pass this to compiler which will intepret "" as text and not value! So we set it to "1"
                    sourceCodeWriter.WriteLine("#define " + intellipragma)
                Next
            End If

            'these must be before any other includes
            Try
                sourceCodeWriter.WriteLine("#pragma diag_suppress=338,2925")
                sourceCodeWriter.WriteLine("// User Defined Errors to Ignore below... [vm.intellisense.ignore-error-codes]")
                For Each errorCode As String In SketchEditor.getBoardPreferences.[get]("vm.intellisense.ignore-error-codes").Split(","c)
                    If Not String.IsNullOrEmpty(errorCode.Trim) Then
                        sourceCodeWriter.WriteLine(String.Format("#pragma diag_suppress={0}", errorCode.Trim))
                    End If
                Next
            Catch ex As Exception

            End Try
            If vMProject.IsLinuxOrFolderOnlyProject = False Then
                Try
                    ' Platform intellisense text goes before any include, so it applies to the
                    ' core headers that follow.
                    sourceCodeWriter.WriteLine(SketchEditor.getBoardPreferences.TargetPlatform.IntellisenseCodeTEXT) 'include additional intellisense code. this is ALWAYS added as it might be used to fool CodeSense in to handling the missing gcc syntax directives!
                Catch ex As Exception
                End Try
            End If

            Try
                ' A vs-intellisense-fix-pre.h in the project subfolder is included before the core
                ' when it exists; vs-intellisense-fix.h is handled the same way after the core and
                ' variant.
                Dim includeFixOptional As String = New DirectoryInfo(projectFile.Directory.FullName + "\" + VMICRO_ProjectFolderName(vMProject)).FullName & "\vs-intellisense-fix-pre.h"
                If IO.File.Exists(includeFixOptional) Then sourceCodeWriter.WriteLine("#include ""vs-intellisense-fix-pre.h""")
            Catch ex As Exception
            End Try

            Dim sketchCompiler As New SketchCompilerArduino(sk)

            If Not SketchEditor.getBoardPreferences Is Nothing Then
                ' The core header is included unless build.nocore is exactly "true".
                If Not SketchEditor.getBoardPreferences.[get]("build.nocore") = "true" Then
                    sourceCodeWriter.WriteLine("#include <" + SketchEditor.getBoardPreferences.includeCoreHeaderName + ">")
                End If

                If SketchEditor.getBoardPreferences.HasVariant Then
                    Try
                        Dim excludes As New List(Of String)
                        If Not SketchEditor.getBoardPreferences.[get]("intellisense.excludes") = "" Then
                            ' Exclusions are compared in lower case and apply only to the *.h
                            ' files, while names beginning with a dot are skipped for every
                            ' pattern. Variant files are listed in .h, .hh, .hpp, then .cpp order.
                            excludes.AddRange(SketchEditor.getBoardPreferences.[get]("intellisense.excludes").ToLower.Split(";"c))
                        End If
                        Dim varinatFolder As DirectoryInfo = New DirectoryInfo(SketchEditor.getBoardPreferences.boardVariantFullPath)
                        For Each headerFile As FileInfo In varinatFolder.GetFiles("*.h")
                            If Not excludes.Contains(headerFile.Name.ToLower) Then
                                If headerFile.Name.IndexOf(".") <> 0 Then
                                    sourceCodeWriter.WriteLine("#include <" + headerFile.Name + "> ")
                                End If
                            End If
                        Next
                        For Each headerFile As FileInfo In varinatFolder.GetFiles("*.hh")
                            If headerFile.Name.IndexOf(".") <> 0 Then
                                sourceCodeWriter.WriteLine("#include <" + headerFile.Name + "> ")
                            End If
                        Next

                        ' priority two headers
                        For Each headerFile As FileInfo In varinatFolder.GetFiles("*.hpp")
                            If headerFile.Name.IndexOf(".") <> 0 Then
                                sourceCodeWriter.WriteLine("#include <" + headerFile.Name + "> ")
                            End If
                        Next

                        For Each headerFile As FileInfo In varinatFolder.GetFiles("*.cpp")
                            If headerFile.Name.IndexOf(".") <> 0 Then
                                sourceCodeWriter.WriteLine("#include <" + headerFile.Name + "> ")
                            End If
                        Next

                    Catch ex As Exception
                        ' A missing or unreadable variant folder only prints a message, and the
                        ' header is still written without those includes.
                        builderMessage("There was an error locating the variants for this board: " + SketchEditor.getBoardPreferences.boardVariantFullPath)
                    End Try

                End If
            End If

            If vMProject.IsLinuxOrFolderOnlyProject = False Then
                ' The platform's own redefinition text replaces the default, which turns cli()
                ' into an empty macro.
                If Not String.IsNullOrEmpty(SketchEditor.getBoardPreferences.TargetPlatform.IntellisenseCoreRedefinesCodeTEXT) Then
                    sourceCodeWriter.Write(SketchEditor.getBoardPreferences.TargetPlatform.IntellisenseCoreRedefinesCodeTEXT)
                Else
                    sourceCodeWriter.WriteLine("#undef cli")
                    sourceCodeWriter.WriteLine("#define cli()")
                End If
            End If

            Try
                Dim includeFix As String = New DirectoryInfo(projectFile.Directory.FullName + "\" + VMICRO_ProjectFolderName(vMProject)).FullName & "\vs-intellisense-fix.h"
                If IO.File.Exists(includeFix) Then sourceCodeWriter.WriteLine("#include ""vs-intellisense-fix.h""")
            Catch ex As Exception
            End Try

            If IsShuttingDown Then Return

            ' Receives the same writer, so the sketch's includes land inside the guard before the
            ' two closing lines.
            AppendIntellisenseFileIncludeSource(sourceCodeWriter, sk, Nothing)
            If IsShuttingDown Then Return

            ' Closes _VSARDUINO_H_ first, then the _VMICRO_INTELLISENSE block.
            sourceCodeWriter.WriteLine("#endif")
            sourceCodeWriter.WriteLine("#endif")

            Try
                ' Linux and folder-only projects also query compiler information. An access
                ' failure ends the refresh silently; any other error is shown in the status and
                ' also ends it.
                If vMProject.IsLinuxOrFolderOnlyProject = True Then
                    Try
                        IntellisenseHelper.CoreIntellisenseRunner.GetCompilerRawInfoForIntellisense(sk, targetBoard, sk.Editor.SketchFullName)
                    Catch exLinux As UnauthorizedAccessException
                        Return
                    Catch exLinux As Exception
                        statusMessage($"*Linux/FolderOnly intelli - {exLinux.ToString}")
                        Return
                    End Try
                End If
            Catch

            End Try


            Try
                ' Include paths are set before the defines below, and a failure here is ignored.
                SKB_SetProjectIncludePaths(vMProject, sk)
            Catch ex As Exception
            End Try


            Dim libraryBuildIncludePaths As New List(Of String)
            Dim libraryBuildIncludePathsString As String = ""
            ' Linux and folder-only projects get forced includes in a set order: vm-intelli-pre.h
            ' from the platforms folder beside the running assembly, the optional gcc defines
            ' file, vm-intelli-post.h, and finally the generated header, which every project type
            ' gets.
            If vMProject.IsLinuxOrFolderOnlyProject = True Then
                sk.Editor.getBoardPreferences.put("runtime.vm.ide.platforms.path", IO.Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "Micro Platforms"))
                Dim vmIntelliPre As String = sk.Editor.getBoardPreferences.[get]("runtime.vm.ide.platforms.path") + "\default\vm-intelli-pre.h"
                libraryBuildIncludePaths.Add(vmIntelliPre)
                Dim preProcessorDefineFilename As String = sk.Editor.getBoardPreferences.[get]("vm.intelli.gcc.defines_file_name")
                If Not String.IsNullOrEmpty(preProcessorDefineFilename) Then
                    libraryBuildIncludePaths.Add(preProcessorDefineFilename)
                End If
                Dim vmIntelliPost As String = sk.Editor.getBoardPreferences.[get]("runtime.vm.ide.platforms.path") + "\default\vm-intelli-post.h"
                libraryBuildIncludePaths.Add(vmIntelliPost)
            End If
            Try
                libraryBuildIncludePaths.Add(preprocessoInfo.FullName)
            Catch ex As Exception

            End Try

            Dim creatingItems As Object = Nothing
            Dim vmVar As String
            ' Project-based sketches use the $(ProjectDir) macro and folder-only ones use
            ' ${projectRoot}; this is the base passed when the file paths are made relative to the
            ' project directory.
            If Not vMProject.IsFolderOnly Then
                vmVar = "$(ProjectDir)" + creatingItems
            Else
                vmVar = "${projectRoot}" + creatingItems
            End If

            libraryBuildIncludePaths = VmPathHelper.MakeRelativePaths(Path.GetDirectoryName(oProject.FullName), libraryBuildIncludePaths, vmVar)
            libraryBuildIncludePathsString = String.Join(";", libraryBuildIncludePaths)

            Try
                ' Receives the de-duplicated defines and the semicolon-joined file list. A failure
                ' is traced and stops the refresh before the header file is written.
                SetProjectVCCLCompilerPreProcessorDefs(vMProject, previousPreprocessorDefines, libraryBuildIncludePathsString, sk)
            Catch ex As Exception
                TraceWrite("Intellisense", "Unable to update project pre processor defs" + Environment.NewLine + ex.Message, False)
                Return
            End Try

            ' Folder-only configuration changes made above are saved here.
            If vMProject.IsFolderOnly Then vMProject.SaveConfigurationChanges()


            ' An existing header is made writable, then compared with the new text; identical text
            ' ends the refresh without writing the file or touching project items.
            If preprocessoInfo.Exists Then
                Try
                    File.SetAttributes(preprocessoInfo.FullName, IO.FileAttributes.Normal)
                Catch ex As Exception
                End Try

                If File.ReadAllText(preprocessoFullPath) = sourceCodeWriter.ToString() Then
                    'don't continue if code has not changed.
                    Return
                End If
            End If

            Try
                ' A write failure is traced and ends the refresh, so no project item is added for
                ' an unwritten header.
                File.WriteAllText(preprocessoInfo.FullName, sourceCodeWriter.ToString())
            Catch ex As Exception
                TraceWrite("Intellisense", "Unable to write intellisense of sketch" + Environment.NewLine + ex.Message, False)
                Return
            End Try


            If IsShuttingDown Then Return

            Dim preprocessorIsOpen As Boolean = False
            Dim activate As Boolean = True
            Dim preprocessorProjectItem As ProjectItem
            ' Only project-based sketches list the header as a project item. With
            ' AlwaysReAddHeader an existing item is removed and added again; otherwise it is added
            ' only when missing, and a failed add is reported in a message box.
            If vMProject.IsFolderOnly = False Then
                If Not preprocessorIsOpen Then
                    preprocessorProjectItem = FindProjectItem(oProject, preprocessoInfo.FullName)

                    If AppSettings.AlwaysReAddHeader AndAlso preprocessorProjectItem IsNot Nothing Then
                        preprocessorProjectItem.Remove()
                        preprocessorProjectItem = Nothing
                    End If
                    Try
                        If preprocessorProjectItem Is Nothing Then
                            preprocessorProjectItem = AddFileToProject(oProject, preprocessoInfo.FullName)
                        End If
                    Catch ex As Exception
                        MsgBox("Unable to add intellisense of sketch to the current project" + Environment.NewLine + ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
                        Return
                    End Try

                    If Not (preprocessorProjectItem Is Nothing) And Not activate Then
                        If Not preprocessorProjectItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                            preprocessorProjectItem.Open(EnvDTE.Constants.vsViewKindCode)
                        End If
                        Dim preprocessorTextDocument As TextDocument = CType(preprocessorProjectItem.Document.Object(""), TextDocument)
                        Dim tPointPreprocessor As TextSelection = preprocessorTextDocument.Selection
                        tPointPreprocessor.GotoLine(1, True)
                        tPointPreprocessor.SelectAll()
                        Try
                            If (Not tPointPreprocessor.IsEmpty) Then tPointPreprocessor.Text.Remove(1)
                            tPointPreprocessor.Insert(sourceCodeWriter.ToString(), 1)
                            tPointPreprocessor.GotoLine(1, True)
                        Catch ex As Exception
                            MsgBox("Intellisense is unable to alter the code of item " & preprocessorProjectItem.Name)
                            Return
                        End Try
                        preprocessorProjectItem.Document.Close(vsSaveChanges.vsSaveChangesYes)
                        Try
                            preprocessorProjectItem.Save()
                        Catch ex As Exception
                            'not all project types (ie c++ and js) can save all files being linked (especially when another project type is open with the file loaded
                        End Try
                    End If
                End If
            End If

        Catch e_generate_sketch As Exception
            ' Any unexpected error ends the refresh. During shutdown it is dropped; otherwise it
            ' is traced, and also shown in the status when verbose compiler output is on.
            If IsShuttingDown Then Return
            If AppSettings.CompilerVerbose Then statusMessage(e_generate_sketch.Message & Environment.NewLine & e_generate_sketch.ToString)
            TraceWrite("*RefreshIntellisense", e_generate_sketch.ToString, False)
        End Try
    End Sub


End Class
