' Builds a C/C++ header that gives Visual Studio's Intellisense the macros, core and variant
' includes and sketch sources of the selected Arduino-compatible board, then registers that header
' with the project. The single method resolves the sketch and board, makes sure a SketchBuilder
' has preprocessed the sketch, moves any legacy output folder, and collects macro definitions from
' the board, the per-configuration settings, project properties and the toolchain. The same list
' is written as #define lines into the header text and, de-duplicated, pushed into the project's
' preprocessor definitions together with the header path. The header is written to disk only when
' its text changed, and it is added as a project item unless the project is folder-only.
' IsShuttingDown is polled between steps so that a refresh stops early while the host is closing.
Imports System.IO

Imports EnvDTE

Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Utils
Imports Visual.Micro.ProgramConfiguration

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Refreshes Intellisense for one project and does nothing when oProject is Nothing. A supplied
    ''' sk is reused; otherwise a new builder is created for the project. Most failures end in an
    ''' early Return before the header is written. Any unexpected exception is caught by the outer
    ''' handler and only reported and traced.
    ''' </summary>
    Private Sub _RefreshIntellisenseOfSketch(ByVal oProject As Object, ByVal sk As SketchBuilder)
        Dim oEditor As SketchEditor = Nothing
        Dim reasonIsBuilding As Boolean
        Dim strSketchFullName As String
        Dim la_board As Board
        Dim la_vmProj As TorveZaProject
        Dim di_savedDir As DirectoryInfo
        Dim fi_sketchFilePrev As FileInfo
        Dim lo_Prop As ProjectItem
        Dim sw As StringWriter
        Dim defines As List(Of String)
        Dim redefines As List(Of String)
        Dim ls_AdditionalPreProcessor As String
        Dim ls_ProjectAdditionalPreProcessor As String
        Dim fi_intellisenseHeaderFile As FileInfo
        Dim fi_previousIntellisenseHeaderFile As FileInfo
        Dim ssncfg_Debugger As String
        Dim ssncfg_Debugger_Tool As String
        Dim lb_allowDebugMsg As Boolean
        Dim ls_statusMsg As String
        Dim ls_CurrentPATCHEDcliMacro As String
        Dim la_property As String
        Dim cfg As ProgramSettings
        Dim li_val As Integer
        Dim str_sIsOk As String
        Dim vssize As String
        Dim arch As String
        Dim nativeArch As String
        Dim nativeArch1 As String
        Dim vssize1Mega As String
        Dim strDef As String
        Dim strDef1 As String
        Dim strDefAt As String
        Dim listOfDefinesFromIde As List(Of String)
        Dim vmFilesIdePath As List(Of String)

        Dim vmFilesIdePathString As String

        If oProject IsNot Nothing Then
            ' The flag is cleared first, so it stays cleared even when a later step returns early
            ' without producing a header.
            Me.ProjectIntelliRefreshRequired = False
            Me.traceMessage("Intellisense: Refresh for project")

            reasonIsBuilding = False
            If sk IsNot Nothing Then reasonIsBuilding = True

            ' Shutdown is checked here and after most slow calls below; once it is set, the method
            ' returns at the next check without writing anything further.
            If IsShuttingDown Then Return
            If Me.IsShuttingDown Then Return
            Try

                strSketchFullName = ""
                Try
                    ' A failure to resolve the sketch path is swallowed and leaves the name empty,
                    ' which the next check turns into a silent return.
                    strSketchFullName = GetSketchFullName(oProject)
                Catch ex As Exception
                End Try

                If strSketchFullName = "" Then Return

                la_board = Nothing
                Try
                    ' Board lookup errors likewise leave Nothing. The block below then tells the
                    ' user in the build pane how to install a board package and stops.
                    la_board = SelectedBoard(oProject)
                Catch ex As Exception
                End Try
                If IsShuttingDown Then Return

                If la_board Is Nothing Then
                    Me.CompilerWindowPaneActivate()
                    Me.builderMessage(
                        "Intellisense was unable to find Arduino or compatible boards packages.")
                    Me.builderMessage(
                        "  To install hardware package(s) use 'Manage Boards' or configure an Arduino IDE location.")
                    Me.builderMessage("     example: install the AVR package for Uno and Mega boards.")
                    Me.builderMessage(
                        "Documentation can be found here https://www.vendor.example/page/User-Guide.aspx")

                    Return
                End If


                la_vmProj = TorveZaProject.VMProject(oProject)
                Dim fi_sketchFile As New FileInfo(strSketchFullName)
                Dim di_sln As DirectoryInfo = fi_sketchFile.Directory
                ' A sketch inside a "src" folder (any case) takes its output name from the parent
                ' folder. For example, C:\p\Blink\src\Blink.ino gives di_sln = Blink and the name
                ' ".Blink.vsarduino". Folder-only projects always use ".vsarduino".
                If di_sln.Name.ToLower = "src" Then di_sln = di_sln.Parent
                ' Output locations below are built from the project file's directory, not the
                ' sketch's.
                fi_sketchFilePrev = New FileInfo(la_vmProj.FullName)
                'built in a torveza sub folder
                Dim currentSketchFolderName As String = "." & di_sln.Name & ".vsarduino"
                If la_vmProj.IsFolderOnly Then currentSketchFolderName = ".vsarduino"

                Try
                    ' The user's board option selections are copied into the board preferences
                    ' before any board property is read below; errors here are ignored.
                    CopyUserSelectedBoardOptionsToBoardPrefs(la_board, oProject, Nothing)
                Catch ex As Exception
                End Try

                ssncfg_Debugger_Tool = ""
                ' debug.tool holds the name of another board key: if it is "x", the tool text is
                ' board.get("x"). Empty, "auto", "no_debug" and "dbg_external" mean there is no
                ' key to look up, so the tool text stays empty.
                ssncfg_Debugger = la_board.get("debug.tool")
                If ssncfg_Debugger <> "" And ssncfg_Debugger <> "auto" And ssncfg_Debugger <> "no_debug" And _
                   ssncfg_Debugger <> "dbg_external" Then
                    ssncfg_Debugger_Tool = la_board.get(ssncfg_Debugger)
                End If

                Try
                    lb_allowDebugMsg = True
                    ' While a debug session is active the status bar is left alone. Otherwise it
                    ' shows text such as "Project 'Blink' on board 'Uno'  (tool)", with the suffix
                    ' only when a debugger tool was found. Any failure here is ignored.
                    If ActiveDebugListener IsNot Nothing Then
                        If ActiveDebugListener.InDebugMode Then
                            lb_allowDebugMsg = False
                        End If
                    End If

                    If lb_allowDebugMsg Then
                        ls_statusMsg = "Project '" & la_vmProj.Name & "' on board '" & la_board.BoardDesc & "'"
                        If ssncfg_Debugger_Tool <> "" Then
                            ls_statusMsg = ls_statusMsg & "  (" & ssncfg_Debugger_Tool & ")"
                        End If
                        Helper.VSPackage.StatusBarText = ls_statusMsg
                    End If
                Catch ex As Exception
                End Try

                If IsShuttingDown Then Return

                If sk Is Nothing Then
                    sk = getNewSketchBuilder(oProject)
                    If IsShuttingDown Then Return
                End If

                Try
                    oEditor = sk.Editor
                    ' The sketch is built for Intellisense only when the builder has no
                    ' preprocessor yet. A build that returns False is reported and stops the
                    ' refresh, but an exception thrown during this step is only reported and the
                    ' method carries on.
                    If sk.pdePreProcessor Is Nothing Then 'not built or not preprocessed yet
                        If Not sk.buildForIntellisenseOnly(True) Then
                            If IsShuttingDown Then Return

                            builderMessage("Build validation failed for sketch '" & sk.getName & "'")
                            Return
                        End If
                    End If
                Catch ex As Exception
                    If IsShuttingDown Then Return
                    builderMessage("Build validation failed for sketch '" & sk.getName & "': " & ex.Message & " Ide=" & la_board.Mcuapp.getCaption)
                End Try

                If SketchBuilder.CompatibilitySupportSrcLibraries Then
                    ' this code is ugly and slow, is only here to be 
                    ' backward compatible with code that build to the src sub folder
                    ' which is not desirable. The upside is that the code isn't required
                    ' for any non backward compatable sketches.
                    Try
                        ' Only with the compatibility option on are the sketch's local library
                        ' paths collected. A failure here stops the refresh, and the exception
                        ' text is shown only when exception tracing is enabled.
                        sk.LocalSketchLibraryPathList = GetLocalSketchLibraryPaths(oProject)
                    Catch ex As Exception
                        If AppSettings.ExceptionsTraceEnabled Then Me.builderMessage(String.Concat("App Exceptions Trace: Project used library paths discovery" & vbCrLf, ex.ToString))
                        Return
                    End Try
                End If

                ' Every later step reads board preferences from the editor, so without them the
                ' refresh stops after a message.
                If oEditor.getBoardPreferences Is Nothing Then
                    CompilerOutputWindowPane.OutputString(
                        "Visual Micro found a missing or redundant board/ide selection" & Environment.NewLine)
                    CompilerOutputWindowPane.OutputString(
                        "Please ensure a valid micro-controller application and board are selected" &
                        Environment.NewLine)
                    Return
                End If

                oEditor.ActiveBuilder = sk
                If IsShuttingDown Then Return

                di_savedDir =
                    New DirectoryInfo(fi_sketchFilePrev.Directory.FullName & "\" & TORVEZA_ProjectFolderName(la_vmProj))

                ' For project-based sketches, an older output subfolder beside the project file is
                ' moved to the current folder name, but only when the current folder does not
                ' exist yet. Its header is first removed from the project and deleted so the
                ' renamed folder carries no stale item. RenameDirectory takes only the new name,
                ' not a path. The old path is then deleted if it still exists, and the project is
                ' refreshed through a late-bound call on oProject. Every error in this move is
                ' ignored.
                If Not la_vmProj.IsFolderOnly Then
                    Dim old_torveza_savedDir As New DirectoryInfo(fi_sketchFilePrev.Directory.FullName & "\Visual Micro")
                    If old_torveza_savedDir.Exists Then
                        If Not di_savedDir.Exists Then
                            'rename it
                            Try
                                Dim oldItemName As String = Path.Combine(old_torveza_savedDir.FullName,
                                                                         currentSketchFolderName & ".h")
                                lo_Prop = FindProjectItem(oProject, oldItemName)
                                If lo_Prop IsNot Nothing Then lo_Prop.Remove()
                                File.Delete(oldItemName)
                            Catch ex As Exception
                            End Try
                            lo_Prop = Nothing

                            Try
                                FileIO.FileSystem.RenameDirectory(old_torveza_savedDir.FullName, di_savedDir.Name)
                                'now delete it
                                Dim oldname As String = old_torveza_savedDir.FullName
                                old_torveza_savedDir = Nothing
                                Try
                                    If Directory.Exists(oldname) Then Directory.Delete(oldname, True)
                                Catch ex As Exception
                                End Try

                                'come out and back in again
                                oProject.Refresh()
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                    If IsShuttingDown Then Return
                End If

                ' A new DirectoryInfo is built because DirectoryInfo caches its Exists state,
                ' which the rename above may have made stale.
                di_savedDir =
                    New DirectoryInfo(fi_sketchFilePrev.Directory.FullName & "\" & TORVEZA_ProjectFolderName(la_vmProj))

                'add the extra autobuild file to the project
                Try
                    ' Without the output folder nothing can be written, so a creation failure
                    ' stops the refresh with a message box.
                    If Not di_savedDir.Exists Then di_savedDir.Create()
                Catch ex As Exception
                    MsgBox("Unable to create folder: " & di_savedDir.FullName)
                    Return
                End Try

                ' The header sits in the output folder and is named after the sketch folder plus
                ' ".h", e.g. "<output folder>\.Blink.vsarduino.h".
                Dim auto_file As String = di_savedDir.FullName & "\" & currentSketchFolderName & ".h"
                fi_intellisenseHeaderFile = New FileInfo(auto_file)

                If Not la_vmProj.IsFolderOnly Then
                    Try
                        ' When the header is not yet in the output folder, a file of the same name
                        ' lying directly beside the project file is deleted and its project item
                        ' removed, so the project does not carry two copies. Errors are ignored.
                        If Not fi_intellisenseHeaderFile.Exists Then
                            Dim old_torveza_main_file As String = fi_sketchFilePrev.Directory.FullName & "\" & _
                                                                 currentSketchFolderName & ".h"

                            fi_previousIntellisenseHeaderFile = New FileInfo(old_torveza_main_file)
                            If (fi_previousIntellisenseHeaderFile.Exists) Then fi_previousIntellisenseHeaderFile.Delete()

                            lo_Prop = FindProjectItem(oProject, old_torveza_main_file)
                            If lo_Prop IsNot Nothing Then lo_Prop.Remove()
                            lo_Prop = Nothing
                        End If
                    Catch ex As Exception
                    End Try
                End If
                ' The header text is built in memory so it can be compared with the file on disk
                ' before writing. It opens with a comment block naming the board, platform and
                ' package.
                sw = New StringWriter
                sw.WriteLine("/* ")
                sw.WriteLine(vbTab & "Editor: https://www.vendor.example/")
                sw.WriteLine(vbTab & vbTab & vbTab & "This file is for intellisense purpose only.")
                sw.WriteLine(
                    vbTab & vbTab & vbTab & "Visual micro (and the arduino ide) ignore this code during compilation. This code is automatically maintained by lanroren, manual changes to this file will be overwritten")
                sw.WriteLine(
                    vbTab & vbTab & vbTab & "The contents of the _vm sub folder can be deleted prior to publishing a project")
                sw.WriteLine(
                    vbTab & vbTab & vbTab & "All non-arduino files created by visual micro and all visual studio project or solution files can be freely deleted and are not required to compile a sketch (do not delete your own code!).")
                sw.WriteLine(
                    vbTab & vbTab & vbTab & "Note: debugger breakpoints are stored in '.sln' or '.asln' files, knowledge of last uploaded breakpoints is stored in the upload.vmps.xml file. Both files are required to continue a previous debug session without needing to compile and upload again" _
                )
                sw.WriteLine(vbTab)
                sw.WriteLine(vbTab & "Hardware: " & la_board.BoardDesc & ", Platform=" & la_board.TargetPlatform.Name &
                             ", Package=" & la_board.TargetPackage.getName)

                sw.WriteLine("*/")

                sw.WriteLine("")
                ' The whole body sits inside _TORVEZA_INTELLISENSE and an include guard, so
                ' real compiles skip it. The two #endif lines at the end close these blocks.
                sw.WriteLine("#if defined(_TORVEZA_INTELLISENSE)")
                sw.WriteLine("")
                sw.WriteLine("#ifndef _VSARDUINO_H_")
                sw.WriteLine("#define _VSARDUINO_H_")
                defines = New List(Of String)

                ' Architecture and MCU macros are derived only when build.mcu contains no hyphen.
                If la_board.PropertyValue("build.mcu").IndexOf("-") = -1 Then

                    ' When the architecture name itself has a hyphen, build.arch is used instead.
                    ' If that also has one, no macros are derived.
                    If la_board.ArchitectureName.IndexOf("-") > -1 Then
                        'for the fst time it's found in the board text with a hyphen :(
                        'most notible on Sam spartan
                        arch = la_board.get("build.arch")
                    Else
                        arch = la_board.ArchitectureName
                    End If

                    If arch.IndexOf("-") = -1 Then
                        Try
                            ' Substring(0, 2) and Substring(2) throw when build.mcu is shorter
                            ' than two characters, for example empty. The Catch below then skips
                            ' the derived macros entirely.
                            Dim devName As String = la_board.PropertyValue("build.mcu").Substring(0, 2).ToUpper & _
                                                    la_board.PropertyValue("build.mcu").Substring(2)

                            ' The architecture is put into a macro name only if it contains no
                            ' space, parenthesis, dot, colon or slash of either kind.
                            If arch.IndexOf(" ") = -1 And arch.IndexOf("(") = -1 And arch.IndexOf(" ") = -1 _
                               And arch.IndexOf(".") = -1 And arch.IndexOf(":") = -1 And arch.IndexOf("\") = -1 And _
                               arch.IndexOf("/") = -1 Then
                                vssize = la_board.PropertyValue("build.mcu")
                                vssize1Mega = la_board.PropertyValue("build.mcu").ToUpper.Replace("MEGA", "mega")
                                nativeArch = arch
                                nativeArch1 = arch.ToUpper


                                ' For arch "avr" and build.mcu "atmega328p", strDef is
                                ' "__AVR_atmega328p__". strDef1 upper-cases the mcu and lowers
                                ' only MEGA, giving "__AVR_ATmega328P__". The two differ, so both
                                ' are added.
                                strDef =
                                    "__" & nativeArch.ToUpper & "_" & vssize &
                                    "__"
                                strDef1 =
                                    "__" & nativeArch1.ToUpper &
                                    "_" &
                                    vssize1Mega & "__"
                                defines.Add(strDef)

                                If String.Compare(strDef1, strDef) <> 0 Then
                                    defines.Add(strDef1)
                                End If

                                ' Continuing the example, strDefAt is "__AVR_ATmega328p__". It
                                ' differs from both earlier names, so it is added as a third
                                ' macro. When strDef has no "_at", the replace changes nothing and
                                ' no third macro is added.
                                strDefAt = strDef.Replace("_at", "_AT")
                                If strDef <> strDefAt And strDefAt <> strDef1 Then
                                    defines.Add(strDef.Replace("_at", "_AT"))
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' The board's extra defines form a semicolon list. A leading "-D" is stripped, and
                ' empty or already-listed entries are skipped, so "-DFOO=1;;BAR" adds "FOO=1" and
                ' "BAR".
                For Each la_property In
                                        la_board.getMergeAndToString("intellisense.extra_defines").Split(
                                            New [Char]() {";"c})
                    If la_property.IndexOf("-D") = 0 And la_property.Length > 2 Then
                        la_property = la_property.Substring(2)
                    End If
                    If defines.IndexOf(la_property) = -1 And la_property <> "" Then _
                        defines.Add(la_property)
                Next

                ' This value is used only when the board has no compile recipe, where it becomes
                ' F_CPU.
                ls_CurrentPATCHEDcliMacro = la_board.PropertyValue("build.f_cpu")
                ls_AdditionalPreProcessor = ""

                If IsShuttingDown Then Return
                Try
                    ' Settings are loaded for the sketch and the section "Configuration." plus the
                    ' solution platform. Any failure in this block leaves out the
                    ' configuration-based macros, but the refresh continues.
                    cfg = New ProgramSettings(strSketchFullName, "Configuration." & GetSolutionPlatform())
                    If IsShuttingDown Then Return
                    ls_AdditionalPreProcessor = cfg.GetCompileProperty(
                        "ConfigurationAdditionalPreProcessor")

                    str_sIsOk = cfg.GetCompileProperty("ConfigurationDefineDebugConstant")
                    li_val = 0
                    ' A non-numeric or non-positive debug constant adds nothing, while "2" adds
                    ' "_DEBUG=2".
                    Integer.TryParse(str_sIsOk, li_val)
                    If li_val > 0 Then
                        defines.Add("_DEBUG=" & li_val.ToString())
                    End If

                    If ssncfg_Debugger_Tool <> "" Then
                        Try
                            ' The macro is named after the debug.tool key, not the tool text, e.g.
                            ' "_VMDEBUG_TOOL_x".
                            defines.Add("_VMDEBUG_TOOL_" & ssncfg_Debugger)
                        Catch ex As Exception
                        End Try
                    End If

                    If cfg.GetDebugProperty("DebugEnabled") = "1" Then
                        defines.Add("_VMDEBUG=1")
                    End If
                Catch ex As Exception
                End Try
                ' Only when the board has no "recipe.cpp.o.pattern" are the classic Arduino macros
                ' added. These are ARDUINO set to the IDE runtime version, ARDUINO_MAIN, and the
                ' platform name in upper and original case; the default "avr" gives "__AVR__" and
                ' "__avr__". F_CPU is added only when build.f_cpu is set.
                If oEditor.getBoardPreferences.get("recipe.cpp.o.pattern") = "" Then
                    defines.Add("ARDUINO=" & oEditor.getBoardPreferences.get("runtime.ide.version"))
                    defines.Add("ARDUINO_MAIN")
                    defines.Add("__" & oEditor.getBoardPreferences.get("vm.platformname.name",
                                                                       "avr").ToUpper() & "__")
                    defines.Add("__" & oEditor.getBoardPreferences.get("vm.platformname.name", "avr") & "__")
                    If ls_CurrentPATCHEDcliMacro <> "" Then
                        defines.Add("F_CPU=" & ls_CurrentPATCHEDcliMacro)
                    End If
                End If

                ' Project-level additional definitions come first, then the configuration's. They
                ' are joined by ";" only when both are non-empty, so "A;B" and "C" give "A;B;C".
                ls_ProjectAdditionalPreProcessor = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)

                If ls_ProjectAdditionalPreProcessor <> "" And ls_AdditionalPreProcessor <> "" Then _
                    ls_ProjectAdditionalPreProcessor = ls_ProjectAdditionalPreProcessor & ";"
                ls_ProjectAdditionalPreProcessor = ls_ProjectAdditionalPreProcessor & ls_AdditionalPreProcessor

                Try
                    ' Definitions from the compiler property are appended to the same semicolon
                    ' list. One is skipped when its name already appears there as a bare entry:
                    ' with the list "FOO;BAR=2", "FOO=3" is skipped, but "BAR=5" is kept because
                    ' ";BAR;" is not found.
                    listOfDefinesFromIde = oEditor.getBoardPreferences().GetDefinesFromCompilerProperty()

                    For Each strDef In listOfDefinesFromIde
                        Dim ar_parts As String() = strDef.Split(New [Char]() {"="c})
                        If Not (";" & ls_ProjectAdditionalPreProcessor & ";").IndexOf(";" & ar_parts(0) & ";") = _
                           -1 Then _
                            Continue For
                        ' The separator is added before the name is checked, so a rejected name
                        ' containing "-", ":" or "." leaves an empty entry. The trim-and-skip loop
                        ' below drops these.
                        If Not String.IsNullOrEmpty(ls_ProjectAdditionalPreProcessor) Then _
                            ls_ProjectAdditionalPreProcessor &= ";"

                        If ar_parts(0).IndexOf("-") = -1 And ar_parts(0).IndexOf(":") = -1 And ar_parts(0).IndexOf(
                                                                                             ".") = -1 Then
                            ls_ProjectAdditionalPreProcessor &= strDef
                        End If
                    Next
                Catch ex As Exception
                End Try

                'tidy up and add user properties

                If ls_ProjectAdditionalPreProcessor <> "" Then
                    ' Each non-blank entry is trimmed and added to the macro list, without
                    ' checking for entries already present.
                    Dim sl As String() = ls_ProjectAdditionalPreProcessor.Split(New [Char]() {";"c})
                    For Each a_s In sl
                        If a_s.Trim <> "" Then defines.Add((a_s.Trim))
                    Next
                End If

                ' Intellisense always parses the header as C++11.
                defines.Add("__cplusplus=201103L")

                Try
                    If oEditor.getBoardPreferences.ToolChainVersion <> "" Then
                        ' The toolchain version becomes a number by turning each dot into a zero,
                        ' so "4.8.1" gives "40801" and "7.3.0" gives "70300". If reading the
                        ' version throws, "40801" is used.
                        defines.Add("GCC_VERSION=" & oEditor.getBoardPreferences.ToolChainVersion.Replace(".", "0"))
                    End If
                Catch ex As Exception
                    defines.Add("GCC_VERSION=40801")
                End Try

                ' With no compile recipe, build.arch and build.board become ARDUINO_ARCH_ and
                ' ARDUINO_ macros. Characters not valid in a macro name (hyphen, space, brackets,
                ' slashes, dot, plus, colon) are replaced with underscores and case is kept. So
                ' build.arch "sam-x.y" gives "ARDUINO_ARCH_sam_x_y", and build.board "AVR_UNO"
                ' gives "ARDUINO_AVR_UNO".
                If oEditor.getBoardPreferences.get("recipe.cpp.o.pattern") = "" Then
                    If oEditor.getBoardPreferences.get("build.arch") <> "" Then
                        defines.Add("ARDUINO_ARCH_" & _
                                    oEditor.getBoardPreferences.get("build.arch").Replace("-", "_").Replace(
                                                                                            " ", "_") _
                                    .Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace(
                                        ".", "_") _
                                    .Replace("-", "_").Replace(" ", "_").Replace("[", "_").Replace("]", "_").Replace(
                                        "\", "_") _
                                    .Replace("/", "_").Replace("+", "_").Replace("\", "_").Replace(":", "_"))
                    End If

                    If oEditor.getBoardPreferences().Item("build.board") <> "" Then
                        defines.Add("ARDUINO_" &
                                    oEditor.getBoardPreferences.get("build.board").Replace("-", "_").Replace(
                                                                                            " ", "_") _
                                    .Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace(
                                        ".", "_").Replace("+", "_") _
                                    .Replace("\", "_").Replace(":", "_"))
                    End If
                End If

                If IsShuttingDown Then Return
                ' Sets SKETCH in this process's environment, so anything the process runs or
                ' expands afterwards sees the current sketch name.
                Environment.SetEnvironmentVariable("SKETCH", sk.getName)

                ' The macro list is handed to the board before anything is written, so any entries
                ' the board adds are emitted in the header and passed to the project too.
                la_board.getPreProcessorsForCodeSense(defines)

                'ok this is CPP source file - we should not need to add redefines here - but i suspect that sprite.h - that 
                'redefines min/max are getting in before WInDeF causing a med/min conflict - lets clean up macros from visual 
                'studio c++ so that we have no issues
                redefines = New List(Of String)

                ' Except against an empty list yields each distinct entry of defines once, in
                ' first-seen order. This de-duplicated copy is what the project's preprocessor
                ' definitions receive, while the header gets the full list.
                redefines = defines.Except(redefines).ToList()

                For Each define In defines
                    If define Is Nothing Then Continue For
                    ' Every "=" becomes a space and any "/D" is removed, so "F_CPU=16000000L" is
                    ' written as "#define F_CPU 16000000L". Any further "=" inside a value is also
                    ' replaced.
                    sw.WriteLine("#define " & define.Replace("=", " ").Replace("/D", ""))
                Next

                Try
                    ' Platform-specific Intellisense text follows the macros; any error reading it
                    ' is ignored.
                    sw.WriteLine(
                        oEditor.getBoardPreferences.TargetPlatform.IntellisenseCodeTEXT)
                Catch exTa As Exception
                End Try

                Dim sc As SketchCompilerArduino

                sc = New SketchCompilerArduino(sk)


                If Not (oEditor.getBoardPreferences Is Nothing) Then
                    ' The core header is included unless the board sets build.nocore to "true".
                    If oEditor.getBoardPreferences.get("build.nocore") <> "true" Then
                        sw.WriteLine("#include """ & oEditor.getBoardPreferences.includeCoreHeaderName & """"
                                     )
                    End If

                    ' For boards with a variant folder, its top-level .h, .hh, .hpp and .cpp files
                    ' are included by name, skipping names that start with a dot. Only the .h
                    ' files are filtered by intellisense.excludes, compared in lower case, so
                    ' "Pins_Arduino.h" in that list skips pins_arduino.h. A failure reports the
                    ' variant path in the build pane.
                    If oEditor.getBoardPreferences.HasVariant Then
                        Try
                            Dim ar_excludes As New List(Of String)
                            If oEditor.getBoardPreferences.get("intellisense.excludes") <> "" Then _
                                ar_excludes.AddRange(
                                    oEditor.getBoardPreferences.get(
                                        "intellisense.excludes").ToLower().Split(
                                        New [Char]() {";"c}))

                            Dim di As New DirectoryInfo(
                                oEditor.getBoardPreferences.boardVariantFullPath)
                            Dim fiS As FileInfo()
                            Dim fi As FileInfo
                            Dim ll_f As Integer

                            fiS = di.GetFiles("*.h")
                            For ll_f = 0 To fiS.Length - 1
                                fi = fiS(ll_f)
                                If Not ar_excludes.Contains(fi.Name.ToLower()) AndAlso fi.Name.IndexOf(".") <> _
                                   0 _
                                    Then _
                                    sw.WriteLine("#include <" & fi.Name & "> ")
                            Next

                            fiS = di.GetFiles("*.hh")
                            For ll_f = 0 To fiS.Length - 1
                                fi = fiS(ll_f)
                                If fi.Name.IndexOf(".") = 0 Then Continue For
                                sw.WriteLine("#include <" & fi.Name & "> ")
                            Next

                            fiS = di.GetFiles("*.hpp")
                            For ll_f = 0 To fiS.Length - 1
                                fi = fiS(ll_f)
                                If fi.Name.IndexOf(".") = 0 Then Continue For
                                sw.WriteLine("#include <" & fi.Name & "> ")
                            Next

                            For Each fi In di.GetFiles("*.cpp")
                                If fi.Name.IndexOf(".") = 0 Then Continue For
                                sw.WriteLine("#include <" & fi.Name & "> ")
                            Next
                        Catch ex As Exception
                            Me.builderMessage("There was an error locating the variants for this board: " &
                                              oEditor.getBoardPreferences.boardVariantFullPath)
                        End Try
                    End If
                End If

                ' The platform's own redefinition text is written as-is when present. Otherwise
                ' cli is redefined as an empty function-like macro for the parser.
                If Not String.IsNullOrEmpty(
                    oEditor.getBoardPreferences.TargetPlatform.IntellisenseCoreRedefinesCodeTEXT) Then
                    sw.Write(oEditor.getBoardPreferences.TargetPlatform.IntellisenseCoreRedefinesCodeTEXT)
                Else
                    sw.WriteLine("#undef cli")
                    sw.WriteLine("#define cli()")
                End If

                Try
                    ' An optional helper header in the output folder is included only if it
                    ' exists. The quoted include form lets the preprocessor find it beside the
                    ' generated header, which lives in that same folder.
                    Dim intellilinuxfix As String =
                            New DirectoryInfo(fi_sketchFilePrev.Directory.FullName & "\" & TORVEZA_ProjectFolderName(la_vmProj)).
                                FullName & "\vs-intellisense-fix.h"
                    If File.Exists(intellilinuxfix) Then
                        sw.WriteLine("#include ""vs-intellisense-fix.h""")
                    End If
                Catch ex As Exception
                End Try

                ' This is the original project header file
                If IsShuttingDown Then Return
                ' The sketch's own sources are appended after all macros and includes, so they are
                ' parsed with those definitions in effect.
                AppendIntellisenseFileIncludeSource(sw, sk, Nothing)
                If IsShuttingDown Then Return

                ' Everything written into the header must come before these two lines. The
                ' first closes the include guard, the second the _TORVEZA_INTELLISENSE block.
                sw.WriteLine("#endif")
                sw.WriteLine("#endif")

                Try
                    SKB_SetProjectIncludePaths(la_vmProj, sk)
                Catch ex As Exception
                    ' don't really care because now we have global includes
                End Try

                vmFilesIdePath = New List(Of String)
                vmFilesIdePathString = ""
                Try
                    If Not la_vmProj.IsFolderOnly Then
                        ' The header path given to the project is made relative to the sketch
                        ' folder when possible and prefixed with $(ProjectDir), e.g.
                        ' "$(ProjectDir)<output folder>\.Blink.vsarduino.h". An empty result falls
                        ' back to the absolute path. Folder-only projects pass no path, and errors
                        ' leave the list empty.
                        Dim relativePath As String =
                                VmPathHelper.MakeRelativePath(sk.primaryFile.DirectoryName & Path.DirectorySeparatorChar,
                                                              fi_intellisenseHeaderFile.FullName)
                        If relativePath = "" Then
                            relativePath = fi_intellisenseHeaderFile.FullName
                        Else
                            relativePath = "$(ProjectDir)" & relativePath
                        End If
                        vmFilesIdePath.Add(relativePath)
                    End If
                Catch ex As Exception
                    'not overly important this all legacy stuff...
                End Try

                vmFilesIdePathString = String.Join(";", vmFilesIdePath)

                Try
                    ' The project receives the de-duplicated macros and the header path. If this
                    ' fails, the refresh stops here and the header file is not written.
                    SetProjectVCCLCompilerPreProcessorDefs(la_vmProj, redefines, vmFilesIdePathString)
                Catch ex As Exception
                    Me.TraceWrite("Intellisense",
                                  "Unable to update project pre processor defs" & Environment.NewLine & ex.Message,
                                  False)
                    Return
                End Try

                ' For folder-only projects, configuration changes are saved before the header is
                ' written.
                If la_vmProj.IsFolderOnly Then la_vmProj.SaveConfigurationChanges()

                ' When the file already holds identical text, it is left untouched and the
                ' project-item steps below are skipped too.
                If fi_intellisenseHeaderFile.Exists AndAlso File.ReadAllText(auto_file) = sw.ToString Then Return
                Try
                    ' A write failure is traced and stops the refresh, so the header is not added
                    ' to the project.
                    File.WriteAllText(fi_intellisenseHeaderFile.FullName, sw.ToString())
                Catch ex As Exception
                    'this isn't a critical problem if it fails, just sucks to not bee able to read inteliisense for the file. 
                    Me.TraceWrite("Intellisense",
                                  "Unable to write intellisense of sketch" & Environment.NewLine & ex.Message,
                                  False)
                    Return
                End Try
                If IsShuttingDown Then Return

                Dim lb_addFileToProject As Boolean = False
                Dim lb_disableopen As Boolean = True

                ' Folder-only projects never get the header as a project item.
                If la_vmProj.IsFolderOnly Then Return
                If lb_addFileToProject Then Return

                lo_Prop = FindProjectItem(oProject, fi_intellisenseHeaderFile.FullName)
                ' With AlwaysReAddHeader set, an existing item is removed so that the add below
                ' registers the file again.
                If AppSettings.AlwaysReAddHeader Then
                    If lo_Prop IsNot Nothing Then
                        lo_Prop.Remove()
                        lo_Prop = Nothing
                    End If
                End If

                Try
                    ' The header is added only when it is not already in the project; a failure is
                    ' shown in a message box and ends the refresh.
                    If lo_Prop Is Nothing Then lo_Prop = AddFileToProject(oProject, fi_intellisenseHeaderFile.FullName)
                Catch ex As Exception
                    MsgBox("Unable to add intellisense of sketch to the current project" & Environment.NewLine &
                           ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                    Return
                End Try

                If lo_Prop IsNot Nothing And Not lb_disableopen Then


                    If Not lo_Prop.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                        lo_Prop.Open(EnvDTE.Constants.vsViewKindCode)
                    End If


                    Dim oSelection As TextSelection = DirectCast(lo_Prop.Document.Object(""), TextDocument).Selection

                    oSelection.GotoLine(1, True)
                    oSelection.SelectAll()
                    Try
                        If Not oSelection.IsEmpty Then
                            oSelection.Text.Remove(1)
                        End If
                        oSelection.Insert(sw.ToString(),
                                          CInt(EnvDTE.vsInsertFlags.vsInsertFlagsCollapseToEnd))
                        oSelection.GotoLine(1, True)

                    Catch ex As Exception
                        MsgBox("Intellisense is unable to alter the code of item " & lo_Prop.Name)
                        Return
                    End Try

                    lo_Prop.Document.Close(EnvDTE.vsSaveChanges.vsSaveChangesYes)
                    Try
                        lo_Prop.Save("")
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
                ' Errors raised while shutting down are dropped silently. Otherwise the full
                ' exception goes to the status pane only in verbose mode and is always traced.
                If IsShuttingDown Then Return
                If AppSettings.CompilerVerbose Then
                    Me.statusMessage(ex.Message & Environment.NewLine & ex.ToString())
                End If
                Me.TraceWrite("*RefreshIntellisense", ex.ToString(), False)
            End Try
        End If
    End Sub
End Class
