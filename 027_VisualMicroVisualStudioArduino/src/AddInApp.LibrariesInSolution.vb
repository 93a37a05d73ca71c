' Adds an Arduino library to the active Visual Studio sketch project, either as a shared project
' (.vcxitems) referenced by the sketch or as folder items holding linked or copied library files.
' It also inserts #include lines for the library's headers into the main sketch file.
' addlibToSolution drives the work: it resolves the library through the selected board's target
' platform when none is passed, may clone it, fills in project items and calls
' addArduinoLibCodeInclude for each chosen header. addArduinoLibCodeInclude finds the .pde or .ino
' item through getMainSketchProjectItem and skips headers already included.
' GetLibSolutionProjectItem and GetCoreSolutionProjectItem find or create the nested folder items
' that callers use as parent folders.
Imports Microsoft.VisualStudio.Shell
Imports System.IO
Imports EnvDTE
Imports Visual.Micro.TorneZaAPI.Utility
Imports EnvDTE80
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ContentAPI.contributions.libraries

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer, IWin32Window

#Region "ProjectUtils"


    ' sName: Path to Lib
    ' addIncludeToSource: should we add an INCLUDE statement to the main *.INO project for the lib *.H

    Private Sub addlibToSolution(piLibFolder As EnvDTE.ProjectItem, sName As String, addIncludeToSource As Boolean, Optional link As Boolean = True, Optional rootName As String = Nothing, Optional skl As TorneZaAPI.SketchLibrary = Nothing)
        ' The outer Try ends the method without any report on an unexpected exception. Inner Try
        ' blocks with empty Catch clauses make a failed step be skipped while the later steps
        ' still run.
        Try
            Dim piCollapseFolder As EnvDTE.ProjectItem = Nothing
            Dim linkedFiles As Boolean = False

            ' fName is the last path segment of sName, e.g. "C:\libs\Servo" gives "Servo". It is
            ' the key for the platform library lookup and the subfolder name used for local
            ' copies.
            Dim fName As String = New System.IO.DirectoryInfo(sName).Name



            ' A board is required because the library is resolved through its target platform.
            ' Without one, an error is traced and nothing is added.
            Dim nbrd As Board = SketchEditor.SelectedBoard
            If nbrd Is Nothing Then
                TraceWrite("error", "A valid hardware board selection is required. Please ensure a board is selected for this project", False)
                Return
            End If

            Dim t As MCUTargetPlatform = Nothing
            ' When the caller passes no library, it is looked up by folder name. A missing
            ' platform or an unknown name returns silently. An exception during the lookup is
            ' swallowed and skl stays Nothing.
            If skl Is Nothing Then
                Try
                    t = nbrd.TargetPlatform
                    If t Is Nothing Then
                        Return
                    End If

                    skl = t.SketchLibraries.getByName(fName)
                    If skl Is Nothing Then
                        Return
                    End If
                Catch ex As Exception

                End Try
            End If

            ' [shared] starts False and stays False if reading the setting throws. It is True only
            ' when the setting is on and VSVersionAsInt of the host version is at least 14, so
            ' version 12 forces False. A failing version check keeps the setting's value.
            Dim [shared] As Boolean
            Try
                [shared] = AppSettings.CreateLibrarySharedProjectWhenSelected
                Try
                    If SketchBase.VSVersionAsInt(AppObject.Version) < 14 Then
                        [shared] = False
                    End If
                Catch ex4 As Exception

                End Try
            Catch ex22 As Exception

            End Try

            Try
                ' In shared mode the library may be cloned first. The solution-level clone setting
                ' takes precedence over the project-level one. Both place the copy in
                ' ClonedLibrariesSubFolder under the solution or project directory.
                If [shared] Then
                    ' etiher 'cloneLibrarySubFolder' is a full path or absolute from the root of the solution. 
                    If AppSettings.CloneSolutionLibrarySharedProjectWhenSelected Then
                        Dim targetFolder As String = skl.Folder.FullName
                        Dim cloneTargetFolder As String = Path.GetDirectoryName(AppObject.Solution.FileName) & IO.Path.DirectorySeparatorChar & AppSettings.ClonedLibrariesSubFolder
                        Try
                            ' Cloning needs a rooted target, and the folder is created first. skl
                            ' is replaced by the clone, so the shared project and includes below
                            ' use the copy. If cloning throws, skl remains the original library.
                            If System.IO.Path.IsPathRooted(cloneTargetFolder) Then
                                If Not IO.Directory.Exists(cloneTargetFolder) Then
                                    IO.Directory.CreateDirectory(cloneTargetFolder)
                                End If

                                skl = skl.CloneLibraryIntoNewFolder(cloneTargetFolder, AppSettings.CloneVersionNumberWithLibraries)
                            End If
                        Catch ex As Exception

                        End Try
                    ElseIf AppSettings.CloneProjectLibrarySharedProjectWhenSelected Then
                        Dim targetFolder As String = skl.Folder.FullName
                        Dim cloneTargetFolder As String = System.IO.Path.GetDirectoryName(ActiveProject.FullName) & IO.Path.DirectorySeparatorChar & AppSettings.ClonedLibrariesSubFolder
                        Try
                            If System.IO.Path.IsPathRooted(cloneTargetFolder) Then
                                If Not IO.Directory.Exists(cloneTargetFolder) Then
                                    IO.Directory.CreateDirectory(cloneTargetFolder)
                                End If

                                ' Same as the solution branch, but the base directory is the
                                ' active project's folder instead of the solution's.
                                skl = skl.CloneLibraryIntoNewFolder(cloneTargetFolder, AppSettings.CloneVersionNumberWithLibraries)
                            End If
                        Catch ex As Exception

                        End Try

                    End If

                    ' Creates the shared project file for the current library and returns its
                    ' path. An exception here reaches the outer Catch below, which reports it
                    ' through builderMessage.
                    Dim sharedProjectPath = skl.CreateSharedLibraryProject(AppSettings.CloneVersionNumberWithLibraries)
                    Dim shareProjectItemFileName = Path.GetFileName(sharedProjectPath)
                    Try
                        Try
                            ' A failure to add the project to the solution is ignored, so the
                            ' project reference is still attempted. DoEvents processes pending
                            ' window messages before the reference is made.
                            AppObject.Solution.AddFromFile(sharedProjectPath, False)
                            System.Windows.Forms.Application.DoEvents()
                        Catch ex As Exception
                        End Try

                        ' Only a sketch project gets a reference to the shared project.
                        If (Not ActiveProject Is Nothing) Then
                            Dim p = ActiveProject
                            If IsSketchProject(p) Then
                                VCProjectReferencesAddSharedProject(p, sharedProjectPath)
                            End If
                        End If

                        builderMessage("Library Name: " & skl.name)
                        builderMessage("Shared Project: " + sharedProjectPath)
                        builderMessage("Note: Referencing shared projects as libraries requires an arduino format 'library.properties' file in the library root.")
                        builderMessage("      Shared projects without a 'library.properties' file are considered part of the master project and are compiled/merged with the temp master project code (as normal Arduino non-library code).")
                        builderMessage("      A reference to this library has been added to the Project>References list. A references library can be debugged using the Serial debugger and more importantly intellisense in the library code will function correctly.")

                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
                Try
                    ' This message has its own Try because reading skl.Folder can itself throw.
                    builderMessage("Unable to create create a shared library project (.vcxitems) for library " & skl.Folder.Name & vbCrLf & ex.Message)
                Catch ex2 As Exception

                End Try
            End Try

            Dim piLibraryFolder As EnvDTE.ProjectItem = Nothing
            ' In non-shared mode, an existing child named after the library is removed and
            ' recreated as an empty folder, so files are added fresh. An item of another kind
            ' makes the method return with no changes.
            If Not [shared] Then
                If (Not piLibFolder Is Nothing) Then
                    Try
                        ' Item throws when no child has that name. The Catch leaves
                        ' piLibraryFolder Nothing, so only a new folder is created.
                        piLibraryFolder = piLibFolder.ProjectItems.Item(skl.getName())
                    Catch ex As Exception
                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    If Not (piLibraryFolder Is Nothing) Then
                        ' Compares against the same kind GUID that every AddFolder call here uses.
                        If Not (piLibraryFolder.Kind = "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}") Then
                            ' its not a folder!
                            Return
                        End If

                        piLibraryFolder.Remove()
                    End If

                    piLibraryFolder = piLibFolder.ProjectItems.AddFolder(skl.getName(), "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
                End If

                If Not piLibraryFolder Is Nothing Then

                    ' With link, files are referenced where they are. Otherwise the library folder
                    ' is first copied to src\_micro-api\libraries\<fName> beside the project file.
                    ' linkedFiles records whether the project shows linked or imported files, and
                    ' it gates the file adds below.
                    If link Then
                        linkedFiles = IsShowingLinkedFiles(piLibraryFolder.ContainingProject)
                    Else
                        FolderCopyCloneToLocalSource(skl.Folder.FullName, Path.GetDirectoryName(piLibraryFolder.ContainingProject.FullName) & "\src\_micro-api\libraries\" & fName)
                        linkedFiles = IsShowingImportedFiles(piLibraryFolder.ContainingProject)
                    End If
                End If

            End If

            Dim modifiedMainProject As Boolean = False

            ' The pre-1.5 layout keeps files directly in sName, with an optional "utility"
            ' subfolder. Otherwise the newer layout under skl.Folder is used.
            If skl.isPre15Lib() Then

                piCollapseFolder = piLibraryFolder

                Dim dir As New System.IO.DirectoryInfo(sName)
                Dim recurseUtilityFolder As Boolean = False
                Dim utilityFolder As String = Path.Combine(dir.FullName, "utility")

                If IO.Directory.Exists(utilityFolder) Then
                    recurseUtilityFolder = True
                End If

                ' Scans top-level files only. Names beginning with a dot, e.g. ".gitignore", are
                ' skipped.
                For Each child As System.IO.FileInfo In dir.GetFiles("*.*")
                    ' if extension is that of a source file or includable raw asset add as either:
                    ' * Linked file
                    ' * As Source file
                    ' but do not add anything without a name!
                    If (child.Name.IndexOf(".") <> 0) Then
                        ' DoEvents keeps the IDE processing messages while many files are added.
                        System.Windows.Forms.Application.DoEvents()
                        Task.Yield()

                        ' Matching source and asset files are added only in non-shared mode,
                        ' because a shared project already carries the library's files.
                        If linkedFiles And (child.Extension.ToLower = ".ipp" Or child.Extension.ToLower = ".hpp" Or child.Extension.ToLower = ".hh" Or child.Extension.ToLower = ".c" Or child.Extension.ToLower = ".cpp" Or child.Extension.ToLower = ".h" Or child.Extension.ToLower = ".inc" Or child.Extension.ToLower = ".s" Or child.Extension.ToLower = ".txt" Or child.Extension.ToLower = ".properties" Or child.Extension.ToLower = ".json") Then
                            Try
                                If (Not [shared]) Then
                                    piLibraryFolder.ProjectItems.AddFromFile(child.FullName)
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        ' if its a *.h or *.hh file we should add an include to *.ino
                        If child.Extension.ToLower = ".h" Or child.Extension.ToLower = ".hh" Or child.Extension.ToLower = ".hpp" Then
                            ' Includes are added in both shared and non-shared modes. A non-empty
                            ' includePublishedHeaderList limits them to listed names, compared
                            ' against the lower-cased file name: "Servo.h" matches only the entry
                            ' "servo.h". A Nothing or empty list lets every header through.
                            If addIncludeToSource Then
                                ' do we want to include only a subset of the headers in this lib? if so, check it.
                                Dim addInclude As Boolean = True
                                If Not skl.includePublishedHeaderList Is Nothing Then
                                    If skl.includePublishedHeaderList.Length > 0 Then
                                        If Not skl.includePublishedHeaderList.Contains(child.Name.ToLower()) Then
                                            addInclude = False
                                        End If
                                    End If
                                End If

                                If addInclude Then
                                    addArduinoLibCodeInclude(child.Name)
                                    ' Records that the sketch was edited so it is saved at the
                                    ' end.
                                    modifiedMainProject = True
                                End If
                            End If
                        End If

                    End If

                Next

                If Not [shared] Then
                    Try
                        ' utility facilities added to utility sub folder ( these have no include statements and are usually application libraries not arduino libraries).
                        If linkedFiles Then
                            If recurseUtilityFolder Then
                                ' piLibraryFolder now points at the new "utility" child, so
                                ' utility files go there. This extension list adds .htm, .html and
                                ' .xml and leaves out .properties and .json.
                                piLibraryFolder = piLibraryFolder.ProjectItems.AddFolder("utility", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
                                Dim utilityDir As New System.IO.DirectoryInfo(utilityFolder)
                                For Each child As System.IO.FileInfo In utilityDir.GetFiles()
                                    If Not (child.Name.StartsWith(".")) And (child.Extension.ToLower = ".ipp" Or child.Extension.ToLower = ".hpp" Or child.Extension.ToLower = ".hh" Or child.Extension.ToLower = ".c" Or child.Extension.ToLower = ".cpp" Or child.Extension.ToLower = ".h" Or child.Extension.ToLower = ".inc" Or child.Extension.ToLower = ".s" Or child.Extension.ToLower = ".htm" Or child.Extension.ToLower = ".html" Or child.Extension.ToLower = ".txt" Or child.Extension.ToLower = ".xml") Then
                                        piLibraryFolder.ProjectItems.AddFromFile(child.FullName)
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' In the newer layout the list holds only the library root. A root named
                ' "examples" is skipped.
                Dim folders As List(Of DirectoryInfo)
                folders = New List(Of DirectoryInfo)
                folders.Add(skl.Folder)
                If Not [shared] Then
                    ' Here the caller's parent folder, not the per-library item, becomes the node
                    ' collapsed at the end.
                    piCollapseFolder = piLibFolder
                    For Each fldrInfo As DirectoryInfo In folders
                        If (Not fldrInfo.Name.ToLower = "examples") Then
                            Try
                                ' If AddFolder throws, piLibraryFolder keeps the item prepared
                                ' earlier under piLibFolder, so files still get a folder.
                                piLibraryFolder = piCollapseFolder.ProjectItems.AddFolder(fldrInfo.Name, "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
                            Catch ex3 As Exception

                            End Try
                            For Each child As System.IO.FileInfo In fldrInfo.GetFiles("*.*")
                                ' if extension is that of a source file or includable raw asset add as either:
                                ' * Linked file
                                ' * As Source file
                                ' but do not add anything without a name!
                                If (child.Name.IndexOf(".") <> 0) Then
                                    If linkedFiles AndAlso (child.Extension.ToLower = ".ipp" Or child.Extension.ToLower = ".s" Or child.Extension.ToLower = ".hpp" Or child.Extension.ToLower = ".hh" Or child.Extension.ToLower = ".c" Or child.Extension.ToLower = ".cpp" Or child.Extension.ToLower = ".h" Or child.Extension.ToLower = ".inc" Or child.Extension.ToLower = ".txt" Or child.Extension.ToLower = ".properties" Or child.Extension.ToLower = ".json") Then
                                        Try
                                            ' Without link, each path is mapped into the local
                                            ' copy by swapping child.DirectoryName for
                                            ' src\_micro-api\libraries\<fName> beside the project.
                                            ' For example, "C:\libs\Servo\Servo.h" becomes
                                            ' "<project
                                            ' dir>\src\_micro-api\libraries\Servo\Servo.h", the
                                            ' copy made earlier by FolderCopyCloneToLocalSource.
                                            If link Then
                                                piLibraryFolder.ProjectItems.AddFromFile(child.FullName)
                                            Else
                                                Dim mainsrc As String = Path.GetDirectoryName(piLibraryFolder.ContainingProject.FullName) & "\src\_micro-api\libraries\" & fName
                                                piLibraryFolder.ProjectItems.AddFromFile(child.FullName.Replace(child.DirectoryName, mainsrc))
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            Next
                            If linkedFiles Then
                                ' Subfolders and their files are added by
                                ' addLibRecurringFolderToSolution with the same link flag.
                                addLibRecurringFolderToSolution(piLibraryFolder, fldrInfo, link)
                            End If
                        End If
                    Next
                End If

                ' same folder or recurse folder with items added to the source code.
                folders = New List(Of DirectoryInfo)
                ' Headers for includes come from the immediate subdirectories of the library root,
                ' such as "src". The root itself is not scanned and the scan is not recursive.
                ' Unlike the pre-1.5 pass, there is no dot-name filter.
                folders.AddRange(skl.Folder.GetDirectories)
                For Each fldrInfo As DirectoryInfo In folders
                    For Each child As System.IO.FileInfo In fldrInfo.GetFiles("*.*")
                        If (child.Extension.ToLower = ".h" Or child.Extension.ToLower = ".hh" Or child.Extension.ToLower = ".hpp") Then
                            If addIncludeToSource Then
                                ' do we want to include only a subset of the headers in this lib? if so, check it.
                                Dim addInclude As Boolean = True
                                If Not skl.includePublishedHeaderList Is Nothing Then
                                    If skl.includePublishedHeaderList.Length > 0 Then
                                        If Not skl.includePublishedHeaderList.Contains(child.Name.ToLower()) Then
                                            addInclude = False
                                        End If
                                    End If
                                End If

                                If addInclude Then
                                    addArduinoLibCodeInclude(child.Name)
                                    modifiedMainProject = True
                                End If
                            End If
                        End If
                    Next
                Next

            End If

            Try
                ' Saves the main sketch only if includes were inserted and the sketch is open, so
                ' the edits made by addArduinoLibCodeInclude persist.
                If (modifiedMainProject) Then
                    Dim pi As EnvDTE.ProjectItem = getMainSketchProjectItem()
                    If Not pi Is Nothing Then
                        If pi.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                            pi.Document.Save()
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            If Not [shared] Then
                Try
                    If linkedFiles Then
                        ' Collapses piCollapseFolder: the per-library folder for pre-1.5
                        ' libraries, and the caller's parent folder for the newer layout.
                        CollapseProjectItemNode(piCollapseFolder)
                    End If
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Derives the sketch path by replacing ProjectFileExt in the project path, trying ".pde"
    ''' before ".ino". For example, "C:\p\Blink.vcxproj" gives "C:\p\Blink.pde" and then
    ''' "C:\p\Blink.ino". Replace affects every occurrence in the path. Returns Nothing if neither
    ''' item is found or both lookups throw.
    ''' </summary>
    Private Function getMainSketchProjectItem() As EnvDTE.ProjectItem
        Dim pi As EnvDTE.ProjectItem = Nothing
        Try
            pi = FindProjectItem(DirectCast(ActiveProject, EnvDTE.Project), ActiveProject.FullName.Replace(ProjectFileExt, ".pde"))
        Catch ex As Exception
        End Try
        If pi Is Nothing Then
            Try
                pi = FindProjectItem(DirectCast(ActiveProject, EnvDTE.Project), ActiveProject.FullName.Replace(ProjectFileExt, ".ino"))
            Catch ex As Exception
            End Try
        End If
        If pi Is Nothing Then
            Return Nothing
        End If
        Return pi
    End Function


    ' adds an include for 'fName' to the main sketch file of the active project
    Private Sub addArduinoLibCodeInclude(fName As String)
        ' The sketch is opened, or its existing window is found by item name, and activated so its
        ' document can be edited. If no window is obtained, nothing is inserted.
        Dim pi As EnvDTE.ProjectItem = getMainSketchProjectItem()
        If Not pi Is Nothing Then
            Dim win As Window = Nothing
            Try
                If Not pi.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                    win = pi.Open(EnvDTE.Constants.vsViewKindPrimary)
                Else
                    ' find the window
                    Try
                        win = AppObject.Windows.Item(pi.Name)
                    Catch ex4 As Exception
                        ' Shows a message box when an open sketch's window cannot be found by
                        ' name; win stays Nothing.
                        MsgBox("Unable to open window for " & pi.Name)
                    End Try
                End If
                If Not win Is Nothing Then
                    win.Activate()
                End If
            Catch ex As Exception
            End Try

            If Not win Is Nothing Then
                If Not pi Is Nothing Then
                    Try
                        ' Uses the angle-bracket form, e.g. "Servo.h" becomes "<Servo.h>".
                        Dim include = String.Concat("<", fName, ">")

                        With pi
                            Dim textDoc As EnvDTE.TextDocument = DirectCast(win.Document.Object("TextDocument"), EnvDTE.TextDocument)

                            ' The full text is read once for the duplicate checks. They remove all
                            ' spaces, so "#include  <Servo.h>" and "# include <Servo.h>" also
                            ' count as already present.
                            Dim fulltext As String = textDoc.StartPoint.CreateEditPoint().GetText(textDoc.EndPoint)

                            ' include already added (after a line break or at the start of the text), abort
                            If (fulltext.Replace(" ", "").IndexOf("" & vbCrLf & "#include" + include) > -1) Then
                                Exit Sub
                            End If
                            ' Covers text that uses bare CR line breaks.
                            If (fulltext.Replace(" ", "").IndexOf("" + vbCr + "#include" + include) > -1) Then
                                Exit Sub
                            End If
                            ' Prefixing vbLf lets an include on the very first line match, and it
                            ' also matches after any LF line break.
                            If ((vbLf & fulltext.Replace(" ", "")).IndexOf("" & vbLf & "#include" + include) > -1) Then
                                Exit Sub
                            End If

                            ' When a code model exists, a code element named fName counts as an
                            ' existing include. Item throws when absent, and the Catch treats that
                            ' as not found.
                            Dim fcm = DirectCast(.FileCodeModel, EnvDTE80.FileCodeModel2)

                            If Not fcm Is Nothing Then
                                Try
                                    ' check for a code item that already uses/has this include - if so don't add another one
                                    Dim ele = DirectCast(fcm.CodeElements.Item(fName), EnvDTE80.CodeElement2)
                                    If ele IsNot Nothing Then
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                End Try

                                ' add the include to the main sketch code file
                                With DirectCast(CObj(fcm.CodeElements.Item(1)).StartPointOf(vsCMPart.vsCMPartWhole, 0), EnvDTE.TextPoint).CreateEditPoint
                                    ' Inserts the include at the start of the first code element,
                                    ' with a CRLF after it.
                                    .Insert(String.Concat("#include ", include, vbCrLf))
                                End With
                            Else
                                ' update the VC file
                                AppObject.UndoContext.Open("Arduino Library Include", False)
                                ' Without a code model, the include is typed at the top of the
                                ' document through the selection. This runs inside an undo context
                                ' so it undoes as one step, and Finally closes the context even if
                                ' the edit throws.
                                Try
                                    Dim sel As EnvDTE.TextSelection = DirectCast(win.Document.Selection, TextSelection)
                                    sel.StartOfDocument()
                                    sel.Text = String.Concat("#include ", include)
                                    sel.NewLine()
                                Finally
                                    AppObject.UndoContext.Close()
                                End Try
                            End If
                        End With
                    Catch ex As Exception
                        ' Insertion errors are shown in the status bar rather than thrown.
                        Helper.VSPackage.StatusBarText = ex.Message
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Falls back to the active project. Returns the existing "_core" item, or adds it when Item
    ''' throws or finds nothing.
    ''' </summary>
    Private Function GetCoreSolutionProjectItem(ByVal oProject As EnvDTE.Project) As EnvDTE.ProjectItem
        If oProject Is Nothing Then oProject = DirectCast(ActiveProject, EnvDTE.Project)
        If oProject Is Nothing Then Return Nothing
        Dim piSolutionFolder As EnvDTE.ProjectItem = Nothing
        Try
            piSolutionFolder = oProject.ProjectItems.Item("_core")
        Catch ex As Exception
        End Try
        If piSolutionFolder Is Nothing Then piSolutionFolder = oProject.ProjectItems.AddFolder("_core", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        Return piSolutionFolder
    End Function
    ''' <summary>
    ''' Resolves src\_micro-api-readonly\libraries when linkedFiles is True and
    ''' src\_micro-api\libraries otherwise, creating any missing level. Returns Nothing if src or
    ''' the api folder cannot be obtained. "_micro-api" matches the disk path that copied libraries
    ''' are written to.
    ''' </summary>
    Private Function GetLibSolutionProjectItem(ByVal oProject As EnvDTE.Project, Optional linkedFiles As Boolean = True) As EnvDTE.ProjectItem
        If oProject Is Nothing Then oProject = DirectCast(ActiveProject, EnvDTE.Project)
        If oProject Is Nothing Then Return Nothing
        Dim piSolutionFolder As EnvDTE.ProjectItem = Nothing

        Dim folderName As String

        Dim piApiFolder As EnvDTE.ProjectItem = Nothing
        Try
            piSolutionFolder = oProject.ProjectItems.Item("src")
        Catch ex As Exception
        End Try
        If piSolutionFolder Is Nothing Then
            Try
                ' An AddFolder failure for "src" is swallowed, which leads to the Nothing return
                ' just below.
                piSolutionFolder = oProject.ProjectItems.AddFolder("src", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
            Catch ex As Exception

            End Try

        End If
        If piSolutionFolder Is Nothing Then
            Return Nothing
        End If

        If linkedFiles Then
            folderName = "_micro-api-readonly"
        Else
            folderName = "_micro-api"
        End If

        Try
            piApiFolder = piSolutionFolder.ProjectItems.Item(folderName)
        Catch ex As Exception

        End Try

        If piApiFolder Is Nothing Then
            piApiFolder = piSolutionFolder.ProjectItems.AddFolder(folderName, "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        End If

        If piApiFolder Is Nothing Then
            Return Nothing
        End If
        ' piSolutionFolder is reused as the current parent for the "libraries" lookup.
        piSolutionFolder = piApiFolder

        Try
            piApiFolder = piSolutionFolder.ProjectItems.Item("libraries")
        Catch ex As Exception

        End Try

        ' The "libraries" folder is created only when the lookup threw or found nothing.
        If piApiFolder Is Nothing Then
            piApiFolder = piSolutionFolder.ProjectItems.AddFolder("libraries", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        End If

        Return piApiFolder
    End Function


#End Region

End Class
