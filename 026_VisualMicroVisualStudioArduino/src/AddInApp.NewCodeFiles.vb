' Extends the add-in class with accessors for the automation objects and the active project, a
' message-pump helper, a dialog hook, and a routine that creates new sketch source files.
' CreateNewProjectCodeFiles resolves the active project and its sketch folder, then derives a
' class name and an instance name from the requested name. For each requested extension it writes
' a template file and adds it to the project. Class text built while writing a .cpp file is reused
' by a later .h file, and each new header is included at the top of the sketch's main file.
#Region "references"

Imports EnvDTE80
Imports EnvDTE
Imports Extensibility
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.ComponentModel
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCCodeModel
Imports System.Runtime.InteropServices.Marshal
Imports System.IO


Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.RSAKey.Helper
Imports processing.app
Imports processing.app.debug
Imports processing.app.helpers
Imports processing.app.debug.targetDescriptors
Imports processing.app.helpers.PreProcessor
Imports processing.app.preproc
Imports processing.app.windows.forms.PropertyGridEx
Imports processing.app.windows.serialmon
Imports Visual.Micro.McuUtils


#End Region


Partial Public Class AddInApp
    Implements processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

#Region "VS Callable properties"

    ''' <summary>
    ''' Returns the first entry of the solution's active projects, or Nothing when there are none or
    ''' the automation call throws.
    ''' </summary>
    Public Shadows ReadOnly Property ActiveProject() As Project
        Get
            Try

                Dim firstProject As Project = Nothing
                If AppObject.ActiveSolutionProjects IsNot Nothing Then
                    If AppObject.ActiveSolutionProjects.Length > 0 Then
                        firstProject = AppObject.ActiveSolutionProjects.GetValue(0)
                        Return firstProject
                    End If
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property thisApplication() As EnvDTE.DTE
        Get
            Return _applicationObject
        End Get
    End Property

    Public ReadOnly Property thisAddInInstance() As EnvDTE.AddIn
        Get
            Return _addInInstance
        End Get
    End Property

    Public ReadOnly Property CommandBars() As Microsoft.VisualStudio.CommandBars.CommandBars
        Get
            Return _CommandBars
        End Get
    End Property

    ''' <summary>
    ''' Pumps pending Windows messages so the UI can repaint during long work; any exception from
    ''' the pump is ignored.
    ''' </summary>
    Public Sub UIYield()
        Try
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Shows the unlicensed dialog only when DebugToolEnabled is false and Helper.RandomCanDo
    ''' returns true.
    ''' </summary>
    Public Sub ShowTryBuyNag() Implements processing.app.debug.IdeMessageConsumer.ShowTryBuyNag

        If Not DebugToolEnabled AndAlso Helper.RandomCanDo() Then _
            AddinDialogs.UnlicensedDebuggerDialog(False)


    End Sub

    ''' <summary>
    ''' Returns False with a message when no project is active, the name is missing or the project
    ''' is not a sketch project; otherwise returns True. Existing files are skipped without notice.
    ''' </summary>
    Private Function CreateNewProjectCodeFiles(ByVal sName As String, ByVal sExtensions As String) As Boolean


        Dim dte As EnvDTE.Document = AppObject.ActiveDocument
        Dim myProject As Project = Nothing
        myProject = ActiveProject
        If myProject Is Nothing Then Return False

        ' An empty name is accepted only for a project with no items, where the project name plus
        ' the default sketch extension becomes the base name.
        If sName = "" Then
            If myProject.ProjectItems.Count > 0 Then
                MsgBox("Create sketch file: A name is required")
                Return False
            Else
                sName = String.Concat(myProject.Name, processing.app.SketchBase.DefaultSketchCodeExtension)
            End If
        End If

        If (Not IsSketchProject(myProject) And myProject.ProjectItems.Count > 0) Then
            MsgBox("This 'add new file' function can only be used with an arduino sketch project")
            Return False
        End If

        Dim sSketchFullName As String = ""
        ' A non-empty project must already contain a file named after the project; that file's
        ' folder becomes the target for the new files.
        If myProject.ProjectItems.Count > 0 Then
            sSketchFullName = GetSketchFullName(myProject)
            If sSketchFullName = "" And myProject.ProjectItems.Count > 0 Then
                MsgBox("Sketch not found for 'add new file'. The first file added to a sketch project must have the same name as the project")
                Return False
            End If
        End If
        Dim fiSketchFile As IO.FileInfo
        Dim fiProjectFile As IO.FileInfo
        Dim di As IO.DirectoryInfo
        If sSketchFullName <> "" Then
            fiSketchFile = New IO.FileInfo(sSketchFullName)
            di = fiSketchFile.Directory
        Else
            ' An empty project has no sketch yet, so the new files go next to the project file.
            fiProjectFile = New IO.FileInfo(myProject.FullName)
            di = fiProjectFile.Directory
        End If

        Dim bOpend As Boolean = False

        Dim aExts As String() = sExtensions.Split(";".ToCharArray)
        ' Collects the class declaration while the .cpp template is written, so a header processed
        ' later in the loop can embed it. With ".cpp;.h" the header gets the class; with
        ' ".h;.cpp", or when the .cpp already exists, the header gets none.
        Dim ssObject As New StringWriter


        Dim sObjectInstance As String = ""
        Dim sClassName As String = ""
        ' The check ignores case. For example "LedClass" gives instance "Led" and class
        ' "LedClass", while "motor" gives instance "Motor" and class "MotorClass".
        If sName.ToLower().EndsWith("class") Then
            sObjectInstance = sName.Substring(0, sName.ToLower.LastIndexOf("class"))
            sClassName = sName
        Else
            If sName.Length() = 1 Then
                sObjectInstance = sName.Substring(0, 1).ToUpper()
            Else
                sObjectInstance = sName.Substring(0, 1).ToUpper() + sName.Substring(1)
            End If
            sClassName = sObjectInstance + "Class"
        End If
        ' Spaces become underscores only in the C++ identifiers, so "my motor" gives
        ' "My_motorClass" and "My_motor". The file names and #include lines keep the space.
        sObjectInstance = sObjectInstance.Replace(" ", "_")
        sClassName = sClassName.Replace(" ", "_")

        ' Each ";"-separated extension yields one file named base name plus extension in the
        ' target folder.
        For Each sExt As String In aExts
            Dim fiTest As New IO.FileInfo(String.Concat(di.FullName, "\", sName, sExt))
            If Not fiTest.Exists() Then
                Dim swObject As New IO.StreamWriter(fiTest.FullName)

                ' ".c" also matches ".cpp", so both get the header comments and the #include of
                ' the matching .h. Only extensions containing "cpp" also get the class skeleton.
                If sExt.ToLower.IndexOf(".c") > -1 Then
                    swObject.WriteLine("// ")
                    swObject.WriteLine("// ")
                    swObject.WriteLine("// ")
                    swObject.WriteLine("")
                    swObject.WriteLine("#include """ + sName + ".h""")
                    swObject.WriteLine("")
                    If sExt.ToLower.IndexOf("cpp") > -1 Then
                        ssObject.WriteLine("class " + sClassName)
                        ssObject.WriteLine("{")
                        ssObject.WriteLine(" protected:")
                        ssObject.WriteLine("")
                        ssObject.WriteLine("")
                        ssObject.WriteLine(" public:")
                        ssObject.WriteLine("	void init();")
                        ssObject.WriteLine("};")
                        ssObject.WriteLine("")

                        ' The header declares the instance as extern and the .cpp defines it, so
                        ' every file including the header shares the same object.
                        ssObject.WriteLine("extern " & sClassName & " " & sObjectInstance & ";")

                        swObject.WriteLine("void " + sClassName + "::init()")
                        swObject.WriteLine("{")
                        swObject.WriteLine("")
                        swObject.WriteLine("")
                        swObject.WriteLine("}")
                        swObject.WriteLine("")
                        swObject.WriteLine("")
                        swObject.WriteLine(sClassName + " " + sObjectInstance + ";")
                    End If
                End If
                If sExt.ToLower.IndexOf(".h") > -1 Then
                    swObject.WriteLine("// " + sName + ".h")
                    swObject.WriteLine("")
                    ' Guard name comes from the upper-cased file name with spaces as "_", e.g.
                    ' "motor" gives _MOTOR_h.
                    swObject.WriteLine("#ifndef _" + sName.Replace(" ", "_").ToUpper() + "_h")
                    swObject.WriteLine("#define _" + sName.Replace(" ", "_").ToUpper() + "_h")
                    swObject.WriteLine("")
                    ' Cores at version 100 or later get the board's core header, and older ones
                    ' get WProgram.h.
                    swObject.WriteLine("#if defined(ARDUINO) && ARDUINO >= 100")
                    Dim sArduino As String = "arduino.h"
                    Try
                        ' A board property "vm.core.include" overrides the default core header.
                        ' Any exception while reading it keeps "arduino.h".
                        If (SketchEditor.SelectedBoard.[get]("vm.core.include") <> "") Then
                            sArduino = SketchEditor.SelectedBoard.[get]("vm.core.include")
                        End If
                    Catch e As Exception
                    End Try
                    swObject.WriteLine("	#include """ + sArduino + """")
                    swObject.WriteLine("#else")
                    swObject.WriteLine("	#include ""WProgram.h""")
                    swObject.WriteLine("#endif")
                    swObject.WriteLine("")
                    swObject.Write(ssObject.ToString())
                    swObject.WriteLine("")
                    swObject.WriteLine("#endif")
                End If

                ' Closing the writer flushes the file before the IDE adds and opens it.
                swObject.WriteLine()
                swObject.Close()

                Dim pi As EnvDTE.ProjectItem = Nothing
                Try
                    Dim itmX As ProjectItem = myProject.ProjectItems.AddFromFile(fiTest.FullName)
                    Dim win As EnvDTE.Window
                    Try
                        win = itmX.Open(EnvDTE.Constants.vsViewKindCode)
                        win.Activate()
                    Catch ex As Exception
                        MsgBox(String.Concat("Visual Micro: Unable to open new document", fiTest.FullName))
                    End Try
                    If Not itmX Is Nothing Then
                        ' A new sketch-type file only sets ProjectIntelliRefreshRequired and is
                        ' not included anywhere.
                        If sExt.ToLower = ".pde" Or sExt.ToLower = ".ino" Then
                            Me.ProjectIntelliRefreshRequired = True
                        ElseIf sExt.ToLower.IndexOf(".h") <> -1 Then
                            Dim pitem As ProjectItem = Nothing
                            Try
                                ' The sketch item is looked up by full path, then by file name.
                                ' Lookup errors are swallowed, so an empty project or a missing
                                ' sketch leaves pitem Nothing and skips inserting the include.
                                pitem = myProject.ProjectItems.Item(sSketchFullName)
                            Catch
                            End Try
                            If pitem Is Nothing Then
                                Try
                                    pitem = myProject.ProjectItems.Item(IO.Path.GetFileName(sSketchFullName))
                                Catch
                                End Try
                            End If
                            If Not pitem Is Nothing Then
                                ' The sketch is opened first if needed, so its code model can be
                                ' edited.
                                If Not pitem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                                    Dim cm As EnvDTE.FileCodeModel = pitem.FileCodeModel
                                    win = pitem.Open(EnvDTE.Constants.vsViewKindCode)
                                    win.Activate()
                                End If
                                Try
                                    Dim sTest As String = String.Concat("""", fiTest.Name, """")
                                    Dim item As ProjectItem = pitem
                                    ' Code element collections are 1-based. Inserting at the start
                                    ' of the first element puts #include "name.h" above the
                                    ' sketch's first declaration. A failure only shows its message
                                    ' on the status bar.
                                    If item.FileCodeModel.CodeElements.Count > 0 Then
                                        Dim cm As CodeElement = item.FileCodeModel.CodeElements.Item(1)
                                        Dim pStart As TextPoint = cm.StartPointOf(vsCMPart.vsCMPartWhole, 0)
                                        pStart.CreateEditPoint().Insert("#include " + sTest + ControlChars.CrLf)
                                    End If

                                Catch e As Exception
                                    AppObject.StatusBar.Text = e.Message

                                End Try
                            End If
                        End If
                        ' The new file is reopened and activated, so it ends up in front even
                        ' after the sketch window was activated above.
                        win = itmX.Open(EnvDTE.Constants.vsViewKindCode)
                        win.Activate()
                    End If

                Catch ex As Exception
                    ' A failure here aborts only this extension, and the loop continues with the
                    ' next one.
                    MsgBox(String.Concat("Unable to add new document ", fiTest.FullName, ": ", ex.Message))
                End Try

            End If

        Next

        ' True is returned even when some files were skipped or failed to be added.
        Return True
    End Function


#End Region


End Class
