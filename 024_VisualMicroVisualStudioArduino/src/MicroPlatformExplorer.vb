' Hosts a toolbar-driven explorer of installed microcontroller applications inside a Visual Studio
' tool window. InitUI must run first, because it creates the three combo boxes and the content
' panel that the other methods use. RequestRefreshPlatform then builds one
' MicroPlatformExplorerPlatform per installed application inside that panel and selects the one
' matching the current application. Choosing an application hides the previous view and shows the
' view at the same index. The combo box items, PlatformObjects and the InstalledApps enumeration
' order must therefore stay aligned.
Imports System
Imports EnvDTE
Imports EnvDTE80
Imports System.Windows.Forms
Imports processing.app

Partial Public Class MicroPlatformExplorer
    Public AppObject As AddInApp
    Public ParentWindow As EnvDTE80.Window2

    Public VMWindowId As String

    Private WithEvents srchText As ToolStripTextBox
    Private WithEvents listBoxApplications, listBoxPackages, listBoxPlatforms As ToolStripComboBox

    Private UIPlatformContainer As Control
    ''' <summary>
    ''' Parallel to listBoxApplications: entry i is the view for the i-th installed application, so
    ''' a selection index looks up its view directly.
    ''' </summary>
    Private PlatformObjects As List(Of MicroPlatformExplorerPlatform)
    ''' <summary>
    ''' The view for the current selection; it is hidden before the next selection's view is shown.
    ''' </summary>
    Private currentPlatform As MicroPlatformExplorerPlatform


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Rebuilds every view from the installed applications, discarding the old views first, so it
    ''' can be run again after InitUI.
    ''' </summary>
    Friend Sub RequestRefreshPlatform()
        If PlatformObjects IsNot Nothing Then PlatformObjects.Clear()
        ' A fresh list replaces the old one so its indexes restart at zero along with the cleared
        ' application box.
        PlatformObjects = New List(Of MicroPlatformExplorerPlatform)
        listBoxPlatforms.Items.Clear()
        listBoxApplications.Items.Clear()

        UIPlatformContainer.Padding = New Padding(5)
        ' The old platform views are disposed; disposing a control also removes it from the
        ' container, so the loop runs backwards.
        For i As Integer = UIPlatformContainer.Controls.Count - 1 To 0 Step -1
            UIPlatformContainer.Controls(i).Dispose()
        Next
        UIPlatformContainer.Controls.Clear()
        ' Reset so OnMcuApplicationSelected does not call Hide on a view that was just disposed.
        currentPlatform = Nothing
        Dim currentApp As Integer = 0
        Dim index As Integer = 0

        ' This enumeration order defines the index shared by the application box, PlatformObjects
        ' and the ElementAt lookups in the selection handlers.
        For Each app As MCUApplication In processing.app.SketchBase.mcuApplications.InstalledApps.Values
            app.LoadAppIfNotLoaded()
            Dim appName As String = app.getName

            listBoxApplications.Items.Add(app.getCaption)

            Dim p As New MicroPlatformExplorerPlatform(Me, AppObject, UIPlatformContainer, app.getName, app)
            PlatformObjects.Add(p)
            ' Matching is by name. The view was added at this index just above, so
            ' PlatformObjects(index) exists when selection handling runs. Setting SelectedIndex
            ' raises SelectedIndexChanged, which already runs OnMcuApplicationSelected; the
            ' explicit call runs it again with any exception ignored.
            If processing.app.SketchBase.mcuApplicationCurrent.getName = appName Then
                currentApp = index
                currentPlatform = p
                listBoxApplications.SelectedIndex = index
                Try
                    OnMcuApplicationSelected()
                Catch ex As Exception
                End Try
            End If
            index += 1
        Next

        Dim f As New Font(listBoxPlatforms.Font.FontFamily, 8)
        listBoxPlatforms.Font = f

    End Sub

    ''' <summary>
    ''' Empties and hides the package and platform boxes, hides the current view, and then shows the
    ''' view for the selected application. With no selection (-1) it stops after hiding.
    ''' </summary>
    Private Sub OnMcuApplicationSelected()
        listBoxPackages.Items.Clear()
        listBoxPackages.Text = ""
        listBoxPackages.Visible = False
        listBoxPlatforms.Items.Clear()
        listBoxPlatforms.Text = ""
        listBoxPlatforms.Visible = False

        If currentPlatform IsNot Nothing Then currentPlatform.Hide()
        If listBoxApplications.SelectedIndex = -1 Then Exit Sub
        Dim index As Integer = listBoxApplications.SelectedIndex
        Dim selected As String = listBoxApplications.SelectedItem.ToString
        Dim app As MCUApplication = processing.app.SketchBase.mcuApplications.InstalledApps.ElementAt(listBoxApplications.SelectedIndex).Value
        currentPlatform = PlatformObjects(listBoxApplications.SelectedIndex)
        currentPlatform.Show()
    End Sub

    ''' <summary>
    ''' Lists the platforms of the chosen package and selects the first one. The package is found by
    ''' position in app.Packages, so the package box must list packages in that order.
    ''' </summary>
    Private Sub OnMcuPackageSelected()
        listBoxPlatforms.Items.Clear()
        listBoxPlatforms.Text = ""
        If listBoxApplications.SelectedIndex = -1 Then Exit Sub
        If listBoxPackages.SelectedIndex = -1 Then Exit Sub

        Dim selectedApp As String = listBoxApplications.SelectedItem.ToString
        Dim app As MCUApplication = processing.app.SketchBase.mcuApplications.InstalledApps.ElementAt(listBoxApplications.SelectedIndex).Value

        Dim selected As String = listBoxPackages.SelectedItem.ToString
        Dim package As MCUTargetPackage = app.Packages.ElementAt(listBoxPackages.SelectedIndex).Value

        For Each platform As MCUTargetPlatform In package.platforms
            listBoxPlatforms.Items.Add(platform.Name)
        Next

        If listBoxPlatforms.Items.Count > 0 Then
            listBoxPlatforms.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Builds the toolbar layout; until this runs, the combo boxes and UIPlatformContainer are
    ''' Nothing. The find bar is created but starts hidden.
    ''' </summary>
    Friend Sub InitUI()
        ' Title bar and body use the same colour.
        Dim MDITitleBar = Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(242, Byte), Integer))
        Dim MDIBodyColor = Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(242, Byte), Integer))

        Dim tsContainer As New ToolStripContainer()
        Dim tsBar As ToolStrip
        Dim tsPanel As ToolStripContentPanel
        Dim tsSearch As ToolStrip

        tsContainer.Dock = DockStyle.Fill
        Me.Controls.Add(tsContainer)

        tsContainer.TopToolStripPanelVisible = True

        With tsContainer.TopToolStripPanel
            .BackColor = MDITitleBar

            tsBar = New ToolStrip
            tsBar.BackColor = MDIBodyColor
            .Controls.Add(tsBar)
            listBoxApplications = New ToolStripComboBox
            tsBar.Items.Add(listBoxApplications)
            listBoxPackages = New ToolStripComboBox
            tsBar.Items.Add(listBoxPackages)
            listBoxPlatforms = New ToolStripComboBox
            tsBar.Items.Add(listBoxPlatforms)

            tsSearch = New ToolStrip
            .Controls.Add(tsSearch)
            tsSearch.Visible = False
            Dim srchLabel As New ToolStripLabel
            srchLabel.text="Find"
            tsSearch.Items.Add(srchLabel)
            srchText = New ToolStripTextBox
            tsSearch.Items.Add(srchText)
        End With

        tsPanel = tsContainer.ContentPanel
        tsPanel.BackColor = MDIBodyColor
        ' Platform views are parented to this panel, below the toolbars, and filled by
        ' RequestRefreshPlatform.
        UIPlatformContainer = tsPanel

    End Sub

    Private Sub listBoxPackages_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listBoxPackages.SelectedIndexChanged
        OnMcuPackageSelected()
    End Sub

    ''' <summary>
    ''' Any change of application selection, whether by the user or by code, swaps the visible view.
    ''' </summary>
    Private Sub listBoxApplications_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listBoxApplications.SelectedIndexChanged
        OnMcuApplicationSelected()
    End Sub
End Class
