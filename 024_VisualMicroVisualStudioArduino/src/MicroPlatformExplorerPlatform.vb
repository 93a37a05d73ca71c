' Builds a five-tab explorer panel for one microcontroller IDE installation: three tree views list
' packages, platforms, boards and libraries, the HTML reference files, and the example sketches,
' and two embedded browsers show fixed web pages. Each tree is filled only when its tab is first
' selected, guarded by a built flag; RefreshAll clears those flags, so trees rebuild on their next
' selection. Node Tag strings tell the click handlers what to do: a help node holds a file path
' opened through the shell, and an example node holds EXAMPLE_SOURCE_ or EXAMPLE_FOLDER_ plus a
' path, which opens a file in the host or copies and opens a sketch. The constructor runs InitUI
' before any build, because every build method uses the controls InitUI creates. All of it is
' compiled only when VSADDIN is defined.
#If VSADDIN Then
Imports System.IO
Imports EnvDTE
Imports System.Windows.Forms
Imports processing.app
Imports System.Runtime.InteropServices
Imports Visual.Micro.vTaskDialog
Imports Visual.Micro.vTaskDialog.Forms


Public Class MicroPlatformExplorerPlatform

    ''' <summary>
    ''' Entries are lowercase with a leading dot so they match FileInfo.Extension after ToLower. The
    ''' list filters the IDE example sources shown in the tree and also chooses which files are
    ''' copied into a new sketch folder.
    ''' </summary>
    Private codeFileExtensions() As String = New String() {".ino", ".pde", ".cpp", ".c", ".h", ".s"}

    Private Const CoreCaption As String = "Core"

#Region "Private objects"


    ''' <summary>
    ''' These controls are declared WithEvents so the Handles clauses below bind to them. They stay
    ''' Nothing until InitUI creates them.
    ''' </summary>
    Private WithEvents listBoxPlatform As TreeView
    Private WithEvents listBoxHelp As TreeView
    Private WithEvents listBoxExamples As TreeView
    Private WithEvents tabC As TabControl
    Private WithEvents listBoxWebSearch As WebBrowser
    Private WithEvents listBoxWhatsNew As WebBrowser
    ''' <summary>
    ''' Host container supplied by the caller; InitUI docks the tab control inside it.
    ''' </summary>
    Private UI As System.Windows.Forms.Control

#End Region

    ''' <summary>
    ''' Host add-in object used to run host commands, open or create sketches, and toggle
    ''' SilentFileOpen around each open.
    ''' </summary>
    Private appObject As AddInApp = Nothing
    Friend PlatformName As String
    Private parentExplorer As MicroPlatformExplorer
    ''' <summary>
    ''' Set True only while doTabSelected runs; its Finally block restores False even when a build
    ''' throws.
    ''' </summary>
    Private StopNodeSelectAction As Boolean = False
    Private mcuApplication As processing.app.MCUApplication
    ''' <summary>
    ''' When True, BuildPlatform also lists each platform's hardware subfolders and core folders.
    ''' RefreshAll turns it off, and a click on a node tagged
    ''' PACKAGE_PLATFORM_HARDWARE_SHOW_ADVANCED turns it on.
    ''' </summary>
    Private platformAdvanced As Boolean = False
    ''' <summary>
    ''' Each built flag makes its Build method return at once until RefreshAll or the advanced click
    ''' clears it.
    ''' </summary>
    Private platformBuilt As Boolean
    Private helpBuilt As Boolean
    Private examplesBuilt As Boolean


    ''' <summary>
    ''' The values must equal the tab page indexes in the order InitUI adds the pages. Reordering
    ''' the pages without changing these values would send a tab to the wrong build.
    ''' </summary>
    Private Enum PlatformTabTypeNames
        TAB_PLATFORM_PACKAGES = 0
        TAB_PLATFORM_HELP = 1
        TAB_PLATFORM_EXAMPLES = 2
        TAB_PLATFORM_WEB_SEARCH = 3
        TAB_VM_WHATS_NEW = 4
    End Enum

    ''' <summary>
    ''' All fields are assigned before InitUI because InitUI reads mcuApplication for the first
    ''' tab's tooltip. The panel then starts hidden, with the first tab built.
    ''' </summary>
    Public Sub New(sender As MicroPlatformExplorer, _AppObject As AddInApp, oContainer As System.Windows.Forms.Control, _
                   _platformName As String, lmcuApplication As processing.app.MCUApplication)
        parentExplorer = sender
        appObject = _AppObject
        UI = oContainer
        PlatformName = _platformName
        mcuApplication = lmcuApplication
        InitUI()
        Hide()
        tabC.SelectedIndex = 0
        ' Calling doTabSelected directly builds the first tree now instead of relying on a
        ' Selected event from setting the index.
        doTabSelected(tabC.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Show and Hide are safe to call before InitUI because both check tabC for Nothing.
    ''' </summary>
    Sub Show()
        If Not tabC Is Nothing Then tabC.Visible = True
    End Sub

    Sub Hide()
        If Not tabC Is Nothing Then tabC.Visible = False
    End Sub

    ''' <summary>
    ''' Pages are added in the order Ide, Reference, Examples, Search www, What's new. The numeric
    ''' TabPages indexes used below depend on that order.
    ''' </summary>
    Private Sub InitUI()

        tabC = New TabControl
        tabC.ShowToolTips = True
        UI.Controls.Add(tabC)
        tabC.Dock = DockStyle.Fill
        tabC.TabPages.Add("Ide")


        listBoxPlatform = New TreeView
        listBoxPlatform.Dock = DockStyle.Fill

        ' The first tab's tooltip lists the application caption, the IDE path and the sketchbook
        ' folder, one per line.
        Dim toolText = New StringWriter
        toolText.WriteLine("Explore " & mcuApplication.getCaption & " Configuration (read-only)")
        toolText.WriteLine()
        toolText.WriteLine("Ide: " & mcuApplication.IdePath)
        toolText.WriteLine("Sketchbook: " & mcuApplication.getSketchbookFolder.FullName)
        tabC.TabPages(0).ToolTipText = toolText.ToString

        tabC.TabPages(0).Controls.Add(listBoxPlatform)

        tabC.TabPages.Add("Reference")
        listBoxHelp = New TreeView
        listBoxHelp.Dock = DockStyle.Fill


        tabC.TabPages(1).Controls.Add(listBoxHelp)

        tabC.TabPages.Add("Examples")
        listBoxExamples = New TreeView
        listBoxExamples.Dock = DockStyle.Fill
        tabC.TabPages(2).Controls.Add(listBoxExamples)


        tabC.TabPages.Add("Search www")
        tabC.TabPages(3).ToolTipText = "Custom search arduino.cc and sketchtools.example"
        listBoxWebSearch = New WebBrowser

        ' Script error dialogs and the browser context menu are turned off on both embedded
        ' browsers.
        listBoxWebSearch.ScriptErrorsSuppressed = True
        listBoxWebSearch.IsWebBrowserContextMenuEnabled = False

        listBoxWebSearch.Dock = DockStyle.Fill
        tabC.TabPages(3).Controls.Add(listBoxWebSearch)

        tabC.TabPages.Add("What's new")
        tabC.TabPages(4).ToolTipText = "See what's new at www.sketchtools.example"
        listBoxWhatsNew = New WebBrowser

        listBoxWhatsNew.ScriptErrorsSuppressed = True
        listBoxWhatsNew.IsWebBrowserContextMenuEnabled = False

        listBoxWhatsNew.Dock = DockStyle.Fill
        tabC.TabPages(4).Controls.Add(listBoxWhatsNew)


    End Sub


#Region "Refresh"

    ''' <summary>
    ''' Only the tab that is showing is rebuilt now; the others rebuild when next selected. Advanced
    ''' platform mode is also switched back off.
    ''' </summary>
    Friend Sub RefreshAll()
        examplesBuilt = False
        helpBuilt = False
        platformBuilt = False
        platformAdvanced = False

        doTabSelected(tabC.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Makes two root groups. Under "Examples", the tree is category folder, then example folder,
    ''' then source file. For example, IDE\examples\Cat\Ex\Ex.ino gives Examples &gt; Cat &gt; Ex
    ''' (tag EXAMPLE_FOLDER_ plus the Ex path) &gt; Ex.ino (tag EXAMPLE_SOURCE_ plus the file path).
    ''' </summary>
    Friend Sub BuildExamples()
        If examplesBuilt Then Exit Sub
        examplesBuilt = True
        Me.listBoxExamples.Nodes.Clear()
        Me.listBoxExamples.ShowNodeToolTips = True
        ' do arduino std examples

        Dim tabNames() As String = {"Examples"}
        ' tabNames and tabFolders are parallel: entry i of one pairs with entry i of the other, so
        ' any added folder needs a matching name.
        Dim tabFolders As New List(Of String)
        tabFolders.Add(mcuApplication.IdePath & "\examples")
        For i As Integer = 0 To tabFolders.Count - 1
            Dim nodeRoot As New TreeNode(tabNames(i))

            Me.listBoxExamples.Nodes.Add(nodeRoot)
            Dim arduinoStdExamplesFolder As New DirectoryInfo(tabFolders(i))
            ' A missing folder still leaves its root node in the tree, with no children.
            If Not arduinoStdExamplesFolder.Exists Then Continue For
            For Each folder As DirectoryInfo In arduinoStdExamplesFolder.GetDirectories()
                Dim node As New TreeNode(folder.Name)
                node.ForeColor = Drawing.Color.Black
                nodeRoot.Nodes.Add(node)

                For Each subfolder As DirectoryInfo In folder.GetDirectories
                    Dim subNode As New TreeNode(subfolder.Name)
                    node.Nodes.Add(subNode)
                    subNode.Tag = "EXAMPLE_FOLDER_" & subfolder.FullName
                    subNode.ForeColor = Drawing.Color.Blue
                    subNode.ToolTipText = "Click here to open or create a project using this example" & _
                        vbCrLf & "Alternatively, expand this item for simple source views"
                    For Each file As FileInfo In subfolder.GetFiles
                        ' For example, Ex.INO gives ".ino" and is listed, while notes.txt gives
                        ' ".txt" and is skipped.
                        If Array.IndexOf(codeFileExtensions, file.Extension.ToLower) <> -1 Then
                            Dim subNode1 As New TreeNode(file.Name)
                            subNode1.ForeColor = Drawing.Color.Green
                            subNode1.Tag = "EXAMPLE_SOURCE_" & file.FullName
                            subNode1.ToolTipText = "Click here to view this source without opening a sketch project"
                            subNode.Nodes.Add(subNode1)
                        End If
                    Next
                Next
            Next
            nodeRoot.Expand()
        Next

        ' do Library examples

        tabNames = {"Library Examples"}
        ' Examples from the core libraries folder and from the sketchbook libraries all go under
        ' one "Library Examples" root. A library is shown only when it has an Examples folder that
        ' holds at least one subfolder.
        tabFolders = New List(Of String)
        tabFolders.Add(processing.app.SketchBase.getCoreLibrariesFolder().FullName)
        tabFolders.Add(processing.app.SketchBase.Preferences.getSketchbookLibrariesPath())

        Dim rootNode As New TreeNode(tabNames(0))
        Me.listBoxExamples.Nodes.Add(rootNode)
        ' Setting the tree's ForeColor only affects nodes without their own color, such as the
        ' root and category nodes.
        Me.listBoxExamples.ForeColor = Drawing.Color.DarkGray
        For i As Integer = 0 To tabFolders.Count - 1
            Dim sLibraryFolderPath = tabFolders(i)
            Dim arduinoLibsFolder As New DirectoryInfo(sLibraryFolderPath)
            If Not arduinoLibsFolder.Exists Then Continue For
            For Each folder As DirectoryInfo In arduinoLibsFolder.GetDirectories()

                Dim folderLibraryExamples As New DirectoryInfo(folder.FullName & "\Examples")
                If Not folderLibraryExamples.Exists Then Continue For

                If folderLibraryExamples.GetDirectories().Length <> 0 Then
                    Dim libNode As New TreeNode(folder.Name)
                    rootNode.Nodes.Add(libNode)
                    libNode.ForeColor = Drawing.Color.Black
                    For Each example As DirectoryInfo In folderLibraryExamples.GetDirectories
                        Dim exam As New TreeNode
                        exam.Tag = "EXAMPLE_FOLDER_" & example.FullName
                        exam.ForeColor = Drawing.Color.Blue
                        exam.ToolTipText = "Click here to open or create a project using this example" & _
                        vbCrLf & "Alternatively, expand this item for simple source views"
                        libNode.Nodes.Add(exam)
                        exam.Text = example.Name
                        ' Unlike the IDE examples, every file in a library example folder is
                        ' listed, whatever its extension.
                        For Each file As FileInfo In example.GetFiles
                            Dim subNode1 As New TreeNode(file.Name)
                            subNode1.ForeColor = Drawing.Color.Green
                            subNode1.Tag = "EXAMPLE_SOURCE_" & file.FullName
                            subNode1.ToolTipText = "Click here to view this source without opening a sketch project"
                            exam.Nodes.Add(subNode1)
                        Next
                    Next
                End If
            Next
            rootNode.Expand()
        Next

        Me.listBoxExamples.BorderStyle = BorderStyle.None
        Me.listBoxExamples.HotTracking = True
        Me.listBoxExamples.Focus()
    End Sub

    ''' <summary>
    ''' The tree is root caption, then package, then platform, then boards and libraries. Packages
    ''' without boards are skipped. Every node has a colon-prefixed Tag naming its kind.
    ''' </summary>
    Friend Sub BuildPlatform()
        If platformBuilt Then Exit Sub
        platformBuilt = True

        Me.listBoxPlatform.Nodes.Clear()
        Me.listBoxPlatform.ForeColor = Drawing.Color.Gray

        Dim rn As New TreeNode(mcuApplication.getCaption & " - Packages")
        listBoxPlatform.Nodes.Add(rn)

        rn.Expand()


        For Each pk In mcuApplication.Packages.Values
            If pk.HasBoards = False Then Continue For
            Dim n As New TreeNode(pk.getName)
            n.ForeColor = Drawing.Color.Blue
            n.Tag = "APP_PACKAGE:" & pk.Name
            rn.Nodes.Add(n)
            For Each platform In pk.platforms

                Dim platformNode As TreeNode
                Dim platformText As String
                ' When a package has exactly one platform, the platform level is merged into the
                ' package node. With one platform, boards and libraries sit directly under the
                ' package; with two, each platform gets its own child node.
                If pk.platforms.Length = 1 Then
                    platformNode = n
                Else
                    platformNode = New TreeNode(platform.Name)
                    platformNode.ForeColor = Drawing.Color.DarkBlue
                    platformNode.Tag = "PACKAGE_PLATFORM:" & platform.getName
                    n.Nodes.Add(platformNode)
                End If

                ' Only in advanced mode: each hardware subfolder is listed, and the folder named
                ' "cores" (matched in any case) also lists the platform's core folders.
                If (platformAdvanced) Then
                    For Each hardwareFolder In platform.hardwareSubFolderNames
                        Dim hardwareFolderNode = New TreeNode(hardwareFolder)
                        hardwareFolderNode.ForeColor = Drawing.Color.Orange
                        hardwareFolderNode.Tag = "PACKAGE_PLATFORM_HARDWARE:" & hardwareFolder
                        platformNode.Nodes.Add(hardwareFolderNode)

                        If hardwareFolder.ToLower = "cores" Then

                            For Each coreFolder In platform.coreSubFolderNames
                                Dim code = New TreeNode(coreFolder)
                                code.ForeColor = Drawing.Color.DarkMagenta
                                code.Tag = "PACKAGE_PLATFORM_HARDWARE_CORE:" & coreFolder
                                hardwareFolderNode.Nodes.Add(code)
                            Next
                        End If
                    Next
                End If

                ' An empty boards caption falls back to "Platform Boards".
                Dim s As String = platform.BoardsMenuCaption
                If s = "" Then s = "Platform Boards"
                platformText = s
                Dim boards As New TreeNode(platformText)
                boards.Tag = "PACKAGE_PLATFORM_BOARDS"
                platformNode.Nodes.Add(boards)

                ' The board's "name" value is used both as the node text and as the suffix of its
                ' tag.
                For Each board In platform.getBoards.Values
                    Dim bv = board.[get]("name")
                    Dim bs = board.[get]("name")
                    Dim boar As New TreeNode(bs)
                    boar.ForeColor = Drawing.Color.Green
                    boar.Tag = "PACKAGE_PLATFORM_BOARD:" & bv
                    boards.Nodes.Add(boar)
                Next

                n.Expand()
                platformNode.Expand()
                boards.Expand()
                ' "Platform Libraries" has two children, "All" for the platform's sketch libraries
                ' and "User" for its user libraries. Libraries named VM_DBG are left out of both.
                Dim allLibs As New TreeNode("Platform Libraries")
                platformNode.Nodes.Add(allLibs)
                Dim rnn As New TreeNode("All")
                allLibs.Nodes.Add(rnn)
                For Each l In platform.SketchLibraries
                    If l.getName = "VM_DBG" Then Continue For
                    Dim libNode As New TreeNode(l.getName)
                    libNode.ForeColor = Drawing.Color.DarkMagenta
                    ' The tag carries the library name followed by " support:" and the value
                    ' returned by getEmail.
                    libNode.Tag = "PACKAGE_PLATFORM_HARDWARE_ALL_LIBS_LIB:" & l.getName & " support:" & l.getEmail
                    rnn.Nodes.Add(libNode)
                Next
                Dim uLibs As New TreeNode("User")
                allLibs.Nodes.Add(uLibs)
                For Each l In platform.getUserLibs
                    If l.getName = "VM_DBG" Then Continue For
                    Dim libNode As New TreeNode(l.getName)
                    libNode.ForeColor = Drawing.Color.DarkMagenta
                    libNode.Tag = "PACKAGE_PLATFORM_HARDWARE_ALL_LIBS_LIB:" & l.getName & " support:" & l.getEmail
                    uLibs.Nodes.Add(libNode)
                Next
            Next
        Next

        rn.Expand()
        ' Selects the root node after the build so the tree opens with a selection.
        listBoxPlatform.SelectedNode = listBoxPlatform.Nodes(0)
    End Sub

    ''' <summary>
    ''' Help node tags are bare full file paths with no prefix, which listBoxHelp_OnNodeClick passes
    ''' straight to Process.Start. Root and folder nodes have no tag.
    ''' </summary>
    Friend Sub BuildHelp()

        If helpBuilt Then Exit Sub
        helpBuilt = True
        Me.listBoxHelp.Nodes.Clear()
        Me.listBoxHelp.ForeColor = Drawing.Color.Gray

        ' Like the two folders below, this one is listed only if it exists; the root node is
        ' always added.
        Dim refDir As New DirectoryInfo(mcuApplication.IdePath & "\reference")

        Dim rootNodeh As New TreeNode("Reference")
        listBoxHelp.Nodes.Add(rootNodeh)


        If refDir.Exists Then
            For Each refFile In refDir.GetFiles("*.html")
                Dim refNode As New TreeNode(refFile.Name)
                refNode.ForeColor = Drawing.Color.Blue
                refNode.Tag = refFile.FullName
                rootNodeh.Nodes.Add(refNode)
            Next
        End If

        ' The avr-libc manual HTML files come from below the hardware path, listed in one flat
        ' group.
        refDir = New DirectoryInfo(processing.app.SketchBase.getHardwarePath & "\tools\avr\doc\avr-libc\avr-libc-user-manual")
        If refDir.Exists Then
            Dim rootNode As New TreeNode("avr libc")
            listBoxHelp.Nodes.Add(rootNode)


            For Each refFile In refDir.GetFiles("*.html")
                Dim refNode As New TreeNode(refFile.Name)
                refNode.ForeColor = Drawing.Color.BlueViolet
                refNode.Tag = refFile.FullName
                rootNode.Nodes.Add(refNode)
            Next
        End If

        ' Only one level of subfolders is read here: HTML files inside each subfolder are listed,
        ' and files placed directly in this folder are not.
        refDir = New DirectoryInfo(processing.app.SketchBase.getHardwarePath & "\tools\avr\doc\gcc\HTML\gcc-4.3.2")
        If refDir.Exists Then
            Dim rootNode As New TreeNode("gcc")
            listBoxHelp.Nodes.Add(rootNode)

            For Each folder In refDir.GetDirectories()
                Dim node As New TreeNode(folder.Name)
                rootNode.Nodes.Add(node)
                For Each refFile In folder.GetFiles("*.html")
                    Dim subNode1 As New TreeNode(refFile.Name)
                    subNode1.ForeColor = Drawing.Color.BlueViolet
                    subNode1.Tag = refFile.FullName
                    node.Nodes.Add(subNode1)
                Next
            Next

            rootNode.Expand()
        End If

        ' The "Reference" root is always selected and expanded, even when no reference files were
        ' found.
        listBoxHelp.SelectedNode = rootNodeh
        rootNodeh.Expand()
        listBoxHelp.BorderStyle = BorderStyle.None
        listBoxHelp.HotTracking = True
        listBoxHelp.Focus()
    End Sub

    ''' <summary>
    ''' NodeMouseClick also fires for clicks on the expand glyph and on empty row space. These
    ''' checks act only inside the label rectangle: with Bounds.X = 40 and Width = 80, clicks at X =
    ''' 30 or X = 130 are ignored, and clicks from 40 to 120 open the file.
    ''' </summary>
    Private Sub listBoxHelp_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxHelp.NodeMouseClick
        If e.X < e.Node.Bounds.X Then Return
        If e.X > e.Node.Bounds.X + e.Node.Bounds.Width Then Return
        If Not e.Node.Tag Is Nothing Then
            ' Process.Start opens the HTML path with its shell-associated program.
            Diagnostics.Process.Start(e.Node.Tag)
        End If
    End Sub

    Private Sub listBoxHelp_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles listBoxHelp.AfterSelect
    End Sub

    ''' <summary>
    ''' Dispatches on the tag prefix. A source node opens its one file in the host; a folder node
    ''' shows a choice dialog; an untagged category node just expands.
    ''' </summary>
    Private Sub listBoxExamples_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxExamples.NodeMouseClick
        If e.X < e.Node.Bounds.X Then Return
        If e.X > e.Node.Bounds.X + e.Node.Bounds.Width Then Return
        If Not e.Node.Tag Is Nothing Then
            Dim path As String = e.Node.Tag.ToString

            If path.IndexOf("EXAMPLE_SOURCE_") = 0 Then
                ' After the prefix is stripped, the rest of the tag is the full file path.
                path = path.Replace("EXAMPLE_SOURCE_", "")
                Try
                    ' SilentFileOpen stays set only for the open call and is reset in Finally even
                    ' if the open fails. Open errors are shown in a message box.
                    appObject.SilentFileOpen = True
                    ' The path is wrapped in double quotes so that a path with spaces reaches
                    ' File.OpenFile as a single argument.
                    appObject.AppObject.ExecuteCommand("File.OpenFile", """" + path + """")
                    ' After the open, the explorer's parent window is activated.
                    parentExplorer.ParentWindow.Activate()
                Catch ex As Exception
                    MsgBox("Unable to open " & path & vbCrLf & ex.Message, MsgBoxStyle.Information, "Sketch Tools")
                Finally
                    appObject.SilentFileOpen = False
                End Try

            ElseIf path.IndexOf("EXAMPLE_FOLDER_") = 0 Then
                path = path.Replace("EXAMPLE_FOLDER_", "")

                Dim folder As New DirectoryInfo(path)
                ' A project whose name matches the example folder name already in the solution
                ' blocks every choice before the dialog appears.
                Dim currentProject = appObject.IsProjectNameOpen(folder.Name)
                If Not currentProject Is Nothing Then
                    MsgBox("A project of this name is already contained within the current solution", MsgBoxStyle.Information, "Sketch Tools")
                    Exit Sub
                End If

                Dim Ad As New AddinDialogs
                ' The dialog result picks a branch below: Cancel, Continue (copy to the
                ' sketchbook), OpenInSolution (open in place) or Expander. Any other result does
                ' nothing.
                Dim t = Ad.OpenExampleShowChoicesDialog(folder.Name, folder.FullName)
                If t = Forms.VDialogResult.Cancel Then
                    ' do nothing
                    Exit Sub

                ElseIf t = Forms.VDialogResult.Continue Then
                    ' create sketch folder in sketchbook
                    ' copy all files to new folder
                    ' open sketch if of same name as folder

                    Dim shFolder As New DirectoryInfo(processing.app.SketchBase.Preferences.getSketchbookFolder.FullName & "\My Examples\" & folder.Name)
                    ' The copy goes to sketchbook\My Examples\<example name>. If that folder
                    ' exists and the user says Yes, the master file is looked up in the existing
                    ' copy. Answering No does nothing.
                    If shFolder.Exists Then
                        If VDialog.Show("A sketch or folder with this name already exists. Would you like to try to open it?", "Sketch Tools", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                            ' The master file is <folder name>.ino, or <folder name>.pde if no
                            ' .ino exists. For a folder named Ex, Ex.ino is tried first, then
                            ' Ex.pde.
                            Dim file As New FileInfo(shFolder.FullName & "\" & folder.Name & ".ino")
                            If Not file.Exists Then file = New FileInfo(shFolder.FullName & "\" & folder.Name & ".pde")
                            If Not file.Exists Then
                                MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & _
                                       "Tip: The sketch folder name and a sketch source file must match", _
                                    MsgBoxStyle.Information, "Sketch Tools unable to open example")
                                Exit Sub
                            End If
                            Try
                                appObject.SilentFileOpen = True
                                appObject.OpenOrCreateSketch(file.FullName)
                            Catch ex As Exception
                            Finally
                                appObject.SilentFileOpen = False
                            End Try
                            Exit Sub
                        End If
                    Else
                        Try
                            ' Only files with code extensions are copied into the new folder. For
                            ' a folder Ex holding Ex.ino and notes.txt, only Ex.ino is copied and
                            ' it becomes sketchPath. The name match is case-sensitive, so ex.ino
                            ' in folder Ex is copied but not chosen as the master.
                            shFolder.Create()
                            Dim sketchPath = ""
                            For Each file As FileInfo In folder.GetFiles
                                If System.Array.IndexOf(codeFileExtensions, file.Extension.ToLower) <> -1 Then
                                    Dim newFileName = shFolder.FullName & "\" & file.Name
                                    System.IO.File.Copy(file.FullName, newFileName)
                                    If (file.Name = folder.Name & ".ino") Or (file.Name = folder.Name & ".pde") Then
                                        sketchPath = newFileName
                                    End If
                                End If
                            Next
                            ' The new folder and its copied files stay in place, so a later
                            ' attempt on the same example takes the folder-exists branch above.
                            If sketchPath = "" Then
                                MsgBox("A folder has been created with the example source but a master sketch file can not be found" & vbCrLf & _
                                       "Tip: The sketch folder name and a sketch source file must match", _
                                    MsgBoxStyle.Information, "Sketch Tools unable to open example")
                                Exit Sub
                            End If
                            Try
                                appObject.SilentFileOpen = True
                                appObject.OpenOrCreateSketch(sketchPath)
                            Catch ex As Exception
                                MsgBox("Unable to open sketch " & sketchPath & vbCrLf & ex.Message, MsgBoxStyle.Information, "Sketch Tools")
                            Finally
                                appObject.SilentFileOpen = False
                            End Try
                        Catch ex As Exception
                            MsgBox("Unable to create sketch " & shFolder.FullName & vbCrLf & ex.Message, MsgBoxStyle.Information, "Sketch Tools")
                        End Try
                    End If

                ElseIf t = Forms.VDialogResult.OpenInSolution Then
                    ' Opens the example straight from its original folder, using the same
                    ' .ino-then-.pde master lookup and without copying anything.
                    Dim file As New FileInfo(folder.FullName & "\" & folder.Name & ".ino")
                    If Not file.Exists Then file = New FileInfo(folder.FullName & "\" & folder.Name & ".pde")
                    If Not file.Exists Then
                        MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & _
                               "Tip: The sketch folder name and a sketch source file must match", _
                            MsgBoxStyle.Information, "Sketch Tools unable to open example")
                        Exit Sub
                    End If
                    Try
                        appObject.SilentFileOpen = True
                        appObject.OpenOrCreateSketch(file.FullName)
                    Catch ex As Exception
                    Finally
                        appObject.SilentFileOpen = False
                    End Try
                    Exit Sub
                ElseIf t = Forms.VDialogResult.Expander Then
                    ' show examples
                    e.Node.Expand()
                    Exit Sub
                End If
            End If
        Else
            e.Node.Expand()
        End If

    End Sub


    Friend Sub tabC_DoSearch(searchText As Object)
    End Sub

    ''' <summary>
    ''' Only the Selected action triggers a build; other TabControl actions are ignored.
    ''' </summary>
    Private Sub tabC_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles tabC.Selected
        If e.Action = TabControlAction.Selected Then
            doTabSelected(e.TabPageIndex)
        End If
    End Sub

    ''' <summary>
    ''' Maps a tab index to its work. Because the Build methods are guarded by flags, choosing a tab
    ''' again only moves focus to it. Any exception is swallowed, and the tab simply shows whatever
    ''' was built.
    ''' </summary>
    Private Sub doTabSelected(tabPageIndex As Integer)
        Try
            Dim tabTypeName = tabPageIndex
            StopNodeSelectAction = True
            Select Case tabTypeName
                Case CInt(PlatformTabTypeNames.TAB_PLATFORM_PACKAGES)
                    BuildPlatform()
                    listBoxPlatform.Select()
                    listBoxPlatform.Focus()
                Case CInt(PlatformTabTypeNames.TAB_PLATFORM_HELP)
                    BuildHelp()
                    listBoxHelp.Select()
                    listBoxHelp.Focus()
                Case CInt(PlatformTabTypeNames.TAB_PLATFORM_EXAMPLES)
                    BuildExamples()
                    listBoxExamples.Select()
                    listBoxExamples.Focus()
                Case CInt(PlatformTabTypeNames.TAB_PLATFORM_WEB_SEARCH)
                    Try
                        Dim searchUrl As String = "http://www.sketchtools.example/WinAppResources/ReferenceWebSearchArduino.html"
                        ' The page is loaded only while Url is still Nothing, that is on the first
                        ' visit, so later visits keep the page that is showing.
                        If Me.listBoxWebSearch.Url Is Nothing Then

                            Me.listBoxWebSearch.Navigate(searchUrl)
                        End If
                        listBoxWebSearch.Select()
                        listBoxWebSearch.Focus()

                    Catch ex As Exception

                    End Try
                Case CInt(PlatformTabTypeNames.TAB_VM_WHATS_NEW)
                    Dim searchUrl As String = "http://www.sketchtools.example/WinAppResources/WhatsNew.html"
                    If Me.listBoxWhatsNew.Url Is Nothing Then

                        Me.listBoxWhatsNew.Navigate(searchUrl)
                    End If
                    listBoxWhatsNew.Select()
                    listBoxWhatsNew.Focus()

            End Select
        Catch ex As Exception
        Finally
            StopNodeSelectAction = False
        End Try
    End Sub

    ''' <summary>
    ''' Only a tag that starts with PACKAGE_PLATFORM_HARDWARE_SHOW_ADVANCED has an effect. It turns
    ''' on advanced mode and clears platformBuilt, without which BuildPlatform would return at once.
    ''' Tag is an Object here, so indexOf is a late-bound call; a node with no tag throws, the Catch
    ''' absorbs it, and the click does nothing.
    ''' </summary>
    Private Sub listBoxPlatform_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxPlatform.NodeMouseClick

        Try
            If e.Node.Tag.indexOf("PACKAGE_PLATFORM_HARDWARE_SHOW_ADVANCED") = 0 Then
                platformAdvanced = True
                platformBuilt = False
                BuildPlatform()
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

End Class
#End If
