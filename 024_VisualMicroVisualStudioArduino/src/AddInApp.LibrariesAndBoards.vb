' Connects sketch projects to the selected board's core files and libraries, and applies compiler
' and serial port choices made from menu commands. Menu handlers strip a fixed prefix from the
' command name to recover a board, programmer, port or library, then update shared add-in state
' such as SketchEditor.SelectedBoardIndex, SelectedPort and ProjectIntelliRefreshRequired. Adding
' a library looks it up on the selected board's platform, mirrors its sources into a `_libraries`
' virtual folder when the project shows all files, and inserts #include lines for its headers into
' the main sketch. Board selection copies core and variant headers into `_core`, and compiler tool
' settings are written only when they differ from the active configuration.
Imports System.IO
Imports Visual.Micro.McuUtils
Imports Visual.Micro.McuUtils.Printing.Reporting
Imports EnvDTE
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCCodeModel
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Linq
Imports system.Collections.Generic
Imports MSDN = Microsoft.VisualStudio.CommandBars
Imports Visual.Micro.Visual.Studio.Arduino.AddInShared
Imports System.Runtime.InteropServices
Imports EnvDTE80
Imports System.Windows.Forms
Imports processing.app
Imports processing.app.debug.GccParserExtensions
Imports processing.app.I18N
Imports processing.app.UtilityExtensions

Partial Public Class AddInApp : Implements processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Used as the title of the message boxes raised in this class.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Sketch Tools"


    ''' <summary>
    ''' Returns the folder holding the main sketch file, or an empty string when there is no project
    ''' or no matching sketch item.
    ''' </summary>
    Public Function GetSketchPath(ByVal oProject As Project) As String
        If oProject Is Nothing Then
            MsgBox("The sketch compiler requires a project")
            Return ""
        End If
        Dim fi As FileInfo
        Dim sketchFullName As String = GetSketchFullName(oProject)
        If sketchFullName = "" Then
            Return ""
        End If
        fi = New FileInfo(sketchFullName)
        Return fi.Directory.FullName
    End Function

    ''' <summary>
    ''' Looks for a project item named after the project with a .pde extension first, then .ino, so
    ''' a project holding both resolves to the .pde file.
    ''' </summary>
    Public Function GetSketchFullName(ByVal oProject As Project) As String
        If oProject Is Nothing Then
            MsgBox("The sketch compiler requires a project")
            Return ""
        End If
        Dim piSketch As ProjectItem
        Dim sName As String = oProject.Name
        ' A failed lookup is swallowed so piSketch stays Nothing and the .ino name is tried next.
        Try
            piSketch = oProject.ProjectItems.Item(sName & ".pde")
        Catch ex As Exception
        End Try
        If piSketch Is Nothing Then
            Try
                piSketch = oProject.ProjectItems.Item(sName & ".ino")
            Catch ex As Exception
            End Try
        End If
        If piSketch Is Nothing Then
            App.StatusBar.Text = "This project does not contain a sketch with the same name (" & sName & ".pde or " & sName & ".ino)"
            Return ""
        End If
        ' Returns the file path at the index given by VSArrayIndexStart.
        Return piSketch.FileNames(VSArrayIndexStart)
    End Function

    ''' <summary>
    ''' The three ExecCmdAddCustomLib handlers differ only in which library menu they search for the
    ''' control tagged with commandName.
    ''' </summary>
    Public Sub ExecCmdAddCustomLib(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim ctrl As CommandBarControl
        Dim piLibFolder As ProjectItem = Nothing
        ' The project-side `_libraries` folder is found or created only when all files are shown;
        ' otherwise piLibFolder stays Nothing and the add step only inserts includes.
        If IsShowingAllFiles(ActiveProject) Then
            piLibFolder = GetLibSolutionProjectItem(ActiveProject)
        End If
        ctrl = FindMenuControlByTag(GetMenuBarProjectAddLibCore, commandName)
        _AddCustomLib(ctrl, piLibFolder, commandName, addIncludeToSource)
    End Sub

    Public Sub ExecCmdAddCustomLibUser(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim ctrl As CommandBarControl
        Dim piLibFolder As ProjectItem = Nothing
        If IsShowingAllFiles(ActiveProject) Then
            piLibFolder = GetLibSolutionProjectItem(ActiveProject)
        End If
        ctrl = FindMenuControlByTag(GetMenuBarProjectAddLibUser, commandName)
        _AddCustomLib(ctrl, piLibFolder, commandName, addIncludeToSource)
    End Sub

    Public Sub ExecCmdAddCustomLibParent(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim ctrl As CommandBarControl
        Dim piLibFolder As ProjectItem = Nothing
        If IsShowingAllFiles(ActiveProject) Then
            piLibFolder = GetLibSolutionProjectItem(ActiveProject)
        End If
        ctrl = FindMenuControlByTag(GetMenuBarProjectAddLibParent, commandName)
        _AddCustomLib(ctrl, piLibFolder, commandName, addIncludeToSource)
    End Sub

    ''' <summary>
    ''' The control's tooltip holds the library folder path that addlibToSolution receives as sName.
    ''' </summary>
    Private Sub _AddCustomLib(ByVal c As CommandBarControl, ByVal piLibFolder As ProjectItem, ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim ctrl As CommandBarControl = c
        Dim sName As String = ctrl.TooltipText
        addlibToSolution(piLibFolder, sName, addIncludeToSource)
        ' Flags that project IntelliSense data must be refreshed after the library change.
        ProjectIntelliRefreshRequired = True
    End Sub

    Public Sub ExecCmdShowAllToggle()
        ShowAllFilesToggle()
    End Sub

    Private Function SolutionHierarchy() As UIHierarchy
        ' Looks up a tool window by its GUID and casts its Object to a UIHierarchy.
        Dim uih As UIHierarchy = App.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}").Object
        Return uih
    End Function

    ''' <summary>
    ''' Collapses every expanded branch under the solution node with UI updates suppressed, then
    ''' selects the solution node again.
    ''' </summary>
    Private Function SolutionCollapse() As UIHierarchy
        Dim item As UIHierarchyItem
        Dim uih As UIHierarchy = SolutionHierarchy()
        ' DTE collections are 1-based, so Item(1) is the single root (solution) node.
        Dim rootNode As UIHierarchyItem = uih.UIHierarchyItems.Item(1)
        SolutionSupressRedraw(rootNode, True)
        For Each item In rootNode.UIHierarchyItems
            If item.UIHierarchyItems.Expanded Then
                SolutionCollapseBranch(item)
            End If
        Next
        ' UI suppression is turned off again after collapsing; it is set on the DTE object shared
        ' by the whole IDE.
        SolutionSupressRedraw(rootNode, False)
        rootNode.Select(vsUISelectionType.vsUISelectionTypeSelect)
        Return uih
    End Function

    Private Sub SolutionSupressRedraw(ByVal UIHSolutionRootNode As UIHierarchyItem, ByVal offon As Boolean)
        UIHSolutionRootNode.DTE.SuppressUI = offon
    End Sub

    ''' <summary>
    ''' Recurses depth first, so children are collapsed before their parent.
    ''' </summary>
    Private Sub SolutionCollapseBranch(ByVal item As UIHierarchyItem)
        Dim subItem As UIHierarchyItem
        For Each subItem In item.UIHierarchyItems
            If subItem.UIHierarchyItems.Expanded AndAlso subItem.UIHierarchyItems.Count > 0 Then
                SolutionCollapseBranch(subItem)
            End If
        Next
        item.UIHierarchyItems.Expanded = False
    End Sub

#Region "Add Lib To Project"

    ''' <summary>
    ''' sName is a full library folder path; its last segment is the library name, e.g. a path
    ''' ending in \Servo gives "Servo".
    ''' </summary>
    Private Sub addlibToSolution(ByVal piLibFolder As ProjectItem, ByVal sName As String, ByVal addIncludeToSource As Boolean)

        Dim libFolder As DirectoryInfo
        libFolder = New IO.DirectoryInfo(sName)

        Dim libsName As String
        libsName = libFolder.Name

        ' With no board, no platform, no library of that name on the platform, or any exception
        ' during lookup, the method returns without changes.
        Dim b As Board = SketchEditor.SelectedBoard
        If b Is Nothing Then
            Exit Sub
        End If

        Dim boardPlatform As MCUTargetPlatform = Nothing
        Dim at As SketchLibrary = Nothing
        Try
            boardPlatform = b.TargetPlatform
            If boardPlatform Is Nothing Then
                Exit Sub
            End If
            at = boardPlatform.SketchLibraries.getByName(libsName)

            If at Is Nothing Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try

        Dim piLib As ProjectItem = Nothing
        ' An existing item with the library's name is replaced only when it has the same kind as
        ' the folders created here; any other kind stops the method.
        If piLibFolder IsNot Nothing Then
            Try
                piLib = piLibFolder.ProjectItems.Item(at.getName())
            Catch ex As Exception
            End Try
            Dim AlreadyAddedLib As Boolean = False

            If piLib IsNot Nothing Then
                If piLib.Kind <> "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}" Then
                    Exit Sub
                Else
                    ' Removing and re-adding the folder makes a repeat add refresh its contents
                    ' instead of duplicating them.
                    piLib.Remove()
                    AlreadyAddedLib = True
                End If
            End If

            piLib = piLibFolder.ProjectItems.AddFolder(at.getName(), "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        End If


        Dim showAllFiles As Boolean = False
        ' piLib is Nothing when no library folder was passed, so showAllFiles stays False and no
        ' AddFromFile call is reached.
        If piLib IsNot Nothing Then
            showAllFiles = IsShowingAllFiles(piLib.ContainingProject)
        End If

        Dim addedHDr As Boolean = False
        ' Newer-layout libraries read files from getSrcFolder; older ones read directly from the
        ' folder given by sName.
        If Not at.isPre15Lib Then
            Dim srcFolder = at.getSrcFolder
            ' GetFiles lists only the top folder, so files in subfolders are neither added nor
            ' included.
            For Each fi As FileInfo In srcFolder.GetFiles("*.*")
                ' Skips names that start with a dot, e.g. ".hidden"; IndexOf returns 0 only for a
                ' leading dot.
                If fi.Name.IndexOf(".") <> 0 Then
                    If showAllFiles And (fi.Extension.ToLower() = ".hh" Or fi.Extension.ToLower() = ".c" Or fi.Extension.ToLower() = ".cpp" Or fi.Extension.ToLower() = ".h" Or fi.Extension.ToLower() = ".s") Then
                        Try
                            ' A file that cannot be added is skipped silently so the rest of the
                            ' library is still processed.
                            piLib.ProjectItems.AddFromFile(fi.FullName)
                        Catch ex As Exception
                        End Try
                    End If
                    ' Each header found produces an include request; addArduinoLibCodeInclude
                    ' skips ones already present.
                    If fi.Extension.ToLower() = ".h" Or fi.Extension.ToLower() = ".h" Then
                        If addIncludeToSource Then
                            addArduinoLibCodeInclude(fi.Name)
                            addedHDr = True
                        End If
                    End If
                End If
            Next
        Else
            ' classic. no longer using the old processing.app crap here it hurts too much. static folders.
            Dim libplatformFolder As New DirectoryInfo(sName)
            For Each fi As FileInfo In libplatformFolder.GetFiles("*.*")
                If fi.Name.IndexOf(".") <> 0 Then
                    If showAllFiles And (fi.Extension.ToLower() = ".hh" Or fi.Extension.ToLower() = ".c" Or fi.Extension.ToLower() = ".cpp" Or fi.Extension.ToLower() = ".h" Or fi.Extension.ToLower() = ".s") Then
                        Try
                            piLib.ProjectItems.AddFromFile(fi.FullName)
                        Catch ex As Exception
                        End Try
                    End If
                    If fi.Extension.ToLower() = ".h" Or fi.Extension.ToLower() = ".h" Then
                        If addIncludeToSource Then
                            addArduinoLibCodeInclude(fi.Name)
                            addedHDr = True
                        End If
                    End If
                End If
            Next
        End If


        ' Saves the main sketch when it is open so the inserted includes are written to disk.
        If addedHDr Then
            Dim piMain As EnvDTE.ProjectItem = getMainSketchProjectItem()
            If piMain IsNot Nothing Then
                If piMain.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                    piMain.Document.Save()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds the main sketch by swapping ProjectFileExt in the project path for .pde, then for
    ''' .ino.
    ''' </summary>
    Private Function getMainSketchProjectItem() As EnvDTE.ProjectItem
        Dim piMain As EnvDTE.ProjectItem = Nothing
        Try
            piMain = FindProjectItem(ActiveProject, ActiveProject.FullName.Replace(ProjectFileExt, ".pde"))
        Catch ex As Exception

        End Try
        If piMain Is Nothing Then
            Try
                piMain = FindProjectItem(ActiveProject, ActiveProject.FullName.Replace(ProjectFileExt, ".ino"))
            Catch ex As Exception
            End Try
        End If

        ' Both lookups failing shows a message box and returns Nothing to the caller.
        If piMain Is Nothing Then
            MsgBox("Unable able to find master sketch for adding library #include")
        End If
        Return piMain
    End Function

    ''' <summary>
    ''' Inserts "#include &lt;fName&gt;" into the main sketch unless the code model already holds an
    ''' element named fName.
    ''' </summary>
    Private Sub addArduinoLibCodeInclude(ByVal fName As String)
        Dim piMain As EnvDTE.ProjectItem = getMainSketchProjectItem()

        If piMain Is Nothing Then
            Exit Sub
        End If

        Dim wMainCode As EnvDTE.Window = Nothing


        Try
            ' The sketch is opened if closed, or its existing window is fetched by name, then
            ' activated so edits go to the visible document.
            If Not piMain.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                wMainCode = piMain.Open(EnvDTE.Constants.vsViewKindPrimary)
            Else
                Try
                    wMainCode = AppObject.Windows.Item(piMain.Name)
                Catch ex As Exception
                    MsgBox("Unable to open window for " & piMain.Name)
                End Try
            End If

            If wMainCode IsNot Nothing Then
                wMainCode.Activate()
            End If
        Catch ex As Exception
        End Try

        If piMain Is Nothing Then
            Exit Sub
        End If

        Try
            ' When a FileCodeModel is available, includes are detected and inserted through the
            ' code model; otherwise the text selection is used below.
            Dim prj As EnvDTE80.FileCodeModel2 = piMain.FileCodeModel

            Dim libInclude As String = "<" & fName & ">"

            If prj IsNot Nothing Then
                Try
                    ' Item throws when no element has that name, which is treated as "not yet
                    ' included".
                    Dim cc As EnvDTE80.CodeElement2 = prj.CodeElements.Item(fName)
                    If cc IsNot Nothing Then
                        'lib is already included 
                        Exit Sub
                    End If
                Catch ex As Exception
                    ' lib is not included so try adding below may fail return
                End Try
                ' The new line is placed at the start of the first code element, so it lands
                ' before that element rather than necessarily at the top of the file.
                Dim cm As Object = prj.CodeElements.Item(1)
                Dim tpStart As EnvDTE.TextPoint = cm.StartPointOf(EnvDTE.vsCMPart.vsCMPartWhole, 0)
                Dim ep As EnvDTE.EditPoint = tpStart.CreateEditPoint
                ep.Insert("#include " & libInclude & vbNewLine)
                Exit Sub
            End If

            ' The text-based insert runs inside one undo context so a single undo removes the
            ' added line.
            AppObject.UndoContext.Open("Arduino Library Include")
            Dim es As EnvDTE.TextSelection = wMainCode.Document.Selection
            es.StartOfDocument()
            es.Text = "#include " & libInclude
            es.NewLine()
            AppObject.UndoContext.Close()
        Catch ex As Exception
            ' On any failure the undo context is closed if still open and the message is shown in
            ' the status bar.
            If AppObject.UndoContext.IsOpen Then AppObject.UndoContext.Close()
            AppObject.StatusBar.Text = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Finds the project's `_core` folder or creates it; a null project falls back to
    ''' ActiveProject.
    ''' </summary>
    Private Function GetCoreSolutionProjectItem(ByVal oProject As Project) As ProjectItem
        If oProject Is Nothing Then
            oProject = ActiveProject()
        End If
        If oProject Is Nothing Then
            Return Nothing
        End If
        Dim sRes As ProjectItem
        Dim piFolder As ProjectItem = Nothing
        Try
            piFolder = oProject.ProjectItems.Item("_core")
        Catch ex As Exception
        End Try
        sRes = Nothing
        If piFolder Is Nothing Then
            piFolder = oProject.ProjectItems.AddFolder("_core", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        End If
        Return piFolder
    End Function
    ''' <summary>
    ''' Finds the project's `_libraries` folder or creates it; a null project falls back to
    ''' ActiveProject.
    ''' </summary>
    Private Function GetLibSolutionProjectItem(ByVal oProject As Project) As ProjectItem
        If oProject Is Nothing Then
            oProject = ActiveProject()
        End If
        If oProject Is Nothing Then
            Return Nothing
        End If
        Dim sRes As ProjectItem
        Dim piFolder As ProjectItem = Nothing
        Try
            piFolder = oProject.ProjectItems.Item("_libraries")
        Catch ex As Exception
        End Try
        sRes = Nothing
        If piFolder Is Nothing Then
            piFolder = oProject.ProjectItems.AddFolder("_libraries", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        End If
        Return piFolder
    End Function

    ''' <summary>
    ''' Returns the GroupName subfolder of `_libraries`, creating what is missing.
    ''' </summary>
    Private Function GetLibGroupProjectItem(ByVal GroupName As String, Optional ByVal oProject As Project = Nothing) As ProjectItem
        If oProject Is Nothing Then
            oProject = ActiveProject()
        End If
        If oProject Is Nothing Then
            Return Nothing
        End If
        Dim sRes As ProjectItem
        Dim piFolder As ProjectItem = Nothing
        Try
            piFolder = oProject.ProjectItems.Item("_libraries")
        Catch ex As Exception
        End Try

        sRes = Nothing
        ' When `_libraries` is created here it is seeded with Core, Board, User and Parent
        ' subfolders; an existing `_libraries` gets only the requested group added.
        If piFolder Is Nothing Then
            piFolder = oProject.ProjectItems.AddFolder("_libraries", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
            piFolder.ProjectItems.AddFolder("Core", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
            piFolder.ProjectItems.AddFolder("Board", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
            piFolder.ProjectItems.AddFolder("User", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
            piFolder.ProjectItems.AddFolder("Parent", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        End If
        If piFolder Is Nothing Then
            Return Nothing
        End If

        Try
            sRes = piFolder.ProjectItems.Item(GroupName)
        Catch ex As Exception
        End Try
        If sRes Is Nothing Then
            sRes = piFolder.ProjectItems.AddFolder(GroupName, "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
        End If
        Return sRes
    End Function

#End Region

    ''' <summary>
    ''' Sets the compiler's additional include directories in the configuration named by
    ''' GetProjectPlatform; all errors are ignored.
    ''' </summary>
    Friend Sub SetProjectVCCLCompilerIncludes(ByVal oProject As Project, ByVal libPaths As String)

        Dim ActiveConfiguration As VCConfiguration
        Dim sPlatform As String
        Dim vcc As IVCCollection
        Dim p As VCProject
        Dim tool As VCCLCompilerTool
        Try
            p = oProject.Object
            sPlatform = GetProjectPlatform(oProject)
            p = oProject.Object
            vcc = p.Configurations
            ActiveConfiguration = vcc.Item(sPlatform)
            tool = ActiveConfiguration.Tools.Item("VCCLCompilerTool")
            ' The comparison drops trailing semicolons from libPaths, e.g. "a;b;" is compared as
            ' "a;b", and a write happens only when they differ.
            If tool.AdditionalIncludeDirectories <> libPaths.TrimEnd(";".ToCharArray) Then
                tool.AdditionalIncludeDirectories = libPaths
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Applies fixed compiler settings and the preprocessor definitions to the active
    ''' configuration, assigning each only when its current value differs.
    ''' </summary>
    Friend Sub SetProjectVCCLCompilerPreProcessorDefs(ByVal oProject As Project, ByVal procDefList As List(Of String), ByVal ForcedIncludes As String)
        Try
            ' Definitions are joined with semicolons, e.g. {"A", "B=1"} becomes "A;B=1".
            Dim defs As String = String.Join(";", procDefList.ToArray)
            Dim p As VCProject = Nothing
            Dim ActiveConfiguration As VCConfiguration
            Dim sPlatform As String
            Dim vcc As IVCCollection
            Dim tool As VCCLCompilerTool
            sPlatform = GetProjectPlatform(oProject)
            p = oProject.Object
            vcc = p.Configurations
            ActiveConfiguration = vcc.Item(sPlatform)
            tool = CType(ActiveConfiguration.Tools, IVCCollection).Item("VCCLCompilerTool")
            ' A configuration without a C++ compiler tool gets a warning and no settings are
            ' changed.
            If tool Is Nothing Then
                MsgBox(oProject.Name & " has the wrong compiler associated. Please ensure this is a standard c++ project and not a make file or other type of project" & vbCrLf & vbCrLf & "Intellisense and source files will not be discovered but compile and upload will still work.", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Exit Sub
            End If

            If tool.ForcedIncludeFiles <> ForcedIncludes Then
                tool.ForcedIncludeFiles = ForcedIncludes
            End If

            If tool.GeneratePreprocessedFile <> preprocessOption.preprocessNo Then
                tool.GeneratePreprocessedFile = preprocessOption.preprocessNo
            End If

            If tool.IgnoreStandardIncludePath <> True Then
                tool.IgnoreStandardIncludePath = True
            End If
            If tool.Optimization <> optimizeOption.optimizeDisabled Then
                tool.Optimization = optimizeOption.optimizeDisabled
            End If

            If tool.WholeProgramOptimization <> False Then
                tool.WholeProgramOptimization = False
            End If

            Dim existingDefs As String = tool.PreprocessorDefinitions

            If defs <> existingDefs Then
                tool.PreprocessorDefinitions = defs
            End If
        Catch ex As Exception
            ' Any failure reports the full exception text in a message box.
            MsgBox(String.Format("Unable to set C++ project settings{0}{1}", vbCrLf, ex.ToString), MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
        End Try
    End Sub

    ''' <summary>
    ''' sectionName and propertyName are not used; the value is always applied as include
    ''' directories.
    ''' </summary>
    Public Sub SetProjectCPPRuleProperty(ByVal oProject As Project, ByVal sectionName As String, ByVal propertyName As String, ByVal propertyValue As String)
        SetProjectVCCLCompilerIncludes(oProject, propertyValue)
    End Sub

    Public Sub ExecCmdProgrammerSelected(ByVal commandName As String)
        ' e.g. "ToolsProgrammer_x" yields the programmer name "x".
        SelectedProgrammerName = commandName.Replace("ToolsProgrammer_", "")
    End Sub

    ''' <summary>
    ''' Maps a board menu command to a board index, stores it as the selected and default board,
    ''' then updates the sketch project's board properties and core files.
    ''' </summary>
    Public Sub ExecCmdBoardSelected(ByVal commandName As String, Optional ByVal force As Boolean = False)
        ' Does nothing until an application with boards is loaded.
        If processing.app.SketchBase.CurrentMCUApplication Is Nothing Then
            Exit Sub
        End If
        If Not processing.app.SketchBase.CurrentMCUApplication.HasBoards Then
            Exit Sub
        End If

        Dim sBoardName As String = commandName.Replace("Board_", "")

        sBoardName = RevertMacroFriendlyBoardName(sBoardName)

        ' IndexOf returns -1 when the name is not in the board list; the dialog below does not
        ' stop the method.
        Dim sBoardFullName As Integer = processing.app.SketchBase.Boards.IndexOf(sBoardName)

        If sBoardFullName = -1 Then
            Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show("This board was not found in the list." & vbCrLf & vbCrLf & "Are you using the correct version of Arduino, do you need to add custom hardware?", "Sketch Tools : Board = " & sBoardName)
        End If

        Me.SketchEditor.SelectedBoardIndex = sBoardFullName



        Dim TargetBoard As Board = SketchEditor.SelectedBoard

        Me.DefaultBoard = TargetBoard


        Try
            ' Tooltip errors, e.g. when no board resolved, are ignored.
            TorveZaToolBarBoardsCombo.TooltipText = TargetBoard.BoardDesc
        Catch ex As Exception
        End Try

        Try
            Dim tp As EnvDTE.Project = Nothing
            ' The active project is preferred when it is a sketch; otherwise the startup-or-active
            ' project is used, and the method stops when neither is a sketch.
            If IsSketchProject(ActiveProject) Then
                tp = ActiveProject
            ElseIf Me.IsSketchProject(StartupOrActiveProject) Then
                tp = StartupOrActiveProject
            End If
            If tp Is Nothing Then Exit Sub

            ' Board properties are set before the core files are added; any error in either step
            ' is swallowed.
            SetProjectBoardProperties(tp, TargetBoard)
            AddBoardCoreToProject(tp, TargetBoard)

            ProjectIntelliRefreshRequired = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the board's core sources and variant headers into the `_core` virtual folder, only
    ''' when the project shows all files or forceShowExtraFiles is set.
    ''' </summary>
    Friend Sub AddBoardCoreToProject(ByVal oProject As Project, ByVal oBoard As Board, Optional ByVal forceShowExtraFiles As Boolean = False)
        If oProject Is Nothing Then Exit Sub
        If oBoard Is Nothing Then Exit Sub

        Dim sCoreName As String = oBoard.CoreFolder
        Dim sCorePath As String = oBoard.CoreFolder
        If IsShowingAllFiles(oProject) Or forceShowExtraFiles Then
            Dim projName As String = oProject.FullName
            Dim pf As New FileInfo(projName)
            Dim folderBase As DirectoryInfo = pf.Directory
            Dim coreFolder As ProjectItem = Nothing
            Try
                coreFolder = oProject.ProjectItems.Item("_core")
            Catch ex As Exception
            End Try
            ' Failure to create the virtual folder is reported and ends the method.
            If coreFolder Is Nothing Then
                Try
                    coreFolder = oProject.ProjectItems.AddFolder("_core", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
                Catch ex As Exception
                    MsgBox("Unable to add a virtual folder to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                    Exit Sub
                End Try
            End If
            Dim ptf As ProjectItem = Nothing
            Try
                ptf = coreFolder.ProjectItems.Item("src")
            Catch ex As Exception
            End Try
            ' Any existing "src" subfolder is removed and files are added directly under `_core`.
            If ptf IsNot Nothing Then
                ptf.Remove()
            End If

            ptf = coreFolder

            Dim folderCore As DirectoryInfo = New IO.DirectoryInfo(sCorePath)

            For Each fi As FileInfo In folderCore.GetFiles("*.*")
                ' The extension is wrapped in semicolons before searching the list, so ".c"
                ' matches ";.c;" and is not found inside ";.cpp;", while ".hpp" matches nothing.
                If ";.cpp;.c;.s;.h;".IndexOf(";" & fi.Extension.ToLower() & ";") <> -1 Then
                    Try
                        ptf.ProjectItems.AddFromFile(fi.FullName)
                    Catch ex As Exception
                        ' A file that cannot be added is reported through builderMessage and the
                        ' loop continues.
                        builderMessage("Unable to add core file '" & fi.Name & "' to this project" & vbCrLf & ex.Message)
                    End Try
                End If
            Next

            ' Only header files from the variant folder are added; a failure shows one message for
            ' the whole variant.
            If oBoard IsNot Nothing AndAlso oBoard.HasVariant Then
                Try
                    Dim variantFolder As New DirectoryInfo(oBoard.boardVariantFullPath)
                    For Each fi As FileInfo In variantFolder.GetFiles("*.h") 'only bring in the headers for variants
                        ptf.ProjectItems.AddFromFile(fi.FullName)
                    Next
                Catch ex As Exception
                    MsgBox("Sketch Tools was unable to add the boards variants sources")
                End Try
            End If

            Try
                ' Removes any "inc" subfolder; a failed lookup is ignored.
                ptf = coreFolder.ProjectItems.Item("inc")
                If ptf IsNot Nothing Then
                    ptf.Remove()
                End If
            Catch ex As Exception
            End Try
            Try
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the serial tool window for a port chosen from the other-ports menu.
    ''' </summary>
    Public Sub ExecCmdOtherSerialPortSelected(ByVal commandName As String)

        If ArduinoOtherSerialPortMenu Is Nothing Then
            Exit Sub
        End If
        Dim c As CommandBarControl = FindMenuControlByTag(ArduinoOtherSerialPortMenu, commandName)
        ' A missing control means the menu is still being built or the port is gone.
        If c Is Nothing Then
            MsgBox("Still loading application or port not found. Please wait a second or change the port", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Exit Sub
        End If

        Dim v As CommandBarButton = c

        ' The prefix is stripped and underscores become dots, e.g. "OtherSerialPort_a_b" gives
        ' "a.b".
        Dim sPort As String = commandName.Replace("OtherSerialPort_", "").Replace("_", ".")
        ShowSerialToolWindow(sPort, "")
    End Sub

    ''' <summary>
    ''' Records the chosen serial port button and name, then applies the port to the project through
    ''' SetProjectPort.
    ''' </summary>
    Public Sub ExecCmdSerialPortSelected(ByVal commandName As String)
        If ArduinoSerialPortMenu Is Nothing Then
            Exit Sub
        End If
        Dim ctrl As CommandBarControl = FindMenuControlByTag(ArduinoSerialPortMenu, commandName)
        If ctrl Is Nothing Then
            MsgBox("Still loading. Please wait a second", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Exit Sub
        End If
        Dim v As CommandBarButton = ctrl

        If SelectedPortButton IsNot Nothing Then
        End If

        SelectedPortButton = v
        ' Same mapping as the other-port menu, e.g. "SerialPort_COM3" gives "COM3".
        Dim sPort As String = commandName.Replace("SerialPort_", "").Replace("_", ".")
        SelectedPort = sPort
        SetProjectPort(sPort)
    End Sub

End Class
