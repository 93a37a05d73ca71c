' Creates new source files for the active sketch project and adds them to it. One file is written
' per requested extension, using a C/C++ template that depends on the extension. Each file is
' added to the project and opened. For a header, an include line is also inserted at the top of
' the sketch file. A second method shows an unlicensed-debugger dialog when the debug tool is
' disabled and a random check passes.
Imports System.IO
Imports EnvDTE
Imports System.Windows.Forms
Imports Microsoft.Win32

Imports Visual.Micro.TorneZaAPI

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Returns False only for the early rejections (no active project, missing name, not a sketch
    ''' project, sketch not found). After those checks it returns True, even if some files already
    ''' existed or failed to be added.
    ''' </summary>
    Private Function CreateNewProjectCodeFiles(ByVal sName As String, ByVal sExtensions As String, Optional ByVal DoCreateClass As Boolean = False) As Boolean

        Dim ActiveDoc As Document = AppObject.ActiveDocument

        Dim ActiveProj As Project = Nothing
        ActiveProj = ActiveProject
        If ActiveProj Is Nothing Then
            Return False
        End If

        ' An empty name is accepted only for an empty project, where the project's own name is
        ' used so the first file becomes the sketch.
        If sName = "" Then
            If ActiveProj.ProjectItems.Count > 0 Then
                MsgBox("Create sketch file: A name is required")
                Return False
            Else
                sName = ActiveProj.Name
            End If
        End If

        ' Projects that are not sketches may still receive their very first file, since the check
        ' applies only when items already exist.
        If Not IsSketchProject(ActiveProj) And ActiveProj.ProjectItems.Count > 0 Then
            MsgBox("This 'add new file' function can only be used with an arduino sketch project")
            Return False
        End If


        Dim SketchFullName As String = ""
        If ActiveProj.ProjectItems.Count > 0 Then
            SketchFullName = GetSketchFullName(ActiveProj)
            ' With items present, a missing sketch means the project's first file was not named
            ' after the project.
            If SketchFullName = "" And ActiveProj.ProjectItems.Count > 0 Then
                MsgBox("Sketch not found for 'add new file'. The first file added to a sketch project must have the same name as the project")
                Return False
            End If
        End If

        Dim VMProj As FileInfo
        Dim VMProjSketch As FileInfo
        Dim ProjectPath As DirectoryInfo
        ' New files go beside the sketch file when one is known, otherwise beside the project
        ' file.
        If SketchFullName <> "" Then
            VMProjSketch = New FileInfo(SketchFullName)
            ProjectPath = VMProjSketch.Directory
        Else
            VMProj = New FileInfo(ActiveProj.FullName)
            ProjectPath = VMProj.Directory
        End If

        Dim NewFile As StreamWriter
        Dim FileCreated As Boolean = False
        Dim NewFileInfo As FileInfo
        Dim Extension As String


        Dim NewFileExtensions As String()

        ' For example, ".cpp;.h" gives two entries handled in that order. An empty or trailing
        ' entry yields a file named sName with no extension.
        NewFileExtensions = sExtensions.Split(";".ToCharArray())
        Dim ClassDefinition As StringWriter = New StringWriter()
        Dim InstanceName As String = ""
        Dim ClassName As String = ""
        ' For example, "MotorClass" keeps ClassName "MotorClass" and gives InstanceName "Motor". A
        ' name of just "class" leaves InstanceName empty.
        If sName.ToLower.EndsWith("class") Then
            InstanceName = sName.Substring(0, sName.ToLower.LastIndexOf("class"))
            ClassName = sName
        Else
            ' For example, "motor" gives InstanceName "Motor", and ClassName "MotorClass" when
            ' DoCreateClass is set. Later spaces become underscores.
            If sName.Length = 1 Then
                InstanceName = sName.Substring(0, 1).ToUpper
            Else
                InstanceName = sName.Substring(0, 1).ToUpper + sName.Substring(1)
            End If
            If (DoCreateClass) Then
                ClassName = InstanceName & "Class"
            Else
                ClassName = InstanceName
            End If
        End If
        InstanceName = InstanceName.Replace(" ", "_")
        ClassName = ClassName.Replace(" ", "_")

        ' ClassDefinition is filled only while a ".c" extension is written and emptied only into a
        ' ".h" file. So ".cpp;.h" puts the class in the header, while ".h;.cpp" leaves the header
        ' without it. Existing files are skipped silently.
        For Each Extension In NewFileExtensions
            NewFileInfo = New FileInfo(ProjectPath.FullName & "\" & sName & Extension)
            If Not NewFileInfo.Exists Then
                NewFile = New StreamWriter(NewFileInfo.FullName)
                ' A substring test, so ".c", ".cpp" and ".cc" all get the source template.
                If Extension.ToLower().IndexOf(".c") > -1 Then
                    NewFile.WriteLine("// ")
                    NewFile.WriteLine("// ")
                    NewFile.WriteLine("// ")
                    NewFile.WriteLine("")

                    NewFile.WriteLine("#include """ & sName & ".h""")
                    NewFile.WriteLine("")

                    ' The header receives the class declaration with an init method and an extern
                    ' instance. The source file defines init and the one global instance the
                    ' extern refers to.
                    If (DoCreateClass) Then
                        ClassDefinition.WriteLine("class " & ClassName)
                        ClassDefinition.WriteLine("{")
                        ClassDefinition.WriteLine(" protected:")

                        ClassDefinition.WriteLine("")
                        ClassDefinition.WriteLine("")

                        ClassDefinition.WriteLine(" public:")
                        ClassDefinition.WriteLine("" & vbTab & "void init();")

                        ClassDefinition.WriteLine("};")
                        ClassDefinition.WriteLine("")
                        ClassDefinition.WriteLine("extern " & ClassName & " " & InstanceName & ";")

                        NewFile.WriteLine("void " & ClassName & "::init()")
                        NewFile.WriteLine("{")
                        NewFile.WriteLine("")
                        NewFile.WriteLine("")
                        NewFile.WriteLine("}")

                        NewFile.WriteLine("")
                        NewFile.WriteLine("")
                        NewFile.WriteLine(ClassName & " " & InstanceName & ";")
                    End If

                End If
                ' ".h" and ".hpp" both match, and such a file gets the guard and core include.
                If Extension.ToLower().IndexOf(".h") > -1 Then

                    NewFile.WriteLine("// " & sName & ".h")
                    NewFile.WriteLine("")
                    ' The include guard comes from the upper-cased name with spaces as "_": "motor"
                    ' gives _MOTOR_h.
                    NewFile.WriteLine("#ifndef _" & sName.Replace(" ", "_").ToUpper & "_h")
                    NewFile.WriteLine("#define _" & sName.Replace(" ", "_").ToUpper & "_h")
                    NewFile.WriteLine("")
                    NewFile.WriteLine("#if defined(ARDUINO) && ARDUINO >= 100")
                    ' The board's "vm.core.include" setting replaces the default when it is
                    ' non-empty. Any error reading it keeps the default.
                    Dim IncludeArduino As String = "arduino.h"
                    Try
                        If SketchEditor.SelectedBoard.[get]("vm.core.include") <> "" Then
                            IncludeArduino = SketchEditor.SelectedBoard.[get]("vm.core.include")
                        End If
                    Catch ex As Exception

                    End Try

                    NewFile.WriteLine("" & vbTab & "#include """ & IncludeArduino & """")
                    NewFile.WriteLine("#else")
                    NewFile.WriteLine("" & vbTab & "#include ""WProgram.h""")

                    NewFile.WriteLine("#endif")

                    NewFile.WriteLine("")
                    ' Empty unless a ".c" extension was processed earlier in this call.
                    NewFile.Write(ClassDefinition.ToString)
                    NewFile.WriteLine("")
                    NewFile.WriteLine("#endif")

                End If
                NewFile.WriteLine()
                ' The file is closed before AddFromFile, so the project adds a complete file.
                NewFile.Close()

                Dim addedItem As ProjectItem = Nothing
                ' Any failure while adding or opening is reported; the written file stays on
                ' disk.
                Try

                    addedItem = ActiveProj.ProjectItems.AddFromFile(NewFileInfo.FullName)
                    Dim NewWindow As EnvDTE.Window
                    Try
                        NewWindow = addedItem.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                        NewWindow.Activate()
                    Catch ex As Exception
                        MsgBox("Visual Micro: Unable to open new document" & NewFileInfo.FullName)
                    End Try
                    If Not addedItem Is Nothing Then
                        ' Sketch files only set the refresh flag. Only headers edit the sketch.
                        If Extension.ToLower = ".pde" Or Extension.ToLower = ".ino" Then
                            ProjectIntelliRefreshRequired = True
                        ElseIf Extension.ToLower.IndexOf(".h") <> -1 Then
                            Dim activeSketchItem As ProjectItem = Nothing
                            Try
                                ' The sketch item is looked up by full path, then by bare file
                                ' name. Each failed lookup is ignored.
                                activeSketchItem = ActiveProj.ProjectItems.Item(SketchFullName)
                            Catch
                            End Try
                            If activeSketchItem Is Nothing Then
                                Try
                                    activeSketchItem = ActiveProj.ProjectItems.Item(Path.GetFileName(SketchFullName))
                                Catch
                                End Try
                            End If
                            If Not activeSketchItem Is Nothing Then
                                ' The sketch is opened first if needed, so that its Document is
                                ' available for editing.
                                If Not activeSketchItem.IsOpen("{FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF}") Then
                                    Dim sketchItem As FileCodeModel = activeSketchItem.FileCodeModel
                                    NewWindow = activeSketchItem.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")

                                    NewWindow.Activate()
                                End If
                                Try
                                    Dim stemp As String = """" & NewFileInfo.Name & """"
                                    Dim sketchItemText As ProjectItem = activeSketchItem
                                    Dim sketchTextDocument As TextDocument = CType(activeSketchItem.Document.Object("TextDocument"), TextDocument)
                                    Dim startEdit As EditPoint = sketchTextDocument.StartPoint.CreateEditPoint()
                                    ' For example, a new "motor.h" adds #include "motor.h" as the
                                    ' sketch's first line. Errors are shown only on the status
                                    ' bar.
                                    startEdit.Insert("#include " & stemp & vbCrLf)
                                Catch Exx As Exception
                                    Me.AppObject.StatusBar.Text = Exx.Message
                                End Try
                            End If

                        End If

                        ' Reopening the new item makes it the active window again after the sketch
                        ' may have been activated.
                        NewWindow = addedItem.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                        NewWindow.Activate()
                    End If


                Catch Ex As Exception
                    MsgBox("Unable to add new document " & NewFileInfo.FullName & vbCrLf & Ex.Message)
                End Try
            End If
        Next
        Return True
    End Function

    Public Sub ShowTryBuyNag()
        ' The dialog is considered only while DebugToolEnabled is False, and shown only when
        ' Helper.RandomCanDo also returns True.
        If Not Me.DebugToolEnabled Then
            If Helper.RandomCanDo Then
                AddinDialogs.UnlicensedDebuggerDialog(False)
            End If
        End If
    End Sub

End Class
