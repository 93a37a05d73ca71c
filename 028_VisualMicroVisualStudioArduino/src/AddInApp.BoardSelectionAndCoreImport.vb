' Handles board and programmer selection commands and brings a board's core sources into a Visual
' Studio project, either as links to the installed core or as paths under a local src folder.
' Board selection turns a command name into a board index, updates the editor and default board,
' drops the current builder wrapper, notifies the UI and then pushes board properties onto the
' active sketch project. ImportBoardCoreIntoProject copies the core and variant trees under
' src\_micro-api once and then calls AddBoardCoreToProject. AddBoardCoreToProjectV2 builds a
' src\<nickName>\core folder item, or works inside a shared platform project, and fills it with
' top-level files before walking subfolders through AddSourcesRecurring. AddSourcesRecurring uses
' the shared SourceShortCutLevel counter to cap folder depth.
Option Explicit On

Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.MicroProjectAPI

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements debug.IdeMessageConsumer

    Implements IWin32Window


    ''' <summary>
    ''' Resolves a configuration's intermediate directory, or its output directory when sName is
    ''' "OutputDirectory", to an absolute path. It returns "" when the feature settings are off, the
    ''' directory is empty or any step throws; any error is also reported through builderMessage.
    ''' </summary>
    Public Function GetVSProjectOutputDirectory(ByVal oProject As Object, Optional ByVal sName As String = "") As String
        Try
            ' Either setting being on is enough to go on resolving the path.
            If Not AppSettings.CompilerCopyOutputToProject And Not AppSettings.CompilerBuildInProjectBuildFolder Then
                Return ""
            End If

            If GetTorveZaProjectFromCacheOrNew(oProject).IsFolderOnly Then
                ' Folder-only projects get Nothing rather than "", so callers have to handle both.
                Return Nothing
            End If

            Dim configs As Object = oProject.Object.Configurations
            Dim config As Object
            Dim platformName As String = GetProjectPlatform(oProject)
            Dim outDir, result, baseDir As String
            ' The configuration is picked by the name from GetProjectPlatform; a missing entry
            ' throws and ends in the Catch below.
            config = configs.Item(platformName)

            Select Case sName
                Case "OutputDirectory"
                    outDir = CStr(config.OutputDirectory)
                Case Else
                    outDir = CStr(config.IntermediateDirectory)
            End Select

            If String.IsNullOrEmpty(outDir) Then
                Return ""
            End If

            ' Evaluate expands configuration macros, so the classification below sees the real
            ' path text.
            outDir = CStr(config.Evaluate(outDir))

            result = ""
            baseDir = ""
            ' UNC paths (two leading separators) and drive paths (second character is the volume
            ' separator, as in "C:\out") are already absolute and are returned unchanged.
            If outDir.StartsWith(CStr(Path.DirectorySeparatorChar) & CStr(Path.DirectorySeparatorChar)) Then
                result = outDir
            ElseIf outDir.Length >= 2 AndAlso outDir(1) = Path.VolumeSeparatorChar Then
                result = outDir
            ElseIf outDir.IndexOf("..\") <> -1 Then
                baseDir = Path.GetDirectoryName(CStr(oProject.FullName))
                Do While outDir.StartsWith("..\")
                    outDir = outDir.Substring(3)
                    baseDir = Path.GetDirectoryName(baseDir)
                Loop
                result = Path.Combine(baseDir, outDir)
            Else
                ' Any other relative path is taken as relative to the project file's folder.
                baseDir = Path.GetDirectoryName(CStr(oProject.FullName))
                result = Path.Combine(baseDir, outDir)
            End If
            Return result
        Catch ex As Exception
            builderMessage("Unable to get output directory for this project. Does this project contain a definition for the current solution configuration and platform?" & vbCrLf & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Replace removes every occurrence of the prefix, and the remainder becomes the selected
    ''' programmer name.
    ''' </summary>
    Public Sub ExecCmdProgrammerSelected(commandName As String)

        Dim boardMenuSelection As String = commandName.Replace("ToolsProgrammer_", "")
        SelectedProgrammerName = boardMenuSelection
    End Sub
#Region "Board menu and toolbar management "

    ''' <summary>
    ''' Switches the current MCU application when the board belongs to a different one, then selects
    ''' the board by name so the lookup runs against that application's board list.
    ''' </summary>
    Public Sub ExecCmdIdeAndBoardSelected(ByVal oBoard As Board)

        If Not oBoard.mcuApp Is SketchBase.mcuApplicationCurrent Then
            SketchBase.setCurrentMcuApp(oBoard.mcuApp.getName())
        End If

        ExecCmdBoardSelected(oBoard.BoardName, True)

    End Sub

    ''' <summary>
    ''' Does nothing unless a current MCU application with boards exists. The command name has
    ''' "VMBoard__" removed and is converted back from its macro-friendly form before the lookup;
    ''' brdDesc is only a fallback when the name is not found.
    ''' </summary>
    Public Sub ExecCmdBoardSelected(ByVal commandName As String, Optional ByVal force As Boolean = False, Optional ByVal brdDesc As String = "")


        If (Not SketchBase.CurrentMCUApplication Is Nothing) AndAlso SketchBase.CurrentMCUApplication.HasBoards Then
            Dim boardMenuSelection = commandName.Replace("VMBoard__", "")

            boardMenuSelection = RevertMacroFriendlyBoardName(boardMenuSelection)
            Dim index As Integer = SketchBase.Boards.IndexOf(boardMenuSelection)

            If index = -1 And Not String.IsNullOrEmpty(brdDesc) Then
                index = SketchBase.CurrentMCUApplication.resolveBoardByDescription(brdDesc)
            End If

            ' An index of -1 is still passed on; the status text tells the user that the first
            ' available board was used.
            If index = -1 Then
                Helper.VSPackage.StatusBarText = "The first available board has been selected."
            End If

            SketchEditor.SelectedBoardIndex = index

            Dim b = SketchEditor.SelectedBoard
            Me.DefaultBoard = b
            ' Clearing BuilderWrapper drops any builder held for the previous board.
            Me.BuilderWrapper = Nothing
            ' UI notification failures are swallowed so the project update below still runs.
            Try
                Me.OnQueryUICurrentBoardChanged(b)
                Me.OnQueryUICurrentBoardDebugOptionsChanged(b)
            Catch ex As Exception

            End Try

            Try
                Dim project As EnvDTE.Project = Nothing
                ' The active project wins over the startup project when both are sketch projects;
                ' with neither, the board stays selected but no project is touched.
                If IsSketchProject(ActiveProject) Then
                    project = CType(ActiveProject, EnvDTE.Project)
                ElseIf IsSketchProject(StartupOrActiveProject) Then
                    project = CType(StartupOrActiveProject, EnvDTE.Project)
                End If
                If project Is Nothing Then Exit Sub
                If Not b Is Nothing Then : SetProjectBoardProperties(project, b) : End If

                If IsShowingLinkedFiles(project) Then
                    ShowAllExtraFiles(project)
                End If
                ' Marks IntelliSense data for refresh because the project's board properties may
                ' have changed.
                ProjectIntelliRefreshRequired = True
            Catch ex As Exception

            End Try

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Mirrors the subfolder tree of arduinoFolder as folder items under pi, adding C/C++ files at
    ''' each level. A top-level call resets SourceShortCutLevel to 0; nested calls stop once it
    ''' reaches IDEMaxCoreShortCutLevels. With a limit of 2, the root's subfolders and their
    ''' subfolders are added, but the next level down is not.
    ''' </summary>
    Public Sub AddSourcesRecurring(ByVal pi As ProjectItem, ByVal arduinoFolder As DirectoryInfo, ByVal link As Boolean, ByVal localFolderPath As String, Optional ByVal isSubFolder As Boolean = False)
        If Not isSubFolder Then
            SourceShortCutLevel = 0
        Else
            If SourceShortCutLevel >= AppSettings.IDEMaxCoreShortCutLevels Then
                SetStatusbarMessage("The max source folder level was reached. Some sources will not be shown (see 'tools>options>visual micro>ide>show/hide core max levels' for more info)")
                UIYield()
                ' This exit comes before the increment, so the counter is not changed on this
                ' path.
                Exit Sub
            End If
        End If

        SourceShortCutLevel += 1
        Try
            For Each item As DirectoryInfo In arduinoFolder.GetDirectories()
                ' Folder names containing a dot, such as ".git", are skipped along with everything
                ' beneath them.
                If item.Name.IndexOf(".") = -1 Then
                    Dim strPath As String = Path.Combine(localFolderPath, item.Name)
                    ' In copy mode the matching local folder is created; a failure here is
                    ' ignored.
                    If Not link Then
                        Try
                            If Not Directory.Exists(strPath) Then : Directory.CreateDirectory(strPath) : End If
                        Catch ex As Exception
                        End Try
                    End If

                    Dim piSub As EnvDTE.ProjectItem = Nothing
                    ' Item throws when the folder item is missing; piSub then stays Nothing and is
                    ' added below.
                    Try
                        piSub = pi.ProjectItems.Item(item.Name)
                    Catch ex As Exception
                    End Try

                    If piSub Is Nothing Then
                        piSub = pi.ProjectItems.AddFolder(item.Name, EnvDTE.Constants.vsProjectItemKindPhysicalFolder)
                        UIYield()
                    End If


                    For Each fi As FileInfo In item.GetFiles("*.*")
                        ' The semicolon delimiters force a whole-extension match, so ".h" matches
                        ' but ".hp" does not. Files already on disk in the item's folder
                        ' (FileNames(0)) are skipped.
                        If ";.cpp;.c;.h;.hh;.hpp;".IndexOf(";" & fi.Extension.ToLower & ";") <> -1 AndAlso Not (File.Exists(Path.Combine(piSub.FileNames(0), fi.Name))) Then
                            SetStatusbarMessage("Adding temporary link : " & fi.FullName)

                            ' Link mode adds the original file but skips .c files. Copy mode adds
                            ' the matching path under strPath; this method creates folders there
                            ' but copies no files.
                            If link Then
                                If fi.Extension.ToLower = ".c" Then
                                    Continue For
                                End If

                                piSub.ProjectItems.AddFromFile(fi.FullName)

                            Else
                                piSub.ProjectItems.AddFromFile(fi.FullName.Replace(item.FullName, strPath))

                            End If
                            UIYield()
                        End If
                    Next
                    ' Recursing with isSubFolder True makes the depth limit apply to the child.
                    AddSourcesRecurring(piSub, New DirectoryInfo(item.FullName), link, strPath, True)
                End If
            Next
        Catch ex As Exception

        End Try
        ' The decrement restores the depth for sibling folders, and it also runs when an error was
        ' swallowed above.
        SourceShortCutLevel -= 1

    End Sub


    ''' <summary>
    ''' Runs only when src\_micro-api\core is absent from the sketch folder, so an existing import
    ''' is never refreshed here. Directories are created before files are copied, so every File.Copy
    ''' target folder exists. The board's variant folder is then copied, and the result is added to
    ''' the project under the nickname "_micro-api".
    ''' </summary>
    Friend Sub ImportBoardCoreIntoProject(ByVal oProject As Object)
        Dim sourcePath As String = SketchEditor.getBoardPreferences().CoreFolder
        Dim targetPath As String = Path.Combine(SketchEditor.SketchPath, "src\_micro-api\core")

        If Not Directory.Exists(targetPath) Then

            If (Not System.IO.Directory.Exists(targetPath)) Then
                System.IO.Directory.CreateDirectory(targetPath)
            End If


            For Each item As String In Directory.GetDirectories(sourcePath, "*", SearchOption.AllDirectories)
                ' Target paths are built by replacing the source root text with the target root.
                Dim targetfolder As String = item.Replace(sourcePath, targetPath)
                If Not Directory.Exists(targetfolder) Then : Directory.CreateDirectory(targetfolder) : End If
            Next

            For Each item As String In Directory.GetFiles(sourcePath, "*.*", SearchOption.AllDirectories)
                Dim targetFile As String = item.Replace(sourcePath, targetPath)
                ' Overwrite is off; the target tree was created empty just above.
                File.Copy(item, targetFile, False)
            Next


            If SketchEditor.getBoardPreferences().HasVariant Then
                Dim boardVariantName As String = System.IO.Path.GetFileNameWithoutExtension(SketchEditor.getBoardPreferences().boardVariantFullPath)
                ' The parent of the board's variant path is copied, so the whole variants
                ' directory goes into src\_micro-api\variants, not only this board's variant.
                Dim sourcePath2 As String = New DirectoryInfo(SketchEditor.getBoardPreferences().boardVariantFullPath).Parent.FullName

                Dim targetPath2 As String = Path.Combine(SketchEditor.SketchPath, "src\_micro-api\variants")
                If (Not System.IO.Directory.Exists(targetPath2)) Then
                    System.IO.Directory.CreateDirectory(targetPath2)
                End If


                For Each item As String In Directory.GetFiles(sourcePath2, "*.*", SearchOption.AllDirectories)
                    Dim targetFile As String = item.Replace(sourcePath2, targetPath2)
                    ' There is no separate directory pass for variants, so each file's folder is
                    ' created as needed.
                    If (Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(targetFile))) Then
                        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(targetFile))
                    End If
                    File.Copy(item, targetFile, False)
                Next
            End If
            ' The message stays on the status bar while the core is added and is cleared
            ' afterwards.
            SetStatusbarMessage("Visual Micro is creating or loading a shared core", False, False, 0, 0, 0)

            AddBoardCoreToProject(oProject, SketchEditor.getBoardPreferences(), True, "_micro-api", False, False)
            SetStatusbarMessage("", False, False, 0, 0, 0)

        End If
    End Sub


    ''' <summary>
    ''' Matches FullName case-insensitively against the top-level entries of Solution.Projects and
    ''' returns Nothing when none match.
    ''' </summary>
    Friend Function GetDTEProject(ByVal projFullName As String) As EnvDTE.Project
        For Each j As Object In _applicationObject.Solution.Projects
            If j.FullName.ToLower() = projFullName.ToLower() Then
                Return j
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the board core as a "core" folder item. In shared-project mode it creates a
    ''' per-platform shared project, references it from oProject, and then fills that shared project
    ''' instead of oProject. Otherwise it works under src\&lt;nickName&gt; in oProject. Files are
    ''' added only when forceShowExtraFilesFlag ends up True.
    ''' </summary>
    Friend Sub AddBoardCoreToProjectV2(ByVal oProject As Object, ByVal oBoard As Board, Optional ByVal forceShowExtraFiles As Boolean = False, Optional ByVal nickName As String = "_micro-api-readonly", Optional ByVal linkFiles As Boolean = True, Optional ByVal incLibFolder As Boolean = True)

        If oProject Is Nothing OrElse oBoard Is Nothing Then Exit Sub

        Dim corePath = oBoard.CoreFolder

        Dim originalPath As String = oBoard.CoreFolder
        ' The shared-projects mode is read once so the whole call uses the same mode.
        Dim currentSharedProjects As Boolean = useSharedProjectsForHiddenExternalFiles


        Dim f As New FileInfo(oProject.FullName)
        Dim strOrigProjectDir As String = f.DirectoryName

        If currentSharedProjects Then
            Dim sAddProjectPath As String = AppSettings.ReadonlyPlatformProjectsFolderName & "\" & oBoard.TargetPlatform.Name
            ' The name is built as <package>.<platform>.<version> followed by the configured
            ' suffix.
            Dim projectName As String = oBoard.TargetPackage.Name & "." & oBoard.TargetPlatform.Name & "." & oBoard.[get]("version") & AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix


            Dim targetprojpath As String = PlatformProjectHelper.CreateSharedProjectForPlatform(oBoard, sAddProjectPath & "\cores", oBoard.[get]("build.core.path"), Nothing, True, projectName)

            ' When oProject already references a project whose label carries the override suffix,
            ' the method ends without adding the shared project.
            If VCProjectReferencesLabelNameAlreadyExists(oProject, AppSettings.OverridePlatformCoreProjectNameSuffix) Then
                Exit Sub
            End If


            Dim p As EnvDTE.Project = Nothing
            Dim reset As Boolean = False
            ' Adding into the nested solution folder can fail; reset then records that p must not
            ' be filled later.
            Try
                p = SolutionFolderHelper.SolutionFolderGetOrCreateAsSolutionFolder(AppSettings.DynamicallyCreatedPlatformProjectsSolutionFolderName & "\" & oBoard.TargetPackage.Name & "\" & oBoard.TargetPlatform.Name).AddFromFile(targetprojpath)
            Catch ex As Exception
                reset = True
            End Try

            ' Falls back to finding an already loaded project by its path.
            If p Is Nothing Then
                p = GetDTEProject(targetprojpath)
            End If

            ' The old dynamic core reference is replaced by the shared project reference even when
            ' the add failed; in that case the method ends right after.
            VCProjectReferencesRemoveDynamicCore(oProject)
            VCProjectReferencesAddSharedProject(oProject, targetprojpath)

            If reset Then
                Exit Sub
            End If


            ' From here on oProject is the shared project itself.
            oProject = p

        End If


        'see also http://msdn.microsoft.com/en-us/library/ms165370.aspx

        Try
            ' Removes any existing "_core" item; when it is missing, Item throws and the error is
            ' ignored.
            Dim coreItemO As ProjectItem = oProject.ProjectItems.Item("_core")
            If Not coreItemO Is Nothing Then

                coreItemO.Remove()

            End If

        Catch ex As Exception

        End Try

        Dim arduinoFolderCore As Object = Nothing

        Dim strproj As String = oProject.FullName
        Dim f2 As FileInfo = New FileInfo(strproj)
        Dim strHintPath As DirectoryInfo = f2.Directory

        Dim forceShowExtraFilesFlag = forceShowExtraFiles


        ' When the caller does not force it, link mode follows IsShowingAllFiles, and copy mode
        ' fills the folder only if the imported core is not already shown.
        If Not forceShowExtraFiles Then
            If linkFiles Then
                forceShowExtraFilesFlag = IsShowingAllFiles(oProject)
            Else
                If IsShowingImportedCore(oProject) Then
                    forceShowExtraFilesFlag = False
                Else
                    forceShowExtraFilesFlag = True

                End If
            End If
        End If

        ' This is where copy-mode items point, under the project's own folder.
        Dim targetPath As String = Path.Combine(strHintPath.FullName, "src\" & nickName & "\core")

        Dim arduinoFolder As ProjectItem

        If Not currentSharedProjects Then
            Try
                arduinoFolder = oProject.ProjectItems.Item("src")
            Catch ex As Exception
            End Try
            ' If adding "src" gives no item, pending UI messages are processed and the lookup is
            ' tried once more before giving up.
            If arduinoFolder Is Nothing Then
                Try
                    arduinoFolder = oProject.ProjectItems.AddFolder("src", EnvDTE.Constants.vsProjectItemKindPhysicalFolder)
                Catch ex As Exception
                End Try
                System.Windows.Forms.Application.DoEvents()
                If arduinoFolder Is Nothing Then
                    arduinoFolder = oProject.ProjectItems.Item("src")
                End If
            End If

            If arduinoFolder Is Nothing Then Exit Sub

            Try
                arduinoFolderCore = arduinoFolder.ProjectItems.Item(nickName)
            Catch ex As Exception
            End Try

            ' In link mode an existing nickName folder is removed and rebuilt so old links go
            ' away; in copy mode it is reused.
            If Not arduinoFolderCore Is Nothing And linkFiles Then

                arduinoFolderCore.Remove()
                arduinoFolderCore = Nothing

            End If


            Try
                If arduinoFolderCore Is Nothing Then
                    arduinoFolderCore = arduinoFolder.ProjectItems.AddFolder(nickName, EnvDTE.Constants.vsProjectItemKindPhysicalFolder)
                End If
            Catch ex As Exception
                MsgBox("Unable to add and arduino 'virtual folder' to this project. Unsupported in this IDE" & vbNewLine & vbNewLine & ex.StackTrace, , TORVEZA_AppShortTitle)
                Exit Sub

            End Try

            If arduinoFolderCore Is Nothing Then Exit Sub
        Else
            ' In shared mode the project root takes the place of the nickName folder, so "core"
            ' sits at the project root.
            arduinoFolderCore = oProject
        End If

        Dim realCore As ProjectItem = Nothing
        Try
            realCore = arduinoFolderCore.ProjectItems.Item("core")
        Catch ex As Exception
        End Try
        If realCore Is Nothing Then
            realCore = arduinoFolderCore.ProjectItems.AddFolder("core", EnvDTE.Constants.vsProjectItemKindPhysicalFolder)
        End If


        Dim origCore As ProjectItem = Nothing


        origCore = realCore


        ' When the flag is False, the core folder item exists but stays empty.
        If forceShowExtraFilesFlag Then


            Try
                'we are going to create a link to the shared sources
                If Not Directory.Exists(strHintPath.FullName & "\src") AndAlso Not linkFiles Then
                    Directory.CreateDirectory(strHintPath.FullName & "\src")
                End If


            Catch ex As Exception
                MsgBox("Unable to add 'virtual folder' to this project. Unsupported in this IDE" & vbNewLine & vbNewLine & ex.StackTrace, , TORVEZA_AppShortTitle)
                Exit Sub
            End Try

            Dim fullPath As String = Path.Combine(strHintPath.FullName, "src\" & nickName)
            If (Not System.IO.Directory.Exists(fullPath)) AndAlso Not linkFiles Then
                System.IO.Directory.CreateDirectory(fullPath)
            End If


            If Not linkFiles Then

                If (Not System.IO.Directory.Exists(targetPath)) Then
                    System.IO.Directory.CreateDirectory(targetPath)
                End If
            End If

            UIYield()


            Dim di As New DirectoryInfo(originalPath)


            ' Only the core's top-level files are handled here; subfolders go through
            ' AddSourcesRecurring below. This list also accepts ".s" files.
            For Each fi As FileInfo In di.GetFiles("*.*")
                If ";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" & fi.Extension.ToLower() & ";") <> -1 Then
                    If linkFiles Then
                        SetStatusbarMessage("Adding temporary link: " & fi.FullName, False, False, 0, 0, 0)


                        ' In link mode, .c files are skipped unless ToggleHidden_Files_C is True.
                        If fi.Extension.ToLower = ".c" And AppSettings.ToggleHidden_Files_C = False Then
                            Continue For
                        End If


                        Try
                            origCore.ProjectItems.AddFromFile(fi.FullName)
                        Catch ex As Exception
                            builderMessage("Unable to add core file '" & fi.Name & "' to this project" & vbCrLf & ex.Message)
                        End Try

                    Else

                        Try
                            ' Copy mode adds the matching path under targetPath; a failure for one
                            ' file is reported and the loop goes on.
                            origCore.ProjectItems.AddFromFile(fi.FullName.Replace(di.FullName, targetPath))
                        Catch ex As Exception
                            builderMessage("Unable to add core file '" & fi.Name & "' to this project" & vbCrLf & ex.Message)
                        End Try

                    End If
                End If
            Next
            UIYield()
            ' A top-level call, so the depth counter starts again at 0.
            AddSourcesRecurring(origCore, New DirectoryInfo(originalPath), linkFiles, targetPath)

            Try
                ' Collapsing the folder in the IDE is cosmetic, so any failure is ignored.
                SolutionCollapse(origCore)
            Catch ex As Exception

            End Try

        End If
    End Sub
End Class
