Imports System.IO

Imports Microsoft.VisualStudio
Imports EnvDTE
Imports EnvDTE80
Imports EnvDTE90
Imports System
Imports System.Runtime.InteropServices.Marshal
Imports Extensibility
Imports System.Collections.Generic
Imports Microsoft.VisualStudio.CommandBars
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utilities
Imports Visual.Micro.VsPackage.Utilities
Imports VSLangProj
Imports VSLangProj2
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports EnvDTE100
Imports System.ComponentModel.Design
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports EnvDTE110
Imports Visual.Micro.ContentAPI
Imports Visual.Micro.TorneZaAPI.build
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.VsPackage.AppState
Imports Visual.Micro.VsPackage.ClipboardX
Imports Microsoft.VisualStudio.VCProjectEngine
Imports VCLangProj140
Imports VSLangProj90

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


#Region " events"

    ''' <summary>
    ''' Brings a sketch project in line with its sketch folder. It rebuilds for intellisense and
    ''' then, when enabled, drops items whose files are gone, retypes sketch sources and adds
    ''' compilable files found on disk. It does nothing for non-sketch or folder-only projects, or
    ''' when the intellisense build returns False.
    ''' </summary>
    Public Sub _EnsureSketchFilesInProject(ByVal oProject As Project, Optional ByVal SkipAlwaysIncludeProjectFolderSources As Boolean = False)

        If Not IsSketchProject(oProject) Then Return

        Dim hier As UIHierarchy = SolutionHierarchy()

        Try
            ' we do not want to add anything to content only folders or 1 build item whereby its the main
            ' .ino (which will be a copy), so exit if the project is not internal
            If GetTorveZaProjectNotCached(oProject).IsFolderOnly Then Exit Sub
        Catch ex As Exception
        End Try

        Dim builder As SketchBuilder = getNewSketchBuilder(oProject)
        Try
            ' need a rebuild otherwise multiple new projects wont have proper paths and include files
            If Not SketchEditor Is Nothing Then
                If Not SketchEditor.getBoardPreferences Is Nothing Then
                    Try
                        ' A False result ends the method before any item changes. An exception is
                        ' only written to the compiler output and the sync goes on.
                        If (Not builder.buildForIntellisenseOnly(True)) Then Exit Sub
                    Catch ex As Exception
                        Try
                            compilerMessage(ex.Message & vbCrLf)
                        Catch
                        End Try
                    End Try
                End If
            End If

            RefreshIntellisenseOfSketch(oProject, builder)

            ' Passing True for SkipAlwaysIncludeProjectFolderSources forces the item passes even
            ' when the setting is off. Exiting here or above leaves redraw untouched, since it is
            ' only suppressed on the next line.
            If Not SkipAlwaysIncludeProjectFolderSources AndAlso Not AppSettings.AlwaysIncludeProjectFolderSources Then Exit Sub

            ' Redraw stays suppressed through both passes and is turned back on at the end of the
            ' method. The Try blocks swallow exceptions, so that line is reached once this one has
            ' run.
            SolutionSupressRedraw(hier.UIHierarchyItems.Item(1), True)

            'Delete all the old non project sources
            Const Physical_File_Folder As String = "{6BB5F8EE-4483-11D3-8BCF-00C04F8EC28C}"
            ' enumerate folders in root folder

            For i As Integer = oProject.ProjectItems.Count To 1 Step -1
                ' The loop counts down from Count to 1 because removing the current item would
                ' shift the 1-based indices of items not yet visited. Errors are swallowed per
                ' item so one bad item does not stop the pass.
                Try
                    Dim folder As ProjectItem = oProject.ProjectItems.Item(i)
                    If folder.Kind.ToLower = Physical_File_Folder.ToLower Then
                        Dim fi As FileInfo
                        If folder.FileCount > 0 Then
                            fi = New FileInfo(folder.FileNames(VSArrayIndexStart))
                            If fi.Extension.ToLower = ".ino" Or fi.Extension.ToLower = ".pde" Or fi.Extension.ToLower = ".cpp" Or fi.Extension.ToLower = ".c" Or fi.Extension.ToLower = ".hpp" Or fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".hh" Or fi.Extension.ToLower = ".inc" Or fi.Extension.ToLower = ".s" Then
                                ' With the setting on, this skips a .cpp item whose lowercased
                                ' name differs from the primary file name. The extension is
                                ' matched in lowercase only. The skip comes before the existence
                                ' check, so such an item is neither removed nor retyped, even when
                                ' its file is gone.
                                If AppSettings.AlwaysIncludeProjectFolderSources AndAlso fi.Name.ToLower <> builder.primaryFile.Name And fi.Extension = ".cpp" And fi.Extension.ToLower <> ".ino" And fi.Extension.ToLower <> ".pde" Then
                                    Continue For
                                End If
                                If Not fi.Exists Then
                                    ' remove files which do not exist anymore
                                    folder.Remove()
                                Else
                                    ' remove non sketch sources cpp or non same name as ino (convert to to cpp?)
                                    If fi.Name.ToLower <> builder.primaryFile.Name And fi.Extension = ".cpp" Or fi.Extension.ToLower = ".ino" Or fi.Extension.ToLower = ".pde" Then
                                        ' and dont add .s - if the user adds a .s make sure is is copied to the local build folder.
                                        Try
                                            ' And binds tighter than Or in the test above, so this
                                            ' runs for every .ino/.pde and for .cpp items not
                                            ' named like the primary file. These become C++
                                            ' compile items so the sketch takes part in the build.
                                            If folder.Object.ItemType <> "ClCompile" Then
                                                folder.Object.ItemType = "ClCompile"
                                                folder.Object.FileType = eFileType.eFileTypeCppCode
                                            End If
                                            If fi.Extension.ToLower = ".ino" Or fi.Extension.ToLower = ".pde" Then
                                                If folder.Object.DeploymentContent = False Then
                                                    folder.Object.DeploymentContent = True
                                                End If

                                            End If
                                        Catch ex As Exception
                                        End Try

                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Top-level folders whose name starts with "." are not inspected.
                        If folder.Name.StartsWith(".") Then Continue For
                        ' enumerate files in folders
                        For Each file As ProjectItem In folder.ProjectItems
                            ' Only one level below each top-level folder is inspected, so items
                            ' nested deeper are neither removed nor retyped. At this level missing
                            ' files are removed, and only .ino/.pde are retyped.
                            If file.Kind = Physical_File_Folder Then
                                Dim fi As FileInfo
                                If file.FileCount > 0 Then
                                    fi = New FileInfo(file.FileNames(VSArrayIndexStart))
                                    If fi.Extension.ToLower = ".ino" Or fi.Extension.ToLower = ".pde" Or fi.Extension.ToLower = ".cpp" Or fi.Extension.ToLower = ".c" Or fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".hh" Or fi.Extension.ToLower = ".hpp" Or fi.Extension.ToLower = ".inc" Or fi.Extension.ToLower = ".s" Then
                                        If Not fi.Exists Then
                                            ' remove files which do not exist anymore
                                            file.Remove()
                                        Else
                                            ' remove non sketch sources
                                            If fi.Extension.ToLower = ".ino" Or fi.Extension.ToLower = ".pde" Then
                                                Try
                                                    Try
                                                        If file.Object.ItemType <> "ClCompile" Then
                                                            file.Object.ItemType = "ClCompile"
                                                            file.Object.FileType = eFileType.eFileTypeCppCode
                                                        End If
                                                        If file.Object.DeploymentContent = False Then
                                                            file.Object.DeploymentContent = True
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                Catch ex As Exception
                                                End Try
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Catch e As Exception
                    ' this api, downloaded through nuget methods for installing the addin is unstable.
                End Try
                ' Yields per item so the IDE stays responsive on long item lists.
                UIYield()
            Next
        Catch ex As Exception
            ' this api, downloaded through nuget methods for installing the addin is unstable.
        End Try

        ' enumerate all files in projects folder recursively and add all compilable files to build.
        Try
            ' Second pass: walks every file under the primary file's folder and adds those not yet
            ' in the project. The extension filter below is case-sensitive except for .s, so
            ' Util.CPP, for example, is never added. Any exception, such as an unreadable
            ' subfolder in GetFiles, ends the whole pass silently.
            Dim path As DirectoryInfo = builder.primaryFile.Directory
            Dim files As List(Of FileInfo) = New List(Of FileInfo)()
            files = New List(Of FileInfo)(path.GetFiles("*.*", SearchOption.AllDirectories))
            For Each file As FileInfo In files
                UIYield()
                Dim p As Boolean = False
                Dim sr As Boolean = False
                If Not AppSettings.AllowCompileAllSubfolders Then
                    If (file.DirectoryName.ToLower & "\src").IndexOf(String.Concat(path.FullName.ToLower, "\src")) = 0 Then
                        p = True
                    End If
                Else
                    ' Only the file's immediate folder name is tested. Files below a nested pch
                    ' folder still pass when their own folder has another name; files below any
                    ' dot folder are dropped by the ignored-folders test further down.
                    If Not (file.Directory.Name.StartsWith(".") Or file.Directory.Name.ToLower = "_vm" Or file.Directory.Name.ToLower = "pch") Then
                        p = True
                    End If
                End If

                ' always import the root directory
                If path.FullName = file.DirectoryName Then
                    sr = True
                End If

                If p = False And sr = False Then Continue For

                ' Sketch files (.ino/.pde) are only taken from the root directory, never from src
                ' or other subfolders.
                If file.Extension.ToLower = ".ino" Or file.Extension.ToLower = ".pde" Then
                    If Not sr Then Continue For
                End If

                ' do not include ignored folders
                If file.DirectoryName.Substring(path.FullName.Length).IndexOf("\.") > -1 OrElse file.Name.StartsWith(".") OrElse file.DirectoryName.ToLower.IndexOf("\__vm") > -1 OrElse file.DirectoryName.Substring(path.FullName.Length).ToLower = "\visual micro" OrElse file.DirectoryName.ToLower.IndexOf("\_micro-api") > -1 Then Continue For

                ' only include defined file extensions
                If file.Extension <> ".ino" And file.Extension <> ".pde" And file.Extension <> ".cpp" And file.Extension.ToLower <> ".s" And file.Extension <> ".c" And file.Extension <> ".inc" And file.Extension <> ".h" And file.Extension <> ".hh" And file.Extension <> ".hpp" Then Continue For

                ' let users know what we are processing
                SetStatusbarMessage(String.Concat("Validating sources match project: ", file.FullName), False, False, 0, 0, 0)
                UIYield()

                'OK now lets see if we need to manually add the file
                If FindProjectItem(oProject, file.FullName) Is Nothing Then
                    ' Every file added here, headers included, is set to a C++ compile item and to
                    ' deployment content.
                    Dim s1 As ProjectItem = oProject.ProjectItems.AddFromFile(file.FullName)
                    Try
                        Try
                            ' new sketches created using the "blank project" options dont add the slim .ino file to the build for some weird reason.
                            ' force it in there...
                            If s1.Object.ItemType <> "ClCompile" Then
                                s1.Object.ItemType = "ClCompile"
                                s1.Object.FileType = eFileType.eFileTypeCppCode
                            End If
                            If s1.Object.DeploymentContent = False Then
                                s1.Object.DeploymentContent = True
                            End If
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                    End Try
                End If
            Next
        Catch ex As Exception
        End Try

        ' SkipIntellisenseRefreshEvents is only reset here; the early returns above leave it as it
        ' was.
        SolutionSupressRedraw(hier.UIHierarchyItems.Item(1), False)
        SkipIntellisenseRefreshEvents = False

    End Sub
    ''' <summary>
    ''' Returns the first project whose name matches exactly, with case, or Nothing when no solution
    ''' is loaded.
    ''' </summary>
    Friend Function IsProjectNameOpen(ByVal pName As String) As Project
        If AppObject.Solution Is Nothing Then Return Nothing
        If AppObject.Solution.Projects Is Nothing Then Return Nothing

        Dim hier As EnvDTE.Projects = AppObject.Solution.Projects
        For Each oProject As Project In hier
            If oProject.Name = pName Then Return oProject
        Next

        Return Nothing
    End Function
 

    ''' <summary>
    ''' True only when src\_micro-api exists in the project; any exception from the lookups counts
    ''' as not showing.
    ''' </summary>
    Public Function IsShowingImportedFiles(oProject As EnvDTE.Project) As Boolean
        Try
            Dim src As EnvDTE.ProjectItem = oProject.ProjectItems.Item("src")
            If src Is Nothing Then Return False

            If Not src.ProjectItems.Item("_micro-api") Is Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function
    
    ''' <summary>
    ''' Copies the folder tree without overwriting, so existing files in toFolder are kept and only
    ''' missing ones are restored. It does nothing unless both folders exist. Paths map by text
    ''' replace: copying from C:\a to D:\b turns C:\a\x\y.h into D:\b\x\y.h.
    ''' </summary>
    Friend Sub FolderCopyCloneToLocalSource(ByVal fromFolder As String, ByVal toFolder As String)
        If Directory.Exists(fromFolder) AndAlso Directory.Exists(toFolder) Then
            Dim FolderNames As String() = Directory.GetDirectories(fromFolder, "*.*", SearchOption.AllDirectories)
            For Each s1 As String In FolderNames
                If Not Path.GetFileName(s1).StartsWith(".") Then
                    Dim s2 = s1.Replace(fromFolder, toFolder)
                    If Not Directory.Exists(s2) Then
                        Directory.CreateDirectory(s2)
                    End If
                End If
            Next

            Dim fileNames As String() = Directory.GetFiles(fromFolder, "*.*", SearchOption.AllDirectories)
            For Each s1 As String In fileNames
                ' Files whose own name starts with "." are not copied.
                If Not Path.GetFileName(s1).StartsWith(".") AndAlso Not Path.GetFileName(Path.GetDirectoryName(s1)).StartsWith(".") Then
                    Dim s2 = s1.Replace(fromFolder, toFolder)
                    If Not File.Exists(s2) Then
                        File.Copy(s1, s2)
                    End If
                End If
            Next

        End If
    End Sub 'allows local imported files to be reset.


#End Region
  
    ''' <summary>
    ''' Copies the board core and, when incLibFolder is set, every library of the sketch into
    ''' src\_micro-api\libraries under the sketch path. Any exception ends the import with a message,
    ''' possibly after some libraries were already copied.
    ''' </summary>
    Friend Sub ImportAllExtraFiles(Optional ByVal incCoreFolder As Boolean = True, Optional ByVal incLibFolder As Boolean = False)
        Try
            If Not DebugToolEnabled Then
                ' The dialog may enable the debug tool, so the flag is checked again before giving
                ' up.
                AddinDialogs.UnlicensedDebuggerDialog(False)
                If Not DebugToolEnabled Then Return
            End If

            Dim oProject As EnvDTE.Project = ActiveProject
            If oProject Is Nothing Then oProject = ActiveOrStartUpProject
            If oProject Is Nothing Then Return

            If incCoreFolder Then ImportBoardCoreIntoProject(oProject)

            If incLibFolder Then

                ' check the solutionfolder opject exists, and if not create one (for those old projects)
                Dim sp As ProjectItem = GetLibSolutionProjectItem(oProject, False)

                Dim uiBuilder As SketchBuilder = getNewSketchBuilder(oProject)
                ' A failed build stops the import before any library is copied, since the library
                ' list comes from this build.
                If Not uiBuilder.build(True) Then Exit Sub

                Dim projectLibFolder As String = System.IO.Path.Combine(SketchEditor.SketchPath, "src\_micro-api\libraries")

                ' create a merged set of Libs as we might not have got round to compiling all of those which are avialable.
                Dim libs As SketchLibraryListUnSorted = uiBuilder.getImportedLibraries
                Try
                    Dim libs2 As SketchLibraryListUnSorted = uiBuilder.LoadSavedIntellisenseLibrariesFromLastBuild()
                    For Each s As String In libs2.Keys
                        ' Libraries from the current build win over those from the last saved
                        ' intellisense build. VM_DBG, in any case, is never imported.
                        If Not libs.ContainsKey(s) And s.ToUpper <> "VM_DBG" Then
                            libs.Add(s, libs2(s))
                        End If
                    Next
                Catch ex As Exception

                End Try

                For Each de As KeyValuePair(Of String, SketchLibrary) In libs
                    Dim [lib] As SketchLibrary = de.Value
                    Dim libFolder As String = Path.Combine(projectLibFolder, de.Value.Folder.Name)
                    If Not Directory.Exists(libFolder) Then
                        Directory.CreateDirectory(libFolder)
                    End If
                    ' ok now lets create sub folders. (This sort of works lets try copying everything in the source folder. (Possibly warn folders that do no exist)
                    Dim FolderNames As String() = Directory.GetDirectories(de.Value.Folder.FullName, "*", SearchOption.AllDirectories)
                    For Each s1 As String In FolderNames
                        ' Paths map by text replace, so C:\libs\Servo\src\x.h becomes
                        ' <projectLibFolder>\Servo\src\x.h.
                        Dim s2 = s1.Replace(de.Value.Folder.FullName, libFolder)
                        Directory.CreateDirectory(s2)

                    Next
                    'now copy all files
                    Dim fileNames As String() = Directory.GetFiles(de.Value.Folder.FullName, "*.*", SearchOption.AllDirectories)
                    For Each s1 As String In fileNames
                        Dim s2 = s1.Replace(de.Value.Folder.FullName, libFolder)
                        ' Unlike FolderCopyCloneToLocalSource, existing files are overwritten
                        ' here.
                        File.Copy(s1, s2, True)
                    Next

                    addlibToSolution(sp, [lib].Folder.FullName, False, False, "_micro-api", Nothing)

                Next
            End If

        Catch ex As Exception
            MessageBox.Show(Me, ex.Message)
        End Try

    End Sub

#Region " file change related events"

    ''' <summary>
    ''' True when a core folder sits under _micro-api, which is looked up first at the project root
    ''' and then under src. Any exception from the lookups gives False.
    ''' </summary>
    Public Function IsShowingImportedCore(oProject As EnvDTE.Project) As Boolean
        Try
            Dim src As EnvDTE.ProjectItem = Nothing
            Try
                src = oProject.ProjectItems.Item("_micro-api")
            Catch ex As Exception
            End Try
            If src Is Nothing Then
                src = oProject.ProjectItems.Item("src")
                If src Is Nothing Then Return False
                src = src.ProjectItems.Item("_micro-api")
            End If

            src = src.ProjectItems.Item("core") ' the cores folder
            If Not src Is Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    Public Function IsShowingImportedLibraries(oProject As EnvDTE.Project) As Boolean
        Try
            Dim src As EnvDTE.ProjectItem = Nothing
            Try
                src = oProject.ProjectItems.Item("_micro-api")
            Catch ex As Exception
            End Try
            If src Is Nothing Then
                src = oProject.ProjectItems.Item("src")
                If src Is Nothing Then Return False
                src = src.ProjectItems.Item("_micro-api")
            End If
            If src Is Nothing Then Return False
            src = src.ProjectItems.Item("libraries")
            If Not src Is Nothing Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Linked files or sources which have been imported.
    ''' </summary>
    ''' <param name="oProject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsShowingLinkedFiles(oProject As EnvDTE.Project) As Boolean
        Return IsShowingAllFiles(oProject)
    End Function

    Public Function IsShowingAllFiles(oProject As EnvDTE.Project) As Boolean
        Dim s As Boolean = _IsShowingAllFiles(oProject)
        Dim ans As Boolean
        ' On Visual Studio 15 and later with shared projects enabled, old in-project import
        ' folders are removed as a side effect. The answer then depends only on references named
        ' with the core, variant or library project suffix.
        If SketchBase.VSVersionAsInt(_applicationObject.Version) >= 15 And useSharedProjectsForHiddenExternalFiles Then
            ' if we are open a intellisense build then we are not showing as all files.                
            If s Then
                _RemoveOldShowingAllFiles(oProject)
            End If

            If VCProjectReferencesLabelNameAlreadyExists(oProject, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) _
            Or VCProjectReferencesLabelNameAlreadyExists(oProject, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix) _
            Or VCProjectReferencesLabelNameAlreadyExists(oProject, AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix) Then
                ans = True
            Else
                ans = False
            End If
        Else
            ans = s
        End If
        Return ans
    End Function

    ''' <summary>
    ''' True for a root _core folder, or for a core folder under src\_micro-api-readonly. Lookup
    ''' exceptions give False.
    ''' </summary>
    Private Function _IsShowingAllFiles(oProject As EnvDTE.Project) As Boolean
        Try
            Dim src As EnvDTE.ProjectItem = Nothing
            Try
                src = oProject.ProjectItems.Item("_core")
            Catch ex As Exception
            End Try
            If Not src Is Nothing Then
                If src.Name.ToLower = "_core" Then Return True
            End If

            src = oProject.ProjectItems.Item("src")
            If src Is Nothing Then Return False
            If (src.Name.ToLower <> "src") Then Return False

            ' the micro-api readonly version is the 1.4 newest form of the import.
            src = src.ProjectItems.Item("_micro-api-readonly")
            If src Is Nothing Then Return False
            If (src.Name.ToLower <> "_micro-api-readonly") Then Return True

            ' this is the lagacy shared cores version, we have now moved to advanced project conversion instead for this.
            src = src.ProjectItems.Item("core") ' the cores folder
            If Not src Is Nothing Then
                If src.Name.ToLower = "core" Then Return True
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Always returns False, so callers cannot tell from it whether anything was removed. _core is
    ''' handled first so it is removed even if the src lookups fail.
    ''' </summary>
    Private Function _RemoveOldShowingAllFiles(oProject As EnvDTE.Project) As Boolean
        Try
            Dim src As EnvDTE.ProjectItem = Nothing
            Try
                src = oProject.ProjectItems.Item("_core")
            Catch ex As Exception
            End Try
            If Not src Is Nothing Then
                If src.Name.ToLower = "_core" Then
                    src.Remove()
                End If
            End If

            src = oProject.ProjectItems.Item("src")
            If src.Name.ToLower <> "src" Then Return False

            Dim readonlyItem As EnvDTE.ProjectItem = Nothing
            Try
                readonlyItem = src.ProjectItems.Item("_micro-api-readonly")
            Catch ex As Exception
            End Try
            If Not readonlyItem Is Nothing Then
                readonlyItem.Remove()
            Else
                src = src.ProjectItems.Item("core") ' the cores folder
                If Not src Is Nothing Then
                    If src.Name.ToLower = "core" Then
                        src.Remove()
                    End If
                End If

            End If
        Catch ex As Exception
        End Try
        Return False

    End Function
#End Region

End Class
