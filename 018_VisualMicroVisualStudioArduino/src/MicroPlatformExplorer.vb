' A WinForms user control that builds a docked toolbar and shows one platform view per installed
' application in a shared content panel. InitUI has to run before anything else, because it
' creates the combo boxes and sets UIPlatformContainer. RequestRefreshPlatform rebuilds the
' application combo and PlatformObjects from SketchBase.mcuApplications.InstalledApps, all in the
' same order, and restores the earlier selection. Selecting an application shows the view at the
' same index. The documentation widget and the current platform view share the container, only one
' is visible at a time, and DocButton's checked state records which one. Configure and Rescan only
' set SketchBase.ToolChainReloadRequired.
Imports Visual.Micro.TorneZaAPI

Public Class MicroPlatformExplorer
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Passed into each MicroPlatformExplorerPlatform that RequestRefreshPlatform builds.
    ''' </summary>
    Public AppObject As AddInApp
    Public ParentWindow As Object
    Public VMWindowId As String
    Private WithEvents srchText As System.Windows.Forms.ToolStripTextBox
    Private WithEvents listBoxApplications As System.Windows.Forms.ToolStripComboBox
    Private WithEvents listBoxPackages As System.Windows.Forms.ToolStripComboBox
    Private WithEvents listBoxPlatforms As System.Windows.Forms.ToolStripComboBox
    Private WithEvents ConfigureButton As System.Windows.Forms.ToolStripButton
    Private WithEvents ReloadButton As System.Windows.Forms.ToolStripButton
    Private WithEvents DocButton As System.Windows.Forms.ToolStripButton

    Private UIPlatformContainer As Control
    ''' <summary>
    ''' Holds one view per installed application, in the same order as the listBoxApplications
    ''' items, so the combo's SelectedIndex doubles as an index into this list.
    ''' </summary>
    Private PlatformObjects As List(Of MicroPlatformExplorerPlatform)
    ''' <summary>
    ''' The view now in the container, or Nothing when no application matched or none is installed;
    ''' the show and hide routines check for Nothing before using it.
    ''' </summary>
    Private currentPlatform As MicroPlatformExplorerPlatform
    Friend SelectedTabIndex As Integer = 0
    Private DocViewerControl as Global.Visual.Micro.MicroManager.MicroExplorerSetupGuideWidget
    ''' <summary>
    ''' RequestRefreshPlatform is a Function, yet it can be bound here because Visual Basic lets a
    ''' Function fill a Sub delegate and drops its result.
    ''' </summary>
    Delegate Sub emptyParamActionConsumer()

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Documentation Viewer Switching"
    ''' <summary>
    ''' Hides the documentation first, which also unchecks DocButton. With no current view, the
    ''' documentation stays visible and a message explains why.
    ''' </summary>
    Private Sub ShowPlatformExplorer()
        If currentPlatform IsNot Nothing
            HideDocumentation()
            currentPlatform.Show
        Else
            MessageBox.Show("Visual Micro can not switch to explorer view because an ide has not been configured" & vbCrLf & vbCrLf & _
                "Please click the Configure button and set location(s) for your installed ide(s) (ie: the folder that contains the arduino.exe)")
        End If
    End Sub
    Private Sub HidePlatformExplorer()
        if currentPlatform IsNot Nothing Then
            currentPlatform.Hide
        End If
    End Sub

    ''' <summary>
    ''' Creates the widget once and reuses it. A refresh clears the container's controls without
    ''' disposing the widget, so it is added back whenever a non-recursive search by name fails to
    ''' find it.
    ''' </summary>
    Private Sub ShowDocumentation
        HidePlatformExplorer
        If DocViewerControl Is Nothing Then
            DocViewerControl = New Global.Visual.Micro.MicroManager.MicroExplorerSetupGuideWidget()    
            DocViewerControl.Name = "VmDocViewer"
        End If
        If UIPlatformContainer.Controls.Find("VmDocViewer",false).Length = 0 then
            UIPlatformContainer.Controls.Add(DocViewerControl)
        End If
        DocViewerControl.Show
        ' DocButton_Click reads this state to decide which way the next click switches.
        docButton.CheckState = CheckState.Checked 
    End Sub

    Private Sub HideDocumentation
        If DocViewerControl IsNot Nothing
            DocViewerControl.Hide
        End If
        ' Unchecked even when the widget was never created, so the button stays in step with what
        ' is visible.
        docButton.CheckState = CheckState.Unchecked 
    End Sub
#End Region

#Region "Implement Platform Explorer"
    Friend Function RequestRefreshPlatform() As Boolean   
        ' Different Threading Task: Refresh Button, Timer Tick, Tab Selected
        ' Refresh can be requested from a non-UI thread, so the call is re-run on the UI
        ' thread through the Sub delegate. The caller off the UI thread gets False, and the
        ' result of the invoked run is discarded.
        If Me.InvokeRequired = True
            Try
                Me.Invoke(New emptyParamActionConsumer(AddressOf RequestRefreshPlatform))
            Catch ex As Exception
            End Try
            Return False
        End If
        ' A refresh always ends on the explorer side, unless the no-application branch below opens
        ' the guide again.
        HideDocumentation
        
        Dim SavePlatformName As String = ""              ' Save the Selected Platform before the Clear
        Dim savedTabIndex As Integer = -1
        Try  
            If currentPlatform IsNot Nothing Then             ' Save the Current Tab Index
                savedTabIndex = currentPlatform.PExplorerTabPages.SelectedIndex
            End If
        Catch ex As Exception      
        End Try
        
        If listBoxApplications IsNot Nothing Then         ' Clears out the Combobox, the PlatformObjects, and the Platform Panel
            Try     ' Save the Current Platform
                ' With nothing selected, Items(-1) throws and the error is swallowed, so
                ' SavePlatformName stays empty and the loop below falls back to the current
                ' application.
                SavePlatformName = CStr(listBoxApplications.Items(listBoxApplications.SelectedIndex))
            Catch ex As Exception
            End Try
            listBoxApplications.Items.Clear
            listBoxApplications.Text = ""
        End If
        If PlatformObjects IsNot Nothing Then
            PlatformObjects.Clear
        End If
        PlatformObjects = New List(Of MicroPlatformExplorerPlatform)
        
        listBoxPlatforms.Items.Clear
        UIPlatformContainer.Padding = new Padding(5)
        ' ToList copies the children first, because disposing a control removes it from Controls
        ' and would change the collection while it is being walked. The documentation widget is
        ' spared so it can be re-added.
        For Each oldControl As Control In UIPlatformContainer.Controls.Cast(Of Control)().ToList()
            If oldControl IsNot DocViewerControl Then
                oldControl.Dispose()
            End If
        Next
        ' Clearing also detaches the widget; ShowDocumentation finds it missing by name and adds
        ' it back.
        UIPlatformContainer.Controls.Clear
        currentPlatform = Nothing
        
        ' With nothing installed, the setup guide is shown and currentPlatform stays Nothing, so a
        ' later switch to the explorer only shows the message box.
        If SketchBase.mcuApplications.InstalledApps.Count = 0 Then
            ' Starts the Documentation Widget instead of Freezing here
            ShowDocumentation
            DocViewerControl.ShowVmDocFirstStepsSetupGuide
            Return True
        End If
        
        Dim Selected As Integer = 0
        Dim Index As Integer = 0
        ' The combo items, PlatformObjects and the dictionary's enumeration order line up here;
        ' the handlers later map positions back with ElementAt.
        For Each app As MCUApplication In SketchBase.mcuApplications.InstalledApps.Values            
            Dim appName As String = app.getName()
            listBoxApplications.Items.Add(app.getCaption())           
            Dim platformObject As MicroPlatformExplorerPlatform
            platformObject = new MicroPlatformExplorerPlatform(Me, AppObject, UIPlatformContainer, app.getName(), app)            
            PlatformObjects.Add(platformObject)
            ' A saved caption wins when there is one; otherwise the application SketchBase reports
            ' as current is matched by name. For example, with three apps and a saved caption
            ' equal to the second app's caption, Index 1 is selected. When nothing matches, no
            ' view is shown.
            If (savePlatformName = app.getCaption and savePlatformName <> "") Or (SketchBase.mcuApplicationCurrent.getName() = appName and savePlatformName = "")
                Selected = Index
                currentPlatform = platformObject
                listBoxApplications.SelectedIndex = Index                
                ' Any failure in the selection handler is swallowed so the remaining applications
                ' are still added.
                Try
                    OnMcuApplicationSelected
                Catch ex As Exception                  
                End Try
            End If
            Index = Index + 1
        Next        
        Return True
    End Function
    
    ''' <summary>
    ''' Hides and empties both secondary combos and the current view, then loads the selected
    ''' application and shows the view at the same index.
    ''' </summary>
    Private Sub OnMcuApplicationSelected()
        listBoxPackages.Items.Clear
        listBoxPackages.Text = ""
        listBoxPackages.Visible = False
        listBoxPlatforms.Items.Clear
        listBoxPlatforms.Text = ""
        listBoxPlatforms.Visible = False
        if currentPlatform IsNot Nothing Then
           currentPlatform.Hide 
        End If
        
        If listBoxApplications.SelectedIndex = -1 Then
            Return
        End If
        
        Dim selectedPackageIndex As Integer = listBoxApplications.SelectedIndex
        
        Dim platformName As String = listBoxApplications.SelectedItem.ToString
        Dim app As MCUApplication
        Try 
            ' ElementAt turns the combo position into a dictionary entry. If the two have drifted
            ' apart, ArgumentOutOfRangeException ends the method with every view hidden.
            app = SketchBase.mcuApplications.InstalledApps.ElementAt(listBoxApplications.SelectedIndex).Value
            app.LoadAppIfNotLoaded()  
        Catch ex1 As ArgumentOutOfRangeException
           Return
        End Try
        
        Try 
            ' Any failure to show is swallowed, which leaves currentPlatform set but possibly not
            ' visible.
            currentPlatform = PlatformObjects(listBoxApplications.SelectedIndex)
            currentPlatform.Show
        Catch ex As Exception
        End Try
    End Sub
    
    ''' <summary>
    ''' Fills the platform combo from the selected package of the selected application. Both combos
    ''' need a selection, and packages are also looked up by position with ElementAt.
    ''' </summary>
    Private Sub OnMcuPackageSelected()
        listBoxPlatforms.Items.Clear
        listBoxPlatforms.Text = ""

        If listBoxApplications.SelectedIndex = -1 Then
            Return
        End If
        If listBoxPackages.SelectedIndex = -1
            Return
        End If
        
        Dim platformName As String = listBoxApplications.SelectedItem.ToString
        Dim app As MCUApplication = SketchBase.mcuApplications.InstalledApps.ElementAt(listBoxApplications.SelectedIndex).Value
        
        Dim packageName As String = listBoxPackages.SelectedItem.ToString()
        Dim pkg As MCUTargetPackage = app.Packages.ElementAt(listBoxPackages.SelectedIndex).Value
        
        For Each tpf As MCUTargetPlatform In pkg.platforms
            listBoxPlatforms.Items.Add(tpf.Name)
        Next
        ' Selecting the first entry keeps the combo from looking blank; the check matters because
        ' index 0 on an empty list would throw.
        If listBoxPlatforms.Items.Count > 0 Then
            listBoxPlatforms.SelectedIndex = 0
        End If
    End Sub
    
#End Region
    
    ''' <summary>
    ''' Each top toolbar keeps its home panel in Tag. If a drag leaves it in another panel, it is
    ''' moved back, so the toolbars stay in the top panel. A toolbar without a Tag is left wherever
    ''' it lands.
    ''' </summary>
    Private Sub topToolStrip_EndDrag(sender As Object, e As EventArgs)
        Dim s As ToolStrip = CType(sender, ToolStrip)

        If s.Tag Is Nothing Then
            Return
        End If

        If Not s.Tag Is s.Parent Then
            s.Parent = CType(s.Tag, Control)
        End If
    End Sub
   
    ''' <summary>
    ''' Builds a ToolStripContainer that fills the control, with three toolbars in its top panel.
    ''' Its content panel becomes UIPlatformContainer, the host for the documentation widget and the
    ''' platform views.
    ''' </summary>
    Friend Sub InitUI
        Dim toolstripbackcolor As Color = Color.FromArgb(239, 239, 242)
        Dim formColor As Color = Color.FromArgb(239, 239, 242)     
        Dim toolStripContainer As New ToolStripContainer()
        toolStripContainer.Dock = DockStyle.Fill
        Me.Controls.Add(toolStripContainer)
        toolStripContainer.TopToolStripPanelVisible = true

        Dim topPanel As ToolStripPanel = toolStripContainer.TopToolStripPanel
        topPanel.BackColor = toolstripbackcolor

        Dim toolStripFilters As New ToolStrip()
        toolStripFilters.BackColor = formColor
        topPanel.Controls.Add(toolStripFilters)
        toolStripFilters.Tag = topPanel
        AddHandler toolStripFilters.EndDrag, AddressOf topToolStrip_EndDrag

        Dim toolStripDialog As New ToolStrip()
        topPanel.Controls.Add(toolStripDialog)
        toolStripDialog.Tag = topPanel
        AddHandler toolStripDialog.EndDrag, AddressOf topToolStrip_EndDrag
           
        ' Assigning the WithEvents fields here is what attaches the Handles clauses for DocButton,
        ' the combos and the buttons further down.
        Me.DocButton = New System.Windows.Forms.ToolStripButton()
        DocButton.CheckState = CheckState.Unchecked
        DocButton.ToolTipText ="This button toggles between viewing the Visual Micro documentation guide and the ide explorer."
        DocButton.Image = My.Resources.Resources.VisualMicroMedium
        toolStripDialog.Items.Add(DocButton)     
       
        Dim label02 As New ToolStripLabel()

        label02.Text = "Ide"
        label02.ToolTipText = "A configurable list of installed ide's that provide compile and build tools for different makes and models of boards." _
            & vbCrLf & "Click the configure button to add/remove or change ide locations"
        toolStripFilters.Items.Add(label02)
        listBoxApplications = New ToolStripComboBox()
        listBoxApplications.ToolTipText = "Click the configure button on the left to add/remove ide's and/or change ide locations."
        ' Placeholder text until RequestRefreshPlatform clears and refills the combo.
        listBoxApplications.Text = "0 Configured"
        toolStripFilters.Items.Add(listBoxApplications)
        
        listBoxPackages = New ToolStripComboBox()
        listBoxPackages.Visible = false
        toolStripFilters.Items.Add(listBoxPackages)
        
        listBoxPlatforms = New ToolStripComboBox()
        listBoxPlatforms.Visible = false
        toolStripFilters.Items.Add(listBoxPlatforms)
           
        ConfigureButton = New ToolStripButton()
        ConfigureButton.Text = "Configure"
        ConfigureButton.ToolTipText = "Configure ide locations or change the type of ide associated with a location"
        toolStripFilters.Items.Add(ConfigureButton)
        
        Dim sp As System.Windows.Forms.ToolStripSeparator = New ToolStripSeparator(  )
        toolStripFilters.Items.Add(sp)
        
        ReloadButton = New ToolStripButton()
        ReloadButton.Text = "Rescan"
        ReloadButton.ToolTipText = "Rescan installed components to detect and reload changes" & vbcrlf & vbcrlf & _
            "Required before configuration changes can be used to edit sketches." & vbcrlf & _
            "Configuration changes can be made in windows explorer, another ide or using this tool."
        toolStripFilters.Items.Add(ReloadButton)

        Dim toolStripSearch As New ToolStrip()
        topPanel.Controls.Add(toolStripSearch)
        toolStripSearch.Tag = topPanel
        AddHandler toolStripSearch.EndDrag, AddressOf topToolStrip_EndDrag

        ' The search toolbar is built but starts hidden.
        toolStripSearch.Visible = False
        Dim label03 As New ToolStripLabel()
        label03.Text = "Find"
        toolStripSearch.Items.Add(label03)
        srchText = New ToolStripTextBox()
        toolStripSearch.Items.Add(srchText)

        Dim contentPanel As ToolStripContentPanel = toolStripContainer.ContentPanel
        contentPanel.BackColor = formColor

        UIPlatformContainer = contentPanel
    End Sub
    
    Private Sub listBoxPackages_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listBoxPackages.SelectedIndexChanged
        OnMcuPackageSelected
    End Sub
    
    Private Sub listBoxApplications_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listBoxApplications.SelectedIndexChanged
        OnMcuApplicationSelected
    End Sub

    Private Sub ConfigureButton_Click(sender As Object, e As EventArgs) Handles ConfigureButton.Click
        ' The reload flag is raised only when the dialog returns True; this control does not
        ' reload anything itself.
        Dim ok As Boolean = AddinDialogs.RunConfigurePluginDialog()
        Try 
            If ok Then
                SketchBase.ToolChainReloadRequired = true
            End If
        Catch
        End Try        
    End Sub
    
    Private Sub ReloadButton_Click(sender As Object, e As EventArgs) Handles ReloadButton.Click
        SketchBase.ToolChainReloadRequired = true
    End Sub
   
    ''' <summary>
    ''' CheckOnClick is never set, so Checked still holds the state from before the click. Unchecked
    ''' switches to the documentation, opening the index page only when no page is loaded yet;
    ''' checked switches back to the explorer.
    ''' </summary>
    Private Sub DocButton_Click(sender As Object, e As EventArgs) Handles DocButton.Click
        If DocButton.Checked = False then
            ' Shows VM Documentation
            ShowDocumentation
            if DocViewerControl.Url is Nothing Then
                DocViewerControl.ShowVmDocIndex
            End If
        Else
            ' Shows the Platform Explorer
            ShowPlatformExplorer
        End If
    End Sub

End Class
