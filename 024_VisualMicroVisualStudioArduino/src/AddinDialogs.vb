' Builds and shows the add-in's task dialogs: a choice dialog for opening an example, a setup
' dialog for editing each registered micro-controller application's IDE and sketchbook paths, and
' a trial and activation dialog. Each dialog method creates a fresh VDialog in the vd field, so
' the WithEvents link handler and the button callbacks act on the most recently created dialog.
' The shared entry points build a new AddinDialogs per call, so the selected application and the
' AppConfigHasChanged flag start clean each time. Edits move from the combo boxes into the
' selected application object only through SaveCurrentAppSettingsIfChanged.
Imports System.Windows.Forms
Imports System.Diagnostics
Imports Visual.Micro.Utils.LicenseUI

Public Class AddinDialogs

	Public Enum ExamplesDialogResult
		OpenAsProject
		CloneNewProject
		OpenSourceFile
		Cancelled
	End Enum

	''' <summary>
	''' Holds the dialog being built or shown. Because it is WithEvents, vd_LinkClicked follows
	''' whichever VDialog was assigned last, and the click handlers close that dialog through this
	''' field.
	''' </summary>
	Public WithEvents vd As vTaskDialog.Forms.VDialog

	''' <summary>
	''' Shows the three-way example dialog and returns the raw button result: Custom2 for Open Copy,
	''' Custom1 for Open Original, Custom3 for Browse Source, and No for the plain close button.
	''' </summary>
	Friend Function OpenExampleShowChoicesDialog(ByVal ExampleName As String, ByVal ExampleLocation As String) As vTaskDialog.Forms.VDialogResult
		Dim choice As vTaskDialog.Forms.VDialogResult = vTaskDialog.Forms.VDialogResult.Cancel

		vd = New vTaskDialog.Forms.VDialog

		vd.WindowTitle = "Visual Micro - Help and Examples"
		vd.Owner = Helper.AddInApp
		vd.MainInstruction = ExampleName
		vd.MainIcon = vTaskDialog.Forms.VDialogIcon.Information

		vd.Content = "Open Copy - Create or open a project that is a copy of this example" & vbCrLf & vbCrLf &
		"Open Original - Open the original example as a project" & vbCrLf & vbCrLf &
		"Browse Source - Browse the individual example sources"

		vd.Buttons = New vTaskDialog.Forms.VDialogButton() {
			New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.Custom2, "Open Copy"),
			New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.Custom1, "Open Original"),
			New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.Custom3, "Browse Source"),
			New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.No)
		}
		' Replaces the Information icon set above, so the dialog shows the Question icon.
		vd.MainIcon = vTaskDialog.Forms.VDialogIcon.Question
		vd.DefaultButton = vTaskDialog.Forms.VDialogDefaultButton.Button2

		choice = vd.Show

		Return choice
	End Function

	''' <summary>
	''' Uses a new instance so that SelectedMcuApp and AppConfigHasChanged carry nothing over from
	''' an earlier run.
	''' </summary>
	Friend Shared Function RunConfigurePluginDialog() As Boolean
		Dim ctl As New AddinDialogs

		Return ctl.ConfigurePluginDialog
	End Function

	''' <summary>
	''' Footer links carry their address string as LinkData, and Process.Start hands it to the shell
	''' to open.
	''' </summary>
	Private Sub vd_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles vd.LinkClicked
		Process.Start(e.Link.LinkData)
	End Sub


	Private WithEvents CtlAppsListBox As ComboBox
	Private WithEvents CtlAppLocationTextBox As ComboBox
	Private WithEvents CtlAppSketchBookTextBox As ComboBox
	Private ctlSoftwareTermsConditions As SoftwareTermsConditions   ' we need a global as we access it in click events

	Private Sub CtlAppsListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CtlAppsListBox.SelectedIndexChanged
		mcuAppSelectionChanged()
	End Sub

	Private Sub OnAppEditSaveClicked()

	End Sub

	Private SelectedMcuApp As processing.app.MCUApplication
	''' <summary>
	''' Set True when a save copies a differing path into an application, and only ever set to True
	''' here. ConfigurePluginDialog returns True only when it is set.
	''' </summary>
	Public AppConfigHasChanged As Boolean

	''' <summary>
	''' Copies the two path boxes into the selected application and flags a change only when a value
	''' differs. It then clears the selection, so a repeat call does nothing until another
	''' application is selected.
	''' </summary>
	Private Sub SaveCurrentAppSettingsIfChanged()
		If SelectedMcuApp Is Nothing Then Return

		If SelectedMcuApp.IdePath <> CtlAppLocationTextBox.Text Then
			SelectedMcuApp.IdePath = CtlAppLocationTextBox.Text
			AppConfigHasChanged = True
		End If
		If SelectedMcuApp.SketchbookPathUserChoice <> CtlAppSketchBookTextBox.Text Then
			SelectedMcuApp.SketchbookPathUserChoice = CtlAppSketchBookTextBox.Text
			AppConfigHasChanged = True
		End If
		SelectedMcuApp = Nothing
	End Sub

	''' <summary>
	''' Saves edits to the previously selected application before loading the new one, because
	''' IdeShowEditableProperties overwrites both path boxes. The list shows captions, so the
	''' caption is turned back into an application name to look it up in mcuApplications.
	''' </summary>
	Private Sub mcuAppSelectionChanged()
		SaveCurrentAppSettingsIfChanged()
		Dim cIndex As Integer = CtlAppsListBox.SelectedIndex
		Dim s As String = CStr(CtlAppsListBox.SelectedItem)
		Dim AppName As String = processing.app.SketchBase.getAppNameFromCaption(s)
		SelectedMcuApp = processing.app.SketchBase.mcuApplications(AppName)
		IdeShowEditableProperties()
	End Sub

	Private Sub IdeShowEditableProperties()
		If SelectedMcuApp Is Nothing Then Return
		CtlAppLocationTextBox.Text = SelectedMcuApp.IdePath
		CtlAppSketchBookTextBox.Text = SelectedMcuApp.SketchbookPathUserChoice
	End Sub

	Private Const bHeight As Integer = 24

	''' <summary>
	''' Builds a one-column table whose rows are added in order: the application list, a label, the
	''' IDE path box, a label and the sketchbook path box. It then preselects the first application
	''' so its paths appear.
	''' </summary>
	Private Function IdeLocationEditControls() As Control
		Dim matrix As New TableLayoutPanel
		matrix.AutoSize = True
		matrix.ColumnCount = 1
		matrix.RowCount = 0
		matrix.AutoSizeMode = AutoSizeMode.GrowAndShrink
		matrix.GrowStyle = TableLayoutPanelGrowStyle.AddRows

		Dim p As Panel

		p = New Panel()
		p.Dock = DockStyle.Top
		p.Height = bHeight

		CtlAppsListBox = New ComboBox
		CtlAppsListBox.Dock = DockStyle.Left

		p.Controls.Add(CtlAppsListBox)
		matrix.Controls.Add(p, 0, 0)

		Dim SelectedIndex As Integer = -1
		If processing.app.SketchBase.HasMcuApps Then
			For Each App As processing.app.MCUApplication In processing.app.SketchBase.mcuApplications.Values
				Dim i As Integer = CtlAppsListBox.Items.Add(App.getCaption)
				' Add returns the new item's index, so index 0 means at least one application
				' exists and the first one will be selected.
				If i = 0 Then SelectedIndex = 0
			Next
		End If

		Dim l As New Label
		l.Padding = New Padding(0, 4, 0, 0)
		l.Text = "Enter the ide location (example: c:\arduino)"
		l.Dock = DockStyle.Bottom
		matrix.Controls.Add(l, 0, 1)

		CtlAppLocationTextBox = New ComboBox
		CtlAppLocationTextBox.Dock = DockStyle.Fill
		matrix.Controls.Add(CtlAppLocationTextBox, 0, 2)
		CtlAppLocationTextBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
		CtlAppLocationTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend

		Dim l1 As New Label
		l1.Padding = New Padding(0, 4, 0, 0)
		l1.Text = "Optionally enter a sketchbook location"
		matrix.Controls.Add(l1, 0, 3)
		l1.Dock = DockStyle.Fill

		CtlAppSketchBookTextBox = New ComboBox
		matrix.Controls.Add(CtlAppSketchBookTextBox, 0, 4)
		CtlAppSketchBookTextBox.Dock = DockStyle.Fill
		CtlAppSketchBookTextBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories
		CtlAppSketchBookTextBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend

		' The selection is made only after both path boxes exist, because setting SelectedIndex
		' raises SelectedIndexChanged and its handler writes into those boxes. With no
		' applications nothing is selected, and SelectedMcuApp stays Nothing.
		If SelectedIndex > -1 Then
			CtlAppsListBox.SelectedIndex = SelectedIndex
			IdeShowEditableProperties()
		End If

		Return matrix
	End Function

	''' <summary>
	''' Writes the footer as the labels joined by CRLF and adds one link per label that spans
	''' exactly that label's characters. It adds nothing when no application is selected, and vd
	''' must already exist.
	''' </summary>
	Private Sub ConfigurePluginDialogCreateFooterLinkText()
		If SelectedMcuApp Is Nothing Then Return
		Dim labelTexts = New String() {"Help and information", "How to test a new installation", "Getting started", "How to debug arduino"}
		Dim links = New String() {"www.addin-vendor.example", "www.addin-vendor.example/post/2011/10/04/How-to-test-a-new-installation-of-Arduino-for-Visual-Studio.aspx", "www.addin-vendor.example/page/arduino-visual-studio-getting-started.aspx", "www.addin-vendor.example/post/2012/05/05/Debug-Arduino-Overview.aspx"}
		With vd
			.FooterText = String.Join(vbCrLf, labelTexts)

			Dim ll As New LinkLabel()
			ll.Links.Clear()
			.FooterLinks.Clear()
			Dim StartIndex As Integer = 0

			Dim i As Integer
			For i = 0 To labelTexts.Length - 1
				Dim labelText As String = labelTexts(i)
				Dim link As String = links(i)

				ll.Links.Add(StartIndex, labelText.Length, link)
				.FooterLinks.Add(ll.Links(i))
				' Skips past the label and its two-character CRLF: the first label has 20
				' characters and covers 0 to 19, so the second starts at 22.
				StartIndex += labelText.Length + 2
			Next
		End With
	End Sub

	''' <summary>
	''' Callback for the download button. It opens the selected application's Url, or a fixed
	''' download page when no application is selected.
	''' </summary>
	Friend Sub downloadIde(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim url As String = "http://arduino.cc/en/Main/Software"
		If SelectedMcuApp IsNot Nothing Then url = SelectedMcuApp.Url

		Process.Start(url)
	End Sub

	''' <summary>
	''' Shows the setup dialog with the path editor as its custom control. It returns True only when
	''' the user confirms with Yes and at least one path differs from the stored value; choosing No
	''' returns False at once.
	''' </summary>
	Friend Function ConfigurePluginDialog() As Boolean
		Dim choice As vTaskDialog.Forms.VDialogResult = vTaskDialog.Forms.VDialogResult.No

		vd = New vTaskDialog.Forms.VDialog
		With vd
			.WindowTitle = "Configure Visual Micro"
			.Owner = Helper.AddInApp
			.MainInstruction = "Please specify a micro-controller Ide location"
			.Content = "Visual Micro needs to know where, on your computer, application(s) such as the Arduino.exe are located."
			.Content &= vbCrLf & vbCrLf & "If an application is not already installed then please download it using the 'Download/Install' button."

			.Content &= vbCrLf & "Support for some platforms is still under development and we value feed back in our forum"

			Dim cmdInstall As New vTaskDialog.Forms.VDialogButton("Download/Install Ide", AddressOf downloadIde)

			.Buttons = New vTaskDialog.Forms.VDialogButton() {cmdInstall, New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.Yes), New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.No)}
			.MainIcon = vTaskDialog.Forms.VDialogIcon.Arduino
			.DefaultButton = vTaskDialog.Forms.VDialogDefaultButton.Button2
			' Must run before the footer step: building these controls selects the first
			' application, and the footer is written only when an application is selected.
			.CustomControl = IdeLocationEditControls()
			ConfigurePluginDialogCreateFooterLinkText()
			choice = .Show
		End With

		If choice = vTaskDialog.Forms.VDialogResult.No Then Return False
		If choice = vTaskDialog.Forms.VDialogResult.Yes Then
			' Saves edits still in the boxes for the application that was selected when the dialog
			' closed.
			SaveCurrentAppSettingsIfChanged()
			If AppConfigHasChanged = True Then
				Return True
			Else
				choice = vTaskDialog.Forms.VDialogResult.No
				Return False
			End If
		End If
		If choice = vTaskDialog.Forms.VDialogResult.No Then
			MsgBox("Arduino functionality will be disabled until you specify a valid location using Tools>Options>Visual Micro>Locations>Arduino", MsgBoxStyle.OkOnly, "Visual Micro")
			Return False
		End If
	End Function


	''' <summary>
	''' Trial button callback. It does nothing when the debug tool is already enabled and refuses
	''' until the disclaimer is accepted. Otherwise it starts the trial, rereads the activation
	''' state into DebugToolEnabled, and closes the dialog with Yes when activation succeeded.
	''' </summary>
	Private Sub StartTrialClicked(ByVal sender As Object, ByVal e As System.EventArgs)
		If Helper.AddInApp.DebugToolEnabled = True Then Return

		If ctlSoftwareTermsConditions.DisclaimerAccepted = False Then
			MsgBox("You must click the checkbox to accept and agree to the conditions and disclaimer", MsgBoxStyle.OkOnly, "Visual Micro")
			Return
		End If

		Helper.AddInApp.ProductManager.StartTrial("10001")
		Helper.AddInApp.DebugToolEnabled = Helper.AddInApp.ProductManager.ProductActivated("10001")
		If Helper.AddInApp.DebugToolEnabled = False Then
		Else
			vd.Close(vTaskDialog.Forms.VDialogResult.Yes)
		End If
	End Sub

	''' <summary>
	''' Opens a fixed web address through the shell, so the default browser handles it.
	''' </summary>
	Private Sub PayPalBuyClicked(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim p2 As New Process

		p2.StartInfo.FileName = "http://www.addin-vendor.example"
		p2.StartInfo.UseShellExecute = True
		p2.Start()
	End Sub


	''' <summary>
	''' Activation callback. It requires a non-empty key and an accepted disclaimer, activates with
	''' that key, rereads the activation state into DebugToolEnabled, and closes the dialog with Yes
	''' only when the product reports activated.
	''' </summary>
	Private Sub ActivateClicked(ByVal sender As Object, ByVal e As System.EventArgs)
		If ctlSoftwareTermsConditions.txtLicKey = "" Then
			MsgBox("Please enter a license key then try again", MsgBoxStyle.OkOnly, "Visual Micro")
			Return
		End If
		If ctlSoftwareTermsConditions.DisclaimerAccepted = False Then
			MsgBox("You must click the checkbox to accept and agree to the conditions and disclaimer", MsgBoxStyle.OkOnly, "Visual Micro")
			Return
		End If

		Helper.AddInApp.ProductManager.ActivateProduct("10001", ctlSoftwareTermsConditions.txtLicKey)
		Helper.AddInApp.DebugToolEnabled = Helper.AddInApp.ProductManager.ProductActivated("10001")
		If Helper.AddInApp.DebugToolEnabled = True Then
			vd.Close(vTaskDialog.Forms.VDialogResult.Yes)
		End If
	End Sub


	''' <summary>
	''' Runs the trial and activation dialog on a new instance. Any exception is caught, and the
	''' function then returns False, the Boolean default.
	''' </summary>
	Friend Shared Function UnlicensedDebuggerDialog() As Boolean
		Try
			Dim ctl As New AddinDialogs
			Return ctl._UnlicensedDebuggerDialog
		Catch ex As System.Exception

		End Try
	End Function
	''' <summary>
	''' Builds the dialog around a SoftwareTermsConditions control stored in
	''' ctlSoftwareTermsConditions. The trial and activation callbacks read the key and the
	''' disclaimer state from that control.
	''' </summary>
	Private Function _UnlicensedDebuggerDialog() As Boolean
		Dim choice As vTaskDialog.Forms.VDialogResult = vTaskDialog.Forms.VDialogResult.No

		vd = New vTaskDialog.Forms.VDialog
		With vd
			.WindowTitle = "Buy Visual Micro + (includes usb debugger)"
			.Owner = Helper.AddInApp
			.MainInstruction = "Faster, better and more flexible pro tools"


			ctlSoftwareTermsConditions = New SoftwareTermsConditions
			.CustomControl = ctlSoftwareTermsConditions


			Dim cmdTrial As New vTaskDialog.Forms.VDialogButton("free trial", AddressOf StartTrialClicked)
			Dim cmdPayPal As New vTaskDialog.Forms.VDialogButton("buy safely on-line", AddressOf PayPalBuyClicked)
			Dim cmdEmail As New vTaskDialog.Forms.VDialogButton("activate purchased key", AddressOf ActivateClicked)

			' The trial button is offered only while the debug tool is not yet enabled.
			If Helper.AddInApp.DebugToolEnabled = False Then
				.Buttons = New vTaskDialog.Forms.VDialogButton() {cmdTrial, cmdPayPal, cmdEmail, New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.No)}
			Else
				.Buttons = New vTaskDialog.Forms.VDialogButton() {cmdPayPal, cmdEmail, New vTaskDialog.Forms.VDialogButton(vTaskDialog.Forms.VDialogResult.No)}
			End If

			.MainIcon = vTaskDialog.Forms.VDialogIcon.Warning
			.DefaultButton = vTaskDialog.Forms.VDialogDefaultButton.Button1

			.FooterText &= "NOTE: Please use the trial (or our forum) to ensure these tools are suitable." & vbCrLf
			.FooterText &= "The debugger works well with many projects, less so with others. We do not have a facility for refunds." & vbCrLf & vbCrLf
			.FooterText &= "After activation, the usb debugger will run whenever you start debug. (please see the wiki)" & vbCrLf
			.FooterText &= "To use project level debug control instead, set 'tools>options>v..micro>always use debugger' to False" & vbCrLf
			.FooterText &= "then, project debug can be enabled using the project properties '(Micro Debug)=Full'"

			choice = .Show
		End With
		If choice = vTaskDialog.Forms.VDialogResult.No Then Return False
	End Function
End Class
