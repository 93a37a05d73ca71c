' Builds a tabbed explorer panel inside a host control for one MCU application: a read-only tree
' of the installed configuration, an HTML reference tree, an examples tree, optional boards and
' library managers, and two web pages. The constructor creates every tab empty, and each tab's
' content is built the first time it is selected. Selection goes through doTabSelected, which
' picks a build method by comparing the page's Tag with the control stored on that page. Each
' build method is guarded by its own built flag, and RefreshAll clears some of those flags. Clicks
' on tree nodes then open reference pages, open or copy example sketches, add a library to the
' active sketch, or select a board.
Imports EnvDTE
Imports Microsoft.VisualStudio.CommandBars
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Diagnostics
Imports System.Linq
Imports System.ComponentModel
Imports System.Collections.Generic

Imports processing.app
Imports processing.app.debug
Imports processing.app.forms

Imports cc.arduino.contributions
Imports cc.arduino.contributions.packages
Imports cc.arduino.contributions.packages.ui
Imports cc.arduino.contributions.libraries
Imports cc.arduino.contributions.libraries.ui

''' <summary>
''' Each instance is bound to one host container and one MCU application at construction; every
''' build method reads its folders and settings from that application.
''' </summary>
Public Class MicroPlatformExplorerPlatform
    Private Enum PlatformTabTypeNames
        TAB_PLATFORM_PACKAGES = 0
        TAB_PLATFORM_HELP = 1
        TAB_PLATFORM_EXAMPLES = 2
        TAB_PLATFORM_WEB_SEARCH = 3
        TAB_VM_WHATS_NEW = 4
    End Enum
    ''' <summary>
    ''' Kept in lower case because every lookup lower-cases the file extension first, so
    ''' "Sketch.INO" still matches ".ino"; only files with these extensions appear as sources or are
    ''' copied with an example.
    ''' </summary>
    Private codeFileExtensions() As String = {".ino", ".pde", ".cpp", ".c", ".h", ".hh", ".s"}
    Const CoreCaption As String = "Core"
    ''' <summary>
    ''' The boards and library manager fields stay Nothing when the application does not allow them;
    ''' doTabSelected compares against them safely because no tab carries a Nothing tag.
    ''' </summary>
    Private WithEvents ListBoxBoardsManager As cc.arduino.contributions.packages.ui.ContributionManagerUI
    Private WithEvents ListBoxLibsManager As cc.arduino.contributions.libraries.ui.LibraryManagerUI
    ''' <summary>
    ''' listBoxPlatform below is the tree inside this control, not a separate control, and it is
    ''' what the Installed tab's Tag refers to.
    ''' </summary>
    Private WithEvents listBoxPlatformUI As Global.Visual.Micro.MicroManager.IdeInstalledSystemManagerUI
    Private WithEvents listBoxPlatform As System.Windows.Forms.TreeView
    Private WithEvents listBoxHelp As System.Windows.Forms.TreeView
    Private WithEvents listBoxExamples As System.Windows.Forms.TreeView

    Private WithEvents tabC As System.Windows.Forms.TabControl
    Private WithEvents listBoxWebSearch As System.Windows.Forms.WebBrowser
    Private WithEvents listBoxWhatsNew As System.Windows.Forms.WebBrowser

    Private UI As Control
    Private appObject As AddInApp
    Friend PlatformName As String
    Private parentExplorer As MicroPlatformExplorer
    ''' <summary>
    ''' Set to True only while doTabSelected runs and reset in its Finally block.
    ''' </summary>
    Private StopNodeSelectAction As Boolean = False
    Private mcuApplication As processing.app.MCUApplication
    ''' <summary>
    ''' True once any tab has been handled or the restored tab is not the first one; Show uses it to
    ''' decide whether to build the first tab itself.
    ''' </summary>
    Private HasDrawn As Boolean
    Private platformAdvanced As Boolean = False

    ''' <summary>
    ''' Each flag is set before its build work starts, so a build that throws part way is not
    ''' retried on later selections until the flag is cleared.
    ''' </summary>
    Private platformBuilt As Boolean
    Private helpBuilt As Boolean
    Private boardsManagerBuilt As Boolean
    Private libManagerBuilt As Boolean
    Private examplesBuilt As Boolean

    ''' <summary>
    ''' Exposes the tab control so the owner can inspect or drive the pages directly.
    ''' </summary>
    Public ReadOnly Property PExplorerTabPages() As TabControl
        Get
            Return tabC
        End Get
    End Property
    ''' <summary>
    ''' The parent explorer supplies the tab index last chosen, so every new instance opens on the
    ''' same tab as the previous one.
    ''' </summary>
    Public Sub New(ByVal sender As MicroPlatformExplorer, _AppObject As AddInApp, ByVal oContainer As Control, ByVal _platformName As String, ByVal lmcuApplication As processing.app.MCUApplication)
        parentExplorer = sender
        appObject = _AppObject
        UI = oContainer
        PlatformName = _platformName
        mcuApplication = lmcuApplication
        ' InitUI must run first because it creates tabC, which Hide and the index assignment below
        ' use.
        InitUI()
        Hide()
        ' Assigning the index can raise the Selected event, which builds that tab through
        ' doTabSelected.
        tabC.SelectedIndex = parentExplorer.SelectedTabIndex
        ' Index 0 is the control's starting value, so Show builds the first tab itself; any other
        ' index marks the panel as drawn so Show does not build anything.
        If tabC.SelectedIndex <> 0 Then
            HasDrawn = True
        End If
    End Sub
    ''' <summary>
    ''' Only the first tab is built here, and only before anything has been drawn; other tabs are
    ''' built when they are selected.
    ''' </summary>
    Public Sub Show()
        If Not HasDrawn Then
            If tabC.SelectedIndex = 0 Then
                doTabSelected(tabC.SelectedIndex)
            End If
        End If
        If Not tabC Is Nothing Then
            tabC.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' The tab control stays in the container while hidden, so built trees and loaded web pages
    ''' survive a Hide and Show cycle.
    ''' </summary>
    Public Sub Hide()
        If Not tabC Is Nothing Then
            tabC.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Page indexes depend on which managers are allowed. With both allowed the order is Installed
    ''' 0, Reference 1, Examples 2, Manage Boards 3, Manage Libraries 4, Search www 5, News 6; with
    ''' neither, Search www is 3 and News is 4. Each page's Tag holds its own control, and
    ''' doTabSelected relies on that instead of on fixed indexes.
    ''' </summary>
    Private Sub InitUI()
        tabC = New System.Windows.Forms.TabControl
        tabC.ShowToolTips = True
        UI.Controls.Add(tabC)
        tabC.Dock = DockStyle.Fill
        ' index always equals the position of the page just added, so TabPages(index) refers to
        ' that page.
        Dim index As Integer = 0

        Dim caption As StringWriter
        tabC.TabPages.Add("Installed")
        listBoxPlatformUI = New Global.Visual.Micro.MicroManager.IdeInstalledSystemManagerUI
        listBoxPlatform = listBoxPlatformUI.listUI
        listBoxPlatformUI.Dock = DockStyle.Fill

        ' The tooltip lists the application caption, IDE path and sketchbook folder, one per line.
        caption = New StringWriter
        caption.WriteLine("Explore " & mcuApplication.getCaption() & " Configuration (read-only)")
        caption.WriteLine()
        caption.WriteLine("Ide: " & mcuApplication.IdePath)
        caption.WriteLine("Sketchbook: " & mcuApplication.getSketchbookFolder().FullName)

        tabC.TabPages(index).ToolTipText = caption.ToString

        tabC.TabPages(index).Controls.Add(listBoxPlatformUI)
        tabC.TabPages(index).Tag = Me.listBoxPlatform
        index += 1
        tabC.TabPages.Add("Reference")
        listBoxHelp = New System.Windows.Forms.TreeView
        listBoxHelp.Dock = DockStyle.Fill
        tabC.TabPages(index).Controls.Add(listBoxHelp)
        tabC.TabPages(index).Tag = Me.listBoxHelp
        index += 1

        tabC.TabPages.Add("Examples")
        listBoxExamples = New TreeView
        listBoxExamples.Dock = DockStyle.Fill
        tabC.TabPages(index).Controls.Add(listBoxExamples)
        tabC.TabPages(index).Tag = Me.listBoxExamples

        ' The boards manager tab exists only when the application allows it; otherwise the later
        ' tabs shift down by one.
        If mcuApplication.allowBoardsManager Then
            index += 1
            tabC.TabPages.Add("Manage Boards")
            ListBoxBoardsManager = New ContributionManagerUI
            ListBoxBoardsManager.Dock = System.Windows.Forms.DockStyle.Fill
            tabC.TabPages(index).Controls.Add(ListBoxBoardsManager)
            tabC.TabPages(index).Tag = Me.ListBoxBoardsManager
        End If

        ' This page is built as a TabPage object and needs no lookup, but index is still advanced
        ' so the pages added after it are addressed correctly.
        If mcuApplication.allowLibraryManager Then
            index += 1
            Dim tabx As New TabPage
            tabx.Text = "Manage Libraries"
            tabC.TabPages.Add(tabx)
            ListBoxLibsManager = New LibraryManagerUI
            ListBoxLibsManager.Dock = System.Windows.Forms.DockStyle.Fill
            tabx.Controls.Add(ListBoxLibsManager)
            tabx.Tag = Me.ListBoxLibsManager
            ' The library manager is enabled only if the add-in's DebugToolEnabled flag is True
            ' when the panel is constructed.
            ListBoxLibsManager.Enabled = appObject.DebugToolEnabled
        End If

        index += 1
        tabC.TabPages.Add("Search www")
        tabC.TabPages(index).ToolTipText = "Custom search arduino.cc and vendor.example"
        listBoxWebSearch = New WebBrowser
        ' Both browser tabs suppress script error dialogs and the browser's own context menu.
        listBoxWebSearch.ScriptErrorsSuppressed = True
        listBoxWebSearch.IsWebBrowserContextMenuEnabled = False
        listBoxWebSearch.Dock = DockStyle.Fill
        tabC.TabPages(index).Controls.Add(listBoxWebSearch)
        tabC.TabPages(index).Tag = Me.listBoxWebSearch

        index += 1
        tabC.TabPages.Add("News")
        tabC.TabPages(index).ToolTipText = "Read the manual and how to guide. Wiki and more at www.vendor.example"
        listBoxWhatsNew = New WebBrowser
        listBoxWhatsNew.ScriptErrorsSuppressed = True
        listBoxWhatsNew.IsWebBrowserContextMenuEnabled = False
        listBoxWhatsNew.Dock = DockStyle.Fill
        tabC.TabPages(index).Controls.Add(listBoxWhatsNew)
        tabC.TabPages(index).Tag = Me.listBoxWhatsNew

    End Sub
    ''' <summary>
    ''' Clears the examples, help and platform flags and rebuilds the current tab; the boards and
    ''' library manager flags are not cleared, so those two stay as first built.
    ''' </summary>
    Friend Sub RefreshAll()
        examplesBuilt = False
        helpBuilt = False
        platformBuilt = False
        platformAdvanced = False
        doTabSelected(tabC.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Fills the examples tree from the IDE examples folder and from the core and sketchbook
    ''' libraries folders. A folder that directly contains at least one file of any type counts as a
    ''' sketch folder. Folders with no files are shown as grouping nodes, at most two levels deep,
    ''' before sketch folders are expected. Sketch nodes are tagged "EXAMPLE_FOLDER_" plus the full
    ''' path, and source nodes "EXAMPLE_SOURCE_" plus the full path; the click handler depends on
    ''' these prefixes.
    ''' </summary>
    Friend Sub BuildExamples()
        If examplesBuilt Then Exit Sub
        examplesBuilt = True

        ' Clearing first keeps a rebuild after RefreshAll from duplicating the roots.
        listBoxExamples.Nodes.Clear()
        listBoxExamples.ShowNodeToolTips = True
        ' rootNodes and rootNodeFolders are parallel lists, so entry i of one names the root for
        ' folder i of the other.
        Dim rootNodes() As String = {"Examples"}
        Dim rootNodeFolders As List(Of String) = New List(Of String)
        rootNodeFolders.Add(mcuApplication.IdePath & "\examples")
        For index As Integer = 0 To rootNodeFolders.Count - 1
            Dim examplesbase As String = rootNodes(index)
            Dim examples As String = rootNodeFolders(index)
            Dim nodeR As TreeNode = New TreeNode(examplesbase)
            listBoxExamples.Nodes.Add(nodeR)
            Dim dir As DirectoryInfo = New DirectoryInfo(examples)
            If dir.Exists Then
                ' Each first-level folder is a category node (black). For example,
                ' examples\Cat\Sketch\Sketch.ino gives category Cat, sketch node Sketch and source
                ' node Sketch.ino.
                For Each child As DirectoryInfo In dir.GetDirectories()
                    Dim node = New TreeNode(child.Name)
                    node.ForeColor = System.Drawing.Color.Black
                    nodeR.Nodes.Add(node)
                    For Each child1 As DirectoryInfo In child.GetDirectories()
                        ' child1 has no files of its own, so it is a grouping folder and its
                        ' subfolders are examined.
                        If child1.GetFiles().Length = 0 Then
                            Dim node2 = New TreeNode(child1.Name)
                            node.Nodes.Add(node2)
                            For Each child2 As DirectoryInfo In child1.GetDirectories()
                                ' A second folder with no files: its subfolders are taken as
                                ' sketch folders without any further check.
                                If child2.GetFiles().Length = 0 Then
                                    Dim node3 = New TreeNode(child2.Name)
                                    node2.Nodes.Add(node3)
                                    ' Sketch folders at the deepest level are shown in blue; only
                                    ' their direct files with a listed extension become green
                                    ' source nodes.
                                    For Each sketchfolder As DirectoryInfo In child2.GetDirectories()
                                        Dim node4 = New TreeNode(sketchfolder.Name)
                                        node3.Nodes.Add(node4)
                                        node4.Tag = "EXAMPLE_FOLDER_" + sketchfolder.FullName
                                        node4.ForeColor = System.Drawing.Color.Blue
                                        node4.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & "Alternatively, expand this item for simple source views"
                                        For Each SourceFile As FileInfo In sketchfolder.GetFiles()
                                            If (Array.IndexOf(codeFileExtensions, SourceFile.Extension.ToLower()) <> -1) Then
                                                Dim node5 = New TreeNode(SourceFile.Name)
                                                node5.ForeColor = System.Drawing.Color.Green
                                                node5.Tag = "EXAMPLE_SOURCE_" + SourceFile.FullName
                                                node5.ToolTipText = "Click here to view this source without opening a sketch project"
                                                node4.Nodes.Add(node5)
                                            End If
                                        Next
                                    Next
                                Else
                                    ' child2 has files of its own, so it is a sketch folder one
                                    ' level above the deepest case.
                                    Dim node4 = New TreeNode(child2.Name)
                                    node2.Nodes.Add(node4)
                                    node4.Tag = "EXAMPLE_FOLDER_" + child2.FullName
                                    node4.ForeColor = System.Drawing.Color.Blue
                                    node4.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & "Alternatively, expand this item for simple source views"
                                    For Each SourceFile As FileInfo In child2.GetFiles()
                                        If (Array.IndexOf(codeFileExtensions, SourceFile.Extension.ToLower()) <> -1) Then
                                            Dim node5 = New TreeNode(SourceFile.Name)
                                            node5.ForeColor = System.Drawing.Color.Green
                                            node5.Tag = "EXAMPLE_SOURCE_" + SourceFile.FullName
                                            node5.ToolTipText = "Click here to view this source without opening a sketch project"
                                            node4.Nodes.Add(node5)
                                        End If
                                    Next
                                End If
                            Next
                        Else
                            ' child1 has files of its own, so it is a sketch folder directly under
                            ' the category, which is the common layout.
                            Dim node3 = New TreeNode(child1.Name)
                            node.Nodes.Add(node3)
                            node3.Tag = "EXAMPLE_FOLDER_" + child1.FullName
                            node3.ForeColor = System.Drawing.Color.Blue
                            node3.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & "Alternatively, expand this item for simple source views"
                            For Each SourceFile As FileInfo In child1.GetFiles()
                                If (Array.IndexOf(codeFileExtensions, SourceFile.Extension.ToLower()) <> -1) Then
                                    Dim node4 = New TreeNode(SourceFile.Name)
                                    node4.ForeColor = System.Drawing.Color.Green
                                    node4.Tag = "EXAMPLE_SOURCE_" + SourceFile.FullName
                                    node4.ToolTipText = "Click here to view this source without opening a sketch project"
                                    node3.Nodes.Add(node4)
                                End If
                            Next
                        End If
                    Next
                Next
                ' The Examples root is expanded only when the IDE examples folder exists;
                ' otherwise it stays as an empty collapsed node.
                nodeR.Expand()
            End If
        Next

        ' Both library folders feed one "Library Examples" root, so libraries with the same folder
        ' name in each appear as two sibling nodes.
        rootNodes = {"Library Examples"}
        rootNodeFolders = New List(Of String)
        rootNodeFolders.Add(processing.app.SketchBase.getCoreLibrariesFolder().FullName)
        rootNodeFolders.Add(processing.app.SketchBase.CurrentMCUApplication.getSketchbookLibrariesFolder().FullName)
        Dim nodeRL As TreeNode = New TreeNode(rootNodes(0))
        listBoxExamples.Nodes.Add(nodeRL)
        ' Nodes without their own colour, such as the roots and grouping folders, take this dark
        ' gray; categories, sketches and sources set their own colours.
        listBoxExamples.ForeColor = System.Drawing.Color.DarkGray
        For index As Integer = 0 To rootNodeFolders.Count - 1
            Dim examples As String = rootNodeFolders(index)
            Dim diLibraries As DirectoryInfo = New DirectoryInfo(examples)
            If diLibraries.Exists Then
                For Each libraryfolder As DirectoryInfo In diLibraries.GetDirectories
                    ' Only the library's Examples subfolder is scanned.
                    Dim diExamp As DirectoryInfo = New DirectoryInfo(libraryfolder.FullName & "\Examples")
                    If diExamp.Exists Then
                        ' A library whose Examples folder has no subfolders gets no node at all,
                        ' so the tree lists only libraries with at least one example.
                        If diExamp.GetDirectories().Length <> 0 Then
                            Dim nodeLib = New TreeNode(libraryfolder.Name)
                            nodeLib.ForeColor = System.Drawing.Color.Black
                            nodeRL.Nodes.Add(nodeLib)
                            For Each child1 As DirectoryInfo In diExamp.GetDirectories()
                                ' Same detection rule as above: a folder with no files is a
                                ' grouping level, and a folder with files is a sketch folder.
                                If child1.GetFiles().Length = 0 Then
                                    Dim node2 = New TreeNode(child1.Name)
                                    nodeLib.Nodes.Add(node2)
                                    For Each child2 As DirectoryInfo In child1.GetDirectories()
                                        If child2.GetFiles().Length = 0 Then
                                            Dim node3 = New TreeNode(child2.Name)
                                            node2.Nodes.Add(node3)
                                            For Each sketchfolder As DirectoryInfo In child2.GetDirectories()
                                                Dim node4 = New TreeNode(sketchfolder.Name)
                                                node3.Nodes.Add(node4)
                                                node4.Tag = "EXAMPLE_FOLDER_" + sketchfolder.FullName
                                                node4.ForeColor = System.Drawing.Color.Blue
                                                node4.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & "Alternatively, expand this item for simple source views"
                                                For Each SourceFile As FileInfo In sketchfolder.GetFiles()
                                                    If (Array.IndexOf(codeFileExtensions, SourceFile.Extension.ToLower()) <> -1) Then
                                                        Dim node5 = New TreeNode(SourceFile.Name)
                                                        node5.ForeColor = System.Drawing.Color.Green
                                                        node5.Tag = "EXAMPLE_SOURCE_" + SourceFile.FullName
                                                        node5.ToolTipText = "Click here to view this source without opening a sketch project"
                                                        node4.Nodes.Add(node5)
                                                    End If
                                                Next
                                            Next
                                            ' Two-level groupings inside a library are expanded.
                                            node3.Expand()
                                        Else
                                            Dim node4 = New TreeNode(child2.Name)
                                            node2.Nodes.Add(node4)
                                            node4.Tag = "EXAMPLE_FOLDER_" + child2.FullName
                                            node4.ForeColor = System.Drawing.Color.Blue
                                            node4.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & "Alternatively, expand this item for simple source views"
                                            For Each SourceFile As FileInfo In child2.GetFiles()
                                                If (Array.IndexOf(codeFileExtensions, SourceFile.Extension.ToLower()) <> -1) Then
                                                    Dim node5 = New TreeNode(SourceFile.Name)
                                                    node5.ForeColor = System.Drawing.Color.Green
                                                    node5.Tag = "EXAMPLE_SOURCE_" + SourceFile.FullName
                                                    node5.ToolTipText = "Click here to view this source without opening a sketch project"
                                                    node4.Nodes.Add(node5)
                                                End If
                                            Next
                                        End If
                                    Next
                                Else
                                    Dim node3 = New TreeNode(child1.Name)
                                    nodeLib.Nodes.Add(node3)
                                    node3.Tag = "EXAMPLE_FOLDER_" + child1.FullName
                                    node3.ForeColor = System.Drawing.Color.Blue
                                    node3.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & "Alternatively, expand this item for simple source views"
                                    For Each SourceFile As FileInfo In child1.GetFiles()
                                        If (Array.IndexOf(codeFileExtensions, SourceFile.Extension.ToLower()) <> -1) Then
                                            Dim node4 = New TreeNode(SourceFile.Name)
                                            node4.ForeColor = System.Drawing.Color.Green
                                            node4.Tag = "EXAMPLE_SOURCE_" + SourceFile.FullName
                                            node4.ToolTipText = "Click here to view this source without opening a sketch project"
                                            node3.Nodes.Add(node4)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
                ' Runs once for each library folder that exists, so the root ends expanded if
                ' either folder exists.
                nodeRL.Expand()
            End If
        Next
        ' Hot tracking underlines nodes under the pointer, hinting that the coloured nodes are
        ' clickable.
        listBoxExamples.BorderStyle = BorderStyle.None
        listBoxExamples.HotTracking = True
        listBoxExamples.Focus()
    End Sub
    ''' <summary>
    ''' The installed-configuration control builds its own tree from the application; this method
    ''' only makes sure that happens once per RefreshAll.
    ''' </summary>
    Friend Sub BuildPlatform()
        If platformBuilt Then Exit Sub
        platformBuilt = True
        listBoxPlatformUI.initUI(mcuApplication)
    End Sub
    ''' <summary>
    ''' Built once for the life of this panel, since RefreshAll leaves boardsManagerBuilt set.
    ''' </summary>
    Friend Sub BuildBoardsManager()
        If boardsManagerBuilt Then Exit Sub
        boardsManagerBuilt = True
        ListBoxBoardsManager.initContributionManagerUI(mcuApplication)
        ListBoxBoardsManager.ForeColor = System.Drawing.Color.Gray
        ListBoxBoardsManager.Focus()
    End Sub

    ''' <summary>
    ''' Same once-only rule as the boards manager; libManagerBuilt is never cleared in this class.
    ''' </summary>
    Friend Sub BuildLibsManager()
        If libManagerBuilt Then Exit Sub
        libManagerBuilt = True
        ListBoxLibsManager.initLibraryManagerUI(mcuApplication)
        ListBoxLibsManager.ForeColor = System.Drawing.Color.Gray
        ListBoxLibsManager.Focus()
    End Sub
    ''' <summary>
    ''' Fills the reference tree with HTML files from the IDE reference folder and, when present,
    ''' from avr-libc and gcc documentation folders under the hardware path. Each file node's Tag is
    ''' the full file path, which the click handler passes to the shell.
    ''' </summary>
    Friend Sub BuildHelp()
        If helpBuilt Then Exit Sub
        helpBuilt = True

        listBoxHelp.Nodes.Clear()
        listBoxHelp.ForeColor = System.Drawing.Color.Gray
        ' The "help.reference.path" setting, when not empty, replaces the default and is taken as
        ' relative to the IDE folder; for example, "docs" gives the IDE path followed by \docs.
        Dim reference As String = mcuApplication.IdePath & "\reference"
        If Not String.IsNullOrEmpty(mcuApplication.get("help.reference.path")) Then
            reference = mcuApplication.IdePath & Path.DirectorySeparatorChar & mcuApplication.get("help.reference.path")
        End If

        ' Unlike the two folders below, this one must exist: GetFiles throws if it is missing, and
        ' helpBuilt is already True, so the tree stays as far as it got until RefreshAll.
        Dim dirH As DirectoryInfo = New DirectoryInfo(reference)
        Dim node = New TreeNode("Reference")
        listBoxHelp.Nodes.Add(node)
        ' Only top-level *.html files are listed; subfolders of the reference folder are not
        ' scanned.
        For Each fn As FileInfo In dirH.GetFiles("*.html")
            Dim cNode = New TreeNode(fn.Name)
            cNode.ForeColor = System.Drawing.Color.Blue
            cNode.Tag = fn.FullName
            node.Nodes.Add(cNode)
        Next

        ' Added only if present, so hardware paths without this documentation simply omit the
        ' node.
        dirH = New DirectoryInfo(processing.app.SketchBase.getHardwarePath + "\tools\avr\doc\avr-libc\avr-libc-user-manual")

        If dirH.Exists Then
            Dim nodeL = New TreeNode("avr libc")
            listBoxHelp.Nodes.Add(nodeL)
            For Each fn As FileInfo In dirH.GetFiles("*.html")
                Dim cNode = New TreeNode(fn.Name)
                cNode.ForeColor = System.Drawing.Color.BlueViolet
                cNode.Tag = fn.FullName
                nodeL.Nodes.Add(cNode)
            Next
        End If

        ' The gcc documentation is grouped one level deep: each subfolder becomes a node holding
        ' its own *.html files.
        dirH = New DirectoryInfo(processing.app.SketchBase.getHardwarePath + "\tools\avr\doc\gcc\HTML\gcc-4.3.2")
        If dirH.Exists Then
            Dim nodeG = New TreeNode("gcc")
            listBoxHelp.Nodes.Add(nodeG)
            For Each folder As DirectoryInfo In dirH.GetDirectories
                Dim node2 = New TreeNode(folder.Name)
                nodeG.Nodes.Add(node2)
                For Each fn As FileInfo In folder.GetFiles("*.html")
                    Dim cNode = New TreeNode(fn.Name)
                    cNode.ForeColor = System.Drawing.Color.BlueViolet
                    cNode.Tag = fn.FullName
                    node2.Nodes.Add(cNode)
                Next
            Next
            nodeG.Expand()
        End If

        ' The IDE reference node ends selected and expanded whichever optional sections were
        ' added.
        listBoxHelp.SelectedNode = node
        node.Expand()

        listBoxHelp.BorderStyle = BorderStyle.None
        listBoxHelp.HotTracking = True
        listBoxHelp.Focus()
    End Sub
    ''' <summary>
    ''' Clicks outside the node's text bounds, such as on the expand glyph or blank row space, are
    ''' ignored, so only a click on the label opens a page.
    ''' </summary>
    Private Sub listBoxHelp_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxHelp.NodeMouseClick
        If e.X < e.Node.Bounds.X Then Return
        If e.X > e.Node.Bounds.X + e.Node.Bounds.Width Then Return

        ' Section nodes carry no Tag and do nothing; file nodes hold a plain path.
        If Not (e.Node.Tag Is Nothing) Then
            ' The shell opens the file with its associated program; disposing the Process object
            ' releases only this process handle, not the program it started.
            Using p As Process = New Process()
                p.StartInfo.FileName = CStr(e.Node.Tag)
                p.StartInfo.UseShellExecute = True
                p.Start()
            End Using
        End If
    End Sub
    Private Sub listBoxHelp_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles listBoxHelp.AfterSelect
    End Sub
    ''' <summary>
    ''' Source nodes open the single file in the editor. Sketch folder nodes offer a dialog that can
    ''' copy the example into the sketchbook, open it in place, or just expand the node. Nodes
    ''' without a tag, such as categories and groupings, are expanded. Only clicks on the node label
    ''' count.
    ''' </summary>
    Private Sub listBoxExamples_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxExamples.NodeMouseClick
        If e.X < e.Node.Bounds.X Then Exit Sub
        If e.X > e.Node.Bounds.X + e.Node.Bounds.Width Then Exit Sub

        If Not (e.Node.Tag Is Nothing) Then
            Dim tag As String = e.Node.Tag.ToString()
            ' The prefix must be at position 0; the Replace call then strips it so tag holds just
            ' the path.
            If tag.IndexOf("EXAMPLE_SOURCE_") = 0 Then
                tag = tag.Replace("EXAMPLE_SOURCE_", "")
                ' SilentFileOpen is set around every open and reset in Finally, so it never stays
                ' True after a failure.
                Try
                    appObject.SilentFileOpen = True
                    ' The path is wrapped in quotes so that a path containing spaces reaches
                    ' File.OpenFile as one argument.
                    appObject.AppObject.ExecuteCommand("File.OpenFile", """" & tag & """")
                    ' Opening a file moves focus to the editor; activating the parent window
                    ' brings the explorer back to the front.
                    parentExplorer.ParentWindow.Activate()
                Catch ex As Exception
                    MsgBox("Unable to open " & tag & vbCrLf & ex.Message, MsgBoxStyle.Information)

                Finally
                    appObject.SilentFileOpen = False
                End Try
            Else
                If tag.IndexOf("EXAMPLE_FOLDER_") = 0 Then
                    tag = tag.Replace("EXAMPLE_FOLDER_", "")
                    Dim folderToOpen As DirectoryInfo = New DirectoryInfo(tag)
                    ' The check uses only the folder name, so a project of that name anywhere in
                    ' the solution blocks opening this example.
                    Dim existingProject As EnvDTE.Project = appObject.IsProjectNameOpen(folderToOpen.Name)
                    If Not (existingProject Is Nothing) Then
                        MsgBox("A project of this name is already contained within the current solution", MsgBoxStyle.Information, "Visual Micro")
                    Else
                        Dim dialogs As AddinDialogs = New AddinDialogs
                        ' Cancel does nothing, OK copies into the sketchbook, Yes opens the
                        ' example where it is, and the custom button only expands the node to show
                        ' its sources.
                        Select Case dialogs.OpenExampleShowChoicesDialog(folderToOpen.Name, folderToOpen.FullName)
                            Case vTaskDialog.Forms.VDialogResult.Cancel
                            Case vTaskDialog.Forms.VDialogResult.OK
                                ' The copy goes to the sketchbook's "My Examples" folder under the
                                ' example's own name, for example "My Examples\Sketch" for an
                                ' example named Sketch.
                                Dim newFolder As DirectoryInfo = New DirectoryInfo(processing.app.SketchBase.CurrentMCUApplication.getSketchbookFolder.FullName & "\My Examples\" & folderToOpen.Name)
                                ' An existing folder is never overwritten; the user can open it
                                ' instead.
                                If newFolder.Exists Then
                                    If vTaskDialog.Forms.VDialog.Show("A sketch or folder with this name already exists. Would you like to try to open it?", "Visual Micro", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                        Dim masterSketch As FileInfo
                                        ' The master sketch must share the folder's name, with
                                        ' .ino tried before .pde.
                                        masterSketch = New FileInfo(newFolder.FullName & "\" & folderToOpen.Name & ".ino")
                                        If Not masterSketch.Exists Then
                                            masterSketch = New FileInfo(newFolder.FullName & "\" & folderToOpen.Name & ".pde")
                                        End If
                                        If Not masterSketch.Exists Then
                                            MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Visual micro unable to open example")
                                        Else
                                            Try
                                                appObject.SilentFileOpen = True
                                                ' Exceptions while opening the copy are swallowed,
                                                ' so the only sign of failure is that no sketch
                                                ' opens.
                                                appObject.OpenOrCreateSketch(masterSketch.FullName)
                                            Catch ex As Exception

                                            Finally
                                                appObject.SilentFileOpen = False
                                            End Try

                                        End If
                                    End If
                                Else
                                    Try
                                        ' Once created, the folder remains even if copying then
                                        ' fails, so the next OK on this example takes the "already
                                        ' exists" path.
                                        newFolder.Create()
                                        Dim masterSketchFile As String = ""
                                        ' Only direct files with a listed extension are copied;
                                        ' subfolders and other files stay behind. For a folder
                                        ' Sketch holding Sketch.ino, util.h and readme.txt, the
                                        ' first two are copied and Sketch.ino becomes the master.
                                        For Each SourceFile As FileInfo In folderToOpen.GetFiles()
                                            If (Array.IndexOf(codeFileExtensions, SourceFile.Extension.ToLower()) <> -1) Then
                                                Dim newFileName = newFolder.FullName & "\" & SourceFile.Name
                                                System.IO.File.Copy(SourceFile.FullName, newFileName)
                                                ' If both a .ino and a .pde master exist, the one
                                                ' enumerated last wins.
                                                If SourceFile.Name = (folderToOpen.Name & ".ino") Or SourceFile.Name = (folderToOpen.Name & ".pde") Then
                                                    masterSketchFile = newFileName
                                                End If
                                            End If
                                        Next
                                        ' An empty string here means no copied file matched the
                                        ' folder name, so there is nothing to open.
                                        If masterSketchFile = "" Then
                                            MsgBox("A folder has been created with the example source but a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Visual micro unable to open example")
                                        Else
                                            Try
                                                appObject.SilentFileOpen = True
                                                appObject.OpenOrCreateSketch(masterSketchFile)
                                            Catch ex As Exception

                                            Finally
                                                appObject.SilentFileOpen = False
                                            End Try
                                        End If
                                    Catch ex As Exception
                                        MsgBox("Unable to create sketch " & newFolder.FullName & vbCrLf & ex.Message, MsgBoxStyle.Information, "Visual Micro")
                                    End Try
                                End If
                            ' Opens the example from its installed location, with the same .ino
                            ' then .pde lookup as for an existing copy.
                            Case vTaskDialog.Forms.VDialogResult.Yes
                                Dim masterSketch As FileInfo
                                masterSketch = New FileInfo(folderToOpen.FullName & "\" & folderToOpen.Name & ".ino")
                                If Not masterSketch.Exists Then
                                    masterSketch = New FileInfo(folderToOpen.FullName & "\" & folderToOpen.Name & ".pde")
                                End If
                                If Not masterSketch.Exists Then
                                    MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Visual micro unable to open example")
                                Else
                                    Try
                                        appObject.SilentFileOpen = True
                                        appObject.OpenOrCreateSketch(masterSketch.FullName)
                                    Catch ex As Exception

                                    Finally
                                        appObject.SilentFileOpen = False
                                    End Try

                                End If
                            Case vTaskDialog.Forms.VDialogResult.CustomButton1
                                e.Node.Expand()
                        End Select
                    End If
                End If
            End If
        Else
            ' Untagged nodes expand on click, giving a larger target than the expand glyph.
            e.Node.Expand()
        End If
    End Sub

    Friend Sub tabC_DoSearch(ByVal searchText As Object)
    End Sub
    ''' <summary>
    ''' Only the Selected action builds a tab; other tab-change actions are ignored.
    ''' </summary>
    Private Sub tabC_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles tabC.Selected
        If e.Action = TabControlAction.Selected Then
            doTabSelected(e.TabPageIndex)
        End If
    End Sub
    ''' <summary>
    ''' Builds the chosen tab if needed and gives its control focus. The page's Tag decides which
    ''' branch runs, so optional tabs cannot shift the mapping. Any exception is swallowed, and
    ''' StopNodeSelectAction is always reset.
    ''' </summary>
    Private Sub doTabSelected(ByVal tabPageIndex As Integer)
        Try
            HasDrawn = True
            ' Stored in the parent so the next panel created opens on this tab.
            parentExplorer.SelectedTabIndex = tabPageIndex
            StopNodeSelectAction = True
            ' Tag holds the control placed on that page in InitUI; comparing it with the fields
            ' identifies the page.
            Dim tabTag As Object = tabC.TabPages(tabPageIndex).Tag
            If tabTag.Equals(Me.listBoxPlatform) Then
                BuildPlatform()
                listBoxPlatform.Select()
                listBoxPlatform.Focus()
            ElseIf tabTag.Equals(Me.listBoxHelp) Then
                BuildHelp()
                listBoxHelp.Select()
                listBoxHelp.Focus()
            ElseIf tabTag.Equals(Me.listBoxExamples) Then
                BuildExamples()
                listBoxExamples.Select()
                listBoxExamples.Focus()
            ElseIf tabTag.Equals(Me.ListBoxBoardsManager) Then
                BuildBoardsManager()
                ListBoxBoardsManager.Select()
                ListBoxBoardsManager.Focus()
            ElseIf tabTag.Equals(Me.ListBoxLibsManager) Then
                BuildLibsManager()
                ListBoxLibsManager.Select()
                ListBoxLibsManager.Focus()

            ElseIf tabTag.Equals(Me.listBoxWebSearch) Then
                ' Each web page is loaded only while Url is Nothing, so a page the user has moved
                ' around in is kept on later selections.
                Try
                    Dim url As String = "http://www.vendor.example/WinAppResources/ReferenceWebSearchArduino.html"
                    If listBoxWebSearch.Url Is Nothing Then
                        listBoxWebSearch.Navigate(url)
                    End If
                    listBoxWebSearch.Select()
                    listBoxWebSearch.Focus()
                Catch ex As Exception
                End Try
            ElseIf tabTag.Equals(Me.listBoxWhatsNew) Then
                Dim url As String = "http://www.vendor.example/WinAppResources/WhatsNew.html"
                If listBoxWhatsNew.Url Is Nothing Then
                    listBoxWhatsNew.Navigate(url)
                End If
                listBoxWhatsNew.Select()
                listBoxWhatsNew.Focus()
            End If
        Catch ex As Exception
        Finally
            StopNodeSelectAction = False
        End Try
    End Sub

    ''' <summary>
    ''' Every selection in the installed tree is cancelled, so nodes never stay highlighted; clicks
    ''' are handled only in NodeMouseClick.
    ''' </summary>
    Private Sub listBoxPlatform_BeforeSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles listBoxPlatform.BeforeSelect
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' A click on a node tagged with a library adds that library, by its folder path, to the active
    ''' sketch, and a click on a node tagged with a board selects that board. Other nodes do
    ''' nothing, and any error is swallowed.
    ''' </summary>
    Private Sub listBoxPlatform_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxPlatform.NodeMouseClick
        Try
            ' The hit test tells a click on the expand glyph apart from a click on the node
            ' itself.
            Dim hitTest As Object = e.Node.TreeView.HitTest(e.Location)
            ' If we hit the "+", do nothing. The event will handle this
            ' but it's definitely not Select or Focus.
            If hitTest.Location = TreeViewHitTestLocations.PlusMinus Then
                Return 'nothing more to do here
            End If
            If Not (e.Node.Tag Is Nothing) Then
                ' Tag type alone picks the action, so nodes tagged with any other object are
                ' ignored.
                If TypeOf e.Node.Tag Is processing.app.SketchLibrary Then
                    Dim [lib] As processing.app.SketchLibrary = CType(e.Node.Tag, processing.app.SketchLibrary)
                    parentExplorer.AppObject.UIAddLibraryToActiveSketchByName([lib].getFolder.FullName, True)
                Else
                    If TypeOf e.Node.Tag Is processing.app.Board Then
                        Dim [lib] As processing.app.Board = CType(e.Node.Tag, processing.app.Board)
                        ' The board is passed to the add-in object as the new selection for the
                        ' IDE.
                        parentExplorer.AppObject.ExecCmdIdeAndBoardSelected(CType(e.Node.Tag, processing.app.Board))
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
