' Opens or reuses serial monitor tool windows through the Visual Studio automation model, one per
' serial port unless the single-instance setting is on. ShowSerialToolWindow either creates a tool
' window hosting a SerialViewer control and seeds it from AppSettings, or picks an existing one,
' then shows it and reconnects when needed. Windows and their controls live in two parallel lists
' whose entries share an index, so both must be added and looked up together. The hiding handler
' finds a viewer by that shared index, marks it closing and disconnects it.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports EnvDTE
Imports EnvDTE80
Imports DebuggerDataExtensions.AppExtensions
Imports Process = System.Diagnostics.Process
Imports Thread = System.Threading.Thread
Imports Visual.Micro.RSAKey.Helper

Partial Public Class AddInApp
	Inherits processing.app.debug.IdeMessageConsumer
	Implements IWin32Window

	Public Delegate Sub DebugerStarter()

	Enum DirectUploadReason
		LastBuild
		WwwwUpload
	End Enum

	Public Delegate Sub emptyParamActionConsumer()
	Public Delegate Sub fileOrFolderMessageConsumer(s As String, pnorfn As String)
	Public Delegate Sub outputMessageConsumer(s As String)
	Public Delegate Sub runnerExceptionMessageConsumer(s As String, re As processing.app.debug.RunnerException)

	'- Constants -----------------------------------------------------------------
	Friend Const TORVEZA_AppShortTitle As String = "Board Tools"

	Private Sub ShowSerialToolWindow(Optional sPortName As String = "", Optional sPortSpeed As String = "")
		If sPortName = "" Then
			sPortName = SelectedPort
		End If

		If sPortName = "" Then
			MsgBox("Please select a serial port", , TORVEZA_AppShortTitle)
			Exit Sub
		End If

		' -1 means no viewer is known for this port, which leads to creating a new tool window
		' below.
		Dim nToolIndex As Integer = SerialViewerAvailableIndex(sPortName)

		' In single-instance mode the first window is reused for every port, and the port-change
		' step further down switches it to the requested port.
		If AppSettings.ComSingleInstance AndAlso SerialViewerToolWindows.Count > 0 Then
			nToolIndex = 0
		End If

		Try
			If -1 = nToolIndex Then
				Dim oSerialWindowControl As Object = Nothing
				Dim oToolWindows As Windows2 = _applicationObject.Windows
				Dim sAssemblyLocation As String = Reflection.Assembly.GetExecutingAssembly().Location
				' The new window's index is the current count, matching the position it receives
				' in both lists below.
				nToolIndex = SerialViewerToolWindows.Count
				Dim sGuid As String = ""
				' The GUID identifies the tool window to Visual Studio; per-port GUIDs are stored
				' in user settings so reopening the same port reuses the same GUID, while
				' single-instance mode always uses one fixed GUID.
				If AppSettings.ComSingleInstance Then
					sGuid = "60F51229-8C9E-47FC-A97F-19E85854FDB4"
				Else
					sGuid = AddInShared.UserConfigSettings.Get("Serial Viewers", sPortName, "")
					If sGuid = "" Then
						sGuid = Guid.NewGuid.ToString()
						AddInShared.UserConfigSettings.Set("Serial Viewers", sPortName, sGuid)
					End If
				End If

				Dim sCaption As String = "Serial " & sPortName
				If AppSettings.ComFriendlyPortNames Then
					' If the friendly-name lookup throws, the plain "Serial <port>" caption is
					' kept.
					Try
						sCaption = "Serial | " & Global.Visual.Micro.Utils.SerialPortHelper.GetNiceName(sPortName)
					Catch ex2 As Exception
					End Try
				End If
				' CreateToolWindow2 hands back the hosted control through the by-reference
				' oSerialWindowControl argument, which is then cast to SerialViewer.
				_SerialViewerToolWindow = CType(oToolWindows.CreateToolWindow2(AddInInstance, sAssemblyLocation, GetType(SerialViewer).FullName, sCaption, "{" & sGuid & "}", oSerialWindowControl), Window2)
				_SerialViewerUserControl = CType(oSerialWindowControl, SerialViewer)
				_SerialViewerUserControl.AppObject = Me
				_SerialViewerUserControl.ParentWindow = _SerialViewerToolWindow
				_SerialViewerUserControl.VMWindowId = sGuid
				SerialViewerToolWindows.Add(_SerialViewerToolWindow)
				SerialViewerUserControls.Add(_SerialViewerUserControl)
				Try
					_SerialViewerUserControl.BtnSend.Image = My.Resources.SerialSendText
					_SerialViewerUserControl.cbAutoScroll.Checked = True
					_SerialViewerUserControl.cbAutoClear.Checked = AppSettings.ComAutoClear
					_SerialViewerUserControl.PortName = sPortName
					_SerialViewerUserControl.BtnConnectDisconnect.Checked = True

					_SerialViewerUserControl.chk_dtr.Checked = AppSettings.ComDtr

					_SerialViewerUserControl.LineEndings.SelectedIndex = AppSettings.ComLineEndings
					Dim nPortSpeed As Integer = 0

					' An explicit speed stops the viewer from saving its speed back to settings.
					' The speed falls back from the argument to ComBaudRate to 115200; for example
					' "abc" fails TryParse, leaves 0, and the saved rate is used.
					If "" <> sPortSpeed Then
						Integer.TryParse(sPortSpeed, nPortSpeed)
						_SerialViewerUserControl.CanSavePortSpeed = False
					End If
					If 0 = nPortSpeed Then
						nPortSpeed = AppSettings.ComBaudRate
					End If
					If 0 = nPortSpeed Then
						nPortSpeed = 115200
					End If


					' A speed missing from the dropdown is added first, so the IndexOf lookup used
					' for SelectedIndex finds it.
					If -1 = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nPortSpeed.ToString()) Then
						_SerialViewerUserControl.txtPortSpeed.Items.Add(nPortSpeed.ToString())
					End If
					_SerialViewerUserControl.txtPortSpeed.SelectedIndex = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nPortSpeed.ToString())

				Catch ex3 As Exception
					MsgBox("Unable to load serial viewer on " & sPortName & Environment.NewLine & ex3.Message, , TORVEZA_AppShortTitle)
				End Try
			Else
				_SerialViewerToolWindow = SerialViewerToolWindows.Item(nToolIndex)
				_SerialViewerUserControl = SerialViewerUserControls.Item(nToolIndex)
			End If

			' Clears the closing flag that the hiding handler sets, since the window is being
			' shown again.
			_SerialViewerUserControl.IsCloseing = False
			If Not _SerialViewerToolWindow.Visible Then
				_SerialViewerToolWindow.Visible = True
			End If
			_SerialViewerToolWindow.Activate()
		Catch ex4 As Exception
			MsgBox(ex4.Message, , TORVEZA_AppShortTitle)
			Exit Sub
		End Try

		' New windows already had PortName set above, so only a reused window can report a change
		' here.
		Dim bPortChanged As Boolean = _SerialViewerUserControl.PortName <> sPortName
		Try
			If bPortChanged Then
				_SerialViewerUserControl.PortName = sPortName
				If AppSettings.ComFriendlyPortNames Then
					Try
						_SerialViewerToolWindow.Caption = "Serial | " & Global.Visual.Micro.Utils.SerialPortHelper.GetNiceName(sPortName)
					Catch ex2 As Exception
						_SerialViewerToolWindow.Caption = "Serial " & sPortName
					End Try
				Else
					_SerialViewerToolWindow.Caption = "Serial " & sPortName
				End If
			End If
		Catch ex2 As Exception
		End Try
		' A changed port or an unchecked button forces a reconnect. A connected viewer is switched
		' off before being switched on again.
		If bPortChanged Or Not _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
			Try
				If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
					_SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
				End If
				_SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
			Catch ex1 As Exception
				MsgBox("Unable to load serial viewer on " & sPortName & Environment.NewLine & ex1.Message, , TORVEZA_AppShortTitle)
			End Try
		End If
	End Sub

	''' <summary>
	''' Runs for every hidden window; windows not in SerialViewerToolWindows are ignored, and any
	''' error, including a failed cast, is swallowed.
	''' </summary>
	Private Sub _WindowVisibilityEvents_WindowHiding(Window As Window)
		If VMConfigIsNotValid Then Exit Sub
		If IsShuttingDown Then
			Exit Sub
		End If
		Try
			Dim oToolWindow As Window2 = CType(Window, Window2)
			If SerialViewerToolWindows.IndexOf(oToolWindow) > -1 Then
				Dim oViewer As SerialViewer = SerialViewerUserControls.Item(SerialViewerToolWindows.IndexOf(oToolWindow))
				If (oViewer IsNot Nothing) Then
					' The flag is set before the disconnect and OnWindowHiding, and
					' ShowSerialToolWindow clears it when the window is reopened.
					oViewer.IsCloseing = True
					If oViewer.BtnConnectDisconnect.Checked Then
						oViewer.SetCheckboxState(oViewer.BtnConnectDisconnect, False)
					End If
					oViewer.OnWindowHiding()
				End If
			End If

		Catch ex As Exception
		End Try
	End Sub

End Class

Public Class AddInBarController
End Class


Public Class AddInCommandButtonEvent
End Class
