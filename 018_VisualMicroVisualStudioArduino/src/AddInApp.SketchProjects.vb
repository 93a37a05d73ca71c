' Manages IDE projects that wrap Arduino sketches. It creates a project file from a template,
' opens or creates the project for a given sketch, and shows or hides the "sketch-api-readonly"
' folder of board core and library sources under "src". ShowAllExtraFiles first clears that folder
' through HideAllExtraFiles, which also strips project-local include paths from the C and C++
' toolchain options. It then re-adds the board core and every library, with solution redraw
' suppressed while it works. The library list comes either from library names already in the
' project items or from a sketch build made by getNewSketchBuilder. FindProjectItem and
' FindProjectItemOfItem search the project item tree recursively by full path or file name.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports System.Windows.Forms
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.TorneZaAPI
Imports System.ComponentModel.Design
Imports Atmel.Studio.Extensibility.Toolchain
Imports System.Reflection
Imports System.Collections.Generic


Partial Public Class AddInApp
    Implements TorneZaAPI.debug.IdeMessageConsumer, IWin32Window


    ''' <summary>
    ''' Rebuilds the read-only source folder for the selected board: it removes the old folder, adds
    ''' the board core, then adds one entry per library. It returns early when SelectedBoard yields
    ''' Nothing; an exception from SelectedBoard is swallowed.
    ''' </summary>
    Friend Sub ShowAllExtraFiles(ByVal oProject As EnvDTE.Project)
        Dim oBoard As TorneZaAPI.Board = Nothing
        Try
            oBoard = SelectedBoard(oProject)
            If oBoard Is Nothing Then
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        Dim libs As TorneZaAPI.SketchLibraryList = Nothing
        ' For non-sketch projects, the library list is built from the names already under the
        ' read-only folder, and dummy entries are created for names missing under
        ' src\sketch-api-readonly\libraries. For sketch projects, libs stays Nothing and a sketch
        ' build fills it in further down.
        If Not IsSketchProject(oProject) Then
            'runs faster with readonly libs
            Dim libraryNames As List(Of String) = GetLibraryNamesFromProjectItems(oProject, "sketch-api-readonly")
            libs = oBoard.TargetPlatform.GetLibraryListOfLibraryNames(libraryNames)
            oBoard.TargetPlatform.CreateDummyLibsIfMissingNames(libs, libraryNames, Path.Combine(Path.GetDirectoryName(oProject.FullName), "src\sketch-api-readonly\libraries"))
        End If

        Dim oHier As EnvDTE.UIHierarchy = SolutionHierarchy()
        ' Redraw of the first top-level hierarchy item is suppressed while items are added; the
        ' Finally turns it back on even on the early build-failure exit.
        SolutionSupressRedraw(oHier.UIHierarchyItems.Item(1), True)
        Try

        ' Removes the existing folder item (canDeletePhysical False, so files on disk stay) and
        ' its imported include paths, so the tree is rebuilt from scratch rather than merged.
        HideAllExtraFiles(oProject, "sketch-api-readonly", False)

        'hack to cache the toolchain options.. building the list of include folders from the libs (as is getting them from the project) really slow.
        _lastprojectToolchainOptions = AS_GetProjectToolchainOptions(oProject)
        AddBoardCoreToProject(oProject, oBoard, True, "sketch-api-readonly", True, True)

        ' Parent item that each library folder is attached under.
        Dim slfPrjItem As EnvDTE.ProjectItem = GetLibSolutionProjectItem(oProject)
        If libs Is Nothing Then
            ' get the list of libraries
            Dim oBuilder As SketchBuilder
            oBuilder = getNewSketchBuilder(oProject)
            ' A missing sketch name (builder Nothing) or a failed build stops the method before
            ' any library is added.
            If oBuilder Is Nothing OrElse Not oBuilder.build(True) Then
                SolutionSupressRedraw(oHier.UIHierarchyItems.Item(1), False)
                Exit Sub 'error
            End If
            libs = oBuilder.getImportedLibraries
        End If

        For Each kvp As KeyValuePair(Of String, SketchLibrary) In libs
            Dim sklib As SketchLibrary = kvp.Value
            Try
                ' Each library's source folders for the current board platform are added one by
                ' one; if listing them throws, the library's root folder is added as a single
                ' fallback entry.
                For Each dir As DirectoryInfo In sklib.getSrcFolders(SketchEditor.getBoardPreferences().TargetPlatform.getName())
                    addlibToSolution(slfPrjItem, dir.FullName, False, True, Nothing, sklib)
                Next
            Catch ex As Exception
                addlibToSolution(slfPrjItem, sklib.getFolder.FullName, False, True, Nothing, sklib)
            End Try
        Next

        Finally
            SolutionSupressRedraw(oHier.UIHierarchyItems.Item(1), False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a new project file from the BlankCppProject template found beside the executing
    ''' assembly and adds it to the solution. Returns -1 on success and 0 after a message box on any
    ''' exception. Example: build.mcu "cortex-m3" gives type "ARM", so BlankCppProjectARM.cppproj is
    ''' read and "{VMSETTING_avrdevice}" becomes ATSAM3X8E. "atmega328p" keeps its name and uses
    ''' BlankCppProject.cppproj.
    ''' </summary>
    Private Function LaunchNewProjectWiz(ByVal sName As String, ByVal sPath As String) As Integer
        Try
            Dim oBoard = DefaultBoard

            Dim toolchain As String = "none"
            Dim device As String = ""
            device = oBoard.[get]("build.mcu")
            Dim type As String = ""
            ' AVR devices keep their own name; a Cortex-M0 device is replaced by ATSAMD21E18A and
            ' any other Cortex-M device by ATSAM3X8E.
            If device.ToLower().StartsWith("atmega") Then
                type = "" 'AVR
            ElseIf device.IndexOf("cortex-m0") > -1 Then
                type = "ARM"
                device = "ATSAMD21E18A"
            ElseIf device.IndexOf("cortex-m") > -1 Then
                type = "ARM"
                device = "ATSAM3X8E"
            Else
                type = ""
            End If

            Dim projectDirectory As DirectoryInfo = New DirectoryInfo(sPath)
            If Not projectDirectory.Exists Then projectDirectory.Create()

            ' The builder is made for sName.ino inside sPath, the same folder that receives the
            ' project file.
            Dim oBuilder = getNewGlobalSketchBuilder(sPath & "\" & sName & ".ino")
            oBuilder.build(False) ''allow the sketch seeding to take place. otherwise we wont get a valid list of folders when creating the project.

            Dim assemblyFile As FileInfo = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location())
            Dim template = assemblyFile.DirectoryName & "\Atmel Studio\Templates\Project\BlankCppProject\BlankCppProject" & type & ".cppproj"

            Dim content = File.ReadAllText(template)
            ' Every occurrence of the template's base name in the text becomes sName.
            content = content.Replace("BlankCppProject", sName)
            Dim qualifiedFileName As String = Path.Combine(sPath, sName & Me.ProjectFileExt)
            ' toolchain is never changed above, so the series placeholder is always filled with
            ' "none".
            content = content.Replace("{VMSETTING_avrdeviceseries}", toolchain)
            content = content.Replace("{VMSETTING_avrdevice}", device)
            ' A fresh GUID per call, so projects created from the same template get distinct
            ' identities.
            content = content.Replace("{VMSETTING_PROJECT_GUID}", "{" & Guid.NewGuid().ToString() & "}")
            Dim writer As New StringWriter()
            ' The include-path placeholder gets one <Value> element with the variant path only
            ' when the board has a variant; otherwise it is replaced by an empty string.
            If DefaultBoard.HasVariant Then
                writer.Write("<Value>")
                writer.Write(DefaultBoard.boardVariantFullPath)
                writer.WriteLine("</Value>")
            End If
            content = content.Replace("{VMSETTING_IncludePaths}", writer.ToString())
            content = content.Replace("{VMSETTING_DefSymbols}", "")

            File.WriteAllText(qualifiedFileName, content)
            Me.AppObject.Solution.AddFromFile(qualifiedFileName, False)


        Catch ex As Exception
            MsgBox("Unable to create an Arduino project for Atmel Studio", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            Return 0
        End Try
        Return -1
    End Function


    ''' <summary>
    ''' Ensures the sketch folder exists and, when no project file named after that folder exists,
    ''' creates one through LaunchNewProjectWiz. A solution is created first only when none is open
    ''' and no solution file of that name exists. Returns False only when the folder can't be
    ''' created or the wizard does not return -1. Example: sketch C:\a\Blink\Blink.ino gives project
    ''' C:\a\Blink\Blink plus ProjectFileExt.
    ''' </summary>
    Friend Function CreateNewSketchProject(ByVal sketchName As String, ByVal sketch As System.IO.FileInfo) As Boolean
        Dim bOk As Boolean = False

        Dim prjName As String = sketchName
        Dim prjFolder As New System.IO.DirectoryInfo(sketch.Directory.FullName)
        Try
            If Not prjFolder.Exists Then prjFolder.Create()
        Catch ex As Exception
            MsgBox("Unable to create project folder " & prjFolder.FullName)
            Return False
        End Try

        Dim prj As New System.IO.FileInfo(prjFolder.FullName & "\" & sketch.Directory.Name & Me.ProjectFileExt)
        If Not prj.Exists Then
            If Not Me.App.Solution.IsOpen Then
                Dim bName As String = sketch.Directory.Name & Me.SolutionFileExt
                Dim bub As New System.IO.FileInfo(prjFolder.FullName & "\" & bName)
                If Not bub.Exists Then
                    Me.App.Solution.Create(prjFolder.FullName, bName)
                End If
            End If

            If LaunchNewProjectWiz(sketchName, prj.Directory.FullName) <> -1 Then
                Return False
            End If
        End If
        Dim aProject As EnvDTE.Project
        ' The last project in the solution is taken as the sketch's project, so this must run
        ' right after the project is added or found.
        aProject = Me.AppObject.Solution.Projects(AppObject.Solution.Projects.Count)

        Dim pItem As EnvDTE.ProjectItem = Nothing
        Try
            ' The flag is True only around AddFromFile; the Finally clears it even when the add
            ' throws, leaving pItem Nothing.
            Me.VmProjEventsDisabled = True
            pItem = aProject.ProjectItems.AddFromFile(sketch.FullName)
        Catch ex As Exception
        Finally
            Me.VmProjEventsDisabled = False
        End Try

        ' Both cached fields are reset once the sketch file is in the project, so earlier values
        ' are not reused.
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing

        EnsureSketchFilesInProject(aProject)

        ''''''''' add to recent projects list
        Try

            ' A failure to reach the recent-projects service is ignored and does not stop
            ' activation.
            Dim rp As Atmel.Studio.Services.IStartPageMRUList = Atmel.Studio.Services.ATServiceProvider.StartPageMRUListService
            rp.Add(aProject.FullName)
        Catch ex As Exception
        End Try


        ''''''''' activate the sketch
        Try
            ' If the earlier add failed, pItem is Nothing here and the resulting exception is
            ' reported by the message box below.
            If Not pItem.IsOpen(EnvDTE.Constants.vsViewKindCode) Then
                pItem.Open(EnvDTE.Constants.vsViewKindCode)
            End If
            pItem.Document.Activate()
        Catch ex As Exception
            MsgBox("Unable to open and activate existing sketch in the new project" & System.Environment.NewLine & ex.Message, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Opens the project that sits beside an existing sketch, or creates one. The project file is
    ''' looked for in the sketch's folder under the folder's name. A missing sketch file gives a
    ''' message and no action. Any exception outside the inner handlers is swallowed.
    ''' </summary>
    Friend Sub OpenOrCreateSketch(ByVal fn As String)
        Dim fsk As System.IO.FileInfo
        Try
            fsk = New System.IO.FileInfo(fn)
            If Not fsk.Exists Then
                MsgBox("OpenOrCreateSketch(): Not found " & fsk.FullName, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
                Exit Sub
            End If
            Dim prjFolder As New System.IO.DirectoryInfo(fsk.Directory.FullName)
            Dim prj As System.IO.FileInfo = New System.IO.FileInfo(prjFolder.FullName & "\" & fsk.Directory.Name & Me.ProjectFileExt)
            If prj.Exists Then

                ''''''''' atmel studio project already coresponds with the new INO as it is in a vMicro Project.. so open it
                ''''''''' add open file to recent projects list
                Try
                    Dim rp As Atmel.Studio.Services.IStartPageMRUList = Atmel.Studio.Services.ATServiceProvider.StartPageMRUListService
                    rp.Add(prj.FullName)
                Catch ex As Exception
                End Try


                Try
                    Dim aProject As EnvDTE.Project = Nothing
                    Try
                        ' Projects.Item throws when the key is absent; the empty Catch leaves
                        ' aProject Nothing, which is read as "not in the solution".
                        aProject = Me.AppObject.Solution.Projects.Item(prj.FullName)
                    Catch ex As Exception
                    End Try
                    If aProject IsNot Nothing Then
                        MsgBox("A project containing this sketch included in the solution")
                        Exit Sub
                    End If
                    Try
                        aProject = Me.AppObject.Solution.AddFromFile(prj.FullName, False)
                        Dim fskItem As EnvDTE.ProjectItem = Nothing
                        Try
                            ' The sketch is looked up by bare file name among top-level items
                            ' only; a throw means it is not there, so it is added and opened.
                            fskItem = aProject.ProjectItems.Item(fsk.Name)
                        Catch
                        End Try
                        If fskItem Is Nothing Then
                            Dim oPrjItem As EnvDTE.ProjectItem = aProject.ProjectItems.AddFromFile(fsk.FullName)
                            Try
                                oPrjItem.Open(EnvDTE.Constants.vsViewKindCode)
                            Catch ex As Exception
                            End Try

                        End If
                        ' Runs whether or not the sketch had to be added.
                        EnsureSketchFilesInProject(aProject)
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    MsgBox("OpenOrCreateSketch: " & ex.Message, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
                End Try
            Else
                '''''''''' atmel studio project does not exist, so create one
                CreateNewSketchProject(fsk.Directory.Name, fsk)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ProjectOpened(ByVal SketchToOpen As String)
    End Sub

    ''' <summary>
    ''' Removes the src\nameToRemove folder item and returns quietly if either "src" or that child
    ''' is absent. Imported include paths are cleared first. With canDeletePhysical, the directory
    ''' at the item's Url is deleted recursively, and errors are ignored. "src" itself is removed
    ''' once it has no items left.
    ''' </summary>
    Sub HideAllExtraFiles(ByVal oProject As EnvDTE.Project,
                          Optional ByVal nameToRemove As String = "sketch-api-readonly",
                          Optional ByVal canDeletePhysical As Boolean = False)

        'restore compile/build settings back to pre postIXC if I hide first

        Dim slfItem As EnvDTE.ProjectItem = Nothing
        Dim oSrcItem As EnvDTE.ProjectItem = Nothing
        Try
            oSrcItem = oProject.ProjectItems.Item("src")
        Catch ex As Exception
        End Try
        If oSrcItem Is Nothing Then
            Exit Sub
        End If
        Try
            slfItem = oSrcItem.ProjectItems.Item(nameToRemove)
        Catch ex As Exception
        End Try
        If slfItem Is Nothing Then
            Exit Sub
        End If

        '''''' remove boardcore compilation path from project

        AS_ClearImportedSketchApiProjectDirectories(oProject)

        Try

            Dim oHier As EnvDTE.UIHierarchy = SolutionHierarchy()
            SolutionSupressRedraw(oHier.UIHierarchyItems.Item(VSArrayIndexStart), True)

            If canDeletePhysical Then
                ' Url is read late-bound from the item's Object, which Option Strict Off allows.
                If Not String.IsNullOrEmpty(slfItem.Object.Url) Then
                    If System.IO.Directory.Exists(slfItem.Object.Url) Then
                        Try
                            System.IO.Directory.Delete(slfItem.Object.Url, True)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If

            slfItem.Remove()
            ' Checked after the child's removal, so an emptied "src" folder is not left behind.
            If oSrcItem.ProjectItems.Count = 0 Then
                oSrcItem.Remove()
            End If
            SolutionSupressRedraw(oHier.UIHierarchyItems.Item(VSArrayIndexStart), False)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Removes include paths that point into the project folder, or that appear in the saved
    ''' include history, from both the C++ and C compiler options. It then clears the history and
    ''' writes the options back. Example: project folder c:\p with include
    ''' "..\sketch-api-readonly\core" resolves from c:\p\src to c:\p\sketch-api-readonly\core and is
    ''' removed. An absolute c:\other\lib is kept unless the history lists it.
    ''' </summary>
    Private Sub AS_ClearImportedSketchApiProjectDirectories(ByVal oProject As EnvDTE.Project)
        Try

            Dim po As ProjectToolchainOptions = AS_GetProjectToolchainOptions(oProject)
            Dim ProjectFolder As String = System.IO.Path.GetDirectoryName(oProject.FullName).ToLower
            Dim includeList As String = AS_VMGetIncludedPathHistory(oProject)
            ' The history is a ";"-separated string; entries match only as exact strings, either
            ' against the lowercased resolved path or against the raw entry.
            Dim ar As String() = includeList.Split(";")

            ' Iterates backwards so RemoveAt does not shift entries that are still to be visited.
            For i As Integer = po.CppCompiler.IncludePaths.Count - 1 To 0 Step -1
                Dim p As String = po.CppCompiler.IncludePaths(i)
                Dim remove As Boolean = False
                ' Relative entries are resolved against the project's src folder and lowercased to
                ' match the lowercased ProjectFolder.
                Dim full As String = Path.GetFullPath(Path.Combine(Path.Combine(ProjectFolder, "src"), p)).ToLower
                ' Both sides end in "\", so only the folder itself or paths beneath it match.
                If (full + "\").IndexOf(ProjectFolder.TrimEnd("\"c) + "\") = 0 Then remove = True
                ' The same prefix test applied to the forward-slash forms of both paths.
                If (full.Replace("\", "/") + "/").IndexOf(ProjectFolder.Replace("\", "/").TrimEnd("/"c) + "/") = 0 Then remove = True
                If Array.IndexOf(ar, full) > -1 Or Array.IndexOf(ar, p) > -1 Then remove = True
                If remove Then
                    po.CppCompiler.IncludePaths.RemoveAt(i)
                End If
            Next

            ' The same three removal rules, applied to the C compiler's list.
            For i As Integer = po.CCompiler.IncludePaths.Count - 1 To 0 Step -1
                Dim p As String = po.CCompiler.IncludePaths(i)
                Dim remove As Boolean = False
                Dim full As String = Path.GetFullPath(Path.Combine(Path.Combine(ProjectFolder, "src"), p)).ToLower
                If (full + "\").IndexOf(ProjectFolder.TrimEnd("\"c) + "\") = 0 Then remove = True
                If (full.Replace("\", "/") + "/").IndexOf(ProjectFolder.Replace("\", "/").TrimEnd("/"c) + "/") = 0 Then remove = True
                If Array.IndexOf(ar, full) > -1 Or Array.IndexOf(ar, p) > -1 Then remove = True
                If remove Then
                    po.CCompiler.IncludePaths.RemoveAt(i)
                End If
            Next

            ' History is cleared only after both lists are pruned, because the loops read it.
            AS_VMClearIncludedPathHistory(oProject)

            AS_SetProjectToolchainOptions(oProject, po)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Chooses the DeviceName project property from the board and the project's toolchain.
    ''' Build.mcu is mapped as when a project is created; then a device of the wrong family for the
    ''' toolchain is forced to a default. A non-empty vm.intellisense.mcu.device board property
    ''' overrides everything. Example: an ARM toolchain with build.mcu "atmega2560" gives typeA ""
    ''' and so ATSAM3X8E.
    ''' </summary>
    Private Sub AS_SetMcuDevice(ByVal oProject As EnvDTE.Project, ByVal oBoard As TorneZaAPI.Board)

        Dim device2 As String = oBoard.PropertyValue("build.mcu")
        Dim bDev As String = oBoard.PropertyValue("build.mcu.name")
        If bDev <> "" Then device2 = bDev

        'Me.AppObject.ToolchainName returns eg armgcc_4.8.3_2014q1 (which is really avarage, and it is what we want as not all mcu's run in armcgc_4.8.3) not arm-none-eabi-gcc 
        Dim toolchain As String
        ' Any ToolchainName containing "avr" counts as the AVR toolchain; every other name is
        ' treated as ARM.
        If (CType(oProject.Properties.Item("ToolchainName").Value, Object)).ToLower.IndexOf("avr") > -1 Then
            toolchain = "avrgcc"
        Else
            toolchain = "armgcc"
        End If
        Dim deviceseries As String = "none"
        Dim device As String = ""

        device = oBoard.[get]("build.mcu")
        Dim typeA As String = ""
        If device.ToLower().StartsWith("atmega") Then
            typeA = "" 'AVR
        ElseIf device.IndexOf("cortex-m0") > -1 Then
            typeA = "ARM"
            device = "ATSAMD21E18A"
        ElseIf device.IndexOf("cortex-m") > -1 Then
            typeA = "ARM"
            device = "ATSAM3X8E"
        Else
            typeA = ""
        End If

        ' An AVR toolchain with an ARM device falls back to ATmega2560; an ARM toolchain with a
        ' non-ARM device falls back to ATSAM3X8E.
        If toolchain = "avrgcc" And typeA <> "" Then
            device = "ATmega2560"
        ElseIf toolchain = "armgcc" And typeA <> "ARM" Then
            device = "ATSAM3X8E"
        End If

        device2 = device

        If oBoard.PropertyValue("vm.intellisense.mcu.device") <> "" Then
            device2 = oBoard.PropertyValue("vm.intellisense.mcu.device")
        End If


        Try
            ' The property is written only when the names differ case-insensitively; errors
            ' reading or writing it are ignored.
            If oProject.Properties.Item("DeviceName").Value.ToString().ToLower() <> device2.ToLower() Then
                oProject.Properties.Item("DeviceName").Value = device2
            End If
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Does nothing unless linked or imported files are being shown. It applies the board
    ''' properties and device in either mode, and rebuilds the read-only source folder only in
    ''' linked mode.
    ''' </summary>
    Private Sub AS_GccProjectSketchBoardSelected(ByVal oProject As EnvDTE.Project, ByVal oBoard As TorneZaAPI.Board)
        If Not IsShowingLinkedFiles(oProject) And Not IsShowingImportedFiles(oProject) Then Exit Sub

        SetProjectBoardProperties(oProject, oBoard)

        AS_SetMcuDevice(oProject, oBoard)

        If IsShowingLinkedFiles(oProject) Then

            ShowAllExtraFiles(oProject)

        End If


    End Sub
    ''' <summary>
    ''' Returns the project's ToolchainOptions property value, or Nothing if reading or converting
    ''' it throws.
    ''' </summary>
    Private Function AS_GetProjectToolchainOptions(ByVal oProject As EnvDTE.Project) As ProjectToolchainOptions
        Try
            Dim props As Object = oProject.Properties
            Dim po As ProjectToolchainOptions = props.Item("ToolchainOptions").Value
            Dim incs As New List(Of String)
            If po IsNot Nothing Then
                Dim op As CompilerOptions = po.CCompiler
            End If
            Return po
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the options back. For sketch projects it also stores their string form as
    ''' ToolchainSettings in every configuration. Errors are ignored.
    ''' </summary>
    Private Sub AS_SetProjectToolchainOptions(ByVal oProject As EnvDTE.Project, ByVal po As ProjectToolchainOptions)
        Try
            oProject.Properties.Item("ToolchainOptions").Value = po
            If IsSketchProject(oProject) Then
                CType(oProject.Object, Atmel.Studio.Services.IProjectHandle).SetPropertyForAllConfiguration("ToolchainSettings", po.ToString)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builder for a sketch path with no project yet. An empty name returns Nothing; unlike
    ''' getNewSketchBuilder it leaves prototype generation and BuildPath unset.
    ''' </summary>
    Private Function getNewGlobalSketchBuilder(ByVal skFullName As String) As SketchBuilder
        If skFullName = "" Then Return Nothing

        If DefaultBoard IsNot Nothing Then
            SketchEditor.SelectBoardByName(DefaultBoard.BoardName()) ''load context if any for this board
        End If
        Dim skBuilder As SketchBuilder = SketchEditor.LoadSketch(skFullName)
        skBuilder.AllowLibsInSketchParent = Me.AppSettings.AllowParentLibraries
        Return skBuilder
    End Function

    ''' <summary>
    ''' Builder for the project's sketch. Prototype generation is on unless the project property
    ''' VM_AUTOGEN_PROTOTYPES is exactly "0".
    ''' </summary>
    Private Function getNewSketchBuilder(ByVal oProject As EnvDTE.Project) As SketchBuilder
        Dim skFullName As String = GetSketchFullName(oProject)
        If skFullName = "" Then Return Nothing

        If DefaultBoard IsNot Nothing Then
            SketchEditor.SelectBoardByName(DefaultBoard.BoardName()) ''load context if any for this board
        End If
        Dim skBuilder As SketchBuilder = SketchEditor.LoadSketch(skFullName)
        skBuilder.AllowLibsInSketchParent = Me.AppSettings.AllowParentLibraries
        skBuilder.AutoGeneratePrototypes = True

        Dim v As String = GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject)
        If v = "0" Then
            skBuilder.AutoGeneratePrototypes = False
        End If

        ' Set on SketchBase itself rather than on this builder instance.
        SketchBase.BuildPath = AppSettings.CompilerBuildTempFolderName

        Return skBuilder
    End Function

    ''' <summary>
    ''' Depth-first search below one item. It checks the item's first file name, then a direct child
    ''' keyed by sItemFullName, then recurses into each child. Lookup exceptions are swallowed, so a
    ''' failed lookup just moves on; it returns Nothing when nothing matches.
    ''' </summary>
    Friend Shared Function FindProjectItemOfItem(ByVal oProjectItem As EnvDTE.ProjectItem, ByVal sItemFullName As String) As EnvDTE.ProjectItem
        Try
            Try
                If oProjectItem.FileNames(VSArrayIndexStart) = sItemFullName Then
                    Return oProjectItem
                End If
            Catch ex As Exception
            End Try
            Dim fldProjectItem As ProjectItem = oProjectItem.ProjectItems.Item(sItemFullName)
            If fldProjectItem IsNot Nothing Then
                Return fldProjectItem
            End If
        Catch ex As Exception

        End Try

        For Each _projectItem As EnvDTE.ProjectItem In oProjectItem.ProjectItems

            Dim i As ProjectItem = FindProjectItemOfItem(_projectItem, sItemFullName)
            If i IsNot Nothing Then Return i

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Looks first for a top-level item keyed by the full path, then by the bare file name. It then
    ''' scans the top-level items, skipping the dependency nodes: their first file name may equal
    ''' the full path or the bare file name, and deeper levels match only the full path through
    ''' FindProjectItemOfItem. Example: "c:\p\Blink.ino" matches a top-level item whose file name is
    ''' "Blink.ino", but a nested one only if its file name is "c:\p\Blink.ino".
    ''' </summary>
    Friend Shared Function FindProjectItem(ByVal oProject As EnvDTE.Project, ByVal sItemFullName As String) As EnvDTE.ProjectItem
        Try
            Dim fldProjectItem As ProjectItem = oProject.ProjectItems.Item(sItemFullName)

            If fldProjectItem Is Nothing Then
                fldProjectItem = oProject.ProjectItems.Item(IO.Path.GetFileName(sItemFullName))
            End If

            If fldProjectItem IsNot Nothing Then
                Return fldProjectItem
            End If
        Catch ex As Exception
        End Try

        For Each _projectItem As EnvDTE.ProjectItem In oProject.ProjectItems
            If _projectItem.Name = "Dependencies" Or _projectItem.Name = "External Dependencies" Then
                GoTo Continue_
            End If
            Try
                If _projectItem.FileNames(VSArrayIndexStart) = sItemFullName Then
                    Return _projectItem
                End If
                If _projectItem.FileNames(VSArrayIndexStart) = System.IO.Path.GetFileName(sItemFullName) Then
                    Return _projectItem
                End If
            Catch ex As Exception
            End Try
            Try
                Dim fi As ProjectItem = FindProjectItemOfItem(_projectItem, sItemFullName)
                If fi IsNot Nothing Then
                    Return fi
                End If
            Catch ex As Exception

            End Try
' Target of the GoTo above; skips straight to the next top-level item.
Continue_:
        Next

        Return Nothing

    End Function
End Class
