' Generates the IntelliSense header for a sketch project and keeps the project pointing at it, and
' adds small helpers for project items, persisted project variables and project selection.
' RefreshIntellisenseOfSketch resolves the sketch and board and validates a build unless a builder
' is passed in. It then gathers the preprocessor defines from the board, the sketch settings and
' the project variables, and writes them into a guarded header. That header also includes the
' core, the variant headers and every sketch file. The file is written only when its text differs
' from the copy on disk, then added to the project. The helpers below read and write project
' Globals and find or add ProjectItems; the refresh relies on them.
Imports System.Runtime.InteropServices
Imports System.Resources
Imports System.Reflection
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports System.Collections.Generic
Imports System.CodeDom.Compiler
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCCodeModel
Imports Microsoft.VisualStudio.VCProjectEngine
Imports EnvDTE
Imports EnvDTE80
Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel.Design
Imports System.Runtime.CompilerServices
Imports processing.app
Imports Microsoft.Win32
Imports Visual.Micro.Utils
Imports Visual.Micro.ProgramConfiguration
Imports processing.app.debug

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

#Region "Private Methods"

    Private Sub RefreshIntellisenseOfSketch(ByVal oProject As Project, Optional ByVal sk As SketchBuilder = Nothing)
        'this creates the .vsarduino.h file in the project's Visual Micro folder
        'it contains all the defines for the currently active platform and includes the sketch code
        'it also adds the file to the project so that intellisense will index it
        Dim blnBuildVerified As Boolean = False
        ' The pending-refresh flag is cleared at entry, so a refresh requested while this runs is
        ' not lost.
        ProjectIntelliRefreshRequired = False
        ' A caller that passes its own builder is treated as having built already, so the
        ' validation build further down is skipped.
        If (sk IsNot Nothing) Then blnBuildVerified = True

        If IsShuttingDown Then Exit Sub
        If IsShuttingDown Then Exit Sub

        Try
            'start of by creating the new .h file
            Dim sSketchFullName As String = GetSketchFullName(oProject)
            ' A project without a resolvable sketch yields an empty name and nothing is generated.
            If sSketchFullName = "" Then Exit Sub
            Dim objBoard As Board = SelectedBoard(oProject)
            If IsShuttingDown Then Exit Sub
            Dim Caption As String
            If objBoard Is Nothing Then builderMessage("Intellisense was unable to establish any hardware (boards). Please configure the ide locations.") : Exit Sub

            Try
                ' A failure here is swallowed; the refresh goes on with the board's current
                ' preferences.
                CopyUserSelectedBoardOptionsToBoardPrefs(objBoard, oProject, Nothing)
            Catch ex As Exception
                'not ideal but acceptable to continue in this instance
            End Try

                If IsShuttingDown Then Exit Sub

            If sk Is Nothing Then
                sk = getNewSketchBuilder(oProject)
                    If IsShuttingDown Then Exit Sub
                Try
                    ' A false result stops the refresh. An exception is only reported, and the
                    ' refresh continues with the partly built sketch.
                    If Not sk.build(True) Then
                        If IsShuttingDown Then Exit Sub
                        builderMessage("Build validation failed for sketch '" & sk.getName & "'")
                        Exit Sub
                    End If
                Catch ex As Exception
                        If IsShuttingDown Then Exit Sub
                        builderMessage("Build validation failed for sketch '" & sk.getName & "': " & ex.Message & " Ide=" & objBoard.Mcuapp.getCaption)
                    'continue
                End Try
            End If


                If SketchEditor.getBoardPreferences Is Nothing Then
                    CompilerOutputWindowPane.OutputString("Visual Micro found a missing or redundant board/ide selection" & Environment.NewLine)
                    CompilerOutputWindowPane.OutputString("Please ensure a valid micro-controller application and board are selected" & Environment.NewLine)
                    Exit Sub
                End If
                ' The builder is published before the include paths are set from it, and before
                ' the header is generated for it.
                SketchEditor.ActiveBuilder = sk
                SKB_SetProjectIncludePaths(oProject, sk)
                    If IsShuttingDown Then Exit Sub

            If sk.pdePreProcessor Is Nothing = False Then
                Dim blnUserWantsMessages As Boolean = (AppSettings.CompilerVerbose And Not blnBuildVerified)
            End If
            Dim fi As New FileInfo(sSketchFullName)
            Dim tf As New FileInfo(oProject.FullName)
            ' The header name comes from the sketch's folder. For a sketch in folder "Blink" this
            ' gives ".Blink.vsarduino", and ".Blink.vsarduino.h" once the extension is added.
            Dim oldArduinoH As String = String.Concat(".", fi.Directory.Name, ".vsarduino")
            Dim oldVAFolder As New DirectoryInfo(String.Concat(tf.Directory.FullName, "\.vmprogram"))
            Dim newVaFolder As New DirectoryInfo(String.Concat(tf.Directory.FullName, "\Visual Micro"))
            ' The legacy ".vmprogram" folder is renamed when "Visual Micro" does not exist yet.
            ' Otherwise its contents are copied in and it is then deleted; a copy error is
            ' ignored and leaves it in place.
            If oldVAFolder.Exists Then
                If Not newVaFolder.Exists Then
                    FileIO.FileSystem.RenameDirectory(oldVAFolder.FullName, newVaFolder.Name)
                Else
                    Try
                            FileIO.FileSystem.CopyDirectory(oldVAFolder.FullName, newVaFolder.FullName)
                            oldVAFolder.Delete(True)
                    Catch ex As Exception
                        'no problem
                    End Try
                End If
            End If
                If IsShuttingDown Then Exit Sub
            Try
                ' Second pass over the legacy folder. Delete without recursion throws when the
                ' folder still has files (for example after a failed copy), and the catch leaves
                ' it alone.
                oldVAFolder = New DirectoryInfo(String.Concat(tf.Directory.FullName, "\.vmprogram"))
                If oldVAFolder.Exists Then oldVAFolder.Delete()
            Catch ex As Exception
                'its not a problem if we cant delete the folder
            End Try
                If IsShuttingDown Then Exit Sub
            newVaFolder = New DirectoryInfo(String.Concat(tf.Directory.FullName, "\Visual Micro"))
            ' Failing to create the output folder is the only folder error that stops the refresh,
            ' because the header has nowhere to go.
            If Not newVaFolder.Exists Then
                Try
                    newVaFolder.Create()
                Catch ex As Exception
                        MsgBox("Unable to create folder: " + newVaFolder.FullName)
                        Exit Sub
                End Try
            End If

            Dim ArduinoH As String = String.Concat(newVaFolder.FullName, "\", oldArduinoH, ".h")
            Dim outputFileInfo As New FileInfo(ArduinoH)
            Try
                ' The old header beside the project file is removed, both from disk and from the
                ' project, only when the new-location header does not exist yet. This runs once
                ' per migration, not on every refresh.
                If Not outputFileInfo.Exists Then
                    Dim ArduinoHOld As String = String.Concat(tf.Directory.FullName, "\", oldArduinoH, ".h")
                    Dim outputFileInfoOld As New FileInfo(ArduinoHOld)
                    If outputFileInfoOld.Exists Then outputFileInfoOld.Delete()
                    Dim item As ProjectItem = FindProjectItem(oProject, ArduinoHOld)
                    If Not item Is Nothing Then item.Remove()
                    item = Nothing
                End If
            Catch ex As Exception
                'no real problem as disabled code should cause compile oversights.
            End Try


            ' The whole header is built in memory first, so it can be compared with the file on
            ' disk before anything is written.
            Dim arduinoHTxt As New StringWriter
            arduinoHTxt.WriteLine("/* ")
            arduinoHTxt.WriteLine(vbTab & "Editor: http://www.sketch-ide.example")
            arduinoHTxt.WriteLine(vbTab & "        visual micro and the arduino ide ignore this code during compilation. this code is automatically maintained by visualmicro, manual changes to this file will be overwritten")
            arduinoHTxt.WriteLine(vbTab & "        the contents of the Visual Micro sketch sub folder can be deleted prior to publishing a project")
            arduinoHTxt.WriteLine(vbTab & "        all non-arduino files created by visual micro and all visual studio project or solution files can be freely deleted and are not required to compile a sketch (do not delete your own code!).")
            arduinoHTxt.WriteLine(vbTab & "        note: debugger breakpoints are stored in '.sln' or '.asln' files, knowledge of last uploaded breakpoints is stored in the upload.vmps.xml file. Both files are required to continue a previous debug session without needing to compile and upload again")
            arduinoHTxt.WriteLine(vbTab)
            arduinoHTxt.WriteLine(vbTab & "Hardware: " & objBoard.BoardDesc & ", Platform=" & objBoard.TargetPlatform.Name & ", Package=" & objBoard.TargetPackage.getName)
            arduinoHTxt.WriteLine("*/")
            arduinoHTxt.WriteLine("")
            ' The include guard opened here is closed by the "#endif" written after all defines
            ' and includes.
            arduinoHTxt.WriteLine("#ifndef _VSARDUINO_H_")
            arduinoHTxt.WriteLine("#define _VSARDUINO_H_")

            Dim listOfSpecialDefs As New List(Of String)
            ' The MCU define is derived only when build.mcu has no hyphen. The architecture falls
            ' back to build.arch when the board's architecture name contains one.
            If objBoard.PropertyValue("build.mcu").IndexOf("-") = -1 Then
                Dim architectureName As String
                If objBoard.ArchitectureName.IndexOf("-") > -1 Then
                    architectureName = objBoard.[get]("build.arch")
                Else
                    architectureName = objBoard.ArchitectureName
                End If
                If architectureName.IndexOf("-") = -1 Then
                    Try
                        Dim ftcMcu As String = ""
                        'This def is used by cores as proof of correct hardware selection. previously it was __%BUILD.MCU%__ e.g. __ATmega2560__
                        ftcMcu = objBoard.PropertyValue("build.mcu").Substring(0, 2).ToUpper + objBoard.PropertyValue("build.mcu").Substring(2)
                        If architectureName.IndexOf(" ") = -1 And architectureName.IndexOf("(") = -1 And architectureName.IndexOf(" ") = -1 And architectureName.IndexOf(".") = -1 And architectureName.IndexOf(":") = -1 And architectureName.IndexOf("\") = -1 And architectureName.IndexOf("/") = -1 Then
                            Dim pd As String = "__" + architectureName.ToUpper + "_" + ftcMcu + "__"
                            listOfSpecialDefs.Add(pd)
                            ' The second form upper-cases the whole MCU and then restores "mega".
                            ' With arch "avr", "atmega2560" gives "__AVR_ATmega2560__" for both
                            ' forms, so only one is added. "attiny85" gives "__AVR_ATtiny85__" and
                            ' "__AVR_ATTINY85__", so both are added.
                            Dim pd2 As String = "__" + architectureName.ToUpper + "_" + objBoard.PropertyValue("build.mcu").ToUpper.Replace("MEGA", "mega") + "__"
                            If pd <> pd2 Then listOfSpecialDefs.Add(pd2)
                        End If
                    Catch ex As Exception
                        'just eat this and continue, error is due to null variant name
                    End Try
                End If
            End If
            ' The board's extra defines are ';'-separated. A leading "-D" is stripped, so
            ' "-DFOO=1" becomes "FOO=1". Empty entries and exact duplicates of defines already
            ' listed are skipped.
            Dim additionalPreProc As String() = objBoard.getMergeAndToString("intellisense.extra_defines").Split(";"c)
            For Each additionalPreProcDef In additionalPreProc
                If (additionalPreProcDef.IndexOf("-D") = 0) And additionalPreProcDef.Length > 2 Then
                    additionalPreProcDef = additionalPreProcDef.Substring(2)
                End If
                If listOfSpecialDefs.IndexOf(additionalPreProcDef) = -1 And Not additionalPreProcDef = "" Then
                    listOfSpecialDefs.Add(additionalPreProcDef)
                End If
            Next

            ' Holds the board's build.f_cpu value; it becomes F_CPU only in the legacy block
            ' below.
            Dim osHardwareFolder As String = objBoard.PropertyValue("build.f_cpu")
            Dim strSketchPreprocessor = ""
            If IsShuttingDown Then Exit Sub
            Try
                Dim platform As String = GetProjectPlatform(oProject)
                ' Sketch settings are read for the current solution platform. Any failure here
                ' drops those settings and keeps the defines gathered so far.
                Dim vproj As New ProgramSettings(sSketchFullName, "Configuration." & GetSolutionPlatform)
                    If IsShuttingDown Then Exit Sub
                strSketchPreprocessor = vproj.GetCompileProperty("ConfigurationAdditionalPreProcessor")

                Dim constantValue As String = vproj.GetCompileProperty("ConfigurationDefineDebugConstant")
                Dim byteResult As Integer = 0
                ' A non-numeric or missing value leaves 0, so _DEBUG is defined only for a
                ' positive integer, e.g. "2" gives _DEBUG=2.
                Integer.TryParse(constantValue, byteResult)
                If byteResult > 0 Then listOfSpecialDefs.Add("_DEBUG=" & byteResult.ToString)

                Dim blnVMPDebugging As String = ""
                blnVMPDebugging = vproj.GetDebugProperty("DebugEnabled")
                If blnVMPDebugging = "1" Then listOfSpecialDefs.Add("_VMDEBUG=1")
            Catch ex As Exception
                'continue
            End Try
            ' With no recipe.cpp.o.pattern, the board is handled the older way: the runtime
            ' defines are added by hand here. Otherwise they are expected from the compiler
            ' properties read below.
            If SketchEditor.getBoardPreferences().[get]("recipe.cpp.o.pattern") = "" Then
                'note: after installing IDE version 1.6.6, the presence of these preprocessor definitions shadows(mirrors) actual defined methods and variables. e.g. with a vm debugging project compile stop at a breakpoint, touch down motherboards, including leonardo and zero would fail to compile
                listOfSpecialDefs.Add("ARDUINO=" & SketchEditor.getBoardPreferences.[get]("runtime.ide.version"))
                listOfSpecialDefs.Add("ARDUINO_MAIN")
                ' Non-avr platforms get printf mapped to iprintf, added once.
                If SketchEditor.getBoardPreferences().[get]("vm.platformname.name", "avr") <> "avr" Then If listOfSpecialDefs.IndexOf("printf=iprintf") = -1 Then listOfSpecialDefs.Add("printf=iprintf")
                ' The platform name is defined in both cases. For example, "sam" yields __SAM__
                ' and __sam__, and the default is "avr" when the name is missing.
                listOfSpecialDefs.Add("__" + SketchEditor.getBoardPreferences.[get]("vm.platformname.name", "avr").ToUpper + "__")
                listOfSpecialDefs.Add("__" + SketchEditor.getBoardPreferences.[get]("vm.platformname.name", "avr") + "__")
                If osHardwareFolder <> "" Then listOfSpecialDefs.Add("F_CPU=" & osHardwareFolder)
            End If

            Dim ProjectVMAdditionalPreprocessor As String = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)
            ' The project variable and the sketch setting are joined with a single ';', added only
            ' when both are non-empty.
            If Not ProjectVMAdditionalPreprocessor = "" And Not strSketchPreprocessor = "" Then ProjectVMAdditionalPreprocessor &= ";"
            ProjectVMAdditionalPreprocessor &= strSketchPreprocessor
            Try
                Dim tokens = SketchEditor.getBoardPreferences.GetDefinesFromCompilerProperty
                For Each tk In tokens
                    Dim tn() As String = tk.Split("="c)
                    ' A compiler define is appended only if its name does not already occur
                    ' anywhere in the combined string. This is a substring test, so an existing
                    ' longer name containing it also blocks it.
                    If ProjectVMAdditionalPreprocessor.IndexOf(tn(0)) = -1 Then
                        If Not String.IsNullOrEmpty(ProjectVMAdditionalPreprocessor) Then
                            ProjectVMAdditionalPreprocessor &= ";"
                        End If

                        ProjectVMAdditionalPreprocessor &= tk
                    End If
                Next
            Catch ex As Exception
                'continue
            End Try
            If ProjectVMAdditionalPreprocessor <> "" Then
                ' Entries are trimmed and blanks dropped, but they are not checked against the
                ' list, so duplicates can appear here.
                Dim projectProcessors() As String = ProjectVMAdditionalPreprocessor.Split(";"c)
                For Each projectProcessor In projectProcessors
                    If Not projectProcessor.Trim = "" Then listOfSpecialDefs.Add(projectProcessor.Trim)
                Next
            End If
            ' Always defined, so headers guarded for C++ expose their C++ declarations to the
            ' parser.
            listOfSpecialDefs.Add("__cplusplus")

            Try
                If SketchEditor.getBoardPreferences.ToolChainVersion <> "" Then
                    ' Dots become zeros, so a toolchain version "4.8.1" gives GCC_VERSION=40801.
                    ' An empty version adds nothing; only an exception falls back to 40801.
                    listOfSpecialDefs.Add("GCC_VERSION=" & SketchEditor.getBoardPreferences.ToolChainVersion.Replace(".", "0"))
                End If
            Catch ex As Exception
                listOfSpecialDefs.Add("GCC_VERSION=40801")
            End Try
            If SketchEditor.getBoardPreferences().[get]("recipe.cpp.o.pattern") = "" Then
                ' build.arch is turned into an identifier by replacing separators and punctuation
                ' with '_', e.g. "sam" gives ARDUINO_ARCH_sam. The case is kept as it is.
                If SketchEditor.getBoardPreferences().[get]("build.arch") <> "" Then listOfSpecialDefs.Add("ARDUINO_ARCH_" & SketchEditor.getBoardPreferences.[get]("build.arch").Replace("-", "_").Replace(" ", "_").Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace(".", "_").Replace("-", "_").Replace(" ", "_").Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace("+", "_").Replace("\", "_").Replace(":", "_"))
                If SketchEditor.getBoardPreferences().Item("build.board") <> "" Then listOfSpecialDefs.Add("ARDUINO_" & SketchEditor.getBoardPreferences.[get]("build.board").Replace("-", "_").Replace(" ", "_").Replace("[", "_").Replace("]", "_").Replace("\", "_").Replace("/", "_").Replace(".", "_").Replace("+", "_").Replace("\", "_").Replace(":", "_"))
            End If
            If IsShuttingDown Then Exit Sub
            ' The process environment gets SKETCH set to the sketch name before the board adds its
            ' own IntelliSense defines.
            System.Environment.SetEnvironmentVariable("SKETCH", sk.getName)
            objBoard.getPreProcessorsForCodeSense(listOfSpecialDefs)

            Dim prepreprocs As New List(Of String)
            ' Except against an empty list yields a snapshot of every define gathered so far. It
            ' is later passed with the header path to the project's compiler settings.
            prepreprocs = listOfSpecialDefs.Except(prepreprocs).ToList
            For Each preproc In listOfSpecialDefs
                ' Each "NAME=VALUE" entry becomes "#define NAME VALUE", e.g. "F_CPU=16000000L"
                ' gives "#define F_CPU 16000000L". Any "/D" text is removed from the entry.
                If Not preproc Is Nothing Then arduinoHTxt.WriteLine("#define " & preproc.Replace("=", " ").Replace("/D", ""))
            Next

            Try
                arduinoHTxt.WriteLine(SketchEditor.getBoardPreferences.TargetPlatform.IntellisenseCodeTEXT)
            Catch ex As Exception
            End Try

            Dim sketchCompiler As SketchCompilerArduino
            sketchCompiler = New SketchCompilerArduino(sk)
            If Not SketchEditor.getBoardPreferences() Is Nothing Then
                ' The core header is included unless the board sets build.nocore to "true".
                If SketchEditor.getBoardPreferences().[get]("build.nocore") <> "true" Then arduinoHTxt.WriteLine("#include <" & SketchEditor.getBoardPreferences.includeCoreHeaderName & ">")
                If SketchEditor.getBoardPreferences().HasVariant Then
                    Try
                        Dim variantDir As New DirectoryInfo(SketchEditor.getBoardPreferences.boardVariantFullPath)
                        For Each fi2 As FileInfo In variantDir.GetFiles("*.h")
                            ' Names starting with '.' are skipped; every other .h and .hh file in
                            ' the variant folder is included by bare name.
                            If fi2.Name.IndexOf(".") <> 0 Then
                                arduinoHTxt.WriteLine("#include <" & fi2.Name & "> ")
                            End If
                        Next
                        For Each fi2 As FileInfo In variantDir.GetFiles("*.hh")
                            If fi2.Name.IndexOf(".") <> 0 Then
                                arduinoHTxt.WriteLine("#include <" & fi2.Name & "> ")
                            End If
                        Next
                    Catch ex As Exception
                        builderMessage("There was an error locating the variants for this board: " & SketchEditor.getBoardPreferences().boardVariantFullPath)
                    End Try
                End If
            End If

            ' F, PSTR and cli are redefined after the core and variant headers so these later
            ' definitions are the ones the parser sees. Program-memory strings become plain casts
            ' and the pin/port helpers expand to nothing.
            arduinoHTxt.WriteLine("#undef F")
            arduinoHTxt.WriteLine("#define F(string_literal) ((const PROGMEM char *)(string_literal))")
            arduinoHTxt.WriteLine("#undef PSTR")
            arduinoHTxt.WriteLine("#define PSTR(string_literal) ((const PROGMEM char *)(string_literal))")
            arduinoHTxt.WriteLine("#undef cli")
            arduinoHTxt.WriteLine("#define cli()")
            arduinoHTxt.WriteLine("#define pgm_read_byte(address_short)")
            arduinoHTxt.WriteLine("#define pgm_read_word(address_short)")
            arduinoHTxt.WriteLine("#define pgm_read_word2(address_short)")
            arduinoHTxt.WriteLine("#define digitalPinToPort(P)")

            arduinoHTxt.WriteLine("#define digitalPinToBitMask(P) ")
            arduinoHTxt.WriteLine("#define digitalPinToTimer(P)")
            arduinoHTxt.WriteLine("#define analogInPinToBit(P)")
            arduinoHTxt.WriteLine("#define portOutputRegister(P)")
            arduinoHTxt.WriteLine("#define portInputRegister(P)")
            arduinoHTxt.WriteLine("#define portModeRegister(P)")


                If IsShuttingDown Then Exit Sub

            ' The sketch sources are included last, after all defines and platform headers, so
            ' they are parsed in that context.
            AppendIntellisenseFileIncludeSource(arduinoHTxt, sk)

                If IsShuttingDown Then Exit Sub

            CleanUpOldVersion(oProject)

            arduinoHTxt.WriteLine("#endif")

            ' Unchanged content returns here without writing or touching the project, so the file
            ' and project are not rewritten needlessly.
            If outputFileInfo.Exists Then
                Dim strData As String = System.IO.File.ReadAllText(ArduinoH)
                If strData = arduinoHTxt.ToString Then Exit Sub
            End If

            Caption = "Sketch '" & oProject.Name & "' on board '" & objBoard.BoardDesc & "'"
            App.StatusBar.Text = Caption


            Try
                System.IO.File.WriteAllText(outputFileInfo.FullName, arduinoHTxt.ToString())
                ' The compiler defines are updated only after the file write succeeded; a failure
                ' of either shows a message and stops.
                SetProjectVCCLCompilerPreProcessorDefs(oProject, prepreprocs, outputFileInfo.FullName)

            Catch ex As Exception
                MsgBox("Unable to write intellisense of sketch" + Environment.NewLine + ex.Message, , VMICRO_AppShortTitle)
                Exit Sub
            End Try
                If IsShuttingDown Then Exit Sub


            Dim blnFileWasAdded As Boolean = False
            Dim blnFileWasOpened As Boolean = True

            'the file must be added to the project for intellisense to index it
            If Not blnFileWasAdded Then
                Dim oItem = FindProjectItem(oProject, outputFileInfo.FullName)
                ' With AlwaysReAddHeader set, an existing item is removed so the header is added
                ' back as a new project item.
                If AppSettings.AlwaysReAddHeader AndAlso Not oItem Is Nothing Then oItem.Remove() : oItem = Nothing
                Try
                    ' The header must be a project item for IntelliSense to index it; a failure to
                    ' add it shows a message and stops.
                    If oItem Is Nothing Then oItem = AddFileToProject(oProject, outputFileInfo.FullName)
                Catch ex As Exception
                    MsgBox("Unable to add intellisense of sketch to the current project" & Environment.NewLine & ex.Message, , VMICRO_AppShortTitle)
                    Exit Sub
                End Try

                If Not oItem Is Nothing And Not blnFileWasOpened Then
                    If Not oItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then oItem.Open(EnvDTE.Constants.vsViewKindCode)
                    Dim objTextContent As TextDocument = CType(oItem.Document.Object(""), TextDocument)
                    Dim objEdit As TextSelection = CType(objTextContent.Selection, TextSelection)
                    objEdit.GotoLine(1, True)
                    objEdit.SelectAll()
                    Try
                        If Not objEdit.IsEmpty Then
                            objEdit.Text.Remove(1)
                        End If
                        objEdit.Insert(arduinoHTxt.ToString, 1)
                        objEdit.GotoLine(1, True)
                    Catch ex As Exception
                        MsgBox("Intellisense is unable to alter the code of item " & oItem.Name, , Nothing)
                        Exit Sub
                    End Try
                    oItem.Document.Close(vsSaveChanges.vsSaveChangesYes)
                    Try
                        oItem.Save("")
                    Catch ex As Exception
                        'some project types dont support this and throw
                    End Try
                End If
            End If
        Catch ex As Exception
                If IsShuttingDown Then Exit Sub
            ' Any unexpected error ends the refresh quietly. It is traced, and shown only in
            ' verbose compiler mode.
            If AppSettings.CompilerVerbose Then statusMessage(ex.Message & Environment.NewLine & ex.ToString)
            TraceWrite("*RefreshIntellisense", ex.ToString, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one include line per file name. The directory is dropped, so resolution relies on the
    ''' project's include paths.
    ''' </summary>
    Private Sub AppendIntellisenseFileIncludeSource(sWriter As StringWriter, fl As List(Of FileInfo))
        For Each f As FileInfo In fl
            sWriter.WriteLine("#include <" & f.Name & ">")
        Next
    End Sub

    ''' <summary>
    ''' Includes every code file held by the builder, in the order of its code dictionary's values.
    ''' </summary>
    Private Sub AppendIntellisenseFileIncludeSource(sWriter As StringWriter, sk As SketchBuilder)
        For Each sc As SketchCode In sk.getCode.Values
            sWriter.WriteLine("#include <" & sc.getFile.Name & ">")
        Next
    End Sub

    ''' <summary>
    ''' Open editor windows are closed without saving before the item is removed, so unsaved edits
    ''' to that file are discarded. A file not in the project is ignored.
    ''' </summary>
    Friend Sub ForceCloseAndRemoveFileFromProject(ByVal oProject As EnvDTE.Project, ByVal fn As String)
        Dim pi As ProjectItem = ProjectContainsItem(oProject, fn)
        If Not pi Is Nothing Then
            If pi.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                For Each w As EnvDTE.Window In pi.Document.Windows
                    w.Close(EnvDTE.vsSaveChanges.vsSaveChangesNo)
                Next
            End If
            pi.Remove()
        End If
    End Sub

    ''' <summary>
    ''' An existing item for the file is returned as is, so repeated calls never add the same file
    ''' twice.
    ''' </summary>
    Friend Function AddFileToProject(ByVal oProject As Project, ByVal fileName As String) As ProjectItem
        Dim pi As ProjectItem = ProjectContainsItem(oProject, fileName)
        If pi Is Nothing Then pi = oProject.ProjectItems.AddFromFile(fileName)
        Return pi
    End Function

    ''' <summary>
    ''' Only an ArgumentException from the lookup is turned into Nothing; other exceptions still
    ''' reach the caller.
    ''' </summary>
    Function ProjectContainsItem(p As Project, ByVal fileName As String) As ProjectItem
        Try
            Return FindProjectItem(p, fileName)
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The write is skipped when the stored value already matches. A null value is stored as "".
    ''' The variable is then marked to persist so it is saved with the project. Any error, including
    ''' a project without Globals, is silently ignored.
    ''' </summary>
    Public Sub AddPersistedProjectProperty(ByVal sName As String, ByVal sValue As String, ByVal oProject As EnvDTE.Project)
        Try
            If oProject Is Nothing Then Exit Sub
            If oProject.Globals.VariableExists(sName) Then
                If oProject.Globals.VariableValue(sName).ToString = sValue Then Exit Sub
            End If
            If sValue Is Nothing Then sValue = ""
            oProject.Globals.VariableValue(sName) = sValue
            If (oProject.Globals.VariableExists(sName) And Not oProject.Globals.VariablePersists(sName)) Then
                oProject.Globals.VariablePersists(sName) = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Argument order differs from AddPersistedProjectProperty: here the project comes before the
    ''' value.
    ''' </summary>
    Public Sub SetProjectStringProperty(ByVal sName As String, ByVal oProject As EnvDTE.Project, ByVal sValue As String)
        AddPersistedProjectProperty(sName, sValue, oProject)
    End Sub

    Public Function GetProjectStringProperty(ByVal sName As String, ByVal oProject As EnvDTE.Project) As String
        GetProjectStringProperty = PersistedProjectProperty(oProject, sName)
    End Function

    ''' <summary>
    ''' Returns "" for a null project or a variable that was never set, so callers can test with =
    ''' "" only.
    ''' </summary>
    ReadOnly Property PersistedProjectProperty(ByVal oProject As EnvDTE.Project, ByVal sName As String) As String
        Get
            If oProject Is Nothing Then Return ""
            If oProject.Globals.VariableExists(sName) Then Return CType(oProject.Globals.VariableValue(sName), String)
            Return ""
        End Get
    End Property

    Public ReadOnly Property AppObject() As DTE
        Get
            Return _applicationObject
        End Get
    End Property

    Public ReadOnly Property AddInInstance() As AddIn
        Get
            Return _addInInstance
        End Get
    End Property

    Public ReadOnly Property AddInConfigPath() As String
        Get
            Return _VSAddInConfigPath
        End Get
    End Property

    ''' <summary>
    ''' Takes the first startup project of the solution; no solution, no startup project or any
    ''' lookup failure yields Nothing.
    ''' </summary>
    Private ReadOnly Property StartupProject As Project
        Get
            Try
                Dim sb As SolutionBuild = App.Solution.SolutionBuild
                Return App.Solution.Projects.Item(sb.StartupProjects(0))
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Prefers the active project and falls back to the startup project; StartupOrActiveProject
    ''' below uses the reverse order.
    ''' </summary>
    Public ReadOnly Property ActiveOrStartUpProject As Project
        Get
            Dim oProject = ActiveProject
            If oProject Is Nothing Then oProject = StartupProject
            Return oProject
        End Get
    End Property

    Public ReadOnly Property StartupOrActiveProject As Project
        Get
            Dim oProject = StartupProject
            If oProject Is Nothing Then oProject = ActiveProject
            Return oProject
        End Get
    End Property

#End Region

End Class
