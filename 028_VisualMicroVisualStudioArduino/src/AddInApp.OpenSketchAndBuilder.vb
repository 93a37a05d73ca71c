' Opens sketch projects in Visual Studio and prepares sketch builders for them. OpenOrCreateSketch
' takes a sketch or solution path, finds or creates the matching solution, adds the project file
' and its main sketch file, and hands off to CreateNewSketchProject when no project file exists.
' getNewSketchBuilder and getNewGlobalSketchBuilder configure the shared SketchEditor (board,
' configuration, build folders, source list) before loading a sketch.
' ApplyProjectRuntimeBoardPropertiesForBuilder copies project settings and shared-project
' references into the board's property set. FindProjectItem and FindProjectItemOfItem search a
' project tree by path, and the AppMsgBox overloads show dialogs parented to the IDE window.
Option Explicit On
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Pkcs
Imports Visual.Micro.Utils
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports EnvDTE100
Imports EnvDTE80
Imports Microsoft.VisualBasic.Constants
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Visual.Micro.Visual.Studio.Arduino.My.Resources
Imports System.Xml.Serialization
Imports Visual.Micro.Processing.Sketch
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualStudio.Threading
Imports Newtonsoft.Json
Imports System.Diagnostics.CodeAnalysis

Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase : Implements debug.IdeMessageConsumer : Implements System.Windows.Forms.IWin32Window

#Region "private members"
    ' private vars

    Friend Const VMICRO_AppShortTitle As String = "Sketchworks"

#End Region

#Region "misc functions"

    ''' <summary>
    ''' Accepts either a solution file or a sketch file. Every failure is either reported by a
    ''' message box or builder message, or swallowed by the outer Catch, so the caller never sees an
    ''' exception.
    ''' </summary>
    Friend Sub OpenOrCreateSketch(ByVal fn As String)
        Try
            Dim skFile As New FileInfo(fn)
            If Not skFile.Exists Then
                MsgBox("OpenOrCreateSketch(): Not found " & skFile.FullName, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle) : Exit Sub
            End If

            ' A solution path needs no project lookup, so it is opened directly and nothing else
            ' in this method runs.
            If fn.EndsWith(SolutionFileExt) Then
                'build based on solution file
                Helper.VSPackage.IDEOpenSolutionAndAddToRecentList(fn)

                Exit Sub
            End If

            ' Stays empty unless this call opens or creates a solution; the configuration switch
            ' at the end depends on that.
            Dim newSolutionFileName = ""
            ' resolve the project (not sure if this handles .ino files in the src folder)
            Dim oProjectFolder As DirectoryInfo = New DirectoryInfo(skFile.Directory.FullName)
            ' Lets the sketch live in a src subfolder. For example, C:\p\Blink\src\Blink.ino
            ' resolves to the project folder C:\p\Blink, but C:\p\Blink\src\Other.ino is rejected
            ' because the folder and file names differ (compared case-insensitively).
            If oProjectFolder.Name = "src" Then
                oProjectFolder = oProjectFolder.Parent
                If oProjectFolder.Name.ToLower <> IO.Path.GetFileNameWithoutExtension(skFile.FullName).ToLower Then
                    MsgBox("The project_name.ino should exist in either the project folder or the project\src folder: " & skFile.FullName, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle) : Exit Sub
                End If

            End If

            ' The project file is expected to carry the project folder's name, e.g.
            ' C:\p\Blink\Blink plus ProjectFileExt.
            Dim vcxprojFile As New FileInfo(oProjectFolder.FullName & "\" & oProjectFolder.Name & ProjectFileExt)
            If vcxprojFile.Exists Then
                'add solution if missing solution
                Try
                    ' Only looks for or creates a solution when none is open; otherwise the
                    ' project is added to the solution that is already open.
                    If String.IsNullOrEmpty(AppObject.Solution.FullName) Then

                        Dim folderWithSolutionFolder = vcxprojFile.DirectoryName
                        Dim newSolutionPath As String = Nothing
                        Dim solutionExists = False
                        ' Handles the nested layout C:\p\Blink\Blink\Blink.vcxproj, where the
                        ' candidate solution is C:\p\Blink\Blink.sln. An existing solution there
                        ' counts only if its text mentions this project file's full path, compared
                        ' case-insensitively.
                        If Not vcxprojFile.Directory.Parent Is Nothing Then
                            If vcxprojFile.Directory.Parent.Name = vcxprojFile.Directory.Name Then
                                newSolutionPath = IO.Path.Combine(vcxprojFile.Directory.Parent.FullName, $"{vcxprojFile.Directory.Name}{SolutionFileExt}")
                                If IO.File.Exists(newSolutionPath) Then ' a .sln exists for some other project
                                    If IO.File.ReadAllText(newSolutionPath).ToLower.Contains(vcxprojFile.FullName.ToLower) Then
                                        solutionExists = True
                                    End If
                                End If
                                folderWithSolutionFolder = vcxprojFile.Directory.FullName
                            End If
                        End If
                        ' When the parent candidate was not accepted, a solution beside the
                        ' project file is tried next, using the same text check. When neither
                        ' applies and no path has been chosen yet, the path beside the project
                        ' file is used for a new solution.
                        If Not solutionExists And IO.File.Exists(IO.Path.Combine(vcxprojFile.DirectoryName, $"{vcxprojFile.Directory.Name}{SolutionFileExt}")) Then
                            newSolutionPath = IO.Path.Combine(vcxprojFile.DirectoryName, $"{vcxprojFile.Directory.Name}{SolutionFileExt}")
                            If IO.File.Exists(newSolutionPath) Then ' a .sln exists for some other project
                                If IO.File.ReadAllText(newSolutionPath).ToLower.Contains(vcxprojFile.FullName.ToLower) Then
                                    solutionExists = True
                                End If
                            End If
                        ElseIf String.IsNullOrEmpty(newSolutionPath) Then
                            newSolutionPath = IO.Path.Combine(vcxprojFile.DirectoryName, $"{vcxprojFile.Directory.Name}{SolutionFileExt}")
                        End If

                        Dim newSolutionFile = New FileInfo(newSolutionPath)
                        newSolutionFileName = newSolutionPath
                        If solutionExists Then
                            Helper.VSPackage.IDEOpenSolutionAndAddToRecentList(newSolutionFile.FullName)
                        Else
                            ' A newly created solution is unsaved. It is saved to the chosen path,
                            ' then closed and reopened through the helper so it is added to the
                            ' recent list.
                            AppObject.Solution.Create(newSolutionFile.DirectoryName, newSolutionFile.Name)  'create=unsaved solution
                            If AppObject.Solution.IsOpen Then

                                AppObject.Solution.SaveAs(newSolutionFile.FullName) '1-save if not exists
                                AppObject.Solution.Close(False)
                                Helper.VSPackage.IDEOpenSolutionAndAddToRecentList(newSolutionFile.FullName)
                            End If
                        End If
                    End If
                Catch
                End Try
                Try
                    Dim vcxprojNewItem As EnvDTE.Project = Nothing
                    Try
                        ' Looks the project up by its full path; a lookup that throws is treated
                        ' the same as not found.
                        vcxprojNewItem = AppObject.Solution.Projects.Item(vcxprojFile.FullName)
                    Catch ex As Exception

                    End Try
                    If Not vcxprojNewItem Is Nothing Then
                        ' The method returns here, so neither the sketch-file check nor the
                        ' configuration switch runs for a project that is already loaded.
                        MsgBox("A project containing this sketch included in the solution")
                        Exit Sub
                    Else
                        Try
                            vcxprojNewItem = AppObject.Solution.AddFromFile(vcxprojFile.FullName, False)


                            ' if the main .ino file is not in the project then add it
                            Dim oProjItem As EnvDTE.ProjectItem = Nothing
                            ' The main sketch file may already be an item of the project, in which
                            ' case it is not added a second time.
                            Try
                                oProjItem = vcxprojNewItem.ProjectItems.Item(skFile.Name)
                            Catch
                            End Try
                            If oProjItem Is Nothing Then
                                oProjItem = vcxprojNewItem.ProjectItems.AddFromFile(skFile.FullName) ' invalidArgument erro ret on line below when sketch is already there
                                Try : oProjItem.Open(EnvDTE.Constants.vsViewKindCode) : Catch : End Try
                            End If

                            ' Further sketch files are added only when both settings are on.
                            If AppSettings.AlwaysIncludeProjectFolderSources And AppSettings.AlwaysValidateSketchStructureWhenOpeningArduinoProject Then EnsureSketchFilesInProject(vcxprojNewItem, False)


                        Catch ex As Exception : builderMessage("The Sketchworks project failed to open.") : builderMessage("Ensure the project is not already in use and that the Linux C++ Workload is installed via Tools>Get Tools. Tip: The Linux workload provides CMake for intellisense.") : builderMessage("For older Sketchworks projects, ensure that the C++ Desktop Workload is installed. After opening the project, click the convert button. That will convert the older project to use the Linux intellisense engine (which understands C++ Gcc).") : builderMessage("If that does not help then try to open the project using the standard Visual Studio menus.") : builderMessage("We can also assist you in our forum at https://www.sketchworks.example/forums.")
                        End Try

                    End If
                Catch ex As Exception
                    MsgBox("OpenOrCreateSketch: " & ex.Message, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
                End Try
                ' Switches to the release configuration only when this call opened or created a
                ' solution.
                If newSolutionFileName <> "" Then
                    SwitchToReleaseConfiguration()

                End If

            Else
                ' No project file was found, so a project is created and named after the project
                ' folder.
                CreateNewSketchProject(oProjectFolder.Name, skFile)
            End If
        Catch ex As Exception
        End Try

    End Sub


    Private Sub ProjectOpened(ByVal SketchToOpen As String)

    End Sub


    ''' <summary>
    ''' Strips generated folders from the project tree: the read-only API folder inside src, src
    ''' itself once it is empty, and the top-level _core and _libraries items. Each removal has its
    ''' own Try, so one that fails or is missing does not stop the others.
    ''' </summary>
    Sub HideAllExtraFiles(ByVal oProject As EnvDTE.Project)
        Dim oSolutionItem As EnvDTE.ProjectItem = Nothing
        Try
            oSolutionItem = oProject.ProjectItems.Item("src")
            If Not oSolutionItem Is Nothing Then
                If Not oSolutionItem.Kind = "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}" Then Exit Try 'VSProjectItemKindVirtualFolder

                ' A missing item name can make Item throw instead of returning Nothing; the
                ' surrounding Try then skips the rest of the src cleanup.
                If Not oSolutionItem.ProjectItems.Item("_micro-api-readonly") Is Nothing Then
                    Dim sketchItemDir = oSolutionItem.ProjectItems.Item("_micro-api-readonly")
                    ' Removing many linked items can be slow, so the status bar shows a message
                    ' during the removal and is cleared afterwards.
                    SetStatusbarMessage("Removing links to underlying intellisense sources. Please wait, large numbers of source files can take a few minutes.", False, False, 0, 0, 0)
                    Task.Yield()
                    sketchItemDir.Remove()
                    SetStatusbarMessage("", False, False, 0, 0, 0)
                End If

                ' src is removed only when the API folder was its only content.
                If oSolutionItem.ProjectItems.Count = 0 Then
                    oSolutionItem.Remove()
                End If
            End If
        Catch ex As Exception
        End Try


        Try
            oSolutionItem = oProject.ProjectItems.Item("_core")
            If Not oSolutionItem Is Nothing Then oSolutionItem.Remove()
        Catch ex As Exception
        End Try


        Try
            oSolutionItem = oProject.ProjectItems.Item("_libraries")
            If Not oSolutionItem Is Nothing Then oSolutionItem.Remove()
        Catch ex As Exception
        End Try


    End Sub


#End Region

#Region "get issketch"

    ''' <summary>
    ''' Builds a sketch without a project context. It uses the default board, if one is set, and the
    ''' solution platform as the configuration name. An empty path returns Nothing without touching
    ''' the editor.
    ''' </summary>
    Private Function getNewGlobalSketchBuilder(ByVal skFullName As String) As SketchBuilder
        If skFullName = "" Then Return Nothing
        If Not DefaultBoard Is Nothing Then SketchEditor.SelectBoardByName(DefaultBoard.BoardName) ' warn when failed
        SketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
        SketchEditor.ConfigurationName = GetSolutionPlatform()
        Return SketchEditor.LoadSketch(skFullName)
    End Function

    ''' <summary>
    ''' Loads the project's master sketch into the shared SketchEditor and returns the resulting
    ''' builder. Returns Nothing when the project has no master sketch.
    ''' </summary>
    Public Function getNewSketchBuilder(ByVal oProject As Object) As SketchBuilder 'Project

            Dim mainSketchFn = GetTorveZaProjectNotCached(oProject).GetMasterSketchFileFullName ' LookupMasterSketch(oProject) hangs without a project mutex
            If mainSketchFn = "" Then Return Nothing

            ' Creates the builder wrapper on first use only.
            If BuilderWrapper Is Nothing Then BuilderWrapperCreate(oProject, False)

            Dim lBoard = SelectedBoard(oProject)
            If Not lBoard Is Nothing Then SketchEditor.SelectBoardByName(lBoard.BoardName)

            ' When CompileFilesInProject is off, the list stays empty, which clears any source
            ' list left by an earlier project.
            Dim codeList As SortedList(Of String, String) = New SortedList(Of String, String)
            If AppSettings.CompileFilesInProject Then GetFileNamesOfProject(codeList, oProject)

            Me.SketchEditor.SetProjectSourceFileList(codeList.Values.ToList)

            SketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
            SketchEditor.ConfigurationName = GetSolutionPlatform()

            ' These are shared (SketchBase), not set on the instance, so they apply to every
            ' builder.
            SketchBase.BuildPath = (AppSettings.CompilerBuildTempFolderName)
            SketchBase.BuildPathCores = (AppSettings.CompilerBuildCoresTempFolderName)
            ' Board properties are applied before LoadSketch so the sketch loads with this
            ' project's shared paths, and again after it so the build.* and path values come from
            ' this project's sketch rather than the one the editor held before.
            ApplyProjectRuntimeBoardPropertiesForBuilder(oProject, Me.SketchEditor, lBoard)
            Dim skb As SketchBuilder = SketchEditor.LoadSketch(mainSketchFn)
            ApplyProjectRuntimeBoardPropertiesForBuilder(oProject, Me.SketchEditor, lBoard)
            ' Any value other than "0", including an empty or missing property, turns prototype
            ' generation on.
            If GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject) <> "0" Then
                skb.AutoGeneratePrototypes = True
            Else
                skb.AutoGeneratePrototypes = False
            End If
            Return skb

    End Function


    ''' <summary>
    ''' Writes project-level settings into the board's property set as strings. Does nothing when no
    ''' board is selected.
    ''' </summary>
    Private Sub ApplyProjectRuntimeBoardPropertiesForBuilder(ByVal oProject As Object, ByVal lSketchEditor As SketchEditor, ByVal boardPreferences As Board)
        If boardPreferences Is Nothing Then Exit Sub
        With boardPreferences
            'vm.runtime.compile.skip_library_file_if_exists_in_project
            'vm.runtime.compiler.auto_discover_includes
            'vm.runtime.compiler.shared_project_paths

            ' used to optimize board resolution
            .put("vm.build.search_full_cache_file_names", GetProjectStringProperty("VM_FILENAMES_FULL_SEARCH_CACHE", oProject))
            ' These cached name lists are read back below to filter the shared-project references,
            ' so they must be written before that loop.
            .put("vm.build.search_full_cache_shared_proj_names", GetProjectStringProperty("VM_SHAREDPROJ_NAMES_FULL_SEARCH_CACHE", oProject))
            .put("vm.build.include_path_of_shared_proj_names", GetProjectStringProperty("VM_SHAREDPROJ_NAMES_TO_INCLUDE", oProject))


            ' newly added runtime interpreted properties
            Try
                ' Sketch-derived paths are written only when a sketch is loaded. For example, with
                ' primaryFile C:\p\Blink\Blink.ino, project_path and sketch_path become C:\p\Blink
                ' and ProjectDir becomes C:\p\Blink\.
                If Not lSketchEditor.Sketch Is Nothing Then
                    .put("build.project_name", lSketchEditor.Sketch.primaryFile.Name)
                    .put("build.project_path", lSketchEditor.Sketch.primaryFile.DirectoryName)
                    .put("sketch_path", lSketchEditor.Sketch.primaryFile.DirectoryName)
                    .put("ProjectDir", lSketchEditor.Sketch.primaryFile.DirectoryName & "\")
                    .put("build.path", lSketchEditor.Sketch.BuildPath)
                End If
            Catch : End Try

            Try

                ' Boolean options are stored as "true" or "false". Only
                ' always_include_sketchfolder uses an empty string for off.
                .put("vm.runtime.compile.skip_library_file_if_exists_in_project", IIf(GetSketchAllowLibrarySourceOverride(oProject), "true", "false"))
                .put("vm.runtime.compiler.auto_discover_includes", IIf(GetProjectAutoDiscoverIncludes(oProject), "true", "false"))
                .put("vm.runtime.compiler.auto_discover_includes_scons", "false") ' not used with remove scons compiler
                .put("vm.runtime.compiler.auto_discover_includes_shallow", IIf(GetProjectAutoDiscoverIncludesShallow(oProject), "true", "false"))
                .put("vm.runtime.compiler.auto_discover_includes_cache", IIf(GetProjectAutoDiscoverIncludesCache(oProject), "true", "false"))
                .put("compiler.always_include_sketchfolder", IIf(AppSettings.CompilerIncludeProjectFolder, "true", ""))
            Catch : End Try

            ' Because the whole reference scan is in one Try, a failure anywhere in it leaves the
            ' shared and library path properties as they were before this call.
            Try
                ' vm build board lists
                Dim refCount = CInt(oProject.Object.References.Count)
                ' For example, ";MyShared;Other;" is trimmed and lower-cased into the list
                ' ["myshared", "other"].
                Dim projectNamesInc = New List(Of String)(.get("vm.build.search_full_cache_shared_proj_names").Trim(";").ToLower.Split(";"))
                Dim projectFoldersInc = New List(Of String)(.get("vm.build.include_path_of_shared_proj_names").Trim(";").ToLower.Split(";"))

                Dim projectNameFiltered = New List(Of String)
                Dim projectFolderFiltered = New List(Of String)
                Dim projectPathDirectAndShared = New List(Of String)
                Dim projectLibraryPath = New List(Of String)
                If refCount > 0 Then
                    ' Project reference collections are indexed from 1, so the loop runs from 1 to
                    ' Count.
                    For ii = 1 To refCount
                        Dim refO = oProject.Object.References
                        Dim ref = refO.Item(ii)

                        ' Only shared-item project references (.vcxitems) are considered.
                        If ref.Path.ToString.ToLower.EndsWith(".vcxitems") Then
                            Dim projectFullPath = IO.Path.GetDirectoryName(ref.Path)
                            Dim projectName = IO.Path.GetFileNameWithoutExtension(ref.Path)
                            ' A reference whose folder holds library.properties, or whose path
                            ' contains \libraries\, is treated as a library path rather than a
                            ' shared project.
                            If IO.File.Exists(IO.Path.Combine(projectFullPath, "library.properties")) Or projectFullPath.ToLower.IndexOf("\libraries\") > -1 Then ' not a shared project //?
                                projectLibraryPath.Add(projectFullPath)

                            ElseIf Not Visual.Micro.MicroProjectAPI.PlatformProjectHelper.IsPlatformProjectType(ref.Path.ToString.ToLower) Then
                                projectPathDirectAndShared.Add(projectFullPath) ' order not important yet
                                ' For example, a reference to C:\p\MyShared\MyShared.vcxitems with
                                ' "myshared" in the folder list adds C:\p\MyShared to the
                                ' folder-filtered list. If "myshared" is in the name list,
                                ' "myshared" is added to the name-filtered list.
                                If projectFoldersInc.Contains(projectName.ToLower) Then projectFolderFiltered.Add(projectFullPath)
                                If projectNamesInc.Contains(projectName.ToLower) Then projectNameFiltered.Add(projectName.ToLower)
                            End If
                        End If
                    Next
                End If

                If projectLibraryPath.Count > 0 Then
                    Dim vm_shared_library_paths = String.Join(";", projectLibraryPath.ToArray).Trim(";")
                    .put("vm.runtime.compiler.shared_library_paths", vm_shared_library_paths)
                Else
                    ' Empty strings are written when nothing matches, so values set for a
                    ' previously built project do not carry over.
                    .put("vm.runtime.compiler.shared_library_paths", "")
                End If

                If projectPathDirectAndShared.Count > 0 Then
                    Dim vm_shared_project_paths = String.Join(";", projectPathDirectAndShared.ToArray).Trim(";")
                    .put("vm.runtime.compiler.shared_project_paths", vm_shared_project_paths)
                    .put("vm.build.search_full_cache_shared_proj_paths", String.Join(";", projectNameFiltered))
                    .put("vm.build.include_path_of_shared_proj_paths", String.Join(";", projectFolderFiltered))
                Else
                    .put("vm.runtime.compiler.shared_project_paths", "")
                    .put("vm.build.search_full_cache_shared_proj_paths", "")
                    .put("vm.build.include_path_of_shared_proj_paths", "")
                End If
            Catch : End Try

        End With


    End Sub
#End Region

#Region "project->board"
    ''' <summary>
    ''' Gives the editor the project's source list (an empty list when CompileFilesInProject is off)
    ''' and clears the platform's cached libraries for the sketch. Because the two steps have
    ''' separate Try blocks, the list is still applied if collecting the files fails partway.
    ''' </summary>
    Private Sub SetEditorForFullCompile(ByVal oProject As EnvDTE.Project, ByVal editor As SketchEditor)
        Dim projectFiles As New SortedList(Of String, String)


        Try

            If AppSettings.CompileFilesInProject Then GetFileNamesOfProject(projectFiles, oProject)

        Catch
        End Try

        Try

            editor.SetProjectSourceFileList(projectFiles.Values.ToList)


            'want all compile errors not just the first - defer
            editor.getBoardPreferences.TargetPlatform.clearCachedLibsOfSketch()

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Searches one item and its descendants, depth first, for an item whose first file name equals
    ''' the given path. It checks the item itself, then a direct keyed child lookup, then each child
    ''' recursively. Returns Nothing when nothing matches.
    ''' </summary>
    Friend Shared Function FindProjectItemOfItem(ByVal oProjectItem As ProjectItem, ByVal sItemFullName As String) As ProjectItem

        Try
            Dim ss = oProjectItem.FileNames(VSArrayIndexStart)
            If (ss = sItemFullName) Then Return oProjectItem
        Catch ex As Exception
        End Try
        Try
            Dim oSubProjectItem As ProjectItem = oProjectItem.ProjectItems.Item(sItemFullName) 'flattens
            If Not oSubProjectItem Is Nothing Then Return oSubProjectItem
        Catch
        End Try

        For Each oSubProjectItem As ProjectItem In oProjectItem.ProjectItems
            Dim oFoundItem = FindProjectItemOfItem(oSubProjectItem, sItemFullName)
            If Not oFoundItem Is Nothing Then Return oFoundItem
        Next
        Return Nothing


    End Function


    ''' <summary>
    ''' Tries a keyed lookup by full path first, then by bare file name. If both fail, it walks the
    ''' top-level items and recurses into each one.
    ''' </summary>
    Friend Shared Function FindProjectItem(ByVal oProject As Project, ByVal sItemFullName As String) As ProjectItem 'ok up and down project structure
        Try

            If (oProject.ProjectItems Is Nothing) Then Return Nothing
            'flattens
            Dim oProjectItemx As ProjectItem = Nothing
            Try
                oProjectItemx = oProject.ProjectItems.Item(sItemFullName)
            Catch ex As Exception
            End Try
            ' This second lookup is outside the inner Try, so if it throws, the outer Catch passes
            ' control on to the item walk below.
            If oProjectItemx Is Nothing Then oProjectItemx = oProject.ProjectItems.Item(Path.GetFileName(sItemFullName))
            If Not oProjectItemx Is Nothing Then Return oProjectItemx
        Catch ex As Exception
        End Try

        For Each oProjectItem As ProjectItem In oProject.ProjectItems

            If oProjectItem.Name = "Dependencies" Or oProjectItem.Name = "External Dependencies" Then Continue For 'hierachical gets wicked deep into external solutions

            Try

                Dim ss As String = oProjectItem.FileNames(VSArrayIndexStart)
                If (ss = sItemFullName) Then Return oProjectItem

                'case
                If (oProjectItem.FileNames(VSArrayIndexStart) = Path.GetFileName(sItemFullName)) Then

                    Return oProjectItem

                End If
            Catch ex As Exception
            End Try

            Try
                ' The recursive search does not skip dependency folders below the top level.
                Dim oSubProjectItem As ProjectItem = FindProjectItemOfItem(oProjectItem, sItemFullName)
                If Not oSubProjectItem Is Nothing Then Return oSubProjectItem
            Catch ex As Exception
            End Try

        Next
        Return Nothing

    End Function
#End Region

#Region "whole appHost utils"

    ''' <summary>
    ''' Every overload shows the dialog through VDialog parented to SketchBase.ParentWin32window.
    ''' The overloads without a title use the application's short title.
    ''' </summary>
    Private Sub AppMsgBox(ByVal sMsg As String)
        Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, VMICRO_AppShortTitle)
    End Sub

    Private Sub AppMsgBox(ByVal sMsg As String, ByVal sTitle As String)
        Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle)
    End Sub

    Private Function AppMsgBox(ByVal sMsg As String, ByVal mButtons As System.Windows.Forms.MessageBoxButtons) As System.Windows.Forms.DialogResult
        Return Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, VMICRO_AppShortTitle, mButtons)
    End Function

    ''' <summary>
    ''' Takes the same parameter types as the overload below but in a different order; both pass the
    ''' title and buttons through unchanged.
    ''' </summary>
    Private Function AppMsgBox(ByVal sMsg As String, ByVal mButtons As System.Windows.Forms.MessageBoxButtons, ByVal sTitle As String) As System.Windows.Forms.DialogResult
        Return Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
    End Function

    Private Function AppMsgBox(ByVal sMsg As String, ByVal sTitle As String, ByVal mButtons As System.Windows.Forms.MessageBoxButtons) As System.Windows.Forms.DialogResult
        Return Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
    End Function

    ''' <summary>
    ''' Uses the dialog library's own button set and returns its own result type instead of the
    ''' Windows Forms types.
    ''' </summary>
    Private Function AppMsgBox(ByVal sMsg As String, ByVal mButtons As Global.Visual.Micro.vTaskDialog.Forms.vmMessageBoxButtons) As Global.Visual.Micro.vTaskDialog.Forms.VDialogResult
        Return Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show(TorneZaAPI.SketchBase.ParentWin32window, sMsg, VMICRO_AppShortTitle, mButtons)
    End Function

#End Region

End Class
