' Adds a board's core and variant source files to a Visual Studio C++ project, and handles the
' menu commands that pick serial ports. AddBoardCoreToProject builds a src\<nickName>\core virtual
' folder (and a variants folder when the board has a variant) in the sketch project. It then
' either links the core files where they lie or adds the matching paths under the project's own
' src folder. AddBoardCoreVariantToProject instead generates a shared .vcxitems project for the
' variant, places it in a solution folder and swaps the sketch's variant reference over to it. The
' VCProjectReferences helpers find and remove references by lowercase path suffix, which is how
' the dynamically created core, variant and library references are recognised.
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports Microsoft
Imports System
Imports System.IO
Imports Visual.Micro
Imports Visual.Micro.Arduino

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


#Region " Adding Files, Directories, core to projects "

    ''' <summary>
    ''' Puts the board's core sources into the sketch project under src\&lt;nickName&gt;\core. When
    ''' linkFiles is True the files are added from the board's core folder itself. Otherwise each
    ''' path is rewritten to the same file name under the project's own src\&lt;nickName&gt;\core
    ''' directory. Files are only added when displayFiles works out True; otherwise just the empty
    ''' virtual folders are left in place.
    ''' </summary>
    Friend Sub AddBoardCoreToProject(ByVal oProject As Object, ByVal oBoard As TorneZaAPI.Board, _
                                     Optional ByVal forceShowExtraFiles As Boolean = False, _
                                     Optional ByVal nickName As String = "_micro-api-readonly", Optional ByVal linkFiles As Boolean = True, Optional ByVal incLibFolder As Boolean = True)

        ' Both guards return silently, so a missing project or board leaves the project untouched
        ' and no message is shown.
        If oProject Is Nothing Then Return
        If oBoard Is Nothing Then Return
        ' The same CoreFolder value is later read as a disk directory, so it must be a full path
        ' to the core sources.
        Dim coreDirectory As String = oBoard.CoreFolder
        Dim oDirectory As IO.DirectoryInfo
        Dim oFolder As EnvDTE.ProjectItem
        Dim oSubFolder As EnvDTE.ProjectItem
        Dim oVariantsFolder As EnvDTE.ProjectItem = Nothing

        Dim coreName As String = oBoard.CoreFolder

        'remove any imported core files since this project is going to recieve a full copy of the core sources
        'duplicate files cause many problems for projects files and the compile.
        Dim platFormFolder As String

        Try
            ' ProjectItems.Item throws rather than returning Nothing when the name is absent, so
            ' the lookup is wrapped and the failure ignored. An existing "_core" folder is removed
            ' so the project never holds two copies of the same core sources.
            Dim existingCore As EnvDTE.ProjectItem = oProject.ProjectItems.Item("_core")
            If Not existingCore Is Nothing Then
                existingCore.Remove()
            End If
        Catch ex As Exception
        End Try
        oFolder = Nothing
        oSubFolder = Nothing

        ' detect if we should force the show of advanced files
        ' with a bit of luck we will know the targetted board but no build option may have been set
        platFormFolder = oProject.FullName

        ' work out where the project files are stored so we can add them into the project file
        Dim fiProject As New System.IO.FileInfo(platFormFolder)
        ' oDirectory is the folder holding the project file; every on-disk src path below is built
        ' relative to it.
        oDirectory = fiProject.Directory

        ' get the current user option
        Dim displayFiles As Boolean = forceShowExtraFiles
        ' The caller can force files to show. Otherwise, in link mode the project's show-all-files
        ' option decides. In copy mode files are shown unless the project is already showing an
        ' imported core, which would duplicate them.
        If forceShowExtraFiles = False Then
            If linkFiles Then
                displayFiles = IsShowingAllFiles(oProject)
            Else
                If IsShowingImportedCore(oProject) Then
                    displayFiles = False
                Else
                    displayFiles = True
                End If
            End If
        End If

        ' For nickName "_micro-api-readonly" this gives <project
        ' dir>\src\_micro-api-readonly\core, the target directory that copy-mode file paths are
        ' rewritten into.
        Dim ProjectPath As String = IO.Path.Combine(oDirectory.FullName, "src\" & nickName & "\core")
        Dim boardVariantName As String = ""
        'sometimes, boards.xml just does not define variants.
        Dim boardVariantPath As String = ""
        ' When the board names no variant path, boardVariantName and boardVariantPath stay empty
        ' strings. The variant steps later only run when HasVariant is True.
        If Not String.IsNullOrEmpty(oBoard.boardVariantFullPath) Then
            Dim boardVariantFolder = New System.IO.DirectoryInfo(oBoard.boardVariantFullPath)
            boardVariantName = boardVariantFolder.Name
            boardVariantPath = IO.Path.Combine(oDirectory.FullName, "src\" & nickName & "\variants\" & boardVariantName)
        End If

        Dim srcFolder As EnvDTE.ProjectItem = Nothing
        Try
            srcFolder = oProject.ProjectItems.Item("src")
        Catch ex As Exception
        End Try
        If srcFolder Is Nothing Then
            Try
                ' A virtual folder exists only in the project file and not on disk. UIYield gives
                ' the IDE a chance to register the new folder, and the lookup is then retried in
                ' case AddFolder threw even though the folder was created.
                srcFolder = oProject.ProjectItems.AddFolder("src", Constants.vsProjectItemKindVirtualFolder)
            Catch ex As Exception
            End Try
            'hack to make sure the app is strong enough to propagaget the change before we call it.
            UIYield()
            If srcFolder Is Nothing Then srcFolder = oProject.ProjectItems.Item("src")
        End If
        If Not srcFolder Is Nothing Then
            Try
                oFolder = srcFolder.ProjectItems.Item(nickName)
            Catch ex As Exception
            End Try

            ' In link mode any existing nickName folder is deleted and rebuilt so stale links do
            ' not survive. In copy mode an existing folder is kept and reused.
            If Not oFolder Is Nothing And linkFiles Then
                oFolder.Remove()
                oFolder = Nothing
            End If

            Try
                If oFolder Is Nothing Then
                    oFolder = srcFolder.ProjectItems.AddFolder(nickName, Constants.vsProjectItemKindVirtualFolder)
                End If
            Catch ex As Exception
                ' Without the nickName folder there is nowhere to put the core, so the method
                ' stops after telling the user, showing the stack trace.
                MsgBox("Unable to add and arduino 'virtual folder' to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Return
            End Try

            If Not oFolder Is Nothing Then
                Try
                    oSubFolder = oFolder.ProjectItems.Item("core")
                Catch ex As Exception
                End Try
                ' Unlike the lookups above, this AddFolder call has no Try, so a failure here
                ' propagates to the caller.
                If oSubFolder Is Nothing Then oSubFolder = oFolder.ProjectItems.AddFolder("core", Constants.vsProjectItemKindVirtualFolder)

                If oBoard.HasVariant Then
                    Try
                        oVariantsFolder = oFolder.ProjectItems.Item("variants")
                    Catch ex As Exception
                    End Try
                    If oVariantsFolder Is Nothing Then
                        oVariantsFolder = oFolder.ProjectItems.AddFolder("variants", Constants.vsProjectItemKindVirtualFolder)
                    End If
                End If

                Dim addingToFolder As EnvDTE.ProjectItem = Nothing
                addingToFolder = oSubFolder

                If oBoard.HasVariant Then
                End If

                If displayFiles Then
                    'Make sure src path exists, if it does not, create it
                    Try
                        ' Directories on disk are created only in copy mode; link mode never
                        ' writes under the project folder.
                        If Not System.IO.Directory.Exists(oDirectory.FullName & "\src") AndAlso Not linkFiles Then System.IO.Directory.CreateDirectory(oDirectory.FullName & "\src")
                    Catch ex As Exception
                        MsgBox("Unable to add 'virtual folder' to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                        Return
                    End Try

                    If Not srcFolder Is Nothing Then

                        Dim platform_Dir As String = IO.Path.Combine(oDirectory.FullName, "src\" & nickName)
                        If Not System.IO.Directory.Exists(platform_Dir) Then
                            If Not linkFiles Then
                                System.IO.Directory.CreateDirectory(platform_Dir)
                            End If
                        End If


                        'make sure all the immediate files in the cor3e folder are added
                        If Not linkFiles Then
                            If Not System.IO.Directory.Exists(ProjectPath) Then
                                System.IO.Directory.CreateDirectory(ProjectPath)
                            End If
                        End If

                        If Not linkFiles Then
                            ' The variant directory is created only for boards with a variant;
                            ' boardVariantPath was filled in earlier from boardVariantFullPath.
                            If oBoard.HasVariant AndAlso Not System.IO.Directory.Exists(boardVariantPath) Then
                                System.IO.Directory.CreateDirectory(boardVariantPath)
                            End If
                        End If

                        Dim sourceDirectory = New System.IO.DirectoryInfo(coreDirectory)
                        For Each coreFile In sourceDirectory.GetFiles("*.*")
                            ' The extension is wrapped in semicolons and searched in the list, so
                            ' only whole matches count. For example "Wiring.CPP" gives ";.cpp;",
                            ' which is found, while ".ino" or a file with no extension (";;") is
                            ' not.
                            If ";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" & coreFile.Extension.ToLower & ";") <> -1 Then
                                'the smart loading mecahnism below screws up the copy from files. If the user has already got local files in there
                                'the api copy to file does not detect. We need a much better way of doing this so that the user can see immediate/direct file writing to disk.
                                If linkFiles Then
                                    ' In link mode, .c files are skipped unless the
                                    ' ToggleHidden_Files_C setting is on. Every other listed
                                    ' extension is always linked.
                                    If Not (coreFile.Extension.ToLower = ".c" And (Not AppSettings.ToggleHidden_Files_C)) Then
                                        Try
                                            ' A failure on one file is reported to the build
                                            ' output and the loop moves on to the next file.
                                            addingToFolder.ProjectItems.AddFromFile(coreFile.FullName)
                                        Catch ex As Exception
                                            builderMessage("Unable to add core file '" & coreFile.Name & "' to this project" & vbCrLf & ex.Message)
                                        End Try
                                    End If
                                Else
                                    Try
                                        ' Replacing the source folder prefix with ProjectPath maps
                                        ' <core folder>\wiring.c to <project
                                        ' dir>\src\<nickName>\core\wiring.c. The project item then
                                        ' refers to the project-local path instead of the board's
                                        ' folder.
                                        addingToFolder.ProjectItems.AddFromFile(coreFile.FullName.Replace(sourceDirectory.FullName, ProjectPath))
                                    Catch ex As Exception
                                        builderMessage("Unable to add core file '" & coreFile.Name & "' to this project" & vbCrLf & ex.Message)
                                    End Try
                                End If
                            End If
                        Next

                        ' Yields to the IDE after the top-level files are added and before the
                        ' recursive pass over the core tree starts.
                        UIYield()

                        Dim depth As Integer = 0
                        'recurse the source tree attempting to add all files to a virtual or "xyz-Files" folder
                        'this makes sure we get all the angry"*.hh" and other random files.
                        AddSourcesRecurring(addingToFolder, New System.IO.DirectoryInfo(coreDirectory), linkFiles, ProjectPath, False)

                        Try
                            ' Variant files go into the variants folder created earlier, again
                            ' filtered by extension. A failure on a single file is swallowed
                            ' silently, while a failure reading the directory shows one message
                            ' box.
                            If Not oBoard Is Nothing AndAlso oBoard.HasVariant Then
                                Try
                                    Dim VariantDirectory = New System.IO.DirectoryInfo(oBoard.boardVariantFullPath)
                                    For Each variantFile In VariantDirectory.GetFiles("*.*")
                                        If ";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" & variantFile.Extension.ToLower & ";") <> -1 Then
                                            Try
                                                If linkFiles Then
                                                    oVariantsFolder.ProjectItems.AddFromFile(variantFile.FullName)
                                                Else
                                                    ' Copy mode rewrites the variant path in the same
                                                    ' way, from the board's variant folder to <project
                                                    ' dir>\src\<nickName>\variants\<variant name>.
                                                    oVariantsFolder.ProjectItems.AddFromFile(variantFile.FullName.Replace(VariantDirectory.FullName, boardVariantPath))
                                                End If
                                            Catch
                                            End Try
                                        End If
                                    Next
                                Catch ex As Exception
                                    MsgBox("Board Workbench was unable to add the boards variants sources", MsgBoxStyle.OkOnly)
                                End Try
                            End If
                        Catch ex As Exception
                        End Try

                        Try
                            ' Collapses the core folder in the solution tree; any error here is
                            ' ignored because the files have already been added.
                            SolutionCollapse(addingToFolder)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Gives the sketch project a shared-project reference to a generated .vcxitems for the board's
    ''' variant instead of adding files to it directly. When the shared project could be added to
    ''' the solution, the variant sources are then linked into that shared project's own variants
    ''' folder.
    ''' </summary>
    Friend Sub AddBoardCoreVariantToProject(ByVal oProject As Object, ByVal oBoard As TorneZaAPI.Board, _
                                            Optional ByVal forceShowExtraFiles As Boolean = False, _
                                            Optional ByVal nickName As String = "_micro-api-readonly", Optional ByVal linkFiles As Boolean = True, Optional ByVal incLibFolder As Boolean = True)
        ' Boards without a variant return at once, so nothing is generated and existing references
        ' are left as they are.
        If oBoard Is Nothing OrElse oBoard.HasVariant = False Then Return
        If oProject Is Nothing Then Return
        If oBoard Is Nothing Then Return
        Dim coreDirectory As String = oBoard.CoreFolder
        Dim variantDirectory As String = oBoard.CoreFolder

        Dim CoreFolderName As String = ""
        'sometimes, boards.xml just does not define variants.
        If Not String.IsNullOrEmpty(oBoard.boardVariantFullPath) Then
            ' CoreFolderName holds the variant folder's last path segment, or an empty string when
            ' the board defines no variant path.
            Dim boardVariantFolder = New System.IO.DirectoryInfo(oBoard.boardVariantFullPath)
            CoreFolderName = boardVariantFolder.Name
        End If

        Dim bDynamic As Boolean = True
        If bDynamic Then
            ' detect if we should force the show of advanced files
            ' with a bit of luck we will know the targetted board but no build option may have been set
            Dim platFormFolder As String = oProject.FullName
            Dim fiProject As New System.IO.FileInfo(platFormFolder)
            Dim subFolder As String = fiProject.DirectoryName

            ' The name joins package, platform, version and variant folder with dots and then
            ' appends the variant suffix with no separator. For example package P, platform Q,
            ' version 1.0 and variant V give "P.Q.1.0.V" followed by the suffix.
            Dim __uniqueProjectName = oBoard.TargetPackage.Name & "." & oBoard.TargetPlatform.Name & "." & oBoard.[get]("version") & "." & CoreFolderName & AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix
            ' A relative folder, the read-only platform projects setting followed by the platform
            ' name; the variants subfolder is appended in the call below.
            Dim PlatformPublicFolder As String = AppSettings.ReadonlyPlatformProjectsFolderName & "\" & oBoard.TargetPlatform.Name

            Dim vcxItemsFilename As String = Visual.Micro.MicroProjectAPI.PlatformProjectHelper.CreateSharedProjectForPlatform(oBoard, PlatformPublicFolder & "\variants", oBoard.boardVariantFullPath, Nothing, True, __uniqueProjectName)

            ' If the sketch already has a reference whose path ends with the override suffix, that
            ' reference wins and the method stops. The shared project file has still been created
            ' by the call above at this point.
            If VCProjectReferencesLabelNameAlreadyExists(oProject, AppSettings.OverridePlatformVariantProjectNameSuffix) Then
                Return
            End If

            Dim oProjectItem As EnvDTE.Project = Nothing

            Dim oFailed As Boolean = False

            Try
                ' The shared project is filed under a solution folder path of <dynamic projects
                ' folder>\<package>\<platform>. Any failure is recorded in oFailed instead of
                ' being raised.
                oProjectItem = SolutionFolderHelper.SolutionFolderGetOrCreateAsSolutionFolder(AppSettings.DynamicallyCreatedPlatformProjectsSolutionFolderName & "\" & oBoard.TargetPackage.Name & "\" & oBoard.TargetPlatform.Name).AddFromFile(vcxItemsFilename)
            Catch ex As Exception
                oFailed = True
            End Try

            If oProjectItem Is Nothing Then
                ' When adding fails because the project is already loaded, the existing DTE
                ' project for the same .vcxitems file is looked up instead.
                oProjectItem = GetDTEProject(vcxItemsFilename)
            End If

            ' Old variant references are removed before the new one is added. The new reference
            ' ends with the same suffix and would be removed too if the order were reversed.
            VCProjectReferencesRemoveDynamicVariant(oProject)
            VCProjectReferencesAddSharedProject(oProject, vcxItemsFilename)

            If oFailed Then
            Else
                ' From here on oProject is the shared variant project, not the sketch project, so
                ' displayFiles and every folder below refer to the shared project.
                oProject = oProjectItem

                Dim oFolder As EnvDTE.ProjectItem = Nothing
                Dim oSubFolder As ProjectItem = Nothing
                Dim parentFolder As Object

                Dim sPrjName As String
                Dim oDirectory As IO.DirectoryInfo

                sPrjName = oProject.FullName

                ' work out where the project files are stored so we can add them into the project file
                Dim fiProject2 As New System.IO.FileInfo(sPrjName)
                oDirectory = fiProject2.Directory

                ' get the current user option
                Dim displayFiles As Boolean = forceShowExtraFiles
                If forceShowExtraFiles = False Then
                    If linkFiles Then
                        displayFiles = IsShowingAllFiles(oProject)
                    Else
                        If IsShowingImportedCore(oProject) Then
                            displayFiles = False
                        Else
                            displayFiles = True
                        End If
                    End If
                End If

                Dim ProjectPath As String = IO.Path.Combine(oDirectory.FullName, "src\" & nickName & "\core")

                If Not bDynamic Then
                    Dim srcFolder As EnvDTE.ProjectItem = Nothing
                    Try
                        srcFolder = oProject.ProjectItems.Item("src")
                    Catch ex As Exception
                    End Try
                    If srcFolder Is Nothing Then
                        Try
                            srcFolder = oProject.ProjectItems.AddFolder("src", Constants.vsProjectItemKindVirtualFolder)
                        Catch exc As Exception
                        End Try
                        If srcFolder Is Nothing Then srcFolder = oProject.ProjectItems.Item("src")
                    End If
                    If srcFolder Is Nothing Then
                        Return
                    End If

                    Try
                        parentFolder = srcFolder.ProjectItems.Item(nickName)
                    Catch ex As Exception
                    End Try

                    If Not parentFolder Is Nothing And linkFiles Then
                        parentFolder.Remove()
                        parentFolder = Nothing
                    End If

                    Try
                        If parentFolder Is Nothing Then
                            parentFolder = srcFolder.ProjectItems.AddFolder(nickName, Constants.vsProjectItemKindVirtualFolder)
                        End If
                    Catch ex As Exception
                        MsgBox("Unable to add and arduino 'virtual folder' to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                        Return
                    End Try

                    If parentFolder Is Nothing Then
                        Return
                    End If
                Else
                    ' The variants virtual folder is created at the root of the shared project
                    ' rather than under src.
                    parentFolder = oProject
                End If

                If oBoard.HasVariant Then
                    oSubFolder = oFolder
                    If oSubFolder Is Nothing Then
                        oSubFolder = parentFolder.ProjectItems.AddFolder("variants", Constants.vsProjectItemKindVirtualFolder)
                    End If

                    If displayFiles Then

                        Dim platform_Dir As String = IO.Path.Combine(oDirectory.FullName, "src\" & nickName)

                        Try
                            If Not oBoard Is Nothing Then
                                Try
                                    Dim variantSourceDirectory = New System.IO.DirectoryInfo(oBoard.boardVariantFullPath)
                                    For Each variantFile In variantSourceDirectory.GetFiles("*.*")
                                        If ";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" & variantFile.Extension.ToLower & ";") <> -1 Then
                                            Try
                                                If linkFiles Then
                                                    ' Only link mode adds anything here; in copy mode
                                                    ' the variants folder is created but left empty.
                                                    oSubFolder.ProjectItems.AddFromFile(variantFile.FullName)
                                                End If
                                            Catch
                                            End Try
                                        End If
                                    Next
                                Catch ex As Exception
                                    MsgBox("Board Workbench was unable to add the boards variants sources", MsgBoxStyle.OkOnly)
                                End Try
                            End If
                        Catch ex As Exception
                        End Try


                    End If
                End If
            End If
        End If
        Return

    End Sub

    ''' <summary>
    ''' Each of these wrappers removes references whose lowercase path ends with the given setting
    ''' suffix, or with that suffix followed by ".vcxitems".
    ''' </summary>
    Private Sub VCProjectReferencesRemoveDynamicCore(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix)
    End Sub
    Private Sub VCProjectReferencesRemoveDynamicCoreAndVariant(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix)
    End Sub

    Private Sub VCProjectReferencesRemoveDynamicVariant(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix)
    End Sub
    Private Sub VCProjectReferencesRemoveDynamicLibraries(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix)
    End Sub
    Private Sub VCProjectReferencesRemoveDynamicLibrary(ByVal oProject As Object, ByVal libName As String)
        ' Library references are matched per library by prefixing the library name to the library
        ' suffix.
        VCProjectReferencesRemoveEndingWith(oProject, libName & AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix)
    End Sub
    ''' <summary>
    ''' Returns True when a matching reference exists. Otherwise the function falls through and
    ''' returns Boolean's default, False.
    ''' </summary>
    Private Function VCProjectReferencesLabelNameAlreadyExists(ByVal oProject As Object, ByVal itemName As String) As Boolean
        If VCProjectReferencesFindEndingWith(oProject, itemName) IsNot Nothing Then Return True
    End Function
    Private Function VCProjectReferencesFindEndingWith(ByVal oProject As Object, ByVal EndingWithText As String) As Object
        Dim info As Microsoft.VisualStudio.VCProjectEngine.VCReferences
        ' oProject must be a DTE project whose Object is a VCProject; any other project type makes
        ' this cast throw.
        info = CType(oProject.Object, Microsoft.VisualStudio.VCProjectEngine.VCProject).VCReferences
        Dim vcReference As Microsoft.VisualStudio.VCProjectEngine.VCReference
        Dim i As Integer
        ' References are indexed from 1 to Count, and this loop walks them from the end, returning
        ' the first match found from the last reference backwards.
        For i = info.Count To 1 Step -1
            vcReference = info.Item(i)
            ' Only the path is lowered, so the suffix must be passed in lowercase to ever match.
            Dim reference As String = vcReference.FullPath.ToLower
            If reference.EndsWith(EndingWithText) Then Return vcReference
            ' The second test lets a suffix such as "x.variant" also match a shared project file
            ' ending in "x.variant.vcxitems".
            If reference.EndsWith(EndingWithText & ".vcxitems") Then Return vcReference
        Next i
        Return Nothing
    End Function

    Private Sub VCProjectReferencesRemoveEndingWith(ByVal oProject As Object, ByVal EndingWithText As String)
        Dim info As Microsoft.VisualStudio.VCProjectEngine.VCReferences
        info = CType(oProject.Object, Microsoft.VisualStudio.VCProjectEngine.VCProject).VCReferences
        Dim vcReference As Microsoft.VisualStudio.VCProjectEngine.VCReference
        Dim i As Integer
        ' Walking from Count down to 1 keeps the remaining indexes valid while references are
        ' removed during the loop.
        For i = info.Count To 1 Step -1
            vcReference = info.Item(i)
            Dim reference As String = vcReference.FullPath.ToLower
            If reference.EndsWith(EndingWithText) Then
                vcReference.Remove()
            ElseIf reference.EndsWith(EndingWithText & ".vcxitems") Then
                vcReference.Remove()
            End If
        Next i
    End Sub

    Private Sub VCProjectReferencesAddSharedProject(ByVal oProject As Object, ByVal vcxItemsPath As Object)
        ' fullyLoadProject is never assigned, so it is passed as False.
        Dim fullyLoadProject As Boolean
        Try
            ' The call is late bound through Object; a failure is reported to the build output
            ' along with the shared project path instead of being raised.
            oProject.Object.VCReferences.AddSharedProjectReference(vcxItemsPath, fullyLoadProject)
        Catch ex As Exception
            builderMessage("Unable to add a shared c++ project reference to " + oProject.Name + vbCrLf + "Shared Project: file:///""" + vcxItemsPath + """")
        End Try
    End Sub
#End Region
#Region "   Board Menus"


    Sub ExecCmdOtherSerialPortSelected(ByVal commandName As String)
        If Not ArduinoOtherSerialPortMenu Is Nothing Then
            Dim per As CommandBarControl
            per = AddInShared.FindMenuControlByTagThreadSafe(ArduinoOtherSerialPortMenu, commandName)
            If per Is Nothing Then
                MsgBox("Still loading application or port not found. Please wait a second or change the port", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Return
            Else
                Dim per2 As CommandBarButton
                per2 = per
                Dim portName As String = commandName.Replace("OtherSerialPort_", "").Replace("__", ".")
                ShowSerialToolWindowThreadSafe(portName, "")

            End If
        End If

    End Sub
    ''' <summary>
    ''' Unlike the other-port command, the selected port is stored and applied to the project even
    ''' when the serial port menu is Nothing. The method returns early only when the menu exists but
    ''' has no control with this tag.
    ''' </summary>
    Sub ExecCmdSerialPortSelected(ByVal commandName As String)
        If Not ArduinoSerialPortMenu Is Nothing Then
            Dim per As CommandBarControl
            per = AddInShared.FindMenuControlByTagThreadSafe(ArduinoSerialPortMenu, commandName)
            If per Is Nothing Then
                MsgBox("Still loading. Please wait a second", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Return
            Else
                Dim per2 As CommandBarButton
                per2 = per
                SelectedPortButton = Nothing
                ' The CommandBarControl is converted implicitly to a CommandBarButton, so a
                ' control of any other type would throw here.
                SelectedPortButton = per2
            End If
        End If
        Dim portName As String = commandName.Replace("SerialPort_", "").Replace("__", ".")
        ' SelectedPort is only assigned when it actually changes, but SetProjectPort is called
        ' every time.
        If SelectedPort <> portName Then SelectedPort = portName
        SetProjectPort(portName, Nothing)
    End Sub

    ''' <summary>
    ''' Clears the cached board names for the combo box so they are rebuilt on next use, except
    ''' while the add-in is shutting down.
    ''' </summary>
    Private Sub RefreshCommandBarBoards()
        If IsShuttingDown Then Return

        Helper.BoardNamesComboListData = Nothing
    End Sub

    ''' <summary>
    ''' Returns "Unknown_Configuration_Name" with no solution open. It falls back to "Release" when
    ''' there is no active configuration or when reading the name throws.
    ''' </summary>
    Function GetSolutionPlatform() As String
        If AppObject.Solution Is Nothing Then Return "Unknown_Configuration_Name"
        Try
            If AppObject.Solution.SolutionBuild.ActiveConfiguration Is Nothing Then Return "Release"
            Return TorveZaProject.GetActiveSolutionConfigurationName(AppObject)
        Catch ex As Exception
            Return "Release"
        End Try
    End Function

    Function GetProjectPlatform(ByVal oProject As Object) As String
        ' Reads the platform name through the cached project wrapper, which is created when the
        ' project is not yet cached.
        Return GetTorveZaProjectFromCacheOrNew(oProject).GetProjectPlatformName
    End Function

    Private Sub debugPrintControlNames(ByVal o)
        Dim sList As New List(Of String)
        ' Lists each control's caption and type name separated by a tab, one control per line, and
        ' shows the list as a single status message.
        For Each per As CommandBarControl In o.Controls
            sList.Add(per.Caption + vbTab + per.GetType.ToString)
        Next
        statusMessage(Join(sList.ToArray, Environment.NewLine))
    End Sub

    ''' <summary>
    ''' Invoke runs the read on the control's UI thread when called from another thread. The result
    ''' is only ever Checked or Unchecked, taken from the Checked property, so an indeterminate box
    ''' reads as whatever Checked reports.
    ''' </summary>
    Shared Function readCheckboxState(ByVal varControl As System.Windows.Forms.CheckBox) As CheckState
        If varControl.InvokeRequired Then
            Return varControl.Invoke(New Func(Of CheckState)(Function() If(varControl.Checked, CheckState.Checked, CheckState.Unchecked)))
        End If
        Return If(varControl.Checked, CheckState.Checked, CheckState.Unchecked)
    End Function

    Shared Function readControlText(ByVal varControl As System.Windows.Forms.Control) As String
        ' Reads Text on the owning UI thread via Invoke when needed, and directly otherwise.
        If varControl.InvokeRequired Then
            Return varControl.Invoke(New Func(Of String)(Function() varControl.Text))
        End If
        Return varControl.Text
    End Function
#End Region
End Class
