' Keeps a Visual Studio sketch project's item list in step with the sketch folder on disk, and
' reports or toggles whether platform core and library sources are shown in Solution Explorer.
' _EnsureSketchFilesInProject first refreshes the sketch's intellisense data. It then walks the
' existing project items, dropping entries whose files are gone and setting sketch files to file
' type 0. Finally it adds qualifying source files found under the sketch folder. The IsShowing…
' functions probe the "src", "_micro-api", "_micro-api-readonly", "_core" and "core" item names,
' and ShowAllFilesToggle uses IsShowingLinkedFiles to choose between HideAllExtraFiles and
' ShowAllExtraFiles. Almost every step swallows exceptions, so a failed lookup reads as "not
' present" rather than stopping the caller.
Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ContentAPI.contributions.libraries

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer,
               System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Only read in IsShowingAllFiles, where together with Visual Studio 15 or later it makes the
    ''' answer depend on referenced platform sub projects instead of in-project folders.
    ''' </summary>
    Dim useSharedProjectsForHiddenExternalFiles As Boolean
    ''' <summary>
    ''' Used as the index into every ProjectItem.FileNames call in this file; nothing here assigns
    ''' it, so it keeps the default of 0.
    ''' </summary>
    Private Shared VSArrayIndexStart As Short

    ''' <summary>
    ''' Works in three stages: an intellisense build and refresh, a pass that prunes and retypes
    ''' existing items, and a pass that adds new files from disk. The later stages run only when
    ''' AlwaysIncludeProjectFolderSources is set.
    ''' </summary>
    Public Sub _EnsureSketchFilesInProject(oProject As EnvDTE.Project)

        If Not IsSketchProject(oProject) Then
            Exit Sub
        End If
        Try
            ' Folder-only projects are left alone; if the lookup throws, the error is ignored and
            ' processing continues as for a normal sketch.
            If Me.GetTorveZaProjectNotCached(oProject).IsFolderOnly Then
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        Dim newSketchBuilder = getNewSketchBuilder(oProject)
        Try
            'SketchEditor can sometimes take a while to load when vm is loading
            If SketchEditor IsNot Nothing AndAlso SketchEditor.getBoardPreferences IsNot Nothing Then
                'rebuild the intellisense metadata
                Try
                    'show the intellisense errors and warnings
                    If Not newSketchBuilder.buildForIntellisenseOnly(True) Then
                        ' A False build result ends the method here, so neither the intellisense
                        ' refresh nor the file sync runs.
                        Exit Sub
                    End If
                Catch ex As Exception
                    ' A thrown build error is printed and then treated like a successful build, so
                    ' the refresh below still runs.
                    CompilerOutputWindowPane.OutputString(String.Concat(ex.Message, vbCrLf))
                    'ignore build errors
                End Try
            End If
            RefreshIntellisenseOfSketch(oProject, newSketchBuilder)
            ' With this setting off, only the intellisense refresh happens and the project items
            ' are not touched.
            If Not AppSettings.AlwaysIncludeProjectFolderSources Then
                Exit Sub
            End If

            Const knownFolderKind0 As String = "{6BB5F8EE-4483-11D3-8BCF-00C04F8EC28C}"

            Dim itemCount As Int32 = oProject.ProjectItems.Count

            ' EnvDTE ProjectItems is 1-based, and item.Remove() below shifts later indices down;
            ' walking from Count to 1 keeps the indices of the items not yet visited stable.
            For itemIndex As Int32 = itemCount To 1 Step -1

                Try
                    Dim item As EnvDTE.ProjectItem = oProject.ProjectItems.Item(itemIndex)
                    Dim itemFile As FileInfo
                    ' Items of kind knownFolderKind0 are handled as single files at the project
                    ' root; every other kind goes to the Else branch and has its direct children
                    ' scanned.
                    If item.Kind.ToLower() = knownFolderKind0.ToLower() Then

                        'PhysicalFile{6BB5F8EE-4483-11D3-8BCF-00C04F8EC28C}
                        If item.FileCount > 0 Then

                            itemFile = New FileInfo(item.FileNames(VSArrayIndexStart))

                            If (itemFile.Extension.ToLower() = ".ino" Or itemFile.Extension.ToLower() = ".pde" Or itemFile.Extension.ToLower() = ".cpp" Or itemFile.Extension.ToLower() = ".c" Or itemFile.Extension.ToLower() = ".hpp" Or itemFile.Extension.ToLower() = ".h" Or
                           itemFile.Extension.ToLower() = ".hh" Or itemFile.Extension.ToLower() = ".inc" Or itemFile.Extension.ToLower() = ".s") Then
                                If AppSettings.AlwaysIncludeProjectFolderSources Then
                                    'allow non-torveza files to be added by the user.
                                    If (itemFile.Name.ToLower() <> newSketchBuilder.primaryFile.Name And itemFile.Extension = ".cpp" And itemFile.Extension.ToLower() <> ".ino" And itemFile.Extension.ToLower() <> ".pde") Then
                                        Continue For
                                    End If
                                End If

                                'look for non ino files in root
                                If itemFile.Exists = False Then
                                    ' An item whose file no longer exists on disk is dropped from
                                    ' the project.
                                    item.Remove()
                                ElseIf (itemFile.Name.ToLower() <> newSketchBuilder.primaryFile.Name And itemFile.Extension = ".cpp") Or (itemFile.Extension.ToLower() = ".ino" Or itemFile.Extension.ToLower() = ".pde") Then
                                    Try
                                        ' Reading or setting FileType can throw on some items; the
                                        ' empty Catch leaves such items as they are.
                                        If item.Properties.Item("FileType").Value <> 0 Then 'CPP
                                            item.properties.item("FileType").Value = 0
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    Else
                        ' Folders whose name starts with "." are not scanned. Other folders are
                        ' scanned only one level deep, because their children's own ProjectItems
                        ' are never visited.
                        If item.Name.StartsWith(".") Then
                            Continue For
                        End If

                        For Each child As ProjectItem In item.ProjectItems
                            If child.Kind.ToLower() <> knownFolderKind0.ToLower() Then
                                Continue For
                            End If
                            'PhysicalFile{6BB5F8EE-4483-11D3-8BCF-00C04F8EC28C}
                            If child.FileCount > 0 Then
                                Dim info As New FileInfo(child.FileNames(VSArrayIndexStart))
                                If (info.Extension.ToLower() = ".ino" Or info.Extension.ToLower() = ".pde" Or info.Extension.ToLower() = ".cpp" Or info.Extension.ToLower() = ".c" Or info.Extension.ToLower() = ".h" Or info.Extension.ToLower() = ".hh" Or info.Extension.ToLower() = ".hpp" Or
                               info.Extension.ToLower() = ".inc" Or info.Extension.ToLower() = ".s") Then
                                    If info.Exists = False Then
                                        ' Missing files inside a folder are removed the same way
                                        ' as at the root. Existing .ino/.pde children are retyped,
                                        ' but .cpp children are not.
                                        child.Remove()
                                    ElseIf (info.Extension.ToLower() = ".ino" Or info.Extension.ToLower() = ".pde") AndAlso child.properties.item("FileType").Value <> 0 Then 'CPP
                                        child.properties.item("FileType").Value = 0
                                    End If
                                End If
                            End If
                        Next
                    End If

                Catch ex As Exception
                End Try
                ' Runs after every item, including items whose processing threw and was swallowed.
                UIYield()
            Next

        Catch ex As Exception
        End Try
        Try

            'and add any new files.
            Dim sketchFolder As DirectoryInfo = newSketchBuilder.primaryFile.Directory
            ' Enumerates the whole tree below the sketch folder; the checks below decide which
            ' files qualify.
            For Each sourceFile As FileInfo In sketchFolder.GetFiles("*.*", System.IO.SearchOption.AllDirectories)

                UIYield()
                Dim AllowCompileAllSubfolders As Object = False
                Dim isInRoot As Object = False
                ' Without AllowCompileAllSubfolders, only the root and the src subtree qualify.
                ' Appending "\src" to both sides makes the root match as well: for sketch C:\s,
                ' C:\s → "c:\s\src" and C:\s\src\a → "c:\s\src\a\src" both start with "c:\s\src",
                ' but C:\s\lib → "c:\s\lib\src" does not.
                If AppSettings.AllowCompileAllSubfolders = False Then
                    If String.Concat(sourceFile.DirectoryName.ToLower(), "\src").IndexOf(String.Concat(sketchFolder.FullName.ToLower(), "\src")) = 0 Then
                        'file is within /src/(/.*)*
                        AllowCompileAllSubfolders = True
                    End If
                Else
                    ' Only the file's immediate folder name is tested, so a file in C:\s\x\_vm is
                    ' excluded but one in C:\s\_vm\y is not excluded by this test.
                    If sourceFile.Directory.Name.StartsWith(".") = False And
                       sourceFile.Directory.Name.ToLower() <> "_vm" And
                       sourceFile.Directory.Name.ToLower() <> "pch" Then
                        AllowCompileAllSubfolders = True
                    End If
                End If
                If sketchFolder.FullName = sourceFile.DirectoryName Then
                    isInRoot = True
                End If
                If isInRoot = False And AllowCompileAllSubfolders = False Then
                    Continue For
                End If
                ' Sketch files (.ino/.pde) are only taken from the sketch root, never from
                ' subfolders.
                If (sourceFile.Extension.ToLower() = ".ino" Or sourceFile.Extension.ToLower() = ".pde") AndAlso isInRoot = False Then
                    Continue For
                End If
                ' The relative part after the sketch path excludes any hidden folder segment
                ' ("\."), hidden file names, "__vm" and "_micro-api" folders anywhere in the path,
                ' and a top-level "visual micro" folder.
                If (sourceFile.DirectoryName.Substring(sketchFolder.FullName.Length).IndexOf("\.") <= -1) _
                    AndAlso sourceFile.Name.StartsWith(".") = False _
                    AndAlso sourceFile.DirectoryName.ToLower().IndexOf("\__vm") <= -1 _
                    AndAlso sourceFile.DirectoryName.Substring(sketchFolder.FullName.Length).ToLower() <> "\visual micro" _
                    AndAlso sourceFile.DirectoryName.ToLower().IndexOf("\_micro-api") <= -1 Then
                    If (sourceFile.Extension = ".ino") Or
                   (sourceFile.Extension = ".pde") Or
                   (sourceFile.Extension = ".cpp") Or
                   (sourceFile.Extension = ".s") Or
                   (sourceFile.Extension = ".c") Or
                   (sourceFile.Extension = ".inc") Or
                   (sourceFile.Extension = ".h") Or
                   (sourceFile.Extension = ".hh") Or
                   (sourceFile.Extension = ".hpp") Then
                        SetStatusbarMessage(String.Concat("Adding discovered sources to project: ", sourceFile.FullName), False, False, 0, 0, 0)
                        System.Windows.Forms.Application.DoEvents()
                        Task.Yield()
                        ' The lookup stops files already in the project from being added a second
                        ' time; each newly added file is then given file type 0.
                        If FindProjectItem(oProject, sourceFile.FullName) Is Nothing Then
                            Dim nItemAdded As ProjectItem = oProject.ProjectItems.AddFromFile(sourceFile.FullName)
                            nItemAdded.properties.item("FileType").Value = 0 'CPP
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        ' Reached only when the method gets past the early exits above; it clears the flag that
        ' ShowAllFilesToggle sets while showing extra files.
        SkipIntellisenseRefreshEvents = False
    End Sub

    ''' <summary>
    ''' Returns the first solution project whose Name equals pName, or Nothing when there is no
    ''' solution, no projects or no match.
    ''' </summary>
    Friend Function IsProjectNameOpen(pName As String) As Project
        If AppObject.Solution Is Nothing Then
            Return Nothing
        End If

        If AppObject.Solution.Projects Is Nothing Then
            Return Nothing
        End If
        For Each oProject As Project In AppObject.Solution.Projects
            If oProject.Name = pName Then
                Return oProject
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when the project has a src item containing a "_micro-api" item. A missing
    ''' item, whether it comes back as Nothing or as an exception, gives False.
    ''' </summary>
    Public Function IsShowingImportedFiles(oProject As EnvDTE.Project) As Boolean
        'http://msdn.microsoft.com/en-us/library/envdte.projectitem.projectitems.aspx
        Try
            'get collection of project items in the project
            Dim itemSource As EnvDTE.ProjectItem = oProject.ProjectItems.Item("src")
            If itemSource Is Nothing Then
                Return False
            End If
            Dim itemAPI As EnvDTE.ProjectItem = itemSource.ProjectItems.Item("_micro-api")
            If itemAPI Is Nothing Then
                Return False
            End If
            Return True

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Mirrors fromFolder into toFolder, creating the folder tree first and then copying files. It
    ''' does nothing unless both folders already exist. Paths are mapped by text replacement, e.g.
    ''' from C:\a to D:\b turns C:\a\x\y.h into D:\b\x\y.h.
    ''' </summary>
    Friend Sub FolderCopyCloneToLocalSource(fromFolder As String, toFolder As String)

        If Directory.Exists(fromFolder) AndAlso Directory.Exists(toFolder) Then
            For Each dir As String In Directory.GetDirectories(fromFolder, "*.*", System.IO.SearchOption.AllDirectories)
                ' Only the last path segment is tested, so a folder below a dot-folder is still
                ' created.
                If Path.GetFileName(dir).StartsWith(".") Then
                    Continue For
                End If
                Dim [lib] As String = dir.Replace(fromFolder, toFolder)

                If Directory.Exists([lib]) = False Then
                    Directory.CreateDirectory([lib])
                End If
            Next
            For Each dir As String In Directory.GetFiles(fromFolder, "*.*", System.IO.SearchOption.AllDirectories)
                If Path.GetFileName(dir).StartsWith(".") Then
                    Continue For
                End If

                ' Files are skipped if their own name or their immediate parent folder's name
                ' starts with ".".
                If Path.GetFileName(Path.GetDirectoryName(dir)).StartsWith(".") Then
                    Continue For
                End If

                Dim [lib] As String = dir.Replace(fromFolder, toFolder)

                ' Existing target files are kept, never overwritten.
                If File.Exists([lib]) = False Then
                    File.Copy(dir, [lib])
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Copies platform sources into the active project. The core is imported by default; libraries
    ''' are copied into the sketch's src\_micro-api\libraries folder only when incLibFolder is True.
    ''' Any exception is printed to the compiler pane and ends the import, so libraries not yet
    ''' handled are skipped.
    ''' </summary>
    Friend Sub ImportAllExtraFiles(Optional incCoreFolder As Boolean = True, Optional incLibFolder As Boolean = False)
        Try
            If DebugToolEnabled = False Then
                ' The dialog may enable the debug tool; the flag is checked again afterwards, and
                ' the import only goes ahead if it is now set.
                AddinDialogs.UnlicensedDebuggerDialog(False)
                If DebugToolEnabled = False Then
                    Exit Sub
                End If
            End If
            Dim oProject As Project = ActiveProject
            If oProject Is Nothing Then
                oProject = ActiveOrStartUpProject
            End If
            If oProject Is Nothing Then
                Exit Sub
            End If

            If incCoreFolder Then
                ImportBoardCoreIntoProject(oProject)
            End If

            If incLibFolder Then


                Dim libProjectItem = GetLibSolutionProjectItem(oProject, False)

                Dim _sketchBuilder = getNewSketchBuilder(oProject)
                ' A failed build ends the method before any library is copied.
                If Not _sketchBuilder.build(True) Then
                    Exit Sub
                End If
                ' The destination is built from SketchEditor.SketchPath, not from the path of
                ' oProject.
                Dim sApiPath As String = System.IO.Path.Combine(SketchEditor.SketchPath, "src\_micro-api\libraries")

                Dim libraries As SketchLibraryListUnSorted = _sketchBuilder.getImportedLibraries()

                Dim libs As SketchLibraryListUnSorted
                Try
                    ' Libraries saved from the last intellisense build are merged in by name,
                    ' skipping names already present and "VM_DBG" in any letter case. A failure to
                    ' load them is ignored, and only the build's libraries are then used.
                    libs = _sketchBuilder.LoadSavedIntellisenseLibrariesFromLastBuild()
                    For Each strLibName As String In libs.Keys
                        If libraries.ContainsKey(strLibName) = False And strLibName.ToUpper() <> "VM_DBG" Then
                            libraries.Add(strLibName, libs(strLibName))
                        End If
                    Next
                Catch ex As Exception
                End Try

                For Each entry As KeyValuePair(Of String, SketchLibrary) In libraries
                    Dim library As SketchLibrary = entry.Value
                    ' Each library's value is cast to ContributedLibrary; an entry of another type
                    ' throws and ends the import through the outer Catch.
                    Dim destFolder As String = System.IO.Path.Combine(sApiPath, CType(entry.Value, ContributedLibrary).folder.Name)
                    If Directory.Exists(destFolder) = False Then
                        Directory.CreateDirectory(destFolder)
                    End If
                    For Each dir As String In Directory.GetDirectories(CType(entry.Value, ContributedLibrary).folder.FullName, "*", System.IO.SearchOption.AllDirectories)
                        Directory.CreateDirectory(dir.Replace(CType(entry.Value, ContributedLibrary).folder.FullName, destFolder))
                    Next
                    For Each fileName As String In Directory.GetFiles(CType(entry.Value, ContributedLibrary).folder.FullName, "*.*", System.IO.SearchOption.AllDirectories)
                        Dim [lib] As String = fileName.Replace(CType(entry.Value, ContributedLibrary).folder.FullName, destFolder)
                        ' Unlike FolderCopyCloneToLocalSource, this copy overwrites existing files
                        ' and does not skip dot-files or dot-folders.
                        File.Copy(fileName, [lib], True)
                    Next

                    ' The solution item is linked to the library's original folder, not to the
                    ' copy just made under sApiPath.
                    addlibToSolution(libProjectItem, CType(library, ContributedLibrary).folder.FullName, False, False, "_micro-api", Nothing)
                Next

            End If

        Catch ex As Exception
            CompilerOutputWindowPane.OutputString(String.Concat(ex.Message, vbCrLf))
        End Try
    End Sub
    'check that core is listed within the project
    Public Function IsShowingImportedCore(oProject As EnvDTE.Project) As Boolean
        'http://msdn.microsoft.com/en-us/library/envdte.projectitem.projectitems.aspx
        Try
            'get collection of project items in the project
            Dim itemAPI As EnvDTE.ProjectItem = Nothing
            ' A "_micro-api" item at the project root is tried first; if that lookup fails, the
            ' one under src is used.
            Try
                itemAPI = oProject.ProjectItems.Item("_micro-api")
            Catch ex As Exception
            End Try
            If itemAPI Is Nothing Then
                itemAPI = oProject.ProjectItems.Item("src")
                If itemAPI Is Nothing Then
                    Return False
                End If
                itemAPI = itemAPI.ProjectItems.Item("_micro-api")
            End If
            ' True only when the chosen "_micro-api" item contains a "core" item; any failed
            ' lookup gives False.
            Dim itemCores As EnvDTE.ProjectItem = itemAPI.ProjectItems.Item("core")
            If itemCores IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    'check that library is listed as an external source within the project.
    Public Function IsShowingImportedLibraries(oProject As EnvDTE.Project) As Boolean
        'http://msdn.microsoft.com/en-us/library/envdte.projectitem.projectitems.aspx
        Try
            'get collection of project items in the project
            Dim itemAPI As EnvDTE.ProjectItem = Nothing
            ' Resolves "_micro-api" the same way as IsShowingImportedCore, then requires a
            ' "libraries" child.
            Try
                itemAPI = oProject.ProjectItems.Item("_micro-api")
            Catch ex As Exception
            End Try
            If itemAPI Is Nothing Then
                itemAPI = oProject.ProjectItems.Item("src")
                If itemAPI Is Nothing Then
                    Return False
                End If
                itemAPI = itemAPI.ProjectItems.Item("_micro-api")
            End If

            If itemAPI Is Nothing Then
                Return False
            End If

            Dim itemLibaries As EnvDTE.ProjectItem = itemAPI.ProjectItems.Item("libraries")

            If itemLibaries IsNot Nothing Then
                Return True
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

    'Returns whether the project is set to show files included using #include statements.
    'This includes header files from a directory indicated in the properties build path or built-in sdk libaries.
    Public Function IsShowingLinkedFiles(oProject As EnvDTE.Project) As Boolean
        ' Linked files count as shown exactly when IsShowingAllFiles reports True.
        Return IsShowingAllFiles(oProject)
    End Function

    ''' <summary>
    ''' For Visual Studio 15 or later with shared projects enabled, any old in-project core folders
    ''' are removed as a side effect, and the result is True only if a project reference label with
    ''' one of the core, variant or library suffixes exists. Otherwise the legacy folder check is
    ''' returned.
    ''' </summary>
    Public Function IsShowingAllFiles(oProject As EnvDTE.Project) _
        As Boolean
        Dim isShowing As Object = _IsShowingAllFiles(oProject)
        If SketchBase.VSVersionAsInt(_applicationObject.Version) >= 15 And
            Me.useSharedProjectsForHiddenExternalFiles Then
            If isShowing Then
                ' The Boolean result of the removal is not used.
                _RemoveOldShowingAllFiles(oProject)
            End If
            'check if additional platform core sub projects are there instead
            If _
                VCProjectReferencesLabelNameAlreadyExists(oProject, Me.AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) Or
                VCProjectReferencesLabelNameAlreadyExists(oProject, Me.AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix) Or
                VCProjectReferencesLabelNameAlreadyExists(oProject,
                                                          Me.AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix) _
                Then

                Return True
            End If

            Return False
        End If
        Return isShowing
    End Function

    ''' <summary>
    ''' Detects the legacy layouts: a top-level "_core" item, or "core" under
    ''' src\_micro-api-readonly. A failed lookup below throws into the outer Catch and gives False.
    ''' </summary>
    Private Function _IsShowingAllFiles(oProject As EnvDTE.Project) As Boolean
        Try
            'determine if a top level _core directory was added at the time a sketch project is first created (this was the oldschool way).
            Dim item As EnvDTE.ProjectItem = Nothing
            Try
                item = oProject.ProjectItems.Item("_core")
            Catch ex As Exception
            End Try

            If item IsNot Nothing AndAlso item.Name.ToLower() = "_core" Then
                Return True
            End If


            item = oProject.ProjectItems.Item("src")

            If (Not item.Name.ToLower() = "src") Then
                Return False
            End If


            item = item.ProjectItems.Item("_micro-api-readonly")
            If (Not item.Name.ToLower() = "_micro-api-readonly") Then
                Return True
            End If

            item = item.ProjectItems.Item("core")

            If item IsNot Nothing AndAlso item.Name.ToLower() = "core" Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Removes a top-level "_core" item, then either the whole src\_micro-api-readonly item or, if
    ''' that is absent, src\core. Every path returns False, so the result carries no information.
    ''' </summary>
    Private Function _RemoveOldShowingAllFiles(oProject As EnvDTE.Project) _
        As Boolean
        Try
            'determine if a top level _core directory was added at the time a sketch project is first created (this was the oldschool way).
            Dim item As EnvDTE.ProjectItem = Nothing
            Try
                item = oProject.ProjectItems.Item("_core")
            Catch ex As Exception
            End Try

            If item IsNot Nothing AndAlso item.Name.ToLower() = "_core" Then
                item.Remove()
            End If


            item = oProject.ProjectItems.Item("src")

            If (Not item.Name.ToLower() = "src") Then
                Return False
            End If


            Dim srcItem As EnvDTE.ProjectItem = item
            item = Nothing
            Try
                item = srcItem.ProjectItems.Item("_micro-api-readonly")
            Catch ex As Exception
            End Try
            If item IsNot Nothing Then
                item.Remove()
            Else
                'support this for backward compat.
                item = srcItem.ProjectItems.Item("core")

                If item IsNot Nothing AndAlso item.Name.ToLower() = "core" Then
                    item.Remove()
                End If
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when reading the "_micro-api" library names throws.
    ''' </summary>
    Public Function GetLocalSketchLibraryPaths(oProject As EnvDTE.Project) As SortedList(Of String, String)
        Try
            Return GetLibraryNamesFromProjectItems(oProject, "_micro-api")
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the project the same way as ImportAllExtraFiles, then hides the extra files if they
    ''' are shown and shows them if not. The Solution Explorer selection is captured before the
    ''' change and reselected afterwards.
    ''' </summary>
    Public Sub ShowAllFilesToggle()
        Dim oProject As Project = ActiveProject
        If oProject Is Nothing Then
            oProject = StartupOrActiveProject
        End If
        If oProject Is Nothing Then
            Exit Sub
        End If
        System.Windows.Forms.Application.DoEvents()
        Dim ShowAllFiles As Boolean = IsShowingLinkedFiles(oProject)
        Dim SelectUIHItem = GetSelectedSolutionExplorerItem()

        ' For a project that is not a sketch and already shows the files, the user must confirm
        ' with OK. The flag is then forced to False, so the links are rebuilt by ShowAllExtraFiles
        ' instead of being hidden.
        If Not IsSketchProject(oProject) AndAlso ShowAllFiles Then
            If vTaskDialog.Forms.VDialog.Show(
                     "Would you like to refresh the sketch-api file links within this project?" & vbCrLf & vbCrLf &
                     "Tip: To remove the linked items from this project remove the sketch-api folder using the solution explorer.",
                     "Update sketch api file links", System.Windows.Forms.MessageBoxButtons.OKCancel) _
                <> System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            ShowAllFiles = False
        End If

        If ShowAllFiles Then
            HideAllExtraFiles(oProject)
        Else
            Try
                ' Intellisense refresh events are suppressed while files are added, and the flag
                ' is cleared again even if adding fails.
                SkipIntellisenseRefreshEvents = True
                ShowAllExtraFiles(oProject)
            Catch ex As Exception
                SetStatusbarMessage("Unable to add linked files: " & ex.Message, False, False, 0, 0, 0)
            End Try
            SkipIntellisenseRefreshEvents = False
        End If

        Try
            If SelectUIHItem IsNot Nothing Then
                SelectUIHItem.Select(vsUISelectionType.vsUISelectionTypeSelect)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The item's Object is tried first as a ProjectItem, giving its containing project, and then
    ''' as a Project. A failed cast is caught, and Nothing is returned when neither fits.
    ''' </summary>
    Private Function GetProjectofSolutionExplorerItem(o As UIHierarchyItem) As Project
        If o Is Nothing Then
            Return Nothing
        End If
        Try
            Return CType(o.Object, ProjectItem).ContainingProject
        Catch ex As Exception
        End Try
        Try
            Return CType(o.Object, Project)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' sPath is passed straight to the Solution Explorer hierarchy's GetItem; any exception, such
    ''' as an unknown path, gives Nothing.
    ''' </summary>
    Friend Function GetSolutionExplorerItemOfPath(sPath As String) As UIHierarchyItem
        Dim m As UIHierarchy
        Try
            m = CType(CType(AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer), Window2).Object, UIHierarchy)
            Dim i As UIHierarchyItem = m.GetItem(sPath)
            Return i
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks the item up in Solution Explorer by its first file name from FileNames; any failure
    ''' gives Nothing.
    ''' </summary>
    Friend Function GetSolutionExplorerItemOfProjectItem(pi As ProjectItem) As UIHierarchyItem
        Dim m As UIHierarchy
        Try
            m = CType(AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer).Object, UIHierarchy)
            Dim i As UIHierarchyItem = m.GetItem( _
                pi.FileNames(VSArrayIndexStart))
            Return i
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
End Class
