' Brings an Arduino board's core and variant sources into a Visual Studio project through the
' EnvDTE automation model. ImportBoardCoreIntoProject copies the core and variant folders under
' the sketch's src\_micro-api once, then calls AddBoardCoreToProject in copy mode so the virtual
' folders point at those copies. AddBoardCoreToProject and AddBoardCoreToProjectV2 build the same
' src\<nickName>\core virtual-folder tree, either linking the board's own files in place or
' pointing at copies under the project folder. V2 can instead place the core in a shared
' per-platform project that the sketch project references, and it uses GetDTEProject to find that
' project when adding it returns nothing.
Option Explicit On

Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.Visual.Studio.Arduino.AddInPackage
Imports Visual.Micro.Visual.Studio.Arduino.AddInPackage.AllCommands
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.MicroProjectAPI

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Used as the title of the message boxes raised below when a virtual folder cannot be added.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Sketchworks"

#Region "Project item manipulation"

#Region "Core"

    ''' <summary>
    ''' Acts only when src\_micro-api\core is absent under the sketch, so a core imported earlier is
    ''' never refreshed or re-added here; removing that folder is what triggers a fresh import.
    ''' oProject is passed straight through to AddBoardCoreToProject.
    ''' </summary>
    Friend Sub ImportBoardCoreIntoProject(oProject As Object)

        Dim importPath = SketchEditor.getBoardPreferences.CoreFolder
        Dim projectCoreFolder As String = Path.Combine(SketchEditor.SketchPath, "src\_micro-api\core")
        If Not Directory.Exists(projectCoreFolder) Then
            If Not Directory.Exists(projectCoreFolder) Then
                If Not Directory.Exists(projectCoreFolder) Then
                    Directory.CreateDirectory(projectCoreFolder)
                End If
            End If
            ' Subfolders are recreated first so each File.Copy below has a destination directory.
            ' Each target is formed by replacing the board core path text with the project core
            ' folder, e.g. C:\cores\avr\sub becomes <sketch>\src\_micro-api\core\sub.
            For Each d In Directory.GetDirectories(importPath, "*", SearchOption.AllDirectories)
                Dim target = d.Replace(importPath, projectCoreFolder)
                If Not Directory.Exists(target) Then
                    Directory.CreateDirectory(target)
                End If
            Next
            For Each sourceFile In Directory.GetFiles(importPath, "*.*", SearchOption.AllDirectories)
                Dim target = sourceFile.Replace(importPath, projectCoreFolder)
                ' Overwrite is off, so a clash would throw out of the method; the destination tree
                ' was created empty just above.
                File.Copy(sourceFile, target, False)
            Next

            If SketchEditor.getBoardPreferences.HasVariant Then
                Dim boardVariantFullPath = SketchEditor.getBoardPreferences.boardVariantFullPath

                ' Takes the last segment of the variant path with any trailing '.xxx' dropped,
                ' e.g. ...\variants\standard gives 'standard'.
                Dim VariantName = Path.GetFileNameWithoutExtension(SketchEditor.getBoardPreferences.boardVariantFullPath)
                Dim projectBoardvariantFolder As String = Path.Combine(SketchEditor.SketchPath, "src\_micro-api\variants\" + VariantName)
                If Not Directory.Exists(projectBoardvariantFolder) Then
                    Directory.CreateDirectory(projectBoardvariantFolder)
                End If
                ' Unlike the core copy, directories here are created per file, from each target's
                ' parent path.
                For Each sourceFile In Directory.GetFiles(boardVariantFullPath, "*.*", SearchOption.AllDirectories)
                    Dim target = sourceFile.Replace(boardVariantFullPath, projectBoardvariantFolder)
                    If Not Directory.Exists(Path.GetDirectoryName(target)) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                    End If
                    File.Copy(sourceFile, target, False)
                Next
            End If

            SetStatusbarMessage("Sketchworks is creating or loading a shared core", False, False, 0, 0, 0)
            ' Copy mode: forceShowExtraFiles True, nickName '_micro-api' and linkFiles False make
            ' the virtual folders reference the files just copied rather than the board's
            ' originals.
            AddBoardCoreToProject(oProject, SketchEditor.getBoardPreferences, True, "_micro-api", False, False)
            SetStatusbarMessage("", False, False, 0, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Compares full paths case-insensitively through ToLower and returns the first loaded project
    ''' that matches, or Nothing when none does.
    ''' </summary>
    Friend Function GetDTEProject(projFullName As String) As EnvDTE.Project
        For Each p In _applicationObject.Solution.Projects
            If p.FullName.ToLower = projFullName.ToLower() Then
                Return p
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the core virtual folders like AddBoardCoreToProject but for the core only, with no
    ''' variants. When useSharedProjectsForHiddenExternalFiles is on, the core goes into a
    ''' per-platform shared project that oProject references, and oProject is then swapped for that
    ''' project so the folder work below targets it instead of the sketch.
    ''' </summary>
    Friend Sub AddBoardCoreToProjectV2(oProject As Object, oBoard As TorneZaAPI.Board, Optional forceShowExtraFiles As Boolean = False, Optional nickName As String = "_micro-api-readonly", Optional linkFiles As Boolean = True, Optional incLibFolder As Boolean = True)
        If oProject Is Nothing Then Return
        If oBoard Is Nothing Then Return

        Dim coreFolder = oBoard.CoreFolder
        Dim importPath = oBoard.CoreFolder
        Dim useShared As Boolean = Me.useSharedProjectsForHiddenExternalFiles

        Dim f = New IO.FileInfo(oProject.FullName)
        Dim projectfolder = f.DirectoryName

        If (useShared) Then

            Dim targetFolder = AppSettings.ReadonlyPlatformProjectsFolderName + "\" + oBoard.TargetPlatform.Name
            ' The project file name joins package, platform and the board's 'version' value with a
            ' suffix, e.g. 'arduino', 'avr' and '1.8.6' give 'arduino.avr.1.8.6' plus the suffix,
            ' so each platform version gets its own shared project.
            Dim projNFile = oBoard.TargetPackage.Name + "." + oBoard.TargetPlatform.Name + "." + oBoard.[get]("version") + AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix

            Dim coreProjectFullname = PlatformProjectHelper.CreateSharedProjectForPlatform(oBoard, targetFolder + "\cores", oBoard.[get]("build.core.path"), Nothing, True, projNFile)

            ' A reference whose label carries the override core suffix takes precedence: the
            ' method stops before touching references or project items.
            If VCProjectReferencesLabelNameAlreadyExists(oProject, AppSettings.OverridePlatformCoreProjectNameSuffix) Then
                Return
            End If


            Dim coreproj As EnvDTE.Project = Nothing
            Dim error1 = False
            Try
                ' Places the project under a solution folder path of package then platform. A
                ' failure is only remembered here, because the references are still updated below.
                coreproj = SolutionFolderHelper.SolutionFolderGetOrCreateAsSolutionFolder(AppSettings.DynamicallyCreatedPlatformProjectsSolutionFolderName + "\" + oBoard.TargetPackage.Name + "\" + oBoard.TargetPlatform.Name).AddFromFile(coreProjectFullname)

            Catch ex As Exception
                error1 = True
            End Try
            ' When adding gave no project, falls back to a project already loaded from the same
            ' file.
            If coreproj Is Nothing Then
                Dim proj = GetDTEProject(coreProjectFullname)
                coreproj = proj

            End If

            ' 1. Remove all prexisting Core references even if not pointing right place. fix mistakes of past
            VCProjectReferencesRemoveDynamicCore(oProject)

            ' 2. Add in the core Project reference
            VCProjectReferencesAddSharedProject(oProject, coreProjectFullname)
            ' After a failed add the reference is in place, but no item tree is built.
            If error1 Then
                Return
            End If
            ' From here oProject is the shared core project, so 'core' is created at its root and
            ' showExtra is judged on it.
            oProject = coreproj
        End If

        Try
            ' Removes a '_core' item left at the project root; a failed lookup is swallowed by the
            ' empty catch.
            Dim legacyproj As EnvDTE.ProjectItem = oProject.ProjectItems.Item("_core")
            If legacyproj IsNot Nothing Then
                legacyproj.Remove()
            End If
        Catch ex As Exception

        End Try


        Dim fldr As ProjectItem = Nothing
        Dim Folder8 As Object = Nothing
        Dim pieCore As ProjectItem = Nothing
        Dim projectFullName As String = oProject.FullName
        Dim projectFI = New IO.FileInfo(projectFullName)
        Dim projectDI = projectFI.Directory
        ' showExtra decides whether any files are added. It is True when forced; otherwise in link
        ' mode it follows IsShowingAllFiles, and in copy mode it is False only when
        ' IsShowingImportedCore reports the imported core already shown.
        Dim showExtra = forceShowExtraFiles
        If (Not forceShowExtraFiles) Then
            If linkFiles Then
                showExtra = IsShowingAllFiles(oProject)
            Else
                If IsShowingImportedCore(oProject) Then
                    showExtra = False
                Else
                    showExtra = True
                End If
            End If
        End If
        ' Copy-mode destination for core files, e.g. <project folder>\src\_micro-api-readonly\core
        ' with the default nickName.
        Dim targetRootPath = System.IO.Path.Combine(projectDI.FullName, "src\" + nickName + "\core")

        'issue - the src and (_api-folder ) are no longer virtual when using (shared projects)
        'if using a shared project dont create folders or add files do that in the shared project
        If Not useShared Then
            Try
                fldr = oProject.ProjectItems.Item("src")
            Catch ex As Exception

            End Try
            If fldr Is Nothing Then
                Try
                    fldr = oProject.ProjectItems.AddFolder("src", Constants.vsProjectItemKindVirtualFolder)
                Catch ex As Exception

                End Try
                ' Lets the IDE process pending work before the lookup is retried once; if 'src' is
                ' still missing the method gives up.
                Application.DoEvents()
                If fldr Is Nothing Then
                    fldr = oProject.ProjectItems.Item("src")
                End If
            End If
            If fldr Is Nothing Then Return

            Try
                Folder8 = fldr.ProjectItems.Item(nickName)
            Catch ex As Exception

            End Try
            ' In link mode an existing nickName folder is dropped so the links are rebuilt from
            ' the current board; in copy mode it is kept and reused.
            If Not Folder8 Is Nothing And linkFiles Then
                Folder8.Remove()
                Folder8 = Nothing

            End If

            Try
                If Folder8 Is Nothing Then Folder8 = fldr.ProjectItems.AddFolder(nickName, Constants.vsProjectItemKindVirtualFolder)
            Catch ex As Exception
                MsgBox("Unable to add and arduino 'virtual folder' to this project. Unsupported in this IDE" + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.ApplicationModal, TORVEZA_AppShortTitle)
                Return
            End Try

            If Folder8 Is Nothing Then Return
        Else
            ' Shared mode: the shared project itself becomes the parent of 'core'.
            Folder8 = oProject
        End If
        Try
            pieCore = Folder8.ProjectItems.Item("core")
        Catch ex As Exception

        End Try
        If pieCore Is Nothing Then pieCore = Folder8.ProjectItems.AddFolder("core", Constants.vsProjectItemKindVirtualFolder)

        Dim Folder9 As ProjectItem = Nothing
        Folder9 = pieCore

        If showExtra Then
            Try
                ' Physical folders are created only in copy mode; link mode references the board
                ' files where they are.
                If Not Directory.Exists(projectDI.FullName + "\src") Then
                    If Not linkFiles Then
                        Directory.CreateDirectory(projectDI.FullName + "\src")
                    End If

                End If
            Catch ex As Exception
                MsgBox("Unable to add 'virtual folder' to this project. Unsupported in this IDE" + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.ApplicationModal, TORVEZA_AppShortTitle)
                Return
            End Try
            Dim sourcePathFolder As String = Path.Combine(projectDI.FullName, "src\" + nickName)
            If Not Directory.Exists(sourcePathFolder) Then
                If Not linkFiles Then
                    Directory.CreateDirectory(sourcePathFolder)
                End If
            End If
            If Not linkFiles Then
                If Not Directory.Exists(targetRootPath) Then
                    Directory.CreateDirectory(targetRootPath)
                End If
            End If
            Application.DoEvents()
            Task.Yield()

            Dim di = New DirectoryInfo(importPath)
            For Each f In di.GetFiles("*.*")
                ' Extension filter by delimited search: 'main.CPP' gives ';.cpp;', which is found,
                ' while a file with no extension gives ';;', which is not. Only top-level files of
                ' the core folder are handled in this loop.
                If (";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" + f.Extension.ToLower() + ";") <> -1) Then
                    If linkFiles Then
                        SetStatusbarMessage("Adding temporary link: " + f.FullName, False, False, 0, 0, 0)
                        ' .c files are linked only when ToggleHidden_Files_C is set; other listed
                        ' extensions are always linked.
                        If Not (f.Extension.ToLower = ".c" And AppSettings.ToggleHidden_Files_C = False) Then
                            Folder9.ProjectItems.AddFromFile(f.FullName)
                        End If
                    Else
                        ' Copy mode adds the mirrored path, e.g. C:\core\wiring.c becomes
                        ' <project>\src\<nickName>\core\wiring.c, which for nickName '_micro-api'
                        ' is where ImportBoardCoreIntoProject put the copy.
                        Folder9.ProjectItems.AddFromFile(f.FullName.Replace(di.FullName, targetRootPath))
                    End If
                End If
            Next

            Application.DoEvents()
            Task.Yield()
            ' Nested core subfolders are handed to AddSourcesRecurring with the same mode and
            ' target root.
            AddSourcesRecurring(Folder9, New DirectoryInfo(importPath), linkFiles, targetRootPath, False)
            Try
                ' Collapsing the folder in Solution Explorer is cosmetic, so failures are ignored.
                SolutionCollapse(Folder9)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds src\&lt;nickName&gt;\core and, for boards with a variant,
    ''' src\&lt;nickName&gt;\variants as virtual folders in oProject, then fills them only when
    ''' showExtra holds. The same link and copy modes apply as in AddBoardCoreToProjectV2.
    ''' </summary>
    Friend Sub AddBoardCoreToProject(oProject As Object, oBoard As TorneZaAPI.Board, Optional forceShowExtraFiles As Boolean = False, Optional nickName As String = "_micro-api-readonly", Optional linkFiles As Boolean = True, Optional incLibFolder As Boolean = True)
        If oProject Is Nothing Then Return
        If oBoard Is Nothing Then Return

        Dim coreFolder = oBoard.CoreFolder
        Dim importPath = oBoard.CoreFolder

        Try
            Dim legacyproj As EnvDTE.ProjectItem = oProject.ProjectItems.Item("_core")
            If legacyproj IsNot Nothing Then
                legacyproj.Remove()
            End If
        Catch ex As Exception

        End Try

        Dim fldr As ProjectItem = Nothing
        Dim Folder8 As ProjectItem = Nothing
        Dim pieCore As ProjectItem = Nothing
        Dim pieVariant As ProjectItem = Nothing

        Dim projectFullName As String = oProject.FullName
        Dim projectFI = New IO.FileInfo(projectFullName)
        Dim projectDI = projectFI.Directory
        Dim showExtra = forceShowExtraFiles
        If (Not forceShowExtraFiles) Then
            If linkFiles Then
                showExtra = IsShowingAllFiles(oProject)
            Else
                If IsShowingImportedCore(oProject) Then
                    showExtra = False
                Else
                    showExtra = True
                End If
            End If
        End If
        Dim targetRootPath = System.IO.Path.Combine(projectDI.FullName, "src\" + nickName + "\core")
        Dim targetVariantName As String = ""
        Dim targetVariantRootPath As String = ""
        ' A variant destination is set only when the board gives a variant path; its folder is the
        ' variant directory's name, e.g. ...\variants\standard gives
        ' src\<nickName>\variants\standard.
        If Not String.IsNullOrEmpty(oBoard.boardVariantFullPath) Then
            targetVariantName = New DirectoryInfo(oBoard.boardVariantFullPath).Name
            targetVariantRootPath = System.IO.Path.Combine(projectDI.FullName, "src\" + nickName + "\variants\" + targetVariantName)
        End If
        Try
            fldr = oProject.ProjectItems.Item("src")
        Catch ex As Exception

        End Try
        If fldr Is Nothing Then
            Try
                fldr = oProject.ProjectItems.AddFolder("src", Constants.vsProjectItemKindVirtualFolder)
            Catch ex As Exception

            End Try
            Application.DoEvents()
            If fldr Is Nothing Then
                fldr = oProject.ProjectItems.Item("src")
            End If
        End If


        If Not fldr Is Nothing Then
            Try
                Folder8 = fldr.ProjectItems.Item(nickName)
            Catch ex As Exception

            End Try
            ' In link mode an existing nickName folder is removed and rebuilt; in copy mode it is
            ' reused.
            If Not Folder8 Is Nothing And linkFiles Then
                Folder8.Remove()
                Folder8 = Nothing

            End If

            Try
                If Folder8 Is Nothing Then Folder8 = fldr.ProjectItems.AddFolder(nickName, Constants.vsProjectItemKindVirtualFolder)
            Catch ex As Exception
                MsgBox("Unable to add and arduino 'virtual folder' to this project. Unsupported in this IDE" + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.ApplicationModal, TORVEZA_AppShortTitle)
                Return
            End Try

            If Not Folder8 Is Nothing Then
                Try
                    pieCore = Folder8.ProjectItems.Item("core")
                Catch ex As Exception

                End Try
                If pieCore Is Nothing Then pieCore = Folder8.ProjectItems.AddFolder("core", Constants.vsProjectItemKindVirtualFolder)
                ' 'variants' is created only for boards with a variant. Otherwise pieVariant stays
                ' Nothing, and it is used below only under the same HasVariant test.
                If oBoard.HasVariant Then
                    Try
                        pieVariant = Folder8.ProjectItems.Item("variants")
                    Catch ex As Exception

                    End Try
                    If pieVariant Is Nothing Then pieVariant = Folder8.ProjectItems.AddFolder("variants", Constants.vsProjectItemKindVirtualFolder)
                End If
                Dim Folder9 As ProjectItem = Nothing
                Folder9 = pieCore
                If (oBoard.HasVariant) Then
                End If
                If showExtra Then
                    Try
                        If Not Directory.Exists(projectDI.FullName + "\src") Then
                            If Not linkFiles Then
                                Directory.CreateDirectory(projectDI.FullName + "\src")
                            End If

                        End If
                    Catch ex As Exception
                        MsgBox("Unable to add 'virtual folder' to this project. Unsupported in this IDE" + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.ApplicationModal, TORVEZA_AppShortTitle)
                        Return
                    End Try
                    If fldr Is Nothing Then
                        Return
                    End If

                    Dim sourcePathFolder As String = Path.Combine(projectDI.FullName, "src\" + nickName)
                    If Not Directory.Exists(sourcePathFolder) Then
                        If Not linkFiles Then
                            Directory.CreateDirectory(sourcePathFolder)
                        End If

                    End If
                    If Not linkFiles Then
                        If Not Directory.Exists(targetRootPath) Then
                            Directory.CreateDirectory(targetRootPath)
                        End If
                    End If
                    ' The variant destination folder is prepared only in copy mode.
                    If Not linkFiles Then
                        If oBoard.HasVariant Then

                            If Not Directory.Exists(targetVariantRootPath) Then
                                Directory.CreateDirectory(targetVariantRootPath)
                            End If
                        End If
                    End If

                    Dim di = New DirectoryInfo(importPath)
                    For Each f In di.GetFiles("*.*")
                        If (";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" + f.Extension.ToLower() + ";") <> -1) Then
                            If linkFiles Then
                                ' The core .c rule depends on ToggleHidden_Files_C; the variant
                                ' loop below has no such filter, so variant .c files are linked
                                ' regardless.
                                If Not (f.Extension.ToLower = ".c" And AppSettings.ToggleHidden_Files_C = False) Then
                                    pieCore.ProjectItems.AddFromFile(f.FullName)
                                End If
                            Else
                                pieCore.ProjectItems.AddFromFile(f.FullName.Replace(di.FullName, targetRootPath))

                            End If
                        End If
                    Next

                    Application.DoEvents()
                    Task.Yield()
                    Dim maxDepth = 0

                    'core files can be nested in a structure
                    AddSourcesRecurring(pieCore, New DirectoryInfo(importPath), linkFiles, targetRootPath, False)


                    Try
                        If Not oBoard Is Nothing Then
                            If oBoard.HasVariant Then
                                Try
                                    Dim info = New DirectoryInfo(oBoard.boardVariantFullPath)
                                    ' Variant files go flat into 'variants', with no per-variant
                                    ' subfolder and no recursion, and each failed add is skipped
                                    ' on its own. Copy mode points at targetVariantRootPath, where
                                    ' ImportBoardCoreIntoProject copies them.
                                    For Each f In info.GetFiles("*.*")
                                        If (";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" + f.Extension.ToLower() + ";") <> -1) Then
                                            Try
                                                If linkFiles Then
                                                    pieVariant.ProjectItems.AddFromFile(f.FullName)
                                                Else
                                                    pieVariant.ProjectItems.AddFromFile(f.FullName.Replace(info.FullName, targetVariantRootPath))
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Next

                                Catch ex As Exception
                                    ' Reached when reading the variant directory itself fails.
                                    MsgBox("Sketchworks was unable to add the boards variants sources")
                                End Try
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' Only the core folder is collapsed; the variants folder is left as it is.
                        SolutionCollapse(pieCore)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If

    End Sub
#End Region
#End Region

End Class
