' Adds Arduino libraries to the active sketch project, resolves the sketch's folder, and collapses
' nodes in Solution Explorer. Library commands get the project's library folder item only when the
' project is showing all files, and they all go through _AddLibraryToActiveSketchByName. That
' method then hands off to addlibToSolution and marks IntelliSense for refresh. SolutionCollapse
' turns off the IDE UI while it walks the hierarchy and turns it back on in a Finally block, so
' early returns still restore it. addLibRecurringFolderToSolution walks a library's subfolders
' recursively to pull in source and text files.
Imports System.IO.Path
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualStudio.CommandBars
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.VisualStudio.VCProject
Imports Process = System.Diagnostics.Process
Imports System.Diagnostics
Imports Microsoft.Win32
Imports Microsoft.VisualStudio
Imports System.IO
Imports Microsoft.VisualStudio.Text
Imports System.Threading
Imports EnvDTE90
Imports System.DirectoryServices
Imports Newtonsoft.Json
Imports Microsoft.VisualStudio.Shell
Imports VB = Microsoft.VisualBasic

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

'---------------------------------------------------------------------------

#Region " Commands "

#Region " Build System "

    ''' <summary>
    ''' Returns the folder that holds the sketch's main file, or an empty string when there is no
    ''' project or no sketch file name. For example, a sketch file C:\Sketches\Blink\Blink.ino gives
    ''' C:\Sketches\Blink.
    ''' </summary>
    Public Function GetSketchPath(oProject As EnvDTE.Project) As String

        If oProject Is Nothing Then
            MsgBox("The sketch compiler requires a project")
            Return ""
        End If

        Dim sketchFullName As String = GetSketchFullName(oProject)

        If sketchFullName = "" Then
            Return ""
        End If

        Dim fi As New FileInfo(sketchFullName)
        Return fi.Directory.FullName
    End Function

    ''' <summary>
    ''' The project is typed as Object, so Name is read late-bound. Any exception is sent to the
    ''' trace output and turned into an empty string, and callers treat that as "no sketch".
    ''' </summary>
    Public Function GetSketchFullName(oProject As Object) As String
        Try
            If oProject Is Nothing Then
                MsgBox("The Arduino sketch compiler requires a project")
                Return ""
            End If

            Dim sketchName As String = CStr(oProject.Name)
            Return GetSketchMasterInoCodeIncluded(oProject, sketchName)
        Catch ex As Exception
            traceMessage("Sys: Unable to get sketch name" & vbCrLf & ex.Message)
        End Try

        Return ""
    End Function



#Region " Library functions "
    ''' <summary>
    ''' A library folder item is looked up only when the project shows all files; otherwise Nothing
    ''' is passed and the folder is left to the downstream add.
    ''' </summary>
    Public Sub ExecCmdAddCustomLib(commandName As String, Optional addIncludeToSource As Boolean = True)
        Dim piLibFolder As EnvDTE.ProjectItem = Nothing

        If (IsShowingAllFiles(ActiveProject) = True) Then
            piLibFolder = GetLibSolutionProjectItem(ActiveProject, True)
        End If

        _AddCustomLib(Nothing, piLibFolder, commandName, addIncludeToSource)

    End Sub

    ''' <summary>
    ''' Behaves the same as ExecCmdAddCustomLib, and the command name is passed on as the library
    ''' name.
    ''' </summary>
    Public Sub ExecCmdAddCustomLibUser(commandName As String, Optional addIncludeToSource As Boolean = True)
        Dim piLibFolder As EnvDTE.ProjectItem = Nothing

        If (IsShowingAllFiles(ActiveProject) = True) Then
            piLibFolder = GetLibSolutionProjectItem(ActiveProject, True)
        End If

        _AddCustomLib(Nothing, piLibFolder, commandName, addIncludeToSource)

    End Sub

    ' Add library from default lib folder (use sketch library files)
    Private Sub _AddCustomLib(ByVal c As Object, piLibFolder As EnvDTE.ProjectItem, commandName As String, Optional addIncludeToSource As Boolean = True)
        Dim sName As String = ""

        ' sName starts empty, so the name passed on is always commandName.
        If String.IsNullOrEmpty(sName) Then
            sName = commandName
        End If

        _AddLibraryToActiveSketchByName(piLibFolder, sName, addIncludeToSource)
    End Sub

    ''' <summary>
    ''' Entry point for UI callers: it stops silently when there is no active or startup project or
    ''' when the project is not a sketch. Any error is shown to the user instead of being thrown.
    ''' </summary>
    Public Sub UIAddLibraryToActiveSketchByName(sName As String, Optional addIncludeToSource As Boolean = True)
        Try
            Dim piLibFolder As EnvDTE.ProjectItem = Nothing
            Dim prj As EnvDTE.Project = ActiveOrStartUpProject
            If prj Is Nothing Then Return
            If Not IsSketchProject(prj) Then Return
            If IsShowingAllFiles(prj) Then
                piLibFolder = GetLibSolutionProjectItem(prj, True)
            End If
            _AddLibraryToActiveSketchByName(piLibFolder, sName, addIncludeToSource)
        Catch ex As Exception
            MsgBox("Error attempting to #include library in the active sketch project " & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Whether the library is linked rather than copied depends on the active project showing
    ''' linked files. sFolderRelativeTo is always passed as Nothing from here.
    ''' </summary>
    Private Sub _AddLibraryToActiveSketchByName(piLibFolder As EnvDTE.ProjectItem, sName As String, Optional addIncludeToSource As Boolean = True)
        Dim bLinkLib As Boolean = IsShowingLinkedFiles(ActiveProject)
        Dim sFolderRelativeTo As String = Nothing
        Dim customLib As Global.Visual.Micro.TorneZaAPI.SketchLibrary = Nothing
        'only called when the user is selecting a custom library and not one from the libFolder
        '<VM-630>
        If (sName.IndexOf("\") > 1 And Directory.Exists(sName)) Then
            ' user is reopening existing custom lib path
            customLib = Global.Visual.Micro.TorneZaAPI.SketchLibrary.Create(New DirectoryInfo(sName))
        End If
        '</VM-630>
        addlibToSolution(piLibFolder, sName, addIncludeToSource, bLinkLib, sFolderRelativeTo, customLib)

        ' Set after every add, so code that watches this flag can rebuild IntelliSense data for
        ' the new library.
        ProjectIntelliRefreshRequired = True
    End Sub

#End Region

#Region " Serial Monitor "

    ''' <summary>
    ''' Toggles the show-all-files state, which decides whether the library commands above look up a
    ''' library folder item.
    ''' </summary>
    Public Sub ExecCmdShowAllToggle()
        ShowAllFilesToggle()
    End Sub

    ''' <summary>
    ''' Calls ImportAllExtraFiles with only its first flag set.
    ''' </summary>
    Public Sub ExecCmdImportAllToggle()
        ImportAllExtraFiles(True, False)
    End Sub

    ''' <summary>
    ''' Calls ImportAllExtraFiles with only its second flag set.
    ''' </summary>
    Public Sub ExecCmdImportAllLibsToggle()
        ImportAllExtraFiles(False, True)
    End Sub


#End Region


    ''' <summary>
    ''' Collapsing is cosmetic, so any failure from the IDE automation layer is swallowed.
    ''' </summary>
    Private Sub CollapseProjectItemNode(ByVal pi As ProjectItem)
        Try
            SolutionCollapse(pi)
        Catch ex As Exception

        End Try
    End Sub


    Private Function SolutionHierarchy() As UIHierarchy
        ' Gets the Solution Explorer tool window and casts its automation object to a UIHierarchy
        ' so tree nodes can be walked.
        Return DirectCast((App.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer).Object), UIHierarchy)
    End Function

    Private Sub SolutionCollapse(Optional pi As ProjectItem = Nothing)
        ' Item(1) is the solution's root node, since DTE collections are 1-based.
        Dim UIHSolutionRootNode As UIHierarchyItem = SolutionHierarchy.UIHierarchyItems.Item(1)

        'use this to kill redraw
        SolutionSupressRedraw(UIHSolutionRootNode, True)
        Try
        'Loop through the projects collapsing each in turn
        For Each UIHProjectNode As UIHierarchyItem In UIHSolutionRootNode.UIHierarchyItems
            ' With no item given, every expanded project node is collapsed and the root node is
            ' selected afterwards.
            If pi Is Nothing Then
                If (UIHProjectNode.UIHierarchyItems.Expanded) Then SolutionCollapseBranch(UIHProjectNode)
            Else
                ' With an item given, nodes are matched by name only, down to five levels below
                ' each project. The first match at levels 0 to 4 is collapsed and the method
                ' returns, skipping the root selection. At level 5, every match is collapsed.
                If UIHProjectNode.Name = pi.Name Then SolutionCollapseBranch(UIHProjectNode) : Return

                For Each il1Item As UIHierarchyItem In UIHProjectNode.UIHierarchyItems
                    If il1Item.Name = pi.Name Then SolutionCollapseBranch(il1Item) : Return

                    For Each il2Item As UIHierarchyItem In il1Item.UIHierarchyItems
                        If il2Item.Name = pi.Name Then SolutionCollapseBranch(il2Item) : Return
                        For Each il3Item As UIHierarchyItem In il2Item.UIHierarchyItems
                            If il3Item.Name = pi.Name Then SolutionCollapseBranch(il3Item) : Return
                            For Each il4Item As UIHierarchyItem In il3Item.UIHierarchyItems
                                If il4Item.Name = pi.Name Then SolutionCollapseBranch(il4Item) : Return
                                For Each il5Item As UIHierarchyItem In il4Item.UIHierarchyItems
                                    If il5Item.Name = pi.Name Then SolutionCollapseBranch(il5Item)
                                Next
                            Next
                        Next
                    Next
                Next
            End If

        Next
        UIHSolutionRootNode.Select(vsUISelectionType.vsUISelectionTypeSelect)
        Finally
            ' Runs on every exit path, including the early returns above, so the UI is never left
            ' suppressed.
            SolutionSupressRedraw(UIHSolutionRootNode, False)
        End Try

    End Sub

    Private Sub SolutionSupressRedraw(UIHSolutionRootNode As UIHierarchyItem, offon As Boolean)
        ' True sets DTE.SuppressUI and False clears it, which batches the tree changes into one
        ' redraw.
        UIHSolutionRootNode.DTE.SuppressUI = offon
    End Sub
    ''' <summary>
    ''' Depth-first: expanded children that have children are collapsed before the parent. The
    ''' parent is then set to collapsed even if it was not reported as expanded.
    ''' </summary>
    Private Sub SolutionCollapseBranch(ByVal item As UIHierarchyItem)

        For Each UIHNode As UIHierarchyItem In item.UIHierarchyItems
            If UIHNode.UIHierarchyItems.Expanded Then
                If UIHNode.UIHierarchyItems.Count > 0 Then SolutionCollapseBranch(UIHNode)
            End If
        Next
        'If not expanded still need to collapse...odd VS UI
        item.UIHierarchyItems.Expanded = False

    End Sub


#End Region


#End Region


#Region " Solution and Project managemnt "
    Private Sub addLibRecurringFolderToSolution(lItem As EnvDTE.ProjectItem, dinfo As DirectoryInfo, link As Boolean)
        For Each infoRecurring As DirectoryInfo In dinfo.GetDirectories
            ' Example sketches are never pulled into the project.
            If infoRecurring.Name.ToLower = "examples" Then
                Continue For
            End If
            ' Skips any folder whose name contains a dot, such as .git, and skips the __vm folder.
            If infoRecurring.Name.IndexOf(".") > -1 Or infoRecurring.Name.ToLower = "__vm" Then
                Continue For
            End If

            Try
                Dim piLibSubFolder As ProjectItem = lItem
                For Each fiFile As FileInfo In infoRecurring.GetFiles
                    Try
                        ' Only non-hidden source, header, assembly, HTML, text and XML files are
                        ' added; files with other extensions are ignored.
                        If Not fiFile.Name.StartsWith(".") And _
                        ((fiFile.Extension.ToLower = ".ipp") Or _
                         (fiFile.Extension.ToLower = ".hpp") Or _
                         (fiFile.Extension.ToLower = ".hh") Or _
                         (fiFile.Extension.ToLower = ".c") Or _
                         (fiFile.Extension.ToLower = ".cpp") Or _
                         (fiFile.Extension.ToLower = ".h") Or _
                         (fiFile.Extension.ToLower = ".inc") Or _
                         (fiFile.Extension.ToLower = ".s") Or _
                         (fiFile.Extension.ToLower = ".htm") Or _
                         (fiFile.Extension.ToLower = ".html") Or _
                         (fiFile.Extension.ToLower = ".txt") Or _
                         (fiFile.Extension.ToLower = ".xml")) Then
                            ' A file that cannot be added, for example because it is already in
                            ' the project, fails on its own without stopping the other files.
                            piLibSubFolder.ProjectItems.AddFromFile(fiFile.FullName)
                        End If
                    Catch ex As Exception
                    End Try

                Next
                ' Recursion continues inside the Try, so an unreadable folder drops only that
                ' branch and the remaining sibling folders are still processed.
                addLibRecurringFolderToSolution(piLibSubFolder, infoRecurring, link)
            Catch ex As Exception
            End Try

        Next
    End Sub

#End Region


End Class
