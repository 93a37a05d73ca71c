' Handles board and programmer selection for sketch projects and keeps the project's toolchain
' settings in step with them: symbol defines, forced includes and include paths. It also finds or
' creates library folders and mirrors source trees into the project.
' SetProjectVCCLCompilerPreProcessorDefs loads the toolchain options into
' _lastprojectToolchainOptions and clears that field when it finishes. AS_AddToolchainDirectory
' edits only that field's include paths, so include directories added by AddSourcesRecurring reach
' the options only while the field is set. Include paths and defines are also recorded in
' per-project history properties stored on the project handle.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports System.Runtime.InteropServices
Imports Visual.Micro
Imports Visual.Micro.Utils
Imports Visual.Micro.Visual.Studio.Utils
Imports Visual.Micro.Processing.Sketch
Imports System.IO
Imports System.Xml.XPath
Imports Atmel.Studio.Services
Imports Atmel.Studio.Extensibility
Imports Atmel.Studio.Extensibility.Toolchain
Imports Atmel.Studio.Toolchain
Imports Atmel.Studio.Services.Comm

Partial Public Class AddInApp
    Inherits TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window


    Friend Const TORVEZA_AppShortTitle = "Sketch Add-in"

    Friend TorveZaToolBarBoardsCombo As CommandBarComboBox


#Region "Vista and Win7 shell integration requirements"

    ''' <summary>
    ''' Wraps the IDE main window's HWnd so the add-in can serve as the IWin32Window owner for
    ''' dialogs.
    ''' </summary>
    Public ReadOnly Property Handle As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return (New IntPtr(_applicationObject.MainWindow.HWnd))
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Walks src, then sketch-api (or sketch-api-readonly if that is missing), then libraries, and
    ''' returns Nothing if the project, src or both api folders are absent. Only the final libraries
    ''' physical folder is created on demand.
    ''' </summary>
    Private Function GetLibSolutionProjectItem(ByVal oProject As Project) As ProjectItem
        If oProject Is Nothing Then
            oProject = Me.ActiveProject
        End If
        If oProject Is Nothing Then Return Nothing

        Dim Src As ProjectItem = Nothing
        Dim oLibFolder As ProjectItem = Nothing

        ' ProjectItems.Item throws when no item has that name, so a missing folder shows up as an
        ' exception that is swallowed, leaving the variable Nothing.
        Try
            Src = oProject.ProjectItems.Item("src")
        Catch ex As Exception

        End Try
        If Src Is Nothing Then Return Nothing

        Try
            oLibFolder = Src.ProjectItems.Item("sketch-api")
        Catch e As Exception

        End Try
        If oLibFolder Is Nothing Then
            Try
                oLibFolder = Src.ProjectItems.Item("sketch-api-readonly")
            Catch e As Exception

            End Try
        End If

        If oLibFolder Is Nothing Then Return Nothing

        ' From here Src points at whichever api folder was found, so libraries is looked up
        ' beneath it.
        Src = oLibFolder

        Try
            oLibFolder = Src.ProjectItems.Item("libraries")
        Catch e As Exception

        End Try

        If oLibFolder Is Nothing Then
            oLibFolder = Src.ProjectItems.AddFolder("libraries", EnvDTE.Constants.vsProjectItemKindPhysicalFolder)
        End If
        Return oLibFolder
    End Function

    ''' <summary>
    ''' Returns the virtual folder named GroupName under the project's _libraries folder, creating
    ''' either folder on first use; returns Nothing only when there is no project.
    ''' </summary>
    Private Function GetLibGroupProjectItem(ByVal GroupName As String, Optional ByVal oProject As Project = Nothing) As ProjectItem
        If oProject Is Nothing Then
            oProject = Me.ActiveProject
        End If
        If oProject Is Nothing Then Return Nothing

        Dim ArduinoCore As ProjectItem = Nothing
        Try
            ArduinoCore = oProject.ProjectItems.Item("_libraries")
        Catch e As Exception

        End Try

        Dim res As ProjectItem = Nothing
        ' A new _libraries folder is seeded with the Core, Board, User and Parent groups, so those
        ' names resolve on the lookup below without another AddFolder.
        If ArduinoCore Is Nothing Then
            ArduinoCore = oProject.ProjectItems.AddFolder("_libraries", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
            ArduinoCore.ProjectItems.AddFolder("Core", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
            ArduinoCore.ProjectItems.AddFolder("Board", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
            ArduinoCore.ProjectItems.AddFolder("User", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
            ArduinoCore.ProjectItems.AddFolder("Parent", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
        End If
        If ArduinoCore Is Nothing Then Return Nothing

        Try
            res = ArduinoCore.ProjectItems.Item(GroupName)
        Catch e As Exception

        End Try
        If res Is Nothing Then
            res = ArduinoCore.ProjectItems.AddFolder(GroupName, EnvDTE.Constants.vsProjectItemKindVirtualFolder)
        End If
        Return res
    End Function

    Friend Sub SetProjectVCCLCompilerIncludes(ByVal oProject As Project, ByVal libPaths As String)

    End Sub

    Private Sub ConvertArduinoToAtmel(ByVal oProject As Project)
    End Sub


    ''' <summary>
    ''' Syncs the project's C and C++ symbol defines with procDefList and strips the
    ''' "-include=arduino.h" forced include; ForcedIncludes is not read here. Any error is shown in
    ''' a message box rather than thrown.
    ''' </summary>
    Friend Sub SetProjectVCCLCompilerPreProcessorDefs(ByVal oProject As Project, ByVal procDefList As List(Of String), ByVal ForcedIncludes As String)

        Try
            Dim prjHandle As IProjectHandle
            Dim lastProjectToolChainOptions As ProjectToolchainOptions

            ' A project whose Object is not an IProjectHandle, or whose options cannot be read,
            ' ends the method silently before anything is changed.
            Try
                prjHandle = oProject.Object
                ' The field is set here so AS_AddToolchainDirectory can edit these same options
                ' until the field is cleared at the end.
                _lastprojectToolchainOptions = AS_GetProjectToolchainOptions(oProject)
                lastProjectToolChainOptions = _lastprojectToolchainOptions
            Catch ex As Exception
                Exit Sub
            End Try

            Dim bRequiresUpdate = False


            Dim toolChain As String

            ' A case-insensitive "avr" anywhere in the toolchain name chooses avrgcc; every other
            ' toolchain falls to armgcc.
            If prjHandle.ToolchainName.ToLower.IndexOf("avr") > -1 Then
                toolChain = "avrgcc"
            Else
                toolChain = "armgcc"
            End If

            Dim aBoard = SelectedBoard(oProject)
            AS_SetMcuDevice(oProject, aBoard)

            ' Whenever a C compiler section exists, an update is forced, with or without the
            ' forced include present. The define comparison below therefore runs only when that
            ' section is absent.
            If lastProjectToolChainOptions.CCompiler IsNot Nothing Then
                If lastProjectToolChainOptions.CCompiler.MiscellaneousSettings.IndexOf("-include=arduino.h") > -1 Then
                    lastProjectToolChainOptions.CCompiler.MiscellaneousSettings = lastProjectToolChainOptions.CCompiler.MiscellaneousSettings.Replace("-include=arduino.h", "")
                End If
                If lastProjectToolChainOptions.CppCompiler IsNot Nothing AndAlso lastProjectToolChainOptions.CppCompiler.MiscellaneousSettings.IndexOf("-include=arduino.h") > -1 Then
                    lastProjectToolChainOptions.CppCompiler.MiscellaneousSettings = lastProjectToolChainOptions.CppCompiler.MiscellaneousSettings.Replace("-include=arduino.h", "")
                End If
                bRequiresUpdate = True
            End If

            If Not bRequiresUpdate Then
                ' "__cplusplus" is never compared or written. A define counts as missing only when
                ' a compiler already has at least one define: with an empty list, Count > 0 is
                ' false and no update is triggered.
                For Each sDefine As String In procDefList
                    If sDefine = "__cplusplus" Then
                    ElseIf (lastProjectToolChainOptions.CppCompiler IsNot Nothing AndAlso (lastProjectToolChainOptions.CppCompiler.SymbolDefines.Count > 0 And lastProjectToolChainOptions.CppCompiler.SymbolDefines.IndexOf(sDefine) = -1)) _
                    OrElse (lastProjectToolChainOptions.CCompiler IsNot Nothing AndAlso (lastProjectToolChainOptions.CCompiler.SymbolDefines.Count > 0 And lastProjectToolChainOptions.CCompiler.SymbolDefines.IndexOf(sDefine) = -1)) Then
                        bRequiresUpdate = True
                        Exit For
                    End If
                Next
            End If

            ' Both define lists are rebuilt from scratch in procDefList order, so defines not in
            ' the new list are dropped and the two compilers end up with identical lists.
            If bRequiresUpdate Then
                If lastProjectToolChainOptions.CppCompiler IsNot Nothing Then lastProjectToolChainOptions.CppCompiler.SymbolDefines.Clear()
                If lastProjectToolChainOptions.CCompiler IsNot Nothing Then lastProjectToolChainOptions.CCompiler.SymbolDefines.Clear()
                For Each sDefine As String In procDefList
                    If sDefine = "__cplusplus" Then
                    Else
                        If lastProjectToolChainOptions.CppCompiler IsNot Nothing Then lastProjectToolChainOptions.CppCompiler.SymbolDefines.Add(sDefine)
                        If lastProjectToolChainOptions.CCompiler IsNot Nothing Then lastProjectToolChainOptions.CCompiler.SymbolDefines.Add(sDefine)
                    End If
                Next
            End If
            If bRequiresUpdate Then AS_SetProjectToolchainOptions(oProject, lastProjectToolChainOptions)

            ' Clearing the field turns off later AS_AddToolchainDirectory calls until the options
            ' are loaded again.
            _lastprojectToolchainOptions = Nothing

        Catch ex As Exception
            MsgBox(String.Format("Unable to set Atmel Studio Cpp project defines{0}{1}", vbCrLf, ex.ToString), MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
        End Try
    End Sub

    Public Sub SetProjectCPPRuleProperty(ByVal oProject As Project, ByVal sectionName As String, ByVal propertyName As String, ByVal propertyValue As String)
        Throw New NotImplementedException("SetProjectCPPRule!")
    End Sub



    Public Sub ExecCmdProgrammerSelected(ByVal commandName As String)
        ' A command such as "ToolsProgrammer_X" yields the programmer name "X".
        Dim ProgrammerName = commandName.Replace("ToolsProgrammer_", "")

        ' Choosing the programmer that is already active with upload-via-programmer on toggles it
        ' off; any other choice selects it and turns programmer upload on.
        If SelectedProgrammerName = ProgrammerName And AppSettings.ProgrammerUploadUsing Then
            SelectedProgrammerName = ""
            AppSettings.ProgrammerUploadUsing = False
        Else
            SelectedProgrammerName = ProgrammerName
            AppSettings.ProgrammerUploadUsing = True
        End If

    End Sub

    'apply any IDE settings based on the incoming board
    Public Sub ExecCmdIdeAndBoardSelected(ByVal oBoard As TorneZaAPI.Board)
        ' Switches the current application first when the board belongs to a different one, so the
        ' board-name lookup below searches that application's board list.
        If oBoard.Mcuapp IsNot TorneZaAPI.SketchBase.mcuApplicationCurrent Then
            TorneZaAPI.SketchBase.setCurrentMcuApp(oBoard.Mcuapp.getName)
        End If


        Me.ExecCmdBoardSelected(oBoard.BoardName, True)
    End Sub
    ' handles selection of a board
    Public Sub ExecCmdBoardSelected(ByVal commandName As String, Optional ByVal force As Boolean = False, Optional ByVal brdDesc As String = "")
        If TorneZaAPI.SketchBase.CurrentMCUApplication Is Nothing Then Exit Sub

        If Not TorneZaAPI.SketchBase.CurrentMCUApplication.HasBoards Then Exit Sub
        ' Replace removes every "Board_" in the command name, so "Board_X" becomes "X".
        Dim newBoard = commandName.Replace("Board_", "") ' grab out the bit we really want

        newBoard = RevertMacroFriendlyBoardName(newBoard) 'CommandBar trims out odd chars '#'

        ' The name is tried first; the description is tried only when the name is not found and a
        ' description was passed.
        Dim n = TorneZaAPI.SketchBase.Boards.IndexOf(newBoard)
        If n = -1 And Not String.IsNullOrEmpty(brdDesc) Then
            n = TorneZaAPI.SketchBase.CurrentMCUApplication.resolveBoardByDescription(brdDesc)
        End If
        If n = -1 Then
            ' remember this board isn't available.  So we pick the next zero one!
            _applicationObject.StatusBar.Text = "The microcontroller/board was not found in the list. The first available board has been selected."

        End If


        ' An index of -1 is passed straight on when neither lookup matched, after the status bar
        ' message above.
        SketchEditor.SelectedBoardIndex = n

        Dim oBrd As TorneZaAPI.Board = SketchEditor.SelectedBoard
        DefaultBoard = oBrd

        ' UI updates are wrapped separately so a failing combo or event handler does not stop the
        ' project from being updated.
        Try
            Me.OnQueryUICurrentBoardChanged(oBrd)
        Catch
        End Try

        Try
            Me.TorveZaToolBarBoardsCombo.TooltipText = oBrd.BoardDesc
        Catch
        End Try

        'project wise we only affect the startup project
        Try
            Dim startupProject As Project = Nothing
            ' The active project is preferred. The startup-or-active project is used only when the
            ' active one is not a sketch project.
            If IsSketchProject(Me.ActiveProject) Then
                startupProject = Me.ActiveProject
            ElseIf IsSketchProject(Me.StartupOrActiveProject) Then
                startupProject = Me.StartupOrActiveProject
            End If

            ' A project that is not a sketch is handled as a plain GCC project and the sketch
            ' property steps are skipped.
            If startupProject Is Nothing And Me.ActiveProject IsNot Nothing Then
                AS_GccProjectSketchBoardSelected(Me.ActiveProject, oBrd)
                Return
            End If

            If startupProject Is Nothing Then Return

            SetProjectBoardProperties(startupProject, oBrd)
            If IsShowingLinkedFiles(startupProject) Then
                ShowAllExtraFiles(startupProject)
            End If
            ProjectIntelliRefreshRequired = True

        Catch
        End Try
        Return
    End Sub


    ''' <summary>
    ''' Mirrors each subdirectory of arduinoFolder under pi, depth first. With link True, source
    ''' files are linked from their place and that directory becomes an include path. With link
    ''' False, a matching folder is made under pi's URL, used as the include path, and files are
    ''' copied there.
    ''' </summary>
    Public Sub AddSourcesRecurring(ByVal pi As ProjectItem, ByVal arduinoFolder As System.IO.DirectoryInfo, Optional ByVal link As Boolean = True)
        Try
            For Each f As System.IO.DirectoryInfo In arduinoFolder.GetDirectories()
                ' In copy mode the include path is the new folder beside pi on disk, which is
                ' created first if needed.
                If Not link Then


                    Dim path As String = System.IO.Path.Combine(pi.Object.Url, f.Name)
                    'create the directory on disk if need be
                    Try
                        If Not System.IO.Directory.Exists(path) Then
                            System.IO.Directory.CreateDirectory(path)
                        End If
                    Catch e As Exception
                    End Try


                    AS_AddToolchainDirectory(pi.ContainingProject, path, "")


                Else
                    AS_AddToolchainDirectory(pi.ContainingProject, f.FullName, "")

                End If

                ' The project folder is reused when it already exists, so running this twice does
                ' not add duplicate folders.
                Dim existingFolder As EnvDTE.ProjectItem = Nothing
                Try
                    existingFolder = pi.ProjectItems.Item(f.Name)
                Catch ex As Exception
                End Try
                If (existingFolder Is Nothing) Then existingFolder = pi.ProjectItems.AddFolder(f.Name, EnvDTE.Constants.vsProjectItemKindPhysicalFolder)


                For Each file As System.IO.FileInfo In f.GetFiles("*.*")
                    ' Only C, C++, assembler and header files are taken. For example ".CPP" is
                    ' lowercased to ".cpp", and ";.cpp;" is found in the list, while ".hpp" is
                    ' skipped.
                    If ";.cpp;.c;.s;.h;.hh;".IndexOf(";" & file.Extension.ToLower & ";") <> -1 Then
                        Dim _project As Atmel.Studio.Services.IProjectHandle = pi.ContainingProject.Object

                        If Not link Then

                            Dim copiedFilePath As String = System.IO.Path.Combine(existingFolder.FileNames(0), file.Name)
                            ' In copy mode a file already present at the destination is just added
                            ' to the project rather than copied again.
                            If System.IO.File.Exists(copiedFilePath) Then
                                existingFolder.ProjectItems.AddFromFile(copiedFilePath)
                            Else
                                _project.AddFile(file.FullName, existingFolder.FileNames(0), link)
                            End If
                        Else
                            _project.AddFile(file.FullName, existingFolder.FileNames(0), link)
                        End If

                    End If

                Next
                'recursive until files are exhausted
                AddSourcesRecurring(existingFolder, New System.IO.DirectoryInfo(f.FullName), link)
            Next

        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds sPath to the front of both compilers' include paths in _lastprojectToolchainOptions and
    ''' records it in the path history. It does nothing for paths under "bin\micro platforms" or
    ''' while that field is Nothing.
    ''' </summary>
    Private Sub AS_AddToolchainDirectory(ByVal oProject As Project, ByVal sPath As String, ByVal virtualPath As String)
        If sPath.ToLower.IndexOf("bin\micro platforms") > -1 _
            Or sPath.ToLower.IndexOf("bin/micro platforms") > -1 Then Exit Sub

        Dim lastProjectToolChainOptions As ProjectToolchainOptions

        Dim sTemp As String = Path.GetDirectoryName(oProject.FullName)
        sTemp = sTemp.Replace("/", "\")
        sPath = sPath.Replace("/", "\")
        Dim shortPath As String = ""

        ' A path inside the project folder (case-insensitive prefix test) is made relative to the
        ' project's src folder, with "..\" prefixed whenever the helper changes the path. Any
        ' other path is kept absolute.
        If sPath.ToLower.IndexOf(sTemp.ToLower) = 0 Then
            shortPath = Global.Visual.Micro.Utils.VmPathHelper.MakeRelativePath(Path.Combine(Path.GetDirectoryName(oProject.FullName), "src"), sPath)

            If shortPath <> sPath Then
                shortPath = "..\" & shortPath
            End If
        Else
            shortPath = sPath
        End If

        ' Forward slashes are used in the stored include path, while sPath keeps backslashes for
        ' the duplicate test below.
        shortPath = shortPath.Replace("\", "/")

        lastProjectToolChainOptions = _lastprojectToolchainOptions

        If lastProjectToolChainOptions Is Nothing Then Exit Sub

        ' The path is inserted at position 0 when the list is empty or neither the full nor the
        ' short form is already listed. Newer paths therefore come before older ones.
        If (lastProjectToolChainOptions.CppCompiler IsNot Nothing AndAlso (lastProjectToolChainOptions.CppCompiler.IncludePaths.Count = 0 Or (lastProjectToolChainOptions.CppCompiler.IncludePaths.IndexOf(sPath) = -1) And lastProjectToolChainOptions.CppCompiler.IncludePaths.IndexOf(shortPath) = -1)) Then
            lastProjectToolChainOptions.CppCompiler.IncludePaths.Insert(0, shortPath)
        End If
        If (lastProjectToolChainOptions.CCompiler IsNot Nothing AndAlso (lastProjectToolChainOptions.CCompiler.IncludePaths.Count = 0 Or (lastProjectToolChainOptions.CCompiler.IncludePaths.IndexOf(sPath) = -1) And lastProjectToolChainOptions.CCompiler.IncludePaths.IndexOf(shortPath) = -1)) Then
            lastProjectToolChainOptions.CCompiler.IncludePaths.Insert(0, shortPath)
        End If

        ' History is saved even when the path was already in the options; the save skips
        ' duplicates itself.
        AS_VMSaveIncludedPathHistory(oProject, shortPath)

    End Sub
    Private Sub AS_VMClearIncludedPathHistory(ByVal oProject As Project)
        Try
            ' Setting the property to Nothing for every configuration drops the whole path
            ' history.
            DirectCast(oProject.Object, IProjectHandle).SetPropertyForAllConfiguration("VMSETTING_IncludePaths", Nothing)
        Catch e As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the stored semicolon-terminated path list, or "" when the property cannot be read.
    ''' </summary>
    Private Function AS_VMGetIncludedPathHistory(ByVal oProject As Project) As String
        Try
            Dim res = DirectCast(oProject.Object, IProjectHandle).GetProperty("VMSETTING_IncludePaths")
            Return res
        Catch e As Exception
        End Try
        Return ""
    End Function
    Private Sub AS_VMSaveIncludedPathHistory(ByVal oProject As Project, ByVal p As String)
        Try
            Dim oldSettings As String = DirectCast(oProject.Object, IProjectHandle).GetProperty("VMSETTING_IncludePaths")
            ' Entries are stored as "p;". Prefixing a ";" lets the first entry match too: with
            ' "a/;b/;" stored, ";a/;b/;" contains ";b/;", so "b/" is not added again.
            If (";" & oldSettings).IndexOf(";" & p & ";") = -1 Then
                oldSettings &= p & ";"
                DirectCast(oProject.Object, IProjectHandle).SetPropertyForAllConfiguration("VMSETTING_IncludePaths", oldSettings)
            End If
        Catch e As Exception
        End Try
    End Sub


    Private Sub AS_VMClearIncludedSymbolHistory(ByVal oProject As Project)
        Try
            DirectCast(oProject.Object, IProjectHandle).SetPropertyForAllConfiguration("VMSETTING_DefSymbols", Nothing)

        Catch e As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the stored symbol list, one entry per CRLF-ended line, or "" when the property
    ''' cannot be read.
    ''' </summary>
    Private Function AS_VMGetIncludedSymbolHistory(ByVal oProject As Project) As String
        Try
            Dim res = DirectCast(oProject.Object, IProjectHandle).GetProperty("VMSETTING_DefSymbols")
            Return res

        Catch e As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Unlike the path history, symbols are appended with no duplicate check, so saving the same
    ''' symbol twice stores it twice.
    ''' </summary>
    Private Sub AS_VMSaveIncludedSymbolHistory(ByVal oProject As Project, ByVal p As String)
        Try
            Dim oldSettings As String = DirectCast(oProject.Object, IProjectHandle).GetProperty("VMSETTING_DefSymbols")
            oldSettings &= p & vbCrLf
            DirectCast(oProject.Object, IProjectHandle).SetPropertyForAllConfiguration("VMSETTING_DefSymbols", oldSettings)

        Catch e As Exception
        End Try
    End Sub


End Class
