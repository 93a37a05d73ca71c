' Connects sketch projects in Atmel Studio to board settings, the upload port, toolchain include
' paths and the files shown under the project's src folder. Board and port choices are saved as
' persisted project properties, and the port falls back to the in-memory SelectedPort when a
' project has none. SketchBuilder instances from getNewSketchBuilder supply include paths, code
' files and imported libraries, and build(True) must succeed before files are synced or libraries
' are imported. Toolchain options are read into the shared field _lastprojectToolchainOptions,
' changed, written back with AS_SetProjectToolchainOptions and then reset to Nothing. The toggle
' commands check for src/sketch-api and src/sketch-api-readonly items to decide whether to show,
' hide, import or delete files.
Option Strict Off
Option Explicit On
Imports EnvDTE
Imports EnvDTE80
Imports Atmel.Studio.Services
Imports System.Collections.Generic
Imports System.IO
Imports Visual.Micro.Utils
Imports Atmel.Studio.Extensibility.Toolchain
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.Utilities
Imports Visual.Micro.TorneZaAPI.debug
Imports VSLangProj


Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window



#Region "Project Configuration µVision or Board Specific"
    ''' <summary>
    ''' Copies the board's identity, build settings and upload settings into persisted project
    ''' properties, then refreshes Intellisense for sketch projects. Only a missing project causes
    ''' an early exit, so callers must always pass a board.
    ''' </summary>
    Public Sub SetProjectBoardProperties(oProject As Project, oBoard As Board)
        If oProject Is Nothing Then
            Exit Sub
        End If

        AddPersistedProjectProperty("arduino.board.name", oBoard.BoardName, oProject)
        AddPersistedProjectProperty("arduino.board.desc", oBoard.BoardDesc, oProject)
        ' The board's whole property bag is stored as its ToString text, in addition to the
        ' individual keys written below.
        AddPersistedProjectProperty("arduino.board.property_bag", oBoard.ToString, oProject)

        ' Each value is looked up by the board's own key and saved under the same key with an
        ' "arduino." prefix. For example, build.mcu is saved as arduino.build.mcu.
        AddPersistedProjectProperty("arduino.build.mcu", oBoard.PropertyValue("build.mcu"), oProject)
        AddPersistedProjectProperty("arduino.build.f_cpu", oBoard.PropertyValue("build.f_cpu"), oProject)
        AddPersistedProjectProperty("arduino.build.core", oBoard.PropertyValue("build.core"), oProject)

        AddPersistedProjectProperty("arduino.upload.protocol", oBoard.PropertyValue("upload.protocol"), oProject)
        AddPersistedProjectProperty("arduino.upload.speed", oBoard.PropertyValue("upload.speed"), oProject)
        AddPersistedProjectProperty("arduino.upload.maximum_size", oBoard.PropertyValue("upload.maximum_size"), oProject)

        AddPersistedProjectProperty("visualmicro.application.name", oBoard.Mcuapp.getName(), oProject)
        AddPersistedProjectProperty("visualmicro.package.name", oBoard.TargetPackage.getName(), oProject)
        AddPersistedProjectProperty("visualmicro.platform.name", oBoard.TargetPlatform.getName(), oProject)

        ' Nothing is passed here, whereas EnsureSketchFilesInProject passes the SketchBuilder it
        ' has already built.
        If IsSketchProject(oProject) Then
            RefreshIntellisenseOfSketch(oProject, Nothing)
        End If
    End Sub

    ''' <summary>
    '''  Controls the port used by the project
    ''' </summary>
    ''' <param name="sPort"></param>
    ''' <remarks></remarks>
    Public Sub SetProjectPort(ByVal sPort As String, Optional ByVal oProject As EnvDTE.Project = Nothing)
        ' When no project is given, the active project is used first and then the
        ' startup-or-active project, and each is used only if it is a sketch project. If neither
        ' qualifies, the method returns without changing anything, including SelectedPort.
        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If
        End If
        If oProject Is Nothing Then
            Exit Sub
        End If
        ' SelectedPort is updated along with the project property, so GetProjectPort returns this
        ' latest port for any project that has no port stored.
        SelectedPort = sPort
        AddPersistedProjectProperty("arduino.upload.port", sPort, oProject)
    End Sub


    ''' <summary>
    '''  Controls the port used by the project
    ''' </summary>
    ''' <param name="oProject"></param>
    ''' <remarks></remarks>
    Public Function GetProjectPort(oProject As EnvDTE.Project) As String
        ' When there is no project, the in-memory SelectedPort is returned instead.
        If (oProject Is Nothing) Then
            Return SelectedPort
        End If

        Dim projport As String = PersistedProjectProperty(oProject, "arduino.upload.port")
        ' An empty stored value falls back to SelectedPort. For example, a project with no saved
        ' port and SelectedPort "COM3" returns "COM3".
        If projport = "" Then projport = SelectedPort
        Return projport
    End Function

#End Region

#Region "Project include paths"

    ''' <summary>
    ''' Replaces the C and C++ compiler include paths in the project's toolchain with the paths
    ''' collected by the given sketch builder.
    ''' </summary>
    Private Sub SKB_SetProjectIncludePaths(oProject As EnvDTE.Project, sk As SketchBuilder)
        Try
            If oProject Is Nothing Then
                Exit Sub
            End If

            Dim isChanged As Boolean = True
            ' The builder returns its include paths as one ';'-separated string. An empty string
            ' still splits into one empty entry, and that entry is passed on like any other.
            Dim includeList As String = sk.AllIncludedPathsString(False)

            Dim g() As String = includeList.Split(";"c)

            ' The options are kept in the shared field from this read until the single write-back
            ' below.
            _lastprojectToolchainOptions = AS_GetProjectToolchainOptions(oProject)

            'remove all exisitngg toolchai includes
            If _lastprojectToolchainOptions.CppCompiler IsNot Nothing Then
                ' Clearing both lists first makes the result a replacement rather than a merge.
                ' Each compiler's list is cleared only if that compiler is present.
                _lastprojectToolchainOptions.CppCompiler.IncludePaths.Clear()
            End If
            If _lastprojectToolchainOptions.CCompiler IsNot Nothing Then
                _lastprojectToolchainOptions.CCompiler.IncludePaths.Clear()
            End If
            'add the new stuff
            For Each s As String In g
                ' Each path is passed to AS_AddToolchainDirectory with an empty third argument.
                AS_AddToolchainDirectory(oProject, s, "")
            Next
            ' The options are written back once, and the field is then cleared so later callers
            ' start from a fresh read.
            AS_SetProjectToolchainOptions(oProject, _lastprojectToolchainOptions)
            _lastprojectToolchainOptions = Nothing


        Catch ex As Exception
            ' Failures are traced rather than raised, so the caller carries on.
            traceMessage("Error setting project include paths" & Environment.NewLine & ex.Message)
        End Try
    End Sub

#End Region

#Region "Project Cleanup"


    ''' <summary>
    ''' Removes a fixed set of helper files in a _vsaddin folder next to the project file from the
    ''' project, using ForceCloseAndRemoveFileFromProject. Nothing happens if that folder does not
    ''' exist.
    ''' </summary>
    Public Sub CleanUpOldVersion(oProject As EnvDTE.Project)
        If oProject Is Nothing Then
            Exit Sub
        End If
        ' Any exception during cleanup is swallowed, so the caller is never interrupted by it.
        Try

            ' The folder is derived from the project file's directory. For example,
            ' C:\work\blink\blink.cppproj gives C:\work\blink\_vsaddin.
            Dim projFileInfo As New FileInfo(oProject.FullName)
            Dim vsFolderName As String = projFileInfo.Directory.FullName & "\_vsaddin"
            Dim vsFolder As New DirectoryInfo(vsFolderName)
            If Not vsFolder.Exists Then Exit Sub

            Dim precompcFileName As String = vsFolderName & "\include_board.c"
            ForceCloseAndRemoveFileFromProject(oProject, precompcFileName)

            Dim precompcppFileName As String = vsFolderName & "\include_sketch.cpp"
            ForceCloseAndRemoveFileFromProject(oProject, precompcppFileName)

            Dim libarduinoFileName As String = vsFolderName & "\include_libs.h"
            ForceCloseAndRemoveFileFromProject(oProject, libarduinoFileName)


            libarduinoFileName = vsFolderName & "\include_libs.h"
            ForceCloseAndRemoveFileFromProject(oProject, libarduinoFileName)

            ' The helper batch files are removed in the same way as the include files above.
            precompcFileName = vsFolderName & "\build_all_begin.bat"
            ForceCloseAndRemoveFileFromProject(oProject, precompcFileName)

            Dim buildcppitemFileName As String = vsFolderName & "\build_cpp_item.bat"
            ForceCloseAndRemoveFileFromProject(oProject, buildcppitemFileName)

            Dim buildcitemFileName As String = vsFolderName & "\build_c_item.bat"
            ForceCloseAndRemoveFileFromProject(oProject, buildcitemFileName)

            Dim linkallFileName As String = vsFolderName & "\link_all.bat"
            ForceCloseAndRemoveFileFromProject(oProject, linkallFileName)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Commands"

    ''' <summary>
    ''' Builds the sketch and refreshes Intellisense. It then prunes project items whose source
    ''' files no longer exist and adds every code file the builder knows of that the project lacks.
    ''' </summary>
    Public Sub EnsureSketchFilesInProject(oProject As EnvDTE.Project)
        If Not IsSketchProject(oProject) Then
            Exit Sub
        End If
        Dim ideSk As SketchBuilder = getNewSketchBuilder(oProject)
        ' A build that returns False ends the method. A build that throws only writes the message
        ' to the compiler output pane, and the method continues with the same builder.
        Try
            If Not ideSk.build(True) Then
                Exit Sub
            End If
        Catch ex As Exception
            CompilerOutputWindowPane.OutputString(ex.Message)
        End Try
        RefreshIntellisenseOfSketch(oProject, ideSk)

        Dim ideSkCodes As SortedList(Of String, SketchCode)
        Dim code As SketchCode   'need to get cpp,c,h,ino
        Dim anyProjectItemKind As String = "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}"
        ' Item kinds are compared against this GUID string in lower case, so differences in letter
        ' case do not matter.
        Dim amfProjectItemKind As String = "{6BB5F8EE-4483-11D3-8BCF-00C04F8EC28C}"

        ' The loop runs backwards from Count down to 1 because items may be removed along the way.
        ' EnvDTE collections are 1-based, and a forward loop would skip the item that moves into a
        ' removed slot.
        For p As Integer = oProject.ProjectItems.Count To 1 Step -1
            ' Each item is handled inside its own Try, so one failing item does not stop the scan
            ' of the rest.
            Try
                Dim pi As ProjectItem = oProject.ProjectItems.Item(p)
                If pi.Kind.ToLower = amfProjectItemKind.ToLower Then
                    ' Items with no file names are skipped. VSArrayIndexStart selects the first
                    ' file name of an item.
                    If pi.FileCount <= 0 Then Continue For
                    Dim gfi As FileInfo = New FileInfo(pi.FileNames(VSArrayIndexStart))
                    ' Only .ino, .pde, .cpp, .c, .h and .s files are checked, and a file that no
                    ' longer exists on disk is removed from the project.
                    If gfi.Extension.ToLower = ".ino" Or gfi.Extension.ToLower = ".pde" Or gfi.Extension.ToLower = ".cpp" Or gfi.Extension.ToLower = ".c" Or gfi.Extension.ToLower = ".h" Or gfi.Extension.ToLower = ".s" Then
                        If Not gfi.Exists Then
                            pi.Remove()
                        ElseIf gfi.Extension.ToLower = ".ino" Or gfi.Extension.ToLower = ".pde" Then
                            'an .ino with a project menu would probably be a c file or pde but amf only creates an .ino 
                            Try
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                ElseIf pi.Name.StartsWith(".") Then
                    ' Top-level items whose names start with "." are skipped entirely.
                    Continue For
                Else
                    ' Every other top-level item is treated as a folder, and only its direct
                    ' children are checked, one level deep.
                    For Each spi As EnvDTE.ProjectItem In pi.ProjectItems
                        If spi.Kind.ToLower = amfProjectItemKind.ToLower Then
                            If spi.FileCount <= 0 Then Continue For
                            Dim gfi As FileInfo = New FileInfo(spi.FileNames(VSArrayIndexStart))
                            If gfi.Extension.ToLower = ".ino" Or gfi.Extension.ToLower = ".pde" Or gfi.Extension.ToLower = ".cpp" Or gfi.Extension.ToLower = ".c" Or gfi.Extension.ToLower = ".h" Or gfi.Extension.ToLower = ".s" Then
                                If Not gfi.Exists Then
                                    spi.Remove()
                                Else
                                    If gfi.Extension.ToLower = ".ino" Or gfi.Extension.ToLower = ".pde" Then
                                        ' Only existing .ino and .pde files inside a folder get
                                        ' this FileType change. The value is written only when it
                                        ' differs.
                                        If spi.Properties.Item("FileType").Value <> 0 Then		' vsContentFileTypeNil
                                            spi.Properties.Item("FileType").Value = 0	' vsContentFileTypeNil
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
        Next

        ' The values of the builder's code list are the sketch's code files.
        ideSkCodes = ideSk.getCode()

        For Each code In ideSkCodes.Values
            ' Files are matched by full path. A missing file is added and set to Compile, while
            ' items that already exist keep their current BuildAction.
            Dim pi As ProjectItem = FindProjectItem(oProject, code.getFile.FullName)
            If pi Is Nothing Then
                pi = oProject.ProjectItems.AddFromFile(code.getFile.FullName)
                pi.Properties.Item("BuildAction").Value = prjBuildAction.prjBuildActionCompile
            End If
        Next
    End Sub
#End Region


#Region "Project references and Includes"

    ''' <summary>
    ''' Returns the specific project if it is open otherwise nothing
    ''' </summary>
    ''' <param name="pName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsProjectNameOpen(ByVal pName As String) As Project
        ' Returns the first project whose Name matches exactly, using a case-sensitive comparison.
        ' It returns Nothing when there is no solution, no projects collection or no match.
        If AppObject.Solution Is Nothing Then
            Return Nothing
        End If
        If AppObject.Solution.Projects Is Nothing Then
            Return Nothing
        End If
        Dim projs As Projects
        projs = AppObject.Solution.Projects
        Dim proj As Project
        For Each proj In projs
            If proj.Name = pName Then
                Return proj
            End If
        Next proj
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when src contains a sketch-api-readonly item. A lookup that throws is caught
    ''' and gives False.
    ''' </summary>
    Public Function IsShowingLinkedFiles(ByVal oProject As EnvDTE.Project) As Boolean
        Try
            Dim srcLibRoot As EnvDTE.ProjectItem = Nothing
            Dim srcRoot As EnvDTE.ProjectItem = oProject.ProjectItems.Item("src")
            If srcRoot Is Nothing Then Return False
            srcLibRoot = srcRoot.ProjectItems.Item("sketch-api-readonly")
            If srcLibRoot IsNot Nothing Then Return True
        Catch excp As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Works the same way as IsShowingLinkedFiles but checks for the sketch-api item instead.
    ''' </summary>
    Public Function IsShowingImportedFiles(ByVal oProject As EnvDTE.Project) As Boolean
        Try
            Dim srcLibRoot As EnvDTE.ProjectItem = Nothing
            Dim srcRoot As EnvDTE.ProjectItem = oProject.ProjectItems.Item("src")
            If srcRoot Is Nothing Then Return False
            srcLibRoot = srcRoot.ProjectItems.Item("sketch-api")
            If srcLibRoot IsNot Nothing Then Return True
        Catch excp As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' With rootOverride set, only that name under src is checked. Otherwise sketch-api-readonly is
    ''' checked first, and then sketch-api, so either one gives True.
    ''' </summary>
    Public Function IsShowingAllFiles(ByVal oProject As EnvDTE.Project, Optional ByVal rootOverride As String = "") As Boolean
        Try
            Dim srcLibRoot As EnvDTE.ProjectItem = Nothing
            Dim srcRoot As EnvDTE.ProjectItem = oProject.ProjectItems.Item("src")
            If srcRoot Is Nothing Then Return False

            If rootOverride <> "" Then
                srcLibRoot = srcRoot.ProjectItems.Item(rootOverride)
            Else
                Try
                    srcLibRoot = srcRoot.ProjectItems.Item("sketch-api-readonly")
                Catch ex As Exception
                End Try
                ' If this second lookup throws, the outer Catch makes the result False.
                If srcLibRoot Is Nothing Then srcLibRoot = srcRoot.ProjectItems.Item("sketch-api")

            End If
            If srcLibRoot IsNot Nothing Then Return True
        Catch excp As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Shows a dialog whose choices depend on whether src/sketch-api already exists, then imports
    ''' or deletes sketch-api sources in the active project.
    ''' </summary>
    Public Sub ImportAllFilesToggle()
        Dim srcLibRoot As EnvDTE.ProjectItem = Nothing
        Dim oProject As Project = ActiveProject
        If oProject Is Nothing Then Exit Sub
        ' DirectCast throws if the project's Object is not an IProjectHandle, and that exception
        ' is not caught here.
        Dim projHandle As IProjectHandle = DirectCast(oProject.Object, IProjectHandle)

        Dim droptxt As String = "Import missing items"
        Dim ls As New List(Of String)
        Dim selected As String = ""

        If IsShowingImportedFiles(oProject) Then
            ' The library item is captured before any deletion so it can later decide whether
            ' libraries are re-imported.
            srcLibRoot = GetLibSolutionProjectItem(oProject)
            ls.Add("Import missing items")
            ls.Add("Delete existing and import")
            ls.Add("Delete from project")
            ls.Add("Cancel")
            selected = ls(0)

            ' The chosen option is returned as text and matched in the Select Case below. The
            ' option strings here and in the cases must therefore match exactly.
            droptxt = CStr(ATServiceProvider.DialogService.ShowDialogGrouped(Nothing,
                    "Import or delete sketch api (core and library) sources to/from this project. These sources will be located under src/sketch-api." & vbCrLf & vbCrLf &
                    "WARNING: When using a 'Delete' option, the files in src/sketch-api will be permanently deleted!" & vbCrLf & vbCrLf &
                    "Import missing will will not overwrite (or re-import) source codes that already exist in the imported destinatation folder." & vbCrLf & vbCrLf &
                    "Importing sources is designed for advanced users, allowing sketch system files and/or libraries to be designed and edited. Newer users are recommended to use the project menu command called 'Show sketch core and library files' which is a simpler read-only alternative." & vbCrLf & vbCrLf &
                    "The read-only alternative allows you to explore the sketch core and library sources, it is also 'dynamically' maintained by Visual Micro based on the selected sketch ide and hardware", selected, "Import/copy sketch core and library sources", ls))
        Else
            ls.Add("Import items")
            ls.Add("Cancel")
            selected = ls(0)

            droptxt = CStr(ATServiceProvider.DialogService.ShowDialogGrouped(Nothing,
                    "Import a sketch api (core and library) sources to/from this project. These sources will be located under src/sketch-api." & vbCrLf & vbCrLf &
                    "Importing sources is designed for advanced users, allowing a copy of the sketch system files and/or libraries to be designed and edited. Newer users are recommended to use the project menu command called 'Show sketch core and library files' which is a simpler read-only alternative." & vbCrLf & vbCrLf &
                    "The read-only alternative allows you to explore the sketch core and library sources, it is also 'dynamically' maintained by Visual Micro based on the selected sketch ide and hardware" & vbCrLf & vbCrLf &
                    "The sketch core normally contains a main.cpp that includes main(). If you are using a standard Gcc project that already contains a main() then the two should be merged and you should add 'void setup()' and 'void loop()' methods to a code file if one does not already exist.", selected, "Import/copy sketch core and library sources", ls))
        End If

        ' Any answer not listed, including Cancel, returns without changing anything.
        Select Case droptxt
            Case "Import missing items", "Import items"
                ' The imported sketch-api directories are cleared first, and then the core and
                ' libraries are imported.
                AS_ClearImportedSketchApiProjectDirectories(oProject)
                ImportAllExtraFiles(oProject)
            Case "Delete existing and import"
                ' Both delete options require a Yes in this confirmation, and any other answer
                ' exits.
                If vTaskDialog.Forms.VDialog.Show(SketchBase.ParentWin32window, "This will permanently delete all source code from the 'src/sketch-api' folder within project '" & oProject.Name & "'." & vbCrLf & vbCrLf & _
                                "Are you sure you want to continue?", "Delete source code from the sketch-api folder?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    Exit Sub
                End If
                ClearProjectCoreBoardProperties(projHandle)
                HideAllExtraFiles(oProject, "sketch-api", True)


                ' Libraries are re-imported only if the project had a library item before the
                ' deletion, as found by GetLibSolutionProjectItem.
                Dim incLibFolder As Boolean = True
                If srcLibRoot Is Nothing Then
                    incLibFolder = False
                End If
                ImportAllExtraFiles(oProject, incLibFolder)
            Case "Delete from project"
                If vTaskDialog.Forms.VDialog.Show(SketchBase.ParentWin32window, "This will permanently delete all source code from the 'src/sketch-api' folder within project '" & oProject.Name & "'." & vbCrLf & vbCrLf & _
                                    "Are you sure you want to continue?", "Delete source code from the sketch-api folder?", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    Exit Sub
                End If
                ClearProjectCoreBoardProperties(projHandle)
                HideAllExtraFiles(oProject, "sketch-api", True)
            Case Else
                Return
        End Select


        Dim se As UIHierarchyItem = GetSelectedSolutionExplorerItem()


        Try
        Catch excp As Exception
        End Try
    End Sub

    Friend Sub ClearProjectCoreBoardProperties(projectHandle As IProjectHandle)
    End Sub

    ''' <summary>
    ''' Adds the board core under sketch-api and, when incLibFolder is True, the source folders of
    ''' each library the sketch imports. It suppresses Solution Explorer redraw and holds the
    ''' toolchain options in the shared field for the whole operation.
    ''' </summary>
    Friend Sub ImportAllExtraFiles(oProject As EnvDTE.Project, Optional ByVal incLibFolder As Boolean = True)

        Try
            _lastprojectToolchainOptions = AS_GetProjectToolchainOptions(oProject)
        Catch ex As Exception
        End Try
        ' If the options cannot be read, the method does nothing at all.
        If _lastprojectToolchainOptions Is Nothing Then Exit Sub

        Dim srcLibRoot As EnvDTE.ProjectItem = Nothing
        Try
            Dim uh As UIHierarchy = SolutionHierarchy()

            ' Redraw is suppressed on the first top-level hierarchy item. Every exit after this
            ' point turns redraw back on and writes the options back.
            SolutionSupressRedraw(uh.UIHierarchyItems.Item(VSArrayIndexStart), True)
            ' The core is added for any project, but the library step requires a sketch project
            ' and a successful build.
            AddBoardCoreToProject(oProject, SelectedBoard(oProject), True, "sketch-api", False, True)
            srcLibRoot = GetLibSolutionProjectItem(oProject)

            If Not IsSketchProject(oProject) Then
                SolutionSupressRedraw(uh.UIHierarchyItems.Item(VSArrayIndexStart), False)
                AS_SetProjectToolchainOptions(oProject, _lastprojectToolchainOptions)
                _lastprojectToolchainOptions = Nothing
                Return
            End If


            Dim sk As SketchBuilder = getNewSketchBuilder(oProject)

            If Not sk.build(True) Then
                SolutionSupressRedraw(uh.UIHierarchyItems.Item(VSArrayIndexStart), False)
                AS_SetProjectToolchainOptions(oProject, _lastprojectToolchainOptions)
                _lastprojectToolchainOptions = Nothing
                Return
            End If

            If incLibFolder Then
                ' The source folders of each imported library are added under the library item
                ' captured just above.
                For Each pair As KeyValuePair(Of String, SketchLibrary) In sk.getImportedLibraries
                    Dim [lib] As SketchLibrary = pair.Value
                    ' The platform name comes from SketchEditor.getBoardPreferences, not from the
                    ' board selected for oProject.
                    For Each srcLibfolder As IO.DirectoryInfo In [lib].getSrcFolders(SketchEditor.getBoardPreferences.TargetPlatform.getName)
                        addlibToSolution(srcLibRoot, srcLibfolder.FullName, False, False, "sketch-api", Nothing)
                    Next
                Next
            End If

            SolutionSupressRedraw(uh.UIHierarchyItems.Item(VSArrayIndexStart), False)
            AS_SetProjectToolchainOptions(oProject, _lastprojectToolchainOptions)
            _lastprojectToolchainOptions = Nothing
        Catch ex As Exception
            traceMessage("Error importing sketch api sources" & Environment.NewLine & ex.Message)
            ' Redraw restoration and the options write-back are each wrapped in their own Try, so
            ' a failure in one does not prevent the other. The field is cleared in every case.
            Try
                SolutionSupressRedraw(SolutionHierarchy().UIHierarchyItems.Item(VSArrayIndexStart), False)
            Catch
            End Try
            Try
                AS_SetProjectToolchainOptions(oProject, _lastprojectToolchainOptions)
            Catch
            End Try
            _lastprojectToolchainOptions = Nothing
        End Try
    End Sub


    ''' <summary>
    '''   returns the collectionName and library localpath
    ''' </summary>
    ''' <param name="oProject"></param>
    ''' <returns></returns>
    ''' <remarks>'SortedList If you have added newlib files using the visual studio ide then zip them up and name the file libraryname.buildesversion.zip and replace the one in the arduino download</remarks>
    Public Function HasLocalSketchLibraries(ByVal oProject As EnvDTE.Project) As Boolean
        ' Returns True only when a top-level project item named "sketch-libraries" exists.
        Dim collectionName As ProjectItem = Nothing
        Try
            collectionName = oProject.ProjectItems.Item("sketch-libraries")
        Catch ex As Exception
        End Try
        If collectionName Is Nothing Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Maps the name of each child of the top-level "sketch-libraries" item to its FullName
    ''' property. An empty list is returned when that item is missing.
    ''' </summary>
    Public Function GetLocalSketchLibraryPaths(ByVal oProject As EnvDTE.Project) As SortedList
        Dim r As New SortedList
        Dim collectionName As ProjectItem = Nothing
        Try
            collectionName = oProject.ProjectItems.Item("sketch-libraries")
        Catch ex As Exception
        End Try
        If collectionName Is Nothing Then Return r
        Dim ids As String, pi As ProjectItem
        For Each pi In collectionName.ProjectItems()
            ids = pi.Name
            ' SortedList keeps its keys in order and throws if the same name is added twice.
            r.Add(ids, pi.Properties.Item("FullName").Value)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Toggles the read-only sketch-api-readonly view of core and library files. When
    ''' DebugToolEnabled is off, a dialog is shown first, and the method stops unless the tool is
    ''' enabled afterwards.
    ''' </summary>
    Public Sub ShowAllFilesToggle()
        If Not DebugToolEnabled Then
            AddinDialogs.UnlicensedDebuggerDialog(False)
            If Not DebugToolEnabled Then
                Return
            End If
        End If

        Dim oProject As Project = ActiveProject
        ' The active project is used, or failing that the startup-or-active project.
        If oProject Is Nothing Then oProject = StartupOrActiveProject
        If oProject Is Nothing Then Exit Sub

        Dim basicShowAllFiles As Boolean = IsShowingLinkedFiles(oProject)
        Dim se As UIHierarchyItem = GetSelectedSolutionExplorerItem()

        ' For a non-sketch project that already shows links, the user is asked whether to refresh
        ' them. OK clears the flag so the links are shown again, and Cancel exits.
        If Not IsSketchProject(oProject) Then
            If basicShowAllFiles Then
                If vTaskDialog.Forms.VDialog.Show("Would you like to refresh the sketch-api file links within this project?" & vbCrLf & vbCrLf & _
                                "Tip: To remove the linked items from this project remove the sketch-api folder using the solution explorer.", _
                                 "Update sketch api file links",
                                 MessageBoxButtons.OKCancel) <> DialogResult.OK Then
                    Exit Sub
                End If
                basicShowAllFiles = False
            End If

        End If


        ' Existing links are hidden, and otherwise they are shown. For a sketch project this works
        ' as a plain toggle.
        If basicShowAllFiles Then
            HideAllExtraFiles(oProject, "sketch-api-readonly", False)
        Else
            ShowAllExtraFiles(oProject)
        End If


        ' The item that was selected before the tree changed is selected again, and any failure
        ' doing so is ignored.
        Try
            If se IsNot Nothing Then
                se.Select(vsUISelectionType.vsUISelectionTypeSelect)
            End If
        Catch excp As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The node's object is tried first as a ProjectItem and then as a Project. A failed DirectCast
    ''' is caught so the next form can be tried, and Nothing is returned if neither works.
    ''' </summary>
    Private Function GetProjectofSolutionExplorerItem(hierarchyItem As UIHierarchyItem) As Project
        If hierarchyItem Is Nothing Then Return Nothing
        Try
            Dim pi As ProjectItem = DirectCast(hierarchyItem.Object, ProjectItem)
            Return pi.ContainingProject
        Catch ex As Exception
        End Try

        Try
            Dim p As Project = DirectCast(hierarchyItem.Object, Project)
            Return p
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the Solution Explorer node by the item's file name at index 0. It uses the same window
    ''' GUID as GetSelectedSolutionExplorerItem and returns Nothing on any failure.
    ''' </summary>
    Friend Function GetSolutionExplorerItemOfProjectItem(ByVal pi As ProjectItem) As UIHierarchyItem
        Try
            Dim oWindow2 As Window2 = AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}")
            Dim se As UIHierarchy = CType(oWindow2.Object, UIHierarchy)
            Return se.GetItem(pi.FileNames(0))
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first selected item whose IsSelected is True, or Nothing if there is none. No
    ''' Try is used here, so lookup errors reach the caller.
    ''' </summary>
    Friend Function GetSelectedSolutionExplorerItem() As UIHierarchyItem
        Dim oWindow2 As Window2 = AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}")
        Dim se As UIHierarchy = CType(oWindow2.Object, UIHierarchy)
        For Each i As UIHierarchyItem In se.SelectedItems
            If i.IsSelected Then
                Return i
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the child names of src/&lt;rootName&gt;/libraries. An empty list is returned when any
    ''' level of that path is missing.
    ''' </summary>
    Private Function GetLibraryNamesFromProjectItems(oProject As EnvDTE.Project, rootName As String) As List(Of String)
        Dim r As New List(Of String)
        Dim srcRoot As EnvDTE.ProjectItem = Nothing
        Try
            srcRoot = oProject.ProjectItems.Item("src")
        Catch ex As Exception
        End Try
        If srcRoot Is Nothing Then Return r
        Dim srcLibRoot As EnvDTE.ProjectItem = Nothing
        Try
            srcLibRoot = srcRoot.ProjectItems.Item(rootName)
        Catch ex As Exception
        End Try
        If srcLibRoot Is Nothing Then Return r
        Dim collectionName As ProjectItem = Nothing
        Try
            collectionName = srcLibRoot.ProjectItems.Item("libraries")
        Catch ex As Exception
        End Try
        If collectionName Is Nothing Then Return r

        Dim pi As ProjectItem
        For Each pi In collectionName.ProjectItems()
            r.Add(pi.Name)
        Next
        Return r
    End Function

#End Region

End Class
