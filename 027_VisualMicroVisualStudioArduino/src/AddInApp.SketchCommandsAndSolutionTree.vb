' Finds the sketch source file for a Visual Studio project, adds Arduino libraries to the active
' sketch project, and collapses nodes in the solution tree. The library commands all end in
' _AddLibraryToActiveSketchByName. It passes the library folder item only when the project shows
' all files, hands the work to addlibToSolution, and then sets ProjectIntelliRefreshRequired. The
' sketch lookup tries a project item named after the project, first with .pde and then with .ino.
' If that item's file name cannot be read, it falls back to the folder of a folder-only project.
' The tree collapse turns off DTE UI updates while it walks the hierarchy, and a Finally block
' turns them back on.
Imports Microsoft.VisualStudio.CommandBars
Imports System.IO

Imports EnvDTE
Imports System.Diagnostics
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.VCProjectEngine

Imports VB = Microsoft.VisualBasic

Imports System.ComponentModel.Design
Imports System.Linq
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.properties

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IWin32Window
    Implements TorneZaAPI.debug.IdeMessageConsumer


#Region "Commands - Sketch"

    ''' <summary>
    ''' Returns the folder that holds the sketch file, or "" when there is no project or no sketch
    ''' is found. For example, C:\s\Blink\Blink.ino gives C:\s\Blink.
    ''' </summary>
    Public Function GetSketchPath(ByVal oProject As Project) As String
        Dim sketchFullName As String
        If oProject Is Nothing Then
            MsgBox("The sketch compiler requires a project")
            Return ""
        Else
            sketchFullName = GetSketchFullName(oProject)
            If sketchFullName = "" Then
                GetSketchPath = ""
            Else
                Dim fi As New IO.FileInfo(sketchFullName)
                GetSketchPath = fi.Directory.FullName
            End If
        End If
    End Function

    ''' <summary>
    ''' The project is late-bound as Object. Every failure, including an unexpected exception that
    ''' is traced, returns "" rather than Nothing, so callers can test for an empty string.
    ''' </summary>
    Public Function GetSketchFullName(ByVal oProject As Object) As String
        Try
            If oProject Is Nothing Then
                MsgBox("The sketch compiler requires a project")
                Return ""
            Else
                Dim projectName As String = oProject.Name
                Dim sketchFullName As ProjectItem


                ' try pde first for backward compatability
                Try
                    ' Item throws when no item has that name. The catch is left empty so the
                    ' variable stays Nothing and the .ino name is tried next.
                    sketchFullName = oProject.ProjectItems.Item(projectName & ".pde")
                Catch ex As Exception
                End Try
                If sketchFullName Is Nothing Then
                    Try
                        sketchFullName = oProject.ProjectItems.Item(projectName & ".ino")
                    Catch ex As Exception
                    End Try
                End If


                ' A missing sketch is reported only on the status bar, unlike the message box used
                ' for a missing project.
                If sketchFullName Is Nothing Then
                    VSPackage.StatusBarText = "This project does not contain source code with the same name (" & projectName & ".pde or " & projectName & ".ino)"
                    Return ""
                End If


                Try
                    ' This is the normal exit. The code below runs only when the item was found
                    ' but reading its file name threw.
                    Return sketchFullName.FileNames(VSArrayIndexStart)
                Catch ex As Exception

                End Try


                Try
                    Dim pm = GetTorveZaProjectFromCacheOrNew(oProject)
                    ' Folder-only projects are checked by file name on disk, and here .ino is
                    ' tried before .pde, the reverse of the item lookup. For example, the folder
                    ' D:\Blink gives D:\Blink\Blink.ino if that file exists.
                    If (pm.IsFolderOnly) Then
                        Dim fi = New IO.DirectoryInfo(pm.DirectoryName)
                        Dim sketchPath As String = Path.Combine(fi.FullName, String.Concat(fi.Name, ".ino"))
                        If (File.Exists(sketchPath)) Then
                            Return sketchPath
                        End If
                        sketchPath = Path.Combine(fi.FullName, String.Concat(fi.Name, ".pde"))
                        If (File.Exists(sketchPath)) Then
                            Return sketchPath
                        End If
                        Return ""
                    End If
                Catch ex As Exception

                End Try

                Return ""
            End If
        Catch ex As Exception
            traceMessage("Sys: Unable to get sketch name" & vbCrLf & ex.Message)

        End Try

        Return ""
    End Function


    ''' <summary>
    ''' The library folder item is fetched only when the project shows all files. Otherwise Nothing
    ''' is passed on and addlibToSolution receives no folder item.
    ''' </summary>
    Public Sub ExecCmdAddCustomLib(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim piLibFolder As ProjectItem = Nothing
        If (Me.IsShowingAllFiles(ActiveProject)) Then
            piLibFolder = GetLibSolutionProjectItem(ActiveProject, True)
        End If

        Dim cTmpButton As CommandBarControl = Nothing
        _AddCustomLib(cTmpButton, piLibFolder, commandName, addIncludeToSource)
    End Sub

    ''' <summary>
    ''' This does the same work as ExecCmdAddCustomLib and reaches the same helper with the same
    ''' arguments.
    ''' </summary>
    Public Sub ExecCmdAddCustomLibUser(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim piLibFolder As ProjectItem = Nothing
        If (Me.IsShowingAllFiles(ActiveProject)) Then
            piLibFolder = GetLibSolutionProjectItem(ActiveProject, True)
        End If

        Dim cTmpButton As CommandBarControl = Nothing
        _AddCustomLib(cTmpButton, piLibFolder, commandName, addIncludeToSource)
    End Sub


    ''' <summary>
    ''' sName starts empty, so the command name always becomes the library name that is passed on.
    ''' </summary>
    Private Sub _AddCustomLib(ByVal c As Object, ByVal piLibFolder As ProjectItem, ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim sName As String = ""

        If String.IsNullOrEmpty(sName) Then
            sName = commandName
        End If
        _AddLibraryToActiveSketchByName(piLibFolder, sName, addIncludeToSource)
    End Sub


#Region "Project Menu UI: Toggle Buttons"
    ''' <summary>
    ''' Uses the active or startup project and returns silently unless it is a sketch project. Any
    ''' exception is shown to the user instead of being thrown.
    ''' </summary>
    Public Sub UIAddLibraryToActiveSketchByName(ByVal sName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Try
            Dim oProject As Project
            Dim piLibFolder As ProjectItem = Nothing
            oProject = ActiveOrStartUpProject
            If oProject Is Nothing Then Exit Sub
            If Not IsSketchProject(oProject) Then Exit Sub

            If (Me.IsShowingAllFiles(oProject)) Then
                piLibFolder = GetLibSolutionProjectItem(oProject, True)
            End If

            _AddLibraryToActiveSketchByName(piLibFolder, sName, addIncludeToSource)
        Catch ex As Exception
            MsgBox("Error attempting to #include library in the active sketch project " & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The linked-files check uses ActiveProject, and boardName is always passed as Nothing.
    ''' </summary>
    Private Sub _AddLibraryToActiveSketchByName(ByVal piLibFolder As ProjectItem, ByVal sName As String, Optional ByVal addIncludeToSource As Boolean = True)
        Dim clink As Boolean = IsShowingLinkedFiles(ActiveProject)


        Dim boardName As String = Nothing
        Dim library As SketchLibrary = Nothing

        ' A name with a backslash after its second character that exists as a folder is taken as a
        ' library path. "C:\libs\Servo" has "\" at index 2, so a SketchLibrary is built from it. A
        ' plain name such as "Servo" gives -1, so library stays Nothing. Because this uses And,
        ' Directory.Exists runs in both cases.
        If sName.IndexOf("\") > 1 And Directory.Exists(sName) Then

            library = SketchLibrary.create(New IO.DirectoryInfo(sName))
        End If

        addlibToSolution(piLibFolder, sName, addIncludeToSource, clink, boardName, library)
        ' Set after every add so the project data is refreshed later, even when the name did not
        ' resolve to a folder.
        Me.ProjectIntelliRefreshRequired = True
    End Sub

    Public Sub ExecCmdShowAllToggle()
        Me.ShowAllFilesToggle()
    End Sub

    ''' <summary>
    ''' The two import commands differ only in the flags they pass to ImportAllExtraFiles.
    ''' </summary>
    Public Sub ExecCmdImportAllToggle()
        ImportAllExtraFiles(True)
    End Sub

    Public Sub ExecCmdImportAllLibsToggle()
        ImportAllExtraFiles(False, True)

    End Sub

#End Region

#End Region


#Region "Solution tree collapse"


    ''' <summary>
    ''' Exceptions are swallowed so a failed collapse never interrupts the caller.
    ''' </summary>
    Private Sub CollapseProjectItemNode(ByVal pi As ProjectItem)
        Try
            SolutionCollapse(pi)
        Catch ex As Exception
        End Try
    End Sub

    Private Function SolutionHierarchy() As UIHierarchy
        ' Looks up the tool window by its kind GUID and returns its automation object as a
        ' UIHierarchy.
        Return App.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}").Object
    End Function

    ' Earlier code "code" effect : UIHSolutionRootNode.UIHierarchyItems.Expanded = False
    ' But the UIHierarchy API does not allow it, so collapse sub-nodes
    '  before the tree node is shown otherwise it gets recolapsed and re-expanded for every subnode
    '  which would give the visual inpression of the tree flickering wildly
    Private Sub SolutionCollapse(Optional ByVal pi As ProjectItem = Nothing)

        ' UIHierarchyItems is 1-based, so item 1 is the single solution root node.
        Dim UIHSolutionRootNode As UIHierarchyItem = SolutionHierarchy.UIHierarchyItems.Item(1)
        ' UI updates stay off for the whole walk. The Finally block restores them even when an
        ' Exit Sub below leaves early.
        SolutionSupressRedraw(UIHSolutionRootNode, True)
        Try
        For Each UIHRootSubNode As UIHierarchyItem In UIHSolutionRootNode.UIHierarchyItems
            ' With no item given, every expanded top-level node is collapsed.
            If pi Is Nothing Then
                If UIHRootSubNode.UIHierarchyItems.Expanded Then SolutionCollapseBranch(UIHRootSubNode)
            Else

                ' Matching is by Name only, searched down to six levels. At levels one to five the
                ' first match is collapsed and the walk stops, which skips the Select call below.
                ' At the deepest level every match is collapsed.
                If UIHRootSubNode.Name = pi.Name Then
                    SolutionCollapseBranch(UIHRootSubNode)
                    Exit Sub
                End If
                For Each UIHSubSubNode As UIHierarchyItem In UIHRootSubNode.UIHierarchyItems
                    If UIHSubSubNode.Name = pi.Name Then
                        SolutionCollapseBranch(UIHSubSubNode)
                        Exit Sub
                    End If
                    For Each n1 As UIHierarchyItem In UIHSubSubNode.UIHierarchyItems
                        If n1.Name = pi.Name Then
                            SolutionCollapseBranch(n1)
                            Exit Sub
                        End If

                        For Each n2 As UIHierarchyItem In n1.UIHierarchyItems
                            If n2.Name = pi.Name Then
                                SolutionCollapseBranch(n2)
                                Exit Sub
                            End If
                            For Each n3 As UIHierarchyItem In n2.UIHierarchyItems
                                If n3.Name = pi.Name Then
                                    SolutionCollapseBranch(n3)
                                    Exit Sub
                                End If
                                For Each n4 As UIHierarchyItem In n3.UIHierarchyItems
                                    If n4.Name = pi.Name Then
                                        SolutionCollapseBranch(n4)
                                    End If
                                Next
                            Next
                        Next

                    Next
                Next
            End If
        Next

        ' Selecting the root node is reached only when the walk finishes without an early exit.
        UIHSolutionRootNode.Select(vsUISelectionType.vsUISelectionTypeSelect)
        Finally
            SolutionSupressRedraw(UIHSolutionRootNode, False)
        End Try
    End Sub


    Private Sub SolutionSupressRedraw(ByVal UIHSolutionRootNode As UIHierarchyItem, ByVal offon As Boolean)
        ' The same flag is written for on and off, so the last call decides whether the IDE
        ' redraws.
        UIHSolutionRootNode.DTE.SuppressUI = offon
    End Sub


    ''' <summary>
    ''' Works depth first, collapsing children before their parent. It recurses only into children
    ''' that are expanded and not empty.
    ''' </summary>
    Private Sub SolutionCollapseBranch(ByVal item As UIHierarchyItem)
        For Each n As UIHierarchyItem In item.UIHierarchyItems

            If n.UIHierarchyItems.Expanded AndAlso n.UIHierarchyItems.Count > 0 Then SolutionCollapseBranch(n)
        Next

        item.UIHierarchyItems.Expanded = False
    End Sub

#End Region


    ''' <summary>
    ''' Walks the subfolders of dinfo recursively. Folders named examples (any case), folders whose
    ''' name contains a dot, and __vm are skipped.
    ''' </summary>
    Private Sub addLibRecurringFolderToSolution(lItem As ProjectItem, dinfo As DirectoryInfo, link As Boolean)
        For Each cDirInfo As DirectoryInfo In dinfo.GetDirectories()
            If cDirInfo.Name.ToLower() = "examples" Then
                Continue For
            End If

            If cDirInfo.Name.IndexOf(".") > -1 Or cDirInfo.Name.ToLower = "__vm" Then
                Continue For
            End If

            Try
                ' add imported library to the project
                Dim ppp As ProjectItem = lItem
                For Each fi As FileInfo In cDirInfo.GetFiles()
                    Try
                        If fi.Name.StartsWith(".") Then
                            Continue For
                        End If

                        ' The extension check is case-insensitive, so Servo.CPP is added. Files
                        ' whose names begin with a dot were already skipped above.
                        If (fi.Extension.ToLower = ".ipp") Or (fi.Extension.ToLower = ".hpp") Or (fi.Extension.ToLower = ".hh") Or (fi.Extension.ToLower = ".c") Or (fi.Extension.ToLower = ".cpp") _
                          Or (fi.Extension.ToLower = ".h") Or (fi.Extension.ToLower = ".inc") Or (fi.Extension.ToLower = ".s") Or (fi.Extension.ToLower = ".htm") Or (fi.Extension.ToLower = ".html") Or _
                              (fi.Extension.ToLower = ".txt") Or (fi.Extension.ToLower = ".xml") Then

                            ppp.ProjectItems.AddFromFile(fi.FullName)
                        End If
                    Catch ex As Exception
                        ' vstudio sometime throws errors but adding ok
                    End Try
                Next
                ' Recurses into the subfolder even when some of its files failed to add, because
                ' those errors are caught per file.
                addLibRecurringFolderToSolution(ppp, cDirInfo, link)
            Catch ex As Exception
                ' vstudio sometime throws errors but adding ok
            End Try
        Next
    End Sub


End Class
