' Keeps add-in settings in each Visual Studio project's Globals variables and reads them back
' through the class's default property. When the per-configuration option is on, keys get a
' "config.<platform>." prefix, so each solution platform holds its own board options and ports.
' The same part of the class decides which project counts as active, startup or debug target, with
' shared projects swapped for the startup project. It also adds or removes project items, and
' creates then opens the sketch's board.txt and debugger launch files.
Imports Microsoft.VisualStudio.CommandBars
Imports VSLangProj
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports Visual.Micro.Utils
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.Compiler
Imports Visual.Micro.EditorSupport
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.Debug
Imports Task = System.Threading.Tasks.Task
Imports EnvDTE80
Imports Microsoft.VisualStudio.Shell

Partial Public Class AddInApp
    Inherits SketchAddInAppBase

    Implements IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Writes one #include line for each .ino or .pde sketch file, matched without regard to case,
    ''' and skips every other code file. The path is relative to the primary sketch's folder and is
    ''' prefixed with "..\", so the include resolves one directory above the file that receives this
    ''' text. For example, a relative path of "Blink.ino" becomes #include "..\Blink.ino". If
    ''' includeFilesList is given, the same relative paths are added to it in the same order.
    ''' </summary>
    Private Sub AppendIntellisenseFileIncludeSource(ByVal sWriter As StringWriter, ByVal sk As SketchBuilder, Optional ByVal includeFilesList As List(Of String) = Nothing)
        For Each code As SketchCode In sk.getCode().Values
            If code.getFile().Extension.ToLower() = ".ino" Or code.getFile().Extension.ToLower() = ".pde" Then

                Dim codeRel As String = VmPathHelper.MakeRelativePath(sk.primaryFile.DirectoryName & Path.DirectorySeparatorChar, code.getFile().DirectoryName & Path.DirectorySeparatorChar & code.getFile().Name)
                ' An empty relative path falls back to the bare file name, so the include line
                ' never ends up as just "..\".
                If codeRel = "" Then
                    codeRel = code.getFile().Name
                End If
                sWriter.WriteLine(String.Format("#include ""..\{0}""", codeRel))

                If (Not includeFilesList Is Nothing) Then
                    includeFilesList.Add(codeRel)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when the file is not in the project. Otherwise it closes every open window of
    ''' the item and discards unsaved edits, then removes the item from the project.
    ''' </summary>
    Friend Sub ForceCloseAndRemoveFileFromProject(ByVal oProject As EnvDTE.Project, ByVal fn As String)
        Dim existingitem As EnvDTE.ProjectItem = ProjectContainsItem(oProject, fn)
        If Not existingitem Is Nothing Then
            If existingitem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                For Each w As EnvDTE.Window In existingitem.Document.Windows
                    w.Close(EnvDTE.vsSaveChanges.vsSaveChangesNo)
                Next
            End If
            existingitem.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Returns the item already in the project when there is one, so calling this twice never adds
    ''' the file twice.
    ''' </summary>
    Friend Function AddFileToProject(ByVal oProject As EnvDTE.Project, ByVal fileName As String) As EnvDTE.ProjectItem
        Dim existingitem As EnvDTE.ProjectItem = ProjectContainsItem(oProject, fileName)
        If existingitem Is Nothing Then
            existingitem = oProject.ProjectItems.AddFromFile(fileName)
        End If

        Return existingitem
    End Function

    ''' <summary>
    ''' An ArgumentException from the lookup counts as "not found" and gives Nothing. Any other
    ''' exception still reaches the caller.
    ''' </summary>
    Public Function ProjectContainsItem(ByVal p As EnvDTE.Project, ByVal fileName As String) As EnvDTE.ProjectItem
        Try
            Return FindProjectItem(p, fileName)
        Catch e As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The key has the form custom_&lt;boardId&gt;_&lt;optionId&gt;. For board "uno" and option
    ''' "cpu" that is custom_uno_cpu, which becomes config.&lt;platform&gt;.custom_uno_cpu when
    ''' options are saved per configuration. Returns "" when there is no project or no board.
    ''' </summary>
    Public Function GetProjectBoardOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Board) As String
        If oProject Is Nothing Then
            Return ""
        End If

        If Not oBoard Is Nothing Then
            If AppSettings.ToolsSaveBoardPortPerConfig Then
                Return GetProjectConfigurationStringProperty("custom_" & oBoard.getId() & "_" & mId, oProject)
            Else
                Return Me(oProject, "custom_" & oBoard.getId() & "_" & mId)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Must pick keys the same way GetProjectBoardOptionProperty does, or a saved value will not be
    ''' read back.
    ''' </summary>
    Public Sub SetProjectBoardOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Board, ByVal value As String)
        If AppSettings.ToolsSaveBoardPortPerConfig Then
            SetProjectConfigurationStringProperty("custom_" & oBoard.getId() & "_" & mId, oProject, value)
        Else
            SetProjectStringProperty("custom_" & oBoard.getId() & "_" & mId, oProject, value)
        End If
    End Sub

    ''' <summary>
    ''' Debug options are always stored per solution platform, whatever the per-configuration
    ''' setting says.
    ''' </summary>
    Public Function GetProjectBoardDebugOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Board) As String
        If oProject Is Nothing Then
            Return ""
        End If

        If Not oBoard Is Nothing Then
            ' "customdebug" & "_" builds the same prefix the setter uses as one literal. The two
            ' must stay identical.
            Return GetProjectConfigurationStringProperty("customdebug" & "_" & oBoard.getId() & "_" & mId, oProject)
        End If
        Return ""
    End Function

    Public Sub SetProjectBoardDebugOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Board, ByVal value As String)
        SetProjectConfigurationStringProperty("customdebug_" & oBoard.getId() & "_" & mId, oProject, value)
    End Sub

    ''' <summary>
    ''' Turning ToolsSaveBoardPortPerConfig on or off changes which key is used. Values saved under
    ''' the other mode stay stored but are no longer read.
    ''' </summary>
    Public Sub SetProjectOrConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object, ByVal sValue As String)
        If AppSettings.ToolsSaveBoardPortPerConfig Then
            Dim platName As String = "config." & GetSolutionPlatform() & "."
            AddPersistedProjectProperty(platName & sName, sValue, oProject)
        Else
            AddPersistedProjectProperty(sName, sValue, oProject)
        End If
    End Sub

    Public Function GetProjectOrConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object) As String
        If AppSettings.ToolsSaveBoardPortPerConfig Then
            Dim platName As String = "config." & GetSolutionPlatform() & "."
            Return Me(oProject, platName & sName)
        Else
            Return Me(oProject, sName)
        End If
    End Function

    ''' <summary>
    ''' Every failure is swallowed, so a caller cannot tell whether the value was stored. A missing
    ''' project does nothing, and Nothing is stored as "".
    ''' </summary>
    Public Sub AddPersistedProjectProperty(ByVal sName As String, ByVal sValue As String, ByVal oProject As Object)
        Try
            If oProject Is Nothing Then
                Return
            End If

            If sValue Is Nothing Then
                sValue = ""
            End If

            Try
                ' When the stored value already matches, the method returns without writing to the
                ' project globals.
                If Array.IndexOf(oProject.Globals.VariableNames, sName) > -1 Then
                    Dim existingVal = oProject.Globals.VariableValue(sName)
                    If existingVal.ToString = sValue Then
                        Return
                    End If
                End If
            Catch ex As Exception
            End Try


            Try
                oProject.Globals.VariableValue(sName) = sValue
                ' The flag is True when the variable now exists but is not yet marked to persist.
                ' Setting VariablePersists makes Visual Studio save the value with the project,
                ' not just keep it for the session.
                Dim isPersisted As Boolean = (Array.IndexOf(oProject.Globals.VariableNames, sName) > -1) And (oProject.Globals.VariablePersists(sName) = False)
                If isPersisted = True Then
                    oProject.Globals.VariablePersists(sName) = True
                End If
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetProjectConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object, ByVal sValue As String)
        Dim platName As String = "config." & GetSolutionPlatform() & "."
        AddPersistedProjectProperty(platName & sName, sValue, oProject)
    End Sub

    Public Sub SetProjectStringProperty(ByVal sName As String, ByVal oProject As Object, ByVal sValue As String)
        AddPersistedProjectProperty(sName, sValue, oProject)
    End Sub

    Public Function GetProjectStringProperty(ByVal sName As String, ByVal oProject As Object) As String
        Return Me(oProject, sName)
    End Function

    ''' <summary>
    ''' Reads the key config.&lt;platform&gt;.&lt;name&gt; for the current solution platform.
    ''' </summary>
    Public Function GetProjectConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object) As String
        Dim platName As String = "config." & GetSolutionPlatform() & "."
        Dim selectedProject = AppObject.Solution.Projects.Item(1)
        Return Me(oProject, platName & sName)
    End Function

    ''' <summary>
    ''' Default property, which is why the code calls it as Me(project, name). It returns "" for a
    ''' missing project, a missing variable or any access error, so a missing key reads the same as
    ''' an empty value.
    ''' </summary>
    Default Public ReadOnly Property PersistedProjectProperty(ByVal oProject As Object, ByVal sName As String) As String
        Get
            If oProject Is Nothing Then Return ""
            Try
                If Array.IndexOf(oProject.Globals.VariableNames, sName) > -1 Then
                    Dim existingVal = oProject.Globals.VariableValue(sName)
                    Return CStr(existingVal)
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' AppObject, AppObjectDTE2 and thisApplication all return the same _applicationObject, each
    ''' typed differently.
    ''' </summary>
    Public ReadOnly Property AppObject() As EnvDTE.DTE
        Get
            Return _applicationObject
        End Get
    End Property

    Public ReadOnly Property AppObjectDTE2() As DTE2
        Get
            Return _applicationObject
        End Get
    End Property

    Public ReadOnly Property AddInConfigPath() As String
        Get
            Return _VSAddInConfigPath
        End Get
    End Property

    ''' <summary>
    ''' StartupProjects(0) is used as the index into Solution.Projects. The result is Nothing when
    ''' the solution has no projects, has no startup projects, or the lookup fails.
    ''' </summary>
    Private ReadOnly Property StartupProject() As EnvDTE.Project
        Get
            Try
                If (App.Solution.Projects.Count > 0) Then
                    With App.Solution.SolutionBuild
                        If .StartupProjects Is Nothing Then
                            Return Nothing
                        End If
                        Return App.Solution.Projects.Item(.StartupProjects(0))
                    End With
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' AlwaysDebugStartCodeEditorProject chooses between the editor-first and startup-first
    ''' lookups. If the chosen one finds nothing, ActiveProject is tried last.
    ''' </summary>
    Private Function GetDebugStartProject()
        Dim debugProject As Object = Nothing

        If (AppSettings.AlwaysDebugStartCodeEditorProject) Then
            debugProject = ActiveOrStartUpProject
        Else
            debugProject = StartupProject
        End If

        If (debugProject Is Nothing) Then
            debugProject = ActiveProject
        End If

        Return debugProject
    End Function

    ''' <summary>
    ''' Prefers the active project and falls back to the startup project.
    ''' </summary>
    Public ReadOnly Property ActiveOrStartUpProject() As Object
        Get
            Dim ActiveProject = Me.ActiveProject
            If ActiveProject Is Nothing Then
                ActiveProject = StartupProject
            End If
            Return ActiveProject
        End Get
    End Property

    ''' <summary>
    ''' The reverse order of ActiveOrStartUpProject: the startup project first, then the active
    ''' project.
    ''' </summary>
    Public ReadOnly Property StartupOrActiveProject() As Object
        Get
            Dim project = StartupProject
            If project Is Nothing Then
                project = Me.ActiveProject
            End If
            Return project
        End Get
    End Property

    ''' <summary>
    ''' Looks in three stages and returns the first hit. First, when AlwaysBuildCodeEditorProject is
    ''' set, it takes the project of the active document, but only if that project is a sketch
    ''' project. Next it takes the first project selected in the solution, whether or not it is a
    ''' sketch. Last comes the single-project case below.
    ''' </summary>
    Public ReadOnly Property ActiveProject() As Object
        Get
            Try
                Dim project As Object = Nothing
                If (AppSettings.AlwaysBuildCodeEditorProject) Then
                    Try
                        If (Not (AppObject.ActiveDocument Is Nothing) AndAlso Not AppObject.ActiveDocument.ProjectItem Is Nothing) Then
                            project = AppObject.ActiveDocument.ProjectItem.ContainingProject
                            If (Not project Is Nothing) Then
                                Try
                                    ' A shared project cannot be a build target, so the startup
                                    ' project takes its place before the sketch check.
                                    If project.Object.IsSharedProject Then
                                        project = StartupProject
                                    End If
                                Catch ex As Exception
                                End Try

                                ' When the document's project is not a sketch, the lookup falls
                                ' through to the selected project instead of returning.
                                If IsSketchProject(project) Then
                                    Return project
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If

                If (Not AppObject.ActiveSolutionProjects Is Nothing AndAlso AppObject.ActiveSolutionProjects.Length > 0) Then
                    project = AppObject.ActiveSolutionProjects.GetValue(0)

                    Try
                        If ((Not project.Object Is Nothing) AndAlso project.Object.IsSharedProject) Then
                            With (App.Solution.SolutionBuild)
                                project = App.Solution.Projects.Item(.StartupProjects(0))
                            End With
                        End If
                    Catch
                    End Try
                    Return project
                End If
            Catch e As Exception
            End Try

            Try
                ' Gives the only project when C++ folder-only projects are enabled and the
                ' solution has a file name but a full name with no ".".
                If canDoCppDirOnlyProjects AndAlso AppObject.Solution.IsOpen() AndAlso AppObject.Solution.Projects.Count = 1 AndAlso
                    Not String.IsNullOrEmpty(AppObject.Solution.FileName) AndAlso Not AppObject.Solution.FullName().Contains(".") Then

                    Return AppObject.Solution.Projects.Item(1)
                End If
            Catch
            End Try

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Does the same as ActiveProject without the active-document stage and without any sketch
    ''' check.
    ''' </summary>
    Public ReadOnly Property ActiveVSProject() As Object
        Get
            Try
                Dim project As Object = Nothing
                If (Not AppObject.ActiveSolutionProjects Is Nothing AndAlso AppObject.ActiveSolutionProjects.Length > 0) Then
                    project = AppObject.ActiveSolutionProjects.GetValue(0)

                    Try
                        If project.Object.IsSharedProject Then
                            With (App.Solution.SolutionBuild)
                                project = App.Solution.Projects.Item(.StartupProjects(0))
                            End With
                        End If
                    Catch
                    End Try
                    Return project
                End If
            Catch
            End Try

            Try
                If canDoCppDirOnlyProjects AndAlso AppObject.Solution.IsOpen() AndAlso AppObject.Solution.Projects.Count = 1 AndAlso
                    Not String.IsNullOrEmpty(AppObject.Solution.FileName) AndAlso Not AppObject.Solution.FullName().Contains(".") Then

                    Return AppObject.Solution.Projects.Item(1)
                End If
            Catch
            End Try

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property thisApplication() As EnvDTE.DTE
        Get
            Return _applicationObject
        End Get
    End Property

    ''' <summary>
    ''' Limits message pumping to once every 700 ms. If it pumped at 0 ms, a call at 300 ms returns
    ''' at once and a call at 800 ms pumps again.
    ''' </summary>
    Public Sub UIYield()
        Try
            ' A throttled call returns before either timestamp update, so the window is counted
            ' from the last real pump.
            If LastUIYieldTime.ToOADate > (DateTime.Now.AddMilliseconds(-700)).ToOADate Then
                Return
            End If
            LastUIYieldTime = DateTime.Now
            Application.DoEvents()
            Task.Yield()
        Catch ex As Exception
        End Try
        ' Runs after a normal pass and after a caught exception, but not after the early return.
        LastUIYieldTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Works in the sketch's folder, or in the project file's folder when the project has no items.
    ''' A project with items but no matching sketch gets a message box and no file.
    ''' </summary>
    Private Sub CreateNewProjectBoardTXT(ByVal initialText As String)
        Dim doc As EnvDTE.Document = AppObject.ActiveDocument
        Dim oProject As EnvDTE.Project = Nothing

        oProject = ActiveProject

        Dim sketchName As String = ""
        If (oProject.ProjectItems.Count > 0) Then
            sketchName = GetSketchFullName(oProject)

            If sketchName = "" And oProject.ProjectItems.Count > 0 Then
                MsgBox("Arduino project not found. For Arduino, the project must include a .ino of the same name and both must exist in a folder of the same name.")
                Return
            End If
        End If

        Dim boardFolder As DirectoryInfo
        If sketchName <> "" Then
            Dim f As New FileInfo(sketchName)
            boardFolder = f.Directory
        Else
            Dim f As New FileInfo(oProject.FullName())
            boardFolder = f.Directory
        End If

        Dim boardFile As String = Path.Combine(boardFolder.FullName, "board.txt")

        Try
            Dim existingitem As EnvDTE.ProjectItem
            ' A new board.txt starts with a comment header naming the folder, then initialText. An
            ' existing file is left unchanged and only re-added, and an error from that add is
            ' ignored.
            If Not File.Exists(boardFile) Then
                McuUtils.MicroIO.FileHelper.WriteAllText(boardFile, "# " & boardFolder.Name & " build property overrides" & vbCrLf & "#" & vbCrLf & vbCrLf & vbCrLf & initialText)
                Dim t = oProject.ProjectItems.AddFromFile(boardFile)
            Else
                Try
                    Dim t = oProject.ProjectItems.AddFromFile(boardFile)
                Catch

                End Try
            End If

            ' The item is found by name among the project's top-level items and opened as text
            ' only if no view is already open.
            existingitem = oProject.ProjectItems.Item("board.txt")
            If Not existingitem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                existingitem.Open(EnvDTE.Constants.vsViewKindTextView)
                existingitem.Document.Activate()
            End If
        Catch ex As Exception
            MsgBox("Unable to create or open board.txt: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same sketch-folder rules as CreateNewProjectBoardTXT, but creates a debugger
    ''' launch JSON file from the bundled default template.
    ''' </summary>
    Private Sub CreateLocalCustomMIDebugger()
        Dim doc As EnvDTE.Document = AppObject.ActiveDocument
        Dim oProject As EnvDTE.Project = Nothing

        oProject = ActiveProject

        Dim sketchName As String = ""
        If (oProject.ProjectItems.Count > 0) Then
            sketchName = GetSketchFullName(oProject)

            If sketchName = "" And oProject.ProjectItems.Count > 0 Then
                MsgBox("Arduino project not found. For Arduino, the project must include a .ino of the same name and both must exist in a folder of the same name.")
                Return
            End If
        End If

        Dim boardFolder As DirectoryInfo
        If sketchName <> "" Then
            Dim f As New FileInfo(sketchName)
            boardFolder = f.Directory
        Else
            Dim f As New FileInfo(oProject.FullName())
            boardFolder = f.Directory
        End If

        Dim platform As String = GetSolutionPlatform()
        ' The file name is keyed by the board's build.board value and the solution platform. Board
        ' "uno" on platform "x86" gives uno.x86.debugger_launch.json, and an empty board value
        ' gives x86.debugger_launch.json.
        Dim boardName As String = SelectedBoard(oProject).getMergeAndToString("build.board")

        Dim dbgFile As String
        If boardName <> "" Then
            dbgFile = Path.Combine(boardFolder.FullName, boardName & "." & platform & ".debugger_launch.json")
        Else
            dbgFile = Path.Combine(boardFolder.FullName, platform & ".debugger_launch.json")
        End If

        Try
            Dim existingitem As EnvDTE.ProjectItem
            ' The template is copied only when the file does not exist, so later edits to an
            ' existing file are kept.
            If Not File.Exists(dbgFile) Then
                ' The template is read from beside the running assembly. If it is missing, the
                ' outer Catch reports the error and no file is created.
                Dim lanucherFileDfault As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "Micro Platforms\default\debuggers\VM_MI\debugger_launch.json")
                Dim text = File.ReadAllText(lanucherFileDfault)

                File.WriteAllText(dbgFile, text)
                Dim t = oProject.ProjectItems.AddFromFile(dbgFile)
            Else
                Try
                    Dim t = oProject.ProjectItems.AddFromFile(dbgFile)
                Catch ex As Exception
                End Try
            End If

            ' Finds the item by its file name only, matching the name used when the file was
            ' created.
            existingitem = oProject.ProjectItems.Item(Path.GetFileName(dbgFile))
            If Not existingitem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                existingitem.Open(EnvDTE.Constants.vsViewKindTextView)
                existingitem.Document.Activate()
            End If
        Catch ex As Exception
            MsgBox("Unable to create or open the debugger launch file: " & ex.Message)
        End Try

    End Sub

End Class
