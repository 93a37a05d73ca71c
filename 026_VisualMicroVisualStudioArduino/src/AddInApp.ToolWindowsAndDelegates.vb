' Creates and shows the add-in's tool windows inside Visual Studio: a platform explorer window and
' one or more serial viewer windows. Serial viewers live in two parallel lists,
' SerialViewerToolWindows and SerialViewerUserControls, which are always appended together and
' read with the same index, so entry i of one belongs to entry i of the other.
' ShowSerialToolWindow picks an existing viewer or creates one, fills its controls from
' AppSettings, shows it, then reconnects it when the port changed or it was disconnected. The
' WindowHiding handler looks up the hidden window in the same list and disconnects its viewer. The
' delegate types at the end give callback signatures for text output and parameterless actions.
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.Utils
Imports processing.app.debug

Partial Public Class AddInApp
    Implements IdeMessageConsumer
    Implements IWin32Window

    Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"

    ''' <summary>
    ''' The first call creates the window and later calls only toggle its visibility. In both cases
    ''' the project properties are shown afterwards if that setting is on, unless the platform
    ''' refresh request at creation returns False.
    ''' </summary>
    Private Sub ShowPlatformExplorerWindow()
        If Not _PlatformExplorerUserControl Is Nothing Then
            If (_PlatformExplorerToolWindow.Visible = False) Then
                _PlatformExplorerToolWindow.Visible = True
            Else
                _PlatformExplorerToolWindow.Visible = False
            End If
        Else
            Try
                Const addinWndGuid As String = "{DB5DD842-578C-4C40-9032-2723F0060557}"
                Dim assm As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                Dim tw As Windows2 = _applicationObject.Windows
                ' CreateToolWindow2 returns the hosted control through its last ByRef argument. If
                ' creation throws, _PlatformExplorerUserControl stays Nothing and the next call
                ' tries to create the window again.
                _PlatformExplorerToolWindow = tw.CreateToolWindow2(AddInInstance, assm, GetType(MicroPlatformExplorer).FullName, "Visual Micro Explorer", addinWndGuid, _PlatformExplorerUserControl)
                _PlatformExplorerUserControl.AppObject = Me
                _PlatformExplorerUserControl.ParentWindow = _PlatformExplorerToolWindow
                _PlatformExplorerUserControl.VMWindowId = addinWndGuid
                _PlatformExplorerToolWindow.Visible = True
                ' The window is docked only on the very first load ever. After that, the user's
                ' floating or docked choice is kept.
                If Not AppSettings.PlatformExplorerFirstLoaded Then
                    _PlatformExplorerToolWindow.IsFloating = False
                    AppSettings.PlatformExplorerFirstLoaded = True
                End If
                ' Pumping messages lets the new window finish showing before InitUI and the
                ' platform refresh run on the UI thread.
                Application.DoEvents()
                _PlatformExplorerUserControl.InitUI()
                If Not _PlatformExplorerUserControl.RequestRefreshPlatform() Then Exit Sub
                Application.DoEvents()
            Catch ex As Exception
                MsgBox("Unable to open the explorer" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            End Try
        End If
        If AppSettings.MicroExplorerOpensProjectProperties Then
            ShowProjectProperties()
        End If
    End Sub

    ''' <summary>
    ''' An explicit port overrides SelectedPort, and an explicit speed overrides the saved baud rate
    ''' for this viewer only.
    ''' </summary>
    Private Sub ShowSerialToolWindow(Optional ByVal sPortName As String = "", Optional ByVal sPortSpeed As String = "")
        If IsExpired Then
            ShowGlobalEventCancelledDialog()
            Exit Sub
        End If
        If sPortName = "" Then sPortName = SelectedPort
        If sPortName = "" Then
            MsgBox("Please select a serial port", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Exit Sub
        End If
        ' An index of -1 means no existing viewer is usable, so a new one is created. In
        ' single-instance mode the first viewer is reused whenever any exists, whatever its port
        ' is.
        Dim windowIndex = SerialViewerAvailableIndex(sPortName)
        If AppSettings.ComSingleInstance Then
            If SerialViewerToolWindows.Count > 0 Then
                windowIndex = 0
            End If
        End If
        Try
            If (windowIndex = -1) Then
                Dim ctlObj As Object = Nothing
                Dim w As Windows2 = _applicationObject.Windows
                Dim assm As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                windowIndex = SerialViewerToolWindows.Count
                Dim windowGuid As String = ""
                ' In single-instance mode the GUID is fixed. Otherwise each port gets its own
                ' GUID, stored in user config, so the same port gets the same window GUID on later
                ' opens.
                If AppSettings.ComSingleInstance Then
                    windowGuid = "60F51229-8C9E-47FC-A97F-19E85854FDB4"
                Else
                    windowGuid = CStr(AddInShared.UserConfigSettings.Get("Serial Viewers", sPortName, ""))
                    If windowGuid = "" Then
                        windowGuid = Guid.NewGuid.ToString
                        AddInShared.UserConfigSettings.Set("Serial Viewers", sPortName, windowGuid)
                    End If
                End If
                Dim caption = "Serial " & sPortName
                If AppSettings.ComFriendlyPortNames Then
                    Try
                        ' If the friendly name lookup fails, the caption silently stays "Serial "
                        ' plus the port name.
                        caption = "Serial | " & SerialPortHelper.GetNiceName(sPortName)
                    Catch ex As Exception
                    End Try
                End If
                _SerialViewerToolWindow = w.CreateToolWindow2(AddInInstance, assm, GetType(SerialViewer).FullName, caption, "{" & windowGuid & "}", ctlObj)

                _SerialViewerUserControl = ctlObj
                _SerialViewerUserControl.AppObject = Me
                _SerialViewerUserControl.ParentWindow = _SerialViewerToolWindow
                _SerialViewerUserControl.VMWindowId = windowGuid
                ' Both lists are appended together to keep their indexes aligned.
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
                    ' The speed is set only while the viewer is not debugging. For example, "9600"
                    ' gives 9600 and turns off saving the speed. "abc" makes TryParse give 0, so
                    ' the saved ComBaudRate is used, and if that is also 0 the speed becomes
                    ' 115200.
                    If _SerialViewerUserControl.DebugState = SerialViewer.DebugStates.Off Then
                        Dim PortSpeed = 0
                        If sPortSpeed <> "" Then
                            Integer.TryParse(sPortSpeed, PortSpeed)
                            _SerialViewerUserControl.CanSavePortSpeed = False
                        End If
                        If PortSpeed = 0 Then
                            PortSpeed = AppSettings.ComBaudRate
                        End If
                        If PortSpeed = 0 Then PortSpeed = 115200
                        ' The speed is added to the dropdown if missing so that SelectedIndex
                        ' never becomes -1.
                        If _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(PortSpeed.ToString) = -1 Then
                            _SerialViewerUserControl.txtPortSpeed.Items.Add(PortSpeed.ToString)
                        End If
                        _SerialViewerUserControl.txtPortSpeed.SelectedIndex = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(PortSpeed.ToString)
                    End If
                Catch ex As Exception
                    MsgBox("Unable to load serial viewer on " & sPortName & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                End Try
            Else
                _SerialViewerToolWindow = SerialViewerToolWindows.Item(windowIndex)
                _SerialViewerUserControl = SerialViewerUserControls(windowIndex)
            End If

            ' This clears the closing flag set by the hiding handler, so a reopened viewer is not
            ' treated as closing.
            _SerialViewerUserControl.IsCloseing = False
            _SerialViewerUserControl.WindowSetVisibility(True)
            _SerialViewerUserControl.WindowActivate()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Exit Sub
        End Try

        ' For a new viewer, PortName was already set above, so this is normally False. It becomes
        ' True when a reused viewer is switched to a different port.
        Dim bPortChanged As Boolean = _SerialViewerUserControl.PortName <> sPortName
        Try
            If _SerialViewerUserControl.PortName <> sPortName Then
                _SerialViewerUserControl.PortName = sPortName
                If AppSettings.ComFriendlyPortNames Then
                    Try
                        _SerialViewerToolWindow.Caption = "Serial | " & SerialPortHelper.GetNiceName(sPortName)
                    Catch ex As Exception
                        _SerialViewerToolWindow.Caption = "Serial " & sPortName
                    End Try
                Else
                    _SerialViewerToolWindow.Caption = "Serial " & sPortName
                End If
            End If
        Catch
        End Try

        ' A button that is already checked is turned off first, so the viewer disconnects before
        ' connecting again on the current port. An unchecked button is simply turned on.
        If bPortChanged Or _SerialViewerUserControl.BtnConnectDisconnect.Checked = False Then
            Try
                If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                    _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                End If
                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
            Catch ex As Exception
                MsgBox("Unable to load serial viewer on " & sPortName & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Hidden serial viewers are marked as closing and disconnected. Other windows are not found in
    ''' the list and are ignored. Any exception, including a failed conversion to Window2, is
    ''' swallowed.
    ''' </summary>
    Private Sub _WindowVisibilityEvents_WindowHiding(ByVal Window As Window)
        If VMConfigIsNotValid Then Exit Sub
        If IsShuttingDown Then Exit Sub
        Dim toolWindow As Window2
        Dim index As Integer
        Try
            toolWindow = Window
            index = SerialViewerToolWindows.IndexOf(toolWindow)
            If index > -1 Then
                Dim viewer = SerialViewerUserControls(index)
                If viewer IsNot Nothing Then
                    viewer.IsCloseing = True
                    If viewer.BtnConnectDisconnect.Checked Then
                        viewer.SetCheckboxState(viewer.BtnConnectDisconnect, False)
                    End If
                    viewer.OnWindowHiding()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Enum DirectUploadReason
        LastBuild
        WwwwUpload
    End Enum

#Region "Adept to IDE"
    ''' <summary>
    ''' The delegates take text alone, text with a RunnerException, text with a second string, or no
    ''' parameters.
    ''' </summary>
    Public Delegate Sub outputMessageConsumer(ByVal s As String)
    Public Delegate Sub runnerExceptionMessageConsumer(ByVal s As String, ByVal re As RunnerException)
    Public Delegate Sub fileOrFolderMessageConsumer(ByVal s As String, ByVal pnorfn As String)

    Public Delegate Sub DebugerStarter()

    Public Delegate Sub emptyParamActionConsumer()

#End Region

End Class
