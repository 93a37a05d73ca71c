' Hosts a themed Visual Studio tool window that lists the installed MCU applications from
' SketchBase.mcuApplications.InstalledApps in a toolbar combo box. It shows one
' MicroPlatformExplorerPlatform view per application in a shared content panel, or a setup-guide
' widget when no application is installed. InitUI builds the tool strips and sets
' UIPlatformContainer, so it must run before RequestRefreshPlatform, which disposes and rebuilds
' the list and the views. PlatformObjects, the combo box items and the InstalledApps enumeration
' are kept in the same order, so one selected index addresses all three. initTheme reads theme
' colors into the public fields, and SetToolStripStyle pushes them through the control tree using
' a visited list.
Imports Microsoft.VisualStudio.PlatformUI
Imports Visual.Micro.TorneZaAPI
Imports EnvDTE
Imports Visual.Micro.Visual.Studio.Arduino.Configuration

Public Class MicroPlatformExplorer
    Inherits UserControl

    ''' <summary>
    ''' Passed to every MicroPlatformExplorerPlatform that RequestRefreshPlatform creates.
    ''' </summary>
    Public AppObject As AddInApp
    Public ParentWindow As Object
    Public VMWindowId As String

    ''' <summary>
    ''' Returns this same instance.
    ''' </summary>
    Public ReadOnly Property parentExplorer As MicroPlatformExplorer
        Get
            Return Me
        End Get
    End Property

    'ctl name CtlAppMoreBoardsUrlPicker
    Private WithEvents CtlAppMoreBoardsUrlPicker As ToolStripButton

    'ctl name srchText
    Private WithEvents srchText As ToolStripTextBox

    'ctl name listBoxApplications
    Private WithEvents listBoxApplications As ToolStripComboBox

    'ctl name listBoxPackages
    Private WithEvents listBoxPackages As ToolStripComboBox

    'ctl name listBoxPlatforms
    Private WithEvents listBoxPlatforms As ToolStripComboBox

    'ctl name ConfigureButton
    Private WithEvents ConfigureButton As ToolStripButton

    'ctl name ReloadButton
    Private WithEvents ReloadButton As ToolStripButton

    'ctl name DocButton
    Private WithEvents DocButton As ToolStripButton

    ''' <summary>
    ''' Set by InitUI to the ToolStripContainer's content panel. Every platform view and the doc
    ''' viewer live here, and RequestRefreshPlatform disposes all of its children on each rebuild.
    ''' </summary>
    Dim UIPlatformContainer As System.Windows.Forms.Control
    ''' <summary>
    ''' Parallel to listBoxApplications.Items: entry i is the view for item i and for
    ''' InstalledApps.ElementAt(i).
    ''' </summary>
    Dim PlatformObjects As List(Of MicroPlatformExplorerPlatform)
    ''' <summary>
    ''' The view currently shown. It is Nothing after a rebuild until an application matches, and
    ''' ShowPlatformExplorer then shows a message instead of a view.
    ''' </summary>
    Dim currentPlatform As MicroPlatformExplorerPlatform
    Friend SelectedTabIndex As Integer = 0

    ''' <summary>
    ''' Created lazily by ShowDocumentation and recreated there once a rebuild has disposed it.
    ''' </summary>
    Dim DocViewerControl As MicroManager.MicroExplorerSetupGuideWidget

    Dim AutoUpdateIndexesButton As ToolStripButton

    ''' <summary>
    ''' Theme colors filled by initTheme and read by SetCtlStyle when styling controls.
    ''' </summary>
    Public Window_ForeCol As Color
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
    Public SideBarExpander_ForeColor As Color
    Public SideBarExpander_BackColor As Color

    Public ToolWindowFrame_ForeColor As Color
    Public ToolWindowFrame_BackColor As Color

    Public SelectedTab_ForeCol As Color
    Public SelectedTab_BackCol As Color
    Friend InActiveTreeText_BackCol As Color
    Friend InActiveTree_ForeCol As Color
    ''' <summary>
    ''' Debounce timestamp for theme-change events. It starts at construction time, so an event in
    ''' the first 5 seconds is ignored too.
    ''' </summary>
    Dim LastThemeChange As Date = Date.Now

    Private Sub VSColorTheme_ThemeChanged(e As ThemeChangedEventArgs)
        ' Events closer than 5 seconds to the last handled one are dropped. Example: handled at
        ' t=0, an event at t=3 is ignored, and an event at t=7 is handled and restarts the window.
        If (Date.Now - LastThemeChange).TotalSeconds > 5 Then
            LastThemeChange = Date.Now
            Me.initTheme()
            Helper.VSPackage.RefreshMicroPlatformExplorerIfOpen()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Colors are read before any UI exists. InitUI and RequestRefreshPlatform read them again
        ' later.
        Me.initTheme()
        AddHandler Microsoft.VisualStudio.PlatformUI.VSColorTheme.ThemeChanged, AddressOf Me.VSColorTheme_ThemeChanged
    End Sub

    Dim themeCtlsDone As List(Of Object)

    ''' <summary>
    ''' Applies the frame colors to this control itself. Any failure is swallowed so theming never
    ''' stops construction.
    ''' </summary>
    Private Sub SetCtlTextStyles()
        Try
            Me.BackColor = Me.ToolWindowFrame_BackColor
            Me.ForeColor = Me.ToolWindowFrame_ForeColor
        Catch ex As Exception

        End Try
    End Sub

    <DebuggerStepThrough()> Friend Sub SetToolStripStyle(ByVal tool As Object)
        ' The visited list is fresh before the walk and reset again afterwards, so every call
        ' restyles the whole tree rather than skipping controls done by an earlier call.
        themeCtlsDone = New List(Of Object)
        Try
            _SetToolStripStyle(tool)
        Catch ex As Exception
        Finally
            themeCtlsDone = New List(Of Object)
        End Try
    End Sub

    <DebuggerStepThrough()>
    Private Sub _SetToolStripStyle(ByVal ctl As Object)
        ' The visited check stops an object from being styled twice and stops loops in the control
        ' tree.
        If Not themeCtlsDone.Contains(ctl) Then
            SetCtlStyle(ctl)
            Try
                ' Controls is accessed late-bound. Objects with no Controls member throw here, and
                ' the outer Catch ends the walk for that object only.
                For Each c In ctl.Controls
                    Try
                        SetCtlStyle(c)
                        Try
                            ' Direct children are styled by SetCtlStyle. Their own children go
                            ' back through _SetToolStripStyle, so the walk reaches every depth.
                            For Each ctl1 As System.Windows.Forms.Control In c.Controls
                                Try
                                    _SetToolStripStyle(ctl1)
                                Catch ex As Exception

                                End Try
                            Next
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub

    <DebuggerStepThrough()>
    Public Sub SetCtlStyle(ByVal o As Object)
        If Not themeCtlsDone.Contains(o) Then
            ' The object is marked before styling, so a nested call reaching it again does
            ' nothing.
            themeCtlsDone.Add(o)
            Try

                ' Matching on the type name string also catches any type whose full name contains
                ' this text.
                If (o.GetType.ToString.Contains("ToolStripComboBox")) Then
                    o.BackColor = Me.ComboBox_BackCol
                    o.ForeColor = Me.ComboBox_ForeCol
                ElseIf (o.GetType.ToString.Contains("ToolStripTextBox")) Then
                    o.BackColor = Me.ComboBox_BackCol
                    o.ForeColor = Me.ComboBox_ForeCol
                    ' Returning here skips the border reset at the end of the method.
                    Exit Sub
                ElseIf (o.GetType() Is GetType(ToolStrip)) Then
                    o.BackColor = Me.Toolbar_BackCol
                    o.ForeColor = Me.Toolbar_ForeCol
                    Try
                        Dim ts As ToolStrip = o
                        For Each tsctlitem In ts.Items
                            ' Items are not controls, so they are walked separately through the
                            ' recursive helper.
                            _SetToolStripStyle(tsctlitem)
                        Next
                    Catch ex As Exception

                    End Try
                    Exit Sub
                ElseIf (o.GetType.BaseType Is GetType(TreeView)) Then
                    o.BackColor = Me.Window_BackCol
                    o.ForeColor = Me.Window_ForeCol
                    Exit Sub
                ElseIf (o.GetType() Is GetType(FlatTabControl.FlatTabControl)) Then
                    ' FlatTabControl exposes its own color properties instead of BackColor and
                    ' ForeColor.
                    With CType(o, FlatTabControl.FlatTabControl)
                        .myBackColor = Me.Tab_BackCol
                        .myForeColor = Me.Tab_ForeCol
                        .myBorderColor = Me.Tab_BorderCol
                        .mySelectedTabBackColor = Me.SelectedTab_BackCol
                        .mySelectedTabForeColor = Me.SelectedTab_ForeCol
                        For Each tc As TabPage In .TabPages
                        Next
                    End With
                ElseIf (o.GetType() Is GetType(TreeView)) Then
                    o.BackColor = Me.Window_BackCol
                    o.ForeColor = Me.Window_ForeCol
                ElseIf (o.GetType() Is GetType(TabPage)) Then
                    'dont change colors of a tab page
                Else
                    Try

                        ' Late-bound. Objects without these properties throw and are left
                        ' unchanged.
                        o.BackColor = Me.Toolbar_BackCol
                        o.ForeColor = Me.Toolbar_ForeCol
                    Catch ex As Exception

                    End Try
                    Try
                        ' Style is set late-bound for controls that have a Style object.
                        ' IdeInstalledSystemManagerUI is left with its own styling.
                        If (o.GetType() IsNot GetType(MicroManager.IdeInstalledSystemManagerUI)) Then
                            o.Style.BackColor = Me.Toolbar_BackCol
                            o.Style.ForeColor = Me.Toolbar_ForeCol
                        End If
                    Catch ex As Exception

                    End Try
                End If
                Try
                    ' Border removal applies to everything reaching this point except the two
                    ' excluded types. Both sides of And are always evaluated.
                    If Not (o.GetType() Is GetType(FlatTabControl.FlatTabControl)) And Not (o.GetType() Is GetType(MicroManager.IdeInstalledSystemManagerUI)) Then
                        o.BorderStyle = BorderStyle.None
                    End If
                Catch ex As Exception

                End Try
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads every color from the current Visual Studio theme, then applies the frame colors to
    ''' this control.
    ''' </summary>
    Private Sub initTheme()

        Me.Window_BackCol = VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBackgroundColorKey) 'backdrop of options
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

        ' The frame uses the side bar expander colors rather than the tool window colors.
        Me.ToolWindowFrame_ForeColor = Me.SideBarExpander_ForeColor
        Me.ToolWindowFrame_BackColor = Me.SideBarExpander_BackColor

        SetCtlTextStyles()

    End Sub

    ''' <summary>
    ''' Switches from the documentation guide back to the selected IDE view. Without a current view
    ''' it explains how to configure an IDE location.
    ''' </summary>
    Private Sub ShowPlatformExplorer()
        If (currentPlatform IsNot Nothing) Then
            HideDocumentation()
            currentPlatform.Show()
        Else
            MessageBox.Show("Visual Micro can not switch to explorer view because an IDE has not been configured" & vbNewLine & vbNewLine & "Please click the Configure button and set location(s) for your installed ide(s) (ie: the folder that contains the arduino.exe)")
        End If

    End Sub

    Private Sub HidePlatformExplorer()
        If (currentPlatform IsNot Nothing) Then
            currentPlatform.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Hides the IDE view and shows the guide widget, creating it if needed. UIPlatformContainer
    ''' must already be set by InitUI.
    ''' </summary>
    Private Sub ShowDocumentation()
        Me.HidePlatformExplorer()

        If (DocViewerControl Is Nothing OrElse DocViewerControl.IsDisposed) Then
            DocViewerControl = New MicroManager.MicroExplorerSetupGuideWidget()
            DocViewerControl.Name = "VmDocViewer"
        End If

        ' Looking the widget up by name stops it from being added to the container a second time.
        If (UIPlatformContainer.Controls.Find("VmDocViewer", False).Length = 0) Then
            UIPlatformContainer.Controls.Add(DocViewerControl)
        End If

        DocViewerControl.Show()
        DocButton.CheckState = CheckState.Checked

    End Sub

    Private Sub HideDocumentation()
        If (DocViewerControl IsNot Nothing) Then
            DocViewerControl.Hide()
        End If
        DocButton.CheckState = CheckState.Unchecked
    End Sub


    ''' <summary>
    ''' Purple starts the fingerprint on a value the theme is unlikely to use, so the first
    ''' RefreshColors call styles the tree.
    ''' </summary>
    Dim LastThemeRefreshed As Color = Color.Purple
    ''' <summary>
    ''' One hour in the past, so the first refresh is never treated as still running.
    ''' </summary>
    Dim RefreshStartedAt As Date = Date.Now().AddHours(-1)
    Dim IsRefreshing As Boolean = False
    ''' <summary>
    ''' Rebuilds the application list and one view per application, then restores the selection.
    ''' Returns True after a rebuild, and False when the call is handed to the UI thread or a
    ''' refresh is already under way.
    ''' </summary>
    Public Function RequestRefreshPlatform() As Boolean
        Try
            Dim since As TimeSpan = Date.Now() - RefreshStartedAt
            ' A flag set more than 5 seconds ago counts as stale and is cleared. Example: a
            ' refresh started 8 seconds ago gives 8 > 5, so a new refresh may begin.
            If (since.Seconds > 5) Then
                IsRefreshing = False
            End If
            If (IsRefreshing) Then
                ' Leaving here returns the Boolean default, False.
                Exit Function
            End If
            IsRefreshing = True
            RefreshStartedAt = Date.Now()

            Me.initTheme()

            ' The old caption is kept so the same application is selected again after the rebuild.
            Dim oldSelection As String = ""
            Dim oldTabSelection As Integer = -1
            Try
                ' A call from another thread is handed to the UI thread and reports False.
                ' IsRefreshing is cleared first so the call on the UI thread is not turned away.
                If (Me.InvokeRequired) Then
                    IsRefreshing = False
                    Me.Invoke(New MicroPlatformExplorer.emptyParamActionConsumer(Sub() RequestRefreshPlatform()))
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
            Try
                Me.HideDocumentation()
                If (Me.currentPlatform IsNot Nothing) Then
                    oldTabSelection = Me.currentPlatform.PExplorerTabPages.SelectedIndex
                End If
            Catch ex As Exception
            End Try
            If (Me.listBoxApplications IsNot Nothing) Then
                Try
                    ' With nothing selected, SelectedIndex is -1 and this throws. The Catch leaves
                    ' oldSelection empty.
                    oldSelection = Me.listBoxApplications.Items.Item(Me.listBoxApplications.SelectedIndex)
                Catch ex As Exception

                End Try
                ' If clearing raises SelectedIndexChanged, OnMcuApplicationSelected returns at its
                ' -1 check.
                Me.listBoxApplications.Items.Clear()
                Me.listBoxApplications.Text = ""
            End If
            If (Me.PlatformObjects IsNot Nothing) Then
                Me.PlatformObjects.Clear()
            End If
            Me.PlatformObjects = New List(Of MicroPlatformExplorerPlatform)()
            Me.listBoxPlatforms.Items.Clear()
            Me.UIPlatformContainer.Padding = New System.Windows.Forms.Padding(5)
            Try
                ' Runs backwards because each disposed child leaves Controls. A forward loop would
                ' skip every other child. The doc viewer is disposed too, and ShowDocumentation
                ' rebuilds it.
                For i As Integer = Me.UIPlatformContainer.Controls.Count - 1 To 0 Step -1
                    Me.UIPlatformContainer.Controls(i).Dispose()
                Next
            Catch ex As Exception
            End Try
            Me.currentPlatform = Nothing

            ' With no installed applications there is nothing to list, so the first-steps guide is
            ' shown instead.
            If (SketchBase.mcuApplications.InstalledApps.Count() = 0) Then
                Me.ShowDocumentation()
                DocViewerControl.ShowVmDocFirstStepsSetupGuide()
                Return True
            End If
            Dim idx As Integer = 0
            For Each mcuApp As MCUApplication In SketchBase.mcuApplications.InstalledApps.Values
                Dim appName As String = mcuApp.getName()
                Me.listBoxApplications.Items.Add(mcuApp.getCaption())
                ' Lets the UI paint between view constructions. Reentrant refresh requests are
                ' turned away by IsRefreshing.
                System.Windows.Forms.Application.DoEvents()
                Dim mcuplatforexplorerplatform As New MicroPlatformExplorerPlatform(Me, Me.AppObject, Me.UIPlatformContainer, mcuApp.getName(), mcuApp)
                Me.PlatformObjects.Add(mcuplatforexplorerplatform)
                ' Selection rule: the item whose caption equals the previous selection, or, when
                ' nothing was selected, the application whose name equals the current
                ' application's. Example: oldSelection "" and a current name equal to appName
                ' selects this item.
                If (oldSelection = mcuApp.getCaption() And Not String.IsNullOrEmpty(oldSelection)) Or (SketchBase.mcuApplicationCurrent.getName() = appName And String.IsNullOrEmpty(oldSelection)) Then
                    Me.currentPlatform = mcuplatforexplorerplatform
                    ' Setting the index raises SelectedIndexChanged, which runs
                    ' OnMcuApplicationSelected. The explicit call below runs it again.
                    Me.listBoxApplications.SelectedIndex = idx
                    Try
                        Me.OnMcuApplicationSelected()
                    Catch ex As Exception
                    End Try

                End If
                idx = idx + 1
            Next
        Catch ex As Exception
        Finally
            ' Clears the guard even when the rebuild throws, so later refreshes are not blocked.
            IsRefreshing = False
        End Try

        Try
            ' Runs after the rebuild so the newly created views get theme colors.
            Me.RefreshColors()
        Catch ex As Exception
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Hides the package and platform combos and the current view. It then loads the application at
    ''' the selected index and shows the view at the same index in PlatformObjects.
    ''' </summary>
    Private Sub OnMcuApplicationSelected()
        Try
            Me.listBoxPackages.Items.Clear()
            Me.listBoxPackages.Text = ""
            Me.listBoxPackages.Visible = False
            Me.listBoxPlatforms.Items.Clear()
            Me.listBoxPlatforms.Text = ""
            Me.listBoxPlatforms.Visible = False
            If (Me.currentPlatform IsNot Nothing) Then
                Me.currentPlatform.Hide()
            End If
            If (Me.listBoxApplications.SelectedIndex = -1) Then
                Exit Sub
            End If
            Dim idx As Integer = Me.listBoxApplications.SelectedIndex
            Dim text As String = Me.listBoxApplications.SelectedItem.ToString()
            Dim kvpair As MCUApplication
            Try
                ' ElementAt relies on InstalledApps enumerating in the same order as when the list
                ' was built. An index past the end leaves without showing a view.
                kvpair = SketchBase.mcuApplications.InstalledApps.ElementAt(Me.listBoxApplications.SelectedIndex).Value
                ' The application is loaded only on first selection. Messages collected while its
                ' package indexes were read are then reported.
                kvpair.LoadAppIfNotLoaded()
                kvpair.ShowFinalListOfMessages("Error(s) were found loading some package index files.")
            Catch ex As ArgumentOutOfRangeException
                Exit Sub
            End Try
            Try
                Me.currentPlatform = Me.PlatformObjects(Me.listBoxApplications.SelectedIndex)
                currentPlatform.Show()
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills the platform combo with the platforms of the selected package and selects the first
    ''' one. It leaves early if either combo has no selection.
    ''' </summary>
    Private Sub OnMcuPackageSelected()
        Try
            Me.listBoxPlatforms.Items.Clear()
            Me.listBoxPlatforms.Text = ""
            If (Me.listBoxApplications.SelectedIndex = -1) Then
                Exit Sub
            End If
            If (Me.listBoxPackages.SelectedIndex = -1) Then
                Exit Sub
            End If
            Dim text As String = Me.listBoxApplications.SelectedItem.ToString()
            Dim kvpair As KeyValuePair(Of String, MCUApplication) = SketchBase.mcuApplications.InstalledApps.ElementAt(Me.listBoxApplications.SelectedIndex)
            Dim systemPlatformName As String = Me.listBoxPackages.SelectedItem.ToString()
            ' The package is addressed by position, so package combo items must follow the
            ' Packages enumeration order.
            Dim kvplistPackages As KeyValuePair(Of String, MCUTargetPackage) = kvpair.Value.Packages.ElementAt(Me.listBoxPackages.SelectedIndex)
            For Each value As MCUTargetPlatform In kvplistPackages.Value.platforms
                Me.listBoxPlatforms.Items.Add(value.Name)
            Next
            If (Me.listBoxPlatforms.Items.Count > 0) Then
                Me.listBoxPlatforms.SelectedIndex = 0
            End If

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Each strip's Tag holds its home panel. A drag that moves the strip under another parent puts
    ''' it back.
    ''' </summary>
    Private Sub topToolStrip_EndDrag(sender As Object, e As EventArgs)
        Dim ts As ToolStrip = sender
        If ts.Tag IsNot Nothing AndAlso ts.Tag IsNot ts.Parent Then
            ts.Parent = ts.Tag
        End If
    End Sub


    'ctl name themeRefreshButton
    Private WithEvents themeRefreshButton As ToolStripButton

    Dim tsContainer As ToolStripContainer

    ''' <summary>
    ''' Builds the container, the tool strips and the buttons, then publishes the content panel as
    ''' UIPlatformContainer. A call from another thread is re-run on the UI thread.
    ''' </summary>
    Sub InitUI()
        Try
            If (Me.InvokeRequired) Then
                Me.Invoke(New MicroPlatformExplorer.emptyParamActionConsumer(AddressOf Me.InitUI))
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        initTheme()

        Try

            Dim stripContainer As New ToolStripContainer
            tsContainer = stripContainer

            stripContainer.Dock = DockStyle.Fill
            MyClass.Controls.Add(stripContainer)

            stripContainer.TopToolStripPanelVisible = True
            Dim topToolStripPanel As ToolStripPanel = stripContainer.TopToolStripPanel

            ' A borderless strip combined with the MySR renderer gives a tool strip with no drawn
            ' border.
            Dim topToolStrip = New ToolStipBorderless
            topToolStrip.GripStyle = ToolStripGripStyle.Hidden
            topToolStrip.Renderer = New MySR()
            topToolStripPanel.Controls.Add(topToolStrip)
            topToolStrip.Tag = topToolStripPanel
            AddHandler topToolStrip.EndDrag, AddressOf Me.topToolStrip_EndDrag

            Dim buttonToolStrip = New ToolStipBorderless
            buttonToolStrip.GripStyle = ToolStripGripStyle.Hidden
            buttonToolStrip.Renderer = New MySR()
            ' This strip starts hidden, so DocButton stays out of view with it.
            buttonToolStrip.Visible = False
            topToolStripPanel.Controls.Add(buttonToolStrip)
            buttonToolStrip.Tag = topToolStripPanel
            AddHandler buttonToolStrip.EndDrag, AddressOf Me.topToolStrip_EndDrag

            Me.DocButton = New ToolStripButton()
            DocButton.CheckState = CheckState.Unchecked
            DocButton.ToolTipText = "This button toggles between viewing the Visual Micro documentation guide and the IDE explorer."
            DocButton.Image = My.Resources.VisualMicroMedium
            DocButton.Visible = False

            buttonToolStrip.Items.Add(DocButton)

            Dim lblPlatforms As New ToolStripLabel()
            lblPlatforms.Text = "IDE"
            lblPlatforms.ToolTipText = "A configurable list of installed IDE's that provide compile and build tools for different makes and models of boards." & vbNewLine & "Click the configure button to add/remove or change ide locations"
            topToolStrip.Items.Add(lblPlatforms)

            listBoxApplications = New ToolStripComboBox()
            listBoxApplications.ToolTipText = "Click the configure button on the right of this list to add/remove IDE's and/or change ide locations."
            listBoxApplications.Text = "0 Configured"
            Dim g As Graphics
            Try
                g = Me.CreateGraphics
                listBoxApplications.AutoSize = False
                ' The width scales with vertical DPI over 100. Example: 96 DPI gives
                ' 140*0.96=134.4, stored as 134, and 144 DPI gives 201.6, stored as 202. If
                ' graphics creation fails the width is 200.
                listBoxApplications.Width = 140 * (g.DpiY / 100)
            Catch ex As Exception
                listBoxApplications.Width = 200
            End Try

            topToolStrip.Items.Add(listBoxApplications)

            listBoxPackages = New ToolStripComboBox()
            listBoxPackages.Visible = False
            topToolStrip.Items.Add(listBoxPackages)

            listBoxPlatforms = New ToolStripComboBox()
            listBoxPlatforms.Visible = False
            topToolStrip.Items.Add(listBoxPlatforms)

            ReloadButton = New ToolStripButton()
            ReloadButton.Text = "Rescan"
            ReloadButton.ToolTipText = "Rescan installed board packages to detect and reload updates" & vbNewLine & "Configuration changes can be made in various ways such as:- windows explorer, another IDE."
            topToolStrip.Items.Add(ReloadButton)
            Dim sep As New ToolStripSeparator()
            topToolStrip.Items.Add(sep)

            ConfigureButton = New ToolStripButton()
            ConfigureButton.Text = "IDE Locations"
            ConfigureButton.ToolTipText = "NOTE: An IDE location is requied for access to the built in boards and libraries that are installed with the Arduino IDE. " & vbNewLine & _
                    "Additional board support package urls (package_?_index.json) may also be provided (tip: use auto discovery to automatically add BSP packages)" & vbNewLine & _
                    "Configure specific IDE locations" & vbNewLine & _
                    "Override the sketch book folder location"
            topToolStrip.Items.Add(ConfigureButton)

            themeRefreshButton = New ToolStripButton()
            themeRefreshButton.Visible = False
            themeRefreshButton.Text = "Refresh Colors"
            themeRefreshButton.ToolTipText = "Click this button or restart the IDE to display the new theme colors"
            topToolStrip.Items.Add(themeRefreshButton)

            Dim searchToolStrip = New ToolStipBorderless
            searchToolStrip.GripStyle = ToolStripGripStyle.Hidden
            searchToolStrip.Renderer = New MySR()
            topToolStripPanel.Controls.Add(searchToolStrip)
            searchToolStrip.Tag = topToolStripPanel
            AddHandler searchToolStrip.EndDrag, AddressOf Me.topToolStrip_EndDrag
            searchToolStrip.Visible = False

            Dim lblSearch As New ToolStripLabel()
            lblSearch.Text = "Find"
            searchToolStrip.Items.Add(lblSearch)

            srchText = New ToolStripTextBox()
            Try
                ' If CreateGraphics failed, g is Nothing, this throws, and the text box keeps its
                ' default width.
                srchText.Width = 150 * (g.DpiX / 100)
            Catch ex As Exception
            End Try
            If (g IsNot Nothing) Then g.Dispose()
            searchToolStrip.Items.Add(srchText)

            Dim content As System.Windows.Forms.ToolStripContentPanel = stripContainer.ContentPanel
            UIPlatformContainer = content
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Restyles the tree only when the combo box background differs from the last one applied. That
    ''' single color stands for the whole theme.
    ''' </summary>
    Private Sub RefreshColors()
        If (LastThemeRefreshed = Me.ComboBox_BackCol) Then
            Exit Sub
        End If
        LastThemeRefreshed = Me.ComboBox_BackCol
        SetCtlTextStyles()
        ' The walk starts at this control, so every hosted strip, combo box and view is included.
        SetToolStripStyle(Me)
    End Sub



#Region "Events"

    Private Sub listBoxPackages_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listBoxPackages.SelectedIndexChanged
        Try
            Me.OnMcuPackageSelected()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub listBoxApplications_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listBoxApplications.SelectedIndexChanged
        Try
            Me.OnMcuApplicationSelected()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CtlAppMoreBoardsUrlPicker_Click(sender As Object, e As EventArgs) Handles CtlAppMoreBoardsUrlPicker.Click

    End Sub

    Private Sub themeRefreshButton_Click(sender As Object, e As EventArgs) Handles themeRefreshButton.Click
        ' The button hides itself again once clicked.
        themeRefreshButton.Visible = False
        Me.RefreshColors()
    End Sub

    ''' <summary>
    ''' Opens the configuration dialog for the selected IDE caption. A reported change only sets
    ''' ToolChainReloadRequired, and the rebuild is left to whatever reads that flag.
    ''' </summary>
    Private Sub ConfigureButton_Click(sender As Object, e As EventArgs) Handles ConfigureButton.Click

        Dim currentVersion As String = ""
        If (Me.listBoxApplications IsNot Nothing) Then
            ' SelectedItem is Nothing when no IDE is selected, so the dialog may receive Nothing.
            currentVersion = Me.listBoxApplications.SelectedItem
        End If

        Dim hasChanged As Boolean = AddinDialogs.RunConfigurePluginDialog(currentVersion)
        Try

            If (hasChanged) Then
                SketchBase.ToolChainReloadRequired = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the current application's cached board URLs, then flags a tool chain reload whether
    ''' or not an application is shown.
    ''' </summary>
    Private Sub ReloadButton_Click(sender As Object, e As EventArgs) Handles ReloadButton.Click
        If (currentPlatform IsNot Nothing) Then
            Try
                currentPlatform.mcuApplication.clearCachedBoardUrls()
            Catch ex As Exception
            End Try
        End If
        SketchBase.ToolChainReloadRequired = True
    End Sub


    Private Sub DocButton_Click(sender As Object, e As EventArgs) Handles DocButton.Click
        ' Checked reflects the state that ShowDocumentation and HideDocumentation set, so a click
        ' toggles between the two views.
        If (Not DocButton.Checked) Then
            Me.ShowDocumentation()
            ' A Url of Nothing means no page has been loaded yet, so the index page is opened
            ' first.
            If (DocViewerControl.Url Is Nothing) Then
                DocViewerControl.ShowVmDocIndex()
            End If
        Else
            Me.ShowPlatformExplorer()
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Parameterless delegate used to hand calls to the UI thread through Invoke.
    ''' </summary>
    Delegate Sub emptyParamActionConsumer()

    ''' <summary>
    ''' System renderer whose border step draws nothing, giving borderless tool strips.
    ''' </summary>
    Public Class MySR
        Inherits ToolStripSystemRenderer

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
            Return
        End Sub

    End Class

    ''' <summary>
    ''' ToolStrip subclass used for the top panel strips. Its type differs from ToolStrip, so
    ''' SetCtlStyle styles it in the general branch.
    ''' </summary>
    Public Class ToolStipBorderless
        Inherits ToolStrip

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ParamArray items As ToolStripItem())
            MyBase.New()
        End Sub

        Private cbBorderColor As Color = Color.Gray
        Private cbBorderPen As New Pen(System.Drawing.SystemColors.Window)
    End Class


End Class
