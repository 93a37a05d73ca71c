' Adds an Arduino library to the active Visual Studio sketch project and writes `#include` lines
' for its headers into the main sketch file. addlibToSolution finds the library through the
' selected board's target platform. It then either builds a shared library project (optionally
' cloned beside the solution or project) and references it, or adds a folder of linked or copied
' library files under a given project item. For each header that qualifies, it calls
' addArduinoLibCodeInclude, which uses getMainSketchProjectItem to find the sketch, opens its
' window and inserts the include at the top unless one is already present.
' GetCoreSolutionProjectItem returns, or creates, a "_core" folder in a project.
Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports System.Windows.Forms

Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ContentAPI
Imports Visual.Micro.ContentAPI.contributions
Imports Visual.Micro.ContentAPI.contributions.libraries

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' When link is True, the library files are referenced where they are; when False, they are
    ''' copied under the project's src\_micro-api\libraries folder. A caller-supplied skl skips the
    ''' name lookup. Every exception is swallowed by the outer Try, so a failure simply ends the sub
    ''' with whatever was added up to that point.
    ''' </summary>
    Private Sub addlibToSolution(piLibFolder As ProjectItem, sName As String, addIncludeToSource As Boolean, Optional link As Boolean = True, Optional rootName As String = vbNullString, Optional ByVal skl As SketchLibrary = Nothing)
        Const kind_dir = "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}"
        Dim oItemLibRoot As ProjectItem
        Dim showAllFiles As Boolean
        Dim lName As String

        Try
            oItemLibRoot = Nothing
            showAllFiles = False
            ' Only the last path segment is kept, so "C:\libs\Servo" gives "Servo". It is the key
            ' for the platform library lookup and the name of the copy destination folder.
            lName = New DirectoryInfo(sName).Name
            Dim b As Board = SketchEditor.SelectedBoard
            If b Is Nothing Then
                TraceWrite("error", "A valid hardware board selection is required. Please ensure a board is selected for this project", False)
                Exit Sub
            End If

            ' With no library passed in, the lookup needs a target platform and a library of that
            ' name; if either is missing, the sub ends with nothing added. An exception during the
            ' lookup is ignored and execution continues.
            If skl Is Nothing Then
                Try
                    Dim t As MCUTargetPlatform = b.TargetPlatform
                    If t Is Nothing Then Exit Sub
                    skl = t.SketchLibraries.getByName(lName)
                    If skl Is Nothing Then Exit Sub
                Catch ex As Exception
                End Try
            End If
            ' Chooses between the shared-project technique and the folder technique; it stays
            ' False if reading the settings throws.
            Dim createLibrarySharedProjectWhenSelected As Boolean
            Try
                createLibrarySharedProjectWhenSelected = Me.AppSettings.CreateLibrarySharedProjectWhenSelected
                'Hide config option in 2010, because nesting projects is not supported.
                Try
                    ' A parsed IDE version below 14 (for example 12) forces the folder technique,
                    ' even when the setting is on.
                    If SketchBase.VSVersionAsInt(Me.AppObject.Version) < 14 Then
                        createLibrarySharedProjectWhenSelected = False
                    End If
                Catch ex As Exception
                End Try

            Catch ex As Exception
            End Try

            Try
                If createLibrarySharedProjectWhenSelected Then
                    ' Solution-level cloning takes precedence over project-level cloning, and both
                    ' apply only in shared-project mode. After cloning, skl points at the copy, so
                    ' the shared project is built from the cloned files.
                    If Me.AppSettings.CloneSolutionLibrarySharedProjectWhenSelected Then
                        Dim nfolder = skl.folder.FullName
                        Dim libDir = IO.Path.GetDirectoryName(Me.AppObject.Solution.FileName) & IO.Path.DirectorySeparatorChar & AppSettings.ClonedLibrariesSubFolder

                        Try
                            ' Cloning happens only when the combined path is absolute; otherwise,
                            ' or if cloning throws, skl stays the original library.
                            If IO.Path.IsPathRooted(libDir) Then
                                If Not Directory.Exists(libDir) Then
                                    Directory.CreateDirectory(libDir)
                                End If
                                skl = skl.CloneLibraryIntoNewFolder(libDir, Me.AppSettings.CloneVersionNumberWithLibraries)
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf Me.AppSettings.CloneProjectLibrarySharedProjectWhenSelected Then
                        Dim nfolder = skl.folder.FullName
                        ' Same as the solution case, but the clone folder sits beside the active
                        ' project file instead of the solution file.
                        Dim libDir = IO.Path.GetDirectoryName(Me.ActiveProject.FullName) & IO.Path.DirectorySeparatorChar & AppSettings.ClonedLibrariesSubFolder

                        Try
                            If IO.Path.IsPathRooted(libDir) Then
                                If Not Directory.Exists(libDir) Then
                                    Directory.CreateDirectory(libDir)
                                End If
                                skl = skl.CloneLibraryIntoNewFolder(libDir, AppSettings.CloneVersionNumberWithLibraries)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    ' Built from whichever library skl now points to, whether original or clone;
                    ' the returned path is used both to add the project to the solution and to
                    ' reference it.
                    Dim sharedProject As String = skl.CreateSharedLibraryProject(AppSettings.CloneVersionNumberWithLibraries)
                    Dim libraryName = IO.Path.GetFileName(sharedProject)

                    Try
                        Try
                            ' Exclusive is False, so the project joins the open solution. DoEvents
                            ' lets the IDE process the addition, and a failure here does not stop
                            ' the reference step below.
                            Me.AppObject.Solution.AddFromFile(sharedProject, False)
                            System.Windows.Forms.Application.DoEvents()

                        Catch ex As Exception
                        End Try

                        If Me.ActiveProject IsNot Nothing Then
                            Dim proj = Me.ActiveProject
                            ' The shared project is referenced only from a sketch project; other
                            ' active project types get the solution entry but no reference.
                            If IsSketchProject(proj) Then
                                VCProjectReferencesAddSharedProject(proj, sharedProject)
                            End If
                        End If

                        builderMessage("Library Name: " & skl.name)
                        builderMessage("Shared Project: " & sharedProject)
                        builderMessage("Note: Referencing shared projects as libraries requires an arduino format 'library.properties' file in the library root.")
                        builderMessage("      Shared projects without a 'library.properties' file are considered part of the master project and are compiled/merged with the temp master project code (as normal Arduino non-library code).")
                        builderMessage("      A reference to this library has been added to the Project>References list. A references library can be debugged using the Serial debugger and more importantly intellisense in the library code will function correctly.")
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
                ' Building this message reads skl.folder, so it is wrapped again to keep the
                ' handler itself from throwing.
                Try
                    builderMessage("Unable to create create a shared library project (.vcxitems) for library " & skl.folder.Name & vbCrLf & ex.Message)
                Catch exx As Exception
                End Try
            End Try

            Dim miLib As ProjectItem = Nothing
            ' Folder technique: the library gets a folder named after it under piLibFolder,
            ' rebuilt fresh each time.
            If Not createLibrarySharedProjectWhenSelected Then
                If piLibFolder IsNot Nothing Then
                    Try
                        ' Item throws when no child has that name; the Catch leaves miLib as
                        ' Nothing, which means a new folder is needed.
                        miLib = piLibFolder.ProjectItems.Item(skl.getName)
                    Catch ex As Exception
                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    If miLib IsNot Nothing Then
                        ' An existing child with the library's name that is not of the folder kind
                        ' aborts the whole sub rather than being removed. An existing folder is
                        ' removed so the contents are rebuilt from scratch.
                        If Not (miLib.Kind = kind_dir) Then Exit Sub
                        miLib.Remove()
                    End If
                    miLib = piLibFolder.ProjectItems.AddFolder(skl.getName, kind_dir)
                End If

                If miLib IsNot Nothing Then
                    If link Then
                        ' showAllFiles decides whether any files are added to the project tree;
                        ' when it is False, headers are still included in the sketch, but no files
                        ' appear under the folder.
                        showAllFiles = IsShowingLinkedFiles(miLib.ContainingProject)
                    Else
                        ' Example: project C:\P\P.x and lName Servo copy the library into
                        ' C:\P\src\_micro-api\libraries\Servo.
                        FolderCopyCloneToLocalSource(skl.folder.FullName, Path.GetDirectoryName(miLib.ContainingProject.FullName) & "\src\_micro-api\libraries\" & lName)
                        showAllFiles = IsShowingImportedFiles(miLib.ContainingProject)
                    End If
                End If
            End If

            Dim apiWithTargetMatch = False
            ' The two branches handle the two library layouts: the first reads the library root
            ' plus its immediate subfolders, the second reads the sName folder plus an optional
            ' utility folder.
            If Not skl.isPre15Lib Then

                Dim dir As List(Of DirectoryInfo) = New List(Of DirectoryInfo)
                dir.Add(skl.folder)

                'add root files to new technique first
                If Not createLibrarySharedProjectWhenSelected Then
                    oItemLibRoot = piLibFolder
                    For Each subdir In dir
                        ' `dir` holds only the library root here, so this check skips the whole
                        ' root when the root folder itself is named examples.
                        If subdir.Name.ToLower <> "examples" Then
                            Try
                                If miLib IsNot Nothing Then
                                    miLib = oItemLibRoot.ProjectItems.AddFolder(subdir.Name, kind_dir)
                                End If
                            Catch ex As Exception
                            End Try
                            Dim files As FileInfo() = subdir.GetFiles("*.*")
                            For Each fil In files
                                ' Skips dot-files such as ".gitignore"; names with no dot give -1
                                ' and are kept.
                                If fil.Name.IndexOf(".") <> 0 Then
                                    ' Extensions are lowercased before comparing, so "Servo.CPP"
                                    ' matches ".cpp"; files with any other extension are not added
                                    ' to the tree.
                                    If showAllFiles AndAlso (fil.Extension.ToLower = ".ipp" Or fil.Extension.ToLower = ".s" Or fil.Extension.ToLower = ".hpp" Or fil.Extension.ToLower = ".hh" Or fil.Extension.ToLower = ".c" Or fil.Extension.ToLower = ".cpp" Or fil.Extension.ToLower = ".h" Or fil.Extension.ToLower = ".inc" Or fil.Extension.ToLower = ".txt" Or fil.Extension.ToLower = ".properties" Or fil.Extension.ToLower = ".json") Then
                                        Try
                                            If link Then
                                                miLib.ProjectItems.AddFromFile(fil.FullName)
                                            Else
                                                Dim fPath = Path.GetDirectoryName(miLib.ContainingProject.FullName) & "\src\_micro-api\libraries\" & lName
                                                ' A copied file is added from its copy:
                                                ' C:\libs\Servo\Servo.h becomes
                                                ' C:\P\src\_micro-api\libraries\Servo\Servo.h by
                                                ' replacing the directory text in the full name.
                                                miLib.ProjectItems.AddFromFile(fil.FullName.Replace(fil.DirectoryName, fPath))
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            Next
                            If showAllFiles Then
                                ' Nested subfolders are added by addLibRecurringFolderToSolution,
                                ' and only when files are being shown.
                                addLibRecurringFolderToSolution(miLib, subdir, link)
                            End If
                        End If
                    Next
                End If
                'add root subfolders to new technique after files
                dir = New List(Of DirectoryInfo)
                ' Include candidates come only from the root's immediate subfolders (for example
                ' src), not from the root itself or from deeper levels.
                dir.AddRange(skl.folder.GetDirectories())
                For Each subdir In dir
                    ' Each include is inserted at the top of the sketch, so reversing keeps the
                    ' listing order. With A.h and B.h, B is inserted first and then A above it,
                    ' giving A then B.
                    For Each fil2 In subdir.GetFiles("*.*").Reverse
                        If fil2.Extension.ToLower = ".h" Or fil2.Extension.ToLower = ".hh" Or fil2.Extension.ToLower = ".hpp" Then
                            If addIncludeToSource Then
                                Dim headerQualifies = True
                                ' A non-empty published-header list limits includes to headers
                                ' whose lowercased name is in the list; a Nothing or empty list
                                ' lets every header through.
                                If skl.includePublishedHeaderList IsNot Nothing AndAlso skl.includePublishedHeaderList.Length > 0 Then
                                    If Not skl.includePublishedHeaderList.Contains(fil2.Name.ToLower) Then
                                        headerQualifies = False
                                    End If
                                End If
                                If headerQualifies Then
                                    addArduinoLibCodeInclude(fil2.Name)
                                    ' Records that the sketch was edited, so it is saved after
                                    ' both branches finish.
                                    apiWithTargetMatch = True
                                End If
                            End If
                        End If
                    Next
                Next
            Else
                ' Older layout: files are read directly from sName and, when present, its utility
                ' subfolder.
                oItemLibRoot = miLib
                Dim curDir = New DirectoryInfo(sName)
                Dim hasUtility As Boolean = False
                Dim utilityName = IO.Path.Combine(curDir.FullName, "utility")
                If IO.Directory.Exists(utilityName) Then
                    hasUtility = True
                End If
                For Each fil In curDir.GetFiles("*.*")
                    If fil.Name.IndexOf(".") <> 0 Then
                        ' Yields to the UI for every file, so the IDE stays responsive while large
                        ' libraries are scanned.
                        UIYield()
                        If showAllFiles And (fil.Extension.ToLower = ".ipp" Or fil.Extension.ToLower = ".hpp" Or fil.Extension.ToLower = ".hh" Or fil.Extension.ToLower = ".c" Or fil.Extension.ToLower = ".cpp" Or fil.Extension.ToLower = ".h" Or fil.Extension.ToLower = ".inc" Or fil.Extension.ToLower = ".s" Or fil.Extension.ToLower = ".txt" Or fil.Extension.ToLower = ".properties" Or fil.Extension.ToLower = ".json") Then
                            Try
                                ' In shared-project mode, files are not added to the tree, but the
                                ' header include step below still runs.
                                If Not createLibrarySharedProjectWhenSelected Then
                                    miLib.ProjectItems.AddFromFile(fil.FullName)
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        If fil.Extension.ToLower = ".h" Or fil.Extension.ToLower = ".hh" Or fil.Extension.ToLower = ".hpp" Then
                            If addIncludeToSource Then
                                Dim headerQualifies = True
                                If skl.includePublishedHeaderList IsNot Nothing AndAlso skl.includePublishedHeaderList.Length > 0 Then
                                    If Not skl.includePublishedHeaderList.Contains(fil.Name.ToLower) Then
                                        headerQualifies = False
                                    End If
                                End If
                                If headerQualifies Then
                                    addArduinoLibCodeInclude(fil.Name)
                                    apiWithTargetMatch = True
                                End If
                            End If
                        End If
                    End If
                Next

                If Not createLibrarySharedProjectWhenSelected Then
                    Try
                        If showAllFiles Then
                            'add utility folder
                            If hasUtility Then
                                ' miLib now refers to the utility folder. Its extension list
                                ' differs from the root's: it adds .htm, .html and .xml, and
                                ' leaves out .properties and .json.
                                miLib = miLib.ProjectItems.AddFolder("utility", kind_dir)
                                Dim curUtilityDir = New DirectoryInfo(utilityName)
                                For Each fil In curUtilityDir.GetFiles()
                                    If Not fil.Name.StartsWith(".") And (fil.Extension.ToLower = ".ipp" Or fil.Extension.ToLower = ".hpp" Or fil.Extension.ToLower = ".hh" Or fil.Extension.ToLower = ".c" Or fil.Extension.ToLower = ".cpp" Or fil.Extension.ToLower = ".h" Or fil.Extension.ToLower = ".inc" Or fil.Extension.ToLower = ".s" Or fil.Extension.ToLower = ".htm" Or fil.Extension.ToLower = ".html" Or fil.Extension.ToLower = ".txt" Or fil.Extension.ToLower = ".xml") Then
                                        miLib.ProjectItems.AddFromFile(fil.FullName)
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

            Try
                ' The sketch is saved only when an include was added and its document is open, so
                ' the edits are written to disk.
                If apiWithTargetMatch Then
                    Dim projectItem = Me.getMainSketchProjectItem()
                    If projectItem IsNot Nothing Then
                        If projectItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                            projectItem.Document.Save()
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            If Not createLibrarySharedProjectWhenSelected Then
                Try
                    If showAllFiles Then
                        ' Collapses the library's parent node, so the newly added files do not
                        ' leave the project tree expanded.
                        CollapseProjectItemNode(oItemLibRoot)
                    End If
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Looks for the sketch by swapping the project file extension in the project path, trying .pde
    ''' first and then .ino. For example, C:\P\Blink plus the project extension maps to
    ''' C:\P\Blink.pde, then to C:\P\Blink.ino. Lookup errors are swallowed, and Nothing means
    ''' neither was found.
    ''' </summary>
    Private Function getMainSketchProjectItem() As EnvDTE.ProjectItem
        Dim projectItem As EnvDTE.ProjectItem = Nothing
        Try
            projectItem = Me.FindProjectItem(CType(Me.ActiveProject, EnvDTE.Project), Me.ActiveProject.FullName.Replace(ProjectFileExt, ".pde"))
        Catch ex As Exception
        End Try
        If projectItem Is Nothing Then
            Try
                projectItem = Me.FindProjectItem(CType(Me.ActiveProject, EnvDTE.Project), Me.ActiveProject.FullName.Replace(ProjectFileExt, ".ino"))
            Catch ex As Exception
            End Try
        End If
        If projectItem Is Nothing Then
            Return Nothing
        End If
        Return projectItem
    End Function

    ''' <summary>
    ''' Nothing is inserted when the sketch cannot be found or no window can be obtained for it.
    ''' </summary>
    Private Sub addArduinoLibCodeInclude(fName As String)

        Dim projectItem = Me.getMainSketchProjectItem() 'find existing project item in solution
        Dim window As EnvDTE.Window = Nothing
        Dim esc As String

        If projectItem IsNot Nothing Then
            Try
                ' An unopened sketch is opened in its primary view; an open one is located by item
                ' name among the IDE windows, with a message box if that lookup fails.
                If Not projectItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                    window = projectItem.Open(EnvDTE.Constants.vsViewKindPrimary)
                Else
                    Try
                        window = AppObject.Windows.Item(projectItem.Name)
                    Catch ex As Exception
                        MsgBox("Unable to open window for " & projectItem.Name)
                    End Try
                End If
                If window IsNot Nothing Then
                    window.Activate()
                End If
            Catch ex As Exception
            End Try


            If window IsNot Nothing AndAlso projectItem IsNot Nothing Then
                Try
                    ' Always uses the angle-bracket form, such as <Servo.h>, both for the
                    ' duplicate check and for the inserted line.
                    esc = "<" & fName & ">"

                    Dim proj As ProjectItem = projectItem

                    Dim txtDoc As TextDocument = window.Document.Object("TextDocument")
                    Dim str As String = txtDoc.StartPoint.CreateEditPoint().GetText(txtDoc.EndPoint)
                    ' Spaces are stripped before comparing, so "# include < Servo.h >" counts as
                    ' already present. A match also needs a line break before it, in any of the
                    ' three newline forms, or the start of the text.
                    If str.Replace(" ", "").IndexOf(vbCrLf & "#include" & esc) > -1 Then Exit Sub
                    If str.Replace(" ", "").IndexOf(vbCr & "#include" & esc) > -1 Then Exit Sub
                    If (vbLf & str.Replace(" ", "")).IndexOf(vbLf & "#include" & esc) > -1 Then Exit Sub
                    'loose check as we don't know if a relative path is already in the include statement

                    Dim cmdNewLine = vbCrLf

                    ' Matches the file's own line endings: LF alone with no CR gives LF, CR alone
                    ' with no LF gives CR, and anything else, including an empty file, gives CRLF.
                    If str.IndexOf(vbLf) >= 0 And str.IndexOf(vbCr) = -1 And str.IndexOf(vbCrLf) = -1 Then
                        'no cr, only lf
                        cmdNewLine = vbLf
                    End If

                    If str.IndexOf(vbCr) >= 0 And str.IndexOf(vbLf) = -1 And str.IndexOf(vbCrLf) = -1 Then
                        'no lf, only cr
                        cmdNewLine = vbCr
                    End If

                    ' With a code model, an existing element named after the header counts as
                    ' already included. Item throws when the element is absent, and that exception
                    ' is ignored.
                    Dim fileCodeModel2 As FileCodeModel2 = proj.FileCodeModel
                    If fileCodeModel2 IsNot Nothing Then
                        Try
                            Dim codeElement2 As CodeElement2 = fileCodeModel2.CodeElements.Item(fName)
                            If codeElement2 IsNot Nothing Then Exit Sub
                        Catch ex As Exception
                        End Try
                        ' Inserts the include before the start of the first code element in the
                        ' 1-based collection, using the newline chosen above.
                        CType(CType(fileCodeModel2.CodeElements.Item(1), Object).StartPointOf(vsCMPart.vsCMPartWhole, 0), TextPoint).CreateEditPoint.Insert("#include " & esc & cmdNewLine)
                    Else
                        ' Without a code model, the text is typed at the start of the document
                        ' through the selection. The undo context makes the include and its line
                        ' break a single undo step.
                        AppObject.UndoContext.Open("Arduino Library Include", False)
                        Dim sel As TextSelection = window.Document.Selection
                        sel.StartOfDocument()
                        sel.Text = "#include " & esc

                        sel.NewLine()
                        AppObject.UndoContext.Close()
                    End If
                Catch ex As Exception
                    ' Closes any open undo context on error, so later edits are not grouped into
                    ' it, and shows the error text in the status bar.
                    If AppObject.UndoContext.IsOpen Then AppObject.UndoContext.Close()
                    Helper.VSPackage.StatusBarText = ex.Message
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' A Nothing project means the active project, and with no active project the result is
    ''' Nothing.
    ''' </summary>
    Private Function GetCoreSolutionProjectItem(ByVal oProject As Project) As ProjectItem

        If oProject Is Nothing Then oProject = Me.ActiveProject

        If oProject Is Nothing Then
            Return Nothing
        End If

        Dim oProjItem As ProjectItem = Nothing

        Try
            ' Item throws when there is no "_core" child; the Catch leaves Nothing, and a physical
            ' folder of that name is created instead.
            oProjItem = oProject.ProjectItems.Item("_core")
        Catch ex As Exception
        End Try
        If oProjItem Is Nothing Then
            oProjItem = oProject.ProjectItems.AddFolder("_core", EnvDTE.Constants.vsProjectItemKindPhysicalFolder)
        End If

        Return oProjItem

    End Function


End Class
