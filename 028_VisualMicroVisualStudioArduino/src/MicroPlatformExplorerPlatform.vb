' Builds and drives one platform page of an explorer: a left-aligned tab control holding an
' installed-configuration tree, an optional reference tree, an examples tree, and optional board
' and library manager panels. InitUI creates every page up front, but page contents are filled
' lazily. Selecting a tab goes through doTabSelected, which finds the page's control by its Tag
' and calls a Build method guarded by a one-time flag. Tree clicks open help files, open or copy
' example sketches, add libraries to the active sketch or select a board through the add-in
' application object. The selected tab index is written to and read back from the parent explorer,
' so a newly built page starts on the tab last chosen.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.VisualStudio.Shell
Imports Visual.Micro.ContentAPI.contributions.packages.ui
Imports Visual.Micro.ContentAPI.contributions.ui
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.MicroManager
Imports Visual.Micro.Utilities
Imports Visual.Micro.ContentAPI.contributions.libraries.ui
Imports System.Windows.Forms

Public Class MicroPlatformExplorerPlatform
    Implements IDisposable

    Private Enum PlatformTabTypeNames
        TAB_PLATFORM_PACKAGES
        TAB_PLATFORM_HELP
        TAB_PLATFORM_EXAMPLES
        TAB_PLATFORM_WEB_SEARCH
        TAB_VM_WHATS_NEW
    End Enum

    ''' <summary>
    ''' Kept in lower case because it is matched against a lower-cased file extension when looking
    ''' for an example's master sketch file.
    ''' </summary>
    Dim codeFileExtensions As String() = {".ino", ".pde", ".cpp", ".c", ".h", ".hh", ".ipp", ".hpp", ".s", ".inc"}

    Const CoreCaption As String = "Core"
    Private WithEvents ListBoxBoardsManager As ContributionManagerUI
    Private WithEvents ListBoxLibsManager As LibraryManagerUI
    Private WithEvents listBoxPlatformUI As MicroManager.IdeInstalledSystemManagerUI
    Private WithEvents listBoxPlatform As TreeView
    Private WithEvents listBoxHelpUI As MicroManager.IdeHelpReferenceManagerUI
    Private WithEvents listBoxHelp As TreeView
    Private WithEvents listBoxExamplesUI As MicroManager.IdeExamplesManagerUI
    Private WithEvents listBoxExamples As TreeView
    Private WithEvents tabC As FlatTabControl.FlatTabControl
    Private WithEvents listBoxWebSearch As WebBrowser
    Private WithEvents listBoxWhatsNew As WebBrowser
    Private UI As Control

    ''' <summary>
    ''' Shared, so every instance uses the application object passed to the most recently
    ''' constructed instance.
    ''' </summary>
    Private Shared appObject As AddInApp
    Friend PlatformName As String
    Public parentExplorer As MicroPlatformExplorer

    Private StopNodeSelectAction As Boolean = False
    Friend mcuApplication As MCUApplication
    ''' <summary>
    ''' Stays 96 if the DPI query in InitUI throws.
    ''' </summary>
    Public screenDPI As Integer = 96
    Private HasDrawn As Boolean
    Private platformAdvanced As Boolean = False
    Private platformBuilt As Boolean
    Private helpBuilt As Boolean
    Private boardsManagerBuilt As Boolean
    Private libManagerBuilt As Boolean
    Private examplesBuilt As Boolean

    <DebuggerStepThrough()>
    Friend Sub RefreshColors()
        ' Reapplies the parent's tool-strip styling to the container control so colour changes
        ' reach this page.
        parentExplorer.SetToolStripStyle(UI)
    End Sub
    ''' <summary>
    ''' Builds all tabs immediately, then hides them and restores the tab index the parent explorer
    ''' last recorded.
    ''' </summary>
    Sub New(ByVal sender As MicroPlatformExplorer, ByVal _AppObject As AddInApp, ByVal oContainer As Control, ByVal _platformName As String, ByVal lmcuApplication As MCUApplication)
        Me.parentExplorer = sender
        appObject = _AppObject
        UI = oContainer
        PlatformName = _platformName
        Me.mcuApplication = lmcuApplication
        InitUI()
        ' InitUI's Finally makes the tab control visible, so it is hidden again here until Show is
        ' called.
        Me.Hide()
        tabC.SelectedIndex = parentExplorer.SelectedTabIndex
        ' A non-zero restored index counts as already drawn, so Show will not force a build of
        ' page 0. With index 0, nothing has been built yet and Show builds it on first display.
        If tabC.SelectedIndex <> 0 Then
            HasDrawn = True
        End If
    End Sub

    Public Sub Show()
        ' Fills the first page on first display; afterwards page contents are built through the
        ' Selected event.
        If Not HasDrawn AndAlso tabC.SelectedIndex = 0 Then
            doTabSelected(tabC.SelectedIndex)
        End If
        If Me.tabC IsNot Nothing Then Me.tabC.Visible = True
    End Sub

    Public Sub Hide()
        If Me.tabC IsNot Nothing Then Me.tabC.Visible = False
    End Sub

    Public ReadOnly Property PExplorerTabPages As TabControl
        Get
            Return tabC
        End Get
    End Property

    ''' <summary>
    ''' Pages are added in a fixed order and tabIndex tracks the index of the page just added. For
    ''' example, with no help path and both managers allowed, Installed is 0, Examples 1, Board
    ''' Manager 2 and Library Manager 3.
    ''' </summary>
    Private Sub InitUI()
        tabC = New FlatTabControl.FlatTabControl
        tabC.Alignment = System.Windows.Forms.TabAlignment.Left
        tabC.Visible = False
        tabC.ShowToolTips = True
        tabC.myBackColor = parentExplorer.Tab_BackCol
        tabC.myForeColor = parentExplorer.Tab_ForeCol
        tabC.myBorderColor = parentExplorer.Tab_BorderCol
        tabC.mySelectedTabBackColor = parentExplorer.SelectedTab_BackCol
        tabC.mySelectedTabForeColor = parentExplorer.SelectedTab_ForeCol

        tabC.Dock = DockStyle.Fill
        UI.Controls.Add(tabC)

        ' Tab size scales with horizontal DPI divided by 100. At 96 DPI the tab is 96 by 24
        ' pixels; at 144 DPI it is 144 by 36. Any failure leaves the default size.
        Try
            tabC.SizeMode = TabSizeMode.Fixed
            Using graphics As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
                screenDPI = graphics.DpiX
            End Using
            tabC.ItemSize = New System.Drawing.Size(100 * (screenDPI / 100), 25 * (screenDPI / 100))
        Catch ex As Exception
        End Try
        Try
            Dim IsAdvanced As Boolean = False
            ' Starts at -1 so that the first increment lands on index 0, the first page added.
            Dim tabIndex As Integer = -1
            If Not IsAdvanced Then
                Try
                    tabC.TabPages.Add("Installed")
                    listBoxPlatformUI = New MicroManager.IdeInstalledSystemManagerUI(Me)
                    listBoxPlatformUI.AppObject = appObject
                    listBoxPlatform = listBoxPlatformUI.listUI

                    listBoxPlatformUI.Dock = DockStyle.Fill
                    tabIndex += 1
                    Dim toolTipTextBuilder As New StringWriter
                    ' If the caption or folder lookup throws, the tooltip keeps whatever lines
                    ' were written before the failure.
                    Try
                        toolTipTextBuilder.WriteLine("Explore " & Me.mcuApplication.getCaption() & " Configuration (read-only)")
                        toolTipTextBuilder.WriteLine()
                        toolTipTextBuilder.WriteLine("Ide: " & Me.mcuApplication.IdePath)
                        toolTipTextBuilder.WriteLine("Sketchbook: " & Me.mcuApplication.getSketchbookFolder.FullName)
                    Catch ex As Exception

                    End Try
                    tabC.TabPages(tabIndex).ToolTipText = toolTipTextBuilder.ToString
                    ' The Tag holds the inner tree, not its wrapper. doTabSelected compares Tags
                    ' against these tree fields to decide which page was chosen.
                    tabC.TabPages(tabIndex).Tag = listBoxPlatform
                    tabC.TabPages(tabIndex).Controls.Add(listBoxPlatformUI)

                Catch ex As Exception
                End Try
            End If

            ' The Reference page exists only when this configuration value is non-empty, so later
            ' page indexes shift down by one when it is missing.
            Dim helpPath = Me.mcuApplication.get("ide.help.reference.path")
            If helpPath <> "" Then
                tabIndex += 1
                tabC.TabPages.Add("Reference")
                listBoxHelpUI = New MicroManager.IdeHelpReferenceManagerUI(Me)
                listBoxHelp = listBoxHelpUI.listUI
                tabC.TabPages(tabIndex).Controls.Add(listBoxHelpUI)
                listBoxHelpUI.Dock = DockStyle.Fill
                tabC.TabPages(tabIndex).Tag = listBoxHelp
            End If

            If Not IsAdvanced Then
                tabIndex += 1
                tabC.TabPages.Add("Examples")
                listBoxExamplesUI = New MicroManager.IdeExamplesManagerUI(Me)

                listBoxExamplesUI.Dock = DockStyle.Fill
                listBoxExamplesUI.AppObject = appObject
                listBoxExamples = listBoxExamplesUI.listUI

                listBoxExamples.Dock = DockStyle.Fill
                tabC.TabPages(tabIndex).Controls.Add(listBoxExamplesUI)
                ' Like the other tree pages, the Tag is the inner tree, which doTabSelected
                ' matches against listBoxExamples.
                tabC.TabPages(tabIndex).Tag = listBoxExamples

            End If

            If Me.mcuApplication.allowBoardsManager Then
                tabIndex += 1
                tabC.TabPages.Add("Board Manager")
                ListBoxBoardsManager = New ContributionManagerUI(Me)
                ListBoxBoardsManager.Dock = DockStyle.Fill
                tabC.TabPages(tabIndex).Controls.Add(ListBoxBoardsManager)
                ' For the manager pages, the Tag is the panel itself, because doTabSelected
                ' compares against the panel fields.
                tabC.TabPages(tabIndex).Tag = ListBoxBoardsManager
            End If

            'LibraryManager
            If Me.mcuApplication.allowLibraryManager Then
                tabIndex += 1
                ' The page object is kept in a variable, so this block uses it directly instead of
                ' indexing by tabIndex.
                Dim page As New System.Windows.Forms.TabPage
                page.Text = "Library Manager"
                tabC.TabPages.Add(page)
                ListBoxLibsManager = New LibraryManagerUI(Me)
                ListBoxLibsManager.Dock = DockStyle.Fill
                page.Controls.Add(ListBoxLibsManager)
                page.Tag = ListBoxLibsManager
                ' The panel is still added when the feature count is zero, but it is disabled.
                If SketchBase.intFeatures = 0 Then
                    ListBoxLibsManager.Enabled = False
                Else
                    ListBoxLibsManager.Enabled = True
                End If

            End If


        Catch ex As Exception
        Finally
            ' Runs even when a page fails to build, so the pages added before the failure are
            ' still styled and shown.
            parentExplorer.SetToolStripStyle(tabC)
            tabC.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Clears only the examples, help and installed flags, then rebuilds the current tab. The board
    ''' and library manager panels keep their first build.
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
    ''' Each Build method sets its flag before initialising. If initialisation throws, later
    ''' selections will not retry it until RefreshAll clears the flag.
    ''' </summary>
    Friend Sub BuildExamples()
        If examplesBuilt Then Return
        examplesBuilt = True
        listBoxExamplesUI.initUI(mcuApplication)
    End Sub
    Friend Sub BuildPlatform()
        If platformBuilt Then Return
        platformBuilt = True
        listBoxPlatformUI.initUI(mcuApplication)
    End Sub
    Friend Sub BuildBoardsManager()
        If boardsManagerBuilt Then Return
        boardsManagerBuilt = True
        Me.ListBoxBoardsManager.initContributionManagerUI(Me.mcuApplication, Me)
        Me.ListBoxBoardsManager.ForeColor = System.Drawing.Color.Gray
        Me.ListBoxBoardsManager.Focus()
    End Sub
    Friend Sub BuildLibsManager()
        If libManagerBuilt Then Return
        libManagerBuilt = True
        Me.ListBoxLibsManager.initLibraryManagerUI(Me.mcuApplication, Me)
        Me.ListBoxLibsManager.ForeColor = System.Drawing.Color.Gray
        Me.ListBoxLibsManager.Focus()
    End Sub

    Friend Sub BuildHelp()
        If helpBuilt Then Return
        helpBuilt = True
        listBoxHelpUI.initUI(mcuApplication)
    End Sub
    Private Sub listBoxHelp_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxHelp.NodeMouseClick
        ' Acts only when the click falls horizontally within the node's text bounds, so clicks on
        ' the indent, the expander or empty space to the right are ignored.
        If e.X >= e.Node.Bounds.X Then
            If e.X <= e.Node.Bounds.X + e.Node.Bounds.Width Then
                If e.Node.Tag IsNot Nothing Then
                    Using p1 As New Process
                        ' The node Tag is handed to the shell, which opens it with whatever
                        ' program is associated with it.
                        p1.StartInfo.FileName = e.Node.Tag
                        p1.StartInfo.UseShellExecute = True
                        p1.Start()
                    End Using
                End If
            End If
        End If
    End Sub

    Private Sub listBoxHelp_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles listBoxHelp.AfterSelect
    End Sub
    ''' <summary>
    ''' The node Tag carries a prefix that decides the action: a source prefix opens one file, a
    ''' folder prefix offers the example-folder choices, and a node with no Tag is just expanded.
    ''' </summary>
    Private Sub listBoxExamples_OnNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxExamples.NodeMouseClick
        If e.X >= e.Node.Bounds.X Then
            If e.X <= e.Node.Bounds.X + e.Node.Bounds.Width Then
                If e.Node.Tag IsNot Nothing Then
                    Dim path = e.Node.Tag.ToString
                    ' IndexOf equal to 0 means the prefix sits at the start of the Tag.
                    If path.IndexOf("EXAMPLE_SOURCE_") = 0 Then
                        path = path.Replace("EXAMPLE_SOURCE_", "")
                        Try
                            ' SilentFileOpen is raised only while the open command runs and is
                            ' always lowered in Finally, including when the open fails.
                            appObject.SilentFileOpen = True
                            appObject.AppObject.ExecuteCommand("File.OpenFile", """" & path & """")
                            parentExplorer.ParentWindow.Activate()
                        Catch ex As Exception
                            MsgBox("Unable to open " & path & vbCrLf & ex.Message, MsgBoxStyle.Information, AddInApp.VMICRO_AppShortTitle)
                        Finally
                            appObject.SilentFileOpen = False
                        End Try
                    ElseIf path.IndexOf("EXAMPLE_FOLDER_") = 0 Then
                        path = path.Replace("EXAMPLE_FOLDER_", "")
                        Dim d As New DirectoryInfo(path)
                        ' Stops before the dialog if a project with the folder's name is already
                        ' open.
                        If appObject.IsProjectNameOpen(d.Name) IsNot Nothing Then
                            MsgBox("A project of this name is already contained within the current solution", MsgBoxStyle.Information, "Fabrikam Tools")
                            Exit Sub
                        End If

                        Dim dia As New AddinDialogs
                        Dim result As vTaskDialog.Forms.VDialogResult = dia.OpenExampleShowChoicesDialog(d.Name, d.FullName)
                        ' Retry and unlisted results do nothing. Continue copies the example into
                        ' the sketchbook. Yes opens the example where it is. Ok expands the node.
                        Select Case result
                            Case vTaskDialog.Forms.VDialogResult.Retry
                            Case vTaskDialog.Forms.VDialogResult.Continue
                                ' The copy destination is the sketchbook's My Examples folder plus
                                ' the example folder name, for example a Blink folder goes to My
                                ' Examples\Blink.
                                Dim path2 As New DirectoryInfo(SketchBase.CurrentMCUApplication.getSketchbookFolder.FullName & "\My Examples\" & d.Name)
                                ' An existing destination is never overwritten. The user may only
                                ' open what is already there.
                                If path2.Exists Then
                                    If vTaskDialog.Forms.VDialog.Show("A sketch or folder with this name already exists. Would you like to try to open it?", "Fabrikam Tools", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> Global.System.Windows.Forms.DialogResult.Yes Then
                                        Exit Sub
                                    End If
                                    ' Looks for the master file named after the folder, trying
                                    ' .ino first and then .pde.
                                    Dim SketchFile As New FileInfo(path2.FullName & "\" & d.Name & ".ino")
                                    If Not SketchFile.Exists Then
                                        SketchFile = New FileInfo(path2.FullName & "\" & d.Name & ".pde")
                                    End If
                                    If Not SketchFile.Exists Then
                                        MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Fabrikam Tools unable to open example")
                                        Exit Sub
                                    End If
                                    Try

                                        appObject.SilentFileOpen = True
                                        appObject.OpenOrCreateSketch(SketchFile.FullName)

                                    Catch ex As Exception
                                    Finally
                                        appObject.SilentFileOpen = False
                                    End Try
                                    Exit Sub
                                End If

                                Dim sketchPath As String = ""
                                Try
                                    ' Only finds the master sketch's future path; every file is
                                    ' copied by the call below. For example, a folder Blink
                                    ' containing Blink.ino sets sketchPath to My
                                    ' Examples\Blink\Blink.ino. The name comparison is
                                    ' case-sensitive; only the extension check is lower-cased.
                                    For Each exampleFile As FileInfo In d.GetFiles()
                                        If Array.IndexOf(codeFileExtensions, exampleFile.Extension.ToLower()) <> -1 Then
                                            Dim dest As String = path2.FullName + "\" + exampleFile.Name
                                            If (exampleFile.Name = d.Name + ".ino") Or (exampleFile.Name = d.Name + ".pde") Then
                                                sketchPath = dest
                                            End If
                                        End If
                                    Next
                                    ' The whole example tree is copied into the new folder. If
                                    ' the scan or the copy throws, the partial folder is
                                    ' removed, the error is shown and nothing is opened.
                                    CopyDirectory(d.FullName, path2.FullName, True)
                                Catch ex As Exception
                                    Try
                                        ' Removes the partly copied folder; any failure during the
                                        ' delete is ignored so the original error is still
                                        ' reported.
                                        If Directory.Exists(path2.FullName) Then Directory.Delete(path2.FullName, True)
                                    Catch
                                    End Try
                                    MsgBox("Unable to create project " & path2.FullName & vbCrLf & ex.Message, MsgBoxStyle.Information, "Fabrikam Tools")
                                    Exit Sub
                                End Try
                                Try
                                    ' An empty sketchPath means no file named after the folder
                                    ' with .ino or .pde was seen, so the copy is left in place but
                                    ' nothing is opened.
                                    If sketchPath = "" Then
                                        MsgBox("A folder has been created with the example source but a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch (.ino) source file must match", MsgBoxStyle.Information, "Fabrikam Tools unable to open example")
                                        Exit Sub
                                    End If
                                    Try
                                        appObject.SilentFileOpen = True
                                        appObject.OpenOrCreateSketch(sketchPath)
                                    Catch ex As Exception
                                    Finally
                                        appObject.SilentFileOpen = False
                                    End Try

                                Catch ex As Exception
                                    MsgBox("Unable to create project " & path2.FullName & vbCrLf & ex.Message, MsgBoxStyle.Information, "Fabrikam Tools")
                                End Try

                            Case vTaskDialog.Forms.VDialogResult.Yes ' TryAsIno
                                ' Opens the example from its own folder without copying, using the
                                ' same .ino then .pde lookup.
                                Dim SketchFile As New FileInfo(d.FullName & "\" & d.Name & ".ino")
                                If Not SketchFile.Exists Then
                                    SketchFile = New FileInfo(d.FullName & "\" & d.Name & ".pde")
                                End If
                                If Not SketchFile.Exists Then
                                    MsgBox("Unable to open this example because a master sketch file can not be found" & vbCrLf & "Tip: The sketch folder name and a sketch source file must match", MsgBoxStyle.Information, "Fabrikam Tools unable to open example")
                                    Exit Sub
                                End If
                                Try
                                    appObject.SilentFileOpen = True
                                    appObject.OpenOrCreateSketch(SketchFile.FullName)
                                Catch ex As Exception
                                Finally
                                    appObject.SilentFileOpen = False
                                End Try

                            Case vTaskDialog.Forms.VDialogResult.Ok
                                e.Node.Expand()
                            Case Else
                        End Select
                    End If
                Else
                    e.Node.Expand()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The backing field is Shared, so every instance reads and writes the same count.
    ''' </summary>
    Public Property PackagesInstalling As Integer
        Get
            Return nPackagesInstalling
        End Get
        Set(value As Integer)
            nPackagesInstalling = value
            If value > 1 Then
            End If
        End Set
    End Property
    Private Shared nPackagesInstalling As Integer = 0

    Private Sub tabC_Selected(sender As Object, e As TabControlEventArgs) Handles tabC.Selected
        ' Only the Selected action builds a page; exceptions from building are swallowed so a
        ' failing page does not break tab switching.
        If e.Action = TabControlAction.Selected Then
            Try
                doTabSelected(e.TabPageIndex)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Records the choice on the parent explorer first, so a later instance restores it. It then
    ''' builds and focuses the chosen page's control.
    ''' </summary>
    Private Sub doTabSelected(ByVal tabPageIndex As Integer)
        Try
            HasDrawn = True
            parentExplorer.SelectedTabIndex = tabPageIndex
            ' Set only while this dispatch runs; the Finally clears it even if a build throws.
            StopNodeSelectAction = True
            Dim o As Object = tabC.TabPages(tabPageIndex).Tag
            ' Matching is by the page Tag set in InitUI. A page whose Tag matches none of these
            ' branches is left unbuilt.
            If o.Equals(listBoxPlatform) Then
                BuildPlatform()
                listBoxPlatform.Select()
                listBoxPlatform.Focus()
            ElseIf o.Equals(listBoxHelp) Then
                BuildHelp()
                listBoxHelp.Select()
                listBoxHelp.Focus()
            ElseIf o.Equals(listBoxExamples) Then
                BuildExamples()
                listBoxExamples.Select()
                listBoxExamples.Focus()
            ElseIf o.Equals(ListBoxBoardsManager) Then
                BuildBoardsManager()
                ListBoxBoardsManager.Select()
                ListBoxBoardsManager.Focus()
            ElseIf o.Equals(ListBoxLibsManager) Then
                BuildLibsManager()
                ListBoxLibsManager.Select()
                ListBoxLibsManager.Focus()
            ElseIf o.Equals(listBoxWebSearch) Then
                Try
                    Dim url = "https://www.fabrikam.example/WinAppResources/ReferenceWebSearchArduino.html"
                    ' The browser navigates only while it has no URL, so returning to the tab
                    ' keeps the page the user moved to.
                    If listBoxWebSearch.Url Is Nothing Then
                        listBoxWebSearch.Navigate(url)
                    End If
                    listBoxWebSearch.Select()
                    listBoxWebSearch.Focus()

                Catch ex As Exception
                End Try
            ElseIf o.Equals(listBoxWhatsNew) Then
                Dim url = "https://www.fabrikam.example/WinAppResources/WhatsNew.html"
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

    Private Sub listBoxPlatform_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles listBoxPlatform.BeforeSelect
        ' Every selection in the installed tree is cancelled, so it never shows a selected node.
        ' Actions come from NodeMouseClick instead.
        e.Cancel = True
    End Sub

    Private Sub listBoxPlatform_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles listBoxPlatform.NodeMouseClick
        Try
            ' Clicks on the expand/collapse glyph only toggle the node and trigger no action.
            If e.Node.TreeView.HitTest(e.Location).Location = TreeViewHitTestLocations.PlusMinus Then Exit Sub
            If e.Node.Tag IsNot Nothing Then
                ' A library node adds that library to the active sketch by its folder path. A
                ' board node is recorded as recently used and then made the selected board.
                If TypeOf e.Node.Tag Is SketchLibrary Then
                    Dim lLibrary As SketchLibrary = e.Node.Tag
                    parentExplorer.AppObject.UIAddLibraryToActiveSketchByName(lLibrary.getFolder.FullName, True)
                ElseIf TypeOf e.Node.Tag Is Board Then
                    Dim lBoard As Board = e.Node.Tag
                    parentExplorer.AppObject.AppSettings.AddRecentlyUsedBoard(lBoard)
                    parentExplorer.AppObject.ExecCmdIdeAndBoardSelected(lBoard)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the child panels and trees, then the tab control, then the container passed to the
    ''' constructor, and finally the parent explorer. tabC is not null-checked because the
    ''' constructor always creates it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ListBoxBoardsManager?.Dispose()
        ListBoxLibsManager?.Dispose()
        listBoxPlatformUI?.Dispose()
        listBoxPlatform?.Dispose()
        listBoxHelpUI?.Dispose()
        listBoxHelp?.Dispose()
        listBoxExamplesUI?.Dispose()
        listBoxExamples?.Dispose()
        tabC.Dispose()
        listBoxWebSearch?.Dispose()
        listBoxWhatsNew?.Dispose()
        UI.Dispose()
        parentExplorer.Dispose()
    End Sub

    Private Sub CopyDirectory(ByVal sourceDir As String, ByVal destinationDir As String, ByVal recursive As Boolean)
        ' Get information about the source directory
        Dim dir As New DirectoryInfo(sourceDir)

        ' Check if the source directory exists
        If Not dir.Exists Then
            ' The caller catches this and stops, so a missing source ends with no copy.
            Throw New DirectoryNotFoundException(String.Format("Source directory not found: {0}", dir.FullName))
        End If

        ' Cache directories before we start copying
        Dim subdirs As DirectoryInfo() = dir.GetDirectories()

        ' Create the destination directory
        Directory.CreateDirectory(destinationDir)

        ' Get the files in the source directory and copy to the destination directory
        For Each file As FileInfo In dir.GetFiles()
            Dim targetFilePath As String = Path.Combine(destinationDir, file.Name)
            ' CopyTo is called without overwrite, so any existing target file throws. The
            ' example-copy caller treats this as failure and removes the new folder.
            file.CopyTo(targetFilePath)
        Next

        ' If recursive and copying subdirectories, recursively call this method
        If recursive Then
            For Each subdir As DirectoryInfo In subdirs
                Dim newDestinationDir As String = Path.Combine(destinationDir, subdir.Name)
                ' Each subfolder is copied to a same-named folder under the destination, repeating
                ' down the whole tree.
                CopyDirectory(subdir.FullName, newDestinationDir, True)
            Next
        End If
    End Sub

End Class
