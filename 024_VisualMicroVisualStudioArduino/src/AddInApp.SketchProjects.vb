' Keeps Visual Studio projects built around a sketch in step with the sketch on disk through the
' EnvDTE automation model. Opening a sketch either adds its existing project to the solution or
' creates a solution and project through the new-project wizard; EnsureSketchFilesInProject then
' drops source items whose files are gone and adds each code file the SketchBuilder reports. A
' fresh SketchBuilder is made per call by getNewSketchBuilder, and the result of its build(True)
' decides whether later steps run. The show/hide toggle treats a top-level "_core" item as the
' "showing" state: hiding removes "_platform", "_core" and "_libraries", and showing re-adds the
' board core and each imported library's source folders. FindProjectItem and FindProjectItemOfItem
' locate items by full path or bare file name and swallow lookup failures.
#Region "Imports"

Imports System.IO
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Extensibility
Imports System.Runtime.InteropServices

#End Region

Partial Public Class AddInApp
    Inherits processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

#Region "State variables"

    ''' <summary>
    ''' Caption used by the MsgBox calls in this file.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle = "Sketch Tools"

#End Region

    ''' <summary>
    ''' Removes a fixed list of generated files from the "_vsaddin" folder next to the project file.
    ''' It does nothing when the project is Nothing or that folder does not exist, and any exception
    ''' in the body is swallowed so the caller carries on.
    ''' </summary>
    Public Sub CleanUpOldVersion(oProject As EnvDTE.Project)
        If oProject Is Nothing Then
            Return
        End If
        Try
            Dim addinFolder As DirectoryInfo
            Dim fileName As String
            Dim projectFile As New FileInfo(oProject.FullName)
            ' For a project file in C:\s\blink this gives C:\s\blink\_vsaddin.
            Dim addinPath As String = projectFile.Directory.FullName & "\_vsaddin"
            addinFolder = New DirectoryInfo(addinPath)
            If Not addinFolder.Exists Then
                Return
            End If
            fileName = addinPath & "\include_board.c"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
            fileName = addinPath & "\include_sketch.cpp"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
            fileName = addinPath & "\include_libs.h"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
            fileName = addinPath & "\include_libs.h"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
            fileName = addinPath & "\build_all_begin.bat"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
            fileName = addinPath & "\build_cpp_item.bat"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
            fileName = addinPath & "\build_c_item.bat"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
            fileName = addinPath & "\link_all.bat"
            ForceCloseAndRemoveFileFromProject(oProject, fileName)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only sketch projects are touched. A build that returns False ends the method, but a build
    ''' that throws only writes its message to the compiler pane and the sync continues. Stale
    ''' source items are pruned first, then missing code files are added.
    ''' </summary>
    Public Sub EnsureSketchFilesInProject(oProject As EnvDTE.Project)
        If Not IsSketchProject(oProject) Then
            Return
        End If
        Dim codes As SortedList(Of String, processing.app.SketchCode)
        Dim fileKind As String
        Dim index As Integer
        Dim builder As processing.app.SketchBuilder = getNewSketchBuilder(oProject)
        Try
            If Not builder.build(True) Then
                Return
            End If
        Catch ex As Exception
            CompilerOutputWindowPane.OutputString(ex.Message)
        End Try
        RefreshIntellisenseOfSketch(oProject, builder)
        fileKind = "{6BB5F8EE-4483-11D3-8BCF-00C04F8EC28C}"
        ' Walks from Count down to 1 so that removing the current item does not shift the indexes
        ' of items still to be visited.
        For index = oProject.ProjectItems.Count To 1 Step -1
            Try
                Dim item As ProjectItem = oProject.ProjectItems.Item(index)
                ' Items whose Kind equals this GUID are checked as files. Both sides are
                ' lower-cased, so differences in GUID letter case do not matter.
                If item.Kind.ToLower() = fileKind.ToLower() Then
                    If item.FileCount > 0 Then
                        Dim fi As New FileInfo(item.FileNames(VSArrayIndexStart))
                        ' Only these sketch source extensions are handled. Files with any other
                        ' extension stay in the project even if they are missing on disk.
                        If fi.Extension.ToLower() = ".ino" Or fi.Extension.ToLower() = ".pde" Or fi.Extension.ToLower() = ".cpp" Or fi.Extension.ToLower() = ".c" Or fi.Extension.ToLower() = ".h" Or fi.Extension.ToLower() = ".s" Then
                            If Not fi.Exists Then
                                item.Remove()
                            ElseIf fi.Extension.ToLower() = ".ino" Or fi.Extension.ToLower() = ".pde" Then
                                Try
                                    ' .ino and .pde items are forced to FileType 0. A failure to
                                    ' read or set the property is ignored for that item only.
                                    If item.Properties.Item("FileType").Value <> 0 Then
                                        item.Properties.Item("FileType").Value = 0
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                ElseIf Not item.Name.StartsWith(".") Then
                    ' Other items whose name does not start with "." are scanned one level deep
                    ' with the same rules. Their own subfolders are not visited.
                    For subIndex As Integer = item.ProjectItems.Count To 1 Step -1
                        Dim subItem As ProjectItem = item.ProjectItems.Item(subIndex)
                        If subItem.Kind.ToLower() = fileKind.ToLower() AndAlso subItem.FileCount > 0 Then
                            Dim subFile As New FileInfo(subItem.FileNames(VSArrayIndexStart))
                            If subFile.Extension.ToLower() = ".ino" Or subFile.Extension.ToLower() = ".pde" Or subFile.Extension.ToLower() = ".cpp" Or subFile.Extension.ToLower() = ".c" Or subFile.Extension.ToLower() = ".h" Or subFile.Extension.ToLower() = ".s" Then
                                If Not subFile.Exists Then
                                    subItem.Remove()
                                ElseIf (subFile.Extension.ToLower() = ".ino" Or subFile.Extension.ToLower() = ".pde") AndAlso subItem.Properties.Item("FileType").Value <> 0 Then
                                    subItem.Properties.Item("FileType").Value = 0
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        Next
        ' Each file the builder reports that FindProjectItem cannot find is added and given
        ' FileType 0. Files already present are skipped, so repeated calls do not add duplicates.
        codes = builder.getCode()
        For Each code As processing.app.SketchCode In codes.Values
            Dim newItem As ProjectItem
            If FindProjectItem(oProject, code.getFile().FullName) Is Nothing Then
                newItem = oProject.ProjectItems.AddFromFile(code.getFile().FullName)
                newItem.Properties.Item("FileType").Value = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first project in the open solution whose Name equals pName by plain string
    ''' equality. It returns Nothing when there is no solution, no Projects collection or no match.
    ''' </summary>
    Friend Function IsProjectNameOpen(pName As String) As EnvDTE.Project
        If AppObject.Solution Is Nothing Then
            Return Nothing
        End If
        If AppObject.Solution.Projects Is Nothing Then
            Return Nothing
        End If
        Dim proj As EnvDTE.Project
        Dim projects As EnvDTE.Projects = AppObject.Solution.Projects
        For Each proj In projects
            If proj.Name = pName Then
                Return proj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A top-level item named "_core" is the only test for whether extra files are shown. A failed
    ''' lookup is caught and yields False.
    ''' </summary>
    Public Function IsShowingAllFiles(oProject As EnvDTE.Project) As Boolean
        Try
            Dim coreItem As ProjectItem = oProject.ProjectItems.Item("_core")
            If coreItem IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Toggles extra files for the active sketch project. The Solution Explorer selection is
    ''' captured before the tree changes and re-selected afterwards, and a failure to re-select is
    ''' ignored.
    ''' </summary>
    Public Sub ShowAllFilesToggle()
        Dim proj As EnvDTE.Project = ActiveProject
        If proj Is Nothing Then
            Return
        End If
        If Not IsSketchProject(proj) Then
            Return
        End If
        Dim showingAll As Boolean = IsShowingAllFiles(proj)
        Dim selectedItem As UIHierarchyItem = GetSelectedSolutionExplorerItem()
        If showingAll Then
            HideAllExtraFiles(proj)
        Else
            ShowAllExtraFiles(proj)
        End If
        Try
            If selectedItem IsNot Nothing Then
                selectedItem.Select(vsUISelectionType.vsUISelectionTypeSelect)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tries the hierarchy item's Object as a ProjectItem and returns its containing project. If
    ''' that cast fails, it tries the Object as a Project, and it returns Nothing when both casts
    ''' fail.
    ''' </summary>
    Private Function GetProjectofSolutionExplorerItem(o As UIHierarchyItem) As EnvDTE.Project
        If o Is Nothing Then
            Return Nothing
        End If
        Try
            Dim item As ProjectItem = CType(o.Object, ProjectItem)
            Return item.ContainingProject
        Catch ex As Exception
        End Try
        Try
            Dim proj As EnvDTE.Project = CType(o.Object, EnvDTE.Project)
            Return proj
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Friend Function GetSelectedSolutionExplorerItem() As UIHierarchyItem
        Dim hierarchy As UIHierarchy
        ' The window found by this GUID is cast to Window2, and its Object is used as a
        ' UIHierarchy.
        Dim explorerWindow As Window2 = CType(AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}"), Window2)
        hierarchy = CType(explorerWindow.Object, UIHierarchy)
        ' Returns the first entry of SelectedItems that reports IsSelected, or Nothing if none
        ' does.
        For Each item As UIHierarchyItem In hierarchy.SelectedItems
            If item.IsSelected Then
                Return item
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Hides first, so calling this while already showing rebuilds the folders instead of adding
    ''' them a second time. The board core is added before the build, so it is present even when the
    ''' build fails. On a failed build, SolutionSupressRedraw is called with False before returning.
    ''' </summary>
    Friend Sub ShowAllExtraFiles(oProject As EnvDTE.Project)
        Dim libItem As ProjectItem
        Dim hierarchy As UIHierarchy = SolutionHierarchy()
        HideAllExtraFiles(oProject)
        AddBoardCoreToProject(oProject, SelectedBoard(oProject), True)
        libItem = GetLibSolutionProjectItem(oProject)
        Dim builder As processing.app.SketchBuilder = getNewSketchBuilder(oProject)
        If Not builder.build(True) Then
            SolutionSupressRedraw(hierarchy, False)
            Return
        End If
        Dim sketchLib As processing.app.SketchLibrary
        Dim srcFolder As DirectoryInfo
        For Each sketchLib In CType(builder.getImportedLibraries(), List(Of processing.app.SketchLibrary))
            ' Each imported library is asked for its source folders using the platform name from
            ' the current board preferences, and each folder is added under the libraries item.
            For Each srcFolder In sketchLib.getSrcFolders(SketchEditor.getBoardPreferences().TargetPlatform.getName())
                addlibToSolution(libItem, srcFolder.FullName, False)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs the "emptyproj.vsz" template from the solution's template path for this project kind,
    ''' passing the name and path in the second and third context slots. It returns the wizard
    ''' result as an Integer, or 0 after showing the error if the launch throws.
    ''' CreateNewSketchProject treats only -1 as success.
    ''' </summary>
    Private Function LaunchNewProjectWiz(sName As String, sPath As String) As Integer
        Dim result As Integer
        Dim contextParams() As Object
        Dim wizResult As wizardResult
        Dim templatePath, projectKind As String
        contextParams = New Object() {"{0F90E1D0-4999-11D1-B6D1-00A0C90F2744}", sName, sPath, "", False, "", False}
        projectKind = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"
        templatePath = _applicationObject.Solution.TemplatePath(projectKind)
        Try
            wizResult = _applicationObject.LaunchWizard(templatePath & "emptyproj.vsz", contextParams)
            result = CInt(wizResult)
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
            result = 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The project file name comes from the sketch's folder name. For example, C:\s\blink\blink.ino
    ''' gives C:\s\blink\blink plus ProjectFileExt. When that file is missing, a solution is created
    ''' only if none is open and no solution file exists, and then the wizard runs. Any wizard
    ''' result other than -1 returns False.
    ''' </summary>
    Friend Function CreateNewSketchProject(sketchName As String, sketch As FileInfo) As Boolean
        Dim sketchItem As ProjectItem = Nothing
        Dim newProject As EnvDTE.Project
        Dim projectFolder As DirectoryInfo
        Dim projectFile As FileInfo
        projectFolder = New DirectoryInfo(sketch.Directory.FullName)
        Try
            If Not projectFolder.Exists Then
                projectFolder.Create()
            End If
        Catch ex As Exception
            MsgBox("Unable to create project folder " & projectFolder.FullName)
            Return False
        End Try
        projectFile = New FileInfo(projectFolder.FullName & "\" & sketch.Directory.Name & ProjectFileExt)
        If Not projectFile.Exists Then
            If Not App.Solution.IsOpen Then
                Dim solutionFile As FileInfo
                Dim solutionName As String = sketch.Directory.Name & SolutionFileExt
                solutionFile = New FileInfo(projectFolder.FullName & "\" & solutionName)
                If Not solutionFile.Exists Then
                    App.Solution.Create(projectFolder.FullName, solutionName)
                End If
            End If
            If LaunchNewProjectWiz(sketchName, projectFile.Directory.FullName) <> -1 Then
                Return False
            End If
        End If
        ' The last project in the solution's Projects collection is taken as the project to fill.
        ' This happens whether or not the wizard ran.
        newProject = AppObject.Solution.Projects.Item(AppObject.Solution.Projects.Count)
        Try
            ' The flag is cleared in Finally, so it cannot stay True after a failed AddFromFile. A
            ' failed add leaves sketchItem as Nothing.
            VmProjEventsDisabled = True
            sketchItem = newProject.ProjectItems.AddFromFile(sketch.FullName)
        Catch ex As Exception
        Finally
            VmProjEventsDisabled = False
        End Try
        EnsureSketchFilesInProject(newProject)
        Try
            ' Opens the sketch in the view given by this GUID if it is not already open, then
            ' activates its document. Any failure here, including a sketchItem that is still
            ' Nothing, shows a warning, and the method still returns True.
            If Not sketchItem.IsOpen("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}") Then
                sketchItem.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
            End If
            sketchItem.Document.Activate()
        Catch ex As Exception
            MsgBox("Unable to open and activate existing sketch in the new project" & Environment.NewLine & ex.Message, MsgBoxStyle.Exclamation, TORVEZA_AppShortTitle)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' When a project file sits beside the sketch, a project already found in the solution stops
    ''' with a message. Otherwise the project is added, the sketch item is ensured, the files are
    ''' synced and intellisense is refreshed, and errors in those steps are ignored. Without a
    ''' project file, a new project is created, named after the sketch's folder.
    ''' </summary>
    Friend Sub OpenOrCreateSketch(fn As String)
        Try
            Dim sketchFolder As DirectoryInfo
            Dim projectFile As FileInfo
            Dim sketchFile As New FileInfo(fn)
            If Not sketchFile.Exists Then
                MsgBox("OpenOrCreateSketch(): Not found " & sketchFile.FullName, MsgBoxStyle.Exclamation, TORVEZA_AppShortTitle)
                Return
            End If
            sketchFolder = New DirectoryInfo(sketchFile.Directory.FullName)
            projectFile = New FileInfo(sketchFolder.FullName & "\" & sketchFile.Directory.Name & ProjectFileExt)
            If projectFile.Exists Then
                Try
                    Dim proj As EnvDTE.Project = Nothing
                    Try
                        ' If this lookup throws, proj stays Nothing, and the next check reads that
                        ' as the project not yet being in the solution.
                        proj = AppObject.Solution.Projects.Item(projectFile.FullName)
                    Catch ex As Exception
                    End Try
                    If proj IsNot Nothing Then
                        MsgBox("A project containing this sketch included in the solution")
                        Return
                    End If
                    Try
                        proj = AppObject.Solution.AddFromFile(projectFile.FullName, False)
                        If FindProjectItem(proj, sketchFile.FullName) Is Nothing Then
                            proj.ProjectItems.AddFromFile(sketchFile.FullName)
                        End If
                        EnsureSketchFilesInProject(proj)
                        RefreshIntellisenseOfSketch(proj, Nothing)
                    Catch ex As Exception
                    End Try
                    Return
                Catch ex As Exception
                    MsgBox("OpenOrCreateSketch: " & ex.Message, MsgBoxStyle.Exclamation, TORVEZA_AppShortTitle)
                    Return
                End Try
            End If
            CreateNewSketchProject(sketchFile.Directory.Name, sketchFile)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ProjectOpened(SketchToOpen As String)
    End Sub

    ''' <summary>
    ''' Each folder is removed in its own Try, so a missing one, whose lookup throws, does not stop
    ''' the others from being removed.
    ''' </summary>
    Public Sub HideAllExtraFiles(oProject As EnvDTE.Project)
        Dim item As ProjectItem = Nothing
        Try
            item = oProject.ProjectItems.Item("_platform")
            If item IsNot Nothing Then
                item.Remove()
            End If
        Catch ex As Exception
        End Try
        Try
            item = oProject.ProjectItems.Item("_core")
            If item IsNot Nothing Then
                item.Remove()
            End If
        Catch ex As Exception
        End Try
        Try
            item = oProject.ProjectItems.Item("_libraries")
            If item IsNot Nothing Then
                item.Remove()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Works like getNewSketchBuilder but takes the sketch path directly and skips the per-project
    ''' prototype setting. An empty path returns Nothing.
    ''' </summary>
    Private Function getNewGlobalSketchBuilder(skFullName As String) As processing.app.SketchBuilder
        If skFullName = "" Then
            Return Nothing
        End If
        If DefaultBoard IsNot Nothing Then
            SketchEditor.SelectBoardByName(DefaultBoard.BoardName)
        End If
        Dim builder As processing.app.SketchBuilder = SketchEditor.LoadSketch(skFullName)
        builder.AllowLibsInSketchParent = AppSettings.AllowParentLibraries
        Return builder
    End Function

    ''' <summary>
    ''' An empty sketch name from the project returns Nothing. Otherwise the default board is
    ''' selected before LoadSketch, and the parent-library setting is copied from the app settings.
    ''' </summary>
    Private Function getNewSketchBuilder(oProject As EnvDTE.Project) As processing.app.SketchBuilder
        Dim builder As processing.app.SketchBuilder
        Dim sketchFullName As String = GetSketchFullName(oProject)
        If sketchFullName = "" Then
            Return Nothing
        End If
        If DefaultBoard IsNot Nothing Then
            SketchEditor.SelectBoardByName(DefaultBoard.BoardName)
        End If
        builder = SketchEditor.LoadSketch(sketchFullName)
        builder.AllowLibsInSketchParent = AppSettings.AllowParentLibraries
        builder.AutoGeneratePrototypes = True
        ' Prototype generation stays on unless the project property is exactly "0". Any other
        ' value, including an empty string, leaves it on.
        If GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject) = "0" Then
            builder.AutoGeneratePrototypes = False
        End If
        Return builder
    End Function

    ''' <summary>
    ''' Searches depth-first. It checks this item's first file name, then a direct keyed lookup
    ''' among its children, then recurses into each child. Failures in the first two steps are
    ''' swallowed, but an exception raised during the recursion loop reaches the caller.
    ''' </summary>
    Friend Shared Function FindProjectItemOfItem(oProjectItem As ProjectItem, sItemFullName As String) As ProjectItem
        Try
            Dim foundItem As ProjectItem
            Try
                If oProjectItem.FileNames(VSArrayIndexStart) = sItemFullName Then
                    Return oProjectItem
                End If
            Catch ex As Exception
            End Try
            foundItem = oProjectItem.ProjectItems.Item(sItemFullName)
            If foundItem IsNot Nothing Then
                Return foundItem
            End If
        Catch ex As Exception
        End Try
        For Each childItem As ProjectItem In oProjectItem.ProjectItems
            Dim foundChild As ProjectItem
            foundChild = FindProjectItemOfItem(childItem, sItemFullName)
            If foundChild IsNot Nothing Then
                Return foundChild
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries a keyed lookup by full path, then by bare file name, and falls back to a tree scan if
    ''' neither finds the item or a lookup throws. For example, C:\s\blink\blink.ino can match an
    ''' item keyed "blink.ino".
    ''' </summary>
    Friend Shared Function FindProjectItem(oProject As EnvDTE.Project, sItemFullName As String) As ProjectItem
        Try
            Dim foundItem As ProjectItem = oProject.ProjectItems.Item(sItemFullName)
            If foundItem Is Nothing Then
                foundItem = oProject.ProjectItems.Item(Path.GetFileName(sItemFullName))
            End If
            If foundItem IsNot Nothing Then
                Return foundItem
            End If
        Catch ex As Exception
        End Try
        For Each item As ProjectItem In oProject.ProjectItems
            If item.Name = "Dependencies" Or item.Name = "External Dependencies" Then
                ' dependency folders are not searched
            Else
                Try
                    ' Each top-level item matches on its first file name, compared against either
                    ' the full path or the bare file name. Only then is the item searched
                    ' recursively.
                    If item.FileNames(VSArrayIndexStart) = sItemFullName Then
                        Return item
                    End If
                    If item.FileNames(VSArrayIndexStart) = Path.GetFileName(sItemFullName) Then
                        Return item
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim foundChild As ProjectItem = FindProjectItemOfItem(item, sItemFullName)
                    If foundChild IsNot Nothing Then
                        Return foundChild
                    End If
                Catch ex As Exception
                End Try
            End If
        Next
        Return Nothing
    End Function

End Class
