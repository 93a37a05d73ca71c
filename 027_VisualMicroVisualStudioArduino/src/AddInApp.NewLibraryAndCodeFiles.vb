' Creates new C/C++ source, header, sketch and assembly files for the active Visual Studio project
' and adds each one to the project. The files go either into a library folder inside the sketch or
' directly beside the sketch file. Both creators clean the requested name and check the project.
' They then find the directory of the primary sketch file, or of the project file when the project
' is empty, and loop over a semicolon-separated extension list, writing one template per
' extension. A single StringWriter, shared across each loop, collects the class declaration while
' the source file is written, and the header then writes out whatever it holds, so the source
' extension must come before the header extension for the header to declare the class. After a
' header is added, an include line for it is inserted into the primary sketch above its first code
' element.
Imports System.IO
Imports EnvDTE
Imports Visual.Micro.TorneZaAPI

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer, System.Windows.Forms.IWin32Window
    ''' <summary>
    ''' Caption for the message boxes shown by the creators below.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Contoso Devices"

    ''' <summary>
    ''' Builds a library at src\_micro-api\libraries\&lt;name&gt; under the sketch directory, with
    ''' code files in a src subfolder and a library.properties file at its top. Returns False on any
    ''' validation failure or when the library folder already exists, so an existing library is
    ''' never overwritten. Once the loop finishes it returns True, even when some files could not be
    ''' added.
    ''' </summary>
    Private Function CreateNewProjectLibrary(ByVal sName As String, ByVal sExtensions As String, Optional ByVal DoCreateClass As Boolean = False) As Boolean


        Dim doc As Document = AppObject.ActiveDocument

        ' Characters that are invalid in file names, plus the punctuation listed in
        ' CleanNameForFileName, become underscores; for example "my-lib" becomes "my_lib".
        sName = CleanNameForFileName(sName)
        Dim p As EnvDTE.Project = Nothing
        p = ActiveProject
        If p Is Nothing Then Return False

        ' An empty name is accepted only for a project with no items, and the name then becomes
        ' the project name plus the default sketch code extension.
        If sName = "" Then
            If p.ProjectItems.Count > 0 Then
                MsgBox("Create sketch file: A name is required")
                Return False
            End If
            sName = p.Name & SketchBase.DefaultSketchCodeExtension
        End If

        ' An empty project passes even when it is not a sketch project; this check applies only
        ' once the project has items.
        If Not IsSketchProject(p) And p.ProjectItems.Count > 0 Then
            MsgBox("This 'add new library' function can only be used with an arduino sketch project")
            Return False
        End If

        Dim sPrimaryFile As String = ""
        If p.ProjectItems.Count > 0 Then
            sPrimaryFile = GetSketchFullName(p)
            If sPrimaryFile = "" And p.ProjectItems.Count > 0 Then
                MsgBox("Sketch not found for 'add new library'. The first file added to a sketch project must have the same name as the project")
                Return False
            End If
        End If
        Dim di As System.IO.DirectoryInfo
        ' The library sits next to the primary sketch file when there is one, and otherwise next
        ' to the project file, which covers the empty project.
        If sPrimaryFile <> "" Then
            Dim fi As FileInfo = New FileInfo(sPrimaryFile)
            di = fi.Directory
        Else
            Dim fi As FileInfo = New FileInfo(p.FullName)
            di = fi.Directory
        End If

        ' For the name "motor" this gives <sketch dir>\src\_micro-api\libraries\motor, with code
        ' files in its src subfolder.
        Dim sLibraryFolder As String = System.IO.Path.Combine(di.FullName, "src\_micro-api\libraries\" + sName)
        Dim sSrcFolder As String = sLibraryFolder + "\src"
        Dim sExampleFolder = sLibraryFolder + "\examples"
        ' Rejecting an existing folder keeps an earlier library's files from being mixed with new
        ' templates.
        If Directory.Exists(sLibraryFolder) Then
            MsgBox("Unable to create a new library because the folder already exists", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Return False
        End If

        ' Only the library folder and its src folder are created here.
        Try
            System.IO.Directory.CreateDirectory(sLibraryFolder)
            System.IO.Directory.CreateDirectory(sSrcFolder)
        Catch ex As Exception
            MsgBox("Unable to create a create the new library folder " & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Return False
        End Try

        Try
            ' The properties are written with CRLF line endings. Any failure to write them is
            ' ignored, and creation continues without the file.
            Dim s As String = "name=" & sName & Chr(13) & Chr(10) &
                              "version=1.0.0" & Chr(13) & Chr(10) &
                              "author=Contoso Devices" & Chr(13) & Chr(10) &
                              "maintainer=Contoso Devices" & Chr(13) & Chr(10) &
                              "sentence=" & sName & " library code" & Chr(13) & Chr(10) &
                              "paragraph=" & Chr(13) & Chr(10) &
                              "category=Uncategorized" & Chr(13) & Chr(10) &
                              "url=https://www.contoso.example/" & Chr(13) & Chr(10) &
                              "architectures=*"
            System.IO.File.WriteAllText(IO.Path.Combine(sLibraryFolder, "library.properties"), s)
        Catch ex As Exception

        End Try

        ' Each entry becomes a suffix on sName; for example ".cpp;.h" makes name.cpp and then
        ' name.h, in that order.
        Dim sa() As String = sExtensions.Split(";".ToCharArray)
        Dim sw As StringWriter = New System.IO.StringWriter
        Dim sCleanName As String = ""
        Dim sCleanClassName As String
        ' For a name ending in "class" in any case, the part before that suffix becomes the
        ' instance name, so "motorClass" gives "motor". Any other name becomes the instance name
        ' with its first letter upper-cased, so "servo" gives "Servo".
        If sName.ToLower.EndsWith("class") Then
            sCleanName = sName.Substring(0, sName.ToLower.LastIndexOf("class"))
        Else
            If sName.Length = 1 Then
                sCleanName = sName.Substring(0, 1).ToUpper
            Else
                sCleanName = sName.Substring(0, 1).ToUpper + sName.Substring(1)
            End If
        End If

        ' The class name is the whole cleaned name, so "servo" declares class servo with instance
        ' Servo, and "motorClass" declares class motorClass with instance motor.
        sCleanClassName = CleanNameForCodeVar(sName)
        sCleanName = CleanNameForCodeVar(sCleanName)

        ' Existing files are skipped completely: they are not rewritten, not added to the project
        ' and not opened.
        For Each s In sa

            Dim fi As FileInfo = New FileInfo(sSrcFolder & "\" & sName & s)

            If Not fi.Exists Then
                Dim sr As StreamWriter = New StreamWriter(fi.FullName)

                ' The extension test is a substring match on the lower-cased suffix, so ".c" also
                ' matches ".cpp" and ".h" also matches ".hpp".
                If s.ToLower.IndexOf(".c") > -1 Then
                    sr.WriteLine("// ")
                    sr.WriteLine("// ")
                    sr.WriteLine("// ")
                    sr.WriteLine("")
                    sr.WriteLine("#include """ & sName & ".h""")
                    sr.WriteLine("")

                    ' The class declaration goes into the shared StringWriter, not into this file.
                    ' It reaches disk only when a header extension later in the same loop writes
                    ' the writer out.
                    If DoCreateClass Then
                        sw.WriteLine("class " + sCleanClassName)
                        sw.WriteLine("{")
                        sw.WriteLine(" protected:")
                        sw.WriteLine("")
                        sw.WriteLine("")
                        sw.WriteLine(" public:")
                        sw.WriteLine("" + vbTab + "void init();")
                        sw.WriteLine("};")
                        sw.WriteLine("")
                        sw.WriteLine("extern " + sCleanClassName + " " + sCleanName & ";")

                        sr.WriteLine("void " + sCleanClassName + "::init()")
                        sr.WriteLine("{")
                        sr.WriteLine("")
                        sr.WriteLine("")
                        sr.WriteLine("}")
                        sr.WriteLine("")
                        sr.WriteLine("")
                        ' Defines the instance that the header declares extern.
                        sr.WriteLine(sCleanClassName + " " + sCleanName + ";")
                    End If
                End If

                If s.ToLower.IndexOf(".h") > -1 Then
                    sr.WriteLine("// " & sName & ".h")
                    sr.WriteLine("")
                    ' The include guard is the upper-cased class name; for example "motor" gives
                    ' _MOTOR_h.
                    sr.WriteLine("#ifndef _" & sCleanClassName.ToUpper & "_h")
                    sr.WriteLine("#define _" & sCleanClassName.ToUpper & "_h")
                    sr.WriteLine("")
                    sr.WriteLine("#if defined(ARDUINO) && ARDUINO >= 100")
                    ' Arduino.h is the default core header. A non-empty "vm.core.include" value on
                    ' the selected board replaces it, and any error while reading the board keeps
                    ' the default.
                    Dim include As String = "Arduino.h"
                    Try
                        If SketchEditor.SelectedBoard.get("vm.core.include") <> "" Then include = SketchEditor.SelectedBoard.get("vm.core.include")
                    Catch ex As Exception
                    End Try

                    sr.WriteLine(vbTab & "#include """ & include & """")
                    sr.WriteLine("#else")
                    sr.WriteLine(vbTab & "#include ""WProgram.h""")
                    sr.WriteLine("#endif")
                    sr.WriteLine("")
                    ' Writes the class text collected by earlier source files in this loop. It is
                    ' empty if no source extension came first or if DoCreateClass is False.
                    sr.Write(sw.ToString)
                    sr.WriteLine("")
                    sr.WriteLine("#endif")
                End If
                sr.WriteLine()
                ' The file is closed before it is added to the project and opened in the editor.
                sr.Close()

                Dim pi As EnvDTE.ProjectItem = Nothing
                Try
                    pi = p.ProjectItems.AddFromFile(fi.FullName)
                    Try
                        pi.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}").Activate()
                    Catch ex As Exception
                        MsgBox("Contoso Devices: Unable to open new document" & fi.FullName)
                    End Try

                    ' Sketch files set the project refresh flag. Headers instead get an include
                    ' added to the primary sketch.
                    If s.ToLower = ".pde" Or s.ToLower = ".ino" Then
                        Me.ProjectIntelliRefreshRequired = True
                    ElseIf s.ToLower.IndexOf(".h") <> -1 Then
                        Dim iSrc As ProjectItem = Nothing
                        Try
                            ' The primary sketch item is looked up first by full path and then by
                            ' bare file name. A failed lookup is swallowed and leaves iSrc as
                            ' Nothing.
                            iSrc = p.ProjectItems.Item(sPrimaryFile)
                        Catch
                        End Try
                        If iSrc Is Nothing Then
                            Try
                                iSrc = p.ProjectItems.Item(Path.GetFileName(sPrimaryFile))
                            Catch
                            End Try
                        End If
                        If iSrc IsNot Nothing Then
                            ' If the sketch is not already open, it is opened and activated before
                            ' its code model is edited.
                            If Not iSrc.IsOpen("{FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF}") Then
                                Dim x = iSrc.FileCodeModel
                                Dim viSrc = iSrc.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                                viSrc.Activate()
                            End If
                            Try
                                Dim sInclude = """" + fi.Name + """"
                                With iSrc
                                    ' The include is inserted at the start of the first code
                                    ' element, so it lands above the sketch's first declaration. A
                                    ' sketch with no code elements gets no include, and any error
                                    ' goes only to the status bar.
                                    If .FileCodeModel.CodeElements.Count > 0 Then
                                        CType(CType(.FileCodeModel.CodeElements.Item(1), Object).StartPointOf(vsCMPart.vsCMPartWhole, 0), TextPoint).CreateEditPoint().Insert("#include " & sInclude & Chr(13) & Chr(10))
                                    End If
                                End With
                            Catch ex As Exception
                                Helper.VSPackage.StatusBarText = ex.Message
                            End Try
                        End If
                    End If


                    If pi IsNot Nothing Then
                        ' The new file is opened and activated again, so it ends up as the active
                        ' document after the sketch edit.
                        pi.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}").Activate()

                    End If
                Catch ex As Exception
                    ' Only a failed add is reported. Later failures (include insertion, opening)
                    ' leave the added file in the project and stay silent.
                    If pi Is Nothing Then
                        MsgBox("Unable to add the new file to the project " & fi.FullName & " " & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                    End If
                End Try
            End If


        Next

        ' The refresh flag is set after every library creation, whichever files were made.
        Me.ProjectIntelliRefreshRequired = True
        Return True

    End Function

    ''' <summary>
    ''' Replaces each listed character with an underscore, one character at a time; spaces are kept
    ''' as they are.
    ''' </summary>
    Private Function CleanNameForFileName(ByVal sName As String) As String
        Dim sBadChars As String = New String(System.IO.Path.GetInvalidFileNameChars) + New String(System.IO.Path.GetInvalidPathChars) & "!""£$%^&*()-+{[}]:;@'~#<,>?/\=~?<>,"
        Dim c As Char
        For Each c In sBadChars
            sName = sName.Replace(c, "_")
        Next
        Return sName
    End Function
    ''' <summary>
    ''' Builds an identifier in three steps: file-name cleaning, then spaces to underscores, then a
    ''' "Code_" prefix when the first character is not a letter. For example, "3d motor" gives
    ''' "Code_3d_motor".
    ''' </summary>
    Private Function CleanNameForCodeVar(ByVal sName As String) As String
        Dim s As String = CleanNameForFileName(sName).Replace(" ", "_")
        If Not Char.IsLetter(s.FirstOrDefault) Then s = "Code_" + s
        Return s
    End Function

    ''' <summary>
    ''' Follows the same flow as CreateNewProjectLibrary, but writes the files straight into the
    ''' sketch directory with no library folder or properties file. Returns False only for
    ''' validation failures and otherwise True.
    ''' </summary>
    Private Function CreateNewProjectCodeFiles(ByVal sName As String, ByVal sExtensions As String, Optional ByVal DoCreateClass As Boolean = False) As Boolean

        sName = CleanNameForFileName(sName)

        Dim doc As Document = AppObject.ActiveDocument
        Dim p As EnvDTE.Project = Nothing
        p = ActiveProject
        If p Is Nothing Then Return False

        If sName = "" Then
            If p.ProjectItems.Count > 0 Then
                MsgBox("Create sketch code file: A name is required")
                Return False
            End If
            sName = p.Name & SketchBase.DefaultSketchCodeExtension
        End If

        If Not IsSketchProject(p) And p.ProjectItems.Count > 0 Then
            MsgBox("This 'add new file' function can only be used with an arduino sketch project")
            Return False
        End If

        Dim sPrimaryFile As String = ""
        If p.ProjectItems.Count > 0 Then
            sPrimaryFile = GetSketchFullName(p)
            If sPrimaryFile = "" And p.ProjectItems.Count > 0 Then
                MsgBox("Sketch not found for 'add new file'. The first file added to a sketch project must have the same name as the project")
                Return False
            End If
        End If
        Dim di As System.IO.DirectoryInfo
        If sPrimaryFile <> "" Then
            Dim fi As FileInfo = New FileInfo(sPrimaryFile)
            di = fi.Directory
        Else
            Dim fi As FileInfo = New FileInfo(p.FullName)
            di = fi.Directory
        End If

        Dim sa() As String = sExtensions.Split(";".ToCharArray)
        Dim sw As StringWriter = New System.IO.StringWriter
        Dim sCleanName As String = ""
        Dim sCleanClassName As String = ""
        ' Here a name ending in "class" keeps the full name as the class name. Otherwise "Class"
        ' is appended only when DoCreateClass is set, so "servo" with a class gives ServoClass
        ' with instance Servo, and without a class both names are Servo.
        If sName.ToLower.EndsWith("class") Then
            sCleanName = sName.Substring(0, sName.ToLower.LastIndexOf("class"))
            sCleanClassName = sName
        Else
            If sName.Length = 1 Then
                sCleanName = sName.Substring(0, 1).ToUpper
            Else
                sCleanName = sName.Substring(0, 1).ToUpper + sName.Substring(1)
            End If

            If DoCreateClass Then
                sCleanClassName = String.Concat(sCleanName, "Class")
            Else
                sCleanClassName = sCleanName
            End If
        End If
        ' Only spaces are replaced here; unlike the library creator, no Code_ prefix is added.
        sCleanName = sCleanName.Replace(" ", "_")
        sCleanClassName = sCleanClassName.Replace(" ", "_")

        For Each s In sa

            ' Files go beside the primary sketch, or beside the project file for an empty project.
            Dim fi As FileInfo = New FileInfo(di.FullName & "\" & sName & s)

            If Not fi.Exists Then
                Dim sr As StreamWriter = New StreamWriter(fi.FullName)

                If s.ToLower.IndexOf(".c") > -1 Then
                    sr.WriteLine("// ")
                    sr.WriteLine("// ")
                    sr.WriteLine("// ")
                    sr.WriteLine("")
                    sr.WriteLine("#include """ & sName & ".h""")
                    sr.WriteLine("")

                    If DoCreateClass Then
                        sw.WriteLine("class " + sCleanClassName)
                        sw.WriteLine("{")
                        sw.WriteLine(" protected:")
                        sw.WriteLine("")
                        sw.WriteLine("")
                        sw.WriteLine(" public:")
                        sw.WriteLine("" + vbTab + "void init();")
                        sw.WriteLine("};")
                        sw.WriteLine("")
                        sw.WriteLine("extern " + sCleanClassName + " " + sCleanName & ";")

                        sr.WriteLine("void " + sCleanClassName + "::init()")
                        sr.WriteLine("{")
                        sr.WriteLine("")
                        sr.WriteLine("")
                        sr.WriteLine("}")
                        sr.WriteLine("")
                        sr.WriteLine("")
                        sr.WriteLine(sCleanClassName + " " + sCleanName + ";")
                    End If
                End If

                If s.ToLower.IndexOf(".h") > -1 Then
                    sr.WriteLine("// " & sName & ".h")
                    sr.WriteLine("")
                    ' Here the guard uses sName with spaces as "_", upper-cased: "motor" gives "_MOTOR_h".
                    sr.WriteLine("#ifndef _" & sName.Replace(" ", "_").ToUpper & "_h")
                    sr.WriteLine("#define _" & sName.Replace(" ", "_").ToUpper & "_h")
                    sr.WriteLine("")
                    sr.WriteLine("#if defined(ARDUINO) && ARDUINO >= 100")
                    Dim include As String = "Arduino.h"
                    Try
                        If SketchEditor.SelectedBoard.get("vm.core.include") <> "" Then include = SketchEditor.SelectedBoard.get("vm.core.include")
                    Catch ex As Exception
                    End Try

                    sr.WriteLine(vbTab & "#include """ & include & """")
                    sr.WriteLine("#else")
                    sr.WriteLine(vbTab & "#include ""WProgram.h""")
                    sr.WriteLine("#endif")
                    sr.WriteLine("")
                    sr.Write(sw.ToString)
                    sr.WriteLine("")
                    sr.WriteLine("#endif")
                End If
                ' The extension is tested in lower case, like the others, so ".S" gets the
                ' assembly template too.
                If (s.ToLower.IndexOf(".s") > -1) Then
                    sr.Write(My.Resources.DotSExample)
                End If
                sr.WriteLine()
                sr.Close()

                Dim pi As EnvDTE.ProjectItem = Nothing
                Try
                    pi = p.ProjectItems.AddFromFile(fi.FullName)
                    Try
                        pi.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}").Activate()
                    Catch ex As Exception
                        MsgBox("Contoso Devices: Unable to open new document" & fi.FullName)
                    End Try

                    ' Unlike in the library creator, the per-type handling here runs only when the
                    ' add returned an item.
                    If pi IsNot Nothing Then

                        If s.ToLower = ".pde" Or s.ToLower = ".ino" Then
                            Me.ProjectIntelliRefreshRequired = True
                            ' Sketch files also have the project item's FileType property set to
                            ' 0.
                            pi.Properties.Item("FileType").Value = 0
                        ElseIf s.ToLower.IndexOf(".h") <> -1 Then
                            Dim iSrc As ProjectItem = Nothing
                            Try
                                iSrc = p.ProjectItems.Item(sPrimaryFile)
                            Catch
                            End Try
                            If iSrc Is Nothing Then
                                Try
                                    iSrc = p.ProjectItems.Item(Path.GetFileName(sPrimaryFile))
                                Catch
                                End Try
                            End If
                            If iSrc IsNot Nothing Then
                                If Not iSrc.IsOpen("{FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF}") Then
                                    Dim x = iSrc.FileCodeModel
                                    Dim viSrc = iSrc.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                                    viSrc.Activate()
                                End If
                                Try
                                    Dim sInclude = """" + fi.Name + """"
                                    With iSrc
                                        If .FileCodeModel.CodeElements.Count > 0 Then
                                            CType(CType(.FileCodeModel.CodeElements.Item(1), Object).StartPointOf(vsCMPart.vsCMPartWhole, 0), TextPoint).CreateEditPoint().Insert("#include " & sInclude & Chr(13) & Chr(10))
                                        End If
                                    End With
                                Catch ex As Exception
                                    Helper.VSPackage.StatusBarText = ex.Message
                                End Try
                            End If

                        ElseIf s.ToLower.IndexOf(".s") <> -1 Then
                            Dim iSrc As ProjectItem = Nothing
                            Try
                                iSrc = p.ProjectItems.Item(sPrimaryFile)
                            Catch
                            End Try
                            If iSrc Is Nothing Then
                                Try
                                    iSrc = p.ProjectItems.Item(System.IO.Path.GetFileName(sPrimaryFile))
                                Catch
                                End Try
                            End If
                            If iSrc IsNot Nothing Then
                                If Not iSrc.IsOpen("{FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF}") Then
                                    Dim x = iSrc.FileCodeModel
                                    Dim viSrc = iSrc.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                                    viSrc.Activate()
                                End If
                                Try
                                    Dim sInclude = """" + fi.Name + """"
                                    With iSrc
                                        If .FileCodeModel.CodeElements.Count > 0 Then
                                            CType(CType(.FileCodeModel.CodeElements.Item(1), Object).StartPointOf(vsCMPart.vsCMPartWhole, 0), TextPoint).CreateEditPoint().Insert("#include " & sInclude & Chr(13) & Chr(10))
                                        End If
                                    End With
                                Catch ex As Exception
                                    Helper.VSPackage.StatusBarText = ex.Message
                                End Try
                            End If


                        End If

                        ' The new file is activated again after any edit to the sketch, so it ends
                        ' up as the active document.
                        pi.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}").Activate()
                    End If
                Catch ex As Exception
                    ' Only a failed add is reported. Later failures (include insertion, opening)
                    ' leave the added file in the project and stay silent.
                    If pi Is Nothing Then
                        MsgBox("Unable to add the new file to the project " & fi.FullName & " " & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                    End If
                End Try
            End If
        Next

        ' Returns True even when every file already existed and nothing was created.
        Return True
    End Function

    ''' <summary>
    ''' Shows the unlicensed-debugger dialog only when DebugToolEnabled is False, and swallows any
    ''' error the dialog raises.
    ''' </summary>
    Sub ShowTryBuyNag()
        If Not DebugToolEnabled Then
            Try
                AddinDialogs.UnlicensedDebuggerDialog(False)
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
