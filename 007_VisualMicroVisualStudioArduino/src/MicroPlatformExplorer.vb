' Hosts a browser panel for configured toolchain installations: a top toolbar with a combo of
' installed applications, Configure and Rescan buttons and a documentation toggle, above a content
' panel that shows either one MicroPlatformExplorerPlatform view per installed application or a
' documentation viewer. InitUI builds the toolbar and content panel, and it must run before
' RequestRefreshPlatform. RequestRefreshPlatform rebuilds the combo and the platform views from
' SketchBase.mcuApplications.InstalledApps. Selecting a combo entry runs OnMcuApplicationSelected,
' which uses the combo index as an index into both InstalledApps and PlatformObjects, so all three
' must stay in the same order. The Configure and Rescan buttons only set
' SketchBase.ToolChainReloadRequired.
Imports processing.app

Public Class MicroPlatformExplorer

    ''' <summary>
    ''' Signature used to marshal RequestRefreshPlatform onto the UI thread; VB's relaxed delegate
    ''' conversion lets a parameterless Function bind to this Sub delegate, and its result is
    ''' discarded.
    ''' </summary>
    Delegate Sub emptyParamActionConsumer()


    ''' <summary>
    ''' Passed unchanged into every MicroPlatformExplorerPlatform created on refresh.
    ''' </summary>
    Public AppObject As AddInApp
    Public ParentWindow As Object
    Public VMWindowId As String

    ''' <summary>
    ''' WithEvents fields: the Handles clauses below are attached when InitUI assigns the controls,
    ''' so these events fire only after InitUI has run.
    ''' </summary>
    Private WithEvents srchText As System.Windows.Forms.ToolStripTextBox
    Private WithEvents listBoxApplications As System.Windows.Forms.ToolStripComboBox
    Private WithEvents listBoxPackages As System.Windows.Forms.ToolStripComboBox
    Private WithEvents listBoxPlatforms As System.Windows.Forms.ToolStripComboBox
    Private WithEvents ConfigureButton As System.Windows.Forms.ToolStripButton
    Private WithEvents ReloadButton As System.Windows.Forms.ToolStripButton
    Private WithEvents DocButton As System.Windows.Forms.ToolStripButton

    ''' <summary>
    ''' Content panel of the ToolStripContainer built in InitUI; it holds the platform views and the
    ''' documentation viewer.
    ''' </summary>
    Dim UIPlatformContainer As Control

    ''' <summary>
    ''' One view per installed application, in the same order as the entries of listBoxApplications
    ''' and of InstalledApps, because the combo index is used directly as an index into this list.
    ''' </summary>
    Private PlatformObjects As List(Of MicroPlatformExplorerPlatform)
    ''' <summary>
    ''' The view currently shown; it is Nothing when no application is installed or when none
    ''' matched on refresh.
    ''' </summary>
    Dim currentPlatform As MicroPlatformExplorerPlatform

    Friend SelectedTabIndex As Integer = 0


    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()


    End Sub

    ''' <summary>
    ''' When no view is selected, only the message is shown. HideDocumentation is not reached, so
    ''' the documentation stays visible and DocButton stays checked.
    ''' </summary>
    Private Sub ShowPlatformExplorer()
        If Not currentPlatform Is Nothing Then
            HideDocumentation()
            currentPlatform.Show()
        Else
            MessageBox.Show("Visual Micro can not switch to explorer view because an ide has not been configured" _
                            & vbCrLf & vbCrLf _
                            & "Please click the Configure button and set location(s) for your installed ide(s) (ie: the folder that contains the arduino.exe)")


        End If

    End Sub

    Private Sub HidePlatformExplorer()
        If Not currentPlatform Is Nothing Then
            currentPlatform.Hide()
        End If

    End Sub

    ''' <summary>
    ''' Created once on first use and kept across refreshes; RequestRefreshPlatform disposes every
    ''' other child of the container but only detaches this one.
    ''' </summary>
    Dim DocViewerControl As MicroManager.MicroExplorerSetupGuideWidget
    Private Sub ShowDocumentation()
        HidePlatformExplorer()
        If DocViewerControl Is Nothing Then
            DocViewerControl = New MicroManager.MicroExplorerSetupGuideWidget
            DocViewerControl.Name = "VmDocViewer"
        End If
        ' A refresh clears the container's controls, so the viewer is looked up by name and
        ' re-added; the check stops it from being added twice.
        If UIPlatformContainer.Controls.Find("VmDocViewer", False).Length = 0 Then
            UIPlatformContainer.Controls.Add(DocViewerControl)
        End If
        DocViewerControl.Show()

        ' DocButton's check state is set here and in HideDocumentation rather than by the click
        ' itself, so it reflects which view is visible.
        DocButton.CheckState = CheckState.Checked
    End Sub

    Private Sub HideDocumentation()
        If Not DocViewerControl Is Nothing Then
            DocViewerControl.Hide()
        End If

        DocButton.CheckState = CheckState.Unchecked
    End Sub

    ''' <summary>
    ''' Rebuilds the application combo and all platform views while trying to keep the previous
    ''' selection. When called from another thread, it runs itself synchronously on the UI thread
    ''' through Invoke, swallows any failure and returns False to that caller; on the UI thread it
    ''' returns True.
    ''' </summary>
    Friend Function RequestRefreshPlatform() As Boolean

        If InvokeRequired Then
            Try
                Me.Invoke(New emptyParamActionConsumer(AddressOf RequestRefreshPlatform))
            Catch ex As Exception
            End Try
            Return False
        End If

        HideDocumentation()

        Dim current_caption As String = ""

        Dim idx As Integer = -1, idxTab As Integer = -1

        Try
            If Not currentPlatform Is Nothing Then
                idxTab = currentPlatform.PExplorerTabPages.SelectedIndex
            End If
        Catch ex As Exception
        End Try

        If Not listBoxApplications Is Nothing Then
            ' With nothing selected, SelectedIndex is -1 and the lookup throws, so current_caption
            ' stays empty and the match below falls back to the current application's name.
            Try    'remember the current selected caption
                current_caption = listBoxApplications.Items.Item(listBoxApplications.SelectedIndex)
            Catch ex As Exception
            End Try

            'clear the list because we're about to refill it
            listBoxApplications.Items.Clear()
            listBoxApplications.Text = ""
        End If

        If Not Me.PlatformObjects Is Nothing Then Me.PlatformObjects.Clear()
        Me.PlatformObjects = New List(Of MicroPlatformExplorerPlatform)

        listBoxPlatforms.Items.Clear()


        UIPlatformContainer.Padding = New Padding(5)
        ' The controls are copied to a list first because disposing a control removes it from
        ' Controls, which would change the collection during enumeration.
        For Each ctl As Control In UIPlatformContainer.Controls.Cast(Of Control)().ToList()
            If ctl IsNot DocViewerControl Then ctl.Dispose()
        Next
        UIPlatformContainer.Controls.Clear()
        currentPlatform = Nothing

        ' With nothing installed, the first-steps guide is shown instead and the combo stays
        ' empty.
        If SketchBase.mcuApplications.InstalledApps.Count = 0 Then
            ShowDocumentation()
            DocViewerControl.ShowVmDocFirstStepsSetupGuide()
            Return True
        End If


        Dim idCounter As Integer = 0
        Dim tmpindex As Integer
        For Each App In SketchBase.mcuApplications.InstalledApps.Values

            Dim appName = App.getName()
            listBoxApplications.Items.Add(App.getCaption())
            ' The view is added before the selection check so that PlatformObjects(idCounter)
            ' already exists when setting SelectedIndex raises SelectedIndexChanged, and when the
            ' explicit call below runs.
            Dim newPlatform = New MicroPlatformExplorerPlatform(Me, AppObject, Me.UIPlatformContainer, App.getName(), App)
            PlatformObjects.Add(newPlatform)
            ' A non-empty remembered caption wins; the current application is matched by name only
            ' when no caption was remembered. Example: caption "B" was selected and apps
            ' "A","B","C" are reloaded, so index 1 is selected even if the current application is
            ' "A". And evaluates both sides, so getName is called on every pass, and if several
            ' apps match, the last one stays selected.
            If ((current_caption = App.getCaption()) And (current_caption <> "")) Or ((SketchBase.mcuApplicationCurrent.getName() = appName) And (current_caption = "")) Then
                tmpindex = idCounter
                currentPlatform = newPlatform
                listBoxApplications.SelectedIndex = idCounter

                Try
                    OnMcuApplicationSelected()
                Catch ex As Exception
                End Try
                If idxTab > -1 Then
                End If
            End If
            idCounter = idCounter + 1
        Next
        Return True
    End Function

    ''' <summary>
    ''' Resets the package and platform combos and hides the shown view. It then loads the selected
    ''' application if needed and shows its view, using the same index for InstalledApps and
    ''' PlatformObjects.
    ''' </summary>
    Private Sub OnMcuApplicationSelected()
        listBoxPackages.Items.Clear()
        listBoxPackages.Text = ""
        listBoxPackages.Visible = False

        listBoxPlatforms.Items.Clear()
        listBoxPlatforms.Text = ""
        listBoxPlatforms.Visible = False

        If Not currentPlatform Is Nothing Then currentPlatform.Hide()

        If listBoxApplications.SelectedIndex = -1 Then
            Exit Sub
        End If

        Dim tmp_idx As Integer = listBoxApplications.SelectedIndex
        Dim tmp_value As String = listBoxApplications.SelectedItem.ToString()


        Dim app As MCUApplication

        Try
            ' An index past the end of InstalledApps throws here, and the method exits with no
            ' view shown.
            app = SketchBase.mcuApplications.InstalledApps.ElementAt(listBoxApplications.SelectedIndex).Value
            app.LoadAppIfNotLoaded()

        Catch ex As ArgumentOutOfRangeException

            Exit Sub
        End Try

        Try

            currentPlatform = PlatformObjects.Item(listBoxApplications.SelectedIndex)
            currentPlatform.Show()

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Fills the platform combo with the platform names of the package at the selected index within
    ''' the selected application's Packages, then selects the first entry if there is one.
    ''' </summary>
    Private Sub OnMcuPackageSelected()
        listBoxPlatforms.Items.Clear()
        listBoxPlatforms.Text = ""

        If listBoxApplications.SelectedIndex = -1 Then
            Exit Sub
        End If

        If listBoxPackages.SelectedIndex = -1 Then
            Exit Sub
        End If

        Dim applicationName As String = listBoxApplications.SelectedItem.ToString()
        Dim app = SketchBase.mcuApplications.InstalledApps.ElementAt(listBoxApplications.SelectedIndex).Value

        Dim targetPackageName As String = listBoxPackages.SelectedItem.ToString()
        Dim package = app.Packages.ElementAt(listBoxPackages.SelectedIndex).Value

        For Each targetPlatform In package.platforms
            listBoxPlatforms.Items.Add(targetPlatform.Name)
        Next
        If listBoxPlatforms.Items.Count > 0 Then listBoxPlatforms.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Each strip's Tag holds its home panel. If a drag leaves the strip somewhere else, it is
    ''' moved back, so toolbars stay docked in the top panel.
    ''' </summary>
    Private Sub topToolStrip_EndDrag(ByVal sender As Object, ByVal e As EventArgs)
        Dim strip As ToolStrip = sender
        If strip.Tag Is Nothing Then Exit Sub
        If strip.Tag IsNot strip.Parent Then
            strip.Parent = strip.Tag
        End If
    End Sub

    ''' <summary>
    ''' Builds the toolbar and content panel. It must run before RequestRefreshPlatform or any Show
    ''' or Hide call, because those use the combos, DocButton and UIPlatformContainer created here.
    ''' </summary>
    Friend Sub InitUI()

        Dim vmBackColor As Color = System.Drawing.Color.FromArgb(239, 239, 242)		'UI controls don't like the original unaltered colors, so these colors fix the render.
        Dim backColor As Color = System.Drawing.Color.FromArgb(239, 239, 242)


        Dim mainContainer As ToolStripContainer = New ToolStripContainer()
        mainContainer.Dock = DockStyle.Fill
        Me.Controls.Add(mainContainer)
        mainContainer.TopToolStripPanelVisible = True

        Dim temp As ToolStripPanel
        Dim container As ToolStripContentPanel
        Dim topToolStrip As ToolStrip
        temp = mainContainer.TopToolStripPanel
        temp.BackColor = vmBackColor
        topToolStrip = New ToolStrip
        topToolStrip.BackColor = backColor
        temp.Controls.Add(topToolStrip)
        topToolStrip.Tag = temp
        AddHandler topToolStrip.EndDrag, AddressOf topToolStrip_EndDrag
        Dim topToolStrip2 As ToolStrip
        topToolStrip2 = New ToolStrip
        temp.Controls.Add(topToolStrip2)
        topToolStrip2.Tag = temp
        AddHandler topToolStrip2.EndDrag, AddressOf topToolStrip_EndDrag

        Me.DocButton = New System.Windows.Forms.ToolStripButton
        Me.DocButton.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.DocButton.ToolTipText = "This button toggles between viewing the Visual Micro documentation guide and the ide explorer."
        Me.DocButton.Image = My.Resources.VisualMicroMedium
        topToolStrip2.Items.Add(Me.DocButton)

        Dim tsl As ToolStripLabel = New ToolStripLabel()
        tsl.Text = "Ide"
        tsl.ToolTipText = "A configurable list of installed ide's that provide compile and build tools for different makes and models of boards." & vbCrLf & "Click the configure button to add/remove or change ide locations"
        topToolStrip.Items.Add(tsl)

        Me.listBoxApplications = New ToolStripComboBox()
        listBoxApplications.ToolTipText = "Click the configure button on the left to add/remove ide's and/or change ide locations."
        listBoxApplications.Text = "0 Configured"

        topToolStrip.Items.Add(listBoxApplications)
        Me.listBoxPackages = New ToolStripComboBox()
        listBoxPackages.Visible = False
        topToolStrip.Items.Add(listBoxPackages)
        Me.listBoxPlatforms = New ToolStripComboBox()
        listBoxPlatforms.Visible = False
        topToolStrip.Items.Add(listBoxPlatforms)
        Me.ConfigureButton = New ToolStripButton()
        ConfigureButton.Text = "Configure"
        ConfigureButton.ToolTipText = "Configure ide locations or change the type of ide associated with a location"
        topToolStrip.Items.Add(ConfigureButton)

        Dim ts2Separator As ToolStripSeparator = New ToolStripSeparator()
        topToolStrip.Items.Add(ts2Separator)

        Me.ReloadButton = New ToolStripButton()
        ReloadButton.Text = "Rescan"
        ReloadButton.ToolTipText = "Rescan installed components to detect and reload changes" & vbCrLf & vbCrLf & _
            "Required before configuration changes can be used to edit sketches." & vbCrLf & _
            "Configuration changes can be made in windows explorer, another ide or using this tool."
        topToolStrip.Items.Add(ReloadButton)

        ' The search strip is created hidden.
        Dim secondToolStrip As ToolStrip = New ToolStrip
        temp.Controls.Add(secondToolStrip)
        secondToolStrip.Tag = temp
        AddHandler secondToolStrip.EndDrag, AddressOf topToolStrip_EndDrag
        secondToolStrip.Visible = False


        Dim tsLabel1 As ToolStripLabel = New ToolStripLabel()
        tsLabel1.Text = "Find"
        secondToolStrip.Items.Add(tsLabel1)

        srchText = New ToolStripTextBox
        secondToolStrip.Items.Add(srchText)

        container = mainContainer.ContentPanel
        container.BackColor = backColor
        ' From here on, the platform views and the documentation viewer are hosted in this panel.
        UIPlatformContainer = container
    End Sub

    Private Sub listBoxPackages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listBoxPackages.SelectedIndexChanged
        OnMcuPackageSelected()
    End Sub

    Private Sub listBoxApplications_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listBoxApplications.SelectedIndexChanged
        OnMcuApplicationSelected()
    End Sub

    ''' <summary>
    ''' A reload is flagged only when the dialog was accepted; the list is not rebuilt in this
    ''' handler.
    ''' </summary>
    Private Sub ConfigureButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ConfigureButton.Click

        Dim userpressedok As Boolean = AddinDialogs.RunConfigurePluginDialog()

        Try
            If userpressedok Then
                SketchBase.ToolChainReloadRequired = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Requests a rescan only by setting the flag; the list is not rebuilt in this handler.
    ''' </summary>
    Private Sub ReloadButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReloadButton.Click
        SketchBase.ToolChainReloadRequired = True

    End Sub

    Private Sub DocButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DocButton.Click

        ' Unchecked means the explorer is showing, so the click switches to documentation. The
        ' index page loads only the first time, while the viewer has no Url.
        If Not DocButton.Checked Then
            ShowDocumentation()

            If DocViewerControl.Url Is Nothing Then
                DocViewerControl.ShowVmDocIndex()
            End If
        Else
            ShowPlatformExplorer()
        End If

    End Sub

End Class
