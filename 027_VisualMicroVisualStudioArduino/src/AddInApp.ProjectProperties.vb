' Gives the add-in a way to manage Visual Studio projects through the EnvDTE automation model:
' adding and removing project items, storing settings as project Globals variables, picking which
' project to act on, and creating per-project board.txt and debugger launch files. The
' board-option getters and setters build a key of the form custom_<boardId>_<mId>. When
' AppSettings.ToolsSaveBoardPortPerConfig is on, they prefix it with config.<platform>. and then
' pass it to AddPersistedProjectProperty or PersistedProjectProperty, which hold the only Globals
' reads and writes. ActiveProject and its variants decide the target project, and both file
' creators act on the project it returns.
Imports Microsoft.VisualStudio.PlatformUI
Imports System.Windows.Forms
Imports System.Threading.Tasks
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils
Imports Microsoft.VisualStudio.Shell

Partial Public Class AddInApp
  Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
  Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer, System.Windows.Forms.IWin32Window

  ''' <summary>
  ''' When true, ActiveProject and ActiveVSProject can also fall back to the only project of an open
  ''' solution whose full name has no dot.
  ''' </summary>
  Private canDoCppDirOnlyProjects As Boolean
  Private _addInInstance As EnvDTE.AddIn

  ''' <summary>
  ''' Writes an #include line for each .ino or .pde code file of the sketch, with the path relative
  ''' to the primary file's folder, so the generated source pulls in every sketch file.
  ''' </summary>
  Private Sub AppendIntellisenseFileIncludeSource(ByVal sWriter As System.IO.StringWriter, ByVal sk As Global.Visual.Micro.TorneZaAPI.SketchBuilder, Optional ByVal includeFilesList As System.Collections.Generic.List(Of String) = Nothing)
    For Each sc As Global.Visual.Micro.TorneZaAPI.SketchCode In sk.getCode().Values
      ' The extension is lowered before comparing, so ".INO" and ".Pde" also match; other
      ' extensions are skipped.
      If sc.getFile.Extension.ToLower = ".ino" Or sc.getFile.Extension.ToLower = ".pde" Then
        Dim relativePath As String = Global.Visual.Micro.Utils.VmPathHelper.MakeRelativePath(sk.primaryFile.DirectoryName & System.IO.Path.DirectorySeparatorChar, sc.getFile.DirectoryName & System.IO.Path.DirectorySeparatorChar & sc.getFile.Name)
        ' An empty relative path falls back to the bare file name so the include line is never
        ' blank.
        If relativePath = "" Then relativePath = sc.getFile.Name
        sWriter.WriteLine("#include " & ControlChars.Quote & relativePath & ControlChars.Quote)
        ' The optional list receives the same paths in the same order as the lines written.
        If (Not includeFilesList Is Nothing) Then includeFilesList.Add(relativePath)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Does nothing when the file is not in the project; otherwise it discards unsaved edits, because
  ''' windows are closed with vsSaveChangesNo.
  ''' </summary>
  Friend Sub ForceCloseAndRemoveFileFromProject(ByVal oProject As EnvDTE.Project, ByVal fn As String)
    Dim pi As EnvDTE.ProjectItem = ProjectContainsItem(oProject, fn)
    If Not pi Is Nothing Then
      ' Document.Windows is only walked when the item is open in some view.
      If (pi.IsOpen(EnvDTE.Constants.vsViewKindAny)) Then
        For Each w As EnvDTE.Window In pi.Document.Windows
          w.Close(EnvDTE.vsSaveChanges.vsSaveChangesNo)
        Next
      End If
      ' ProjectItem.Remove takes the item out of the project; it does not delete the file (that is
      ' Delete).
      pi.Remove()
    End If
  End Sub

  Friend Function AddFileToProject(ByVal oProject As EnvDTE.Project, ByVal fileName As String) As EnvDTE.ProjectItem
    ' The existing item is returned as-is, so calling this twice never adds a duplicate entry.
    Dim pi As EnvDTE.ProjectItem = ProjectContainsItem(oProject, fileName)
    If pi Is Nothing Then pi = oProject.ProjectItems.AddFromFile(fileName)
    Return pi
  End Function

  Public Function ProjectContainsItem(ByVal p As EnvDTE.Project, ByVal fileName As String) As EnvDTE.ProjectItem
    Try
      ' Only ArgumentException is turned into Nothing, meaning "not found"; any other exception
      ' reaches the caller.
      Return FindProjectItem(p, fileName)
    Catch ae As ArgumentException
      Return Nothing
    End Try
  End Function

#Region "Board Props"
  ''' <summary>
  ''' Returns "" when the project or board is missing. Example: board id "uno" and mId "cpu" give
  ''' key "custom_uno_cpu", and with per-config saving on, "config.&lt;platform&gt;.custom_uno_cpu".
  ''' </summary>
  Public Function GetProjectBoardOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Global.Visual.Micro.TorneZaAPI.Board) As String
    If oProject Is Nothing Then Return ""
    If oBoard Is Nothing Then Return ""
    If AppSettings.ToolsSaveBoardPortPerConfig Then
      Return GetProjectConfigurationStringProperty("custom_" & oBoard.getId & "_" & mId, oProject)
    End If
    Return PersistedProjectProperty(oProject, "custom_" & oBoard.getId & "_" & mId)
  End Function
  Public Sub SetProjectBoardOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Global.Visual.Micro.TorneZaAPI.Board, ByVal value As String)
    ' Uses the same key and the same per-config switch as GetProjectBoardOptionProperty, so a
    ' value written here is read back there.
    If AppSettings.ToolsSaveBoardPortPerConfig Then
      SetProjectConfigurationStringProperty("custom_" & oBoard.getId & "_" & mId, oProject, value)
      Return
    End If
    SetProjectStringProperty("custom_" & oBoard.getId & "_" & mId, oProject, value)
  End Sub

  Public Function GetProjectBoardDebugOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Global.Visual.Micro.TorneZaAPI.Board) As String
    If oProject Is Nothing Then Return ""
    If oBoard Is Nothing Then Return ""
    ' Debug options are always stored per configuration, whatever the ToolsSaveBoardPortPerConfig
    ' setting, under a customdebug_ prefix.
    Return GetProjectConfigurationStringProperty("customdebug_" & oBoard.getId & "_" & mId, oProject)
  End Function
  Public Sub SetProjectBoardDebugOptionProperty(ByVal mId As String, ByVal oProject As Object, ByVal oBoard As Global.Visual.Micro.TorneZaAPI.Board, ByVal value As String)
    SetProjectConfigurationStringProperty("customdebug_" & oBoard.getId & "_" & mId, oProject, value)
  End Sub

  Public Sub SetProjectOrConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object, ByVal sValue As String)
    ' The same per-config switch as the board options, applied to any caller-supplied name.
    If AppSettings.ToolsSaveBoardPortPerConfig Then
      Dim configSection As String = "config." & GetSolutionPlatform() & "."
      AddPersistedProjectProperty(configSection & sName, sValue, oProject)
      Return
    End If
    AddPersistedProjectProperty(sName, sValue, oProject)
  End Sub
  Public Function GetProjectOrConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object) As String
    If AppSettings.ToolsSaveBoardPortPerConfig Then
      Dim configSection As String = "config." & GetSolutionPlatform() & "."
      Return PersistedProjectProperty(oProject, configSection & sName)
    End If
    Return PersistedProjectProperty(oProject, sName)
  End Function

  ''' <summary>
  ''' Writes a project Globals variable and marks it persistent so it is saved with the project. A
  ''' null project is ignored, a null value is stored as "", and every error is swallowed.
  ''' </summary>
  Public Sub AddPersistedProjectProperty(ByVal sName As String, ByVal sValue As String, ByVal oProject As Object)
    Try
      If oProject Is Nothing Then Return
      If sValue Is Nothing Then sValue = ""
      Try
        ' If the variable already holds the same text, the method returns before writing, so an
        ' unchanged value does not re-set the variable. A failure in this check is ignored and the
        ' write goes ahead.
        If Array.IndexOf(oProject.Globals.VariableNames, sName) > -1 Then
          If oProject.Globals.VariableValue(sName).ToString = sValue Then Return
        End If
      Catch e As Exception : End Try
      oProject.Globals.VariableValue(sName) = sValue
      ' VariablePersists is only switched on when the name is now listed and not yet persistent.
      If Array.IndexOf(oProject.Globals.VariableNames, sName) > -1 And oProject.Globals.VariablePersists(sName) = False Then
        oProject.Globals.VariablePersists(sName) = True
      End If
    Catch e As Exception
    End Try
  End Sub

  Public Sub SetProjectConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object, ByVal sValue As String)
    ' Example: name "port" becomes "config.<platform>.port", so each solution platform keeps its
    ' own value.
    Dim configSection As String = "config." & GetSolutionPlatform() & "."
    AddPersistedProjectProperty(configSection & sName, sValue, oProject)
  End Sub
  Public Sub SetProjectStringProperty(ByVal sName As String, ByVal oProject As Object, ByVal sValue As String)
    AddPersistedProjectProperty(sName, sValue, oProject)
  End Sub

  Public Function GetProjectStringProperty(ByVal sName As String, ByVal oProject As Object) As String
    Return PersistedProjectProperty(oProject, sName)
  End Function

  Public Function GetProjectConfigurationStringProperty(ByVal sName As String, ByVal oProject As Object) As String
    Dim configSection As String = "config." & GetSolutionPlatform() & "."
    Return PersistedProjectProperty(oProject, configSection & sName)
  End Function
  ''' <summary>
  ''' Returns "" for a null project, an absent variable, or any error, so callers cannot tell a
  ''' missing value from an empty one.
  ''' </summary>
  Public ReadOnly Property PersistedProjectProperty(ByVal oProject As Object, ByVal sName As String) As String
    Get
      If oProject Is Nothing Then Return ""

      Try
        If Array.IndexOf(oProject.Globals.VariableNames, sName) > -1 Then
          Return oProject.Globals.VariableValue(sName)
        End If
      Catch e As Exception
      End Try
      Return ""
    End Get
  End Property
#End Region

  Public ReadOnly Property AppObject() As EnvDTE.DTE
    Get
      Return _applicationObject
    End Get
  End Property

  Public ReadOnly Property AppObjectDTE2() As EnvDTE80.DTE2
    Get
      Return _applicationObject
    End Get
  End Property

  Public ReadOnly Property AddInInstance() As EnvDTE.AddIn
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
  ''' Looks up the first entry of SolutionBuild.StartupProjects in Solution.Projects; returns
  ''' Nothing when the solution has no projects or the lookup throws.
  ''' </summary>
  Private ReadOnly Property StartupProject() As EnvDTE.Project
    Get
      Try
        If App.Solution.Projects.Count > 0 Then
          Dim s As EnvDTE.SolutionBuild = App.Solution.SolutionBuild
          Return App.Solution.Projects.Item(s.StartupProjects(0))
        End If
      Catch e As Exception
      End Try
      Return Nothing
    End Get
  End Property
  ''' <summary>
  ''' Prefers the active project and falls back to the startup project; StartupOrActiveProject uses
  ''' the reverse order.
  ''' </summary>
  Public ReadOnly Property ActiveOrStartUpProject() As Object
    Get
      Dim ret As Object = ActiveProject
      If ret Is Nothing Then ret = StartupProject
      Return ret
    End Get
  End Property
  Public ReadOnly Property StartupOrActiveProject() As Object
    Get
      Dim ret As Object = StartupProject
      If ret Is Nothing Then ret = ActiveProject
      Return ret
    End Get
  End Property
  ''' <summary>
  ''' Resolves the project to act on in three stages, each guarded so a failure moves on to the next
  ''' stage. The stages are the active document's sketch project, then the first selected solution
  ''' project, then the single-project fallback.
  ''' </summary>
  Public ReadOnly Property ActiveProject() As Object
    Get
      Try
        Dim ap As Object = Nothing

        ' With this setting on, the project of the editor's active document wins, but only if
        ' IsSketchProject accepts it; a shared project is swapped for the startup project first.
        If AppSettings.AlwaysBuildCodeEditorProject Then
          Try
            If Not AppObject.ActiveDocument Is Nothing AndAlso Not AppObject.ActiveDocument.ProjectItem Is Nothing Then
              ap = AppObject.ActiveDocument.ProjectItem.ContainingProject
              If Not ap Is Nothing Then
                Try
                  If ap.Object.IsSharedProject Then ap = StartupProject
                Catch e As Exception : End Try
                If IsSketchProject(ap) Then Return ap
              End If
            End If
          Catch e As Exception
          End Try
        End If

        ' ActiveSolutionProjects holds the projects selected in Solution Explorer. The first one
        ' is returned even if it is not a sketch, after a shared project is replaced by the
        ' startup project.
        If Not AppObject.ActiveSolutionProjects Is Nothing AndAlso AppObject.ActiveSolutionProjects.Length > 0 Then 'active project
          ap = AppObject.ActiveSolutionProjects.GetValue(0)
          Try
            If ap.Object.IsSharedProject Then
              Dim s As EnvDTE.SolutionBuild = App.Solution.SolutionBuild
              ap = App.Solution.Projects.Item(s.StartupProjects(0))
            End If
          Catch e As Exception
          End Try
          Return ap
        End If
      Catch e As Exception : End Try

      Try
        ' The fallback needs an open solution with exactly one project, a non-empty file name, and
        ' a full name containing no "."; Projects.Item is one-based, so 1 is that single project.
        If canDoCppDirOnlyProjects AndAlso AppObject.Solution.IsOpen AndAlso AppObject.Solution.Projects.Count = 1 AndAlso Not String.IsNullOrEmpty(AppObject.Solution.FileName) AndAlso Not AppObject.Solution.FullName.Contains(".") Then
          Return AppObject.Solution.Projects.Item(1)
        End If
      Catch e As Exception : End Try
      Return Nothing
    End Get
  End Property
  ''' <summary>
  ''' Same as ActiveProject without the active-document stage, so only the Solution Explorer
  ''' selection or the single-project fallback decide.
  ''' </summary>
  Public ReadOnly Property ActiveVSProject() As Object
    Get
      Try
        Dim ap As Object = Nothing

        If Not AppObject.ActiveSolutionProjects Is Nothing AndAlso AppObject.ActiveSolutionProjects.Length > 0 Then 'active project
          ap = AppObject.ActiveSolutionProjects.GetValue(0)
          Try
            If ap.Object.IsSharedProject Then
              Dim s As EnvDTE.SolutionBuild = App.Solution.SolutionBuild
              ap = App.Solution.Projects.Item(s.StartupProjects(0))
            End If
          Catch e As Exception
          End Try
          Return ap
        End If
      Catch e As Exception : End Try


      Try
        If canDoCppDirOnlyProjects AndAlso AppObject.Solution.IsOpen AndAlso AppObject.Solution.Projects.Count = 1 AndAlso Not String.IsNullOrEmpty(AppObject.Solution.FileName) AndAlso Not AppObject.Solution.FullName.Contains(".") Then
          Return AppObject.Solution.Projects.Item(1)
        End If
      Catch e As Exception : End Try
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
  Public Sub UIYield()
    Try
      ' DoEvents pumps pending window messages so the UI stays responsive during long work; any
      ' exception is ignored.
      System.Windows.Forms.Application.DoEvents()
      Task.Yield()
    Catch e As Exception
    End Try
  End Sub


#Region "Board.txt Management"
  ''' <summary>
  ''' Creates board.txt if absent, adds it to the project, and opens it in the text editor. This
  ''' needs ActiveProject to return a project.
  ''' </summary>
  Private Sub CreateNewProjectBoardTXT(ByVal initialText As String)
    Dim d As EnvDTE.Document = AppObject.ActiveDocument
    Dim p As EnvDTE.Project = Nothing

    p = ActiveProject
    Dim szFileName As String = ""

    ' A project that has items but no matching sketch aborts with a message. An empty project
    ' instead uses the folder of the project file.
    If p.ProjectItems.Count > 0 Then
      szFileName = GetSketchFullName(p)
      If szFileName = "" And p.ProjectItems.Count > 0 Then
        MsgBox("Arduino project not found. For Arduino, the project must include a .ino of the same name and both must exist in a folder of the same name.")
        Return
      End If
    End If

    Dim projectDirectory As System.IO.DirectoryInfo
    If szFileName <> "" Then
      Dim folderFi As New System.IO.FileInfo(szFileName)
      projectDirectory = folderFi.Directory
    Else
      Dim folderFi As New System.IO.FileInfo(p.FullName)
      projectDirectory = folderFi.Directory
    End If
    Dim filename As String = System.IO.Path.Combine(projectDirectory.FullName, "board.txt")

    Try
      If Not System.IO.File.Exists(filename) Then
        ' For a folder named Blink, the file starts "# Blink build property overrides", then "#",
        ' then two blank lines, then initialText.
        System.IO.File.WriteAllText(filename, "# " & projectDirectory.Name & " build property overrides" & ControlChars.CrLf & "#" & ControlChars.CrLf & ControlChars.CrLf & ControlChars.CrLf & initialText)
        p.ProjectItems.AddFromFile(filename)
      Else
        'hmmm filesystem watcher and uneditable file.
        Try
          ' The file may already be part of the project, so a failure to add it again is ignored.
          p.ProjectItems.AddFromFile(filename)
        Catch ex2 As Exception
        End Try
      End If


      ' The item is found by its bare name among the project's items, then opened and activated
      ' only if no view already shows it.
      Dim projectFileItem As EnvDTE.ProjectItem = p.ProjectItems.Item("board.txt")
      If projectFileItem.IsOpen(EnvDTE.Constants.vsViewKindAny) = False Then
        projectFileItem.Open(EnvDTE.Constants.vsViewKindTextView)
        projectFileItem.Document.Activate()
      End If
    Catch ex As Exception
      MsgBox("Unable to create or open board.txt: " & ex.Message)
    End Try
  End Sub
#End Region


  ''' <summary>
  ''' Creates a per-project debugger launch file from the default template, adds it to the project,
  ''' and opens it, choosing the folder the same way as CreateNewProjectBoardTXT.
  ''' </summary>
  Private Sub CreateLocalCustomMIDebugger()
    Dim d As EnvDTE.Document = AppObject.ActiveDocument
    Dim p As EnvDTE.Project = Nothing

    p = ActiveProject
    Dim szFileName As String = ""

    If p.ProjectItems.Count > 0 Then
      szFileName = GetSketchFullName(p)
      If szFileName = "" And p.ProjectItems.Count > 0 Then
        MsgBox("Arduino project not found. For Arduino, the project must include a .ino of the same name and both must exist in a folder of the same name.")
        Return
      End If
    End If

    Dim projectDirectory As System.IO.DirectoryInfo
    If szFileName <> "" Then
      Dim folderFi As New System.IO.FileInfo(szFileName)
      projectDirectory = folderFi.Directory
    Else
      Dim folderFi As New System.IO.FileInfo(p.FullName)
      projectDirectory = folderFi.Directory
    End If
    Dim platform As String = GetSolutionPlatform()
    Dim board As String = SelectedBoard(p).[get]("build.board")
    Dim filename As String
    ' Example: build.board "AVR_UNO" and platform "X" give "AVR_UNO.X.debugger_launch.json"; with
    ' no build.board it is "X.debugger_launch.json".
    If board <> "" Then
      filename = System.IO.Path.Combine(projectDirectory.FullName, board & "." & platform & ".debugger_launch.json")
    Else
      filename = System.IO.Path.Combine(projectDirectory.FullName, platform & ".debugger_launch.json")
    End If

    Try
      If Not System.IO.File.Exists(filename) Then
        ' The template lives under the add-in assembly's own folder; its text is copied so that
        ' edits change only this project's file.
        Dim default_template As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "Micro Platforms\default\debuggers\VM_MI\debugger_launch.json")
        'make a local copy of default to avoid polluting the global default with customers custom settings
        System.IO.File.WriteAllText(filename, System.IO.File.ReadAllText(default_template))
        p.ProjectItems.AddFromFile(filename)
      Else
        'hmmm filesystem watcher and uneditable file.
        Try
          p.ProjectItems.AddFromFile(filename)
        Catch ex2 As Exception
        End Try
      End If


      ' The lookup uses the file name alone, matching the name just created or added.
      Dim projectFileItem As EnvDTE.ProjectItem = p.ProjectItems.Item(System.IO.Path.GetFileName(filename))
      If projectFileItem.IsOpen(EnvDTE.Constants.vsViewKindAny) = False Then
        projectFileItem.Open(EnvDTE.Constants.vsViewKindTextView)
        projectFileItem.Document.Activate()
      End If
    Catch ex As Exception
      MsgBox("Unable to create or open the debugger launch file: " & ex.Message)
    End Try
  End Sub
End Class
