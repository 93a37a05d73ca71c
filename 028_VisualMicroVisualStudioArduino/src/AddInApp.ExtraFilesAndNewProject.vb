' Manages the extra linked files that sketch projects show in Solution Explorer, and creates new
' sketch projects. ShowAllFilesToggle chooses a project and either hides the links or rebuilds
' them through ShowAllExtraFiles. ShowAllExtraFiles links the board core, then runs an
' intellisense-only build to find the imported libraries and links their source folders under a
' library project item, with Solution Explorer redraw suppressed until it finishes. File lists
' come from either a folder on disk or a recursive walk of the project items, skipping generated
' and read-only folders, core files and library examples. CreateSketchProject makes the folder,
' runs the template wizard when no project file exists, adds the sketch file to the last project
' in the solution and opens it.
Imports Microsoft.VisualStudio.Shell
Imports EnvDTE
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Processing
Imports Visual.Micro.vTaskDialog.Forms
Imports Visual.Micro.Visual.Studio.Arduino.Debugger
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.MicroProjectAPI
Imports Visual.Micro.torveZaProjectConvertToLinux
Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Library names found under _micro-api\libraries in the project's files, keyed by library
    ''' name; Nothing only if the lookup throws.
    ''' </summary>
    Function GetLocalSketchLibraryPaths(oProject As EnvDTE.Project) As SortedList(Of String, String)
        Try
            Return GetLibraryNamesFromProjectItems(oProject, "_micro-api")
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Targets the active project, falling back to the startup project, and does nothing when
    ''' neither exists.
    ''' </summary>
    Sub ShowAllFilesToggle()
        Dim p As EnvDTE.Project
        p = DirectCast(ActiveProject, EnvDTE.Project)
        If p Is Nothing Then p = DirectCast(StartupOrActiveProject, EnvDTE.Project)
        If Not p Is Nothing Then
            ' Lets pending UI messages run before the current link state and the selected item are
            ' read.
            Application.DoEvents()
            Dim showAll As Boolean = Me.IsShowingLinkedFiles(p)
            Dim item = GetSelectedSolutionExplorerItem()
            ' For non-sketch projects that already show links, confirming with OK turns the hide
            ' into a fresh show, so the links are rebuilt; Cancel leaves everything as it is.
            If Not IsSketchProject(p) Then
                If showAll Then
                    Dim sMessage As String = "Would you like to refresh the sketch-api file links within this project?" & vbCrLf & vbCrLf & "Tip: To remove the linked items from this project remove the sketch-api folder using the solution explorer."
                    If VDialog.Show(sMessage, "Update sketch api file links", MessageBoxButtons.OKCancel) <> DialogResult.OK Then Return
                    showAll = False
                End If
            End If
            If showAll Then
                HideAllExtraFiles(p)
            Else
                Try
                    ' Intellisense refresh events are muted while many links are added, and the
                    ' flag is cleared after the Try even when ShowAllExtraFiles throws.
                    SkipIntellisenseRefreshEvents = True
                    ShowAllExtraFiles(p)
                Catch ex As Exception
                    SetStatusbarMessage("Unable to add linked files: " & ex.Message, False, False, 0, 0, 0)
                End Try
                SkipIntellisenseRefreshEvents = False
            End If
            ' Adding or removing links can move the selection, so the item selected before the
            ' toggle is selected again; failures are ignored.
            Try
                If Not item Is Nothing Then
                    item.[Select](EnvDTE.vsUISelectionType.vsUISelectionTypeSelect)
                End If
            Catch e As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Tries the hierarchy item as a ProjectItem first and returns its containing project; if that
    ''' cast fails, it tries the item as a Project itself.
    ''' </summary>
    Private Function GetProjectofSolutionExplorerItem(ByVal o As EnvDTE.UIHierarchyItem) As Project
        If o Is Nothing Then Return Nothing
        Try
            Return DirectCast(o.Object, EnvDTE.ProjectItem).ContainingProject
        Catch ex As Exception
        End Try
        Try
            Return DirectCast(o.Object, EnvDTE.Project)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up a Solution Explorer node by its hierarchy path; returns Nothing if the window or
    ''' the item cannot be resolved.
    ''' </summary>
    Friend Function GetSolutionExplorerItemOfPath(sPath As String) As UIHierarchyItem
        Try
            Dim w As EnvDTE80.Window2 = DirectCast(AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer), EnvDTE80.Window2)
            Dim uiH As EnvDTE.UIHierarchy = DirectCast(w.Object, EnvDTE.UIHierarchy)
            Return DirectCast(uiH.GetItem(sPath), UIHierarchyItem)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    'gets the FIRST project item in the solution explorer refering to our project item.
    Friend Function GetSolutionExplorerItemOfProjectItem(pi As EnvDTE.ProjectItem) As UIHierarchyItem
        Try
            Dim w As EnvDTE80.Window2 = DirectCast(AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer), EnvDTE80.Window2)
            Dim uiH As EnvDTE.UIHierarchy = DirectCast(w.Object, EnvDTE.UIHierarchy)
            Return DirectCast(uiH.GetItem(pi.FileNames(0)), UIHierarchyItem)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first entry in SelectedItems that reports IsSelected. Nothing is caught here, so
    ''' a failure to reach the Solution Explorer window reaches the caller.
    ''' </summary>
    Friend Function GetSelectedSolutionExplorerItem() As UIHierarchyItem
        Dim w As EnvDTE80.Window2 = DirectCast(AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer), EnvDTE80.Window2)
        Dim uiH As EnvDTE.UIHierarchy = DirectCast(w.Object, EnvDTE.UIHierarchy)
        For Each item As UIHierarchyItem In uiH.SelectedItems
            If item.IsSelected Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Folder-only projects are listed from disk, all others by walking the Visual Studio project
    ''' item tree; both add full paths as key and value.
    ''' </summary>
    Private Sub GetFileNamesOfProject(theList As SortedList(Of String, String), vitem As Object)
        Dim vmproject As TorveZaProject = TorveZaProject.VMProject(vitem, AppObject)
        Dim project As Project = DirectCast(vmproject.VSProject, Project)
        If vmproject.IsFolderOnly Then
            Me._GetFileNamesOfProjectFolder(theList, vmproject.DirectoryName)
        Else
            Me._GetFileNamesOfProjectItem(theList, project)
        End If
    End Sub
    ''' <summary>
    ''' Backslashes are trimmed from both ends of the path before the directory is scanned
    ''' recursively.
    ''' </summary>
    Private Sub _GetFileNamesOfProjectFolder(theList As SortedList(Of String, String), path As String)
        If String.IsNullOrEmpty(path) Then Return
        path = path.Trim("\"c)
        If Directory.Exists(path) Then
            Dim ls As Array = System.IO.Directory.GetFiles(path, "*.*", IO.SearchOption.AllDirectories)
            For Each f As Object In ls
                Try
                    Dim FileInf As System.IO.FileInfo = New System.IO.FileInfo(CStr(f))
                    If FileInf.DirectoryName <> path And FileInf.DirectoryName.IndexOf(path & "\src") <> 0 Then Continue For
                    If FileInf.Name.ToLower = "visual micro" Or FileInf.Name = "__vm" Or FileInf.Name = "_core" Or FileInf.Name.ToLower = "_libraries" Or FileInf.Name.ToLower = "_micro-api-readonly" Or FileInf.Name.ToLower = "examples" Then Continue For
                    If FileInf.Name.StartsWith(".") Then Continue For
                    Dim path2 As String = FileInf.FullName
                    Dim FileInf2 As System.IO.FileInfo = New System.IO.FileInfo(path2)
                    ' Core files and anything inside a library's examples folder are left out of
                    ' the list.
                    If path2.IndexOf("\_micro-api\core\") > -1 Then Continue For
                    If path2.ToLower.IndexOf("\_micro-api\libraries\") > -1 And path2.ToLower.IndexOf("\examples\") > -1 Then Continue For
                    ' Only extensions in the builder's list of valid source extensions, compared
                    ' in lower case, are added. A duplicate path throws in Add, and the per-file
                    ' Try skips that file.
                    If Not FileInf2.Name.StartsWith(".") AndAlso TorneZaAPI.SketchBuilder.ValidSourceCodeFileExtensions.Contains(FileInf2.Extension.ToLower) Then
                        theList.Add(path2, path2)
                    End If
                Catch
                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the first ';'-separated entry of vm.runtime.compiler.shared_library_paths that
    ''' prefixes sPath, ignoring case, or "" when none matches or any step throws.
    ''' </summary>
    Private Function IsSharedProjectLibraryPath(sPath As String) As String
        Try
            Dim lst As List(Of String) = Nothing
            If BuilderWrapper.getBoardPreferences.[get]("vm.runtime.compiler.shared_library_paths") <> "" Then
                lst = BuilderWrapper.getBoardPreferences.[get]("vm.runtime.compiler.shared_library_paths").Split(";"c).ToList
            End If
            If lst IsNot Nothing Then
                For Each l As String In lst
                    If l <> "" AndAlso sPath.IndexOf(l, StringComparison.InvariantCultureIgnoreCase) = 0 Then Return l
                Next
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Late-bound recursive walk of ProjectItems. Each item is filtered, added if it is a source
    ''' file, and then walked for its own children.
    ''' </summary>
    Private Sub _GetFileNamesOfProjectItem(ByVal theList As SortedList(Of String, String), ByVal item As Object)
        If item.ProjectItems IsNot Nothing Then
            Dim enumerator As Object = item.ProjectItems.GetEnumerator
            Do While enumerator.MoveNext
                Try
                    Dim pi As ProjectItem = DirectCast(enumerator.Current, ProjectItem)
                    Dim path As String
                    Dim FileInf As System.IO.FileInfo
                    Try
                        Dim o = pi.Object
                        ' Skips shared items whose containing shared project is a platform
                        ' project; any error while probing the item is ignored and the item is
                        ' processed.
                        If o.IsSharedItem AndAlso o.ContainingSharedProject IsNot Nothing AndAlso PlatformProjectHelper.IsPlatformProjectType(o.ContainingSharedProject.ProjectFile) Then Continue Do
                    Catch
                    End Try
                    ' The same generated and read-only folder names are skipped as in the disk
                    ' scan, so their whole subtrees are never visited.
                    If pi.Name.ToLower = "visual micro" Or pi.Name = "__vm" Or pi.Name = "_core" Or pi.Name.ToLower = "_libraries" Or pi.Name.ToLower = "_micro-api-readonly" Or pi.Name.ToLower = "examples" Then Continue Do
                    If pi.Name.StartsWith(".") Then Continue Do
                    Try
                        ' As a side effect of listing, .ino and .pde items are turned into
                        ' ClCompile C++ code and marked as deployment content.
                        If (pi.Name.EndsWith(".ino") Or pi.Name.EndsWith(".pde")) AndAlso pi.Object IsNot Nothing Then
                            If pi.Object.ItemType <> "ClCompile" Then
                                pi.Object.ItemType = "ClCompile"
                                DirectCast(pi.Object, VCFile).FileType = eFileType.eFileTypeCppCode
                            End If
                            If pi.Object.DeploymentContent = False Then pi.Object.DeploymentContent = True
                        End If
                    Catch
                    End Try

                    ' FileNames is indexed from VSArrayIndexStart.
                    path = pi.FileNames(AddInApp.VSArrayIndexStart)
                    FileInf = New System.IO.FileInfo(path)
                    If path.IndexOf("\_micro-api\core\") > -1 Then Continue Do
                    If path.ToLower.IndexOf("\_micro-api\libraries\") > -1 And path.ToLower.IndexOf("\examples\") > -1 Then Continue Do
                    ' Items under a shared library path are neither added nor walked into, so
                    ' their children are excluded too.
                    If Not FileInf.Name.StartsWith(".") AndAlso String.IsNullOrEmpty(IsSharedProjectLibraryPath(path)) Then
                        ' Add runs before the recursion, so a duplicate path throws into the outer
                        ' Catch and that item's children are also skipped.
                        If TorneZaAPI.SketchBuilder.ValidSourceCodeFileExtensions.Contains(FileInf.Extension.ToLower) Then theList.Add(path, path)
                        Me._GetFileNamesOfProjectItem(theList, pi)
                    End If
                Catch
                End Try
            Loop
        End If
        Return
    End Sub

    ''' <summary>
    ''' Builds name to folder from .cpp files under _micro-api\libraries\; e.g.
    ''' ...\libraries\Servo\Servo.cpp gives Servo to ...\libraries\Servo, and
    ''' ...\libraries\Servo\src\x.cpp gives Servo to ...\Servo\src.
    ''' </summary>
    Private Function GetLibraryNamesFromProjectItems(ByVal oProject As Project, ByVal rootName As String) As SortedList(Of String, String)
        Dim theList As New SortedList(Of String, String)
        Try
            Dim fileList As SortedList(Of String, String) = New SortedList(Of String, String)
            GetFileNamesOfProject(fileList, oProject)

            ' Values come out in sorted path order, and ContainsKey keeps the first folder seen
            ' for each library name.
            For Each fname As String In fileList.Values
                If fname.IndexOf("_micro-api\libraries\", StringComparison.OrdinalIgnoreCase) > -1 AndAlso Path.HasExtension(fname) Then
                    Dim FI As FileInfo = New FileInfo(fname)
                    ' The extension check is case-sensitive, so a file ending in .CPP does not
                    ' count.
                    If FI.Extension = ".cpp" Then
                        If FI.Directory.Parent.Name = "libraries" Then
                            If Not theList.ContainsKey(FI.Directory.Name) Then theList.Add(FI.Directory.Name, FI.DirectoryName)
                        ElseIf FI.Directory.Name.ToLower = "src" And FI.Directory.Parent.Parent.Name.ToLower = "libraries" Then
                            If Not theList.ContainsKey(FI.Directory.Parent.Name) Then theList.Add(FI.Directory.Parent.Name, FI.Directory.FullName)
                        End If
                    End If
                End If
            Next
        Catch
        End Try
        Return theList
    End Function


    ''' <summary>
    ''' Returns quietly when the project has no selected board.
    ''' </summary>
    Friend Sub ShowAllExtraFiles(ByVal oProject As Project)
        Dim board As TorneZaAPI.Board = Nothing
        Try
            board = SelectedBoard(oProject)
            If board Is Nothing Then Return
        Catch
        End Try
        Dim [lib] As TorneZaAPI.SketchLibraryListUnSorted = Nothing
        Try

            ' Takes the VC project out of show-all-files mode before links are added; errors are
            ' ignored.
            If oProject.Object.ShowAllFiles = True Then oProject.Object.ShowAllFiles = False
        Catch
        End Try

        Dim s As EnvDTE.UIHierarchy = SolutionHierarchy()
        Dim activeItem As EnvDTE.UIHierarchyItem = Nothing
        activeItem = Me.GetSelectedSolutionExplorerItem()

        ' Redraw is suppressed on the first top-level hierarchy node and restored in Finally,
        ' including on the early return after a failed build.
        Me.SolutionSupressRedraw(s.UIHierarchyItems.Item(1), True)
        Try
        ' Existing links are removed first so every show starts from a clean set.
        HideAllExtraFiles(oProject)
        SetStatusbarMessage("Visual Micro is creating or loading a shared core", False, False, 0, 0, 0)
        Try
            AddBoardCoreToProject(oProject, board, True, "_micro-api-readonly", True, True)
        Catch ex As Exception
            SetStatusbarMessage("Unable to add core: " & ex.Message, False, False, 0, 0, 0)
        End Try
        ' The board variant is linked only when hidden external files are kept in shared projects.
        If useSharedProjectsForHiddenExternalFiles Then
            Try
                AddBoardCoreVariantToProject(oProject, board, True, "_micro-api-readonly", True, True)
            Catch ex As Exception
                SetStatusbarMessage("Unable to add variant: " & ex.Message, False, False, 0, 0, 0)
            End Try
        End If
        SetStatusbarMessage("", False, False, 0, 0, 0)
        ' Container item that receives the library links, requested with its second argument set
        ' to True.
        Dim p As EnvDTE.ProjectItem = GetLibSolutionProjectItem(oProject, True)

        Dim sPath As String, sharedlibs As String

        Try
            ' lib is always Nothing at this point, so each show runs a new intellisense-only
            ' build.
            If [lib] Is Nothing Then
                Dim builder As TorneZaAPI.SketchBuilder = getNewSketchBuilder(oProject)
                ' If the build fails, no libraries are linked.
                If Not builder.buildForIntellisenseOnly(False) Then
                    Me.SolutionSupressRedraw(s.UIHierarchyItems.Item(1), False)
                    Return
                End If
                [lib] = builder.getImportedLibraries()
                Try
                    'safely add any other libs that may not have been correctly detected in the source code..
                    Dim savedLibs As TorneZaAPI.SketchLibraryListUnSorted = builder.LoadSavedIntellisenseLibrariesFromLastBuild()
                    For Each k In savedLibs.Keys
                        ' Libraries saved from the last build are merged in unless already
                        ' present; the VM_DBG key, matched in any case, is never added.
                        If Not [lib].ContainsKey(k) And k.ToUpper <> "VM_DBG" Then
                            [lib].Add(k, savedLibs(k))
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If

            sPath = IO.Path.GetDirectoryName(oProject.FullName)
            sharedlibs = SketchEditor.getBoardPreferences.[get]("vm.runtime.compiler.shared_library_paths").ToLower

            For Each kv As KeyValuePair(Of String, TorneZaAPI.SketchLibrary) In [lib]
                Dim SketchLibrary As TorneZaAPI.SketchLibrary = kv.Value
                ' Libraries under configured shared library paths are skipped.
                If String.IsNullOrEmpty(IsSharedProjectLibraryPath(SketchLibrary.folder.FullName)) Then
                    If (SketchLibrary.folder.FullName.ToLower.StartsWith(sPath.ToLower) And SketchLibrary.folder.FullName.ToLower.IndexOf("\_micro-api\libraries\")) = 0 Then
                        Try
                            ' Links each src folder for the board's architectures; if listing or
                            ' linking throws, the whole library folder is linked instead, so some
                            ' src links may already exist.
                            For Each lsrc As DirectoryInfo In SketchLibrary.getSrcFolders(board.TargetPlatform.architectures)
                                addlibToSolution(p, lsrc.FullName, False, True, Nothing, SketchLibrary)
                            Next
                        Catch
                            Try
                                addlibToSolution(p, SketchLibrary.getFolder.FullName, False, True, Nothing, SketchLibrary)
                            Catch
                            End Try
                        End Try
                    End If
                End If
            Next
        Catch
        End Try
        ' Selects again the item that was selected before the rebuild.
        If Not activeItem Is Nothing Then
            activeItem.Select(EnvDTE.vsUISelectionType.vsUISelectionTypeSelect)
        End If
        Finally
            Me.SolutionSupressRedraw(s.UIHierarchyItems.Item(1), False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns -1 once the template is added and 0 if any step throws; a src subfolder is created
    ''' under sPath first.
    ''' </summary>
    Private Function LaunchNewProjectWiz(ByVal sName As String, ByVal sPath As String) As Integer
        Try
            Dim showTemplateWizard As Boolean = False
            Dim oSolution As EnvDTE.Solution = AppObject.Solution
            If oSolution Is Nothing Then oSolution.Create(sPath, sName)
            Try
                Dim sSubDirPath As String = String.Format("{0}\src", sPath)
                If Not System.IO.Directory.Exists(sSubDirPath) Then IO.Directory.CreateDirectory(sSubDirPath)
            Catch
            End Try
            ' The Blank sketch.vcxproj template is found relative to the folder of the running
            ' assembly and added without showing a wizard.
            Dim templateFile As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            oSolution.AddFromTemplate(IO.Path.Combine(templateFile, "Micro Extensions\VSLinuxProject\Blank\sketch.vcxproj"), sPath, sName, showTemplateWizard)

            Return -1

        Catch
        End Try
        Return 0
    End Function

    Friend Function CreateNewSketchProject(sketchName As String, sketch As FileInfo) As Boolean
        ' Blocks until CreateSketchProject finishes and returns its result.
        Return ThreadHelper.JoinableTaskFactory.Run(Of Boolean)(Function() Task.FromResult(CreateSketchProject(sketchName, sketch)))
    End Function

    ''' <summary>
    ''' Returns False when the folder cannot be created or the project wizard fails. The project
    ''' file is named after the sketch folder, e.g. ...\Blink\Blink.ino gives ...\Blink\Blink plus
    ''' ProjectFileExt; a sketch in a src folder belongs to the folder above it.
    ''' </summary>
    Private Function CreateSketchProject(sketchName As String, sketch As FileInfo) As Boolean

        Dim projectFolder As New DirectoryInfo(sketch.Directory.FullName)
        ' A sketch inside a src folder belongs to the folder above it.
        If projectFolder.Name = "src" Then projectFolder = projectFolder.Parent
        Try
            If Not projectFolder.Exists Then
                projectFolder.Create()
            End If
        Catch ex As Exception
            MsgBox("Unable to create project folder " & projectFolder.FullName)
            Return False
        End Try
        Dim projectFile As New System.IO.FileInfo(projectFolder.FullName & "\" & projectFolder.Name & ProjectFileExt)

        ' When the project file already exists, the wizard is skipped and the sketch is added to
        ' the last project in the solution.
        If Not projectFile.Exists Then
            If Not App.Solution.IsOpen Then
                Dim solutionName = projectFolder.Name & SolutionFileExt
                Dim solutionFile As New System.IO.FileInfo(projectFolder.FullName & "\" & solutionName)
                If Not solutionFile.Exists Then 'leave solution opening for next time cause the next two methods automatically open the solution.
                    Helper.VSPackage.IDEOpenSolutionAndAddToRecentList(solutionFile.FullName)
                End If
            End If
            If LaunchNewProjectWiz(sketchName, projectFile.Directory.FullName) <> -1 Then    'always true for 2012
                Return False  'kick project creation first so TAF_Shim knows we are creating a project from the sketch
            End If
        End If

        ' Assumes the project just added is the last one; DTE Projects is 1-based, so Item(Count)
        ' is the last.
        Dim lastProject = AppObject.Solution.Projects.Item(AppObject.Solution.Projects.Count)

        Try
            ' With a single project, switches from a debug configuration to the second solution
            ' configuration if its name contains release; failures are ignored.
            If AppObject.Solution.Projects.Count = 1 Then
                If AppObject.Solution.SolutionBuild.ActiveConfiguration.Name.ToLower.Contains("debug") AndAlso AppObject.Solution.SolutionBuild.SolutionConfigurations.Item(2).Name.ToLower.Contains("release") Then
                    AppObject.Solution.SolutionBuild.SolutionConfigurations.Item(2).Activate()
                End If
            End If
        Catch ex As Exception
        End Try


        Dim bldFile As EnvDTE.ProjectItem = Nothing 'target_folder
        Try
            ' Project events are disabled only while the sketch file is added, and Finally turns
            ' them back on even if AddFromFile throws.
            VmProjEventsDisabled = True
            bldFile = lastProject.ProjectItems.AddFromFile(sketch.FullName)

        Catch ex As Exception
        Finally
            VmProjEventsDisabled = False
        End Try

        ' Clears the cached last sketch project before EnsureSketchFilesInProject runs on the new
        ' project.
        _lastSketchProject = Nothing
        EnsureSketchFilesInProject(lastProject)
        Try
            ' If AddFromFile failed, bldFile is Nothing, the call throws, and the user sees the
            ' file-extension message below.
            If Not bldFile.IsOpen() Then bldFile.Open()
            bldFile.Document.Activate()
        Catch ex As Exception
            MsgBox("Unable to open and activate Arduino .ino file extensions." & Environment.NewLine & "Please ensure that .ino file extenions are registered as C++ in 'tools>options>text editor>file extensions'." & Environment.NewLine & ex.Message, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
        End Try

        Try
            lastProject.Save()
        Catch ex As Exception
        End Try

        ' Returns True even if opening or saving failed; only folder creation and wizard failures
        ' return False.
        Return True
    End Function


    ''' <summary>
    ''' Acts only with at most one project and a debug active configuration, then activates each
    ''' configuration whose name contains release, so the last such one stays active.
    ''' </summary>
    Private Sub SwitchToReleaseConfiguration()
        Try
            If AppObject.Solution.Projects.Count <= 1 AndAlso TorveZaProject.GetActiveSolutionConfigurationName(AppObject).ToLower.Contains("debug") Then
                For Each solutionConfig As SolutionConfiguration In AppObject.Solution.SolutionBuild.SolutionConfigurations
                    If solutionConfig.Name.ToLower.Contains("release") Then
                        solutionConfig.Activate()
                    End If
                Next

            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ShowCppRecommendedWarning(projFolder As String, projName As String, buildFolder As String)

    End Sub

End Class
