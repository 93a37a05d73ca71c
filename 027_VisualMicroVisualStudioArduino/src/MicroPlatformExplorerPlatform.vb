' Builds and drives a left-aligned tab control for exploring one installed platform: its installed
' boards and libraries, reference help, examples, and optional board and library managers. InitUI
' creates the pages and stores in each page's Tag the control it hosts. doTabSelected later
' matches the selected page's Tag against those controls and builds that page once through the
' Build methods, which are guarded by per-page flags. RefreshAll clears some of those flags so the
' next selection rebuilds them. The tree click handlers turn node Tags into actions: opening help
' entries through the shell, opening an example or copying it into the sketchbook, adding a
' library to the active sketch, or selecting a board.
Option Explicit On
Imports System.Diagnostics
Imports System.IO
Imports Visual.Micro
Imports Visual.Micro.MicroManager
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ContentAPI.contributions.ui
Imports Visual.Micro.ContentAPI.contributions.packages.ui
Imports Visual.Micro.ContentAPI.contributions.libraries.ui


Public Class MicroPlatformExplorerPlatform
    Private Enum PlatformTabTypeNames
        TAB_PLATFORM_PACKAGES
        TAB_PLATFORM_HELP
        TAB_PLATFORM_EXAMPLES
        TAB_PLATFORM_WEB_SEARCH
        TAB_VM_WHATS_NEW
    End Enum
    ''' <summary>
    ''' Whitelist of source extensions copied when an example is added to the sketchbook. Entries
    ''' are lowercase with a leading dot because they are compared against the lowercased
    ''' FileInfo.Extension, so "Blink.INO" matches ".ino".
    ''' </summary>
    Dim codeFileExtensions() As String = {".ino", ".pde", ".cpp", ".c", ".h", ".hh", ".ipp", ".hpp", ".s", ".inc"}

    Private Const CoreCaption = "Core"

    Dim WithEvents ListBoxBoardsManager As ContributionManagerUI
    Dim WithEvents ListBoxLibsManager As LibraryManagerUI
    Dim WithEvents listBoxPlatformUI As IdeInstalledSystemManagerUI
    Dim WithEvents listBoxPlatform As TreeView
    Dim WithEvents listBoxHelpUI As IdeHelpReferenceManagerUI
    Dim WithEvents listBoxHelp As TreeView
    Dim WithEvents listBoxExamplesUI As IdeExamplesManagerUI
    Dim WithEvents listBoxExamples As TreeView
    Dim WithEvents tabC As FlatTabControl.FlatTabControl
    Dim WithEvents listBoxWebSearch As WebBrowser
    Dim WithEvents listBoxWhatsNew As WebBrowser

    Dim UI As Control
    ''' <summary>
    ''' Shared, so every new instance's constructor replaces the value that all existing instances
    ''' use.
    ''' </summary>
    Private Shared appObject As AddInApp

    Friend PlatformName As String
    Public parentExplorer As MicroPlatformExplorer
    ''' <summary>
    ''' Raised for the whole of doTabSelected and cleared again in its Finally block, so it is True
    ''' only while a tab is being built or focused.
    ''' </summary>
    Private StopNodeSelectAction As Boolean = False
    Friend mcuApplication As Global.Visual.Micro.TorneZaAPI.MCUApplication
    <DebuggerStepThrough()>
    Friend Sub RefreshColors()
        parentExplorer.SetToolStripStyle(UI)
    End Sub
    Public ReadOnly Property PExplorerTabPages() As TabControl
        Get
            Return tabC
        End Get
    End Property
    ''' <summary>
    ''' Fields must be assigned before InitUI because InitUI reads parentExplorer colours,
    ''' mcuApplication and appObject. Hide then undoes the visibility that InitUI's Finally block
    ''' sets. When the restored index is not 0, the tab is marked drawn, and the selection change
    ''' itself drives doTabSelected. Index 0 is already selected, so no change is raised, and Show
    ''' builds that tab on first display.
    ''' </summary>
    Public Sub New(ByVal sender As MicroPlatformExplorer, ByVal _AppObject As AddInApp, ByVal oContainer As Control, ByVal _platformName As String, ByVal lmcuApplication As Global.Visual.Micro.TorneZaAPI.MCUApplication)
        MyBase.New()
        parentExplorer = sender
        appObject = _AppObject
        UI = oContainer
        PlatformName = _platformName
        mcuApplication = lmcuApplication

        InitUI()
        Hide()

        'not quite working for platform when launched from the IDE; just displays loading...
        tabC.SelectedIndex = parentExplorer.SelectedTabIndex
        If tabC.SelectedIndex <> 0 Then HasDrawn = True
    End Sub

    ''' <summary>
    ''' On first display with the first tab selected, builds that tab directly, because no selection
    ''' event was raised for it. Once HasDrawn is set, later calls only make the tabs visible.
    ''' </summary>
    Sub Show()
        If Not HasDrawn Then
            If tabC.SelectedIndex = 0 Then
                doTabSelected(tabC.SelectedIndex)
            End If
        End If
        If Not tabC Is Nothing Then tabC.Visible = True
    End Sub
    Sub Hide()
        If Not tabC Is Nothing Then tabC.Visible = False
    End Sub

    ''' <summary>
    ''' Pages are added in this order: Installed, then Reference (only when a help path is
    ''' configured), Examples, Manage Boards and Manage Libraries. The last two depend on flags.
    ''' Because optional pages shift the indexes, every page is later identified by its Tag, never
    ''' by its position.
    ''' </summary>
    Private Sub InitUI()
        tabC = New FlatTabControl.FlatTabControl
        tabC.Alignment = TabAlignment.Left
        tabC.Visible = False
        tabC.ShowToolTips = True
        tabC.myBackColor = parentExplorer.Tab_BackCol
        tabC.myForeColor = parentExplorer.Tab_ForeCol
        tabC.myBorderColor = parentExplorer.Tab_BorderCol

        tabC.mySelectedTabBackColor = parentExplorer.SelectedTab_BackCol
        tabC.mySelectedTabForeColor = parentExplorer.SelectedTab_ForeCol

        tabC.Dock = DockStyle.Fill
        UI.Controls.Add(Me.tabC)

        Try
            With tabC
                Dim skipPlatform As Integer = 0
                ' Index of the page just added. It starts at -1 and is incremented before each
                ' page is used, so TabPages(pageIndex) always addresses the newest page. For
                ' example, with no Reference page, Examples lands at index 1 instead of 2.
                Dim pageIndex As Integer = -1

                If skipPlatform = 0 Then
                    '  Add a tab page for board definitions (add first so they stay first when upgrading )
                    .TabPages.Add("Installed")
                    listBoxPlatformUI = New IdeInstalledSystemManagerUI(Me)
                    listBoxPlatformUI.AppObject = appObject
                    listBoxPlatform = listBoxPlatformUI.listUI
                    listBoxPlatformUI.Dock = DockStyle.Fill
                    pageIndex = pageIndex + 1

                    Dim sb As New StringWriter
                    ' The tooltip shows the platform caption, the IDE path and the sketchbook
                    ' folder, separated by a blank line.
                    sb.WriteLine("Explore " & mcuApplication.getCaption & " Configuration (read-only)")
                    sb.writeline()
                    sb.WriteLine("Ide: " & mcuApplication.IdePath)
                    sb.WriteLine("Sketchbook: " & mcuApplication.getSketchbookFolder.FullName)
                    .TabPages(pageIndex).ToolTipText = sb.ToString
                    .TabPages(pageIndex).Controls.Add(listBoxPlatformUI)
                    ' The Tag is the inner TreeView rather than the wrapper control, because
                    ' doTabSelected compares Tags against listBoxPlatform.
                    .TabPages(pageIndex).Tag = listBoxPlatform
                End If

                ' An empty reference path skips this page entirely, which leaves listBoxHelp and
                ' listBoxHelpUI as Nothing.
                If mcuApplication.Get("ide.help.reference.path") <> "" Then
                    pageIndex = pageIndex + 1
                    .TabPages.Add("Reference")
                    listBoxHelpUI = New IdeHelpReferenceManagerUI(Me)
                    listBoxHelp = listBoxHelpUI.listUI
                    listBoxHelpUI.Dock = DockStyle.Fill
                    .TabPages(pageIndex).Controls.Add(listBoxHelpUI)
                    .TabPages(pageIndex).Tag = listBoxHelp
                End If

                If skipPlatform = 0 Then
                    pageIndex = pageIndex + 1
                    .TabPages.Add("Examples")
                    listBoxExamplesUI = New IdeExamplesManagerUI(Me)
                    listBoxExamplesUI.Dock = DockStyle.Fill
                    listBoxExamplesUI.AppObject = appObject
                    listBoxExamples = listBoxExamplesUI.listUI
                    listBoxExamples.Dock = DockStyle.Fill
                    .TabPages(pageIndex).Controls.Add(listBoxExamplesUI)
                    .TabPages(pageIndex).Tag = listBoxExamples
                End If


                If mcuApplication.allowBoardsManager Then
                    pageIndex = pageIndex + 1
                    .TabPages.Add("Manage Boards")

                    ListBoxBoardsManager = New ContributionManagerUI(Me)
                    ListBoxBoardsManager.Dock = DockStyle.Fill
                    .TabPages(pageIndex).Controls.Add(ListBoxBoardsManager)
                    ' Unlike the tree pages, the manager pages use the manager control itself as
                    ' the Tag, matching the comparison in doTabSelected.
                    .TabPages(pageIndex).Tag = ListBoxBoardsManager
                End If

                If mcuApplication.allowLibraryManager Then
                    pageIndex = pageIndex + 1
                    ' The page is kept as an object and used directly rather than by pageIndex.
                    ' pageIndex is still incremented so the counting stays consistent.
                    Dim newPage As TabPage = New TabPage
                    newPage.Text = "Manage Libraries"
                    .TabPages.Add(newPage)

                    ListBoxLibsManager = New LibraryManagerUI(Me)
                    ListBoxLibsManager.Dock = DockStyle.Fill
                    newPage.Controls.Add(ListBoxLibsManager)
                    newPage.Tag = ListBoxLibsManager
                    ' The library manager page is always added when allowed, but its control is
                    ' disabled whenever SketchBase.intFeatures is 0.
                    If SketchBase.intFeatures = 0 Then
                        ListBoxLibsManager.Enabled = False
                    Else
                        ListBoxLibsManager.Enabled = True
                    End If
                End If

            End With
        Catch ex As Exception
        Finally
            ' Runs even when building a page throws. The error is swallowed, and the tab control
            ' is styled and shown with whatever pages were added up to that point.
            parentExplorer.SetToolStripStyle(tabC)
            tabC.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Clears the build flags for the installed, help and examples pages, then rebuilds the current
    ''' tab at once. The other cleared pages rebuild when they are next selected. The boards and
    ''' libraries manager flags are left set, so those pages are not rebuilt here.
    ''' </summary>
    Friend Sub RefreshAll()
        examplesBuilt = False
        helpBuilt = False
        platformBuilt = False
        platformAdvanced = False
        doTabSelected(tabC.SelectedIndex)
        RefreshColors()
    End Sub

    ''' <summary>
    ''' The flag is set before initUI runs, so the examples list is built at most once per flag
    ''' reset, even if initUI throws.
    ''' </summary>
    Friend Sub BuildExamples()
        If Not examplesBuilt Then
            examplesBuilt = True
            listBoxExamplesUI.initUI(mcuApplication)
        End If
    End Sub

    ''' <summary>
    ''' Builds the installed-system tree from mcuApplication only on the first selection after
    ''' construction or after RefreshAll.
    ''' </summary>
    Friend Sub BuildPlatform()
        If Not platformBuilt Then
            platformBuilt = True
            listBoxPlatformUI.initUI(mcuApplication)
        End If
    End Sub

    ''' <summary>
    ''' Built once per instance, since RefreshAll never clears boardsManagerBuilt. The manager
    ''' receives both the application and this explorer page.
    ''' </summary>
    Friend Sub BuildBoardsManager()
        If Not boardsManagerBuilt Then
            boardsManagerBuilt = True
            ListBoxBoardsManager.initContributionManagerUI(mcuApplication, Me)
            ListBoxBoardsManager.ForeColor = Color.Gray
            ListBoxBoardsManager.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Built once per instance, in the same way as the boards manager, because libManagerBuilt is
    ''' never cleared.
    ''' </summary>
    Friend Sub BuildLibsManager()
        If Not libManagerBuilt Then
            libManagerBuilt = True
            ListBoxLibsManager.initLibraryManagerUI(mcuApplication, Me)
            ListBoxLibsManager.ForeColor = Color.Gray
            ListBoxLibsManager.Focus()
        End If
    End Sub

    Friend Sub BuildHelp()
        If Not helpBuilt Then
            helpBuilt = True
            listBoxHelpUI.initUI(mcuApplication)
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the click's X falls within the node's label bounds, so clicks on indentation
    ''' or the expander are ignored. Nodes with no Tag are also ignored.
    ''' </summary>
    Private Sub listBoxHelp_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxHelp.NodeMouseClick
        If e.X >= e.Node.Bounds.X AndAlso
           e.X <= e.Node.Bounds.X + e.Node.Bounds.Width AndAlso
           Not e.Node.Tag Is Nothing Then
            Using p As New Process
                ' The Tag is converted to a string and handed to the shell, which opens it with
                ' whatever handler is associated with that path or address. The Using block
                ' disposes the Process object, not the launched program.
                p.StartInfo.FileName = e.Node.Tag
                p.StartInfo.UseShellExecute = True
                p.Start()
            End Using
        End If
    End Sub
    Private Sub listBoxHelp_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles listBoxHelp.AfterSelect
    End Sub
    ''' <summary>
    ''' Node Tags carry a prefix: "EXAMPLE_SOURCE_" opens a single file in the IDE, and
    ''' "EXAMPLE_FOLDER_" offers choices for a whole sketch folder. Clicks on nodes with no Tag just
    ''' expand the node.
    ''' </summary>
    Private Sub listBoxExamples_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxExamples.NodeMouseClick
        If e.X >= e.Node.Bounds.X AndAlso
          e.X <= e.Node.Bounds.X + e.Node.Bounds.Width Then
            If Not e.Node.Tag Is Nothing Then
                Dim tagStr As String = e.Node.Tag.ToString()
                ' IndexOf equal to 0 means the prefix starts the Tag. Replace strips every
                ' occurrence, so "EXAMPLE_SOURCE_C:\ex\Blink.ino" becomes "C:\ex\Blink.ino".
                If tagStr.IndexOf("EXAMPLE_SOURCE_") = 0 Then
                    tagStr = tagStr.Replace("EXAMPLE_SOURCE_", "")

                    Try
                        appObject.SilentFileOpen = True
                        ' The path is wrapped in double quotes (Chr(34)) so that paths containing
                        ' spaces reach the command as a single argument.
                        appObject.AppObject.ExecuteCommand("File.OpenFile", Chr(34) + tagStr + Chr(34))

                        parentExplorer.ParentWindow.Activate()

                    Catch ex As Exception
                        MsgBox("Unable to open " & tagStr & vbCrLf & ex.Message, MsgBoxStyle.Information)
                    Finally
                        ' Reset in Finally so a failed open never leaves silent opening switched
                        ' on.
                        appObject.SilentFileOpen = False

                    End Try

                ElseIf tagStr.IndexOf("EXAMPLE_FOLDER_") = 0 Then
                    tagStr = tagStr.Replace("EXAMPLE_FOLDER_", "")

                    Dim sketchFolder As DirectoryInfo = New DirectoryInfo(tagStr)
                    ' The folder name becomes the project name, so an open project with the same
                    ' name blocks the example before the dialog is shown.
                    If Not appObject.IsProjectNameOpen(sketchFolder.Name) Is Nothing Then
                        MsgBox("A project of this name is already contained within the current solution", MsgBoxStyle.Information, "Visual Micro")
                    Else
                        Dim ui As AddinDialogs = New AddinDialogs
                        ' Cancel does nothing. Yes copies the example into the sketchbook's "My
                        ' Examples" folder, No opens it in place, and Continue only expands the
                        ' tree node.
                        Select Case ui.OpenExampleShowChoicesDialog(sketchFolder.Name, sketchFolder.FullName)
                            Case vTaskDialog.Forms.VDialogResult.Cancel
                            Case vTaskDialog.Forms.VDialogResult.Yes
                                ' add an example
                                Dim targetSketchDir As DirectoryInfo = New DirectoryInfo(SketchBase.CurrentMCUApplication.getSketchbookFolder().FullName & "\My Examples\" & sketchFolder.Name)
                                ' An existing target is never overwritten; the user may open it
                                ' instead.
                                If targetSketchDir.Exists Then
                                    If vTaskDialog.Forms.VDialog.Show("A sketch or folder with this name already exists. Would you like to try to open it?", "Visual Micro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbYes Then
                                        ' The master sketch is "<folder name>.ino", falling back
                                        ' to ".pde". For folder Blink, Blink.ino is tried first,
                                        ' then Blink.pde.
                                        Dim sketchFile As FileInfo = New FileInfo(targetSketchDir.FullName & "\" & sketchFolder.Name & ".ino")
                                        If Not sketchFile.Exists Then sketchFile = New FileInfo(targetSketchDir.FullName & "\" & sketchFolder.Name & ".pde")
                                        If Not sketchFile.Exists Then
                                            MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Visual micro unable to open example")
                                        Else

                                            Try
                                                'make sure we are not going to try lots of pointless rebuilds
                                                appObject.SilentFileOpen = True

                                                appObject.OpenOrCreateSketch(sketchFile.FullName)

                                            Catch ex As Exception

                                            Finally
                                                appObject.SilentFileOpen = False
                                            End Try

                                        End If

                                    End If
                                Else
                                    Try
                                        ' Only whitelisted files at the top level are copied.
                                        ' File.Copy does not overwrite, which is fine here because
                                        ' the target folder was just created.
                                        targetSketchDir.Create()
                                        Dim MainFilename = ""
                                        For Each fi As FileInfo In sketchFolder.GetFiles
                                            If Array.IndexOf(codeFileExtensions, fi.Extension.ToLower()) <> -1 Then
                                                Dim dest As String = targetSketchDir.FullName + "\" + fi.Name
                                                File.Copy(fi.FullName, dest)
                                                ' The master file is found by a case-sensitive name
                                                ' match. "blink.ino" inside folder "Blink" does not
                                                ' match, so MainFilename stays empty.
                                                If (fi.Name = sketchFolder.Name & ".ino") Or (fi.Name = sketchFolder.Name & ".pde") Then
                                                    MainFilename = dest
                                                End If
                                            End If
                                        Next

                                        Try
                                            ' also copy in extra folders
                                            For Each extraFolder As DirectoryInfo In sketchFolder.GetDirectories
                                                ' Subfolders starting with "." or "_vm" are skipped.
                                                ' Copying goes one level deep only, and a subfolder
                                                ' is created only when it holds at least one
                                                ' whitelisted file.
                                                If (Not extraFolder.Name.StartsWith(".")) AndAlso (Not extraFolder.Name.StartsWith("_vm")) Then
                                                    For Each fi As FileInfo In extraFolder.GetFiles
                                                        If Array.IndexOf(codeFileExtensions, fi.Extension.ToLower()) <> -1 Then
                                                            Directory.CreateDirectory(targetSketchDir.FullName + "\" + extraFolder.Name)
                                                            Dim dest As String = targetSketchDir.FullName + "\" + extraFolder.Name + "\" + fi.Name
                                                            File.Copy(fi.FullName, dest)
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        Catch
                                            ' Rethrows to the outer handler, which reports the
                                            ' target folder. Files copied before the failure stay
                                            ' in place.
                                            Throw
                                        End Try

                                        ' An empty MainFilename means the copy succeeded but no
                                        ' master sketch was found, so nothing is opened.
                                        If MainFilename = "" Then
                                            MsgBox("A folder has been created with the example source but a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch (.ino) source file must match", MsgBoxStyle.Information, "Visual micro unable to open example")
                                        Else

                                            'make sure we are not going to try lots of pointless rebuilds
                                            Try
                                                appObject.SilentFileOpen = True
                                                appObject.OpenOrCreateSketch(MainFilename)
                                            Catch
                                            Finally
                                                appObject.SilentFileOpen = False
                                            End Try
                                        End If
                                    Catch eer As Exception
                                        MsgBox("Unable to create project " & targetSketchDir.FullName & vbCrLf & eer.Message, MsgBoxStyle.Information, "Visual Micro")
                                    End Try
                                End If

                            Case vTaskDialog.Forms.VDialogResult.No

                                'just open original sketch

                                Dim sketchFile As FileInfo = New FileInfo(sketchFolder.FullName & "\" & sketchFolder.Name & ".ino")
                                ' Same .ino then .pde lookup as above, but within the original
                                ' example folder.
                                If Not sketchFile.Exists Then sketchFile = New FileInfo(sketchFolder.FullName & "\" & sketchFolder.Name & ".pde")
                                If Not sketchFile.Exists Then
                                    MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Visual micro unable to open example")
                                Else
                                    'make sure we are not going to try lots of pointless rebuilds
                                    Try
                                        appObject.SilentFileOpen = True
                                        appObject.OpenOrCreateSketch(sketchFile.FullName)
                                    Catch
                                    Finally
                                        appObject.SilentFileOpen = False
                                    End Try

                                End If

                            ' Continue only expands the folder node to show its contents.
                            Case vTaskDialog.Forms.VDialogResult.Continue
                                e.Node.Expand()
                        End Select


                    End If
                End If

            Else
                'if  a folder - just expand
                e.Node.Expand()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Per-instance flags that record which pages have been built. RefreshAll clears every one of
    ''' them except the two manager flags.
    ''' </summary>
    Private platformAdvanced As Boolean = False
    Private platformBuilt As Boolean
    Private helpBuilt As Boolean
    Private boardsManagerBuilt As Boolean
    Private libManagerBuilt As Boolean
    Private examplesBuilt As Boolean
    ''' <summary>
    ''' Shared, so every explorer page reads and writes the same count.
    ''' </summary>
    Private Shared nPackagesInstalling As Integer = 0
    ''' <summary>
    ''' Exposes the shared counter. The setter stores the value and takes no other action.
    ''' </summary>
    Property PackagesInstalling() As Integer
        Get
            Return nPackagesInstalling
        End Get
        Set(ByVal value As Integer)
            nPackagesInstalling = value
            If value > 1 Then
                'dont do anything drastic while the user is in the middle of typing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Reacts only to the Selected action. Any exception raised while building a page is swallowed,
    ''' so a failing page simply stays empty.
    ''' </summary>
    Private Sub tabC_Selected(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles tabC.Selected
        If e.Action = TabControlAction.Selected Then
            Try
                doTabSelected(e.TabPageIndex)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private HasDrawn As Boolean
    ''' <summary>
    ''' Saves the index on the parent explorer, which the constructor of later instances reads back.
    ''' The page is then chosen by comparing its Tag with each hosted control in turn, and that page
    ''' is built on first use, selected and focused.
    ''' </summary>
    Private Sub doTabSelected(ByVal tabPageIndex As Integer)
        Try
            HasDrawn = True
            parentExplorer.SelectedTabIndex = tabPageIndex

            StopNodeSelectAction = True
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

            ElseIf tabTag.Equals(Me.ListBoxBoardsManager) Then
                BuildBoardsManager()
                ListBoxBoardsManager.Select()
                ListBoxBoardsManager.Focus()

            ElseIf tabTag.Equals(ListBoxLibsManager) Then
                BuildLibsManager()
                ListBoxLibsManager.Select()
                ListBoxLibsManager.Focus()
            ElseIf tabTag.Equals(listBoxWebSearch) Then
                Try
                    ' Navigates only the first time, while Url is still Nothing, so returning to
                    ' the tab keeps whatever page is already loaded.
                    Dim refStr As String = "https://www.sketchtools.example/WinAppResources/ReferenceWebSearchArduino.html"

                    If listBoxWebSearch.Url Is Nothing Then
                        listBoxWebSearch.Navigate(refStr)
                    End If
                    listBoxWebSearch.Select()
                    listBoxWebSearch.Focus()
                Catch ex As Exception
                End Try
            ElseIf tabTag.Equals(listBoxWhatsNew) Then
                Dim refStr As String = "https://www.sketchtools.example/WinAppResources/WhatsNew.html"

                ' As with the web search tab, the page is loaded only once per instance.
                If listBoxWhatsNew.Url Is Nothing Then
                    listBoxWhatsNew.Navigate(refStr)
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
    ''' Cancels every selection in the installed tree, so nodes never stay highlighted. Clicks are
    ''' handled in NodeMouseClick instead.
    ''' </summary>
    Private Sub listBoxPlatform_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles listBoxPlatform.BeforeSelect
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Clicks on the expander return early, so expanding a node never triggers an action. A library
    ''' node adds that library's folder to the active sketch. A board node is recorded as recently
    ''' used and then selected in the IDE. Any failure is swallowed.
    ''' </summary>
    Private Sub listBoxPlatform_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxPlatform.NodeMouseClick
        Try
            If e.Node.TreeView.HitTest(e.Location).Location = TreeViewHitTestLocations.PlusMinus Then Return

            'if user clicks on a library then copy into project
            If Not e.Node.Tag Is Nothing Then
                If TypeOf (e.Node.Tag) Is Global.Visual.Micro.TorneZaAPI.SketchLibrary Then
                    Dim thisLib As Global.Visual.Micro.TorneZaAPI.SketchLibrary = CType(e.Node.Tag, Global.Visual.Micro.TorneZaAPI.SketchLibrary)
                    parentExplorer.AppObject.UIAddLibraryToActiveSketchByName(thisLib.getFolder.FullName, True)

                ElseIf Not e.Node.Tag Is Nothing AndAlso TypeOf (e.Node.Tag) Is Global.Visual.Micro.TorneZaAPI.Board Then
                    Dim thisBoard As Global.Visual.Micro.TorneZaAPI.Board = CType(e.Node.Tag, Global.Visual.Micro.TorneZaAPI.Board)
                    parentExplorer.AppObject.AppSettings.AddRecentlyUsedBoard(thisBoard)
                    parentExplorer.AppObject.ExecCmdIdeAndBoardSelected(thisBoard)

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
