' Locates a sketch project's main .pde or .ino file and adds an Arduino library to the active
' sketch. Menu handlers find a command-bar control by tag and pass its tooltip text, a library
' folder path, through _AddLibraryToActiveSketchByName to addlibToSolution. When the project shows
' all files, addlibToSolution mirrors the library's folders and files under a "_libraries" project
' folder. For each header it finds, it can also insert an #include line into the main sketch
' through addArduinoLibCodeInclude. Library metadata comes from the selected board's target
' platform, so a board must be selected first, and the Solution Explorer collapse helpers turn off
' UI updates while they walk the tree.
Imports EnvDTE
Imports System.IO
Imports processing.app
Imports System.Windows.Forms
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCProjectEngine
Imports processing.app.debug

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

#Region "Different Project and sketch methods"


#End Region

#Region "App wrapper methods"


#End Region

#Region " Sketch Source Code Retrival "

    ''' <summary>
    ''' Returns the folder that holds the main sketch file, such as the folder of Blink.ino for a
    ''' project named Blink. It returns "" when there is no project or no sketch named after it.
    ''' </summary>
    Public Function GetSketchPath(ByVal oProject As EnvDTE.Project) As String
        If oProject Is Nothing Then MsgBox("The sketch compiler requires a project") : Return ""
        Dim sketchFullName As String = GetSketchFullName(oProject)
        If sketchFullName = "" Then Return ""
        Dim fiSketch As System.IO.FileInfo = New System.IO.FileInfo(sketchFullName)
        Return fiSketch.Directory.FullName
    End Function
    ''' <summary>
    ''' Looks for a project item named after the project, trying the .pde name first and then the
    ''' .ino name. Item throws when a name is absent, so each lookup is wrapped in a Try, and a
    ''' throw leaves the item as Nothing.
    ''' </summary>
    Public Function GetSketchFullName(ByVal oProject As EnvDTE.Project) As String
        If oProject Is Nothing Then MsgBox("The sketch compiler requires a project") : Return ""

        Dim SketchID As String = oProject.Name
        Dim oSketchProjectItem As EnvDTE.ProjectItem = Nothing
        Try
            oSketchProjectItem = oProject.ProjectItems.Item(SketchID & ".pde")
        Catch ex As Exception
        End Try
        If oSketchProjectItem Is Nothing Then
            Try
                oSketchProjectItem = oProject.ProjectItems.Item(SketchID & ".ino")
            Catch ex As Exception
            End Try
        End If
        If oSketchProjectItem Is Nothing Then
            ' The "" result is what GetSketchPath checks to stop without building a FileInfo.
            App.StatusBar.Text = "This project does not contain a sketch with the same name (" & SketchID & ".pde or " & SketchID & ".ino)"
            Return ""
        End If

        Return oSketchProjectItem.FileNames(VSArrayIndexStart)
    End Function

#End Region

    ''' <summary>
    ''' Handler for the core library menu. The control found there by tag carries the library folder
    ''' path in its tooltip text. The "_libraries" folder is fetched, and created if absent, only
    ''' when the project shows all files. Otherwise piLibFolder stays Nothing and no folder items
    ''' are made, though includes can still be added.
    ''' </summary>
    Public Sub ExecCmdAddCustomLib(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim CommandBarItem As Microsoft.VisualStudio.CommandBars.CommandBarControl
        Dim piLibFolder As EnvDTE.ProjectItem = Nothing
        If IsShowingAllFiles(ActiveProject) Then piLibFolder = GetLibSolutionProjectItem(Me.ActiveProject)
        CommandBarItem = AddInShared.FindMenuControlByTag(GetMenuBarProjectAddLibCore, commandName)
        _AddCustomLib(CommandBarItem, piLibFolder, commandName, addIncludeToSource)
    End Sub
    ''' <summary>
    ''' Same flow as the core handler, but it searches the user library menu for the control.
    ''' </summary>
    Public Sub ExecCmdAddCustomLibUser(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim CommandBarItem As Microsoft.VisualStudio.CommandBars.CommandBarControl
        Dim piLibFolder As EnvDTE.ProjectItem = Nothing
        If IsShowingAllFiles(ActiveProject) Then piLibFolder = GetLibSolutionProjectItem(Me.ActiveProject)
        CommandBarItem = AddInShared.FindMenuControlByTag(GetMenuBarProjectAddLibUser, commandName)
        _AddCustomLib(CommandBarItem, piLibFolder, commandName, addIncludeToSource)
    End Sub

    ''' <summary>
    ''' Same flow as the core handler, but it searches the parent library menu for the control.
    ''' </summary>
    Public Sub ExecCmdAddCustomLibParent(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim CommandBarItem As Microsoft.VisualStudio.CommandBars.CommandBarControl
        Dim piLibFolder As EnvDTE.ProjectItem = Nothing
        If IsShowingAllFiles(ActiveProject) Then piLibFolder = GetLibSolutionProjectItem(Me.ActiveProject)
        CommandBarItem = AddInShared.FindMenuControlByTag(GetMenuBarProjectAddLibParent, commandName)
        _AddCustomLib(CommandBarItem, piLibFolder, commandName, addIncludeToSource)
    End Sub

    ''' <summary>
    ''' The control's TooltipText is handed on as the library path; commandName takes no part in the
    ''' result.
    ''' </summary>
    Private Sub _AddCustomLib(ByVal c As Microsoft.VisualStudio.CommandBars.CommandBarControl, ByVal piLibFolder As EnvDTE.ProjectItem, ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        With c
            _AddLibraryToActiveSketchByName(piLibFolder, .TooltipText, addIncludeToSource)
        End With
    End Sub

    ''' <summary>
    ''' Entry point that takes the library path directly. It exits without a message when there is
    ''' no active or startup project, or when that project is not a sketch project. Any exception is
    ''' reported in a message box instead of being passed to the caller.
    ''' </summary>
    Public Sub UIAddLibraryToActiveSketchByName(ByVal sName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Try
            Dim piLibFolder As EnvDTE.ProjectItem = Nothing
            Dim oProject As EnvDTE.Project
            oProject = Me.ActiveOrStartUpProject
            If oProject Is Nothing Then Exit Sub
            If Not AddInApp.IsSketchProject(oProject) Then Exit Sub

            If AddInApp.IsShowingAllFiles(oProject) Then piLibFolder = GetLibSolutionProjectItem(oProject)
            _AddLibraryToActiveSketchByName(piLibFolder, sName, addIncludeToSource)
        Catch ex As System.Exception
            MsgBox("Error attempting to #include library in the active sketch project " & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Whether library files are added as links follows the active project's linked-files setting.
    ''' ProjectIntelliRefreshRequired is set after every call, whether or not anything was added.
    ''' </summary>
    Private Sub _AddLibraryToActiveSketchByName(ByVal piLibFolder As EnvDTE.ProjectItem, ByVal sName As String, Optional ByVal addIncludeToSource As Boolean = True)

        Dim link As Boolean = AddInApp.IsShowingLinkedFiles(ActiveProject)
        Dim rootName As String
        rootName = Nothing
        addlibToSolution(piLibFolder, sName, addIncludeToSource, link, rootName, Nothing)
        Me.ProjectIntelliRefreshRequired = True
    End Sub

    Public Sub ExecCmdShowAllToggle()
        ShowAllFilesToggle()
    End Sub

    ''' <summary>
    ''' A failure while collapsing is swallowed, so it cannot abort the library add that called it.
    ''' </summary>
    Private Sub CollapseProjectItemNode(ByVal pi As EnvDTE.ProjectItem)
        Try
            SolutionCollapse(pi)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes the Solution Explorer tool window and returns its Object as the UIHierarchy that the
    ''' collapse helpers walk.
    ''' </summary>
    Private Function SolutionHierarchy() As EnvDTE.UIHierarchy
        Dim uiHierarchy As UIHierarchy = App.Windows.Item(Constants.vsext_wk_SProjectWindow).Object
        Return uiHierarchy
    End Function

    ''' <summary>
    ''' With no item given, this collapses every expanded top-level branch. With an item given, it
    ''' searches by Name up to five levels below the solution node. A match on levels one to four is
    ''' collapsed and the search returns at once; a match on level five is collapsed and the search
    ''' goes on. Only the name is compared, so the first node sharing that name wins.
    ''' </summary>
    Private Sub SolutionCollapse(Optional ByVal pi As EnvDTE.ProjectItem = Nothing)
        Dim uiHierarchy As UIHierarchy = SolutionHierarchy()

        ' UIHierarchyItems is 1-based, and item 1 here is the solution root node.
        Dim UIHSolutionRootNode As UIHierarchyItem = uiHierarchy.UIHierarchyItems.Item(1)
        ' UI updates stay suppressed for the whole walk. The Finally block turns them back on even
        ' after an early Return or an exception.
        SolutionSupressRedraw(UIHSolutionRootNode, True)
        Try
        For Each i1 As UIHierarchyItem In UIHSolutionRootNode.UIHierarchyItems
            If pi Is Nothing Then
                If i1.UIHierarchyItems.Expanded Then SolutionCollapseBranch(i1)
            Else
                If i1.Name = pi.Name Then SolutionCollapseBranch(i1) : Return
                For Each i2 As UIHierarchyItem In i1.UIHierarchyItems
                    If i2.Name = pi.Name Then SolutionCollapseBranch(i2) : Return
                    For Each i3 As UIHierarchyItem In i2.UIHierarchyItems
                        If i3.Name = pi.Name Then SolutionCollapseBranch(i3) : Return
                        For Each i4 As UIHierarchyItem In i3.UIHierarchyItems
                            If i4.Name = pi.Name Then SolutionCollapseBranch(i4) : Return
                            For Each i5 As UIHierarchyItem In i4.UIHierarchyItems
                                If i5.Name = pi.Name Then SolutionCollapseBranch(i5)
                            Next
                        Next
                    Next
                Next
            End If
        Next

        ' The solution root is selected only when the walk ends without an early Return.
        UIHSolutionRootNode.Select(EnvDTE.vsUISelectionType.vsUISelectionTypeSelect)
        Finally
            SolutionSupressRedraw(UIHSolutionRootNode, False)
        End Try
    End Sub

    ''' <summary>
    ''' offon True suppresses UI updates through the DTE, and False restores them.
    ''' </summary>
    Private Sub SolutionSupressRedraw(ByVal UIHSolutionRootNode As EnvDTE.UIHierarchyItem, ByVal offon As Boolean)
        UIHSolutionRootNode.DTE.SuppressUI = offon
    End Sub

    ''' <summary>
    ''' Depth-first: it collapses expanded children that have items before collapsing the item
    ''' itself, so no nested branch stays open underneath.
    ''' </summary>
    Private Sub SolutionCollapseBranch(ByVal item As EnvDTE.UIHierarchyItem)
        For Each itemsub As UIHierarchyItem In item.UIHierarchyItems
            If itemsub.UIHierarchyItems.Expanded AndAlso itemsub.UIHierarchyItems.Count > 0 Then SolutionCollapseBranch(itemsub)
        Next
        item.UIHierarchyItems.Expanded = False
    End Sub

    ''' <summary>
    ''' Recursively mirrors each subdirectory of dinfo as a physical folder under lItem. Files are
    ''' added only when link is True, the name does not begin with a dot, and the lowercased
    ''' extension is in the list. For example, "Foo.CPP" gives ".cpp" and is added. An exception in
    ''' one subdirectory, such as a folder that already exists, skips that subtree and moves on to
    ''' the next sibling.
    ''' </summary>
    Private Sub addLibRecurringFolderToSolution(ByVal lItem As EnvDTE.ProjectItem, ByVal dinfo As DirectoryInfo, ByVal link As Boolean)
        Dim subDir As DirectoryInfo
        For Each subDir In dinfo.GetDirectories()
            Try
                Dim pi As EnvDTE.ProjectItem = lItem.ProjectItems.AddFolder(subDir.Name, Constants.vsProjectItemKindPhysicalFolder)
                Dim fi As FileInfo
                For Each fi In subDir.GetFiles()
                    If link And Not fi.Name.StartsWith(".") And _
                        (fi.Extension.ToLower = ".hh" Or fi.Extension.ToLower = ".c" Or fi.Extension.ToLower = ".cpp" Or fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".s" Or fi.Extension.ToLower = ".htm" Or fi.Extension.ToLower = ".html" Or fi.Extension.ToLower = ".txt" Or fi.Extension.ToLower = ".xml") Then
                        pi.ProjectItems.AddFromFile(fi.FullName)
                    End If
                Next
                addLibRecurringFolderToSolution(pi, subDir, link)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' sName is the library folder path, and its last segment is the name used to look up library
    ''' metadata when skl is not given. The method rebuilds the library's project folder, then walks
    ''' either the 1.5-format source folders or the older flat layout. In both cases it adds files
    ''' when links are shown and queues an include for each header. It saves the main sketch if an
    ''' include was added, and any error ends in a message box naming the library.
    ''' </summary>
    Private Sub addlibToSolution(ByVal piLibFolder As EnvDTE.ProjectItem, ByVal sName As String, ByVal addIncludeToSource As Boolean, Optional ByVal link As Boolean = True, Optional ByVal rootName As String = Nothing, Optional ByVal skl As SketchLibrary = Nothing)
        'http://msdn2.microsoft.com/en-us/library/explore2.loadprojintosolution(vs.80).aspx
        Try
            Dim showLinks As Boolean = False
            Dim dinfo As DirectoryInfo = New DirectoryInfo(sName)
            Dim name As String = dinfo.Name
            Dim pi As EnvDTE.ProjectItem
            Dim currentNode As ProjectItem
            ' A board must be selected; without one, a trace message is written and nothing is
            ' added.
            Dim currentBoard As Board = SketchEditor.SelectedBoard
            'Get the library metadata for the given board, if it's not custom
            If currentBoard Is Nothing Then TraceWrite("error", "A valid hardware board selection is required. Please ensure a board is selected for this project", False) : Exit Sub
            Dim CurrentTargetPlatform As MCUTargetPlatform = Nothing
            ' When no metadata is passed in, it is looked up by folder name on the board's target
            ' platform. The method exits without a message if the platform or the library is not
            ' found.
            If skl Is Nothing Then
                Try
                    CurrentTargetPlatform = currentBoard.TargetPlatform
                    If CurrentTargetPlatform Is Nothing Then Exit Sub
                    skl = CurrentTargetPlatform.SketchLibraries.getByName(name)
                    If skl Is Nothing Then Exit Sub
                Catch ex As Exception
                End Try
            End If

            pi = Nothing

            ' An existing physical folder with the library's name is removed and created again, so
            ' entries from an earlier add are not kept. An item of another kind with that name
            ' stops the add.
            If Not piLibFolder Is Nothing Then
                Try
                    pi = piLibFolder.ProjectItems.Item(skl.getName)
                Catch ex As Exception
                End Try
                Dim wasremoved As Boolean = False
                If Not pi Is Nothing Then
                    If pi.Kind = Constants.vsProjectItemKindPhysicalFolder Then
                        pi.Remove()
                        wasremoved = True
                    Else
                        Exit Sub
                    End If
                End If
                pi = piLibFolder.ProjectItems.AddFolder(skl.getName, Constants.vsProjectItemKindPhysicalFolder)
            End If

            ' showLinks can only become True when a library folder item exists. With piLibFolder
            ' Nothing, no files are added to the project, but headers can still be included.
            If Not pi Is Nothing Then
                If link Then showLinks = AddInApp.IsShowingLinkedFiles(pi.ContainingProject)
            End If

            Dim haschanged As Boolean = False


            ' 1.5-format libraries: each source folder reported for the platform name becomes a
            ' subfolder of the library node. The AddFolder call throws when the folder already
            ' exists, as it does after the re-create above, and pi then keeps that folder.
            If Not skl.isPre15Lib() Then
                Dim libraries As List(Of System.IO.DirectoryInfo) = skl.getSrcFolders(currentBoard.TargetPlatform.getName)
                Try
                    pi = piLibFolder.ProjectItems.AddFolder(skl.getName, Constants.vsProjectItemKindPhysicalFolder)
                Catch ex As Exception
                End Try
                currentNode = pi
                For Each subDir As System.IO.DirectoryInfo In libraries
                    Try
                        pi = currentNode.ProjectItems.AddFolder(subDir.Name, Constants.vsProjectItemKindPhysicalFolder)
                    Catch ex As Exception
                    End Try
                    For Each fi As FileInfo In subDir.GetFiles("*.*")
                        ' IndexOf(".") <> 0 skips names that begin with a dot, while names like
                        ' "Servo.h" pass.
                        If fi.Name.IndexOf(".") <> 0 Then
                            If showLinks And _
                                (fi.Extension.ToLower = ".hh" Or fi.Extension.ToLower = ".c" Or fi.Extension.ToLower = ".cpp" Or fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".s") Then
                                Try
                                    pi.ProjectItems.AddFromFile(fi.FullName)
                                Catch ex As Exception
                                End Try
                            End If
                            ' Every .h and .hh file gets its own include, so a library with Foo.h
                            ' and FooConfig.h adds two lines.
                            If (fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".hh") Then
                                If addIncludeToSource Then
                                    addArduinoLibCodeInclude(fi.Name)
                                    haschanged = True
                                End If
                            End If
                        End If
                    Next

                    ' Deeper subfolders are mirrored too, but their files follow the link flag,
                    ' not showLinks.
                    addLibRecurringFolderToSolution(pi, subDir, link)
                Next
            Else
                'so we need to add the direct includes.
                currentNode = pi
                ' Older flat layout: files sit directly in the library folder, with an optional
                ' "utility" subfolder beside them.
                Dim libpath As DirectoryInfo = New DirectoryInfo(sName)
                Dim hasUtility As Boolean = False
                Dim utilityFolder As String = Path.Combine(libpath.FullName, "utility")
                If Directory.Exists(utilityFolder) Then hasUtility = True
                For Each fi As FileInfo In libpath.GetFiles("*.*")
                    If fi.Name.IndexOf(".") <> 0 Then
                        If showLinks And _
                            (fi.Extension.ToLower = ".hh" Or fi.Extension.ToLower = ".c" Or fi.Extension.ToLower = ".cpp" Or fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".s") Then
                            Try
                                pi.ProjectItems.AddFromFile(fi.FullName)
                            Catch ex As Exception
                            End Try
                        End If
                        If (fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".hh") Then
                            If addIncludeToSource Then
                                addArduinoLibCodeInclude(fi.Name)
                                haschanged = True
                            End If
                        End If
                    End If
                Next
                Try
                    ' The utility contents are added only when links are shown, and they use the
                    ' wider extension list that also takes .htm, .html, .txt and .xml.
                    If showLinks AndAlso hasUtility Then
                        pi = pi.ProjectItems.AddFolder("utility", Constants.vsProjectItemKindPhysicalFolder)
                        Dim dirUtility As New DirectoryInfo(utilityFolder)
                        For Each fi As FileInfo In dirUtility.GetFiles()
                            If Not fi.Name.StartsWith(".") And _
                                (fi.Extension.ToLower = ".hh" Or fi.Extension.ToLower = ".c" Or fi.Extension.ToLower = ".cpp" Or fi.Extension.ToLower = ".h" Or fi.Extension.ToLower = ".s" Or fi.Extension.ToLower = ".htm" Or fi.Extension.ToLower = ".html" Or fi.Extension.ToLower = ".txt" Or fi.Extension.ToLower = ".xml") Then
                                pi.ProjectItems.AddFromFile(fi.FullName)
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If

            Try
                ' The library node just filled is collapsed so the new entries do not leave the
                ' tree expanded.
                If showLinks Then CollapseProjectItemNode(currentNode)
            Catch ex As Exception
            End Try

            ' The sketch is saved only if an include was inserted and the main sketch is open, so
            ' the new include lines reach the file on disk.
            If haschanged Then
                Dim mainSketchProjectItem As EnvDTE.ProjectItem = getMainSketchProjectItem()
                If Not mainSketchProjectItem Is Nothing Then
                    If mainSketchProjectItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                        mainSketchProjectItem.Document.Save()
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox("Error attempting to add library " & sName & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the main sketch by replacing the project file extension in the project's full path
    ''' with .pde and then .ino. For example, a project file named Blink with that extension maps to
    ''' Blink.pde. Replace changes every occurrence of that extension text in the path.
    ''' </summary>
    Private Function getMainSketchProjectItem() As EnvDTE.ProjectItem
        Dim oSketchProjectItem As EnvDTE.ProjectItem = Nothing
        Try
            oSketchProjectItem = FindProjectItem(ActiveProject, ActiveProject.FullName.Replace(ProjectFileExt, ".pde"))
        Catch ex As Exception
        End Try

        If oSketchProjectItem Is Nothing Then
            Try
                oSketchProjectItem = FindProjectItem(ActiveProject, ActiveProject.FullName.Replace(ProjectFileExt, ".ino"))
            Catch ex As Exception
            End Try
        End If

        If oSketchProjectItem Is Nothing Then Return Nothing

        Return oSketchProjectItem
    End Function

    ''' <summary>
    ''' Opens the main sketch, or finds its existing window by name, and activates it. It then adds
    ''' "#include &lt;fName&gt;" unless an equivalent line is already there. The method exits when
    ''' no window can be obtained.
    ''' </summary>
    Private Sub addArduinoLibCodeInclude(ByVal fName As String)
        Dim oSketchProjectItem As EnvDTE.ProjectItem = getMainSketchProjectItem()

        If oSketchProjectItem Is Nothing Then Exit Sub
        Dim oWindow As EnvDTE.Window = Nothing
        Try
            If Not oSketchProjectItem.IsOpen(EnvDTE.Constants.vsViewKindAny) Then
                oWindow = oSketchProjectItem.Open(EnvDTE.Constants.vsViewKindPrimary)
            Else
                Try
                    oWindow = AppObject.Windows.Item(oSketchProjectItem.Name)
                Catch ex As Exception
                    MsgBox("Unable to open window for " & oSketchProjectItem.Name)
                End Try
            End If
            If Not oWindow Is Nothing Then oWindow.Activate()
        Catch ex As Exception
        End Try
        If oWindow Is Nothing Then Exit Sub

        If Not oSketchProjectItem Is Nothing Then
            Try
                ' k is the angle-bracket form, such as "<Servo.h>". A quoted include such as
                ' #include "Servo.h" does not count as already present.
                Dim k As String = "<" & fName & ">"
                Dim pi As EnvDTE.ProjectItem = oSketchProjectItem
                Dim td As TextDocument
                td = oWindow.Document.Object("TextDocument")
                Dim ep As Object = td.StartPoint.CreateEditPoint

                Dim code As String = ep.GetText(td.EndPoint)
                ' The existing-include check removes every space first, so "# include <Servo.h>"
                ' still matches "#include<Servo.h>". The match must start the text or follow a line break, and the
                ' CR, LF and CRLF forms cover whichever line ending the file uses.
                If code.Replace(" ", "").IndexOf(vbCrLf & "#include" & k) > -1 Then Exit Sub
                If code.Replace(" ", "").IndexOf(vbCr & "#include" & k) > -1 Then Exit Sub
                If (vbLf & code.Replace(" ", "")).IndexOf(vbLf & "#include" & k) > -1 Then Exit Sub

                ' When the sketch has a code model, a code element named after the header means
                ' the include is already there. Item throws when no such element exists, which the
                ' empty Catch treats as "not found". Otherwise the new line goes in before the
                ' first code element.
                Dim FileCodeModel As FileCodeModel2 = pi.FileCodeModel
                If Not FileCodeModel Is Nothing Then
                    Try
                        Dim cedle As EnvDTE80.CodeElement2 = FileCodeModel.CodeElements.Item(fName)
                        If Not cedle Is Nothing Then Exit Sub
                    Catch ex As Exception
                    End Try
                    Dim ce As CodeElement = FileCodeModel.CodeElements.Item(1)
                    Dim tp As TextPoint = CObj(ce).StartPointOf(EnvDTE.vsCMPart.vsCMPartWhole, 0)
                    Dim epcode As EditPoint = tp.CreateEditPoint
                    epcode.Insert("#include " & k & vbCrLf)
                    Exit Sub
                End If

                ' Without a code model, the selection moves to the start of the document and the
                ' line is typed there. The undo context groups the edit so one undo removes it.
                AppObject.UndoContext.Open("Arduino Library Include", False)
                Dim tdSel As TextSelection = CType(oWindow.Document.Selection, TextSelection)
                tdSel.StartOfDocument()
                tdSel.Text = "#include " & k
                tdSel.NewLine()
                AppObject.UndoContext.Close()

            Catch ex As Exception
                ' The undo context is closed if a failure left it open, so later edits are not
                ' grouped into it. The error text goes to the status bar instead of a message box.
                If AppObject.UndoContext.IsOpen Then AppObject.UndoContext.Close()
                AppObject.StatusBar.Text = ex.Message
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Returns the project's "_core" folder, creating it when Item throws because it is absent. A
    ''' Nothing project falls back to the active project.
    ''' </summary>
    Private Function GetCoreSolutionProjectItem(ByVal oProject As EnvDTE.Project) As EnvDTE.ProjectItem
        If oProject Is Nothing Then oProject = Me.ActiveProject
        If oProject Is Nothing Then Return Nothing

        Dim piCore As EnvDTE.ProjectItem = Nothing
        Try
            piCore = oProject.ProjectItems.Item("_core")
        Catch ex As Exception
        End Try

        Dim piSubFolder As EnvDTE.ProjectItem = Nothing

        If piCore Is Nothing Then
            Return oProject.ProjectItems.AddFolder("_core", Constants.vsProjectItemKindPhysicalFolder) 'return new folder
        End If

        Return piCore 'return existing folder
    End Function

    ''' <summary>
    ''' Returns the project's "_libraries" folder, creating it when absent, with the same fallback
    ''' to the active project.
    ''' </summary>
    Private Function GetLibSolutionProjectItem(ByVal oProject As EnvDTE.Project) As EnvDTE.ProjectItem
        If oProject Is Nothing Then oProject = Me.ActiveProject
        If oProject Is Nothing Then Return Nothing

        Dim piLib As EnvDTE.ProjectItem = Nothing
        Try
            piLib = oProject.ProjectItems.Item("_libraries")
        Catch ex As Exception
        End Try
        Dim piSubFolder As EnvDTE.ProjectItem = Nothing

        If piLib Is Nothing Then
            Return oProject.ProjectItems.AddFolder("_libraries", Constants.vsProjectItemKindPhysicalFolder) 'return new folder
        End If

        Return piLib 'return existing folder
    End Function

    ''' <summary>
    ''' On first use this creates "_libraries" with Core, Board, User and Parent subfolders. It then
    ''' returns the GroupName subfolder: "User" already exists at that point, while a new name such
    ''' as "Extra" is added as a new folder.
    ''' </summary>
    Private Function GetLibGroupProjectItem(ByVal GroupName As String, Optional ByVal oProject As EnvDTE.Project = Nothing) As EnvDTE.ProjectItem
        If oProject Is Nothing Then oProject = Me.ActiveProject
        If oProject Is Nothing Then Return Nothing

        Dim piLib As EnvDTE.ProjectItem = Nothing
        Try
            piLib = oProject.ProjectItems.Item("_libraries")
        Catch ex As Exception
        End Try
        Dim piSubFolder As EnvDTE.ProjectItem = Nothing

        If piLib Is Nothing Then
            piLib = oProject.ProjectItems.AddFolder("_libraries", Constants.vsProjectItemKindPhysicalFolder) 'return new folder
            piLib.ProjectItems.AddFolder("Core", Constants.vsProjectItemKindPhysicalFolder)
            piLib.ProjectItems.AddFolder("Board", Constants.vsProjectItemKindPhysicalFolder)
            piLib.ProjectItems.AddFolder("User", Constants.vsProjectItemKindPhysicalFolder)
            piLib.ProjectItems.AddFolder("Parent", Constants.vsProjectItemKindPhysicalFolder)
        End If

        If piLib Is Nothing Then Return Nothing

        Try
            piSubFolder = piLib.ProjectItems.Item(GroupName)
        Catch ex As Exception
        End Try
        If piSubFolder Is Nothing Then
            piSubFolder = piLib.ProjectItems.AddFolder(GroupName, Constants.vsProjectItemKindPhysicalFolder) 'return new folder
        End If
        Return piSubFolder 'return existing folder
    End Function

    'No need for us with user specified lib dirs any more.
    Friend Sub SetProjectVCCLCompilerIncludes(oProject As EnvDTE.Project, libPaths As String)
    End Sub

End Class
