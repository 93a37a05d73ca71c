' Adds Arduino libraries to the active sketch project and inserts matching #include lines into the
' main sketch, with helpers that locate the sketch file and collapse Solution Explorer nodes.
' Three menu handlers look up their menu control by tag, and _AddCustomLib takes the library path
' from it before passing it to _AddLibraryToActiveSketchByName. That method picks link or import
' mode and calls addlibToSolution. addlibToSolution resolves the library through the selected
' board's target platform and rebuilds its folder under the project's library folder. It adds
' source files and calls addArduinoLibCodeInclude for each header, and the main sketch is always
' found by trying a .pde name before an .ino name.
#Region "Imports"
Imports System.IO
Imports Microsoft.VisualStudio.CommandBars
Imports Atmel.Studio.Services
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.TorneZaAPI
Imports EnvDTE
Imports EnvDTE80
Imports Atmel.Studio
#End Region

Partial Public Class AddInApp
  Inherits IdeMessageConsumer
  Implements IWin32Window

#Region "Member Variable Declarations"

#End Region

  ''' <summary>
  ''' Returns the folder that holds the sketch file found by GetSketchFullName, or an empty string
  ''' when there is no project or no matching sketch. For example, a sketch at Blink\Blink.ino gives
  ''' the full path of the Blink folder.
  ''' </summary>
  Public Function GetSketchPath(ByVal oProject As EnvDTE.Project) As String

    If oProject Is Nothing Then
      MsgBox("The sketch compiler requires a project")
      Return ""
    End If
    Dim sSketchName As String = GetSketchFullName(oProject)
    If sSketchName = "" Then Return ""
    Dim fInfo As New System.IO.FileInfo(sSketchName)
    Return fInfo.Directory.FullName
  End Function

  ''' <summary>
  ''' ProjectItems.Item throws when the name is absent, so each lookup turns the exception into
  ''' Nothing. For a project named Blink it tries Blink.pde first and then Blink.ino, so a .pde file
  ''' wins when both exist.
  ''' </summary>
  Public Function GetSketchFullName(ByVal oProject As EnvDTE.Project) As String

    If oProject Is Nothing Then
      MsgBox("The sketch compiler requires a project")
      Return ""
    End If

    Dim prjitm As ProjectItem
    Dim name As String = oProject.Name
    Try
      prjitm = oProject.ProjectItems.Item(name & ".pde")
    Catch ex As Exception
      prjitm = Nothing
    End Try
    If prjitm Is Nothing Then
      Try
        prjitm = oProject.ProjectItems.Item(name & ".ino")
      Catch ex As Exception
        prjitm = Nothing
      End Try
    End If
    If prjitm Is Nothing Then
      ' A missing sketch only updates the status bar, not a message box, and callers receive an
      ' empty string that they must check.
      App.StatusBar.Text = "This project does not contain a sketch with the same name (" & name & ".pde or " & name & ".ino)"
      Return ""
    End If
    ' VSArrayIndexStart supplies the index base of the FileNames collection, so the first file
    ' path of the item is returned.
    Return prjitm.FileNames(VSArrayIndexStart)
  End Function

#Region "Add Library"

  ''' <summary>
  ''' Exec command add custom library. Shared command call back entry point.
  ''' </summary>
  ''' <param name="commandName">Name of the command.</param>
  ''' <param name="addIncludeToSource">If set to addIncludeToSource add additional #include directives to sketch source</param>
  Public Sub ExecCmdAddCustomLib(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
    'usage pRjLibCmT NAME
    Dim cc As CommandBarControl
    ' The library folder item is looked up only when the project shows all files. Otherwise it
    ' stays Nothing, and addlibToSolution then creates no project folders for the library.
    Dim piLibFolder As ProjectItem = Nothing
    If IsShowingAllFiles(ActiveProject, "") Then
      piLibFolder = GetLibSolutionProjectItem(ActiveProject)
    End If
    ' The three menu handlers differ only in which menu bar they search for the control carrying
    ' this command's tag.
    cc = AddInShared.FindMenuControlByTag(GetMenuBarProjectAddLibCore, commandName)
    _AddCustomLib(cc, piLibFolder, commandName, addIncludeToSource)
  End Sub

  ''' <summary>
  ''' Exec command add custom library. Shared command call back entry point.
  ''' </summary>
  ''' <param name="commandName">Name of the command.</param>
  ''' <param name="addIncludeToSource">If set to addIncludeToSource add additional #include directives to sketch source</param>
  Public Sub ExecCmdAddCustomLibUser(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
    'usage pRjLibCmT NAME
    Dim piLibFolder As ProjectItem = Nothing
    If IsShowingAllFiles(ActiveProject, "") Then
      piLibFolder = GetLibSolutionProjectItem(ActiveProject)
    End If
    Dim cc As CommandBarControl = AddInShared.FindMenuControlByTag(GetMenuBarProjectAddLibUser, commandName)
    _AddCustomLib(cc, piLibFolder, commandName, addIncludeToSource)
  End Sub

  ''' <summary>
  ''' Exec command add custom library. Shared command call back entry point.
  ''' </summary>
  ''' <param name="commandName">Name of the command.</param>
  ''' <param name="addIncludeToSource">If set to addIncludeToSource add additional #include directives to sketch source</param>
  Public Sub ExecCmdAddCustomLibParent(ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
    'usage pRjLibCmT NAME
    Dim piLibFolder As ProjectItem = Nothing
    If IsShowingAllFiles(ActiveProject, "") Then
      piLibFolder = GetLibSolutionProjectItem(ActiveProject)
    End If
    Dim cc As CommandBarControl = AddInShared.FindMenuControlByTag(GetMenuBarProjectAddLibParent, commandName)
    _AddCustomLib(cc, piLibFolder, commandName, addIncludeToSource)
  End Sub

  ''' <summary>
  ''' The control's tooltip text is used as the library path. When the control was not found or its
  ''' tooltip is empty, the command name itself is used instead.
  ''' </summary>
  Private Sub _AddCustomLib(ByVal c As CommandBarControl, ByVal piLibFolder As ProjectItem, ByVal commandName As String, Optional ByVal addIncludeToSource As Boolean = True)
    Dim sNameRoot As String = ""
    If Not c Is Nothing Then
      With c
        sNameRoot = .TooltipText
      End With
    End If
    If String.IsNullOrEmpty(sNameRoot) Then sNameRoot = commandName
    _AddLibraryToActiveSketchByName(piLibFolder, sNameRoot, addIncludeToSource)
  End Sub
#End Region

#Region "Add Library Activate Sketch"
  ''' <summary>
  ''' Unlike the menu handlers, this entry point uses ActiveOrStartUpProject. It quietly does
  ''' nothing for a missing or non-sketch project and reports any failure in a message box.
  ''' </summary>
  Public Sub UIAddLibraryToActiveSketchByName(ByVal sName As String, Optional ByVal addIncludeToSource As Boolean = True)
    Try

      Dim _ActiveProject As Project
      Dim piLibFolder As ProjectItem = Nothing
      _ActiveProject = ActiveOrStartUpProject
      If _ActiveProject Is Nothing Then Exit Sub


      If Not IsSketchProject(_ActiveProject) Then Exit Sub
      If IsShowingAllFiles(_ActiveProject, "") Then
        piLibFolder = GetLibSolutionProjectItem(_ActiveProject)
      End If
      _AddLibraryToActiveSketchByName(piLibFolder, sName, addIncludeToSource)
    Catch ex As Exception
      MsgBox("Error attempting to #include library in the active sketch project " & vbCrLf & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Link mode is chosen when the active project shows linked files. rootName is set to
  ''' "sketch-api" only in the non-link case.
  ''' </summary>
  Private Sub _AddLibraryToActiveSketchByName(ByVal piLibFolder As ProjectItem, ByVal sName As String, Optional ByVal addIncludeToSource As Boolean = True)
    Dim bLink As Boolean = IsShowingLinkedFiles(ActiveProject)
    Dim rootName As String = Nothing
    If bLink = False Then rootName = "sketch-api"
    addlibToSolution(piLibFolder, sName, addIncludeToSource, bLink, rootName)
    ' Flags the project so that its IntelliSense data is refreshed after the library has been
    ' added.
    Me.ProjectIntelliRefreshRequired = True
  End Sub

#End Region

#Region "Toggle ShowAll/ImportAll"

  Public Sub ExecCmdShowAllToggle()
    ShowAllFilesToggle()
  End Sub

  Public Sub ExecCmdImportAllToggle()
    ImportAllFilesToggle()
  End Sub

  ''' <summary>
  ''' Errors while collapsing are swallowed so that a cosmetic failure cannot abort the library add
  ''' that called this.
  ''' </summary>
  Private Sub CollapseProjectItemNode(ByVal pi As ProjectItem)
    Try
      SolutionCollapse(pi)
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' The Solution Explorer window's Object is cast to UIHierarchy, which exposes its tree of nodes.
  ''' </summary>
  Private Function SolutionHierarchy() As UIHierarchy
    Dim h As UIHierarchy
    h = CType(App.Windows.Item(Constants.vsWindowKindSolutionExplorer).Object, UIHierarchy)
    Return h
  End Function

  ''' <summary>
  ''' With no item, collapses every expanded top-level branch under the solution root. With an item,
  ''' it searches up to six levels by Name alone, so the first node with that name is collapsed even
  ''' if another item shares it.
  ''' </summary>
  Private Sub SolutionCollapse(Optional ByVal pi As ProjectItem = Nothing)

    Dim UIHSolution As UIHierarchy = Me.SolutionHierarchy()
    ' UIHierarchyItems is 1-based, so Item(1) is the solution root node.
    Dim UIHSolutionRootNode As UIHierarchyItem = UIHSolution.UIHierarchyItems.Item(1)
    ' UI suppression is switched off again in the Finally block, which also runs on each early
    ' Exit Sub below.
    SolutionSupressRedraw(UIHSolutionRootNode, True)
    Try
    For Each UIHSolutionItem0 As UIHierarchyItem In UIHSolutionRootNode.UIHierarchyItems
      If pi Is Nothing Then
        If UIHSolutionItem0.UIHierarchyItems.Expanded Then
          SolutionCollapseBranch(UIHSolutionItem0)
        End If
      Else
        ' Each level returns after its first match, except the deepest level, which keeps
        ' collapsing every match among its siblings.
        If UIHSolutionItem0.Name = pi.Name Then
          SolutionCollapseBranch(UIHSolutionItem0)
          Exit Sub
        End If
        For Each UIHSolutionItem1 As UIHierarchyItem In UIHSolutionItem0.UIHierarchyItems
          If UIHSolutionItem1.Name = pi.Name Then
            SolutionCollapseBranch(UIHSolutionItem1)
            Exit Sub
          End If
          For Each UIHSolutionItem2 As UIHierarchyItem In UIHSolutionItem1.UIHierarchyItems
            If UIHSolutionItem2.Name = pi.Name Then
              SolutionCollapseBranch(UIHSolutionItem2)
              Exit Sub
            End If
            For Each UIHSolutionItem3 As UIHierarchyItem In UIHSolutionItem2.UIHierarchyItems
              If UIHSolutionItem3.Name = pi.Name Then
                SolutionCollapseBranch(UIHSolutionItem3)
                Exit Sub
              End If
              For Each UIHSolutionItem4 As UIHierarchyItem In UIHSolutionItem3.UIHierarchyItems
                If UIHSolutionItem4.Name = pi.Name Then
                  SolutionCollapseBranch(UIHSolutionItem4)
                  Exit Sub
                End If
                For Each UIHSolutionItem5 As UIHierarchyItem In UIHSolutionItem4.UIHierarchyItems
                  If UIHSolutionItem5.Name = pi.Name Then
                    SolutionCollapseBranch(UIHSolutionItem5)
                  End If
                Next
              Next
            Next
          Next
        Next
      End If
    Next
    ' Selecting the root is reached only when no match caused an early exit, or when no item was
    ' given.
    UIHSolutionRootNode.Select(vsUISelectionType.vsUISelectionTypeSelect)
    Finally
      SolutionSupressRedraw(UIHSolutionRootNode, False)
    End Try
  End Sub

  ''' <summary>
  ''' Sets SuppressUI on the DTE that owns the node, so it affects the whole IDE and not just this
  ''' tree.
  ''' </summary>
  Private Sub SolutionSupressRedraw(ByVal UIHSolutionRootNode As UIHierarchyItem, ByVal offon As Boolean)
    UIHSolutionRootNode.DTE.SuppressUI = offon
  End Sub

  ''' <summary>
  ''' Collapses depth-first, so children close before their parent. Children that are already
  ''' collapsed or empty are not visited.
  ''' </summary>
  Private Sub SolutionCollapseBranch(ByVal item As UIHierarchyItem)

    ' Recursively collapse each item
    For Each i As UIHierarchyItem In item.UIHierarchyItems
      ' Checking Expanded first avoids walking branches that are already closed.
      If i.UIHierarchyItems.Expanded AndAlso i.UIHierarchyItems.Count > 0 Then
        SolutionCollapseBranch(i)
      End If
    Next

    ' Finally, collapse the current item
    item.UIHierarchyItems.Expanded = False
  End Sub

#End Region

#Region "Copy LibSrc To Active Solution"
  ''' <summary>
  ''' Adds each immediate subdirectory of dinfo as a physical folder under lItem, along with its
  ''' files whose extensions are listed and whose names do not start with a dot. Deeper
  ''' subdirectories are not visited.
  ''' </summary>
  Private Sub addLibRecurringFolderToSolution(ByVal lItem As ProjectItem, ByVal dinfo As DirectoryInfo, ByVal link As Boolean)
    For Each di As DirectoryInfo In dinfo.GetDirectories()
      Try
        ' Failures on one folder or file are swallowed so that the remaining folders and files are
        ' still added.
        Dim pi As ProjectItem = lItem.ProjectItems.AddFolder(di.Name, Constants.vsProjectItemKindPhysicalFolder)
        For Each pFile As FileInfo In di.GetFiles
          Try
            If (Not pFile.Name.StartsWith(".") And (pFile.Extension.ToLower = ".hh" Or pFile.Extension.ToLower = ".c" Or pFile.Extension.ToLower = ".cpp" Or pFile.Extension.ToLower = ".h" Or pFile.Extension.ToLower = ".s" Or pFile.Extension.ToLower = ".htm" Or pFile.Extension.ToLower = ".html" Or pFile.Extension.ToLower = ".txt" Or pFile.Extension.ToLower = ".xml")) Then
              ' The file is added to the project through IProjectHandle. The target is the new
              ' folder's path and the link flag is passed through, so it decides whether the file
              ' is linked in place or imported.
              CType(pi.ContainingProject.Object, IProjectHandle).AddFile(pFile.FullName, pi.FileNames(0), link)
            End If
          Catch ex As Exception
          End Try
        Next

      Catch ex As Exception
      End Try
    Next
  End Sub

  ''' <summary>
  ''' sName is the library's directory path, and its last segment names the library. For example, a
  ''' path ending in libraries\Servo gives sdirName "Servo", which is then looked up with
  ''' getByName("Servo").
  ''' </summary>
  Private Sub addlibToSolution(ByVal piLibFolder As ProjectItem, ByVal sName As String, ByVal addIncludeToSource As Boolean, Optional ByVal link As Boolean = True, Optional ByVal rootName As String = Nothing, Optional ByVal skl As SketchLibrary = Nothing)
    Try
      Dim bIgnoreFilesFromCopy As Boolean = False

      Dim srcFolders As List(Of DirectoryInfo)

      Dim sdir As New DirectoryInfo(sName)
      Dim sdirName As String = sdir.Name
      Dim b As Board = Me.SketchEditor.SelectedBoard

      ' Without a selected board there is no target platform to resolve the library against, so
      ' only a trace message is written.
      If b Is Nothing Then
        'presently only occurs for 'unknown' sketch extn type. And this action is used for import library as a solution menu item.
        'there are no copylibsrc switches in this mode for now and I do not want to assume one for lib files.
        TraceWrite("error", "A valid hardware board selection is required. Please ensure a board is selected for this project", False)
        Exit Sub
      End If

      'at the time of writing I am trying to 'link' or add files using their local paths. do not copy to the project folder or create folders for doing so.
      Dim tp As MCUTargetPlatform = Nothing
      ' A caller-supplied SketchLibrary skips the lookup. A missing platform or unknown library
      ' name ends the add without any message.
      If skl Is Nothing Then
        Try
          tp = b.TargetPlatform
          If tp Is Nothing Then Exit Sub
          skl = tp.SketchLibraries.getByName(sdirName)
          If skl Is Nothing Then Exit Sub
        Catch ex As Exception
        End Try
      End If
      Dim piLib As ProjectItem = Nothing
      ' An existing library folder is removed and recreated so that its contents are rebuilt. If
      ' an item with that name is not of the folder kind string tested here, the add stops rather
      ' than removing it.
      If Not piLibFolder Is Nothing Then
        Try
          piLib = piLibFolder.ProjectItems.Item(skl.getName)
        Catch ex As Exception
        End Try
        Dim bLibFolderDidExist As Boolean = False
        If Not piLib Is Nothing Then
          If Not piLib.Kind = "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}" Then Exit Sub
          piLib.Remove()
          bLibFolderDidExist = True
        End If
        piLib = piLibFolder.ProjectItems.AddFolder(skl.getName, Constants.vsProjectItemKindPhysicalFolder)
      End If
      ' Files are added only when the project shows linked files in link mode, or imported files
      ' in import mode. Otherwise only #include lines are produced, because bIgnoreFilesFromCopy
      ' stays False.
      If (Not piLib Is Nothing) Then
        If link Then
          bIgnoreFilesFromCopy = IsShowingLinkedFiles(piLib.ContainingProject)
        Else
          bIgnoreFilesFromCopy = IsShowingImportedFiles(piLib.ContainingProject)
        End If
      End If

      Dim bAddedIncludeToSource As Boolean = False
      Dim libfolder As ProjectItem

      ' Libraries that are not pre-1.5 supply their source folders for the board's platform name.
      ' The older layout keeps files in the library root, with an optional utility folder.
      If Not skl.isPre15Lib Then
        srcFolders = skl.getSrcFolders(b.TargetPlatform.getName)
        Try
          ' If the folder already exists, the exception is swallowed and piLib keeps the folder
          ' created above.
          piLib = piLibFolder.ProjectItems.AddFolder(skl.getName, Constants.vsProjectItemKindPhysicalFolder)
        Catch ex As Exception
        End Try
        libfolder = piLib
        ' Each source folder gets its own project subfolder. Its top-level files are added here,
        ' and then one further level of subfolders is added through
        ' addLibRecurringFolderToSolution.
        For Each srcFolder As DirectoryInfo In srcFolders
          Try
            piLib = libfolder.ProjectItems.AddFolder(srcFolder.Name, Constants.vsProjectItemKindPhysicalFolder)
          Catch ex As Exception
          End Try
          For Each pFile As FileInfo In srcFolder.GetFiles("*.*")
            ' IndexOf(".") <> 0 skips names that begin with a dot, such as hidden files.
            If pFile.Name.IndexOf(".") <> 0 Then
              If bIgnoreFilesFromCopy And (pFile.Extension.ToLower = ".hh" Or pFile.Extension.ToLower = ".c" Or pFile.Extension.ToLower = ".cpp" Or pFile.Extension.ToLower = ".h" Or pFile.Extension.ToLower = ".s") Then
                Try
                  CType(piLib.ContainingProject.Object, IProjectHandle).AddFile(pFile.FullName, piLib.FileNames(0), link)
                Catch ex As Exception
                End Try
              End If
              ' Every header gets an include even when files are not added to the project. For
              ' example, Servo.h produces "#include <Servo.h>".
              If pFile.Extension.ToLower = ".h" Or pFile.Extension.ToLower = ".hh" Then
                If addIncludeToSource = True Then
                  addArduinoLibCodeInclude(pFile.Name)
                  bAddedIncludeToSource = True
                End If
              End If
            End If
          Next
          addLibRecurringFolderToSolution(piLib, srcFolder, link)
        Next
      Else
        '  lib src is currently flattened with possible source in /utility. 
        ' THis is here just to maintain utility reference copy to project? 
        ' as of yet I am planning  to do preliminary lib testing where all
        ' files will simply be linked from the lib root (no lib/src scanning occurs yet)
        libfolder = piLib
        ' In the older layout, files are taken from the library root. hasUtility records whether a
        ' utility subfolder exists beside them.
        Dim dLibFrom As New DirectoryInfo(sName)
        Dim hasUtility As Boolean = False
        'utility folder will be deprecated from usage too..
        Dim utgFrom As String = Path.Combine(dLibFrom.FullName, "utility")
        If Directory.Exists(utgFrom) Then hasUtility = True

        For Each pFile As FileInfo In dLibFrom.GetFiles("*.*")
          If pFile.Name.IndexOf(".") <> 0 Then
            If bIgnoreFilesFromCopy And (pFile.Extension.ToLower = ".hh" Or pFile.Extension.ToLower = ".c" Or pFile.Extension.ToLower = ".cpp" Or pFile.Extension.ToLower = ".h" Or pFile.Extension.ToLower = ".s") Then
              Try
                CType(piLib.ContainingProject.Object, IProjectHandle).AddFile(pFile.FullName, piLib.FileNames(0), link)
                'copy file to my shadow library project space. so that utility paths work
                If System.IO.File.Exists(piLib.FileNames(0) & "\" & pFile.Name) And link = False Then
                  If piLib.ProjectItems.Item(pFile.Name) Is Nothing Then
                    CType(piLib.ContainingProject.Object, IProjectHandle).AddFile(piLib.FileNames(0) & pFile.Name, piLib.FileNames(0), link, Nothing, Nothing, False)
                  End If
                End If
                If hasUtility = True Then
                  Try
                    Dim lm As ProjectItem = piLib.ProjectItems.Item(pFile.Name)
                    With lm.Properties.Item("CustomCompilationSetting")
                      .Value += " -I""" & utgFrom & """"
                    End With
                  Catch ex As Exception
                  End Try
                End If

              Catch ex As Exception
              End Try
            End If
            If pFile.Extension.ToLower = ".h" Or pFile.Extension.ToLower = ".hh" Then
              If addIncludeToSource = True Then
                addArduinoLibCodeInclude(pFile.Name)
                bAddedIncludeToSource = True
              End If
            End If
          End If
        Next

        Try
          If bIgnoreFilesFromCopy Then
            If hasUtility Then
              ' The utility folder is mirrored only when files are shown. It uses the wider
              ' extension list, which also admits .htm, .html, .txt and .xml.
              piLib = piLib.ProjectItems.AddFolder("utility", Constants.vsProjectItemKindPhysicalFolder)
              For Each pFile As FileInfo In (New DirectoryInfo(utgFrom)).GetFiles()
                If (Not pFile.Name.StartsWith(".") And (pFile.Extension.ToLower = ".hh" Or pFile.Extension.ToLower = ".c" Or pFile.Extension.ToLower = ".cpp" Or pFile.Extension.ToLower = ".h" Or pFile.Extension.ToLower = ".s" Or pFile.Extension.ToLower = ".htm" Or pFile.Extension.ToLower = ".html" Or pFile.Extension.ToLower = ".txt" Or pFile.Extension.ToLower = ".xml")) Then
                  'copy file to my shadow library project space. so that utility paths work
                  CType(piLib.ContainingProject.Object, IProjectHandle).AddFile(pFile.FullName, piLib.FileNames(0), link)
                End If
              Next
            End If
          End If
        Catch ex As Exception
        End Try

      End If

Finished:
      Try
        ' Collapses the library node afterwards so that the newly added tree does not stay
        ' expanded in Solution Explorer.
        If bIgnoreFilesFromCopy Then
          CollapseProjectItemNode(libfolder)
        End If
      Catch ex As Exception
      End Try
      ' Saves the main sketch only when includes were added and it is open, so that the inserted
      ' lines are written to disk.
      If bAddedIncludeToSource Then
        Dim mainsketchPI As ProjectItem = Me.getMainSketchProjectItem()
        If Not mainsketchPI Is Nothing AndAlso mainsketchPI.IsOpen(Constants.vsViewKindAny) Then mainsketchPI.Document.Save()
      End If
    Catch ex As Exception
      ' Any unexpected failure is reported with the library path, and the rest of the add is
      ' skipped.
      MsgBox("Error attempting to add library " & sName & vbCrLf & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the sketch path by replacing the ProjectFileExt extension in the project's full path,
  ''' trying .pde first and then .ino. For example, a project file Blink plus that extension maps to
  ''' Blink.pde. Returns Nothing when neither is found.
  ''' </summary>
  Private Function getMainSketchProjectItem() As ProjectItem
    Dim pi As ProjectItem = Nothing
    Try

      pi = FindProjectItem(ActiveProject, Me.ActiveProject.FullName.Replace(ProjectFileExt, ".pde"))
    Catch ex As Exception
    End Try
    If pi Is Nothing Then
      Try
        pi = FindProjectItem(ActiveProject, Me.ActiveProject.FullName.Replace(ProjectFileExt, ".ino"))
      Catch ex As Exception
      End Try
    End If
    If pi Is Nothing Then
      If (Not IsShowingLinkedFiles(Me.ActiveOrStartUpProject) And Not IsShowingImportedFiles(ActiveProject)) Then
      End If
      Return Nothing
    End If

    Return pi
  End Function

  ''' <summary>
  ''' Opens or activates the main sketch window and reads its full text. If no matching include is
  ''' present, it inserts one at the top of the file.
  ''' </summary>
  Private Sub addArduinoLibCodeInclude(ByVal fName As String)
    'find first one in the project Returns Nothing if none found
    Dim pi As ProjectItem = Me.getMainSketchProjectItem()
    If pi Is Nothing Then Exit Sub
    Dim w As Window = Nothing
    Try
      ' A closed sketch is opened in its primary view. An open one is found by its window caption,
      ' which must equal the item name.
      If pi.IsOpen(Constants.vsViewKindAny) = False Then
        w = pi.Open(Constants.vsViewKindPrimary)
      Else
        Try
          w = AppObject.Windows.Item(pi.Name)
        Catch ex As Exception
          MsgBox("Unable to open window for " & pi.Name)
        End Try
      End If
      If Not w Is Nothing Then
        w.Activate()
      End If
    Catch ex As Exception
    End Try
    If w Is Nothing Then Exit Sub
    If Not pi Is Nothing Then
      Try
        Dim x As String = "<" & fName & ">"

        Dim TextSelection As TextDocument
        TextSelection = CType(w.Document.Object("TextDocument"), TextDocument)

        Dim oep As Object
        oep = TextSelection.StartPoint.CreateEditPoint
        Dim sText As String

        ' Reads the whole document, from its start point to its end point.
        sText = oep.GetText(TextSelection.EndPoint)
        ' Spaces are stripped before the search, so "#include  <Foo.h>" and "#include <Foo.h>"
        ' both match "#include<Foo.h>". A line break or the start of the text must come before
        ' it. The search is case-sensitive.
        If sText.Replace(" ", "").IndexOf(vbCrLf & "#include" & x) > -1 Then
          'exists
        ElseIf sText.Replace(" ", "").IndexOf(vbCr & "#include" & x) > -1 Then
          'exists
        ElseIf (vbLf & sText.Replace(" ", "")).IndexOf(vbLf & "#include" & x) > -1 Then
          'exists
        Else
          ' When a code model exists, the insert is skipped if it already holds an element named
          ' after the header. Otherwise the line goes just before the first code element.
          Dim fcm As FileCodeModel2 = pi.FileCodeModel
          If Not fcm Is Nothing Then
            Try
              Dim CodeElement3 As CodeElement2 = fcm.CodeElements.Item(fName)
              If Not CodeElement3 Is Nothing Then
                Exit Sub
              End If
            Catch ex As Exception
            End Try
            Dim CodeElement As CodeElement = fcm.CodeElements.Item(1)
            Dim TextPoint As TextPoint = CodeElement.StartPointOf(vsCMPart.vsCMPartWhole, 0)
            TextPoint.CreateEditPoint.Insert("#include " & x & vbCrLf)
          Else
            ' Without a code model, the insert goes at the very start of the document. The undo
            ' context groups the text and newline so that one undo removes both.
            AppObject.UndoContext.Open("Arduino Library Include")
            Dim fTextSelection As EnvDTE.TextSelection = CType(w.Document.Selection, EnvDTE.TextSelection)
            fTextSelection.StartOfDocument()
            fTextSelection.Text = "#include " & x
            fTextSelection.NewLine()
            AppObject.UndoContext.Close()
          End If
        End If
      Catch ex As Exception
        ' The undo context is closed on failure so that it is not left open for later edits, and
        ' the error shows only in the status bar.
        If AppObject.UndoContext.IsOpen Then AppObject.UndoContext.Close()
        AppObject.StatusBar.Text = ex.Message
      End Try
    End If
  End Sub
#End Region

#Region "Project Add Library Parent Menu"

  ''' <summary>
  ''' Returns the project's "_core" folder, creating it when it is missing. Item throws for an
  ''' absent name, which is why the lookup sits in a Try. A Nothing project falls back to
  ''' ActiveProject.
  ''' </summary>
  Private Function GetCoreSolutionProjectItem(ByVal oProject As EnvDTE.Project) As ProjectItem
    If oProject Is Nothing Then oProject = Me.ActiveProject
    If oProject Is Nothing Then Return Nothing

    Dim _coreFolder As ProjectItem = Nothing
    Try
      _coreFolder = oProject.ProjectItems.Item("_core")
    Catch ex As Exception
    End Try

    If _coreFolder Is Nothing Then
      _coreFolder = oProject.ProjectItems.AddFolder("_core", "{6BB5F8F0-4483-11D3-8BCF-00C04F8EC28C}")
    End If
    Return _coreFolder
  End Function

#End Region

End Class
