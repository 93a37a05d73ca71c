' Keeps Visual Studio sketch projects in step with the build system. Board choices and the upload
' port are stored as persisted project properties, include paths are copied from a SketchBuilder
' into the C++ compiler tool, and project items are pruned and re-added to match what the builder
' reports. A second group toggles extra read-only core and library folders into the project and
' resolves Solution Explorer nodes by building their hierarchy path. CreateNewSketchProject ties
' these together: it makes the folder, solution and project when needed, adds the sketch file,
' then calls EnsureSketchFilesInProject before opening the sketch. Most DTE calls sit in Try
' blocks whose failures are swallowed, so a missing item or property yields Nothing, False or no
' change instead of an exception.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Threading
Imports CodeProject
Imports processing.app
Imports processing.app.debug
Imports processing.app.helpers
Imports processing.app.preproc
Imports Visual.Micro.Shared.VisualStudio
Imports Visual.Micro.Utils
Imports Visual.Micro.vTaskDialog
Imports EnvDTE
Imports EnvDTE80
Imports Array = System.Array
Imports Exception = System.Exception
Imports Thread = System.Threading.Thread
Partial Public Class AddInApp
    Inherits processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

#Region "Properties"

#Region "Consts & Defaults"

    ''' <summary>
    ''' Caption of the message box shown when the new sketch cannot be opened and activated.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Sketch Helper"

#End Region

#End Region

#Region "Quick Project and Solition Settings"

    ''' <summary>
    ''' Stores a fixed set of board values on the project through AddPersistedProjectProperty. The
    ''' full property bag goes in via oBoard.ToString(), next to the individual build and upload
    ''' keys. A Nothing project is ignored, but the board is not checked, so oBoard and its Mcuapp,
    ''' TargetPackage and TargetPlatform must all be set.
    ''' </summary>
    Public Sub SetProjectBoardProperties(oProject As Project, oBoard As Board)
        If (oProject Is Nothing) Then Exit Sub

        AddPersistedProjectProperty("arduino.board.name", oBoard.BoardName, oProject)
        AddPersistedProjectProperty("arduino.board.desc", oBoard.BoardDesc, oProject)
        AddPersistedProjectProperty("arduino.board.property_bag", oBoard.ToString(), oProject)
        AddPersistedProjectProperty("arduino.build.mcu", oBoard.PropertyValue("build.mcu"), oProject)
        AddPersistedProjectProperty("arduino.build.f_cpu", oBoard.PropertyValue("build.f_cpu"), oProject)
        AddPersistedProjectProperty("arduino.build.core", oBoard.PropertyValue("build.core"), oProject)
        AddPersistedProjectProperty("arduino.upload.protocol", oBoard.PropertyValue("upload.protocol"), oProject)
        AddPersistedProjectProperty("arduino.upload.speed", oBoard.PropertyValue("upload.speed"), oProject)
        AddPersistedProjectProperty("arduino.upload.maximum_size", oBoard.PropertyValue("upload.maximum_size"), oProject)
        AddPersistedProjectProperty("visualmicro.application.name", oBoard.Mcuapp.getName(), oProject)
        AddPersistedProjectProperty("visualmicro.package.name", oBoard.TargetPackage.getName(), oProject)
        AddPersistedProjectProperty("visualmicro.platform.name", oBoard.TargetPlatform.getName(), oProject)

        ' Only sketch projects get an IntelliSense refresh, and no builder is passed here, unlike
        ' EnsureSketchFilesInProject, which hands over the one it just built.
        If (IsSketchProject(oProject)) Then
            RefreshIntellisenseOfSketch(oProject, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the target in order: the argument, then the active project, then the
    ''' startup-or-active project, each fallback accepted only when IsSketchProject approves it. If
    ''' none is found, nothing changes, not even SelectedPort. Otherwise the shared SelectedPort is
    ''' updated and the port is persisted on the project.
    ''' </summary>
    Public Sub SetProjectPort(sPort As String, Optional oProject As Project = Nothing)
        If oProject Is Nothing AndAlso IsSketchProject(ActiveProject) Then
            oProject = ActiveProject
        End If
        If oProject Is Nothing AndAlso IsSketchProject(StartupOrActiveProject) Then
            oProject = StartupOrActiveProject
        End If
        If oProject Is Nothing Then Exit Sub
        SelectedPort = sPort
        AddPersistedProjectProperty("arduino.upload.port", sPort, oProject)
    End Sub

    ''' <summary>
    ''' Reads the port saved by SetProjectPort. It falls back to the shared SelectedPort when the
    ''' project is Nothing or the stored value compares equal to "", which in VB also covers
    ''' Nothing.
    ''' </summary>
    Public Function GetProjectPort(oProject As Project) As String
        If oProject Is Nothing Then Return SelectedPort
        Dim sPort As String = PersistedProjectProperty(oProject, "arduino.upload.port")
        If sPort = "" Then sPort = SelectedPort
        Return sPort
    End Function

    ''' <summary>
    ''' Copies the builder's include path list into the compiler tool of the configuration named by
    ''' GetProjectPlatform, using late binding on the VC project object. The current value is
    ''' compared with the new string trimmed of ';' at both ends and is assigned only when they
    ''' differ. A missing configuration or tool is silently ignored.
    ''' </summary>
    Private Sub SKB_SetProjectIncludePaths(oProject As Project, sk As SketchBuilder)
        Try
            Dim platform As String = GetProjectPlatform(oProject)
            Dim o = oProject.Object
            Dim gcfg = o.Configurations
            Dim cfg = gcfg.Item(platform)
            Dim VCCLCompilerTool = cfg.Tools.Item("VCCLCompilerTool")
            Dim sCurrentIncludes As String = sk.AllIncludedPathsString()
            If VCCLCompilerTool.AdditionalIncludeDirectories <> sCurrentIncludes.Trim(";"c) Then
                VCCLCompilerTool.AdditionalIncludeDirectories = sCurrentIncludes
            End If
        Catch ex As Exception
        End Try
    End Sub


#End Region

#Region "Cleanup and Diagnosics"
    ''' <summary>
    ''' Clears helper files of an older layout from the project. When a _vsaddin folder exists
    ''' beside the project file, each listed file is handed to ForceCloseAndRemoveFileFromProject.
    ''' The folder itself is not deleted here, and any exception stops the remaining removals
    ''' without being reported.
    ''' </summary>
    Public Sub CleanUpOldVersion(oProject As Project)
        If oProject Is Nothing Then Exit Sub
        Try
            ' remove any old file that may cause problems
            Dim codeFolder As String = New FileInfo(oProject.FullName).Directory.FullName & "\_vsaddin"
            Dim oFolder = New DirectoryInfo(codeFolder)
            If Not oFolder.Exists Then Exit Sub
            Dim codeFile = codeFolder & "\include_board.c"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
            codeFile = codeFolder & "\include_sketch.cpp"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
            codeFile = codeFolder & "\include_libs.h"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
            codeFile = codeFolder & "\include_libs.h"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
            codeFile = codeFolder & "\build_all_begin.bat"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
            codeFile = codeFolder & "\build_cpp_item.bat"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
            codeFile = codeFolder & "\build_c_item.bat"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
            codeFile = codeFolder & "\link_all.bat"
            ForceCloseAndRemoveFileFromProject(oProject, codeFile)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Reconciles the project's items with the sketch on disk. The builder runs first to discover
    ''' the sketch code, then source items whose files no longer exist are removed from the root and
    ''' from one level of subfolders. Finally every SketchCode file the builder reports that has no
    ''' matching item is added. A build returning False ends the method early, but an exception from
    ''' build is only written to the output pane and the work continues with that builder.
    ''' </summary>
    Public Sub EnsureSketchFilesInProject(oProject As Project)
        If Not IsSketchProject(oProject) Then Exit Sub
        ' Force check all files present
        Dim builder = getNewSketchBuilder(oProject)
        Try
            If Not builder.build(True) Then
                Exit Sub
            End If
        Catch ex As Exception
            CompilerOutputWindowPane.OutputString(ex.Message)
        End Try
        RefreshIntellisenseOfSketch(oProject, builder)
        ' These kind GUIDs are compared case-insensitively with ProjectItem.Kind. An item matching
        ' phyFileKind is handled as a file, and anything else is scanned as a folder.
        Dim phyFolderKind = "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}"
        Dim phyFileKind = "{6BB5F8EE-4483-11D3-8BCF-00C04F8EC28C}"
        Dim pi2 = oProject.ProjectItems
        ' Walks the 1-based collection backwards because pi.Remove() deletes entries during the
        ' loop; a forward walk would shift later indexes and skip the item after each removal.
        ' Each item has its own Try, so one failure does not stop the rest.
        For i = pi2.Count To 1 Step -1
            Try
                Dim pi = pi2.Item(i)
                If pi.Kind.ToLower = phyFileKind.ToLower Then
                    ' Items with no backing file are skipped. Otherwise the first file name is
                    ' read at VSArrayIndexStart.
                    If pi.FileCount <= 0 Then Continue For
                    Dim oFullFile = New FileInfo(pi.FileNames(VSArrayIndexStart))
                    ' Only .ino, .pde, .cpp, .c, .h and .s files are considered, compared in lower
                    ' case, so other files stay untouched. A missing file is removed, and an
                    ' existing .ino or .pde has FileType forced to 0, the same value given to
                    ' items re-added below.
                    If (oFullFile.Extension.ToLower = ".ino" Or oFullFile.Extension.ToLower = ".pde" Or
                        oFullFile.Extension.ToLower = ".cpp" Or oFullFile.Extension.ToLower = ".c" Or
                        oFullFile.Extension.ToLower = ".h" Or oFullFile.Extension.ToLower = ".s") Then
                        If Not oFullFile.Exists Then
                            pi.Remove()
                        ElseIf oFullFile.Extension.ToLower = ".ino" Or oFullFile.Extension.ToLower = ".pde" Then
                            'ensure that there are no .ino froma previous version anywhere in the sketch folder
                            Try
                                ' supress boxy error messages
                                If pi.Properties.Item("FileType").Value <> 0 Then pi.Properties.Item("FileType").Value = 0
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Else
                    ' Folders whose name starts with '.' are skipped. Other folders are scanned
                    ' one level deep with the same rules and no further recursion.
                    If pi.Name.StartsWith(".") Then
                        Continue For
                    End If
                    For Each oI As ProjectItem In pi.ProjectItems
                        If oI.Kind.ToLower = phyFileKind.ToLower Then
                            If oI.FileCount <= 0 Then Continue For
                            Dim oFullFile = New FileInfo(oI.FileNames(VSArrayIndexStart))
                            If (oFullFile.Extension.ToLower = ".ino" Or oFullFile.Extension.ToLower = ".pde" Or
                            oFullFile.Extension.ToLower = ".cpp" Or oFullFile.Extension.ToLower = ".c" Or
                            oFullFile.Extension.ToLower = ".h" Or oFullFile.Extension.ToLower = ".s") Then
                                If Not oFullFile.Exists Then
                                    oI.Remove()
                                ElseIf (oFullFile.Extension.ToLower = ".ino" Or oFullFile.Extension.ToLower = ".pde") Then
                                    'ensure that there are no .ino froma previous version anywhere in the sketch folder
                                    If oI.Properties.Item("FileType").Value <> 0 Then oI.Properties.Item("FileType").Value = 0
                                End If
                            End If
                        End If
                    Next oI
                End If
            Catch ex As Exception
            End Try
        Next i

        ' The builder's sorted code list decides what must be present. FindProjectItem looks up
        ' each file by full path, and only absent ones are added, with FileType set to 0.
        Dim sortedList As SortedList(Of String, SketchCode) = builder.getCode()

        ' re-add all missing items
        For Each oItem As SketchCode In sortedList.Values
            Dim oExisting
            oExisting = FindProjectItem(oProject, oItem.getFile().FullName)
            If oExisting Is Nothing Then
                Dim pi = oProject.ProjectItems.AddFromFile(oItem.getFile().FullName)
                pi.Properties.Item("FileType").Value = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first solution project whose Name matches exactly (case-sensitive). It returns
    ''' Nothing when there is no solution, no project collection or no match. The result is a
    ''' Project, not a Boolean.
    ''' </summary>
    Friend Function IsProjectNameOpen(pName As String) As Project
        If AppObject.Solution Is Nothing Then Return Nothing
        If AppObject.Solution.Projects Is Nothing Then Return Nothing
        Dim prjs As Projects = AppObject.Solution.Projects
        Dim ret As Project
        For Each p As Project In prjs
            If p.Name = pName Then
                ret = p
                Exit For
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Treats a top-level item named _core as the sign that the extra files are showing; a failed
    ''' lookup is caught and becomes False.
    ''' </summary>
    Public Function IsShowingLinkedFiles(oProject As Project) As Boolean
        Try
            Dim i = oProject.ProjectItems.Item("_core")
            If i IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Applies the same _core test as IsShowingLinkedFiles, so both give the same answer for a
    ''' given project.
    ''' </summary>
    Public Function IsShowingAllFiles(oProject As Project) As Boolean
        Try
            Dim i = oProject.ProjectItems.Item("_core")
            If i IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True only when a top-level sketch-libraries item can be fetched; any lookup error yields
    ''' False.
    ''' </summary>
    Public Function HasLocalSketchLibraries(oProject As Project) As Boolean
        Try
            Dim pLibs = oProject.ProjectItems.Item("sketch-libraries")
            If pLibs Is Nothing Then Return False
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Maps each child name of the sketch-libraries folder to its FullName property, returning an
    ''' empty list when the folder is absent. SortedList.Add throws on a duplicate key, so two
    ''' children with the same name would raise out of this method.
    ''' </summary>
    Public Function GetLocalSketchLibraryPaths(oProject As Project) As SortedList

        Dim sorted As New SortedList()
        Dim pLibs As ProjectItem = Nothing
        Try
            pLibs = oProject.ProjectItems.Item("sketch-libraries")
        Catch ex As Exception
        End Try
        If pLibs Is Nothing Then Return sorted

        Dim srcFolder As String
        For Each pLibrary As ProjectItem In pLibs.ProjectItems
            srcFolder = pLibs.Name
            sorted.Add(pLibrary.Name, pLibrary.Properties.Item("FullName").Value)
        Next
        Return sorted
    End Function

    ''' <summary>
    ''' Flips the extra-file view for the active project, or else the startup-or-active one. When
    ''' DebugToolEnabled is off, the unlicensed dialog is shown and the flag checked again, so
    ''' enabling it there lets the toggle go ahead. For a non-sketch project that already shows the
    ''' files, OK clears bShow, so the files are shown again (refreshed) instead of hidden. The
    ''' Solution Explorer selection captured first is reselected afterwards, ignoring failures.
    ''' </summary>
    Public Sub ShowAllFilesToggle()
        If Not DebugToolEnabled Then
            AddinDialogs.UnlicensedDebuggerDialog(False)
            If Not DebugToolEnabled Then Exit Sub
        End If

        Dim oProject As Project = ActiveProject
        If oProject Is Nothing Then oProject = StartupOrActiveProject
        If oProject Is Nothing Then Exit Sub
        Dim bShow As Boolean = IsShowingLinkedFiles(oProject)
        Dim f As UIHierarchyItem = GetSelectedSolutionExplorerItem()
        If Not IsSketchProject(oProject) Then
            If bShow Then
                ' doesnt seem like sketch, so make sure user knows the consequences of visual studio renaming a project item to the incoming sketch-api folder
                If vTaskDialog.Forms.VDialog.Show(
                                 "Would you like to refresh the sketch-api file links within this project?" & vbCrLf & vbCrLf &
                                 "Tip: To remove the linked items from this project remove the sketch-api folder using the solution explorer.",
                                 "Update sketch api file links",
                                 MessageBoxButtons.OKCancel
                             ) <> System.Windows.Forms.DialogResult.OK Then
                    Exit Sub
                End If
                bShow = False
            End If
        End If

        If bShow Then HideAllExtraFiles(oProject) Else ShowAllExtraFiles(oProject)
        Try
            If f IsNot Nothing Then f.Select(vsUISelectionType.vsUISelectionTypeSelect)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Tries the node's Object as a ProjectItem and returns its ContainingProject. If that fails,
    ''' the Object is tried as a Project itself, so both file/folder nodes and project nodes
    ''' resolve; anything else gives Nothing.
    ''' </summary>
    Private Function GetProjectofSolutionExplorerItem(o As UIHierarchyItem) As Project
        If o Is Nothing Then Return Nothing
        Dim pi As ProjectItem
        Try
            pi = o.Object
            Return pi.ContainingProject
        Catch ex As Exception
        End Try
        Try
            Dim p As Project = o.Object
            Return p
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the hierarchy window by its kind GUID, casts its Object to UIHierarchy and asks it
    ''' for the path from GetSolutionExplorerPath. Any failure, including a path that does not
    ''' resolve, returns Nothing.
    ''' </summary>
    Friend Function GetSolutionExplorerItemOfProjectItem(pi As ProjectItem) As UIHierarchyItem

        Try
            Dim w As Window2 = CType(AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}"), Window2)
            Dim uiHS As EnvDTE.UIHierarchy = CType(w.Object, UIHierarchy)
            Return uiHS.GetItem(GetSolutionExplorerPath(pi))
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the backslash path that UIHierarchy.GetItem expects. The item name is prefixed with
    ''' each enclosing folder, then the containing project and any outer projects reached through
    ''' ParentProjectItem, and finally the solution's Name. Example: a.h in folder src of project P
    ''' in solution S gives S\P\src\a.h.
    ''' </summary>
    Private Function GetSolutionExplorerPath(pi As ProjectItem) As String
        Dim sPath As String = pi.Name
        Dim parent As Object = pi.Collection.Parent
        While TypeOf parent Is ProjectItem
            sPath = CType(parent, ProjectItem).Name & "\" & sPath
            parent = CType(parent, ProjectItem).Collection.Parent
        End While
        Dim p As Project = pi.ContainingProject
        sPath = p.Name & "\" & sPath
        While p.ParentProjectItem IsNot Nothing
            p = p.ParentProjectItem.ContainingProject
            sPath = p.Name & "\" & sPath
        End While
        Return AppObject.Solution.Properties.Item("Name").Value & "\" & sPath
    End Function

    ''' <summary>
    ''' Returns the first selected node of the hierarchy window, or Nothing when none is selected.
    ''' Unlike the lookup above, failures here are not caught.
    ''' </summary>
    Friend Function GetSelectedSolutionExplorerItem() As UIHierarchyItem
        Dim w As Window2 = CType(AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}"), Window2)
        Dim uiHS As EnvDTE.UIHierarchy = CType(w.Object, UIHierarchy)
        For Each it As UIHierarchyItem In uiHS.SelectedItems
            If it.IsSelected Then
                Return it
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Follows the fixed path src\rootName\libraries from the project root and returns the names of
    ''' that folder's children. Any missing step returns the still-empty list.
    ''' </summary>
    Private Function GetLibraryNamesFromProjectItems(oProject As Project, rootName As String) As List(Of String)

        Dim lst As New List(Of String)
        ' lets see if there is something in that project aleady that looks like refers to this library ( by name )
        Dim pFolder As ProjectItem = Nothing
        Try
            pFolder = oProject.ProjectItems.Item("src")
        Catch ex As Exception
        End Try
        If pFolder Is Nothing Then Return lst
        Dim pRoot As ProjectItem = Nothing
        Try
            pRoot = pFolder.ProjectItems.Item(rootName)
        Catch ex As Exception
        End Try
        If pRoot Is Nothing Then Return lst
        Dim pRootLib As ProjectItem = Nothing
        Try
            pRootLib = pRoot.ProjectItems.Item("libraries")
        Catch ex As Exception
        End Try
        If pRootLib Is Nothing Then Return lst
        For Each pi As ProjectItem In pRootLib.ProjectItems
            lst.Add(pi.Name)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Rebuilds the extra-file view. Existing extras are hidden first, the board core is added
    ''' under sketch-api-readonly, then the builder's imported libraries are added under the library
    ''' folder item. A Nothing board returns before anything changes. Redraw of the first hierarchy
    ''' node is suppressed throughout, and the Finally turns it back on for every exit, including
    ''' the early return after a failed build.
    ''' </summary>
    Friend Sub ShowAllExtraFiles(oProject As Project)
        Dim b As Board = Nothing
        Dim allLibraries As SketchLibraryList = Nothing
        Try
            b = SelectedBoard(oProject)
            If b Is Nothing Then Exit Sub
        Catch ex As Exception
        End Try

        Dim oLibs As ProjectItem
        Dim uiHS As EnvDTE.UIHierarchy = SolutionHierarchy()
        SolutionSupressRedraw(uiHS.UIHierarchyItems.Item(1), True)
        Try


        ' this shows all the core files as per build system so that we can their definitions
        HideAllExtraFiles(oProject)
        AddBoardCoreToProject(oProject, b, True, "sketch-api-readonly", True, True)

        oLibs = GetLibSolutionProjectItem(oProject)

        If allLibraries Is Nothing Then
            Dim libBuilder As SketchBuilder = getNewSketchBuilder(oProject)
            If Not libBuilder.build(True) Then
                SolutionSupressRedraw(uiHS.UIHierarchyItems.Item(1), False)
                Exit Sub
            End If
            allLibraries = libBuilder.getImportedLibraries()
        End If

        For Each entry As KeyValuePair(Of String, SketchLibrary) In allLibraries
            Dim pLib As SketchLibrary
            pLib = entry.Value
            Try
                ' Each library contributes its source folders for the board's platform; if listing
                ' them throws, the whole library folder is added instead.
                For Each [lib] As DirectoryInfo In pLib.getSrcFolders(SketchEditor.getBoardPreferences.TargetPlatform.getName)
                    addlibToSolution(oLibs, [lib].FullName(), False, True, Nothing, pLib)
                Next [lib]
            Catch ex As Exception
                addlibToSolution(oLibs, pLib.getFolder().FullName, False, True, Nothing, pLib)
            End Try
        Next entry
        Finally
            SolutionSupressRedraw(uiHS.UIHierarchyItems.Item(1), False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the empty C++ project wizard from the template path of the C++ project type, with the
    ''' sketch name and folder in the second and third argument slots. The EnvDTE wizardResult comes
    ''' back as an Integer, where -1 means success. An exception shows a message and returns 0, the
    ''' failure value.
    ''' </summary>
    Private Function LaunchNewProjectWiz(sName As String, sPath As String) As Integer
        Dim wizardToRun = "emptyproj.vsz"

        Dim CPP_PROJECT_GUID = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"
        Dim projTypeGuid = CPP_PROJECT_GUID

        Dim args As Object() = {
                "{0F90E1D0-4999-11D1-B6D1-00A0C90F2744}",
                sName,
                sPath,
                "",
                CType(False, Boolean),
                "",
                CType(False, Boolean)
                }
        Dim sTemplate As String = _applicationObject.Solution.TemplatePath(projTypeGuid)

        Try
            Dim wizResult As wizardResult = _applicationObject.LaunchWizard(sTemplate & wizardToRun, args)
            Return wizResult
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Matches the project file path case-insensitively; projects whose FullName cannot be read are
    ''' skipped.
    ''' </summary>
    Private Function FindOpenProjectByFile(sFile As String) As Project
        For Each p As Project In AppObject.Solution.Projects
            Try
                If String.Equals(p.FullName, sFile, StringComparison.OrdinalIgnoreCase) Then Return p
            Catch ex As Exception
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates or opens the project for a sketch and adds the sketch file to it. The project file
    ''' takes the sketch folder's name plus ProjectFileExt. If it is missing, a solution is created
    ''' first when none is open, and the wizard makes the project. An existing file is reused from
    ''' the open solution or added to it. Returns False when the folder cannot be created or the
    ''' wizard does not report -1; a failure to open the sketch afterwards only shows a message and
    ''' still returns True.
    ''' </summary>
    Friend Function CreateNewSketchProject(sketchName As String, sketch As FileInfo) As Boolean
        Dim proj As Project
        Dim projName = sketchName
        Dim sketchFolder As New System.IO.DirectoryInfo(sketch.Directory.FullName)
        Try
            If Not sketchFolder.Exists Then sketchFolder.Create()
        Catch Ex As Exception
            MsgBox("Unable to create project folder " & sketchFolder.FullName)
            Return False
        End Try
        Dim projFile As New System.IO.FileInfo(sketchFolder.FullName & "\" & sketch.Directory.Name & ProjectFileExt)

        If Not projFile.Exists() Then
            If Not App.Solution.IsOpen() Then
                ' create a solution file to go with it
                Dim solutionName = sketch.Directory.Name & SolutionFileExt
                Dim solutionFile As New System.IO.FileInfo(sketchFolder.FullName & "\" & solutionName)
                If solutionFile.Exists() = False Then
                    App.Solution.Create(sketchFolder.FullName, solutionName)
                End If
            End If

            ' launch the wizard with only the project file missing
            If LaunchNewProjectWiz(sketchName, projFile.Directory.FullName) <> -1 Then
                Return False
            End If
        Else
            ' An existing project file is taken from the solution, or added to it when not loaded.
            proj = FindOpenProjectByFile(projFile.FullName)
            If proj Is Nothing Then proj = AppObject.Solution.AddFromFile(projFile.FullName)
        End If

        ' When the wizard just ran, this takes the last project in the 1-based Solution.Projects
        ' as the new sketch project.
        If proj Is Nothing Then proj = AppObject.Solution.Projects.Item(AppObject.Solution.Projects.Count)
        Dim oItem As ProjectItem = Nothing
        Try
            ' The flag is raised only around AddFromFile, and Finally clears it even when the add
            ' fails, which leaves oItem as Nothing.
            VmProjEventsDisabled = True
            oItem = proj.ProjectItems.AddFromFile(sketch.FullName)
        Catch ex As Exception
        Finally
            VmProjEventsDisabled = False
        End Try
        ' The cached last-sketch-project values are reset here, before EnsureSketchFilesInProject
        ' runs on the new project.
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        EnsureSketchFilesInProject(proj)
        ' show the original sketch file
        Try
            ' If the sketch was not added, oItem is Nothing and the resulting exception ends in
            ' the message box below.
            If (Not oItem.IsOpen(EnvDTE.Constants.vsViewKindTextView)) Then
                oItem.Open(EnvDTE.Constants.vsViewKindTextView)
            End If
            oItem.Document.Activate()
        Catch ex As Exception
            MsgBox("Unable to open and activate existing sketch in the new project" & System.Environment.NewLine & ex.Message, MsgBoxStyle.Exclamation, TORVEZA_AppShortTitle)
        End Try
        Return True
    End Function

#End Region

End Class
