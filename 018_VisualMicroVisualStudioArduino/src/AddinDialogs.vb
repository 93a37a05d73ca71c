' Builds and runs modal dialogs for the add-in: a choice of how to open an example, an editor for
' where each microcontroller IDE and sketchbook live, and a licence, trial and purchase dialog.
' Each dialog method creates a new VDialog in the shared vd field, fills in its text, buttons and
' optional custom control, and returns what Show gives back. In the location editor,
' IdeLocationEditControls builds the controls and fills the application list. Picking an entry
' writes the edits for the previous MCUApplication back before the new one loads, and
' ValidateAppPaths normalizes and checks the location box. The licence button handlers use the
' SoftwareTermsConditions control and close vd themselves when activation succeeds.
Imports Atmel.Studio.Services

Imports Extensibility

Imports Microsoft.VisualStudio.CommandBars

Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Visual.Micro.Debugger.Data.Extensions
Imports Visual.Micro.Hardware.Platform
Imports Visual.Micro.LibShared
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils
Imports Visual.Micro.Utils.LicenseUI
Imports Visual.Micro.vTaskDialog
Imports Visual.Micro.vTaskDialog.Forms
Imports Visual.Studio.Arduino


''' <summary>
''' Dialog state lives in instance fields: the current dialog, the selected application and the
''' editing controls. For that reason the shared entry points create a new instance for each run.
''' </summary>
Public Class AddinDialogs
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Declared WithEvents so that link clicks raised by whichever dialog is currently assigned
    ''' reach vd_LinkClicked. Each dialog method replaces it, and the licence button handlers close
    ''' it.
    ''' </summary>
    Public WithEvents vd As VDialog

    ''' <summary>
    ''' Passes the clicked link's LinkData to the shell, so a URL stored there opens in the default
    ''' browser. The footer links built in ConfigurePluginDialogCreateFooterLinkText carry such
    ''' URLs.
    ''' </summary>
    Private Sub vd_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles vd.LinkClicked
        Process.Start(e.Link.LinkData)
    End Sub

    ''' <summary>
    ''' Returns the VDialogResult of the clicked button: OpenIt for a copy, CreateNewProject for the
    ''' original, OpenExample for browsing the sources, or Cancel.
    ''' </summary>
    Friend Function OpenExampleShowChoicesDialog(ExampleName As String, ExampleLocation As String) As VDialogResult
        vd = New VDialog
        With vd
            .WindowTitle = "Visual Micro - Help and Examples"
            .Owner = Helper.AddInApp

            .MainInstruction = ExampleName
            .MainIcon = VDialogIcon.Information

            .Content = "Open Copy - Create or open a project that is a copy of this example" & vbNewLine & vbNewLine & "Open Original - Open the original example as a project" & vbNewLine & vbNewLine & "Browse Source - Browse the individual example sources"
            .Buttons = {
                    New VDialogButton(VDialogResult.OpenIt, "Open Copy"),
                    New VDialogButton(VDialogResult.CreateNewProject, "Open Original"),
                    New VDialogButton(VDialogResult.OpenExample, "Browse Source"),
                    New VDialogButton(VDialogResult.Cancel)
                }
            .MainIcon = VDialogIcon.Shield
            .DefaultButton = VDialogDefaultButton.Button2
            Return .Show
        End With
    End Function

    ''' <summary>
    ''' Returns True only when the user pressed OK and an IDE location or sketchbook path was
    ''' changed.
    ''' </summary>
    Friend Shared Function RunConfigurePluginDialog() As Boolean
        Dim d As New AddinDialogs
        Return d.ConfigurePluginDialog
    End Function

#Region "ConfigurePluginDialog"

    ''' <summary>
    ''' Also fires when IdeLocationEditControls sets SelectedIndex in code, because assigning the
    ''' WithEvents field has already attached this handler.
    ''' </summary>
    Private Sub CtlAppsListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CtlAppsListBox.SelectedIndexChanged
        mcuAppSelectionChanged()
    End Sub

    ''' <summary>
    ''' The application whose values are shown in the edit boxes. Nothing means there are no edits
    ''' to write back.
    ''' </summary>
    Private SelectedMcuApp As MCUApplication
    Private Sub OnAppEditSaveClicked()
    End Sub
    ''' <summary>
    ''' Copies the edit boxes into SelectedMcuApp and then clears it, so a second call (OK after a
    ''' selection change) writes each entry at most once. AppConfigHasChanged is set only by the
    ''' path and sketchbook comparisons.
    ''' </summary>
    Private Sub SaveCurrentAppSettingsIfChanged()
        If SelectedMcuApp IsNot Nothing Then
            If SelectedMcuApp.IdePath <> CtlAppLocationTextBox.Text Then
                SelectedMcuApp.IdePath = CtlAppLocationTextBox.Text
                AppConfigHasChanged = True
            End If
            If SelectedMcuApp.SketchbookPathUserChoice <> CtlAppSketchBookTextBox.Text Then
                SelectedMcuApp.SketchbookPathUserChoice = CtlAppSketchBookTextBox.Text
                AppConfigHasChanged = True
            End If
            If CtlAppMoreBoardsManagerUrlsTextBox IsNot Nothing Then
                If SelectedMcuApp.AdditionalBoardSupportUrls <> CtlAppMoreBoardsManagerUrlsTextBox.Text Then
                    SelectedMcuApp.AdditionalBoardSupportUrls = CtlAppMoreBoardsManagerUrlsTextBox.Text
                End If
            End If

            ' After this, the next save does nothing until mcuAppSelectionChanged assigns a new
            ' selection.
            SelectedMcuApp = Nothing
        End If
    End Sub


    ''' <summary>
    ''' The save must run before SelectedMcuApp is replaced; otherwise the boxes' current values
    ''' would be lost or written to the newly selected application. The caption is mapped back to
    ''' its application name, matching the getCaption text used when the list was filled.
    ''' </summary>
    Private Sub mcuAppSelectionChanged()
        SaveCurrentAppSettingsIfChanged()
        Dim ix As Integer = CtlAppsListBox.SelectedIndex
        Dim Caption As String = CtlAppsListBox.SelectedItem
        Dim AppName = SketchBase.getAppNameFromCaption(Caption)
        SelectedMcuApp = SketchBase.mcuApplications(AppName)
        IdeShowEditableProperties()
    End Sub

    ''' <summary>
    ''' Loads the selected application into the boxes. The board manager URL box, its caption label
    ''' and the wiki link are visible only when allowBoardsManagerAny is set.
    ''' </summary>
    Private Sub IdeShowEditableProperties()
        If SelectedMcuApp Is Nothing Then Exit Sub

        CtlAppLocationTextBox.Text = SelectedMcuApp.IdePath
        CtlAppSketchBookTextBox.Text = SelectedMcuApp.SketchbookPathUserChoice

        If CtlAppMoreBoardsManagerUrlsTextBox IsNot Nothing Then
            CtlAppMoreBoardsManagerUrlsTextBox.Text = SelectedMcuApp.AdditionalBoardSupportUrls
            CtlAppMoreBoardsManagerUrlsTextBox.Visible = (SelectedMcuApp.allowBoardsManagerAny)
            ' Tag holds the caption label added in IdeLocationEditControls, so the label hides and
            ' shows along with its text box.
            CtlAppMoreBoardsManagerUrlsTextBox.Tag.Visible = (SelectedMcuApp.allowBoardsManagerAny)
        End If
        ' This text is both what the label shows and the target that
        ' CtlAppMoreBoardsManagerUrlsWiki_Click opens.
        Dim BoardManagerUrl As String = SelectedMcuApp.get("ide.contributions.boards.support.urls.wiki")
        CtlAppMoreBoardsManagerUrlsWiki.Text = BoardManagerUrl
        CtlAppMoreBoardsManagerUrlsWiki.Visible = (SelectedMcuApp.allowBoardsManagerAny)
        ' The underline is built from the current font the first time properties are shown.
        If Not CtlAppMoreBoardsManagerUrlsWiki.Font.Underline Then CtlAppMoreBoardsManagerUrlsWiki.Font = New Drawing.Font(CtlAppMoreBoardsManagerUrlsWiki.Font, FontStyle.Underline)
        CtlAppMoreBoardsManagerUrlsWiki.ForeColor = Drawing.Color.Blue


        ' When no location is stored and the application names an executable, tries to discover
        ' the IDE folder. The found path is also kept in Tag so that ValidateAppPaths can mark it
        ' as discovered rather than typed. Any failure during the search leaves the box unchanged.
        If CtlAppLocationTextBox.Text = "" And Not String.IsNullOrEmpty(SelectedMcuApp.get("ide.exe_name")) Then
            Try
                Dim l As New MCUIdeLocationHelper()
                l.AppName = SelectedMcuApp.get("ide.exe_name")
                CtlAppLocationTextBox.Text = l.FindIdePath
                CtlAppLocationTextBox.Tag = CtlAppLocationTextBox.Text
            Catch ex As Exception
            End Try
        End If
        ' Runs after each load so the status label reflects the path just shown, not the previous
        ' application's path.
        ValidateAppPaths()
    End Sub

    ''' <summary>
    ''' Never reset within an instance, so it records a change to any application edited during one
    ''' dialog run.
    ''' </summary>
    Public AppConfigHasChanged As Boolean

    ''' <summary>
    ''' Height of the panel that holds the application selector in the table's first row.
    ''' </summary>
    Const bHeight As Integer = 24

    ''' <summary>
    ''' Builds a one-column table whose rows, in order, are: the application selector, the status
    ''' label, the IDE location box, the sketchbook caption and box, the board URL caption and box,
    ''' and the wiki link. Assigning the WithEvents fields here is what attaches their Handles
    ''' methods.
    ''' </summary>
    Private Function IdeLocationEditControls() As Control
        Dim l As Label

        Dim c As New TableLayoutPanel
        c.AutoSize = True
        c.ColumnCount = 1
        c.RowCount = 0

        c.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        c.GrowStyle = Windows.Forms.TableLayoutPanelGrowStyle.AddRows

        Dim p As New Panel()
        p.Dock = Windows.Forms.DockStyle.Top
        p.Height = bHeight
        CtlAppsListBox = New Windows.Forms.ComboBox()
        CtlAppsListBox.Dock = Windows.Forms.DockStyle.Left
        p.Controls.Add(CtlAppsListBox)

        c.Controls.Add(p, 0, 0)

        Dim ix As Integer = -1
        ' Adds one caption per configured application. ix becomes 0 once the first item is added,
        ' so the first application is preselected; with no applications it stays -1 and nothing is
        ' selected.
        If SketchBase.HasMcuApps Then
            For Each App As MCUApplication In SketchBase.mcuApplications.Values
                Dim i As Integer = CtlAppsListBox.Items.Add(App.getCaption)
                If (i = 0) Then ix = 0
            Next
        End If

        CtlAppsListLabel = New Windows.Forms.Label()
        CtlAppsListLabel.Padding = New Windows.Forms.Padding(0, 4, 0, 0)
        ' ValidateAppPaths restores this same default text before each check.
        CtlAppsListLabel.Text = CtlAppsListLabelText
        CtlAppsListLabel.Dock = Windows.Forms.DockStyle.Bottom
        c.Controls.Add(CtlAppsListLabel, 0, 1)
        CtlAppLocationTextBox = New Windows.Forms.ComboBox()
        CtlAppLocationTextBox.Dock = Windows.Forms.DockStyle.Fill
        c.Controls.Add(CtlAppLocationTextBox, 0, 2)
        ' Directory autocomplete fits this box because validation reduces a file or .exe path to
        ' its folder.
        CtlAppLocationTextBox.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
        CtlAppLocationTextBox.AutoCompleteMode = AutoCompleteMode.SuggestAppend


        l = New Label()
        l.Padding = New Windows.Forms.Padding(0, 4, 0, 0)
        l.Text = "Optional sketchbook location  (best to leave empty, also affects the location of libraries/hardware)"
        c.Controls.Add(l, 0, 3)
        l.Dock = Windows.Forms.DockStyle.Fill

        CtlAppSketchBookTextBox = New Windows.Forms.ComboBox()
        c.Controls.Add(CtlAppSketchBookTextBox, 0, 4)
        CtlAppSketchBookTextBox.Dock = Windows.Forms.DockStyle.Fill
        CtlAppSketchBookTextBox.AutoCompleteSource = AutoCompleteSource.FileSystemDirectories
        CtlAppSketchBookTextBox.AutoCompleteMode = AutoCompleteMode.SuggestAppend


        l = New Label()
        l.Padding = New Windows.Forms.Padding(0, 4, 0, 0)
        l.Text = "Optional additional boards manager urls (url1,url2,url3 ...). Warning: Use safe urls from the link below"
        c.Controls.Add(l, 0, 5)
        l.Dock = Windows.Forms.DockStyle.Fill

        CtlAppMoreBoardsManagerUrlsTextBox = New Windows.Forms.TextBox()
        ' Storing the caption label in Tag lets IdeShowEditableProperties show or hide both
        ' together.
        CtlAppMoreBoardsManagerUrlsTextBox.Tag = l
        c.Controls.Add(CtlAppMoreBoardsManagerUrlsTextBox, 0, 6)
        CtlAppMoreBoardsManagerUrlsTextBox.Dock = Windows.Forms.DockStyle.Fill
        CtlAppMoreBoardsManagerUrlsWiki = New Windows.Forms.Label()
        CtlAppMoreBoardsManagerUrlsWiki.Padding = New Windows.Forms.Padding(0, 4, 0, 0)
        c.Controls.Add(CtlAppMoreBoardsManagerUrlsWiki, 0, 7)
        CtlAppMoreBoardsManagerUrlsWiki.Dock = Windows.Forms.DockStyle.Fill
        CtlAppMoreBoardsManagerUrlsWiki.Cursor = Cursors.Hand

        ' Setting SelectedIndex raises SelectedIndexChanged, which loads the entry through
        ' mcuAppSelectionChanged, so the dialog opens with the first application filled in.
        If ix > -1 Then
            CtlAppsListBox.SelectedIndex = ix
            IdeShowEditableProperties()
        End If
        Return c
    End Function

    Private Sub lblBoardSupportUrlsClicked(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Builds the footer text as one caption per line, with link ranges laid over it. start
    ''' advances by the caption length plus 2 for the CR LF of vbNewLine. Example: "Help and
    ''' information" has 20 characters, so link 0 covers positions 0–19 and link 1 starts at 22. The
    ''' LinkLabel only produces Link objects whose LinkData holds the URL. Nothing is built when no
    ''' application is selected.
    ''' </summary>
    Private Sub ConfigurePluginDialogCreateFooterLinkText()
        If SelectedMcuApp Is Nothing Then Exit Sub
        Dim FooterLinkText() As String = {"Help and information", "How to test a new installation", "Getting started", "How to debug arduino"}
        Dim FooterLinkLocation() As String = {"www.visualmicro.com", "www.visualmicro.com/post/2011/10/04/How-to-test-a-new-installation-of-Arduino-for-Visual-Studio.aspx", "www.visualmicro.com/page/arduino-visual-studio-getting-started.aspx", "www.visualmicro.com/post/2012/05/05/Debug-Arduino-Overview.aspx"}
        With vd
            .CustomFooterIcon = My.Resources.VisualMicroSmall
            .FooterText = String.Join(vbNewLine, FooterLinkText)
            Dim lnkLabel = New LinkLabel()
            lnkLabel.Links.Clear()
            .FooterLinks.Clear()
            Dim start As Integer = 0
            For i = 0 To FooterLinkText.Length - 1
                Dim s As String = FooterLinkText(i)
                Dim lnk As String = FooterLinkLocation(i)
                lnkLabel.Links.Add(start, s.Length, lnk)
                .FooterLinks.Add(lnkLabel.Links(i))
                start = start + s.Length + 2
            Next
        End With
    End Sub


    ''' <summary>
    ''' Button callback. Opens the selected application's download Url, or a fixed download page
    ''' when nothing is selected.
    ''' </summary>
    Friend Sub downloadIde(ByVal sender As Object, ByVal e As EventArgs)
        Dim url As String = "http://arduino.cc/en/Main/Software"
        If SelectedMcuApp IsNot Nothing Then
            url = SelectedMcuApp.Url
        End If
        Process.Start(url)
    End Sub

    ''' <summary>
    ''' Returns False for an expired add-in, an empty application list, Cancel, or OK with nothing
    ''' changed. Returns True only for OK after a location or sketchbook edit.
    ''' </summary>
    Friend Function ConfigurePluginDialog() As Boolean
        If Helper.AddInApp.IsExpired Then
            Helper.AddInApp.ShowGlobalEventCancelledDialog()
            Return False
        End If
        Dim ReloadProject As Boolean
        Dim result = VDialogResult.Cancel
        ' With no configured applications the editor has nothing to show, so the user gets repair
        ' instructions instead.
        If SketchBase.mcuApplications.Count = 0 Then
            MsgBox("Due to a windows permissions problem, Visual Micro is not installed correctly and has missing application configurations. Please download and re-run the installer as administrator. Use the installer to 'Remove' Visual Micro before re-installing as administrator." & Environment.NewLine & Environment.NewLine & "Visual Micro can be temporarily disabled with menu item 'Tools>Addin Manager', you might need to run the ide as administrator to do this. Alternatively uninstall via 'Control Panel>Add or Remove Programs' or by running the installer and clicking 'Remove'" & Environment.NewLine & Environment.NewLine & "For more detailed information about this problem please switch on 'Tools>Options>Visual Micro>User Interface>Trace' and then re-start the Ide", , "Visual Micro")
            result = VDialogResult.Cancel
            Return False
        End If
        vd = New VDialog
        With vd
            .WindowTitle = "Configure Ide Locations"
            .Owner = Helper.AddInApp

            .MainInstruction = "Please specify a micro-controller Ide location"
            .Content = "Visual Micro needs to know where, on your computer, application(s) such as the Arduino.exe are located."
            .Content &= vbNewLine & vbNewLine & "If an application is not already installed then please download it using the 'Download/Install' button."
            .Content &= vbNewLine & "Support for some platforms is still under development and we value feed back in our forum"
            Dim bDownloadIde = New VDialogButton("Download/Install Ide", AddressOf downloadIde)
            .Buttons = {
                    bDownloadIde,
                    New VDialogButton(VDialogResult.Ok),
                    New VDialogButton(VDialogResult.Cancel)
                }
            .CustomMainIcon = My.Resources.VisualMicroMedium

            .DefaultButton = VDialogDefaultButton.Button2

            ' Must come before the footer: building the control selects the first application, and
            ' the footer is only added when SelectedMcuApp is set.
            .CustomControl = IdeLocationEditControls()

            ConfigurePluginDialogCreateFooterLinkText()
            result = .Show
            If result = VDialogResult.Cancel Then
                Return False
            End If

            If result = VDialogResult.Ok Then
                ' The entry on screen is written back only on a selection change, so it is saved
                ' here before AppConfigHasChanged is read.
                SaveCurrentAppSettingsIfChanged()
                If AppConfigHasChanged Then Return True
                result = VDialogResult.Cancel
                Return False
            End If
            If result = VDialogResult.Cancel Then
                MsgBox("Arduino functionality will be disabled until you specify a valid location using Tools>Options>Visual Micro>Locations>Arduino", , "Visual Micro")
                Return False
            End If
            Return ReloadProject
        End With
    End Function

    ''' <summary>
    ''' Does nothing if the tool is already enabled. Requires the disclaimer checkbox, starts the
    ''' trial, re-reads the enabled flag from ProductActivated, and closes the dialog with OK only
    ''' if the flag is now set.
    ''' </summary>
    Private Sub StartTrialClicked(ByVal sender As Object, ByVal e As EventArgs)
        If Helper.AddInApp.DebugToolEnabled Then Return
        If Not ctlSoftwareTermsConditions.DisclaimerAccepted Then
            MsgBox("You must click the checkbox to accept and agree to the conditions and disclaimer", , "Visual Micro")
            Return
        End If
        ' The trial start and the activation check use the same product id, so the flag reflects
        ' the trial just started.
        Helper.AddInApp.ProductManager.StartTrial(CStr(10001))
        Helper.AddInApp.DebugToolEnabled = Helper.AddInApp.ProductManager.ProductActivated(CStr(10001))
        If Not Helper.AddInApp.DebugToolEnabled Then Return
        vd.Close(VDialogResult.Ok)
    End Sub

    ''' <summary>
    ''' Opens the purchase page in the default browser through shell execution.
    ''' </summary>
    Private Sub PayPalBuyClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim p = New Process
        p.StartInfo.FileName = "http://www.visualmicro.com/page/Debugging-for-Arduino.aspx?from=ide"

        p.StartInfo.UseShellExecute = True
        p.Start()
    End Sub

    ''' <summary>
    ''' Created by _UnlicensedDebuggerDialog. The activate and trial handlers read its key and
    ''' disclaimer state, so they only work while that dialog is open.
    ''' </summary>
    Private ctlSoftwareTermsConditions As SoftwareTermsConditions
    ''' <summary>
    ''' Requires a non-empty key and an accepted disclaimer, then activates and re-reads the enabled
    ''' flag. If activation fails, the dialog stays open so the user can try again.
    ''' </summary>
    Private Sub ActivateClicked(ByVal sender As Object, ByVal e As EventArgs)
        If ctlSoftwareTermsConditions.txtLicKey = "" Then
            MsgBox("Please enter a license key then try again", , "Visual Micro")
            Return
        End If
        If Not ctlSoftwareTermsConditions.DisclaimerAccepted Then
            MsgBox("You must click the checkbox to accept and agree to the conditions and disclaimer", , "Visual Micro")
            Return
        End If

        Helper.AddInApp.ProductManager.ActivateProduct(CStr(10001), ctlSoftwareTermsConditions.txtLicKey)
        Helper.AddInApp.DebugToolEnabled = Helper.AddInApp.ProductManager.ProductActivated(CStr(10001))
        If Helper.AddInApp.DebugToolEnabled Then vd.Close(VDialogResult.Ok)
    End Sub

    ''' <summary>
    ''' Any exception is written to debug output. The function then ends without a Return, which
    ''' yields Boolean's default, False.
    ''' </summary>
    Friend Shared Function UnlicensedDebuggerDialog(Optional isExpired As Boolean = False) As Boolean
        Try
            Dim d = New AddinDialogs
            Return d._UnlicensedDebuggerDialog(isExpired)
        Catch ex As Exception
            Debug.WriteLine(ex)
        End Try

    End Function

    ''' <summary>
    ''' The trial button is offered only while the debug tool is disabled. Cancel or Ignore returns
    ''' False, and the other paths end without a Return, which also gives False. Activation state is
    ''' recorded by the button handlers in Helper.AddInApp.DebugToolEnabled.
    ''' </summary>
    Private Function _UnlicensedDebuggerDialog(isExpired As Boolean) As Boolean
        Dim result = VDialogResult.Cancel
        vd = New VDialog
        With vd
            .Owner = Helper.AddInApp
            If isExpired Then
                .WindowTitle = "This free version of Visual Micro has expired"
                .MainInstruction = "Please buy a license or upgrade to the latest release"
            Else
                .WindowTitle = "Buy Visual Micro Pro"
                .MainInstruction = "More features and a usb debugger"
            End If
            ctlSoftwareTermsConditions = New SoftwareTermsConditions()
            .CustomControl = ctlSoftwareTermsConditions
            Dim bStartTrial = New VDialogButton("Start trial", AddressOf StartTrialClicked)
            Dim bBuy = New VDialogButton("Buy safely on-line", AddressOf PayPalBuyClicked)
            Dim bActivate = New VDialogButton("Activate purchased Key", AddressOf ActivateClicked)
            If Not Helper.AddInApp.DebugToolEnabled Then
                .Buttons = {
                        bBuy,
                        bActivate,
                        New VDialogButton(VDialogResult.Cancel),
                        bStartTrial
                    }
            Else
                .Buttons = {
                        bBuy,
                        bActivate,
                        New VDialogButton(VDialogResult.Cancel)
                    }
            End If

            .MainIcon = VDialogIcon.SecurityShieldBlue
            .DefaultButton = VDialogDefaultButton.Button1
            .LockSystem = False
            ' Appends to whatever footer text the new VDialog starts with.
            .FooterText &= "    The basic features will continue to work after the trial ends." & vbNewLine
            .FooterText &= "    More info in the wiki, documentation and free forum at www.visualmicro.com" & vbNewLine
            result = .Show
            If result = VDialogResult.Cancel Or result = VDialogResult.Ignore Then
                Return False
            End If
        End With

    End Function
#End Region

    ''' <summary>
    ''' Re-validates when the user leaves the box, so a typed path is normalized straight away.
    ''' </summary>
    Private Sub CtlAppLocationTextBox_LostFocus(sender As Object, e As EventArgs) Handles CtlAppLocationTextBox.LostFocus
        ValidateAppPaths()
    End Sub

    ''' <summary>
    ''' Resets the status label, then reduces the entered path to a folder: a file that exists
    ''' becomes its directory, and a path that still ends in .exe (in any case) loses its file name.
    ''' An empty box exits early with the neutral label. The folder is accepted if it exists, and if
    ''' it equals Tag (the discovered path) the user is asked to confirm it. Otherwise, or on any
    ''' exception, the label shows an error in white on black.
    ''' </summary>
    Private Sub ValidateAppPaths()
        Try
            CtlAppsListLabel.Text = CtlAppsListLabelText
            CtlAppsListLabel.BackColor = CtlAppsListLabelBackColor
            CtlAppsListLabel.ForeColor = CtlAppsListLabelForeColor
            If CtlAppLocationTextBox.Text = "" Then Exit Sub
            Dim fi As New FileInfo(CtlAppLocationTextBox.Text)
            If fi.Exists Then CtlAppLocationTextBox.Text = fi.DirectoryName
            If (CtlAppLocationTextBox.Text.ToLower.EndsWith(".exe")) Then
                CtlAppLocationTextBox.Text = Path.GetDirectoryName(CtlAppLocationTextBox.Text)
            End If
        Catch ex As Exception
        End Try
        Try
            Dim di As New DirectoryInfo(CtlAppLocationTextBox.Text)
            If di.Exists Then
                If CtlAppLocationTextBox.Tag = CtlAppLocationTextBox.Text Then
                    CtlAppsListLabel.Text = "This location has been automatically discovered. Please ensure that it is correct?"
                End If
                Return
            End If
        Catch ex As Exception
        End Try
        CtlAppsListLabel.Text = "This is not a valid location. Please correct or remove this folder path."
        CtlAppsListLabel.BackColor = Drawing.Color.Black
        CtlAppsListLabel.ForeColor = Drawing.Color.White
    End Sub

    ''' <summary>
    ''' Opens the wiki label's text as a URL. An empty label does nothing.
    ''' </summary>
    Private Sub CtlAppMoreBoardsManagerUrlsWiki_Click(sender As Object, e As EventArgs) Handles CtlAppMoreBoardsManagerUrlsWiki.Click
        If Not String.IsNullOrEmpty(CtlAppMoreBoardsManagerUrlsWiki.Text) Then
            Process.Start(CtlAppMoreBoardsManagerUrlsWiki.Text)
        End If
    End Sub


    Private CtlAppsListLabel As Label
    ''' <summary>
    ''' The default instruction text that ValidateAppPaths restores before each check.
    ''' </summary>
    Private CtlAppsListLabelText As String = "* Enter the ide folder location (example: c:\arduino)"
    ''' <summary>
    ''' Assigning these WithEvents fields in IdeLocationEditControls attaches their Handles methods.
    ''' </summary>
    Private WithEvents CtlAppsListBox As ComboBox
    Private WithEvents CtlAppLocationTextBox As ComboBox
    Private WithEvents CtlAppSketchBookTextBox As ComboBox
    Private WithEvents CtlAppMoreBoardsManagerUrlsTextBox As TextBox
    Private WithEvents CtlAppMoreBoardsManagerUrlsWiki As Label
    ''' <summary>
    ''' Colors that ValidateAppPaths restores to undo the error styling.
    ''' </summary>
    Private CtlAppsListLabelBackColor As Drawing.Color
    Private CtlAppsListLabelForeColor As Drawing.Color

    Public Enum ExamplesDialogResult
        OpenAsProject
        CloneNewProject
        OpenSourceFile
        Cancelled
    End Enum
End Class
