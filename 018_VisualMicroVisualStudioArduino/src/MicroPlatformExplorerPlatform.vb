' Builds and runs the tabbed explorer that a parent explorer window hosts for one platform. The
' tabs are an installed-configuration view, a reference help tree, an examples tree, optional
' boards and library manager panels, and two embedded web pages. The constructor creates every tab
' page up front, but each page's content is built the first time its tab is selected. A built flag
' for each page stops later selections from building it again, and RefreshAll clears some of these
' flags and rebuilds the current tab. Each page's Tag holds its content control, and doTabSelected
' matches on that Tag rather than on the tab index. Node tags carry paths or objects that the
' click handlers turn into file opens, sketch copies, library adds or board selection.
Imports System.IO
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.McuUtils


''' <summary>
''' Holds one platform's explorer tabs inside a container control. It needs a non-null
''' MCUApplication at construction, because InitUI reads that object's caption, paths and feature
''' switches while building the pages.
''' </summary>
Public Class MicroPlatformExplorerPlatform

    '   -Codefile extensions supported
    Dim codeFileExtensions() As String = {".ino", ".pde", ".cpp", ".c", ".h", ".hh", ".s"}

    ''' <summary>
    ''' Tab positions in the order InitUI adds them. Only TAB_PLATFORM_PACKAGES (0) is compared
    ''' against indexes here, and the Installed page is always added first, so that comparison
    ''' always points at it.
    ''' </summary>
    Private Enum PlatformTabTypeNames
        TAB_PLATFORM_PACKAGES
        TAB_PLATFORM_HELP
        TAB_PLATFORM_EXAMPLES
        TAB_PLATFORM_WEB_SEARCH
        TAB_VM_WHATS_NEW
    End Enum


    Private Const CoreCaption As String = "Core"

    ''' <summary>
    ''' Created only when the application allows a boards manager, and otherwise left Nothing. When
    ''' it is Nothing, no page's Tag can equal it in doTabSelected, so its build step is never
    ''' reached.
    ''' </summary>
    Private WithEvents ListBoxBoardsManager As Global.Visual.Micro.ContentAPI.contributions.packages.ui.ContributionManagerUI
    ''' <summary>
    ''' Created only when the application allows a library manager; the same Nothing rule as the
    ''' boards manager applies.
    ''' </summary>
    Private WithEvents ListBoxLibsManager As Global.Visual.Micro.ContentAPI.contributions.libraries.ui.LibraryManagerUI

    ''' <summary>
    ''' Wraps the installed-configuration view. Its inner tree, listUI, is stored separately in
    ''' listBoxPlatform, so the WithEvents handlers below attach to that tree.
    ''' </summary>
    Private WithEvents listBoxPlatformUI As Global.Visual.Micro.MicroManager.IdeInstalledSystemManagerUI
    Private WithEvents listBoxPlatform As TreeView

    ''' <summary>
    ''' Tree of help files whose node Tags hold full file paths. Clicking a tagged node opens the
    ''' file.
    ''' </summary>
    Private WithEvents listBoxHelp As TreeView
    ''' <summary>
    ''' Tree of example folders and sources whose node Tags hold prefixed path strings, which
    ''' listBoxExamples_OnNodeClick parses.
    ''' </summary>
    Private WithEvents listBoxExamples As TreeView

    '   -Platform tab control
    Private WithEvents tabC As TabControl

    ''' <summary>
    ''' Each browser navigates only when its Url is still Nothing, so it loads once and keeps its
    ''' page on later tab switches.
    ''' </summary>
    Private WithEvents listBoxWebSearch As WebBrowser
    Private WithEvents listBoxWhatsNew As WebBrowser

    '-Parent (dockable) window
    Private UI As System.Windows.Forms.Control

    '   -Addin object reference
    Private appObject As AddInApp

    ''' <summary>
    ''' Set once from the constructor argument.
    ''' </summary>
    Friend PlatformName As String

    '   -Parent (dockable) window
    Private parentExplorer As MicroPlatformExplorer

    ''' <summary>
    ''' Raised while doTabSelected switches tabs and lowered again in its Finally block, so it is
    ''' True only during a tab switch.
    ''' </summary>
    Private StopNodeSelectAction As Boolean = False
    Dim mcuApplication As Global.Visual.Micro.TorneZaAPI.MCUApplication
    ''' <summary>
    ''' Exposes the tab control, which InitUI creates during construction, so callers see a
    ''' non-Nothing value once the constructor has returned.
    ''' </summary>
    Public ReadOnly Property PExplorerTabPages() As TabControl
        Get
            Return tabC
        End Get
    End Property

    '   -Class constructors
    Public Sub New(ByVal sender As MicroPlatformExplorer, _
                   ByVal _AppObject As AddInApp, _
                   ByVal oContainer As System.Windows.Forms.Control, _
                   ByVal _platformName As String, _
                   lmcuApplication As Global.Visual.Micro.TorneZaAPI.MCUApplication)

        '--The parent explorer window
        parentExplorer = sender
        '--The addin object reference
        appObject = _AppObject
        '--The parent a dock window (or any other control)
        UI = oContainer
        PlatformName = _platformName
        mcuApplication = lmcuApplication
        ' InitUI reads mcuApplication, so that field must be assigned before this call. Everything
        ' below touches tabC, which InitUI creates.
        InitUI()
        ' Calls this class's Hide overload, which only hides the tab control, and leaves display
        ' to the parent.
        Me.Hide()
        ' Restores the tab last chosen in the parent explorer, which doTabSelected writes back on
        ' every switch.
        tabC.SelectedIndex = parentExplorer.SelectedTabIndex
        ' For any tab other than Installed, HasDrawn is set so Show will not force a build. Only a
        ' restored Installed tab (index 0) is left for Show to build on first display.
        If tabC.SelectedIndex <> PlatformTabTypeNames.TAB_PLATFORM_PACKAGES Then HasDrawn = True
    End Sub
    ''' <summary>
    ''' False until doTabSelected runs or the constructor restores a tab other than Installed. Show
    ''' reads it to decide whether the deferred Installed build is still owed.
    ''' </summary>
    Dim HasDrawn As Boolean
    Dim platformAdvanced As Boolean = False
    ''' <summary>
    ''' Shows the tab control, and on first display with the Installed tab current it first builds
    ''' that tab's content.
    ''' </summary>
    Public Overloads Sub Show()
        ' doTabSelected sets HasDrawn, so this build runs at most once per instance unless
        ' HasDrawn was never set.
        If Not HasDrawn AndAlso tabC.SelectedIndex = PlatformTabTypeNames.TAB_PLATFORM_PACKAGES Then doTabSelected(tabC.SelectedIndex)
        If Not tabC Is Nothing Then
            tabC.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Hides the tab control only; built content and flags are kept, so a later Show does not
    ''' rebuild it.
    ''' </summary>
    Public Overloads Sub Hide()
        If Not tabC Is Nothing Then tabC.Visible = False
    End Sub

    ''' <summary>
    ''' Adds the pages in a fixed order while i tracks the index of the page just added, so each
    ''' tooltip, control and Tag lands on the right page. The two manager pages are conditional and
    ''' shift the later indexes. With both allowed, Search is 5 and News 6; with neither, they are 3
    ''' and 4.
    ''' </summary>
    Private Sub InitUI()
        tabC = New TabControl
        tabC.ShowToolTips = True
        ' The tab control is docked to fill the container it is added to.
        UI.Controls.Add(tabC)
        tabC.Dock = DockStyle.Fill

        '   -1 Packages
        tabC.TabPages.Add("Installed")
        ' Only the wrapper UI is created here; its content waits for BuildPlatform, which passes
        ' the application to initUI.
        listBoxPlatformUI = New Global.Visual.Micro.MicroManager.IdeInstalledSystemManagerUI()
        listBoxPlatform = listBoxPlatformUI.listUI
        listBoxPlatformUI.Dock = DockStyle.Fill


        '   -Add UI controls
        Dim i As Integer = PlatformTabTypeNames.TAB_PLATFORM_PACKAGES
        ' The tooltip lists the configuration caption, the IDE path and the sketchbook folder. The
        ' getSketchbookFolder result is dereferenced here, so it must not be Nothing.
        Dim w As New StringWriter
        w.WriteLine("Explore " & mcuApplication.getCaption & " Configuration (read-only)")
        w.WriteLine()
        w.WriteLine("Ide: " & mcuApplication.IdePath)
        w.WriteLine("Sketchbook: " & mcuApplication.getSketchbookFolder.FullName)
        tabC.TabPages(i).ToolTipText = w.ToString
        tabC.TabPages(i).Controls.Add(listBoxPlatformUI)
        ' The Tag is the inner tree, not the wrapper, because doTabSelected compares the Tag with
        ' listBoxPlatform.
        tabC.TabPages(i).Tag = listBoxPlatform

        '   -2 Help tabpage
        i += 1
        tabC.TabPages.Add("Reference")
        listBoxHelp = New TreeView
        listBoxHelp.Dock = DockStyle.Fill
        tabC.TabPages(i).Controls.Add(listBoxHelp)
        tabC.TabPages(i).Tag = listBoxHelp

        '   -3 Examples tabpage
        i += 1
        tabC.TabPages.Add("Examples")
        listBoxExamples = New TreeView
        listBoxExamples.Dock = DockStyle.Fill
        tabC.TabPages(i).Controls.Add(listBoxExamples)
        tabC.TabPages(i).Tag = listBoxExamples

        If mcuApplication.allowBoardsManager Then
            i += 1
            tabC.TabPages.Add("Manage Boards")
            ListBoxBoardsManager = New Global.Visual.Micro.ContentAPI.contributions.packages.ui.ContributionManagerUI()
            ListBoxBoardsManager.Dock = DockStyle.Fill
            tabC.TabPages(i).Controls.Add(ListBoxBoardsManager)
            tabC.TabPages(i).Tag = ListBoxBoardsManager
        End If


        If mcuApplication.allowLibraryManager Then
            '   -4 Libs manager tabpage
            i += 1
            ' This page is held as a TabPage variable instead of being indexed by i. i is still
            ' incremented so the Search and News pages index correctly.
            Dim tt As New TabPage
            tt.Text = "Manage Libraries"
            tabC.TabPages.Add(tt)
            ListBoxLibsManager = New Global.Visual.Micro.ContentAPI.contributions.libraries.ui.LibraryManagerUI()
            ListBoxLibsManager.Dock = DockStyle.Fill
            tt.Controls.Add(ListBoxLibsManager)
            tt.Tag = ListBoxLibsManager
            ' The library manager is usable only when the add-in's DebugToolEnabled flag is set;
            ' otherwise the page shows it disabled.
            ListBoxLibsManager.Enabled = appObject.DebugToolEnabled
        End If

        '   -5 Online Search
        i += 1
        tabC.TabPages.Add("Search www")
        tabC.TabPages(i).ToolTipText = "Custom search arduino.cc and vendor.example"
        listBoxWebSearch = New WebBrowser
        ' Script errors and the browser's context menu are both turned off for this page.
        listBoxWebSearch.ScriptErrorsSuppressed = True
        listBoxWebSearch.IsWebBrowserContextMenuEnabled = False
        listBoxWebSearch.Dock = DockStyle.Fill
        tabC.TabPages(i).Controls.Add(listBoxWebSearch)
        tabC.TabPages(i).Tag = listBoxWebSearch

        '   -6 News
        i += 1
        tabC.TabPages.Add("News")
        tabC.TabPages(i).ToolTipText = "Read the manual and how to guide. Wiki and more at www.vendor.example"
        listBoxWhatsNew = New WebBrowser
        listBoxWhatsNew.ScriptErrorsSuppressed = True
        listBoxWhatsNew.IsWebBrowserContextMenuEnabled = False
        listBoxWhatsNew.Dock = DockStyle.Fill
        tabC.TabPages(i).Controls.Add(listBoxWhatsNew)
        tabC.TabPages(i).Tag = listBoxWhatsNew

    End Sub


    '   -Clear the list box
    Friend Sub RefreshAll()
        examplesBuilt = False
        helpBuilt = False
        platformBuilt = False
        platformAdvanced = False
        doTabSelected(tabC.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Set once the examples tree is built; RefreshAll clears it.
    ''' </summary>
    Dim examplesBuilt As Boolean
    '   -Rebuild examples
    Friend Sub BuildExamples()
        ' Builds two top nodes. Examples comes from the IDE's examples folder. Library Examples
        ' collects the core and sketchbook library folders, where each library contributes only if
        ' it has an Examples subfolder with at least one subdirectory.
        If examplesBuilt Then Return

        Dim curNode As TreeNode
        ' The flag is set before any file-system work, so if enumeration throws partway through,
        ' the partial tree stays and is not rebuilt until RefreshAll.
        examplesBuilt = True

        listBoxExamples.Nodes.Clear()
        listBoxExamples.ShowNodeToolTips = True

        '   -Create arrays
        Dim folderLabels() As String = {"Examples"}
        ' Paths and folderLabels are parallel lists; index i reads both, so they must stay the
        ' same length.
        Dim Paths As New List(Of String)
        Paths.Add(mcuApplication.IdePath & "\examples")

        '   -Folders
        Dim nodeParent As TreeNode

        '   -Loop for each folder
        For i As Integer = 0 To Paths.Count - 1
            Dim sFolderLabel As String = folderLabels(i)
            Dim FolderPath As String = Paths(i)

            '   -Setup sketches node
            nodeParent = New TreeNode(sFolderLabel)
            listBoxExamples.Nodes.Add(nodeParent)

            '   -Get the available examples
            '   -Add the sketches to the treeview

            '   -Try locate the example
            Dim d As DirectoryInfo = New DirectoryInfo(FolderPath)

            '   -Only continue if folder exists
            If d.Exists Then
                ' Each category folder becomes a black node. A child with files directly in it is
                ' an example folder: a blue node tagged EXAMPLE_FOLDER_ plus its path, whose code
                ' files become green EXAMPLE_SOURCE_ nodes. A child with no files is a grouping
                ' node whose own children are examined the same way. For example,
                ' examples\Cat\Demo holding Demo.ino gives Examples > Cat > Demo > Demo.ino.
                For Each exDir As DirectoryInfo In d.GetDirectories()
                    curNode = New TreeNode(exDir.Name)
                    curNode.ForeColor = Color.Black
                    nodeParent.Nodes.Add(curNode)
                    '  Need to do this searchrecursive stuff so that we return a complete tree of folders for the odd examples that first have a parent with no files in it
                    '   This is not good UI but needed for some users
                    For Each exDirChild1 As DirectoryInfo In exDir.GetDirectories()
                        ' GetFiles counts only files directly in the folder, so a folder holding
                        ' nothing but subfolders takes this grouping branch.
                        If exDirChild1.GetFiles.Length = 0 Then
                            Dim curNodeChild1 As TreeNode
                            curNodeChild1 = New TreeNode(exDirChild1.Name)
                            curNode.Nodes.Add(curNodeChild1)

                            'if there is a 3rd level of subfolders with no example files then add it to the tree
                            For Each exDirChild2 As DirectoryInfo In exDirChild1.GetDirectories()
                                If exDirChild2.GetFiles.Length = 0 Then
                                    Dim curNodeChild2 As TreeNode
                                    curNodeChild2 = New TreeNode(exDirChild2.Name)
                                    curNodeChild1.Nodes.Add(curNodeChild2)

                                    'if there is a 4th level of subfolders with no example files then add it to the tree
                                    For Each exDirChild3 As DirectoryInfo In exDirChild2.GetDirectories()
                                        Dim curNodeChild3 As TreeNode
                                        curNodeChild3 = New TreeNode(exDirChild3.Name)
                                        curNodeChild2.Nodes.Add(curNodeChild3)

                                        '   -Set example folder node tag
                                        curNodeChild3.Tag = "EXAMPLE_FOLDER_" & exDirChild3.FullName
                                        curNodeChild3.ForeColor = Color.Blue
                                        curNodeChild3.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & _
                                            "Alternatively, expand this item for simple source views"

                                        For Each f As FileInfo In exDirChild3.GetFiles
                                            ' The extension is lower-cased before lookup, so .INO
                                            ' and .ino both match. Other files are skipped, and an
                                            ' example folder with no code files still appears,
                                            ' just with no children.
                                            If Array.IndexOf(codeFileExtensions, f.Extension.ToLower) <> -1 Then
                                                Dim curFileNode As TreeNode
                                                curFileNode = New TreeNode(f.Name)
                                                curFileNode.ForeColor = Color.Green
                                                '   -Set example file node tag
                                                curFileNode.Tag = "EXAMPLE_SOURCE_" & f.FullName
                                                curFileNode.ToolTipText = "Click here to view this source without opening a sketch project"
                                                curNodeChild3.Nodes.Add(curFileNode)
                                            End If
                                        Next
                                    Next

                                Else
                                    Dim curNodeChild2 As TreeNode
                                    curNodeChild2 = New TreeNode(exDirChild2.Name)
                                    curNodeChild1.Nodes.Add(curNodeChild2)

                                    '   -Set example folder node tag
                                    curNodeChild2.Tag = "EXAMPLE_FOLDER_" & exDirChild2.FullName
                                    curNodeChild2.ForeColor = Color.Blue
                                    curNodeChild2.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & _
                                        "Alternatively, expand this item for simple source views"

                                    For Each f As FileInfo In exDirChild2.GetFiles
                                        If Array.IndexOf(codeFileExtensions, f.Extension.ToLower) <> -1 Then
                                            Dim curFileNode As TreeNode
                                            curFileNode = New TreeNode(f.Name)
                                            curFileNode.ForeColor = Color.Green
                                            '   -Set example file node tag
                                            curFileNode.Tag = "EXAMPLE_SOURCE_" & f.FullName
                                            curFileNode.ToolTipText = "Click here to view this source without opening a sketch project"
                                            curNodeChild2.Nodes.Add(curFileNode)
                                        End If
                                    Next

                                End If
                            Next
                        Else
                            Dim curNodeChild1 As TreeNode
                            curNodeChild1 = New TreeNode(exDirChild1.Name)
                            curNode.Nodes.Add(curNodeChild1)

                            '   -Set example folder node tag
                            curNodeChild1.Tag = "EXAMPLE_FOLDER_" & exDirChild1.FullName
                            curNodeChild1.ForeColor = Color.Blue
                            curNodeChild1.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & _
                                "Alternatively, expand this item for simple source views"
                            '   -Loop all files only adding the relevant ones
                            For Each f As FileInfo In exDirChild1.GetFiles
                                If Array.IndexOf(codeFileExtensions, f.Extension.ToLower) <> -1 Then
                                    Dim curFileNode As TreeNode
                                    curFileNode = New TreeNode(f.Name)
                                    curFileNode.ForeColor = Color.Green
                                    '   -Set example file node tag
                                    curFileNode.Tag = "EXAMPLE_SOURCE_" & f.FullName
                                    curFileNode.ToolTipText = "Click here to view this source without opening a sketch project"
                                    curNodeChild1.Nodes.Add(curFileNode)
                                End If
                            Next
                        End If
                    Next
                Next
                ' Only the Examples root is expanded in this pass; category and grouping nodes
                ' stay collapsed.
                nodeParent.Expand()
            End If
        Next

        '   -Create arrays
        folderLabels = New String() {"Library Examples"}
        ' The second pass reads its two folders from SketchBase, not from the mcuApplication
        ' field, and puts both under a single Library Examples node.
        Paths = New List(Of String)
        Paths.Add(SketchBase.getCoreLibrariesFolder.FullName)
        Paths.Add(SketchBase.CurrentMCUApplication.getSketchbookLibrariesFolder.FullName)


        nodeParent = New TreeNode(folderLabels(0))
        listBoxExamples.Nodes.Add(nodeParent)
        ' Sets the default text color for the whole tree; nodes that were given explicit colors
        ' keep them.
        listBoxExamples.ForeColor = Color.DarkGray

        '   -Loop for each folder
        For i As Integer = 0 To Paths.Count - 1
            Dim FolderPath As String = Paths(i)
            Dim d As DirectoryInfo = New DirectoryInfo(FolderPath)

            '   -Only continue if folder exists
            If d.Exists Then

                'walk the example tree
                For Each exDir As DirectoryInfo In d.GetDirectories()
                    '   -Try locate the example
                    Dim l As DirectoryInfo = New DirectoryInfo(exDir.FullName & "\Examples")

                    ' A library without an Examples folder, or whose Examples folder has no
                    ' subfolders, adds no node at all.
                    If l.Exists Then
                        If l.GetDirectories.Length = 0 Then
                            Continue For
                        End If
                        Dim curNode1 As TreeNode
                        curNode1 = New TreeNode(exDir.Name)
                        curNode1.ForeColor = Color.Black
                        nodeParent.Nodes.Add(curNode1)

                        For Each exDirChild1 As DirectoryInfo In l.GetDirectories()
                            If exDirChild1.GetFiles.Length = 0 Then
                                Dim curNodeChild1 As TreeNode
                                curNodeChild1 = New TreeNode(exDirChild1.Name)
                                curNode1.Nodes.Add(curNodeChild1)

                                'if there is a 3rd level of subfolders with no example files then add it to the tree
                                For Each exDirChild2 As DirectoryInfo In exDirChild1.GetDirectories()
                                    If exDirChild2.GetFiles.Length = 0 Then
                                        Dim curNodeChild2 As TreeNode
                                        curNodeChild2 = New TreeNode(exDirChild2.Name)
                                        curNodeChild1.Nodes.Add(curNodeChild2)

                                        'if there is a 4th level of subfolders with no example files then add it to the tree
                                        For Each exDirChild3 As DirectoryInfo In exDirChild2.GetDirectories()
                                            Dim curNodeChild3 As TreeNode
                                            curNodeChild3 = New TreeNode(exDirChild3.Name)
                                            curNodeChild2.Nodes.Add(curNodeChild3)

                                            '   -Set example folder node tag
                                            curNodeChild3.Tag = "EXAMPLE_FOLDER_" & exDirChild3.FullName
                                            curNodeChild3.ForeColor = Color.Blue
                                            curNodeChild3.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & _
                                                "Alternatively, expand this item for simple source views"
                                            For Each f As FileInfo In exDirChild3.GetFiles
                                                If Array.IndexOf(codeFileExtensions, f.Extension.ToLower) <> -1 Then
                                                    Dim curFileNode As TreeNode
                                                    curFileNode = New TreeNode(f.Name)
                                                    curFileNode.ForeColor = Color.Green
                                                    '   -Set example file node tag
                                                    curFileNode.Tag = "EXAMPLE_SOURCE_" & f.FullName
                                                    curFileNode.ToolTipText = "Click here to view this source without opening a sketch project"
                                                    curNodeChild3.Nodes.Add(curFileNode)
                                                End If
                                            Next
                                        Next
                                        ' Unlike the first pass, grouping nodes at this level are
                                        ' expanded.
                                        curNodeChild2.Expand()

                                    Else
                                        Dim curNodeChild2 As TreeNode
                                        curNodeChild2 = New TreeNode(exDirChild2.Name)
                                        curNodeChild1.Nodes.Add(curNodeChild2)

                                        '   -Set example folder node tag
                                        curNodeChild2.Tag = "EXAMPLE_FOLDER_" & exDirChild2.FullName
                                        curNodeChild2.ForeColor = Color.Blue
                                        curNodeChild2.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & _
                                            "Alternatively, expand this item for simple source views"
                                        For Each f As FileInfo In exDirChild2.GetFiles
                                            If Array.IndexOf(codeFileExtensions, f.Extension.ToLower) <> -1 Then
                                                Dim curFileNode As TreeNode
                                                curFileNode = New TreeNode(f.Name)
                                                curFileNode.ForeColor = Color.Green
                                                '   -Set example file node tag
                                                curFileNode.Tag = "EXAMPLE_SOURCE_" & f.FullName
                                                curFileNode.ToolTipText = "Click here to view this source without opening a sketch project"
                                                curNodeChild2.Nodes.Add(curFileNode)
                                            End If
                                        Next
                                    End If
                                Next
                            Else
                                Dim curNodeChild1 As TreeNode
                                curNodeChild1 = New TreeNode(exDirChild1.Name)
                                curNode1.Nodes.Add(curNodeChild1)

                                '   -Set example folder node tag
                                curNodeChild1.Tag = "EXAMPLE_FOLDER_" & exDirChild1.FullName
                                curNodeChild1.ForeColor = Color.Blue
                                curNodeChild1.ToolTipText = "Click here to open or create a project using this example" & vbCrLf & _
                                    "Alternatively, expand this item for simple source views"
                                '   -Loop all files only adding the relevant ones
                                For Each f As FileInfo In exDirChild1.GetFiles
                                    If Array.IndexOf(codeFileExtensions, f.Extension.ToLower) <> -1 Then
                                        Dim curFileNode As TreeNode
                                        curFileNode = New TreeNode(f.Name)
                                        curFileNode.ForeColor = Color.Green
                                        '   -Set example file node tag
                                        curFileNode.Tag = "EXAMPLE_SOURCE_" & f.FullName
                                        curFileNode.ToolTipText = "Click here to view this source without opening a sketch project"
                                        curNodeChild1.Nodes.Add(curFileNode)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' Runs once for each library folder that exists; expanding the already-expanded
                ' node again changes nothing.
                nodeParent.Expand()
            End If
        Next

        ' Tree styling and focus are applied after both passes, so they apply even when neither
        ' folder exists.
        listBoxExamples.BorderStyle = BorderStyle.None
        listBoxExamples.HotTracking = True
        listBoxExamples.Focus()

    End Sub
    ''' <summary>
    ''' Set once the Installed view is built; RefreshAll clears it.
    ''' </summary>
    Dim platformBuilt As Boolean
    '   -Rebuild platform details
    Friend Sub BuildPlatform()
        ' Delegates the whole view to the wrapper UI and runs at most once until RefreshAll clears
        ' the flag.
        If platformBuilt Then Return
        platformBuilt = True

        listBoxPlatformUI.initUI(mcuApplication)

    End Sub
    ''' <summary>
    ''' Never cleared in this class, so the boards manager is initialised only once per instance.
    ''' </summary>
    Dim boardsManagerBuilt As Boolean
    '   -Rebuild boards manager details
    Friend Sub BuildBoardsManager()
        ' Reached only when the boards page exists, since otherwise its Tag never matches in
        ' doTabSelected.
        If boardsManagerBuilt Then Return
        boardsManagerBuilt = True
        ListBoxBoardsManager.initContributionManagerUI(mcuApplication)

        ListBoxBoardsManager.ForeColor = Color.Gray
        ListBoxBoardsManager.Focus()

    End Sub
    ''' <summary>
    ''' Never cleared in this class, so the library manager is initialised only once per instance.
    ''' </summary>
    Dim libManagerBuilt As Boolean
    '   -Rebuild lib MANAGER details
    Friend Sub BuildLibsManager()
        ' Reached only when the library page exists; same guard rule as the boards manager.
        If libManagerBuilt Then Return
        libManagerBuilt = True

        ListBoxLibsManager.initLibraryManagerUI(mcuApplication)
        ListBoxLibsManager.ForeColor = Color.Gray
        ListBoxLibsManager.Focus()

    End Sub
    ''' <summary>
    ''' Set once the help tree is built; RefreshAll clears it.
    ''' </summary>
    Dim helpBuilt As Boolean
    '   -Rebuild help reference
    Friend Sub BuildHelp()
        ' The reference folder defaults to IdePath\reference. A non-empty help.reference.path
        ' setting replaces that relative part, so a setting of docs\ref gives IdePath\docs\ref.
        If helpBuilt Then Return
        helpBuilt = True

        listBoxHelp.Nodes.Clear()
        listBoxHelp.ForeColor = Color.Gray

        '   -Try locate the reference
        Dim helpPathString As String = mcuApplication.IdePath & "\reference"

        ' The setting is read twice, once to test it and once to build the path.
        If Not String.IsNullOrEmpty(mcuApplication.get("help.reference.path")) Then
            helpPathString = mcuApplication.IdePath & Path.DirectorySeparatorChar & mcuApplication.get("help.reference.path")
        End If

        Dim d As DirectoryInfo = New DirectoryInfo(helpPathString)

        '-- Arduino Reference
        Dim pnlReference As New TreeNode("Reference")
        ' The Reference node is added even when its folder is missing, so the tree always has a
        ' node to select at the end.
        listBoxHelp.Nodes.Add(pnlReference)

        If d.Exists() Then
            ' Only .html files directly in the folder are listed. Each Tag holds the full path
            ' that listBoxHelp_OnNodeClick opens.
            For Each helpFile As FileInfo In d.GetFiles("*.html")
                Dim curChildNode As New TreeNode(helpFile.Name)
                curChildNode.ForeColor = Color.Blue
                curChildNode.Tag = helpFile.FullName
                pnlReference.Nodes.Add(curChildNode)
            Next
        End If

        '-- AVR libc
        d = New DirectoryInfo(SketchBase.getHardwarePath & "\tools\avr\doc\avr-libc\avr-libc-user-manual")
        If d.Exists() Then
            Dim pnlLib As New TreeNode("avr libc")
            listBoxHelp.Nodes.Add(pnlLib)
            For Each helpFile As FileInfo In d.GetFiles("*.html")
                Dim curChildNode As New TreeNode(helpFile.Name)
                curChildNode.ForeColor = Color.BlueViolet
                curChildNode.Tag = helpFile.FullName
                pnlLib.Nodes.Add(curChildNode)
            Next
        End If

        '-- GCC
        d = New DirectoryInfo(SketchBase.getHardwarePath & "\tools\avr\doc\gcc\HTML\gcc-4.3.2")
        If d.Exists() Then
            Dim pnlGcc As New TreeNode("gcc")
            listBoxHelp.Nodes.Add(pnlGcc)
            ' This section is grouped one level deep by subfolder, so .html files lying directly
            ' in its root folder are not listed.
            For Each helpSubPnl As DirectoryInfo In d.GetDirectories()
                Dim pnlGccChild As New TreeNode(helpSubPnl.Name)
                pnlGcc.Nodes.Add(pnlGccChild)
                For Each helpFile As FileInfo In helpSubPnl.GetFiles("*.html")
                    Dim curChildNode As New TreeNode(helpFile.Name)
                    curChildNode.ForeColor = Color.BlueViolet
                    curChildNode.Tag = helpFile.FullName
                    pnlGccChild.Nodes.Add(curChildNode)
                Next
            Next
            pnlGcc.Expand()
        End If

        ' Selects and expands Reference so the tree opens on it, whichever optional sections were
        ' added.
        listBoxHelp.SelectedNode = pnlReference
        pnlReference.Expand()
        listBoxHelp.BorderStyle = BorderStyle.None
        listBoxHelp.HotTracking = True
        listBoxHelp.Focus()
    End Sub

    ''' <summary>
    ''' Ignores clicks left or right of the node's text bounds, such as on the expand glyph, so only
    ''' the label acts. A tagged file node is opened by the shell with the default handler for its
    ''' type; untagged section nodes do nothing here.
    ''' </summary>
    Private Sub listBoxHelp_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxHelp.NodeMouseClick
        If e.X < e.Node.Bounds.X Then
            Return
        ElseIf e.X > (e.Node.Bounds.X + e.Node.Bounds.Width) Then
            Return
        End If

        If Not e.Node.Tag Is Nothing Then
            ' Using disposes only the Process object after Start; the program that was launched
            ' keeps running.
            Using myProcess As New Process()
            myProcess.StartInfo.FileName = CStr(e.Node.Tag)
            myProcess.StartInfo.UseShellExecute = True
            myProcess.Start()
            End Using
        End If
    End Sub

    Private Sub listBoxHelp_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles listBoxHelp.AfterSelect

    End Sub


    ''' <summary>
    ''' Uses the same label-bounds filter as the help tree, then dispatches on the Tag prefix.
    ''' EXAMPLE_SOURCE_ opens one file in the editor, EXAMPLE_FOLDER_ offers choices for the whole
    ''' example, and untagged grouping nodes just expand.
    ''' </summary>
    Private Sub listBoxExamples_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxExamples.NodeMouseClick
        If e.X < e.Node.Bounds.X Then
            Return
        ElseIf e.X > (e.Node.Bounds.X + e.Node.Bounds.Width) Then
            Return
        End If

        If Not e.Node.Tag Is Nothing Then
            '   -Get tag
            Dim tagStr As String = e.Node.Tag.ToString

            '   -Is this a example file or folder
            If tagStr.IndexOf("EXAMPLE_SOURCE_") = 0 Then
                '   -It is an example source file, so a path
                tagStr = tagStr.Replace("EXAMPLE_SOURCE_", "")

                ' SilentFileOpen is raised only around the open and reset in Finally even on
                ' failure. The path is quoted so a path with spaces reaches File.OpenFile as one
                ' argument.
                Try
                    appObject.SilentFileOpen = True
                    '   -Open a file
                    appObject.AppObject.ExecuteCommand("File.OpenFile", """" & tagStr & """")
                    '   -Activate parent form (appOibject.ActiveWindow)
                    parentExplorer.ParentWindow.Activate()
                Catch ex As Exception
                    MsgBox("Unable to open " + tagStr + vbCrLf + ex.Message, MsgBoxStyle.Information, "Sketch Tools")
                    Return
                Finally
                    appObject.SilentFileOpen = False
                End Try
            ElseIf tagStr.IndexOf("EXAMPLE_FOLDER_") = 0 Then
                '   -It must be an example folder, so a path
                tagStr = tagStr.Replace("EXAMPLE_FOLDER_", "")
                ' The folder name is both the project name and the expected master sketch name.
                Dim ex As New DirectoryInfo(tagStr)

                ' Stops if the solution already holds a project with this folder's name.
                Dim p As EnvDTE.Project = appObject.IsProjectNameOpen(ex.Name)

                '   -If already open, tell the user
                If Not p Is Nothing Then
                    MsgBox("A project of this name is already contained within the current solution", MsgBoxStyle.Information, "Sketch Tools")
                    Return
                End If

                Dim showDlg As New AddinDialogs
                ' Cancel stops. ButtonCustomBase copies the example into the sketchbook and opens
                ' it, ButtonCustomBase - 1 opens it in place, and ButtonCustomBase + 1 expands the
                ' node. Any other result does nothing.
                Dim response As Global.Visual.Micro.vTaskDialog.Forms.VDialogResult = showDlg.OpenExampleShowChoicesDialog(ex.Name, ex.FullName)
                If response = Global.Visual.Micro.vTaskDialog.Forms.VDialogResult.Cancel Then
                    Return
                ElseIf response = Global.Visual.Micro.vTaskDialog.Forms.VDialogResult.ButtonCustomBase Then
                    ' The copy goes to the sketchbook's My Examples folder; a folder named Demo
                    ' becomes Sketchbook\My Examples\Demo.
                    Dim newFolder As New DirectoryInfo(SketchBase.CurrentMCUApplication.getSketchbookFolder.FullName & "\My Examples\" & ex.Name)

                    ' An existing target is never overwritten. The user may open it instead, and
                    ' answering No leaves without any change.
                    If newFolder.Exists Then
                        'try to open it
                        If Global.Visual.Micro.vTaskDialog.Forms.VDialog.Show("A sketch or folder with this name already exists. Would you like to try to open it?", "Sketch Tools", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                            ' The master file must be named after the folder, trying .ino first
                            ' and then .pde.
                            Dim exFileInfo As New FileInfo(newFolder.FullName + "\" + ex.Name + ".ino")
                            If Not exFileInfo.Exists Then exFileInfo = New FileInfo(newFolder.FullName + "\" + ex.Name + ".pde")
                            If Not exFileInfo.Exists Then
                                MsgBox("Unable to open this example because a master sketch file can not be found" + vbCrLf + "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Sketch Tools unable to open example")
                                Return
                            End If

                            '   -Open the file
                            Try
                                appObject.SilentFileOpen = True
                                ' Errors while opening the existing copy are swallowed here,
                                ' unlike the open-in-place branch, which reports them.
                                appObject.OpenOrCreateSketch(exFileInfo.FullName)
                            Catch ex2 As Exception
                            Finally
                                appObject.SilentFileOpen = False
                            End Try
                            Return
                        End If
                    Else
                        Try
                            ' Create also makes the My Examples folder if it is missing. Only code
                            ' files lying directly in the example folder are copied; its
                            ' subfolders are not.
                            newFolder.Create()

                            Dim startupFilePath As String = ""

                            For Each fSource As FileInfo In ex.GetFiles()
                                If Array.IndexOf(codeFileExtensions, fSource.Extension.ToLower) <> -1 Then
                                    Dim newFilePath As String = newFolder.FullName & "\" & fSource.Name
                                    File.Copy(fSource.FullName, newFilePath)
                                    ' Records the copied master file, such as Demo.ino or Demo.pde
                                    ' for a folder named Demo.
                                    If fSource.Name = ex.Name & ".ino" _
                                        Or fSource.Name = ex.Name & ".pde" Then
                                        startupFilePath = newFilePath
                                    End If
                                End If
                            Next

                            ' The new folder and its copied sources stay on disk even though
                            ' nothing is opened.
                            If startupFilePath = "" Then
                                MsgBox("A folder has been created with the example source but a master sketch file can not be found" + vbCrLf + "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Sketch Tools unable to open example")
                                Return
                            End If

                            '   -Open the file
                            Try
                                appObject.SilentFileOpen = True
                                appObject.OpenOrCreateSketch(startupFilePath)
                            Catch ex2 As Exception
                            Finally
                                appObject.SilentFileOpen = False
                            End Try
                            Return
                        Catch ex2 As Exception
                            ' Failing to create the folder or copy a file ends here, and any files
                            ' already copied stay in place.
                            MsgBox("Unable to create sketch " + newFolder.FullName + vbCrLf + ex2.Message, MsgBoxStyle.Information, "Sketch Tools")
                        End Try
                    End If
                ElseIf response = Global.Visual.Micro.vTaskDialog.Forms.VDialogResult.ButtonCustomBase - 1 Then
                    ' Opens the example from its own folder, using the same .ino-then-.pde rule
                    ' for the master file.
                    Dim exFileInfo As New FileInfo(ex.FullName + "\" + ex.Name + ".ino")
                    If Not exFileInfo.Exists Then exFileInfo = New FileInfo(ex.FullName + "\" + ex.Name + ".pde")
                    If Not exFileInfo.Exists Then
                        MsgBox("Unable to open this example because a master sketch file can not be found" + vbCrLf + "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Sketch Tools unable to open example")
                        Return
                    End If

                    '   -Open the file
                    Try
                        appObject.SilentFileOpen = True
                        appObject.OpenOrCreateSketch(exFileInfo.FullName)
                    Catch ex2 As Exception
                        MsgBox("Unable to open sketch " + exFileInfo.FullName + vbCrLf + ex2.Message, MsgBoxStyle.Information, "Sketch Tools")
                    Finally
                        appObject.SilentFileOpen = False
                    End Try
                    Return
                ElseIf response = Global.Visual.Micro.vTaskDialog.Forms.VDialogResult.ButtonCustomBase + 1 Then
                    ' Lets the user browse the example's source nodes instead of opening a
                    ' project.
                    e.Node.Expand()

                    Return
                End If
            End If
        Else
            ' Untagged nodes are category or grouping nodes, so a label click just expands them.
            e.Node.Expand()
            Return
        End If

    End Sub

    Friend Sub tabC_DoSearch(ByVal searchText As Object)

    End Sub


    ''' <summary>
    ''' Builds and focuses the newly chosen tab; only the Selected action is passed on.
    ''' </summary>
    Private Sub tabC_Selected(ByVal sender As Object, ByVal e As TabControlEventArgs) Handles tabC.Selected
        If e.Action = TabControlAction.Selected Then
            doTabSelected(e.TabPageIndex)
        End If
    End Sub

    ''' <summary>
    ''' Records the index in the parent explorer, then dispatches on the page's Tag object. This
    ''' works whichever optional pages exist. Each Build call does nothing after the first until its
    ''' flag is cleared. Any exception is swallowed, and the tab keeps whatever was built before the
    ''' throw.
    ''' </summary>
    Private Sub doTabSelected(ByVal tabPageIndex As Integer)
        Try
            HasDrawn = True
            parentExplorer.SelectedTabIndex = tabPageIndex
            StopNodeSelectAction = True
            ' An index outside the page range throws here and is caught below, so nothing is
            ' built.
            Dim tabTag As Object = tabC.TabPages(tabPageIndex).Tag
            If tabTag.Equals(listBoxPlatform) Then
                BuildPlatform()
                listBoxPlatform.Select()
                listBoxPlatform.Focus()
            ElseIf tabTag.Equals(listBoxHelp) Then
                BuildHelp()
                listBoxHelp.Select()
                listBoxHelp.Focus()
            ElseIf tabTag.Equals(listBoxExamples) Then
                BuildExamples()
                listBoxExamples.Select()
                listBoxExamples.Focus()
            ElseIf tabTag.Equals(ListBoxBoardsManager) Then
                BuildBoardsManager()
                ListBoxBoardsManager.Select()
                ListBoxBoardsManager.Focus()
            ElseIf tabTag.Equals(ListBoxLibsManager) Then
                BuildLibsManager()
                ListBoxLibsManager.Select()
                ListBoxLibsManager.Focus()
            ElseIf tabTag.Equals(listBoxWebSearch) Then
                Try
                    Dim Url As String = "http://www.vendor.example/WinAppResources/ReferenceWebSearchArduino.html"
                    ' Navigates only on first display; later selections keep the current page,
                    ' including any browsing the user has done.
                    If (listBoxWebSearch.Url Is Nothing) Then listBoxWebSearch.Navigate(Url)
                    listBoxWebSearch.Select()
                    listBoxWebSearch.Focus()
                Catch ex As Exception

                End Try
            ElseIf tabTag.Equals(listBoxWhatsNew) Then
                ' Loads once in the same way as the search page, but without its own Try, so a
                ' failure falls to the outer Catch.
                Dim Url As String = "http://www.vendor.example/WinAppResources/WhatsNew.html"
                If (listBoxWhatsNew.Url Is Nothing) Then listBoxWhatsNew.Navigate(Url)
                listBoxWhatsNew.Select()
                listBoxWhatsNew.Focus()
            End If

        Catch ex As Exception
        Finally
            StopNodeSelectAction = False
        End Try
    End Sub

    ''' <summary>
    ''' Cancels every selection in the platform tree, so no node is ever highlighted and clicks act
    ''' only through NodeMouseClick.
    ''' </summary>
    Private Sub listBoxPlatform_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles listBoxPlatform.BeforeSelect
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Clicks on the expand glyph are ignored. A SketchLibrary tag adds that library's folder to
    ''' the active sketch, and a Board tag makes that board current. Other tags and untagged nodes
    ''' do nothing, and any exception is shown in a message box.
    ''' </summary>
    Private Sub listBoxPlatform_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxPlatform.NodeMouseClick
        Try
            ' hit is typed Object, so its Location property is resolved late-bound at run time.
            Dim hit As Object = e.Node.TreeView.HitTest(e.Location)
            If hit.Location = TreeViewHitTestLocations.PlusMinus Then
                Return
            End If
            If Not e.Node.Tag Is Nothing Then
                If TypeOf (e.Node.Tag) Is SketchLibrary Then
                    Dim l As SketchLibrary = DirectCast(e.Node.Tag, SketchLibrary)
                    parentExplorer.AppObject.UIAddLibraryToActiveSketchByName(l.getFolder.FullName, True)

                ElseIf TypeOf (e.Node.Tag) Is Board Then
                    Dim b As Board = DirectCast(e.Node.Tag, Board)
                    ' Makes the clicked board the current board. Errors from either action are
                    ' reported to the user.
                    parentExplorer.AppObject.ExecCmdIdeAndBoardSelected(DirectCast(e.Node.Tag, Board))
                End If
                Return
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Sketch Tools")
        End Try
    End Sub


End Class
