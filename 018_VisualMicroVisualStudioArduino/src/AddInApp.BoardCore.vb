' Adds a board's core, variant and library sources to an IDE project and handles the serial-port,
' command-bar and boards-menu UI. AddBoardCoreToProject builds a virtual folder tree
' src\<nickName>\core, variants\<variant> and libraries, and registers each real directory with
' AS_AddToolchainDirectory. Its linkFiles flag drives every branch: when True, stale folders are
' removed and files are linked from the board's install paths; when False, directories are created
' under the project and files and board definition texts are placed there. GetKnownCommandBar and
' GetCommandBar share the _FoundBars cache. RefreshCommandBarBoards re-enters itself on the UI
' thread through ctlInvokable before rebuilding the boards menu.
Imports Extensibility
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.RSAKey.Helper
Imports Visual.Micro.AS6.VisualStudio.Commands
Imports Atmel.Studio
Imports Atmel.Studio.Services
Imports Atmel.Studio.Extensibility
Imports Atmel.Studio.Extensibility.Toolchain
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.CommandBars

Imports Visual.Micro.Visual.Studio.Arduino.debug
Imports Visual.Micro.Utils

Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug

Imports System.Security
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Imports System.ComponentModel.Design
Imports System.Timers

Partial Public Class AddInApp
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer, IWin32Window


#Region "Ide Arduino UI Menu"

#End Region

    ''' <summary>
    ''' Puts the board into the project under src\&lt;nickName&gt;, either linking the board's
    ''' installed sources (linkFiles True) or copying them and writing board text files (linkFiles
    ''' False). It returns quietly when the project, the board or the cached toolchain options are
    ''' missing. IDE folder failures show a message box or a build message, and most per-file
    ''' failures are swallowed so one bad file does not stop the rest.
    ''' </summary>
    Friend Sub AddBoardCoreToProject(ByVal oProject As EnvDTE.Project, ByVal oBoard As Board, Optional ByVal forceShowExtraFiles As Boolean = False, Optional ByVal nickName As String = "sketch-api-readonly", Optional ByVal linkFiles As Boolean = True, Optional ByVal incLibFolder As Boolean = True)
        If oProject Is Nothing Then Return
        If oBoard Is Nothing Then Return

        Dim oBoardFolder As ProjectItem
        Dim coreFolder As String
        Dim oCoreFolder As ProjectItem
        Dim coreTargetPath As String
        Dim coreSourcePath As String
        Dim oLibrariesFolder As ProjectItem
        Dim projectDir As DirectoryInfo
        Dim projectFile As FileInfo

        ' Requires that _lastprojectToolchainOptions was captured earlier; beyond this null check
        ' the options are not used here.
        Dim toolchainOptions As ProjectToolchainOptions = _lastprojectToolchainOptions
        If toolchainOptions Is Nothing Then Return

        ' The project's automation object is cast to IProjectHandle, whose AddFile places files
        ' into a target folder with the linkFiles flag passed through.
        Dim projectHandle As IProjectHandle = CType(oProject.Object, IProjectHandle)
        coreSourcePath = oBoard.CoreFolder
        coreFolder = oBoard.CoreFolder
        Dim projectPath As String = oProject.FullName
        projectFile = New FileInfo(projectPath)
        projectDir = projectFile.Directory

        ' In link mode nothing is added unless the project shows all files or forceShowExtraFiles
        ' is set; copy mode always continues.
        If Not IsShowingAllFiles(oProject, nickName) And Not forceShowExtraFiles And linkFiles Then Return

        Dim oSrcFolder As ProjectItem = Nothing
        ' ProjectItems.Item throws when the name is absent, so the empty Catch leaves oSrcFolder
        ' as Nothing.
        Try
            oSrcFolder = oProject.ProjectItems.Item("src")
        Catch ex As Exception
        End Try
        Dim targetFolder As String
        Dim oVariantsFolder As ProjectItem

        If oSrcFolder Is Nothing Then
            Try
                ' A real src directory is created only in copy mode; in link mode the src folder
                ' exists only in the project tree.
                If Not Directory.Exists(projectDir.FullName & "\src") AndAlso Not linkFiles Then
                    Directory.CreateDirectory(projectDir.FullName & "\src")
                End If
                oSrcFolder = oProject.ProjectItems.AddFolder("src", "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}")
            Catch ex As Exception
                MsgBox("Unable to add 'virtual folder' to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Return
            End Try
            If oSrcFolder Is Nothing Then Return
        End If

        Try
            oBoardFolder = oSrcFolder.ProjectItems.Item(nickName)
        Catch ex As Exception
        End Try
        ' In link mode an existing board folder is dropped and rebuilt so it reflects the current
        ' board; in copy mode it is reused along with its copied files.
        If oBoardFolder IsNot Nothing And linkFiles Then
            oBoardFolder.Remove()
            oBoardFolder = Nothing
        End If

        targetFolder = Path.Combine(projectDir.FullName, "src\" & nickName)
        If Not Directory.Exists(targetFolder) AndAlso Not linkFiles Then
            Directory.CreateDirectory(targetFolder)
        End If

        Try
            If oBoardFolder Is Nothing Then
                oBoardFolder = oSrcFolder.ProjectItems.AddFolder(nickName, "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}")
            End If
        Catch ex As Exception
            MsgBox("Unable to add and arduino 'virtual folder' to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Return
        End Try
        If oBoardFolder Is Nothing Then Return

        If Not linkFiles Then
            ' FileNames(0) is the folder's path on disk; board.txt receives the board's unmodified
            ' definition text.
            Dim boardFile As String = Path.Combine(oBoardFolder.FileNames(0), "board.txt")
            File.WriteAllText(boardFile, oBoard.OriginalDefinition)
            Try
                projectHandle.AddFile(boardFile, oBoardFolder.FileNames(0), linkFiles, Nothing, Nothing, True)
            Catch ex As Exception
            End Try

            Try
                ' Each board key is replaced by its merged value with environment variables
                ' expanded. Keys ending in ".pattern" are echoed to the build output:
                ' "recipe.c.o.pattern" is logged as "recipe.c.o", then its expanded value on a
                ' tab-indented line.
                Dim boardPrefs As New MCUPreferencesMap(oBoard)
                builderMessage("Standard build properties for '" & oBoard.BoardDesc & "' on platform '" & oBoard.TargetPlatform.getName() & "'")
                For Each kv As KeyValuePair(Of String, String) In oBoard
                    boardPrefs.put(kv.Key, Environment.ExpandEnvironmentVariables(boardPrefs.getMergeAndToString(kv.Key)))
                    If kv.Key.EndsWith(".pattern") Then
                        builderMessage(kv.Key.Replace(".pattern", ""))
                        builderMessage(vbTab & boardPrefs.[get](kv.Key))
                    End If
                Next
                ' The expanded map is saved per board name, e.g. BoardName "uno" gives
                ' board.uno.txt.
                boardFile = Path.Combine(oBoardFolder.FileNames(0), "board." & oBoard.BoardName & ".txt")
                File.WriteAllText(boardFile, boardPrefs.ToString())
                Try
                    projectHandle.AddFile(boardFile, oBoardFolder.FileNames(0), linkFiles, Nothing, Nothing, True)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try

            ' The board's own programmer is written first; if the platform's programmer list
            ' yields any text, the block below rewrites the same programmers.txt with that list
            ' instead.
            If oBoard.Programmer IsNot Nothing Then
                boardFile = Path.Combine(oBoardFolder.FileNames(0), "programmers.txt")
                File.WriteAllText(boardFile, oBoard.Programmer.ToString)
                Try
                    projectHandle.AddFile(boardFile, oBoardFolder.FileNames(0), linkFiles, Nothing, Nothing, True)
                Catch ex As Exception
                End Try
            End If

            ' All platform programmers are written one after another, each followed by a blank
            ' line; an empty collection yields "" and leaves the file untouched.
            If oBoard.TargetPlatform.Programmers IsNot Nothing Then
                Dim programmersText As New StringWriter()
                For Each programmer As MCUPreferencesMap In oBoard.TargetPlatform.Programmers.Values
                    programmersText.WriteLine(programmer.ToString())
                    programmersText.WriteLine()
                Next
                If programmersText.ToString() <> "" Then
                    boardFile = Path.Combine(oBoardFolder.FileNames(0), "programmers.txt")
                    File.WriteAllText(boardFile, programmersText.ToString())
                    Try
                        projectHandle.AddFile(boardFile, oBoardFolder.FileNames(0), linkFiles, Nothing, Nothing, True)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If

        ' Link mode deletes any earlier copied core directory recursively; copy mode creates it.
        coreTargetPath = Path.Combine(projectDir.FullName, "src\" & nickName & "\core")
        If Directory.Exists(coreTargetPath) Then
            If linkFiles Then
                Directory.Delete(coreTargetPath, True)
            End If
        End If
        If Not Directory.Exists(coreTargetPath) AndAlso Not linkFiles Then
            Directory.CreateDirectory(coreTargetPath)
        End If

        ' The include directory is the copied core in copy mode and the board's original core
        ' folder in link mode.
        If Not linkFiles Then
            AS_AddToolchainDirectory(oProject, coreTargetPath, "")
        Else
            AS_AddToolchainDirectory(oProject, coreFolder, "")
        End If

        Try
            Try
                oCoreFolder = oBoardFolder.ProjectItems.Item("core")
            Catch ex As Exception
            End Try
            If oCoreFolder Is Nothing Then
                oCoreFolder = oBoardFolder.ProjectItems.AddFolder("core", "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}")
            End If
            Dim oCoreNode As ProjectItem = oCoreFolder
            Dim coreDir As New DirectoryInfo(coreFolder)
            Try
                For Each coreFile As FileInfo In coreDir.GetFiles("*.*")
                  Try
                    ' The extension is lowercased and wrapped in semicolons so only whole entries
                    ' match: "Main.CPP" gives ";.cpp;" and is found, while ".hpp" gives ";.hpp;"
                    ' and is skipped.
                    If ";.cpp;.c;.s;.h;".IndexOf(";" & coreFile.Extension.ToLower() & ";") <> -1 Then
                        If Not linkFiles Then
                            Dim targetFile As String = Path.Combine(oCoreFolder.FileNames(0), coreFile.Name)
                            ' A file already present in the target is added as it stands;
                            ' otherwise the source file is passed to AddFile with the linkFiles
                            ' flag.
                            If File.Exists(targetFile) Then
                                oCoreFolder.ProjectItems.AddFromFile(targetFile)
                            Else
                                projectHandle.AddFile(coreFile.FullName, oCoreFolder.FileNames(0), linkFiles)
                            End If
                        Else
                            projectHandle.AddFile(coreFile.FullName, oCoreFolder.FileNames(0), linkFiles)
                        End If
                    End If
                  Catch ex As Exception
                    builderMessage("Unable to add core file '" & coreFile.Name & "' to this project" & vbCrLf & ex.Message)
                  End Try
                Next
            Catch ex As Exception
            End Try
            ' The same core directory is also given to AddSourcesRecurring under the core node,
            ' which is then collapsed in the tree.
            AddSourcesRecurring(oCoreNode, New DirectoryInfo(coreFolder), linkFiles)
            CollapseProjectItemNode(oCoreNode)
        Catch ex As Exception
            builderMessage("Unable to add a core virtual folder to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace)
        End Try

        Try
            Dim variantsTargetPath As String = Path.Combine(projectDir.FullName, "src\" & nickName & "\variants")
            ' The variant name is the last path segment, e.g. "...\variants\standard" gives
            ' "standard".
            Dim variantName As String = New DirectoryInfo(oBoard.boardVariantFullPath).Name
            If Directory.Exists(variantsTargetPath) Then
                If linkFiles Then
                    Directory.Delete(variantsTargetPath, True)
                End If
            End If
            If Not Directory.Exists(variantsTargetPath) AndAlso Not linkFiles Then
                Directory.CreateDirectory(variantsTargetPath)
            End If

            Try
                Try
                    oVariantsFolder = oBoardFolder.ProjectItems.Item("variants")
                Catch ex As Exception
                End Try
                ' Unlike core, the variants folder is removed and re-added in both modes, so its
                ' tree is always rebuilt.
                If oVariantsFolder IsNot Nothing Then
                    oVariantsFolder.Remove()
                    oVariantsFolder = Nothing
                End If
                If oVariantsFolder Is Nothing Then
                    oVariantsFolder = oBoardFolder.ProjectItems.AddFolder("variants", "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}")
                End If
                ' Files go into a nested variants\<variantName> folder; oVariantsFolder is
                ' repointed to that node for the loop below.
                Dim oVariantNode As ProjectItem = oVariantsFolder.ProjectItems.AddFolder(variantName, "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}")
                oVariantsFolder = oVariantNode
                If oBoard IsNot Nothing AndAlso oBoard.HasVariant Then
                    Try
                        Dim variantDir As New DirectoryInfo(oBoard.boardVariantFullPath)
                        ' Only header files from the variant directory are added to the tree.
                        For Each variantFile As FileInfo In variantDir.GetFiles("*.h")
                            If Not linkFiles Then
                                Dim targetFile As String = Path.Combine(oVariantsFolder.FileNames(0), variantFile.Name)
                                If File.Exists(targetFile) Then
                                    oVariantsFolder.ProjectItems.AddFromFile(targetFile)
                                Else
                                    projectHandle.AddFile(variantFile.FullName, oVariantsFolder.FileNames(0), linkFiles)
                                End If
                            Else
                                projectHandle.AddFile(variantFile.FullName, oVariantsFolder.FileNames(0), linkFiles)
                            End If
                        Next
                        CollapseProjectItemNode(oVariantsFolder)
                    Catch ex As Exception
                        builderMessage("Visual Micro was unable to add the boards variants sources")
                    End Try
                End If
            Catch ex As Exception
                builderMessage("Unable to add a variants virtual folder to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace)
            End Try

            ' Copy mode copies the whole parent of the variant directory, so every sibling variant
            ' is copied too, while only variants\<variantName> becomes the include directory.
            ' CopyDirectory with overwrite False throws when a file already exists, and that
            ' failure is ignored.
            If Not linkFiles Then
                Dim variantDirInfo As New DirectoryInfo(oBoard.boardVariantFullPath)
                Dim variantsSourcePath As String = variantDirInfo.Parent.FullName
                AS_AddToolchainDirectory(oProject, Path.Combine(variantsTargetPath, variantName), "")
                Dim variantsSourceDir As New DirectoryInfo(variantsSourcePath)
                Try
                    FileIO.FileSystem.CopyDirectory(variantsSourcePath, variantsTargetPath, False)
                Catch ex As Exception
                End Try
            Else
                AS_AddToolchainDirectory(oProject, oBoard.boardVariantFullPath, "")
            End If
        Catch ex As Exception
        End Try

        ' The libraries folder is created on disk and registered as an include directory only in
        ' copy mode; in both modes it is an empty project folder, and no files are added here.
        If incLibFolder Then
            Dim librariesPath As String = Path.Combine(projectDir.FullName, "src\" & nickName & "\libraries")
            If Not Directory.Exists(librariesPath) AndAlso Not linkFiles Then
                Directory.CreateDirectory(librariesPath)
            End If
            If Not linkFiles Then
                AS_AddToolchainDirectory(oProject, librariesPath, "")
            End If
            Try
                Try
                    oLibrariesFolder = oBoardFolder.ProjectItems.Item("libraries")
                Catch ex As Exception
                End Try
                If oLibrariesFolder Is Nothing Then
                    oLibrariesFolder = oBoardFolder.ProjectItems.AddFolder("libraries", "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}")
                End If
            Catch ex As Exception
                builderMessage("Unable to add a variants virtual folder to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace)
            End Try
        End If
    End Sub

#Region "Ide Cmd-Port-Selected  User Interaction"

    Public Sub ExecCmdOtherSerialPortSelected(ByVal commandName As String)
        If ArduinoOtherSerialPortMenu Is Nothing Then Return
        Dim oMenuCompetitor As CommandBarControl = AddInShared.FindMenuControlByTag(ArduinoOtherSerialPortMenu, commandName)
        If oMenuCompetitor Is Nothing Then
            MsgBox("Still loading application or port not found. Please wait a second or change the port", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Return
        End If
        Dim oMenuItemPressed As CommandBarButton = oMenuCompetitor
        Dim newPort As String = commandName.Replace("OtherSerialPort_", "").Replace("_", ".")
        ShowSerialToolWindow(newPort, "")
    End Sub


    ''' <summary>
    ''' Sets the project's upload port from a menu command. When the port menu exists, the command
    ''' must match one of its controls, which becomes SelectedPortButton. When the menu is Nothing,
    ''' that check is skipped and the port is still applied.
    ''' </summary>
    Public Sub ExecCmdSerialPortSelected(ByVal commandName As String)

        If ArduinoSerialPortMenu IsNot Nothing Then
            Dim oMenuCompetitor As CommandBarControl = AddInShared.FindMenuControlByTag(ArduinoSerialPortMenu, commandName)
            If oMenuCompetitor Is Nothing Then
                MsgBox("Still loading. Please wait a second", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Return
            End If
            Dim oMenuItemPressed As CommandBarButton = oMenuCompetitor


            Dim last = SelectedPortButton

            SelectedPortButton = oMenuItemPressed
        End If

        ' "SerialPort_COM4" gives "COM4"; underscores become dots, as for the other-port command.
        Dim newPort As String = commandName.Replace("SerialPort_", "").Replace("_", ".")

        SelectedPort = newPort
        SetProjectPort(newPort, Nothing)
    End Sub

#End Region


    ''' <summary>
    ''' Returns a cached bar when present; otherwise it scans _CommandBars by 1-based index from
    ''' last to first, matching Name or the localized caption, which defaults to cName. A hit is
    ''' cached under cName; a miss is not cached, so the next call searches again.
    ''' </summary>
    Private Function GetKnownCommandBar(ByVal cName As String, Optional ByVal Caption As String = "") As CommandBar
        If _FoundBars.ContainsKey(cName) Then
            Return _FoundBars.Item(cName)
        End If
        If Caption = "" Then Caption = cName
        Dim byCount As Integer = _CommandBars.Count
        For i As Integer = byCount To 1 Step -1
            Dim byItem As CommandBar = _CommandBars.Item(i)

            If byItem.Name = cName Or byItem.NameLocal = Caption Then
                _FoundBars.Add(cName, byItem)
                Return byItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as GetKnownCommandBar, but it walks CommandBars from the front. Both share
    ''' _FoundBars, so whichever lookup first finds a name fixes the bar cached for it.
    ''' </summary>
    Private Function GetCommandBar(ByVal cName As String, Optional ByVal Caption As String = "") As CommandBar
        If _FoundBars.ContainsKey(cName) Then
            Return _FoundBars.Item(cName)
        End If

        If Caption = "" Then Caption = cName

        For Each byItem As CommandBar In CommandBars
            If byItem.Name = cName Or byItem.NameLocal = Caption Then
                _FoundBars.Add(cName, byItem)
                Return byItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Controls that are not popups throw on the cast and are skipped. With no name match, Nothing
    ''' is returned.
    ''' </summary>
    Friend Function GetCommandBarPopup(ByVal oBar As Object, ByVal cName_EN As String) As CommandBarPopup
        Dim control As CommandBarControl

        Dim bar As CommandBar
        Dim popup As CommandBarPopup = Nothing
        Dim popup2 As CommandBarPopup = Nothing

        ' Stops at the first popup whose bar name equals cName_EN.
        For Each control In oBar.Controls
            Try
                popup = CType(control, CommandBarPopup)
                If popup.CommandBar.Name = cName_EN Then
                    popup2 = popup
                    bar = popup.CommandBar
                    Exit For
                End If
            Catch ex As Exception
            End Try
            popup = Nothing
        Next
        If popup2 Is Nothing Then popup2 = popup
        Return popup2
    End Function

    ''' <summary>
    ''' Lets RefreshCommandBarBoards marshal a call to itself onto the UI thread.
    ''' </summary>
    Private Delegate Sub emptyParamActionConsumer()


    ''' <summary>
    ''' Rebuilds the boards menu from SketchBase.Boards.BoardsList and stops early at any point once
    ''' shutdown begins.
    ''' </summary>
    Private Sub RefreshCommandBarBoards()

        If IsShuttingDown Then Return
        Try
            ' Off the UI thread, the UI timer is disabled and the method re-runs synchronously
            ' through Invoke. If the check itself throws, execution continues on the current
            ' thread.
            If ctlInvokable.InvokeRequired Then
                _UITimer.Enabled = False
                ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf RefreshCommandBarBoards))
                Return
            End If
        Catch ex As Exception
        End Try

        TraceWrite("Adding", "UI Menu-Board-Items", False)

        Try
            ' Controls are deleted from the last index down, because deleting shifts the 1-based
            ' indices of later items.
            For i As Integer = ArduinoBoardsMenu.Controls.Count To 1 Step -1
                Dim oBar As CommandBarControl = ArduinoBoardsMenu.Controls.Item(i)
                oBar.Delete(False)
            Next
        Catch ex As Exception
            TraceWrite("UI Clean Up", "Error removing UI board menu items" + vbNewLine + ex.ToString(), False)
        End Try

        If IsShuttingDown Then Return
        If SketchBase.CurrentMCUApplication Is Nothing Then Return

        Try

            For Each oeachbute As Board In SketchBase.Boards.BoardsList
                If IsShuttingDown Then Return

                ' UIYield can let other work run, so shutdown is checked again right after it.
                UIYield()
                If IsShuttingDown Then Return
                If Not oeachbute.BoardName = "" Then

                    ' The first board with a non-empty name becomes DefaultBoard, but only when
                    ' none is set yet.
                    If DefaultBoard Is Nothing Then DefaultBoard = oeachbute

                    Try
                        ' Each button's tag is "Board_" plus MakeMacroFriendlyBoardName of the
                        ' board name, and its caption and tooltip are the description.
                        Dim butn As CommandBarButton = AddCommandBarButton(ArduinoBoardsMenu, "Board_" + MakeMacroFriendlyBoardName(oeachbute.BoardName), oeachbute.BoardDesc, oeachbute.BoardDesc, 0, Nothing, Nothing, 0)
                    Catch ex As Exception
                        TraceWrite("Error creating board menu item", [String].Format("Unable to create menu item for board {1}, Name={0}", oeachbute.BoardName, oeachbute.BoardDesc), False)
                    End Try

                End If
            Next
        Catch ex As Exception
            TraceWrite("Error", "Error resetting ui board menu items" + vbNewLine + ex.ToString(), False)
        End Try

        ' The shared combo-list data is reset to Nothing after the rebuild, so it no longer holds
        ' the earlier board list.
        Helper.BoardNamesComboListData = Nothing


    End Sub

End Class
