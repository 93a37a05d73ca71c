' Part of the add-in class that gathers a sketch project's source files, fills its Solution
' Explorer tree with the board core, variant and referenced libraries, and opens or creates a
' sketch project from a file path. File gathering either walks the project items recursively
' through Visual Studio automation or, for folder-only projects, scans the project folder on disk,
' with similar name, path and extension filters in both routes. The shared_library_paths board
' preference, read through BuilderWrapper, marks paths whose files are left out of project-item
' gathering and of library insertion. ShowAllExtraFiles suppresses tree redraw while it works and
' restores it in a Finally block, so the build-failure return still re-enables drawing. Most
' automation calls sit in Try blocks that swallow errors, so a failure skips one item or step
' rather than ending the operation.
Imports System.Reflection

Imports EnvDTE
Imports EnvDTE80

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.VisualStudio

Imports Microsoft.VisualStudio.Shell
Imports System.Runtime.InteropServices.ComTypes
Imports Visual.Micro.ContentAPI.contributions.libraries
Imports Visual.Micro.TorneZaAPI


Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    Private VmProjEventsDisabled As Boolean
    Friend Const VMICRO_AppShortTitle As String = "Visual Micro"
    Private _lastSketchProject As EnvDTE.Project
    ''' <summary>
    ''' Source of board preferences for IsSharedProjectLibraryPath; if it is Nothing there, the
    ''' resulting error is absorbed and the method reports no shared path.
    ''' </summary>
    Private BuilderWrapper As SketchEditor

    ''' <summary>
    ''' Returns the first item of the hierarchy window's current selection whose IsSelected flag is
    ''' set, or Nothing when nothing is selected; ShowAllExtraFiles uses it to restore the selection
    ''' after rebuilding the tree.
    ''' </summary>
    Friend Function GetSelectedSolutionExplorerItem() As UIHierarchyItem
        Dim hier = CType(DirectCast(AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}"), Window2).Object, UIHierarchy)

        For Each uiItem As UIHierarchyItem In hier.SelectedItems
            If uiItem.IsSelected Then
                Return uiItem
            End If
        Next
        Return Nothing
    End Function
    Private Sub GetFileNamesOfProject(ByVal theList As SortedList(Of String, String), vitem As Object)

        ' Folder-only projects are scanned from disk under their directory; other projects are
        ' walked through their project items, which also applies the shared-project filters.
        Dim project As VMicroProject = VMicroProject.VMProject(vitem)
        Dim v As EnvDTE.Project = project.VSProject
        If project.IsFolderOnly Then
            _GetFileNamesOfProjectFolder(theList, project.DirectoryName)
            Exit Sub
        End If
        _GetFileNamesOfProjectItem(theList, v)

    End Sub
    Private Sub _GetFileNamesOfProjectFolder(ByVal theList As SortedList(Of String, String), path As String)
        If Not String.IsNullOrEmpty(path) Then
            ' Trim removes backslashes at both ends, so C:\Sketch\ becomes C:\Sketch and can equal
            ' FileInfo.DirectoryName in the comparison below.
            path = path.Trim("\"c)
            If Not Directory.Exists(path) Then Return
            ' Every file below the folder is listed at once, and the tests below then narrow the
            ' list.
            Dim fileEnumerator As Object = Directory.GetFiles(path, "*.*", SearchOption.AllDirectories).GetEnumerator
            While fileEnumerator.MoveNext
                Try
                    Dim fi As New System.IO.FileInfo(CStr(fileEnumerator.Current))
                    If fi.DirectoryName <> path And fi.DirectoryName.IndexOf(path & "\src") <> 0 Then Continue While
                    ' These are folder names in the project-item route; here they are matched
                    ' against file names, so a file named examples or one starting with a dot is
                    ' dropped.
                    If fi.Name.ToLower = "visual micro" Or _
                      fi.Name = "__vm" Or _
                      fi.Name = "_core" Or _
                      fi.Name.ToLower = "_libraries" Or _
                      fi.Name.ToLower = "_micro-api-readonly" Or _
                      fi.Name.ToLower = "examples" Or _
                      fi.Name.StartsWith(".") Then Continue While


                    Dim itemFilename = fi.FullName
                    Dim itemFi As New System.IO.FileInfo(itemFilename)
                    ' Core sources under _micro-api\core are skipped by a case-sensitive test, and
                    ' library files are skipped when their path also contains an examples folder.
                    If itemFilename.IndexOf("\_micro-api\core\") > -1 Then Continue While
                    If itemFilename.ToLower.IndexOf("\_micro-api\libraries\") > -1 And itemFilename.ToLower.IndexOf("\examples\") > -1 Then
                        Continue While
                    End If
                    If Not itemFi.Name.StartsWith(".") Then
                        ' The extension is lower-cased before the lookup, so Foo.CPP and foo.cpp
                        ' are treated alike.
                        If SketchBuilder.ValidSourceCodeFileExtensions.Contains(itemFi.Extension.ToLower) Then
                            ' The full path is both key and value; a second Add of the same path
                            ' throws and the per-file Catch drops it.
                            theList.Add(itemFilename, itemFilename)
                        End If

                    End If

                Catch ex As Exception
                End Try
            End While
        End If
    End Sub

    ''' <summary>
    ''' Returns the first non-empty entry of the semicolon-separated shared_library_paths preference
    ''' that sPath begins with, ignoring case, or an empty string when none matches or the lookup
    ''' fails. Example: with C:\Shared;D:\Libs, path d:\libs\Servo\Servo.h returns D:\Libs. Only a
    ''' string prefix is tested, so C:\SharedX\a.h also matches C:\Shared. Callers only test the
    ''' result for emptiness.
    ''' </summary>
    Private Function IsSharedProjectLibraryPath(sPath As String) As String
        Dim result = ""
            Try
                Dim theList As List(Of String) = Nothing
                If BuilderWrapper.getBoardPreferences.get("vm.runtime.compiler.shared_library_paths") <> "" Then
                    theList = BuilderWrapper.getBoardPreferences.get("vm.runtime.compiler.shared_library_paths").Split(";"c).ToList
                End If
                If theList IsNot Nothing Then
                    For Each item In theList
                        If item <> "" AndAlso sPath.IndexOf(item, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                            Return item
                    End If
                    Next
                End If

            Catch ex As Exception

            End Try
        Return result
    End Function

    Private Sub _GetFileNamesOfProjectItem(ByVal theList As SortedList(Of String, String), item As Object)
        ' item is late-bound, so both projects and project items are accepted; one without
        ' ProjectItems ends this branch of the recursion.
        If item.ProjectItems Is Nothing Then Return
        Dim projectItem As Object = item.ProjectItems.GetEnumerator
        While projectItem.MoveNext
            Try
                Dim oprojectItem As EnvDTE.ProjectItem = projectItem.Current
                Try
                    Dim sitem As Object = oprojectItem.Object
                    ' Items linked from a shared project whose project file is a platform project
                    ' type are skipped; items whose Object lacks these members throw, and the
                    ' inner Catch lets them go on to the normal checks.
                    If sitem.IsSharedItem AndAlso sitem.ContainingSharedProject IsNot Nothing AndAlso Visual.Micro.MicroProjectAPI.PlatformProjectHelper.IsPlatformProjectType(sitem.ContainingSharedProject.ProjectFile) Then
                        ' we are not interested in compiling shared library code for this solution
                        Continue While
                    End If
                Catch ex As Exception

                End Try
                ' Core, library and example folders and dot-names are skipped together with
                ' everything beneath them, because the recursion happens only further down.
                If oprojectItem.Name.ToLower = "visual micro" Or _
                    oprojectItem.Name = "__vm" Or _
                   oprojectItem.Name = "_core" Or _
                   oprojectItem.Name.ToLower = "_libraries" Or _
                      oprojectItem.Name.ToLower = "_micro-api-readonly" Or _
                    oprojectItem.Name.ToLower = "examples" Or _
                   oprojectItem.Name.StartsWith(".") Then Continue While


                Dim itemFilename = oprojectItem.FileNames(VSArrayIndexStart)
                Dim itemFi As New System.IO.FileInfo(itemFilename)
                If itemFilename.IndexOf("\_micro-api\core\") > -1 Then Continue While
                If itemFilename.ToLower.IndexOf("\_micro-api\libraries\") > -1 And itemFilename.ToLower.IndexOf("\examples\") > -1 Then
                    Continue While
                End If
                ' Files under a shared library path are excluded, and so is the whole subtree of
                ' such a folder item, because the recursive call sits inside this test.
                If Not itemFi.Name.StartsWith(".") AndAlso String.IsNullOrEmpty(IsSharedProjectLibraryPath(itemFilename)) Then
                    If SketchBuilder.ValidSourceCodeFileExtensions.Contains(itemFi.Extension.ToLower) Then
                        theList.Add(itemFilename, itemFilename)
                    End If
                    ' Recursion follows the Add, so a duplicate path makes Add throw and the outer
                    ' Catch skips this item's children as well.
                    _GetFileNamesOfProjectItem(theList, oprojectItem)
                End If
            Catch ex As Exception

            End Try
        End While

    End Sub

    ''' <summary>
    ''' Collects the project's files and maps each library under _micro-api\libraries that has a
    ''' .cpp file (lower-case extension only) to a folder. Example: ...\libraries\Servo\Servo.cpp
    ''' gives Servo mapped to ...\libraries\Servo, and ...\libraries\Wire\src\Wire.cpp gives Wire
    ''' mapped to ...\libraries\Wire\src. The first file seen per library wins, and any error
    ''' returns what was collected so far.
    ''' </summary>
    Private Function GetLibraryNamesFromProjectItems(oProject As Project, rootName As String) As SortedList(Of String, String) '(Key,path)
        Dim finalList As New SortedList(Of String, String)
        Try
            Dim theList As New SortedList(Of String, String)
            GetFileNamesOfProject(theList, oProject)
            For Each value In theList.Values
                If value.IndexOf("_micro-api\libraries\", StringComparison.OrdinalIgnoreCase) > -1 Then
                    If Path.HasExtension(value) Then
                        Dim fi As New System.IO.FileInfo(value)
                        If fi.Extension = ".cpp" Then
                            If fi.Directory.Parent.Name = "libraries" Then
                                ' ensure that library src dirs are shown
                                If Not finalList.ContainsKey(fi.Directory.Name) Then
                                    finalList.Add(fi.Directory.Name, fi.DirectoryName)
                                End If
                            ElseIf fi.Directory.Name.ToLower = "src" And fi.Directory.Parent.Parent.Name.ToLower = "libraries" Then
                                If Not finalList.ContainsKey(fi.Directory.Parent.Name) Then
                                    finalList.Add(fi.Directory.Parent.Name, fi.Directory.FullName)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return finalList
    End Function

    ''' <summary>
    ''' Rebuilds the extra-file folders of a sketch project for its selected board: adds the shared
    ''' core, and the variant when shared projects are used, then runs a build to learn the imported
    ''' libraries and adds their source folders. Returns with no change when no board is selected.
    ''' </summary>
    Friend Sub ShowAllExtraFiles(oProject As Project)

        Dim targetBoard As Board = Nothing
        Try
            targetBoard = SelectedBoard(oProject)
            If targetBoard Is Nothing Then Return
        Catch ex As Exception
        End Try

        Dim blds As SketchLibraryListUnSorted = Nothing

        'this is the handling for when we have asked to Show All Files. lets turn that off
        Try
            ' ShowAllFiles is read late-bound from the project object; a project without that
            ' property throws and the Catch ignores it.
            If oProject.Object.ShowAllFiles = True Then
                oProject.Object.ShowAllFiles = False
            End If
        Catch ex As Exception
        End Try

        Dim oHierarchy As EnvDTE.UIHierarchy = SolutionHierarchy()
        Dim solutionExplorerBtnClickItem As UIHierarchyItem = Nothing
        solutionExplorerBtnClickItem = GetSelectedSolutionExplorerItem()
        SolutionSupressRedraw(oHierarchy.UIHierarchyItems.Item(1), True)        'don't redraw - stops flashing and causes errors.
        ' Everything from here runs inside Try/Finally, so redraw on the first root item is
        ' restored even when the build fails.
        Try


        HideAllExtraFiles(oProject)

        SetStatusbarMessage("Visual Micro is creating or loading a shared core", False, False, 0, 0, 0)
        Try
            ' A core failure is only reported on the status bar; library insertion still goes
            ' ahead.
            AddBoardCoreToProject(oProject, targetBoard, True, "_micro-api-readonly", True, True)
        Catch ex As Exception
            SetStatusbarMessage("Unable to add core: " & ex.Message, False, False, 0, 0, 0)
        End Try

        'add core variant to solution
        If useSharedProjectsForHiddenExternalFiles Then
            Try
                AddBoardCoreVariantToProject(oProject, targetBoard, True, "_micro-api-readonly", True, True)
            Catch ex As Exception
                SetStatusbarMessage("Unable to add variant: " & ex.Message, False, False, 0, 0, 0)
            End Try
        End If
        ' Clearing the status text also removes any core or variant error message set above.
        SetStatusbarMessage("", False, False, 0, 0, 0)

        Dim oItemLibs As EnvDTE.ProjectItem
        oItemLibs = GetLibSolutionProjectItem(oProject, True)

        'add extra platform libraries to solution
        'add imported libs to solution
        Try
            If blds Is Nothing Then
                Dim builder = getNewSketchBuilder(oProject)
                ' Without a successful build there is no imported-library list, so the method
                ' stops here; the Finally block then also re-enables redraw on the first root
                ' item.
                If Not builder.build(True) Then
                    SolutionSupressRedraw(CType(oHierarchy, EnvDTE.UIHierarchyItem), False)
                    Return
                End If
                blds = builder.getImportedLibraries()
                Try
                    ' Libraries saved from the last build are merged in without replacing those
                    ' found by this build, leaving out VM_DBG in any letter case.
                    Dim lastBuildLibraries As SketchLibraryListUnSorted = builder.LoadSavedIntellisenseLibrariesFromLastBuild()
                    For Each s In lastBuildLibraries.Keys
                        If Not blds.ContainsKey(s) And s.ToUpper <> "VM_DBG" Then
                            blds.Add(s, lastBuildLibraries(s))
                        End If
                    Next

                Catch ex As Exception
                End Try
            End If


            Dim projectPath As String = IO.Path.GetDirectoryName(oProject.FullName)
            Dim cfgSoftwareLibraryPaths = SketchEditor.getBoardPreferences.get("vm.runtime.compiler.shared_library_paths").ToLower

            For Each set_ In blds
                Dim bld As SketchLibrary = set_.Value
                ' A library whose folder lies under a shared_library_paths entry is not added here.
                If Not String.IsNullOrEmpty(IsSharedProjectLibraryPath(bld.folder.FullName)) Then Continue For
                'prevent lib in hardware/libraries from losing intellisense in sln mode.
                If (bld.folder.FullName.ToLower.StartsWith(projectPath.ToLower) And bld.folder.FullName.ToLower.IndexOf("\_micro-api\libraries\")) = 0 Then
                    Dim src As System.IO.DirectoryInfo
                    Try
                        ' Adds each src folder the library reports for the board's architectures;
                        ' if that lookup or an add throws, the library falls back to its root
                        ' folder.
                        For Each src In bld.getSrcFolders(targetBoard.TargetPlatform.architectures)
                            addlibToSolution(oItemLibs, src.FullName, False, True, Nothing, bld)
                        Next
                    Catch exs As Exception
                        'old library that has no src dir
                        Try
                            addlibToSolution(oItemLibs, bld.getFolder.FullName, False, True, Nothing, bld)
                        Catch ex2 As Exception
                        End Try
                    End Try
                End If
            Next

        Catch ex As Exception
        End Try

        If Not solutionExplorerBtnClickItem Is Nothing Then solutionExplorerBtnClickItem.Select(vsUISelectionType.vsUISelectionTypeSelect)      'select prj folder instead of file that has focus...
        Finally
            SolutionSupressRedraw(oHierarchy.UIHierarchyItems.Item(1), False)
        End Try

    End Sub


    ''' <summary>
    ''' Adds a project from the blank sketch.vcxproj template found beside the add-in assembly,
    ''' returning -1 on success and 0 if any step throws.
    ''' </summary>
    Private Function LaunchNewProjectWiz(ByVal sName As String, ByVal sPath As String) As Integer

        Try
            Dim bCreateDirectory As Boolean = False

            Dim vsSln = AppObject.Solution
            If vsSln Is Nothing Then vsSln.Create(sPath, sName)
            Dim startP As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            vsSln.AddFromTemplate(Path.Combine(startP, "Micro Extensions\VSProject\Blank\sketch.vcxproj"), sPath, sName, bCreateDirectory)

            Return -1
        Catch ex As Exception
        End Try
        Return 0
    End Function


    Private Sub ProjectOpened(SketchToOpen As String)

    End Sub

    Public Sub ShowCppRecommendedWarning(projFolder As String, projName As String, buildFolder As String) Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer.ShowCppRecommendedWarning
    End Sub

    ''' <summary>
    ''' Opens the sketch at fn: a .sln file is opened as a solution; otherwise the project file is
    ''' found from the sketch's folder and added back to the solution if missing, or a new project
    ''' is created when no project file exists.
    ''' </summary>
    Friend Sub OpenOrCreateSketch(fn As String)
        'open or create project and open sketch
        Try
            Dim sketch As New System.IO.FileInfo(fn)
            If Not sketch.Exists Then
                MsgBox("OpenOrCreateSketch(): Not found " & sketch.FullName, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
                Return
            End If
            ' The extension test is case-sensitive, so a path ending in .SLN takes the sketch
            ' route instead.
            If fn.EndsWith(".sln") Then
                Helper.VSPackage.IDEOpenSolutionAndAddToRecentList(fn)
                Return
            End If

            Dim projectFolder As New DirectoryInfo(sketch.Directory.FullName)
            ' A sketch in a src folder belongs to the parent folder, whose name must match the
            ' sketch's base name ignoring case: C:\Work\Blink\src\Blink.ino uses C:\Work\Blink,
            ' while C:\Work\Other\src\Blink.ino is rejected. Sketches outside src get no name
            ' check.
            If projectFolder.Name = "src" Then
                projectFolder = projectFolder.Parent
                If projectFolder.Name.ToLower <> IO.Path.GetFileNameWithoutExtension(sketch.FullName).ToLower Then
                    MsgBox("The project_name.ino should exist in either the project folder or the project\src folder: " & sketch.FullName, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
                    Return
                End If
            End If
            ' The project file is expected as folder\folderName plus ProjectFileExt, so its name
            ' comes from the folder, not from the sketch.
            Dim projectFile As New System.IO.FileInfo(projectFolder.FullName & "\" & projectFolder.Name & ProjectFileExt)

            If projectFile.Exists Then
                Try
                    Dim existingProject As EnvDTE.Project = Nothing
                    Try
                        ' Any failure of this lookup leaves existingProject as Nothing, which
                        ' counts as the project not being in the solution.
                        existingProject = AppObject.Solution.Projects.Item(projectFile.FullName)
                    Catch ex As Exception
                    End Try
                    If existingProject IsNot Nothing Then
                        'found
                        MsgBox("A project containing this sketch included in the solution")
                    Else
                        'the project is not included in the solution, add it back in.
                        Try
                            ' The reloaded project gets the sketch added and opened only when no
                            ' top-level item has the sketch's file name; errors in this branch are
                            ' ignored without a message.
                            existingProject = AppObject.Solution.AddFromFile(projectFile.FullName, False)
                            Dim existingfile As EnvDTE.ProjectItem = Nothing
                            Try
                                existingfile = existingProject.ProjectItems.Item(sketch.Name)
                            Catch ex As Exception
                            End Try
                            If existingfile Is Nothing Then
                                Dim newItem As ProjectItem = Nothing
                                newItem = existingProject.ProjectItems.AddFromFile(sketch.FullName)
                                Try
                                    newItem.Open()
                                Catch ex As Exception
                                End Try
                            End If
                            If AppSettings.AlwaysIncludeProjectFolderSources Then
                                EnsureSketchFilesInProject(existingProject)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("OpenOrCreateSketch: " & ex.Message, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)

                End Try
            Else
                ' No project file exists yet, so the project is created from the project folder's
                ' name.
                CreateNewSketchProject(projectFolder.Name, sketch)
            End If

        Catch ex As Exception

        End Try
    End Sub
End Class
