' Builds and runs the add-in's task dialogs: a choice dialog for opening an example, a dialog for
' configuring IDE locations, and a licensing dialog for the debugger. The configuration dialog is
' built from a table of WinForms controls. Their values are loaded from the selected
' MCUApplication, checked when a control loses focus, and written back when the selection changes
' or the user confirms. The licensing dialog copies proxy settings into KeyGenerator before any
' trial or activation call. When it is dismissed, it may start a shared background download of a
' version-check file into the temp folder. Every dialog is shown through the instance field vd,
' whose LinkClicked handler opens footer links.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports EnvDTE80
Imports Microsoft.VisualStudio.Shell.Interop
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports Visual.Micro.Utils
Imports Visual.Micro.Utils.Licensing
Imports Visual.Micro.Utils.LicenseUI
Imports Visual.Micro.TorneZaAPI
Imports System.ComponentModel
Imports Visual.Micro.vTaskDialog.Forms
Imports Microsoft.Win32
Imports System.Threading


Public Class AddinDialogs

    Public Sub New()
    End Sub

    Public Enum ExamplesDialogResult
        OpenAsProject
        CloneNewProject
        OpenSourceFile
        Cancelled
    End Enum

    ''' <summary>
    ''' Holds the dialog currently being built or shown. It is replaced on every Show path, so
    ''' handlers such as StartTrialClicked close whichever dialog this instance opened last.
    ''' </summary>
    Public WithEvents vd As vTaskDialog.Forms.VDialog

    ''' <summary>
    ''' Each footer link is created in ConfigurePluginDialogCreateFooterLinkText with its target
    ''' string as LinkData, and that string is handed to the shell as-is.
    ''' </summary>
    Private Sub vd_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles vd.LinkClicked
        With e.Link
            Process.Start(.LinkData)
        End With
    End Sub

    ''' <summary>
    ''' Shows three custom buttons plus No. The custom buttons return the raw values 52, 51 and 53
    ''' cast to VDialogResult, so the caller must compare the result against those numbers; for
    ''' example, "Open Copy" yields 52.
    ''' </summary>
    Friend Function OpenExampleShowChoicesDialog(ExampleName As String, ExampleLocation As String) As vTaskDialog.Forms.VDialogResult
        vd = New VDialog

        With vd
            .WindowTitle = "BoardWorks - Help and Examples"
            .Owner = Helper.AddInApp
            .MainInstruction = ExampleName
            .MainIcon = vTaskDialog.Forms.VDialogIcon.Information
            .Content = "Open Copy - Create or open a project that is a copy of this example" & vbCrLf & vbCrLf & "Open Original - Open the original example as a project" & vbCrLf & vbCrLf & "Browse Source - Browse the individual example sources"
            .Buttons = New vTaskDialog.Forms.VDialogButton() _
                {
                    New vTaskDialog.Forms.VDialogButton(CType(52, vTaskDialog.Forms.VDialogResult), "Open Copy"),
                    New vTaskDialog.Forms.VDialogButton(CType(51, vTaskDialog.Forms.VDialogResult), "Open Original"),
                    New vTaskDialog.Forms.VDialogButton(CType(53, vTaskDialog.Forms.VDialogResult), "Browse Source"),
                    New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.No)
                }
            .MainIcon = vTaskDialog.Forms.VDialogIcon.Warning
            .DefaultButton = VDialogDefaultButton.DefaultButton3
            .Owner = TorneZaAPI.SketchBase.ParentWin32window
            OpenExampleShowChoicesDialog = .Show
        End With
    End Function

    ''' <summary>
    ''' Set by backgroundWorker1_DoWork to the byte length of the downloaded version file. Once it
    ''' is above zero, getNewVer will not start another download.
    ''' </summary>
    Public Shared latest_release_size As Long
    ''' <summary>
    ''' Shared so that the Shared DoWork handler can read the URL that getNewVer stored before
    ''' starting the worker.
    ''' </summary>
    Private Shared newVerUrl As String
    ''' <summary>
    ''' Kept as text. DoWork converts it with Convert.ToInt16, and if the conversion fails, the age
    ''' check is skipped and the file is downloaded.
    ''' </summary>
    Private Shared redownloadAgeDays As String

    ''' <summary>
    ''' Uses a fresh instance per call, so the control fields and AppConfigHasChanged start clean.
    ''' DefaultMcuAppKey must be set before ConfigurePluginDialog runs, because
    ''' IdeLocationEditControls reads it while it fills the list.
    ''' </summary>
    Friend Shared Function RunConfigurePluginDialog(defaultMcuAppKey As String) As Boolean
        Dim p As New AddinDialogs With {
                .DefaultMcuAppKey = defaultMcuAppKey
            }
        Return p.ConfigurePluginDialog
    End Function

    Friend Shared Function RunConfigurePluginDialog() As Boolean
        Dim p As AddinDialogs = New AddinDialogs()
        Return p.ConfigurePluginDialog()
    End Function

    ''' <summary>
    ''' Each label is paired with its default text so the validators can restore the text after
    ''' showing an error message in the same label.
    ''' </summary>
    Private CtlAppsListLabel As Label, CtlAppsListLabelText As String = "* Enter the IDE folder location (where the Arduino.exe exists e.g. c:\arduino)"
    Private CtlAppSketchBookLabel As Label, CtlAppSketchBookLabelText As String = "Optional sketchbook location  (Empty for Arduino default, affects the location of custom libraries)"
    Private CtlAppContributionsFolderLabel As Label, CtlAppContributionsFolderLabelText As String = "Optional physical folder for downloaded board packages. (Empty for Arduino default)"
    Private WithEvents CtlAppsListBox As ComboBox
    Private CtlAppHint As Label
    Private BtnDownLoad As VDialogButton
    Private WithEvents CtlAppLocationTextBox As ComboBox
    Private WithEvents CtlAppSketchBookTextBox As ComboBox
    Private WithEvents CtlAppMoreBoardsManagerUrlsTextBox As TextBox
    Private WithEvents CtlAppContributionsFolderTextBox As ComboBox
    Private WithEvents CtlAppMoreBoardsUrlPicker As Button
    Private WithEvents CtlAppMoreBoardsManagerUrlsWiki As Label
    Private ctlSoftwareTermsConditions As SoftwareTermsConditions
    Private SelectedMcuApp As MCUApplication
    ''' <summary>
    ''' Set only when the IDE path or the sketchbook path actually changes. Edits to the board URLs
    ''' or the contributions folder are saved without setting it.
    ''' </summary>
    Public AppConfigHasChanged As Boolean
    Public DefaultMcuAppKey As String = ""
    Private foundIdeLocation As String = ""
    ''' <summary>
    ''' Base pixel height of the application combo row before DPI scaling.
    ''' </summary>
    Private Const bHeight As Integer = 33

    ''' <summary>
    ''' The same handler also runs when IdeLocationEditControls sets SelectedIndex in code, so the
    ''' first selection loads its properties through this path.
    ''' </summary>
    Private Sub CtlAppsListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CtlAppsListBox.SelectedIndexChanged
        mcuAppSelectionChanged()
    End Sub

    Private Sub OnAppEditSaveClicked()
    End Sub

    ''' <summary>
    ''' Copies the edited text back into the selected application, then clears SelectedMcuApp. That
    ''' makes a second call a no-op and ensures mcuAppSelectionChanged never writes one
    ''' application's text into the next one.
    ''' </summary>
    Private Sub SaveCurrentAppSettingsIfChanged()
        If (SelectedMcuApp Is Nothing) Then
            Return
        End If

        ' Applications marked IsAutoIDE keep their own IdePath; the disabled text box is never
        ' saved into them.
        If (SelectedMcuApp.IdePath <> CtlAppLocationTextBox.Text AndAlso Not SelectedMcuApp.IsAutoIDE) Then
            SelectedMcuApp.IdePath = CtlAppLocationTextBox.Text
            AppConfigHasChanged = True
        End If

        If (SelectedMcuApp.SketchbookPathUserChoice <> CtlAppSketchBookTextBox.Text) Then
            SelectedMcuApp.SketchbookPathUserChoice = CtlAppSketchBookTextBox.Text
            AppConfigHasChanged = True
        End If

        If CtlAppMoreBoardsManagerUrlsTextBox Is Nothing Then
            'This should not happen
        ElseIf (SelectedMcuApp.AdditionalBoardSupportUrls <> CtlAppMoreBoardsManagerUrlsTextBox.Text) Then
            SelectedMcuApp.AdditionalBoardSupportUrls = CtlAppMoreBoardsManagerUrlsTextBox.Text
        End If

        If CtlAppContributionsFolderTextBox Is Nothing Then
            'This should not happen
        ElseIf (SelectedMcuApp.IdeDownloadedContributionsFolderOverride <> CtlAppContributionsFolderTextBox.Text) Then
            SelectedMcuApp.IdeDownloadedContributionsFolderOverride = CtlAppContributionsFolderTextBox.Text
        End If

        ' Must stay last, so that a later call, such as the one made on Yes in
        ' ConfigurePluginDialog, does not save again.
        SelectedMcuApp = Nothing
    End Sub

    Private Sub mcuAppSelectionChanged()
        ' Saving must happen before SelectedMcuApp is replaced; otherwise the edits made in the
        ' controls would be lost or applied to the newly chosen application.
        SaveCurrentAppSettingsIfChanged()
        Dim id As Integer = CtlAppsListBox.SelectedIndex
        ' The combo holds captions rather than keys, so the caption is mapped back to an
        ' application name before the dictionary lookup.
        Dim appName = TorneZaAPI.SketchBase.getAppNameFromCaption(CtlAppsListBox.SelectedItem)
        SelectedMcuApp = TorneZaAPI.SketchBase.mcuApplications.Item(appName)
        IdeShowEditableProperties()
    End Sub

    ''' <summary>
    ''' Fills every edit control from SelectedMcuApp, switches the IDE path box on or off for auto
    ''' IDEs, tries to discover a missing IDE path, and then runs all three validators so the labels
    ''' match the loaded values.
    ''' </summary>
    Private Sub IdeShowEditableProperties()
        If (SelectedMcuApp Is Nothing) Then
            Return
        End If

        'Visual IDE properties I want to display
        Try
            ' Failures in the hint are swallowed so that a bad hint cannot stop the rest of the
            ' properties from loading.
            CtlAppHint.Text = SelectedMcuApp.Hint
        Catch ex As Exception
        End Try

        CtlAppLocationTextBox.Text = SelectedMcuApp.IdePath

        'Enable if Arduino classic
        If SelectedMcuApp.IsAutoIDE Then
            CtlAppLocationTextBox.Enabled = False
            CtlAppsListLabel.Enabled = False
            CtlAppsListLabel.Text = "This default option does not require an IDE location to be configured"
        Else
            CtlAppLocationTextBox.Enabled = True
            CtlAppsListLabel.Enabled = True
            Dim extraTxt As String = "e.g. c:\arduino"
            ' The checks run in order, so a caption containing both words gets the second text.
            If SelectedMcuApp.getCaption.Contains("Arduino") Then extraTxt = "where the Arduino.exe exists e.g. c:\arduino"
            If SelectedMcuApp.getCaption.Contains("Energia") Then extraTxt = "where the Energia.exe exists e.g. c:\energia"
            CtlAppsListLabel.Text = String.Format("* Enter the IDE folder location ({0})", extraTxt)
        End If

        CtlAppSketchBookTextBox.Text = SelectedMcuApp.SketchbookPathUserChoice
        CtlAppContributionsFolderTextBox.Text = SelectedMcuApp.IdeDownloadedContributionsFolderOverride

        If (CtlAppMoreBoardsManagerUrlsTextBox IsNot Nothing) Then
            CtlAppMoreBoardsManagerUrlsTextBox.Text = SelectedMcuApp.AdditionalBoardSupportUrls
            CtlAppMoreBoardsManagerUrlsTextBox.Visible = SelectedMcuApp.allowBoardsManagerAny
            ' The Tag of the URL box holds its label (set in IdeLocationEditControls), so the
            ' late-bound Visible call hides the label and the box together.
            CtlAppMoreBoardsManagerUrlsTextBox.Tag.Visible = SelectedMcuApp.allowBoardsManagerAny
        End If

        Dim wikiLink As String = SelectedMcuApp.get("ide.contributions.boards.support.urls.wiki")
        CtlAppMoreBoardsManagerUrlsWiki.Text = wikiLink
        CtlAppMoreBoardsManagerUrlsWiki.Visible = SelectedMcuApp.allowBoardsManagerAny
        CtlAppMoreBoardsManagerUrlsWiki.Font = New Drawing.Font(CtlAppMoreBoardsManagerUrlsWiki.Font, FontStyle.Underline)
        CtlAppMoreBoardsManagerUrlsWiki.ForeColor = Color.Blue

        ' Discovery runs only for a non-auto IDE whose path is still empty and whose configuration
        ' names an executable. Any failure leaves the box as it was.
        If Not SelectedMcuApp.IsAutoIDE AndAlso (CtlAppLocationTextBox.Text = "" And Not String.IsNullOrEmpty(SelectedMcuApp.get("ide.exe_name"))) Then
            Try
                Dim m As New LibShared.MCUIdeLocationHelper With {.AppName = SelectedMcuApp.get("ide.exe_name")}
                CtlAppLocationTextBox.Text = m.FindIdePath
                ' The discovered path is remembered in Tag so that ValidateAppPaths can tell the
                ' user the location was found automatically, as long as the text still matches it.
                CtlAppLocationTextBox.Tag = CtlAppLocationTextBox.Text
            Catch ex As Exception
            End Try
        End If

        ValidateAppPaths()
        ValidateSketchbookPath()
        ValidateContributionsPath()
    End Sub

    ''' <summary>
    ''' Builds a one-column table with ten rows. Row 0 holds the application combo and its hint; the
    ''' later rows alternate between labels and inputs for the IDE path, sketchbook, contributions
    ''' folder and board URLs, with the wiki link at the bottom.
    ''' </summary>
    Private Function IdeLocationEditControls() As Control
        Dim titleColor As Color = Drawing.Color.Gray
        Dim descColor As Color = Drawing.Color.Gray
        Dim titleFont As New Drawing.Font(Drawing.FontFamily.GenericSansSerif, 14, FontStyle.Regular)
        Dim descFont As New Drawing.Font(Drawing.FontFamily.GenericSansSerif, 12)
        Dim l As New TableLayoutPanel
        With l
            .AutoSize = True
            .ColumnCount = 1
            .RowCount = 0
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
            .GrowStyle = TableLayoutPanelGrowStyle.AddRows
        End With

        'Visual Platforms Combo
        Dim pnlBoards = New Panel()
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
        ' Scales layout by screen DPI divided by 100 and reduces large factors by 0.5. At 96 DPI
        ' the factor is 0.96, so the row height is 33*0.96 = 31.68, stored as 32. At 192 DPI it is
        ' 1.92 - 0.5 = 1.42, giving a height of 47 and a combo width of 405.
        Dim desktopDpi As Double = g.DpiY / 100.0F
        If desktopDpi > 1.5 Then desktopDpi -= 0.5
        pnlBoards.Dock = System.Windows.Forms.DockStyle.Fill

        pnlBoards.Height = bHeight * desktopDpi
        CtlAppsListBox = New ComboBox
        CtlAppsListBox.Dock = System.Windows.Forms.DockStyle.Left
        CtlAppsListBox.Width = 285 * desktopDpi
        CtlAppsListBox.Font = titleFont
        pnlBoards.Controls.Add(CtlAppsListBox)

        CtlAppHint = New Label
        ' The hint fills the whole panel, but its left padding equals the combo width, so its text
        ' starts to the right of the combo.
        CtlAppHint.Padding = New System.Windows.Forms.Padding(285 * desktopDpi, 2, 2, 2)
        CtlAppHint.ForeColor = descColor
        CtlAppHint.Font = descFont
        CtlAppHint.AutoSize = True
        CtlAppHint.Dock = System.Windows.Forms.DockStyle.Fill
        pnlBoards.Controls.Add(CtlAppHint)

        l.Controls.Add(pnlBoards, 0, 0)

        ' Stays -1 when there are no applications, so nothing is selected. Otherwise it is the
        ' first row, unless a caption equals DefaultMcuAppKey. For example, with captions A, B, C
        ' and a key of "B", it ends up as 1.
        Dim DefaultRow As Integer = -1
        If TorneZaAPI.SketchBase.HasMcuApps Then
            For Each app As MCUApplication In TorneZaAPI.SketchBase.mcuApplications.Values
                Dim rowIndex As Integer = CtlAppsListBox.Items.Add(app.getCaption)
                If (rowIndex = 0) Then DefaultRow = 0
                ' DefaultMcuAppKey is compared with the caption, not with a dictionary key.
                If DefaultMcuAppKey <> "" And DefaultMcuAppKey = app.getCaption() Then DefaultRow = rowIndex
            Next
        End If

        CtlAppsListLabel = New Label

        With CtlAppsListLabel
            .Padding = New System.Windows.Forms.Padding(0, 20, 0, 5)
            .Text = CtlAppsListLabelText
            .ForeColor = descColor
            .Font = descFont
            .AutoSize = True
            .Dock = System.Windows.Forms.DockStyle.Bottom

        End With
        l.Controls.Add(CtlAppsListLabel, 0, 1)

        CtlAppLocationTextBox = New ComboBox
        CtlAppLocationTextBox.Font = titleFont
        CtlAppLocationTextBox.Dock = DockStyle.Fill
        l.Controls.Add(CtlAppLocationTextBox, 0, 2)
        CtlAppLocationTextBox.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
        CtlAppLocationTextBox.AutoCompleteMode = AutoCompleteMode.SuggestAppend

        CtlAppSketchBookLabel = New Label
        CtlAppSketchBookLabel.Padding = New System.Windows.Forms.Padding(0, 20, 0, 5)
        CtlAppSketchBookLabel.Font = descFont
        CtlAppSketchBookLabel.ForeColor = descColor
        CtlAppSketchBookLabel.Text = CtlAppSketchBookLabelText
        CtlAppSketchBookLabel.AutoSize = True
        l.Controls.Add(CtlAppSketchBookLabel, 0, 3)

        CtlAppSketchBookTextBox = New ComboBox
        l.Controls.Add(CtlAppSketchBookTextBox, 0, 4)
        CtlAppSketchBookTextBox.Dock = DockStyle.Fill
        CtlAppSketchBookTextBox.Font = titleFont
        CtlAppSketchBookTextBox.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
        CtlAppSketchBookTextBox.AutoCompleteMode = AutoCompleteMode.SuggestAppend

        CtlAppContributionsFolderLabel = New Label
        CtlAppContributionsFolderLabel.Padding = New System.Windows.Forms.Padding(0, 20, 0, 5)
        CtlAppContributionsFolderLabel.ForeColor = descColor
        CtlAppContributionsFolderLabel.Font = descFont
        CtlAppContributionsFolderLabel.AutoSize = True
        CtlAppContributionsFolderLabel.Text = CtlAppContributionsFolderLabelText
        l.Controls.Add(CtlAppContributionsFolderLabel, 0, 5)

        CtlAppContributionsFolderTextBox = New ComboBox
        CtlAppContributionsFolderTextBox.Tag = CtlAppContributionsFolderLabel
        l.Controls.Add(CtlAppContributionsFolderTextBox, 0, 6)
        CtlAppContributionsFolderTextBox.Dock = DockStyle.Fill
        CtlAppContributionsFolderTextBox.Font = titleFont
        CtlAppContributionsFolderTextBox.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
        CtlAppContributionsFolderTextBox.AutoCompleteMode = AutoCompleteMode.SuggestAppend

        Dim CtlAppMoreBoardsManagerUrlsLabel = New Label
        With CtlAppMoreBoardsManagerUrlsLabel
            .Padding = New System.Windows.Forms.Padding(0, 20, 0, 5)
            .ForeColor = descColor
            .Font = descFont
            .AutoSize = True
            .Text = "Optional additional boards manager urls (url1,url2 ...). Also populated by board manager auto-discovery."
        End With
        l.Controls.Add(CtlAppMoreBoardsManagerUrlsLabel, 0, 7)

        CtlAppMoreBoardsManagerUrlsTextBox = New TextBox
        ' Storing the label in Tag lets IdeShowEditableProperties hide the label along with the
        ' text box.
        CtlAppMoreBoardsManagerUrlsTextBox.Tag = CtlAppMoreBoardsManagerUrlsLabel
        Dim CtlAppMoreBoardsManagerUrlsPanel As New TableLayoutPanel
        With CtlAppMoreBoardsManagerUrlsPanel
            .Dock = DockStyle.Fill
            .ColumnCount = 1
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        End With
        l.Controls.Add(CtlAppMoreBoardsManagerUrlsPanel, 0, 8)

        CtlAppMoreBoardsManagerUrlsPanel.ColumnStyles(1).SizeType = SizeType.AutoSize
        CtlAppMoreBoardsManagerUrlsPanel.Controls.Add(CtlAppMoreBoardsManagerUrlsTextBox, 0, 0)
        CtlAppMoreBoardsManagerUrlsTextBox.Dock = DockStyle.Fill
        CtlAppMoreBoardsManagerUrlsTextBox.Font = titleFont

        CtlAppMoreBoardsManagerUrlsWiki = New Label
        With CtlAppMoreBoardsManagerUrlsWiki
            .Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
        End With
        l.Controls.Add(CtlAppMoreBoardsManagerUrlsWiki, 0, 9)
        CtlAppMoreBoardsManagerUrlsWiki.Dock = DockStyle.Fill
        CtlAppMoreBoardsManagerUrlsWiki.Cursor = Cursors.Hand

        ' The wiki label gets a fixed taller height above 96 DPI. The Graphics object is disposed
        ' only after this last DPI read.
        If (g.DpiY > 96) Then CtlAppMoreBoardsManagerUrlsWiki.Height = 50
        g.Dispose()
        ' Setting SelectedIndex raises SelectedIndexChanged, which loads the application through
        ' mcuAppSelectionChanged before this explicit refresh.
        If DefaultRow > -1 Then
            CtlAppsListBox.SelectedIndex = DefaultRow
            IdeShowEditableProperties()
        End If

        Try
            l.RowStyles.Clear()
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize)) 'text controls
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize)) 'text controls
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize))

            l.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            l.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Catch ex As Exception
        End Try
        Return l
    End Function

    Private Sub lblBoardSupportUrlsClicked(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Requires SelectedMcuApp, so it must run after IdeLocationEditControls has made a selection.
    ''' With no selection, the footer stays empty.
    ''' </summary>
    Private Sub ConfigurePluginDialogCreateFooterLinkText()
        If SelectedMcuApp Is Nothing Then Return
        Dim text() = {"Help and information", "How to test a new installation", "Getting started", "How to debug arduino"}
        Dim links = {"www.boardworks.example",
                 "www.boardworks.example/post/2011/10/04/How-to-test-a-new-installation-of-Arduino-for-Visual-Studio.aspx",
                 "www.boardworks.example/page/arduino-visual-studio-getting-started.aspx",
                 "www.boardworks.example/post/2012/05/05/Debug-Arduino-Overview.aspx"
        }

        With vd
            .CustomFooterIcon = My.Resources.VisualMicroSmall
            ' The footer text is the link texts joined by CR LF, and each link range below is an
            ' offset into this joined string.
            .FooterText = String.Join(vbCrLf, text)
            ' This LinkLabel is never shown; it only creates LinkLabel.Link objects carrying the
            ' target strings, which are then copied into the dialog footer.
            Dim lnk As New LinkLabel
            lnk.Links.Clear()
            .FooterLinks.Clear()
            Dim start As Integer = 0
            For i As Integer = 0 To text.Length - 1
                Dim vWebLink As String = text(i)
                Dim vLink As String = links(i)
                lnk.Links.Add(start, vWebLink.Length, vLink)
                .FooterLinks.Add(lnk.Links(i))
                ' Skips the two-character CR LF separator. The first text is 20 characters long,
                ' so its link covers 0 to 20 and the next one starts at 22; that one is 30
                ' characters, so the third starts at 54.
                start += vWebLink.Length + 2
            Next
        End With

    End Sub

    ''' <summary>
    ''' Wired to the Download button. It opens the selected application's Url through the shell and
    ''' does nothing when no application is selected or the Url is empty.
    ''' </summary>
    Friend Sub downloadIde(sender As Object, e As EventArgs)
        Dim url As String = ""
        If Not SelectedMcuApp Is Nothing Then
            url = SelectedMcuApp.Url
        End If
        If Not String.IsNullOrEmpty(url) Then
            Process.Start(url)
        End If
    End Sub

    Friend Function ConfigurePluginDialog() As Boolean
        Dim result As VDialogResult = VDialogResult.No
        ' With no application configurations, the dialog cannot be filled, so the user gets an
        ' install message and the method returns False without showing anything.
        If TorneZaAPI.SketchBase.mcuApplications.Count = 0 Then
            MsgBox($"Due to a windows permissions problem, BoardWorks is not installed correctly and has missing application configurations. Please download and re-run the installer as administrator. Use the installer to 'Remove' BoardWorks before re-installing as administrator.{ System.Environment.NewLine}{ System.Environment.NewLine}BoardWorks can be temporarily disabled with menu item 'Tools>Addin Manager', you might need to run the ide as administrator to do this. Alternatively uninstall via 'Control Panel>Add or Remove Programs' or by running the installer and clicking 'Remove'{ System.Environment.NewLine}{ System.Environment.NewLine}For more detailed information about this problem please switch on 'Tools>Options>BoardWorks>User Interface>Trace' and then re-start the IDE", MsgBoxStyle.OkOnly, "BoardWorks")
            result = VDialogResult.No
            Return False
        End If

        vd = New VDialog
        With vd
            .WindowTitle = "Configure IDE Locations"
            .MainInstruction = "Optional Arduino IDE locations"

            .Content = "BoardWorks works with both Arduino IDE 1x and 2x versions at the same time."
            .Content &= vbNewLine & "  These settings are only required when working with the older Arduino 1x IDE, otherwise they are optional."
            .Content &= vbNewLine & "  Leave the 'sketch book folder' below empty to use the Arduino default. Changing it also changes the search location of libraries."
            .Content &= vbNewLine & "  During development, use the torveZa tool bar, or menu, to work with or without a specific type of IDE."
            .Content &= vbNewLine & "  These settings can be altered at any time via the torveZa>Platform Explorer and menus."
            .Content &= vbNewLine & vbNewLine & "If you have any questions, please ask in our forum at https://www.boardworks.example/forums"

            BtnDownLoad = New VDialogButton("Download/Install IDE", New EventHandler(AddressOf downloadIde))
            .Buttons = New vTaskDialog.Forms.VDialogButton() {BtnDownLoad, New VDialogButton(VDialogResult.Yes), New VDialogButton(VDialogResult.No)}
            .CustomMainIcon = My.Resources.VisualMicroMedium
            .DefaultButton = VDialogDefaultButton.DefaultButton3
            ' The controls are built here, and building them selects the default application; that
            ' selection is what the footer and the Download button depend on.
            .CustomControl = IdeLocationEditControls()
            ConfigurePluginDialogCreateFooterLinkText()
            .Owner = TorneZaAPI.SketchBase.ParentWin32window
            result = .Show
            ' No returns True only when no current application exists yet. Yes saves the edits and
            ' returns True when a path changed or no current application exists. Any other result
            ' falls through, and the function returns its default value, False.
            If result = VDialogResult.No Then
                If TorneZaAPI.SketchBase.CurrentMCUApplication Is Nothing Then
                    Return True
                End If
                Return False
            ElseIf result = VDialogResult.Yes Then
                SaveCurrentAppSettingsIfChanged()
                If (AppConfigHasChanged Or TorneZaAPI.SketchBase.CurrentMCUApplication Is Nothing) Then
                    Return True
                Else
                    result = VDialogResult.No
                    Return False
                End If
            ElseIf result = VDialogResult.No Then
                MsgBox("Arduino functionality will be disabled until you specify a valid location using Tools>Options>BoardWorks>Locations>Arduino", MsgBoxStyle.OkOnly, "BoardWorks")
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' Shared and never cleared once created, so at most one version-check download is started per
    ''' process, whichever instance calls getNewVer.
    ''' </summary>
    Private Shared WithEvents backgroundWorker1 As BackgroundWorker

    ''' <summary>
    ''' Copies the proxy fields from the terms control into KeyGenerator. Both StartTrialClicked and
    ''' ActivateClicked call this before contacting the product manager, so the network call uses
    ''' whatever the user just typed.
    ''' </summary>
    Private Sub SetProductManagerProxy()
        KeyGenerator.ProxyUrl = ctlSoftwareTermsConditions.ProxyUrl
        KeyGenerator.ProxyUserName = ctlSoftwareTermsConditions.ProxyName
        KeyGenerator.ProxyPassword = ctlSoftwareTermsConditions.txtProxyPass
    End Sub

    ''' <summary>
    ''' The reverse copy, used before the licensing dialog is shown so that the control starts with
    ''' the stored proxy settings.
    ''' </summary>
    Private Sub ShowProductManagerProxy()
        ctlSoftwareTermsConditions.ProxyUrl = KeyGenerator.ProxyUrl
        ctlSoftwareTermsConditions.ProxyName = KeyGenerator.ProxyUserName
        ctlSoftwareTermsConditions.txtProxyPass = KeyGenerator.ProxyPassword
    End Sub

    ''' <summary>
    ''' Does nothing when the debug tool is already enabled. Otherwise it requires the disclaimer
    ''' checkbox, starts the trial, re-reads activation, and closes the dialog with Yes only if the
    ''' product now reports as activated.
    ''' </summary>
    Private Sub StartTrialClicked(sender As Object, e As EventArgs)
        If Not Helper.AddInApp.DebugToolEnabled Then
            If Not ctlSoftwareTermsConditions.DisclaimerAccepted Then
                MsgBox("You must click the checkbox to accept and agree to the conditions and disclaimer", MsgBoxStyle.OkOnly, "BoardWorks")
                Return
            End If
            SetProductManagerProxy()
            Helper.AddInApp.ProductManager.StartTrial(AddInApp.PRODUCTID_BASIC_DEBUGGER)
            Helper.AddInApp.DebugToolEnabled = Helper.AddInApp.ProductManager.ProductActivated(AddInApp.PRODUCTID_BASIC_DEBUGGER)
            If Helper.AddInApp.DebugToolEnabled Then
                vd.Close(VDialogResult.Yes)
            End If
        End If
    End Sub

    Private Sub PayPalBuyClicked(sender As Object, e As EventArgs)
        Dim p As New Process
        With p
            ' Opened through the shell, so the user's default browser handles the shop page.
            .StartInfo.FileName = "https://www.boardworks.example/page/shop.aspx?source=ide"
            .StartInfo.UseShellExecute = True
            .Start()
        End With
    End Sub

    Private Sub SetProxyClicked(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Trims the key and writes it back to the control before the empty check, so a key of only
    ''' spaces is rejected. After activating, the dialog closes only if activation actually
    ''' succeeded.
    ''' </summary>
    Private Sub ActivateClicked(sender As Object, e As EventArgs)
        ctlSoftwareTermsConditions.txtLicKey = ctlSoftwareTermsConditions.txtLicKey.Trim()
        If (ctlSoftwareTermsConditions.txtLicKey = "") Then
            MsgBox("Please enter a license key then try again", MsgBoxStyle.OkOnly, "BoardWorks")
            Return
        End If
        If Not ctlSoftwareTermsConditions.DisclaimerAccepted Then
            MsgBox("You must click the checkbox to accept and agree to the conditions and disclaimer", MsgBoxStyle.OkOnly, "BoardWorks")
            Return
        End If
        SetProductManagerProxy()
        Helper.AddInApp.ProductManager.ActivateProduct(AddInApp.PRODUCTID_BASIC_DEBUGGER, ctlSoftwareTermsConditions.txtLicKey)
        Helper.AddInApp.DebugToolEnabled = Helper.AddInApp.ProductManager.ProductActivated(AddInApp.PRODUCTID_BASIC_DEBUGGER)
        If Helper.AddInApp.DebugToolEnabled Then vd.Close(VDialogResult.Yes)
    End Sub

    ''' <summary>
    ''' One shared instance backs every call to UnlicensedDebuggerDialog, so vd and the terms
    ''' control are replaced on each call rather than reallocating the instance.
    ''' </summary>
    Private Shared unlicDebugDlg As AddinDialogs

    ''' <summary>
    ''' Any exception raised while building or showing the dialog is swallowed, so callers never see
    ''' a failure from it.
    ''' </summary>
    Friend Shared Sub UnlicensedDebuggerDialog(Optional isExpired As Boolean = False)
        Try
            If unlicDebugDlg Is Nothing Then unlicDebugDlg = New AddinDialogs
            unlicDebugDlg._UnlicensedDebuggerDialog(isExpired)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Default colors for the validation labels. Each validator restores these before it decides
    ''' whether to show an error in black and white.
    ''' </summary>
    Private CtlAppsListLabelBackColor As Color
    Private CtlAppsListLabelForeColor As Color

    ''' <summary>
    ''' Returns False on every path. Its effect is the side effects of the button handlers and of
    ''' the post-close checks.
    ''' </summary>
    Private Function _UnlicensedDebuggerDialog(isExpired As Boolean) As Boolean
        Dim result As VDialogResult = VDialogResult.No
        vd = New VDialog()
        With vd
            .Owner = Helper.AddInApp
            If (isExpired) Then
                .WindowTitle = "Trials in this version of BoardWorks have expired"
                .MainInstruction = "Please buy a license or upgrade to the latest release"
            Else
                .WindowTitle = "Buy BoardWorks"
                .MainInstruction = "Buy BoardWorks"
            End If
            ctlSoftwareTermsConditions = New SoftwareTermsConditions()
            Try
                ctlSoftwareTermsConditions.txtLicKey = Helper.AddInApp.ProductManager.LastLicenseKey
                ' Falls back to a key lookup only when the product manager has no last key.
                ' Failures are swallowed and leave the field as it was.
                If ctlSoftwareTermsConditions.txtLicKey = "" Then Helper.AddInApp.ProductManager.getLicenseKey(1001)
            Catch ex As Exception
            End Try
            ShowProductManagerProxy()
            .CustomControl = ctlSoftwareTermsConditions
            Dim btnStartTrial = New VDialogButton("Start full trial", New EventHandler(AddressOf Me.StartTrialClicked))
            Dim btnBuy = New VDialogButton("Buy safely on-line", New EventHandler(AddressOf Me.PayPalBuyClicked))
            Dim btnActivate = New VDialogButton("Activate purchased Key", New EventHandler(AddressOf Me.ActivateClicked))
            ' The trial button is offered only while the debug tool is disabled and the license is
            ' not an expired trial key; otherwise only Cancel, Buy and Activate are shown.
            If (Not Helper.AddInApp.DebugToolEnabled And Not (Helper.AddInApp.IsLicenseExpired And Helper.AddInApp.IsTrialLicenseKey)) Then
                .Buttons = New vTaskDialog.Forms.VDialogButton() {New VDialogButton(VDialogResult.Cancel), btnBuy, btnActivate, btnStartTrial}
            Else
                .Buttons = New vTaskDialog.Forms.VDialogButton() {New VDialogButton(VDialogResult.Cancel), btnBuy, btnActivate}
            End If

            .MainIcon = VDialogIcon.SecurityWarning
            .DefaultButton = VDialogDefaultButton.Button1
            .LockSystem = False
            .FooterText &= "    More info in the wiki, documentation and free forum at www.boardworks.example" & vbNewLine

            .Owner = TorneZaAPI.SketchBase.ParentWin32window
            result = .Show
            ' The post-close work runs only when the dialog was dismissed; a Yes close from a
            ' successful trial or activation skips it.
            If result = VDialogResult.No Or result = VDialogResult.Cancel Or result = VDialogResult.Close Then
                Try
                    ' The version URL comes from the terms control. The download itself is started
                    ' by getNewVer and runs in the background.
                    If ctlSoftwareTermsConditions.newVerUrl <> "" Then
                        Try
                            getNewVer(ctlSoftwareTermsConditions.newVerUrl, ctlSoftwareTermsConditions.reDownloadAgeDays)
                        Catch
                        End Try
                    End If
                    Try
                        If Not Helper.AddInApp.DebugToolEnabled Then
                            If ctlSoftwareTermsConditions.IsExp Then
                                MCUPreferencesMap.MapIsValid = False
                                Thread.Sleep(3000)
                            End If
                        End If
                    Catch
                    End Try
                Catch ex As System.Exception
                End Try
                Return False
            End If
        End With
        Return False
    End Function

    ''' <summary>
    ''' Runs on a worker thread. It downloads the version file into a fixed folder under the user's
    ''' temp path and records its size; every failure is swallowed, leaving latest_release_size at
    ''' zero.
    ''' </summary>
    Private Shared Sub backgroundWorker1_DoWork(sender As Object, e As DoWorkEventArgs) Handles backgroundWorker1.DoWork
        Try
            Dim wc As New WebClient
            Dim uri As New Uri(newVerUrl)

            Dim destFolder As String = Path.Combine(Path.GetTempPath(), "DalleVios\vm_ver")
            If Not Directory.Exists(destFolder) Then Directory.CreateDirectory(destFolder)
            Dim vCheckerTextFilePath As String = Path.Combine(destFolder, "latest_release.latest")
            Try
                Dim fle As New FileInfo(vCheckerTextFilePath)
                ' Skips the download while the cached file is younger than redownloadAgeDays. For
                ' "7" and a file written three days ago, the write time plus seven days is still
                ' in the future, so the method returns without downloading.
                If redownloadAgeDays <> "" Then
                    If fle.Exists Then
                        If fle.LastWriteTime.AddDays(Convert.ToInt16(redownloadAgeDays)) > Date.Now Then
                            Return
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            wc.DownloadFile(uri, vCheckerTextFilePath)
            Dim fi2 As New FileInfo(vCheckerTextFilePath)
            ' Set only after a successful download, so a failed download leaves the size at zero
            ' and getNewVer's size check does not block a later call.
            latest_release_size = fi2.Length
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub backgroundWorker1_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles backgroundWorker1.RunWorkerCompleted
        Dim error1 As Boolean = (e.Error IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Starts the background download only when the debug tool is off, no URL has been stored yet,
    ''' no size has been recorded, and no worker exists. Assigning the WithEvents field attaches the
    ''' DoWork handler before RunWorkerAsync.
    ''' </summary>
    Private Sub getNewVer(lnewVerUrl As String, lmaxAgeDays As String)
        Try
            If Helper.AddInApp.DebugToolEnabled Then
                Return
            End If
        Catch ex As Exception
        End Try
        ' The shared URL starts as Nothing, which VB compares as equal to "", so the first call
        ' gets past this check.
        If newVerUrl <> "" Or latest_release_size > 0 Then
            Return
        End If
        Try
            If backgroundWorker1 IsNot Nothing Then
                Return
            End If
            newVerUrl = lnewVerUrl
            redownloadAgeDays = lmaxAgeDays
            backgroundWorker1 = New BackgroundWorker()
            backgroundWorker1.RunWorkerAsync()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CtlAppLocationTextBox_LostFocus(sender As Object, e As EventArgs) Handles CtlAppLocationTextBox.LostFocus
        ValidateAppPaths()
    End Sub

    ''' <summary>
    ''' Normalizes the IDE path text, then reports on it through CtlAppsListLabel. Blank text is
    ''' accepted silently, an existing folder is accepted or flagged, and anything else is marked
    ''' invalid.
    ''' </summary>
    Private Sub ValidateAppPaths()
        Try
            CtlAppsListLabel.BackColor = CtlAppsListLabelBackColor
            CtlAppsListLabel.ForeColor = CtlAppsListLabelForeColor
            If CtlAppLocationTextBox.Text = "" Then
                Return
            End If
            ' Quotes are stripped from both ends and slashes from the end, so "\"c:\arduino\\\""
            ' becomes c:\arduino and a rooted path such as /usr/share/arduino keeps its root.
            CtlAppLocationTextBox.Text = CtlAppLocationTextBox.Text.Trim(Chr(34))
            CtlAppLocationTextBox.Text = CtlAppLocationTextBox.Text.TrimEnd("\")
            CtlAppLocationTextBox.Text = CtlAppLocationTextBox.Text.TrimEnd("/")
            Dim fi As New FileInfo(CtlAppLocationTextBox.Text)
            ' If the text names an existing file, such as an IDE executable, it is replaced by
            ' that file's folder. Text ending in .exe is cut to its folder even when the file does
            ' not exist.
            If fi.Exists Then CtlAppLocationTextBox.Text = fi.DirectoryName
            If CtlAppLocationTextBox.Text.ToLower.EndsWith(".exe") Then
                CtlAppLocationTextBox.Text = Path.GetDirectoryName(CtlAppLocationTextBox.Text)
            End If
        Catch ex As Exception
        End Try
        Try
            Dim [of] As New DirectoryInfo(CtlAppLocationTextBox.Text)
            If [of].Exists Then
                ' A folder containing AppxManifest.xml is treated as a packaged app install and is
                ' rejected with a message, even though the folder exists.
                If File.Exists(Path.Combine(CtlAppLocationTextBox.Text, "AppxManifest.xml")) Then
                    CtlAppsListLabel.Text = "Please install the Desktop Version of Arduino IDE and retry (Windows App Store Version is not compatible with BoardWorks)"
                    CtlAppsListLabel.BackColor = Color.Black
                    CtlAppsListLabel.ForeColor = Color.White
                Else
                    ' Tag holds the auto-discovered path from IdeShowEditableProperties. The note
                    ' appears only while the text is still exactly that path.
                    If CtlAppLocationTextBox.Tag = CtlAppLocationTextBox.Text Then
                        CtlAppsListLabel.Text = "This location has been automatically discovered. Please ensure that it is correct?"
                    End If
                End If
                Return
            End If
        Catch ex As Exception
        End Try
        ' Reached when the folder does not exist or any step above threw an exception.
        CtlAppsListLabel.Text = "This is not a valid location. Please correct or remove this folder path."
        CtlAppsListLabel.BackColor = Color.Black
        CtlAppsListLabel.ForeColor = Color.White
    End Sub

    Private Sub CtlAppSketchBookTextBox_LostFocus(sender As Object, e As EventArgs) Handles CtlAppSketchBookTextBox.LostFocus
        ValidateSketchbookPath(True)
    End Sub

    ''' <summary>
    ''' Checks that the sketchbook folder exists, expands it to a full path, and requires it to
    ''' differ from the contributions folder and the IDE path. The flag lets this method re-check
    ''' the contributions folder once.
    ''' </summary>
    Private Sub ValidateSketchbookPath(Optional ByVal reValidateContributions As Boolean = False)
        Try
            CtlAppSketchBookLabel.Text = CtlAppSketchBookLabelText
            CtlAppSketchBookLabel.BackColor = CtlAppsListLabelBackColor
            CtlAppSketchBookLabel.ForeColor = CtlAppsListLabelForeColor
            If CtlAppSketchBookTextBox.Text = "" Then
                Return
            End If
            CtlAppSketchBookTextBox.Text = CtlAppSketchBookTextBox.Text.Trim(Chr(34))
            CtlAppLocationTextBox.Text = CtlAppLocationTextBox.Text.TrimEnd("\")
            CtlAppLocationTextBox.Text = CtlAppLocationTextBox.Text.TrimEnd("/")
            Dim [of] As New DirectoryInfo(CtlAppSketchBookTextBox.Text)
            ' Expanding to FullName makes the equality checks below compare like with like. They
            ' are plain case-sensitive string comparisons, so differently cased spellings of one
            ' folder are not caught.
            If [of].Exists Then
                CtlAppSketchBookTextBox.Text = [of].FullName
            Else
                CtlAppSketchBookLabel.Text = "This is not a valid location. Please correct or remove this folder path."
                CtlAppSketchBookLabel.BackColor = Color.Black
                CtlAppSketchBookLabel.ForeColor = Color.White
                Return
            End If
            If CtlAppContributionsFolderTextBox.Text = CtlAppSketchBookTextBox.Text Then
                CtlAppSketchBookLabel.Text = "This cannot be the same as the Contributions location. Please correct or remove this folder path."
                CtlAppSketchBookLabel.BackColor = Color.Black
                CtlAppSketchBookLabel.ForeColor = Color.White
                Return
            End If
            If CtlAppSketchBookTextBox.Text = CtlAppLocationTextBox.Text Then
                CtlAppSketchBookLabel.Text = "This cannot be the same as the IDE location. Please correct or remove this folder path."
                CtlAppSketchBookLabel.BackColor = Color.Black
                CtlAppSketchBookLabel.ForeColor = Color.White
                Return
            End If
        Catch ex As Exception
            CtlAppSketchBookLabel.Text = "This is not a valid location. Please correct or remove this folder path."
            CtlAppSketchBookLabel.BackColor = Color.Black
            CtlAppSketchBookLabel.ForeColor = Color.White
            Return
        End Try
        ' Calls the contributions check with its own flag False, so the two validators never call
        ' each other in a loop.
        If reValidateContributions Then ValidateContributionsPath()
    End Sub

    Private Sub CtlAppContributionsFolderTextBox_LostFocus(sender As Object, e As EventArgs) Handles CtlAppContributionsFolderTextBox.LostFocus
        ValidateContributionsPath(True)
    End Sub

    ''' <summary>
    ''' The mirror of ValidateSketchbookPath for the contributions folder. It requires an existing
    ''' folder that differs from the sketchbook and the IDE path, and it re-checks the sketchbook
    ''' only when it is called from the focus-loss handler.
    ''' </summary>
    Private Sub ValidateContributionsPath(Optional ByVal reValidateSketchbook As Boolean = False)
        Try
            CtlAppContributionsFolderLabel.Text = CtlAppContributionsFolderLabelText
            CtlAppContributionsFolderLabel.BackColor = CtlAppsListLabelBackColor
            CtlAppContributionsFolderLabel.ForeColor = CtlAppsListLabelForeColor
            If CtlAppContributionsFolderTextBox.Text = "" Then
                Return
            End If
            CtlAppContributionsFolderTextBox.Text = CtlAppContributionsFolderTextBox.Text.Trim(Chr(34))
            CtlAppLocationTextBox.Text = CtlAppLocationTextBox.Text.TrimEnd("\")
            CtlAppLocationTextBox.Text = CtlAppLocationTextBox.Text.TrimEnd("/")
            Dim [of] As New DirectoryInfo(CtlAppContributionsFolderTextBox.Text)
            If [of].Exists Then
                CtlAppContributionsFolderTextBox.Text = [of].FullName
            Else
                CtlAppContributionsFolderLabel.Text = "This is not a valid location. Please correct or remove this folder path."
                CtlAppContributionsFolderLabel.BackColor = Color.Black
                CtlAppContributionsFolderLabel.ForeColor = Color.White
                Return
            End If
            If CtlAppContributionsFolderTextBox.Text = CtlAppSketchBookTextBox.Text Then
                CtlAppContributionsFolderLabel.Text = "This cannot be the same as the Sketchbook location. Please correct or remove this folder path."
                CtlAppContributionsFolderLabel.BackColor = Color.Black
                CtlAppContributionsFolderLabel.ForeColor = Color.White
                Return
            End If
            If CtlAppContributionsFolderTextBox.Text = CtlAppLocationTextBox.Text Then
                CtlAppContributionsFolderLabel.Text = "This cannot be the same as the IDE location. Please correct or remove this folder path."
                CtlAppContributionsFolderLabel.BackColor = Color.Black
                CtlAppContributionsFolderLabel.ForeColor = Color.White
                Return
            End If
        Catch ex As Exception
            CtlAppContributionsFolderLabel.Text = "This is not a valid location. Please correct or remove this folder path."
            CtlAppContributionsFolderLabel.BackColor = Color.Black
            CtlAppContributionsFolderLabel.ForeColor = Color.White
            Return
        End Try
        ' Passes no flag, so ValidateSketchbookPath does not call back into this method.
        If reValidateSketchbook Then ValidateSketchbookPath()
    End Sub

    Private Sub CtlAppMoreBoardsUrlPicker_Click(sender As Object, e As EventArgs) Handles CtlAppMoreBoardsUrlPicker.Click

    End Sub

    ''' <summary>
    ''' The label's text is the wiki link loaded from the selected application's properties, and it
    ''' is opened through the shell only when it is not empty.
    ''' </summary>
    Private Sub CtlAppMoreBoardsManagerUrlsWiki_Click(sender As Object, e As EventArgs) Handles CtlAppMoreBoardsManagerUrlsWiki.Click
        If Not String.IsNullOrEmpty(CtlAppMoreBoardsManagerUrlsWiki.Text) Then Process.Start(CtlAppMoreBoardsManagerUrlsWiki.Text)
    End Sub

End Class
