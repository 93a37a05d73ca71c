' Generates new sketch code files and new local libraries for the active Visual Studio project,
' writes C/C++ skeletons to disk and registers them through the EnvDTE automation model. Both
' creators follow the same path: clean the requested name, resolve the active project and its
' sketch file, pick a target folder, then loop over a semicolon-separated extension list. For each
' missing file they write it, add it to the project, open it and, for headers, insert an #include
' at the top of the sketch. A StringWriter shared across that loop carries a generated class
' declaration from the source-file pass into the header pass, so the order of the extensions
' decides whether the header receives it. The shared ProjectIntelliRefreshRequired flag is raised
' so the project gets rescanned, and the remaining members show a licensing dialog and guidance
' text about shared library projects.
Imports System.Management
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.IO

Imports EnvDTE
Imports EnvDTE80

Imports Microsoft.VisualStudio.OLE.Interop
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports Microsoft.VisualStudio.Shell.Interop.UIWorkspace
Imports Microsoft.VisualStudio.TextManager.Interop

Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.SketchEditor
Imports Visual.Micro.TorneZaAPI.Helper
Imports Visual.Micro.McuUtils
Imports Visual.Micro.ProcessWrapper
Imports Visual.Micro
Imports Visual.Micro.McuUtils.MicroIO

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer, IWin32Window

    'visual micro related
    'Visual micro: next time the IDE is in the foreground push all source files through the intellisense parser
    '#############################################################################################################################
    Private Function CreateNewProjectLibrary(ByVal sName As String, ByVal sExtensions As String, Optional ByVal DoCreateClass As Boolean = False) As Boolean
        'create new code file and inserts file in active sketch
        Dim activeDoc As Document = AppObject.ActiveDocument
        ' Builds a library folder below the sketch directory and fills its src subfolder with one
        ' file per extension. It returns False on any failed precondition, and True once the loop
        ' finishes even if some files could not be added. Illegal file name characters become
        ' underscores first, so 'led-driver' yields the folder 'led_driver'.
        sName = CleanNameForFileName(sName)

        Dim currentProject As Project = Nothing
        currentProject = ActiveProject

        If currentProject Is Nothing Then
            CreateNewProjectLibrary = False
            Exit Function 'user cannot create new library files unless at least one project is loaded
        End If

        ' An empty name is only accepted for a project with no items; the project name plus the
        ' default sketch extension is then used, as for a first sketch.
        If sName = "" Then
            If currentProject.ProjectItems.Count > 0 Then
                MsgBox("Create sketch file: A name is required")
                Return False
            Else
                'first use of system - create assume the solution is a sketch
                sName = currentProject.Name & SketchBase.DefaultSketchCodeExtension
            End If
        End If


        ' The sketch-project check is skipped for an empty project, so the first file can be
        ' created before the project is recognised as a sketch.
        If Not IsSketchProject(currentProject) And currentProject.ProjectItems.Count > 0 Then
            MsgBox("This 'add new library' function can only be used with an arduino sketch project")
            Return False
        End If

        Dim sketchFullName As String = ""
        ' The sketch file is only looked up when the project has items; an empty result then means
        ' the project holds files but none is found as the sketch.
        If currentProject.ProjectItems.Count > 0 Then
            sketchFullName = GetSketchFullName(currentProject)
            If sketchFullName = "" And currentProject.ProjectItems.Count > 0 Then
                MsgBox("Sketch not found for 'add new library'. The first file added to a sketch project must have the same name as the project")
                Return False
            End If
        End If

        Dim activeSketchDirInfo As DirectoryInfo
        ' The base folder is the sketch's directory, or the project file's directory when there is
        ' no sketch yet.
        If sketchFullName <> "" Then
            Dim activeSketchInfo As FileInfo = New FileInfo(sketchFullName)
            activeSketchDirInfo = activeSketchInfo.Directory
        Else
            Dim activeSketchInfo As FileInfo = New FileInfo(currentProject.FullName)
            activeSketchDirInfo = activeSketchInfo.Directory
        End If

        ' For a name 'Motor' this gives <sketch folder>\src\_micro-api\libraries\Motor, with the
        ' generated sources under its src subfolder.
        Dim libDirPath As String = Path.Combine(activeSketchDirInfo.FullName, "src\_micro-api\libraries\" & sName)
        Dim srcPath As String = libDirPath & "\src"
        Dim examplesPath As String = libDirPath & "\examples"
        ' An existing library folder is refused rather than merged, so a second call with the same
        ' name returns False before any file is written.
        If Directory.Exists(libDirPath) Then
            MsgBox("Unable to create a new library because the folder already exists", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            Return False
        Else
            ' Creating the src folder after the root lets one Catch cover both steps, and a
            ' failure at either stops the method.
            Try
                Directory.CreateDirectory(libDirPath)
                Directory.CreateDirectory(srcPath)
            Catch ex As Exception
                MsgBox("Unable to create a create the new library folder " & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
                Return False
            End Try

            ' The properties file is best effort: the folders stay and the code files below are
            ' still generated even if this write fails.
            Try
                Dim newLibraryProperties As String
                ' The metadata is key=value lines joined by CRLF, reusing the name as the library
                ' name and inside the sentence field; architectures=* does not limit the library
                ' to particular boards.
                newLibraryProperties = "name=" & sName & vbCrLf _
                   & "version=1.0.0" & vbCrLf _
                   & "author=Visual Micro" & vbCrLf _
                   & "maintainer=Visual Micro" & vbCrLf _
                   & "sentence=" & sName & " library code" & vbCrLf _
                   & "paragraph=" & vbCrLf _
                   & "category=Uncategorized" & vbCrLf _
                   & "url=https://www.visualmicro.com/" & vbCrLf _
                   & "architectures=*"
                FileHelper.WriteAllText(Path.Combine(libDirPath, "library.properties"), newLibraryProperties)
            Catch ex As Exception
                'ignore failure to create library.properties
            End Try
        End If

        Dim extensions() As String
        ' Splitting on ';' gives one entry per file, so 'cpp;h' creates two files in that order.
        extensions = sExtensions.Split(";".ToCharArray)

        Dim swCustomClass As New StringWriter()
        Dim sClassName As String = ""
        ' A trailing 'class' in any letter case is stripped to make the instance name, e.g.
        ' 'MotorClass' gives 'Motor'. Otherwise the first character is upper-cased, so 'motor'
        ' gives 'Motor'.
        If sName.ToLower.EndsWith("class") Then
            sClassName = sName.Substring(0, sName.ToLower.LastIndexOf("class"))
        Else
            'class name must start upper case
            If sName.Length = 1 Then
                sClassName = sName.Substring(0, 1).ToUpper
            Else
                sClassName = sName.Substring(0, 1).ToUpper & sName.Substring(1)
            End If
            If DoCreateClass Then
                'dont use class suffix by default
                Dim sCustomClassName As String = sClassName & "Class"
            End If
        End If

        Dim theClassName As String
        ' In the library variant the cleaned original name becomes the C++ type and the
        ' capitalised name the instance. For example 'my lib' gives type 'my_lib', instance
        ' 'My_lib' and the header guard _MY_LIB_h.
        theClassName = CleanNameForCodeVar(sName)
        sClassName = CleanNameForCodeVar(sClassName)

        Dim fiNew As FileInfo
        ' Existing files are left untouched and are not added to the project; only missing ones
        ' are created.
        For Each sExt As String In extensions
            fiNew = New FileInfo(srcPath & "\" & sName & sExt)
            If Not fiNew.Exists Then
                Dim tw As StreamWriter = New StreamWriter(fiNew.FullName)

                ' The '.c' substring test matches both .c and .cpp entries; each gets a
                ' placeholder banner and an include of the same-named header.
                If sExt.ToLower.IndexOf(".c") > -1 Then
                    tw.WriteLine("// ")
                    tw.WriteLine("// ")
                    tw.WriteLine("// ")
                    tw.WriteLine("")
                    tw.WriteLine("#include """ & sName & ".h""")
                    tw.WriteLine("")
                    ' The class declaration goes into the shared StringWriter, not this file, and
                    ' is only emitted when a later header entry is processed; listing 'h' before
                    ' 'cpp' leaves the header without it.
                    If DoCreateClass Then
                        swCustomClass.WriteLine("class " & theClassName)
                        swCustomClass.WriteLine("{")
                        swCustomClass.WriteLine(" protected:")
                        swCustomClass.WriteLine("")
                        swCustomClass.WriteLine("")
                        swCustomClass.WriteLine(" public:")
                        swCustomClass.WriteLine("	void init();")
                        swCustomClass.WriteLine("};")
                        swCustomClass.WriteLine("")
                        swCustomClass.WriteLine("extern " & theClassName & " " & sClassName & ";")

                        ' The source defines the init stub and the single global instance that the
                        ' header's extern declaration refers to.
                        tw.WriteLine("void " & theClassName & "::init()")
                        tw.WriteLine("{")
                        tw.WriteLine("")
                        tw.WriteLine("")
                        tw.WriteLine("}")
                        tw.WriteLine("")
                        tw.WriteLine("")
                        tw.WriteLine(theClassName & " " & sClassName & ";")
                    End If
                End If

                ' The header gets an include guard, a core include chosen by the ARDUINO version
                ' macro, and whatever class text the source pass stored.
                If sExt.ToLower.IndexOf(".h") > -1 Then
                    tw.WriteLine("// " & sName & ".h")
                    tw.WriteLine("")
                    tw.WriteLine("#ifndef _" & theClassName.ToUpper & "_h")
                    tw.WriteLine("#define _" & theClassName.ToUpper & "_h")
                    tw.WriteLine("")
                    tw.WriteLine("#if defined(ARDUINO) && ARDUINO >= 100")
                    Dim include As String = "Arduino.h"
                    ' A vm.core.include property on the selected board replaces the default core
                    ' header; any exception while reading it keeps Arduino.h.
                    Try
                        If Not SelectedBoard(currentProject).get("vm.core.include") = "" Then
                            include = SelectedBoard(currentProject).get("vm.core.include")
                        End If
                    Catch ex As Exception
                    End Try
                    tw.WriteLine("	#include """ & include & """")
                    tw.WriteLine("#else")
                    tw.WriteLine("	#include ""WProgram.h""")
                    tw.WriteLine("#endif")
                    tw.WriteLine("")

                    ' This is empty when DoCreateClass is False or no source entry came earlier,
                    ' so the header then holds only the guard and the includes.
                    tw.Write(swCustomClass.ToString)

                    tw.WriteLine("")

                    tw.WriteLine("#endif")
                End If

                tw.WriteLine()
                ' Closing the writer before the file is added to the project flushes its content
                ' to disk first.
                tw.Close()
                Dim libraryItem As ProjectItem = Nothing
                Try
                    ' A failed add is reported by the outer Catch; later failures are ignored.
                    libraryItem = currentProject.ProjectItems.AddFromFile(fiNew.FullName)
                    Try
                        libraryItem.Open().Activate()
                    Catch ex As Exception
                        MsgBox("Visual Micro: Unable to open new document" & fiNew.FullName)
                    End Try

                    ' .pde and .ino are matched exactly, while headers use a substring test, so
                    ' .hpp also takes the include branch.
                    If sExt.ToLower = ".pde" Or sExt.ToLower = ".ino" Then
                        'this is the first time open of a new file so if intellisense is active we should try and scan it again
                        ProjectIntelliRefreshRequired = True
                    ElseIf sExt.ToLower.IndexOf(".h") <> -1 Then
                        'add a include to the sketch
                        Dim skItem As ProjectItem = Nothing
                        Try
                            ' The sketch item is tried by full path first and then by bare file
                            ' name, with lookup exceptions swallowed so that either form may miss.
                            skItem = currentProject.ProjectItems.Item(sketchFullName)
                        Catch
                        End Try
                        If skItem Is Nothing Then
                            Try
                                skItem = currentProject.ProjectItems.Item(Path.GetFileName(sketchFullName))
                            Catch
                            End Try
                        End If
                        If Not skItem Is Nothing Then
                            ' A closed sketch is opened so its code model can be edited in the
                            ' following step.
                            If skItem.IsOpen() = False Then
                                Dim sketchCodeModule As FileCodeModel = skItem.FileCodeModel
                                skItem.Open().Activate()
                            End If

                            Try
                                Dim headerFile As String = """" & fiNew.Name & """"
                                With skItem
                                    ' The #include goes before the first code element, so a sketch
                                    ' with no parsed elements gets no include, and any failure
                                    ' only shows on the status bar.
                                    If .FileCodeModel.CodeElements.Count > 0 Then
                                        .FileCodeModel.CodeElements.Item(1).StartPointOf(vsCMPart.vsCMPartWhole, 0).CreateEditPoint.Insert("#include " & headerFile & vbCrLf)
                                    End If
                                End With
                            Catch exi As Exception
                                Helper.VSPackage.StatusBarText = exi.Message
                            End Try
                        End If
                    End If

                    If Not libraryItem Is Nothing Then
                        ' Activating the new file again returns focus to it after the sketch may
                        ' have been opened for the include.
                        libraryItem.Open.Activate()
                    End If
                Catch ex As Exception
                    If libraryItem Is Nothing Then builderMessage("Unable to add new document " & fiNew.FullName & ": " & ex.Message)
                End Try
            End If
        Next

        'mark Arduino intellisense to force update
        ProjectIntelliRefreshRequired = True
        ' True means the steps ran, not that every file was created and added.
        Return True
    End Function
    '#############################################################################################################################
    Private Function CleanNameForFileName(ByVal sName As String) As String
        ' Every invalid file or path character plus a fixed set of punctuation becomes an
        ' underscore. Spaces and dots are not in the set, so 'my-lib.v2' becomes 'my_lib.v2'.
        Dim sPre As String
        sPre = New String(Path.GetInvalidFileNameChars) & New String(Path.GetInvalidPathChars) & "!""£$%^&*()-+{[}]:;@'~#<,>?/\=~?<>,"
        For Each c As Char In sPre
            sName = sName.Replace(c, "_")
        Next
        Return sName
    End Function

    Private Function CleanNameForCodeVar(ByVal sName As String) As String
        '// defines can only start with letters
        Dim output = CleanNameForFileName(sName).Replace(" ", "_")
        ' Builds on the file-name cleaning, also turns spaces into underscores, then prefixes
        ' 'Code_' when the first character is not a letter. '2wire' becomes 'Code_2wire', and an
        ' empty name, whose FirstOrDefault is the null character, becomes 'Code_'.
        If Not Char.IsLetter(output.FirstOrDefault) Then
            output = "Code_" & output
        End If
        Return output
    End Function

    Private Function CreateNewProjectCodeFiles(ByVal sName As String, ByVal sExtensions As String, Optional ByVal DoCreateClass As Boolean = False) As Boolean
        'create new code file and inserts file in active sketch

        sName = CleanNameForFileName(sName)
        ' Same checks and result as the library creator, but the files go straight into the sketch
        ' folder and are written as UTF-8 without a byte-order mark. Entries with .s also get the
        ' DotSExample resource text and an include in the sketch.
        Dim activeDoc As Document = AppObject.ActiveDocument

        Dim currentProject As Project = Nothing
        currentProject = ActiveProject

        If currentProject Is Nothing Then
            Return False 'user cannot create new code unless at least one project is loaded
        End If

        If sName = "" Then
            If currentProject.ProjectItems.Count > 0 Then
                MsgBox("Create sketch code file: A name is required")
                Return False
            Else
                'first use of system - create assume the solution is a sketch
                sName = currentProject.Name & SketchBase.DefaultSketchCodeExtension
            End If
        End If


        If Not IsSketchProject(currentProject) And currentProject.ProjectItems.Count > 0 Then
            MsgBox("This 'add new file' function can only be used with an arduino sketch project")
            Return False
        End If

        Dim sketchFullName As String = ""
        If currentProject.ProjectItems.Count > 0 Then
            sketchFullName = GetSketchFullName(currentProject)
            If sketchFullName = "" And currentProject.ProjectItems.Count > 0 Then
                MsgBox("Sketch not found for 'add new file'. The first file added to a sketch project must have the same name as the project")
                Return False
            End If
        End If


        Dim activeSketchDirInfo As DirectoryInfo
        If sketchFullName <> "" Then
            Dim activeSketchInfo As FileInfo = New FileInfo(sketchFullName)
            activeSketchDirInfo = activeSketchInfo.Directory
        Else
            Dim activeSketchInfo As FileInfo = New FileInfo(currentProject.FullName)
            activeSketchDirInfo = activeSketchInfo.Directory
        End If

        Dim extensions() As String
        extensions = sExtensions.Split(";".ToCharArray)
        Dim swCustomClass As New StringWriter()


        Dim sClassName As String = ""
        Dim sCustomClassName As String = ""
        ' Here the type keeps a 'Class' suffix: 'MotorClass' gives type 'MotorClass' and instance
        ' 'Motor', and 'motor' with DoCreateClass gives the same pair. Without DoCreateClass both
        ' names are 'Motor', but then no class text is written.
        If sName.ToLower.EndsWith("class") Then
            sClassName = sName.Substring(0, sName.ToLower.LastIndexOf("class"))
            sCustomClassName = sName
        Else
            'class name must start upper case
            If sName.Length = 1 Then
                sClassName = sName.Substring(0, 1).ToUpper
            Else
                sClassName = sName.Substring(0, 1).ToUpper & sName.Substring(1)
            End If
            If DoCreateClass Then
                'dont use class suffix by default
                sCustomClassName = sClassName & "Class"
            Else
                sCustomClassName = sClassName
            End If
        End If
        ' Only spaces are replaced here, so unlike CleanNameForCodeVar no leading-letter check is
        ' applied to these names.
        sClassName = sClassName.Replace(" ", "_")
        sCustomClassName = sCustomClassName.Replace(" ", "_")

        Dim fiNew As FileInfo
        For Each sExt As String In extensions
            ' The new file sits beside the sketch: name 'Motor' with 'cpp;h' gives Motor.cpp and
            ' Motor.h in the sketch folder.
            fiNew = New FileInfo(activeSketchDirInfo.FullName & "\" & sName & sExt)
            If Not fiNew.Exists Then
                ' False overwrites rather than appends, and UTF8Encoding(False) suppresses the
                ' byte-order mark.
                Dim tw As StreamWriter = New StreamWriter(fiNew.FullName, False, New System.Text.UTF8Encoding(False))

                If sExt.ToLower.IndexOf(".c") > -1 Then
                    tw.WriteLine("// ")
                    tw.WriteLine("// ")
                    tw.WriteLine("// ")
                    tw.WriteLine("")
                    tw.WriteLine("#include """ & sName & ".h""")
                    tw.WriteLine("")
                    ' As in the library creator, the class text only reaches the header if the
                    ' source entry comes before the header entry.
                    If DoCreateClass Then
                        swCustomClass.WriteLine("class " & sCustomClassName)
                        swCustomClass.WriteLine("{")
                        swCustomClass.WriteLine(" protected:")
                        swCustomClass.WriteLine("")
                        swCustomClass.WriteLine("")
                        swCustomClass.WriteLine(" public:")
                        swCustomClass.WriteLine("	void init();")
                        swCustomClass.WriteLine("};")
                        swCustomClass.WriteLine("")
                        swCustomClass.WriteLine("extern " & sCustomClassName & " " & sClassName & ";")

                        tw.WriteLine("void " & sCustomClassName & "::init()")
                        tw.WriteLine("{")
                        tw.WriteLine("")
                        tw.WriteLine("")
                        tw.WriteLine("}")
                        tw.WriteLine("")
                        tw.WriteLine("")
                        tw.WriteLine(sCustomClassName & " " & sClassName & ";")
                    End If
                End If

                If sExt.ToLower.IndexOf(".h") > -1 Then
                    tw.WriteLine("// " & sName & ".h")
                    tw.WriteLine("")
                    ' Here the guard uses sName with spaces as "_", without CleanNameForCodeVar.
                    tw.WriteLine("#ifndef _" & sName.Replace(" ", "_").ToUpper & "_h")
                    tw.WriteLine("#define _" & sName.Replace(" ", "_").ToUpper & "_h")
                    tw.WriteLine("")
                    tw.WriteLine("#if defined(ARDUINO) && ARDUINO >= 100")
                    Dim include As String = "Arduino.h"
                    Try
                        If Not SelectedBoard(currentProject).get("vm.core.include") = "" Then
                            include = SelectedBoard(currentProject).get("vm.core.include")
                        End If
                    Catch ex As Exception
                    End Try

                    tw.WriteLine("	#include """ & include & """")
                    tw.WriteLine("#else")
                    tw.WriteLine("	#include ""WProgram.h""")
                    tw.WriteLine("#endif")
                    tw.WriteLine("")

                    tw.Write(swCustomClass.ToString)

                    tw.WriteLine("")

                    tw.WriteLine("#endif")
                End If
                ' The extension is tested in lower case before the ".s" template
                ' text is appended.
                If sExt.ToLower.IndexOf(".s") > -1 Then
                    ' The resource text is appended after whatever the earlier branches wrote for
                    ' this extension.
                    tw.Write(My.Resources.DotSExample)
                End If
                tw.WriteLine()
                tw.Close()
                Dim codeItem As ProjectItem = Nothing
                Try
                    codeItem = currentProject.ProjectItems.AddFromFile(fiNew.FullName)
                    Try
                        codeItem.Open().Activate()
                    Catch ex As Exception
                        MsgBox("Visual Micro: Unable to open new document" & fiNew.FullName)
                    End Try

                    ' A throw from AddFromFile goes to the outer Catch, so this check only guards
                    ' against a returned Nothing.
                    If Not codeItem Is Nothing Then 'adding to project succeeded

                        If sExt.ToLower = ".pde" Or sExt.ToLower = ".ino" Then
                            'this is the first time open of a new file so if intellisense is active we should try and scan it again
                            ProjectIntelliRefreshRequired = True
                            ' Only .ino and .pde items get their FileType property set to 0.
                            codeItem.Properties.Item("FileType").Value = 0
                        ElseIf sExt.ToLower.IndexOf(".h") <> -1 Then
                            'add a include to the sketch
                            Dim skItem As ProjectItem = Nothing
                            Try
                                skItem = currentProject.ProjectItems.Item(sketchFullName)
                            Catch
                            End Try
                            If skItem Is Nothing Then
                                Try
                                    skItem = currentProject.ProjectItems.Item(Path.GetFileName(sketchFullName))
                                Catch
                                End Try
                            End If
                            If Not skItem Is Nothing Then
                                If skItem.IsOpen() = False Then
                                    Dim sketchCodeModule As FileCodeModel = skItem.FileCodeModel
                                    skItem.Open().Activate()
                                End If

                                Try
                                    Dim headerFile As String = """" & fiNew.Name & """"
                                    With skItem
                                        If .FileCodeModel.CodeElements.Count > 0 Then
                                            .FileCodeModel.CodeElements.Item(1).StartPointOf(vsCMPart.vsCMPartWhole, 0).CreateEditPoint.Insert("#include " & headerFile & vbCrLf)
                                        End If
                                    End With
                                Catch exi As Exception
                                    Helper.VSPackage.StatusBarText = exi.Message
                                End Try
                            End If
                        ElseIf sExt.ToLower.IndexOf(".s") <> -1 Then
                            ' .s files are included into the sketch the same way as headers, with
                            ' the same two-step lookup and the same status-bar error reporting.
                            Dim sketchItem As ProjectItem = Nothing
                            Try
                                sketchItem = currentProject.ProjectItems.Item(sketchFullName)
                            Catch
                            End Try
                            If sketchItem Is Nothing Then
                                Try
                                    sketchItem = currentProject.ProjectItems.Item(Path.GetFileName(sketchFullName))
                                Catch
                                End Try
                            End If
                            If Not sketchItem Is Nothing Then
                                If sketchItem.IsOpen() = False Then
                                    Dim sketchCodeModule As FileCodeModel = sketchItem.FileCodeModel
                                    sketchItem.Open().Activate()
                                End If

                                Try
                                    Dim headerFile As String = """" & fiNew.Name & """"
                                    With sketchItem
                                        If .FileCodeModel.CodeElements.Count > 0 Then
                                            .FileCodeModel.CodeElements.Item(1).StartPointOf(vsCMPart.vsCMPartWhole, 0).CreateEditPoint.Insert("#include " & headerFile & vbCrLf)
                                        End If
                                    End With
                                Catch exi As Exception
                                    Helper.VSPackage.StatusBarText = exi.Message
                                End Try
                            End If
                        End If
                        ' Focus goes back to the new file after the sketch may have been opened
                        ' for the include.
                        codeItem.Open().Activate()
                    End If

                Catch ex As Exception
                    If codeItem Is Nothing Then builderMessage("Unable to add new document " & fiNew.FullName & ": " & ex.Message)
                End Try
            End If
        Next
        ' Unlike the library creator, this only sets the refresh flag for .ino and .pde entries.
        Return True
    End Function

    ''' <summary>
    ''' Shows the unlicensed-debugger dialog only while DebugToolEnabled is False; any error from
    ''' the dialog is swallowed so the caller continues.
    ''' </summary>
    Public Sub ShowTryBuyNag()
        If Not DebugToolEnabled Then
            Try
                AddinDialogs.UnlicensedDebuggerDialog(False)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The placeholders {0} to {15} are filled by 16 arguments, mostly CRLF, while {7}, {9} and
    ''' {11} are tabs that indent the three example folder paths. The text ends in a question, so it
    ''' serves as a yes/no prompt.
    ''' </summary>
    Private ReadOnly Property MsgAboutSharedLibs() As String
        Get
            Return String.Format("Creating shared projects for libraries is not recommended in most cases. This is because project references to libraries must be manually changed when needed. See the References node of projects in the solution explorer. Shared library projects prevent automatic library update and also prevents Visual Micro from automatically selecting the correct library version for each type of MCU.{0}{1}A better alternative, for most users, is to view the underlying library and platform sources in the solution explorer by clicking 'vMicro>Show/Hide Hidden Files'.{2}{3}Using 'vMicro>Show/Hide Hidden Files' provides a dynamic view that does not impact compilation and that changes when board or library selection is changed.{4}{5}Another option, if local library and/or platform sources are need, is to use one or more of the special folders such as:-{6}{7}YourSolutionFolder/Arduino-Solution/Libraries{8}{9}YourSolutionFolder/Arduino-Solution/SketchBook{10}{11}YourSolutionFolder/Arduino-Solution/Portable.{12}{13}The special folders provide local storage of projects, libraries and/or platform sources below each solution. This provides complete source control whilst maintaining the Arduino flexibility of dynamic platform and library discovery. Special folders also work with 'vMicro>Show/Hide Hidden Files'.{14}{15}Would you still like to enable this feature?", vbCrLf, vbCrLf, vbCrLf, vbCrLf, vbCrLf, vbCrLf, vbCrLf, vbTab, vbCrLf, vbTab, vbCrLf, vbTab, vbCrLf, vbCrLf, vbCrLf, vbCrLf)
        End Get
    End Property
    ''' <summary>
    ''' Writes three lines to the builder output that point to further reading on showing hidden
    ''' files and on special solution folders.
    ''' </summary>
    Private Sub HelpAboutSharedLibs()
        builderMessage("Read more ...")
        builderMessage("   Show Hidden Files: https://www.visualmicro.com/page/Show-Hide-Hidden-Files.aspx")
        builderMessage("   Special solution folders: https://www.visualmicro.com/page/Special-Folders-and-Portability.aspx")
    End Sub
End Class
