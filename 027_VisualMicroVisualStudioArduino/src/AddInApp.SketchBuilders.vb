' Turns Visual Studio projects into configured sketch builders and keeps the project tree tidy
' around them. In getNewSketchBuilder, control runs from the project's sketch name and selected
' board into the shared SketchEditor: its board, source file list, configuration and build folders
' are set, project properties go into the board before and after LoadSketch, and prototype
' generation is chosen last. SketchEditor is one shared editor, so each call overwrites what the
' previous project left there. The remaining helpers search project items recursively, strip
' generated folders and show dialogs parented to SketchBase.ParentWin32window.
Imports System.IO
Imports Visual.Micro.TorneZaAPI

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    Friend Const TORVEZA_AppShortTitle As String = "Embedded Tools"

    ''' <summary>
    ''' Each folder is handled in its own Try, so a failure or missing item for one of "src",
    ''' "_core" or "_libraries" does not stop the others from being tried.
    ''' </summary>
    Public Sub HideAllExtraFiles(oProject As EnvDTE.Project)
        Dim oProjectItem As EnvDTE.ProjectItem

        Try
            oProjectItem = oProject.ProjectItems.Item("src")
            If oProjectItem IsNot Nothing Then
                ' Only a virtual src folder is handled; the "_core" and "_libraries" folders
                ' below are removed either way.
                If oProjectItem.Kind <> "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}" Then
                    Exit Try
                End If
                If oProjectItem.ProjectItems.Item("_micro-api-readonly") IsNot Nothing Then
                    Dim oNext = oProjectItem.ProjectItems.Item("_micro-api-readonly")
                    ' The status bar message is set before the removal and cleared afterwards,
                    ' because removing many linked files can take minutes.
                    SetStatusbarMessage("Removing links to underlying intellisense sources. Please wait, large numbers of source files can take a few minutes.", False, False, 0, 0, 0)
                    Task.Yield()
                    oNext.Remove()
                    SetStatusbarMessage("", False, False, 0, 0, 0)
                End If
                ' The src folder itself is removed only once it holds no items, so a virtual src
                ' folder that still holds other items is kept.
                If oProjectItem.ProjectItems.Count = 0 Then
                    oProjectItem.Remove()
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            oProjectItem = oProject.ProjectItems.Item("_core")
            If oProjectItem IsNot Nothing Then
                oProjectItem.Remove()
            End If
        Catch ex As Exception
        End Try
        Try
            oProjectItem = oProject.ProjectItems.Item("_libraries")
            If oProjectItem IsNot Nothing Then
                oProjectItem.Remove()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike getNewSketchBuilder, this uses DefaultBoard rather than a project's board and sets no
    ''' source file list or project board properties; an empty name returns Nothing before the
    ''' editor is touched.
    ''' </summary>
    Private Function getNewGlobalSketchBuilder(skFullName As String) As SketchBuilder
        If skFullName = "" Then
            getNewGlobalSketchBuilder = Nothing
            Exit Function
        End If
        If DefaultBoard IsNot Nothing Then
            SketchEditor.SelectBoardByName(DefaultBoard.BoardName)
        End If
        SketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
        SketchEditor.ConfigurationName = GetSolutionPlatform()
        getNewGlobalSketchBuilder = SketchEditor.LoadSketch(skFullName)
    End Function

    Function getNewSketchBuilder(oProject As Object) As SketchBuilder
        GetTorveZaProjectNotCached(oProject)
        Dim skFullName As String = GetSketchFullName(oProject)
        If skFullName = "" Then
            getNewSketchBuilder = Nothing
            Exit Function
        End If
        Dim selBoard = SelectedBoard(oProject)
        If selBoard IsNot Nothing Then
            SketchEditor.SelectBoardByName(selBoard.BoardName)
        End If
        ' An empty list is still passed when CompileFilesInProject is off, which replaces any file
        ' list the shared editor kept from an earlier project.
        Dim files As New SortedList(Of String, String)
        If AppSettings.CompileFilesInProject Then
            GetFileNamesOfProject(files, oProject)
        End If
        SketchEditor.SetProjectSourceFileList(files.Values.ToList)
        SketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
        SketchEditor.ConfigurationName = GetSolutionPlatform()
        ' These paths are set on the SketchBase type itself rather than on a single sketch.
        SketchBase.BuildPath = AppSettings.CompilerBuildTempFolderName
        SketchBase.BuildPathCores = AppSettings.CompilerBuildCoresTempFolderName
        ' Applied before LoadSketch so the sketch loads with this project's shared paths, and
        ' again after it so the build.* and path values come from this project's sketch rather
        ' than the one the editor held before.
        ApplyProjectRuntimeBoardPropertiesForBuilder(oProject, SketchEditor, selBoard)
        Dim sk = SketchEditor.LoadSketch(skFullName)
        ApplyProjectRuntimeBoardPropertiesForBuilder(oProject, SketchEditor, selBoard)
        ' Prototype generation is off only for the exact value "0"; for example "", "1" or "false"
        ' all turn it on.
        If GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject) <> "0" Then
            sk.AutoGeneratePrototypes = True
        Else
            sk.AutoGeneratePrototypes = False
        End If
        getNewSketchBuilder = sk

    End Function
    ''' <summary>
    ''' Copies project properties and reference-derived paths into the board's preferences so the
    ''' build can read them; nothing is written when no board is selected.
    ''' </summary>
    Private Sub ApplyProjectRuntimeBoardPropertiesForBuilder(oProject As Object, lSketchEditor As SketchEditor, boardPreferences As TorneZaAPI.Board)
        If boardPreferences Is Nothing Then Exit Sub
        With boardPreferences
            .put("vm.build.search_full_cache_file_names", GetProjectStringProperty("VM_FILENAMES_FULL_SEARCH_CACHE", oProject))
            .put("vm.build.search_full_cache_shared_proj_names", GetProjectStringProperty("VM_SHAREDPROJ_NAMES_FULL_SEARCH_CACHE", oProject))
            .put("vm.build.include_path_of_shared_proj_names", GetProjectStringProperty("VM_SHAREDPROJ_NAMES_TO_INCLUDE", oProject))
            ' On the first call before LoadSketch the editor may not yet hold this sketch, so
            ' failures here are swallowed and the vm.* values above are still kept.
            Try
                .put("build.project_name", lSketchEditor.Sketch.primaryFile.Name)
                .put("build.project_path", lSketchEditor.Sketch.primaryFile.DirectoryName)
                .put("sketch_path", lSketchEditor.Sketch.primaryFile.DirectoryName)
                ' ProjectDir gets a trailing backslash, unlike build.project_path which holds the
                ' same directory without one.
                .put("ProjectDir", lSketchEditor.Sketch.primaryFile.DirectoryName & "\")
                .put("build.path", lSketchEditor.Sketch.BuildPath)
            Catch
            End Try
            'set our own build variables
            Try
                ' References is reached late-bound through oProject.Object; if that throws, every
                ' put below is skipped and the vm.runtime.* values keep whatever the board held
                ' before.
                Dim refCount As Integer = CInt(oProject.Object.References.Count)
                ' Names are normalised to compare with reference file names: for example
                ' "Foo;Bar;" is trimmed to "Foo;Bar", lowercased and split into "foo" and "bar".
                Dim sProjectNameToInclude = New List(Of String)(.get("vm.build.search_full_cache_shared_proj_names").Trim(";"c).ToLower.Split(";"c))
                Dim sLibPathToInclude = New List(Of String)(.get("vm.build.include_path_of_shared_proj_names").Trim(";"c).ToLower.Split(";"c))
                Dim sProjectsToInclude = New List(Of String)
                Dim sIncludePathOfProjectsToBeIncluded = New List(Of String)
                Dim sSharedProjectPaths = New List(Of String)
                Dim sSharedLibPaths = New List(Of String)
                If refCount > 0 Then
                    ' The References collection is indexed from 1 up to Count.
                    For j As Integer = 1 To refCount
                        With oProject.Object.References.Item(j)
                            ' Only shared-items project references (.vcxitems) are considered;
                            ' every other reference is ignored.
                            If .Path.ToString.ToLower.EndsWith(".vcxitems") Then
                                Dim dirPath = Path.GetDirectoryName(.Path)
                                Dim filename = Path.GetFileNameWithoutExtension(.Path)
                                ' A shared project counts as a library if its folder holds
                                ' library.properties or its path contains "\libraries\" in any
                                ' case; for example C:\x\libraries\Foo\Foo.vcxitems goes to the
                                ' library list.
                                If File.Exists(Path.Combine(dirPath, "library.properties")) Or dirPath.ToLower.IndexOf("\libraries\") > -1 Then
                                    sSharedLibPaths.Add(dirPath)
                                Else
                                    ' Platform project types are left out of both the library and
                                    ' shared project lists.
                                    If Not Global.Visual.Micro.Visual.Studio.Arduino.Visual.Micro.MicroProjectAPI.PlatformProjectHelper.IsPlatformProjectType(.Path.ToString.ToLower()) Then
                                        sSharedProjectPaths.Add(dirPath)
                                        ' Matching uses the lowercased file name without
                                        ' extension, so MyShared.vcxitems matches the entry
                                        ' "myshared".
                                        If sLibPathToInclude.Contains(filename.ToLower) Then
                                            sIncludePathOfProjectsToBeIncluded.Add(dirPath)
                                        End If
                                        If sProjectNameToInclude.Contains(filename.ToLower) Then
                                            sProjectsToInclude.Add(filename.ToLower)
                                        End If
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If
                ' Both branches write the key, so an empty result clears a value left by an
                ' earlier project.
                If sSharedLibPaths.Count > 0 Then
                    Dim str = String.Join(";", sSharedLibPaths.ToArray).Trim(";"c)
                    .put("vm.runtime.compiler.shared_library_paths", str)
                Else
                    .put("vm.runtime.compiler.shared_library_paths", "")
                End If
                If sSharedProjectPaths.Count > 0 Then
                    Dim str = String.Join(";", sSharedProjectPaths.ToArray).Trim(";"c)
                    .put("vm.runtime.compiler.shared_project_paths", str)
                    ' This key receives the matched lowercased project names, while the next key
                    ' receives the matched directory paths.
                    .put("vm.build.search_full_cache_shared_proj_paths", String.Join(";", sProjectsToInclude))
                    .put("vm.build.include_path_of_shared_proj_paths", String.Join(";", sIncludePathOfProjectsToBeIncluded))
                Else
                    .put("vm.runtime.compiler.shared_project_paths", "")
                    .put("vm.build.search_full_cache_shared_proj_paths", "")
                    .put("vm.build.include_path_of_shared_proj_paths", "")
                End If
            Catch
                'do nothing
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Refreshes the editor's source file list and clears the platform's cached libraries for the
    ''' sketch so they are resolved again; each step has its own Try, so a failure while gathering
    ''' file names still passes an empty list.
    ''' </summary>
    Private Sub SetEditorForFullCompile(oProject As EnvDTE.Project, editor As SketchEditor)
        Dim files As New SortedList(Of String, String)
        Try
            If AppSettings.CompileFilesInProject Then
                GetFileNamesOfProject(files, oProject)
            End If
        Catch
        End Try
        Try
            editor.SetProjectSourceFileList(files.Values.ToList)
            editor.getBoardPreferences.TargetPlatform.clearCachedLibsOfSketch()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search: checks the item's own first file name, then a direct child looked up by
    ''' that name, then recurses into each child, returning the first match or Nothing; exceptions
    ''' at any step are swallowed and the search goes on.
    ''' </summary>
    Friend Shared Function FindProjectItemOfItem(oProjectItem As EnvDTE.ProjectItem, sItemFullName As String) As EnvDTE.ProjectItem
        Try
            Try
                ' VSArrayIndexStart is used as the first index of FileNames.
                If oProjectItem.FileNames(VSArrayIndexStart) = sItemFullName Then
                    Return oProjectItem
                End If
            Catch ex As Exception
            End Try
            Dim i = oProjectItem.ProjectItems.Item(sItemFullName)
            If i IsNot Nothing Then
                Return i
            End If
        Catch ex As Exception
        End Try
        Try
            For Each itm As EnvDTE.ProjectItem In oProjectItem.ProjectItems
                Dim j As EnvDTE.ProjectItem = FindProjectItemOfItem(itm, sItemFullName)
                If j IsNot Nothing Then
                    Return j
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries the project's item collection by full name and then by bare file name, then scans
    ''' top-level items and recurses into them; the first match wins and Nothing is returned when
    ''' none is found.
    ''' </summary>
    Friend Shared Function FindProjectItem(oProject As EnvDTE.Project, sItemFullName As String) As EnvDTE.ProjectItem
        Try
            Dim i = oProject.ProjectItems.Item(sItemFullName)
            If i Is Nothing Then i = oProject.ProjectItems.Item(System.IO.Path.GetFileName(sItemFullName))
            If i IsNot Nothing Then
                Return i
            End If
        Catch ex As Exception
        End Try
        For Each itm As EnvDTE.ProjectItem In oProject.ProjectItems
            ' Items named "Dependencies" or "External Dependencies" are never searched, neither by
            ' file name nor recursively.
            If itm.Name = "Dependencies" Or itm.Name = "External Dependencies" Then
                Continue For
            End If
            Try
                If itm.FileNames(VSArrayIndexStart) = sItemFullName Then
                    Return itm
                ElseIf itm.FileNames(VSArrayIndexStart) = System.IO.Path.GetFileName(sItemFullName) Then
                    Return itm
                End If
            Catch
            End Try
            Try
                Dim i = FindProjectItemOfItem(itm, sItemFullName)
                If i IsNot Nothing Then
                    Return i
                End If
            Catch

            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' These overloads accept the title before or after the buttons, and use TORVEZA_AppShortTitle
    ''' when no title is given. All of them parent the dialog to SketchBase.ParentWin32window.
    ''' </summary>
    Private Sub AppMsgBox(sMsg As String)
        vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, TORVEZA_AppShortTitle)
    End Sub

    Private Sub AppMsgBox(sMsg As String, sTitle As String)
        vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle)
    End Sub

    Private Function AppMsgBox(sMsg As String, mButtons As MessageBoxButtons) As DialogResult
        Return vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, TORVEZA_AppShortTitle, mButtons)
    End Function

    Private Function AppMsgBox(sMsg As String, mButtons As MessageBoxButtons, sTitle As String) As DialogResult
        Return vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
    End Function

    Private Function AppMsgBox(sMsg As String, sTitle As String, mButtons As MessageBoxButtons) As DialogResult
        Return vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
    End Function

    Private Function AppMsgBox(sMsg As String, mButtons As vTaskDialog.Forms.vmMessageBoxButtons) As vTaskDialog.Forms.VDialogResult
        Return vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, TORVEZA_AppShortTitle, mButtons)
    End Function

    Private Function AppMsgBox(sMsg As String, mButtons As vTaskDialog.Forms.vmMessageBoxButtons, sTitle As String) As vTaskDialog.Forms.VDialogResult
        Return vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
    End Function

    Private Function AppMsgBox(sMsg As String, sTitle As String, mButtons As vTaskDialog.Forms.vmMessageBoxButtons) As vTaskDialog.Forms.VDialogResult
        Return vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
    End Function

    ''' <summary>
    ''' Any exception from _RefreshIntellisenseOfSketch is swallowed, so callers never see a failed
    ''' refresh; sk is passed through unchanged, Nothing by default.
    ''' </summary>
    Private Sub RefreshIntellisenseOfSketch(oProject As EnvDTE.Project, Optional sk As SketchBuilder = Nothing)
        Try
            _RefreshIntellisenseOfSketch(oProject, sk)
        Catch ex As Exception
            Return
        End Try
    End Sub
End Class
