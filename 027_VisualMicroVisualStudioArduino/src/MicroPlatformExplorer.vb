' Hosts a Visual Studio tool window that lists installed MCU applications (IDEs) in a toolbar
' combo box and shows one platform view per application in a shared content panel, swapping it
' with a setup and documentation guide. InitUI builds the toolstrip container, toolbars and combo
' boxes, and must run before RequestRefreshPlatform, which clears and rebuilds the per-application
' views from SketchBase.mcuApplications and reselects the previous entry. Selection changes go
' from the combo box handlers to OnMcuApplicationSelected, which loads the application and shows
' the view at the same list index. Theme colours are read from VSColorTheme into public fields and
' pushed recursively onto child controls by SetToolStripStyle, with themeCtlsDone keeping one pass
' from styling an object twice.
Imports Microsoft.VisualStudio.PlatformUI
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.MicroManager

Public Class MicroPlatformExplorer
    Inherits UserControl

    ''' <summary>
    ''' Passed into every MicroPlatformExplorerPlatform that RequestRefreshPlatform builds.
    ''' </summary>
    Public AppObject As AddInApp
    Public ParentWindow As Object ' 20170323
    Public VMWindowId As String

    Private WithEvents CtlAppMoreBoardsUrlPicker As ToolStripButton

    ''' <summary>
    ''' Sits on the search toolbar, which InitUI creates hidden.
    ''' </summary>
    Private WithEvents srchText As ToolStripTextBox
    ''' <summary>
    ''' Holds application captions in InstalledApps enumeration order, so its SelectedIndex also
    ''' indexes PlatformObjects and InstalledApps.ElementAt.
    ''' </summary>
    Private WithEvents listBoxApplications As ToolStripComboBox
    ''' <summary>
    ''' Its SelectedIndex maps by position into the selected application's Packages in
    ''' OnMcuPackageSelected.
    ''' </summary>
    Private WithEvents listBoxPackages As ToolStripComboBox
    ''' <summary>
    ''' Filled with platform names by OnMcuPackageSelected, and cleared and hidden whenever the
    ''' application selection changes.
    ''' </summary>
    Private WithEvents listBoxPlatforms As ToolStripComboBox
    Private WithEvents ConfigureButton As ToolStripButton
    Private WithEvents ReloadButton As ToolStripButton      ' "Rescan..."
    Private WithEvents DocButton As ToolStripButton
    ''' <summary>
    ''' The toolstrip container's content panel, assigned in InitUI; platform views and the guide
    ''' are added to it as children.
    ''' </summary>
    Private UIPlatformContainer As Control
    ''' <summary>
    ''' One view per installed application, added in the same order as listBoxApplications items;
    ''' rebuilt on every RequestRefreshPlatform.
    ''' </summary>
    Private PlatformObjects As List(Of MicroPlatformExplorerPlatform)

    ''' <summary>
    ''' The view currently shown; Nothing after a refresh that matched no application, in which case
    ''' ShowPlatformExplorer shows a message instead.
    ''' </summary>
    Private currentPlatform As MicroPlatformExplorerPlatform
    Friend SelectedTabIndex As Integer = 0
    ''' <summary>
    ''' Created on first use by ShowDocumentation and kept across refreshes, which re-add it to the
    ''' panel rather than dispose it.
    ''' </summary>
    Private DocViewerControl As MicroExplorerSetupGuideWidget
    Private AutoUpdateIndexesButton As ToolStripButton
    ' ===============================================================
    Public Window_ForeCol As Color
    ''' <summary>
    ''' Theme colour fields are filled by initTheme and read by SetCtlStyle according to the kind of
    ''' control being styled.
    ''' </summary>
    Public Window_BackCol As Color
    Public Toolbar_ForeCol As Color
    Public Toolbar_BackCol As Color
    Public Grid_ForeCol As Color
    Public Grid_BackCol As Color
    Public ComboBox_ForeCol As Color
    Public ComboBox_BackCol As Color
    Public Tab_ForeCol As Color
    Public Tab_BackCol As Color
    Public Tab_BorderCol As Color

    ''' <summary>
    ''' initTheme also copies these into the ToolWindowFrame colours that SetCtlTextStyles applies
    ''' to this control itself.
    ''' </summary>
    Public SideBarExpander_ForeColor As Color
    Public SideBarExpander_BackColor As Color
    Public ToolWindowFrame_ForeColor As Color
    Public ToolWindowFrame_BackColor As Color
    Public SelectedTab_ForeCol As Color
    Public SelectedTab_BackCol As Color

    Friend InActiveTreeText_BackCol As Color
    Friend InActiveTree_ForeCol As Color
    ''' <summary>
    ''' Visited set for a single styling pass; SetToolStripStyle replaces it before and after each
    ''' pass, so later passes style everything again.
    ''' </summary>
    Dim themeCtlsDone As List(Of Object)

    ''' <summary>
    ''' Created by InitUI and docked to fill this control; it owns the toolbar panel and the content
    ''' panel.
    ''' </summary>
    Private tsContainer As ToolStripContainer


    Public ReadOnly Property parentExplorer As MicroPlatformExplorer
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Colours are read before any toolbar exists, so they only reach child controls once InitUI or
    ''' a refresh calls RefreshColors.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.initTheme()
        AddHandler VSColorTheme.ThemeChanged, AddressOf VSColorTheme_ThemeChanged

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Reloads the colour fields, but only this control's own colours change now; children keep the
    ''' old colours until RefreshColors runs. It also pushes AddInApp.AppTimerDelayUntil three
    ''' seconds ahead and raises the shared toolchain reload flag.
    ''' </summary>
    Private Sub VSColorTheme_ThemeChanged(ByVal e As ThemeChangedEventArgs)

        Me.initTheme()
        AddInApp.AppTimerDelayUntil = DateTime.Now.AddSeconds(3)
        SketchBase.ToolChainReloadRequired = True
    End Sub

    ''' <summary>
    ''' Applies the frame colours to this control itself; any exception is ignored.
    ''' </summary>
    Private Sub SetCtlTextStyles()
        Try
            Me.BackColor = Me.ToolWindowFrame_BackColor
            Me.ForeColor = Me.ToolWindowFrame_ForeColor
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts a styling pass with an empty visited list. The Finally replaces the list again, so
    ''' objects seen in this pass do not block the next one, and all errors are swallowed.
    ''' </summary>
    <DebuggerStepThrough()>
    Friend Sub SetToolStripStyle(ByVal tool As Object)
        themeCtlsDone = New List(Of Object)
        Try
            _SetToolStripStyle(tool)
        Catch ex As Exception
        Finally
            themeCtlsDone = New List(Of Object)
        End Try
    End Sub

    '*introduced 20150715. refactored toolstrip theme code from toolbar creation
    <DebuggerStepThrough()>
    Private Sub _SetToolStripStyle(ByVal ctl As Object)
        ' Styles ctl, then each direct child, then recurses into each grandchild, so the walk
        ' descends two levels per call.
        If Not themeCtlsDone.Contains(ctl) Then
            SetCtlStyle(ctl)
            Try
                ' Controls is late-bound; for objects without it, such as ToolStripItems, the call
                ' throws and the outer Catch ends the walk for that object.
                For Each o As Object In ctl.Controls
                    SetCtlStyle(o)
                    Try
                        ' The loop variable is typed as Control, so a child that is not a Control
                        ' raises a cast error, which ends the loop for that child only.
                        For Each cctl As Control In o.Controls
                            _SetToolStripStyle(cctl)
                        Next
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub

    <DebuggerStepThrough()>
    Public Sub SetCtlStyle(ByVal o As Object)
        ' The object is marked before styling, so when a ToolStrip's items are walked from here,
        ' the recursion cannot come back to it.
        If Not themeCtlsDone.Contains(o) Then
            themeCtlsDone.Add(o)
            Try
                ' Matches on the full type name text. There is no Return in this branch, so combo
                ' boxes also get the BorderStyle step below.
                If o.GetType().ToString().Contains("ToolStripComboBox") Then
                    o.BackColor = Me.ComboBox_BackCol
                    o.ForeColor = Me.ComboBox_ForeCol
                ElseIf o.GetType().ToString().Contains("ToolStripTextBox") Then
                    o.BackColor = Me.ComboBox_BackCol
                    o.ForeColor = Me.ComboBox_ForeCol
                    Return
                ElseIf o.GetType() Is GetType(ToolStrip) Then
                    o.BackColor = Me.Toolbar_BackCol
                    o.ForeColor = Me.Toolbar_ForeCol
                    Try
                        Dim ts As ToolStrip = CType(o, ToolStrip)
                        ' Items are ToolStripItems, not child Controls, so each goes through
                        ' _SetToolStripStyle to get SetCtlStyle; its own Controls walk then fails
                        ' and is caught.
                        For Each cb As Object In ts.Items
                            _SetToolStripStyle(cb)
                        Next
                    Catch ex As Exception

                    End Try
                    Return
                ElseIf o.GetType().BaseType() Is GetType(TreeView) Then
                    o.BackColor = Me.Window_BackCol
                    o.ForeColor = Me.Window_ForeCol
                    Return
                ElseIf o.GetType() Is GetType(FlatTabControl.FlatTabControl) Then
                    Dim cbtab As FlatTabControl.FlatTabControl = CType(o, FlatTabControl.FlatTabControl)
                    cbtab.myBackColor = Me.Tab_BackCol
                    cbtab.myForeColor = Me.Tab_ForeCol
                    cbtab.myBorderColor = Me.Tab_BorderCol
                    cbtab.mySelectedTabBackColor = Me.SelectedTab_BackCol
                    cbtab.mySelectedTabForeColor = Me.SelectedTab_ForeCol

                    For Each cbcpg As TabPage In cbtab.TabPages
                    Next
                ElseIf o.GetType() Is GetType(TreeView) Then
                    o.BackColor = Me.Window_BackCol
                    o.ForeColor = Me.Window_ForeCol

                ElseIf o.GetType() Is GetType(TabPage) Then
                    ' silently ignore this
                Else
                    ' Late-bound; objects without BackColor or ForeColor throw and are skipped.
                    Try
                        o.BackColor = Me.Toolbar_BackCol
                        o.ForeColor = Me.Toolbar_ForeCol
                    Catch ex As Exception
                    End Try

                    ' A second late-bound try, for objects whose colours live on a Style member;
                    ' others throw and are skipped.
                    Try
                        o.Style.BackColor = Me.Toolbar_BackCol
                        o.Style.ForeColor = Me.Toolbar_ForeCol
                    Catch ex As Exception
                    End Try
                End If

                ' Little test to make controls flat
                Try
                    ' Reached by combo boxes, FlatTabControl, plain TreeView, TabPage and the Else
                    ' branch; the branches that Return skip it, and objects without BorderStyle
                    ' throw harmlessly.
                    o.BorderStyle = BorderStyle.None
                Catch ex As Exception

                End Try

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Toolbar and grid colours reuse the tool window text colour for their foreground. The frame
    ''' colours are copied from the page sidebar expander keys, and only this control is restyled
    ''' here.
    ''' </summary>
    Private Sub initTheme()

        Me.Window_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey)
        Me.Window_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)
        Me.Toolbar_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.CommandBarGradientBeginColorKey)
        Me.Toolbar_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)

        Me.Grid_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey)
        Me.Grid_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTextColorKey)

        Me.ComboBox_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxTextColorKey)
        Me.ComboBox_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ComboBoxBackgroundColorKey)

        Me.SelectedTab_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabSelectedTabColorKey)
        Me.SelectedTab_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabSelectedTextColorKey)
        Me.Tab_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabGradientBeginBrushKey)
        Me.Tab_ForeCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabTextColorKey)

        Me.Tab_BorderCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowTabBorderColorKey)
        Me.SideBarExpander_ForeColor = VSColorTheme.GetThemedColor(EnvironmentColors.PageSideBarExpanderTextColorKey)
        Me.SideBarExpander_BackColor = VSColorTheme.GetThemedColor(EnvironmentColors.PageSideBarExpanderBodyColorKey)

        Me.ToolWindowFrame_ForeColor = Me.SideBarExpander_ForeColor
        Me.ToolWindowFrame_BackColor = Me.SideBarExpander_BackColor

        Me.SetCtlTextStyles()
    End Sub


    ''' <summary>
    ''' Hides the guide first because both share the content panel and DocButton's checked state
    ''' must follow whichever is visible.
    ''' </summary>
    Private Sub ShowPlatformExplorer()
        If currentPlatform IsNot Nothing Then

            Me.HideDocumentation()
            currentPlatform.Show()

        Else
            MessageBox.Show("Visual Micro can not switch to explorer view because an IDE has not been configured" & vbCrLf & vbCrLf _
                            & "Please click the Configure button and set location(s) for your installed ide(s) (ie: the folder that contains the arduino.exe)")
        End If
    End Sub

    Private Sub HidePlatformExplorer()
        If currentPlatform IsNot Nothing Then
            currentPlatform.Hide()
        End If
    End Sub

    ''' <summary>
    ''' The guide is re-added when it is not among the panel's direct children, because
    ''' RequestRefreshPlatform clears the panel's Controls. Find with False searches direct children
    ''' only, by the name set here.
    ''' </summary>
    Private Sub ShowDocumentation()
        Me.HidePlatformExplorer()
        If Me.DocViewerControl Is Nothing Then
            Me.DocViewerControl = New MicroExplorerSetupGuideWidget
            Me.DocViewerControl.Name = "VmDocViewer"
        End If
        If Me.UIPlatformContainer.Controls.Find("VmDocViewer", False).Length = 0 Then
            Me.UIPlatformContainer.Controls.Add(Me.DocViewerControl)

        End If
        Me.DocViewerControl.Show()
        ' DocButton_Click reads this state to decide which view to switch to, so Checked must mean
        ' the guide is showing.
        Me.DocButton.CheckState = CheckState.Checked
    End Sub

    ''' <summary>
    ''' Unchecks the button even when the guide was never created.
    ''' </summary>
    Private Sub HideDocumentation()
        If Not (Me.DocViewerControl Is Nothing) Then
            Me.DocViewerControl.Hide()
        End If
        Me.DocButton.CheckState = CheckState.Unchecked
    End Sub

    '20170321: intended to be a new method to use to request refresh atfer saving settings in the main form
    '          it will remember last selected app name, and if available will select it,  otherwise will  "start again".
    Public Function RequestRefreshPlatform() As Boolean
        ' Returns True after a rebuild and False on any exception or when the call had to be
        ' marshalled to the UI thread.
        Dim refreshed As Boolean = True
        Try
            Dim appName As String = ""
            Dim selectedTab As Integer = -1
            Try
                ' The marshalled call runs the whole refresh on the UI thread, but its result is
                ' dropped and this caller gets False.
                If Me.InvokeRequired Then
                    Invoke(New emptyParamActionConsumer(Sub()
                                                            Me.RequestRefreshPlatform()
                                                        End Sub))
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try

            Try
                ' Hides the guide before the rebuild, and unchecks DocButton.
                Me.HideDocumentation()

                If Me.currentPlatform IsNot Nothing Then
                    selectedTab = Me.currentPlatform.PExplorerTabPages.SelectedIndex
                End If

            Catch ex As Exception

            End Try

            If Me.listBoxApplications IsNot Nothing Then
                Try
                    ' With no selection the indexer throws and appName stays empty, which makes
                    ' the matching below fall back to the current application by name.
                    appName = Me.listBoxApplications.Items(Me.listBoxApplications.SelectedIndex)
                Catch ex As Exception

                End Try
                ' *Reset components that get repopulated
                Me.listBoxApplications.Items.Clear()
                Me.listBoxApplications.Text = ""
            End If

            If Not (Me.PlatformObjects Is Nothing) Then
                PlatformObjects.Clear()
            End If
            ' The old list is cleared and then replaced, so views are added to a fresh list in
            ' InstalledApps order.
            PlatformObjects = New List(Of MicroPlatformExplorerPlatform)

            Me.listBoxPlatforms.Items.Clear()

            ' *20121105: failed attempt to reset control focus so that tab pages update?
            UIPlatformContainer.Padding = New Padding(5)
            ' This removes every platform view and the setup guide from the content panel. Later
            ' views are added to the now-empty panel. The old views are disposed; the guide is
            ' kept for reuse.
            For i As Integer = UIPlatformContainer.Controls.Count - 1 To 0 Step -1
                ' Walking backwards keeps the indexes valid, since a disposed control leaves its
                ' parent's collection.
                If UIPlatformContainer.Controls(i) IsNot Me.DocViewerControl Then UIPlatformContainer.Controls(i).Dispose()
            Next
            ' This removes the guide too, which is not disposed; ShowDocumentation adds it back
            ' when it is needed.
            UIPlatformContainer.Controls.Clear()
            Me.currentPlatform = Nothing

            ' With no installed applications the guide shows its first-steps page and the refresh
            ' counts as successful, with the IDE list left empty.
            If SketchBase.mcuApplications.InstalledApps.Count = 0 Then
                Me.ShowDocumentation()
                Me.DocViewerControl.ShowVmDocFirstStepsSetupGuide()
                Return True
            End If

            '20171114: for the Combo selected ide index
            Dim selectedIde As Integer = 0

            '20171019 add changes to use mcuApplication objects and remove ide type
            For Each mcuApp As TorneZaAPI.MCUApplication In SketchBase.mcuApplications.InstalledApps.Values
                Dim name As String = mcuApp.getName()

                Me.listBoxApplications.Items.Add(mcuApp.getCaption())
                ' Lets the window repaint while the views are built, and also lets queued events
                ' run in the middle of the rebuild.
                Application.DoEvents()

                ' Every view gets the shared content panel, and its position in PlatformObjects
                ' matches this caption's combo index.
                Dim platformEx = New MicroPlatformExplorerPlatform(Me, Me.AppObject,
                                                                   Me.UIPlatformContainer,
                                                                   mcuApp.getName(), mcuApp)
                Me.PlatformObjects.Add(platformEx)

                '20171111: select the last selected ide
                If appName = mcuApp.getCaption() And Not String.IsNullOrEmpty(appName) Or (SketchBase.mcuApplicationCurrent.getName() = name And String.IsNullOrEmpty(appName)) Then
                    Me.currentPlatform = platformEx
                    ' Setting SelectedIndex raises SelectedIndexChanged, whose handler also runs
                    ' OnMcuApplicationSelected. The view at this index was added just above, so it
                    ' exists by then.
                    Me.listBoxApplications.SelectedIndex = selectedIde
                    Try
                        Me.OnMcuApplicationSelected()
                    Catch ex As Exception

                    End Try
                End If
                ' Counts the entries added so far; for the first application it is 0, for the
                ' second 1, matching each combo index.
                selectedIde += 1
            Next

        Catch ex As Exception
            ' Even after a failure, RefreshColors below still restyles whatever was built.
            refreshed = False
        End Try

        Try
            ' Restyles the newly built views and the combo boxes with the current theme.
            RefreshColors()
        Catch ex As Exception
        End Try

        Return refreshed
    End Function

    ''' <summary>
    ''' Clears and hides the package and platform combos, hides the old view, then loads the
    ''' selected application and shows the view at the same index. An empty selection or an
    ''' out-of-range index returns with no view shown.
    ''' </summary>
    Private Sub OnMcuApplicationSelected()
        Try
            Me.listBoxPackages.Items.Clear()
            Me.listBoxPackages.Text = ""
            Me.listBoxPackages.Visible = False ' *20170317 hide combo until index data loaded and packages populated

            Me.listBoxPlatforms.Items.Clear()
            Me.listBoxPlatforms.Text = ""
            Me.listBoxPlatforms.Visible = False ' *20170317 hide combo until index data loaded and platforms populated
            If currentPlatform IsNot Nothing Then
                currentPlatform.Hide()
            End If

            If Me.listBoxApplications.SelectedIndex = -1 Then
                Return
            End If
            Dim selected As Integer = Me.listBoxApplications.SelectedIndex
            Dim selectName As String = Me.listBoxApplications.SelectedItem.ToString()

            Dim ide As TorneZaAPI.MCUApplication
            Try
                ' ElementAt enumerates the dictionary, so this relies on the same order that
                ' RequestRefreshPlatform used to fill the combo.
                ide = SketchBase.mcuApplications.InstalledApps.ElementAt(Me.listBoxApplications.SelectedIndex).Value
                ' Loading happens here on selection, so each application is loaded only when the
                ' user first picks it.
                ide.LoadAppIfNotLoaded()
                ide.ShowFinalListOfMessages("Error(s) were found loading some package index files.")
            Catch ex2 As ArgumentOutOfRangeException
                Return
            End Try


            Try
                ' PlatformObjects shares the combo's index; a missing entry is caught and leaves
                ' the view hidden.
                currentPlatform = PlatformObjects(Me.listBoxApplications.SelectedIndex)
                currentPlatform.Show()

            Catch ex As Exception
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills the platform combo with the names of the selected package's platforms and selects the
    ''' first one. Both the application and the package are found by position.
    ''' </summary>
    Private Sub OnMcuPackageSelected()
        Try
            Me.listBoxPlatforms.Items.Clear()
            Me.listBoxPlatforms.Text = ""
            If Me.listBoxApplications.SelectedIndex = -1 Then
                Return
            End If

            If Me.listBoxPackages.SelectedIndex = -1 Then
                Return
            End If

            Dim selectName As String = Me.listBoxApplications.SelectedItem.ToString()
            Dim application As TorneZaAPI.MCUApplication = SketchBase.mcuApplications.InstalledApps.ElementAt(Me.listBoxApplications.SelectedIndex).Value
            Dim selectPack As String = Me.listBoxPackages.SelectedItem.ToString()
            ' Relies on the package combo listing the items in the Packages dictionary's
            ' enumeration order.
            Dim kvpPackage As KeyValuePair(Of String, MCUTargetPackage) = application.Packages.ElementAt(Me.listBoxPackages.SelectedIndex)
            With kvpPackage.Value
                For Each plat As TorneZaAPI.MCUTargetPlatform In .platforms
                    Me.listBoxPlatforms.Items.Add(plat.Name)
                Next
                If Me.listBoxPlatforms.Items.Count > 0 Then
                    Me.listBoxPlatforms.SelectedIndex = 0
                End If
            End With

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each toolbar's Tag holds its home panel; when a drag ends with the toolbar moved elsewhere,
    ''' it is put back there.
    ''' </summary>
    Private Sub topToolStrip_EndDrag(sender As Object, e As System.EventArgs)
        ' From http://stackoverflow.com/questions/18177571/preventing-toolstrips-from-being-dragged-outside-the-containing-toolstripcontain
        ' keeps the tool always inside its parent
        Dim ts As ToolStrip = CType(sender, ToolStrip)
        ' Toolbars without a Tag, or already in their home panel, are left where they are.
        If ts.Tag IsNot Nothing AndAlso ts.Tag IsNot ts.Parent Then
            ts.Parent = CType(ts.Tag, Control)
        End If
    End Sub


    Private WithEvents themeRefreshButton As ToolStripButton



    ''' <summary>
    ''' Marshals to the UI thread, then creates the container, three borderless toolbars
    ''' (documentation button, IDE controls, hidden search) and the content panel, and finally
    ''' styles them.
    ''' </summary>
    Public Sub InitUI()
        Try
            If Me.InvokeRequired Then
                Invoke(New emptyParamActionConsumer(AddressOf InitUI))
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            ' We need to add the tool bars
            Dim tsContainer As ToolStripContainer = New ToolStripContainer
            Me.tsContainer = tsContainer
            tsContainer.Dock = DockStyle.Fill
            Controls.Add(tsContainer)

            tsContainer.TopToolStripPanelVisible = True

            Dim UItoolsPanelTop As ToolStripPanel = tsContainer.TopToolStripPanel

            Dim topToolStrip As ToolStipBorderless = New ToolStipBorderless
            topToolStrip.GripStyle = ToolStripGripStyle.Hidden
            ' Uses the renderer that draws no toolstrip border.
            topToolStrip.Renderer = New MySR
            UItoolsPanelTop.Controls.Add(topToolStrip)
            ' Records the home panel that topToolStrip_EndDrag restores.
            topToolStrip.Tag = UItoolsPanelTop

            ' Suppress dragging the toolbar out of its panel
            AddHandler topToolStrip.EndDrag, AddressOf topToolStrip_EndDrag

            Dim buttonToolStrip As ToolStipBorderless = New ToolStipBorderless
            buttonToolStrip.GripStyle = ToolStripGripStyle.Hidden
            buttonToolStrip.Renderer = New MySR
            UItoolsPanelTop.Controls.Add(buttonToolStrip)
            buttonToolStrip.Tag = UItoolsPanelTop
            AddHandler buttonToolStrip.EndDrag, AddressOf topToolStrip_EndDrag

            'https://msdn.microsoft.com/en-us/library/cc168488.aspx
            DocButton = New ToolStripButton
            DocButton.CheckState = CheckState.Unchecked
            DocButton.ToolTipText = "This button toggles between viewing the Visual Micro documentation guide and the IDE explorer."
            DocButton.Image = My.Resources.VisualMicroMedium
            ' DocButton has no CheckOnClick, so its checked state changes only through
            ' ShowDocumentation and HideDocumentation.
            buttonToolStrip.Items.Add(DocButton)

            Dim lbl As ToolStripLabel = New ToolStripLabel
            lbl.Text = "IDE"
            lbl.ToolTipText = "A configurable list of installed IDE's that provide compile and build tools for different makes and models of boards." & vbCrLf & "Click the configure button to add/remove or change ide locations"
            topToolStrip.Items.Add(lbl)
            Me.listBoxApplications = New ToolStripComboBox()
            Me.listBoxApplications.ToolTipText = "Click the configure button on the right of this list to add/remove IDE's and/or change ide locations."
            ' Placeholder text until RequestRefreshPlatform clears it and adds real captions.
            Me.listBoxApplications.Text = "0 Configured"
            Me.listBoxApplications.Width = 200
            topToolStrip.Items.Add(Me.listBoxApplications)
            Me.listBoxPackages = New ToolStripComboBox()
            ' The package and platform combos start hidden.
            Me.listBoxPackages.Visible = False
            topToolStrip.Items.Add(Me.listBoxPackages)
            Me.listBoxPlatforms = New ToolStripComboBox()
            Me.listBoxPlatforms.Visible = False
            topToolStrip.Items.Add(Me.listBoxPlatforms)
            Me.ReloadButton = New System.Windows.Forms.ToolStripButton()
            Me.ReloadButton.Text = "Rescan"
            Me.ReloadButton.ToolTipText = "Rescan installed board packages to detect and reload updates" & vbCrLf & "Configuration changes can be made in various ways such as:- windows explorer, another IDE."

            topToolStrip.Items.Add(Me.ReloadButton)

            Dim orig As ToolStripSeparator = New ToolStripSeparator
            topToolStrip.Items.Add(orig)

            Me.ConfigureButton = New System.Windows.Forms.ToolStripButton()
            Me.ConfigureButton.Text = "IDE Locations"
            Me.ConfigureButton.ToolTipText = "NOTE: An IDE location is requied for access to the built in boards and libraries that are installed with the Arduino IDE. " & vbCrLf & "Additional board support package urls (package_?_index.json) may also be provided (tip: use auto discovery to automatically add BSP packages)" & vbCrLf & "Configure specific IDE locations" & vbCrLf & "Override the sketch book folder location"
            topToolStrip.Items.Add(Me.ConfigureButton)

            Me.themeRefreshButton = New System.Windows.Forms.ToolStripButton
            ' Starts hidden; its click handler hides it again after restyling.
            themeRefreshButton.Visible = False
            themeRefreshButton.Text = "Refresh Colors"
            themeRefreshButton.ToolTipText = "Click this button or restart the IDE to display the new theme colors"

            topToolStrip.Items.Add(themeRefreshButton)

            Dim searchToolStrip As ToolStipBorderless = New ToolStipBorderless
            searchToolStrip.GripStyle = ToolStripGripStyle.Hidden
            searchToolStrip.Renderer = New MySR
            UItoolsPanelTop.Controls.Add(searchToolStrip)
            searchToolStrip.Tag = UItoolsPanelTop
            AddHandler searchToolStrip.EndDrag, AddressOf topToolStrip_EndDrag
            ' The search toolbar and its text box are built but left hidden.
            searchToolStrip.Visible = False

            lbl = New ToolStripLabel
            lbl.Text = "Find"
            searchToolStrip.Items.Add(lbl)
            Me.srchText = New ToolStripTextBox
            searchToolStrip.Items.Add(Me.srchText)

            Dim temp As ToolStripContentPanel = tsContainer.ContentPanel
            ' Must be set before RequestRefreshPlatform or ShowDocumentation uses the panel.
            Me.UIPlatformContainer = temp

            Me.RefreshColors()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies the frame colours to this control, then walks every reachable child, starting from
    ''' this control.
    ''' </summary>
    Private Sub RefreshColors()
        ' enumerate and set control and tree view theme colors
        Call SetCtlTextStyles()
        Call SetToolStripStyle(Me)
    End Sub

    ''' <summary>
    ''' Exceptions from the package handler are swallowed so a bad selection cannot escape the
    ''' event.
    ''' </summary>
    Private Sub listBoxPackages_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listBoxPackages.SelectedIndexChanged
        Try
            Me.OnMcuPackageSelected()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions from the application handler are swallowed too.
    ''' </summary>
    Private Sub listBoxApplications_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listBoxApplications.SelectedIndexChanged
        Try
            Me.OnMcuApplicationSelected()
        Catch
        End Try
    End Sub

    Private Sub CtlAppMoreBoardsUrlPicker_Click(sender As Object, e As EventArgs) Handles CtlAppMoreBoardsUrlPicker.Click
    End Sub

    ''' <summary>
    ''' Hides itself, then reapplies the current theme fields to all reachable controls.
    ''' </summary>
    Private Sub themeRefreshButton_Click(sender As Object, e As EventArgs) Handles themeRefreshButton.Click
        Me.themeRefreshButton.Visible = False
        Me.RefreshColors()
    End Sub

    ''' <summary>
    ''' Passes the selected caption to the dialog, or an empty string if the combo does not exist. A
    ''' successful dialog only raises the reload flag and does not rebuild the list here.
    ''' </summary>
    Private Sub ConfigureButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ConfigureButton.Click
        Dim retVal As Boolean
        Dim selectedIde As String = ""
        If Not Me.listBoxApplications Is Nothing Then
            selectedIde = Me.listBoxApplications.SelectedItem
        End If
        retVal = AddinDialogs.RunConfigurePluginDialog(selectedIde)
        Try
            If retVal Then
                SketchBase.ToolChainReloadRequired = True
            End If
        Catch

        End Try
    End Sub

    ' "Rescan..." Reload the selected board cache 
    Private Sub ReloadButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReloadButton.Click

        If Me.currentPlatform IsNot Nothing Then
            Try
                ' Clears the current application's cached board URLs; failures are ignored and the
                ' reload flag is still set.
                Me.currentPlatform.mcuApplication.clearCachedBoardUrls()
            Catch ex As Exception

            End Try
        End If
        SketchBase.ToolChainReloadRequired = True
    End Sub

    ''' <summary>
    ''' Unchecked means the explorer is showing, so a click switches to the guide, opening its index
    ''' page if no page is loaded yet; otherwise the click returns to the explorer.
    ''' </summary>
    Private Sub DocButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DocButton.Click
        If Me.DocButton.Checked = False Then
            Me.ShowDocumentation()
            If Me.DocViewerControl.Url Is Nothing Then
                Me.DocViewerControl.ShowVmDocIndex()
            End If
            Exit Sub
        End If
        Me.ShowPlatformExplorer()
    End Sub

    ''' <summary>
    ''' Parameterless delegate used to marshal InitUI and RequestRefreshPlatform onto the UI thread
    ''' through Invoke.
    ''' </summary>
    Public Delegate Sub emptyParamActionConsumer()

    ''' <summary>
    ''' System renderer whose empty border override means the toolstrip border is never drawn.
    ''' </summary>
    Public Class MySR
        Inherits ToolStripSystemRenderer

        ' * Added to "remove" the toolstrip border renderer.
        Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        End Sub

    End Class

    ''' <summary>
    ''' ToolStrip subclass used for all three toolbars; their missing border comes from MySR, which
    ''' InitUI assigns to each.
    ''' </summary>
    Public Class ToolStipBorderless
        Inherits ToolStrip
        ' *** Control
        Private cbBorderColor As Color = Color.Gray
        Private cbBorderPen As New Pen(SystemColors.Window)

        ' *** Constructor(s)
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Forwards the initial items to the ToolStrip base constructor.
        ''' </summary>
        Public Sub New(ByVal ParamArray items() As ToolStripItem)
            MyBase.New(items)
        End Sub

    End Class
End Class
