' Opens, toggles and reuses the add-in's Visual Studio tool windows: a single platform explorer
' window and one or more serial monitor windows. Each window is created through EnvDTE's
' Windows2.CreateToolWindow2, which hosts a user control from this assembly and returns it through
' a ByRef argument. The control then gets back-references to this class and its host window.
' Serial windows are kept in two parallel lists, SerialViewerToolWindows and
' SerialViewerUserControls, that share an index. ShowSerialToolWindow appends to both lists
' together, and the hiding handler finds a control by its window's position in the first list.
#Region " Imports "

Imports EnvDTE
Imports EnvDTE80
Imports Extensibility
Imports Microsoft.VisualStudio.CommandBars
Imports System.Reflection
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils
Imports System.Threading.Thread

#End Region

Partial Public Class AddInApp

    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

#Region " Declarations "

    Public Delegate Sub DebugerStarter()

#End Region

#Region " Explorer "

    ''' <summary>
    ''' The control field doubles as a "created" flag: once it is set, later calls only flip the
    ''' window's visibility instead of creating another.
    ''' </summary>
    Private Sub ShowPlatformExplorerWindow()

        If _PlatformExplorerUserControl IsNot Nothing Then
            If _PlatformExplorerToolWindow.Visible = False Then
                _PlatformExplorerToolWindow.Visible = True
            Else
                _PlatformExplorerToolWindow.Visible = False
            End If
        Else
            Try
                Dim guidStr = "{DB5DD842-578C-4C40-9032-2723F0060557}"

                Dim fullpath As String = Assembly.GetExecutingAssembly().Location
                Dim windows2 = CType(_applicationObject.Windows, EnvDTE80.Windows2)
                ' CreateToolWindow2 fills _PlatformExplorerUserControl through its last ByRef
                ' argument, so the next lines can use the control and the Nothing check above
                ' works on later calls.
                _PlatformExplorerToolWindow = windows2.CreateToolWindow2(AddInInstance, fullpath, GetType(MicroPlatformExplorer).FullName, "Visual Micro Explorer", guidStr, _PlatformExplorerUserControl)
                _PlatformExplorerUserControl.AppObject = Me
                _PlatformExplorerUserControl.ParentWindow = _PlatformExplorerToolWindow
                _PlatformExplorerUserControl.VMWindowId = guidStr

                'show the window
                _PlatformExplorerToolWindow.Visible = True

                ' Docks the window the first time it is ever created, and records that in settings
                ' so later creations keep whatever floating state the window has.
                If Not AppSettings.PlatformExplorerFirstLoaded Then
                    _PlatformExplorerToolWindow.IsFloating = False
                    AppSettings.PlatformExplorerFirstLoaded = True
                End If

                ' Pumps pending window messages so the newly shown window is processed before
                ' InitUI runs.
                Application.DoEvents()

                _PlatformExplorerUserControl.InitUI()

                ' Return leaves the whole Sub, so when no refresh is requested, the project
                ' properties step below is also skipped.
                If Not _PlatformExplorerUserControl.RequestRefreshPlatform Then Return
                Application.DoEvents()

            Catch ex As Exception
                MsgBox("Unable to open the explorer" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            End Try
        End If

        ' Reached after a toggle, after a successful creation that requested a refresh, or after a
        ' creation error.
        If AppSettings.MicroExplorerOpensProjectProperties Then
            ShowProjectProperties()
        End If

    End Sub

#End Region

#Region " Serial Monitor "

    ''' <summary>
    ''' An empty port name falls back to SelectedPort. A non-empty speed string overrides the saved
    ''' baud rate, but only for a newly created window.
    ''' </summary>
    Public Sub ShowSerialToolWindow(Optional sPortName As String = "", Optional sPortSpeed As String = "")
        If Me.IsExpired Then
            Me.ShowGlobalEventCancelledDialog()
            Return
        End If

        If sPortName = "" Then sPortName = SelectedPort

        If sPortName = "" Then
            MsgBox("Please select a serial port", , VMICRO_AppShortTitle)
            Return
        End If


        ' A result of -1 means there is no existing viewer to reuse. Any other value indexes both
        ' parallel lists.
        Dim currentIndex As Integer = SerialViewerAvailableIndex(sPortName)

        ' In single-instance mode, the first window is always reused whatever the port, and the
        ' port-change block below then renames and reconnects it.
        If AppSettings.ComSingleInstance AndAlso SerialViewerToolWindows.Count > 0 Then currentIndex = 0

        Try

            If currentIndex = -1 Then
                Dim toolwinObject As Object = Nothing
                Dim windows2 As Windows2 = CType(_applicationObject.Windows, Windows2)

                Dim toolDllLoc As String = System.Reflection.Assembly.GetExecutingAssembly().Location

                ' Count is read before the Add calls, so it equals the position the new window and
                ' control will occupy in both lists.
                currentIndex = SerialViewerToolWindows.Count

                Dim guidStr = ""
                ' Single-instance mode uses one fixed window id. Otherwise each port gets a GUID
                ' that is stored in user config under "Serial Viewers", so the same port reuses
                ' the same id on later calls.
                If AppSettings.ComSingleInstance Then
                    guidStr = "60F51229-8C9E-47FC-A97F-19E85854FDB4"
                Else
                    guidStr = CStr(AddInShared.UserConfigSettings.Get("Serial Viewers", sPortName, ""))
                    If guidStr = "" Then
                        guidStr = Guid.NewGuid.ToString()
                        AddInShared.UserConfigSettings.Set("Serial Viewers", sPortName, guidStr)
                    End If
                End If


                ' If the friendly-name lookup throws, the plain "Serial <port>" title is kept.
                Dim sTitle As String = "Serial " & sPortName
                If AppSettings.ComFriendlyPortNames Then
                    Try
                        sTitle = "Serial | " & SerialPortHelper.GetNiceName(sPortName)
                    Catch ex As Exception

                    End Try
                End If

                _SerialViewerToolWindow = windows2.CreateToolWindow2(AddInInstance, toolDllLoc, GetType(SerialViewer).FullName, sTitle, "{" & guidStr & "}", toolwinObject)
                _SerialViewerUserControl = CType(toolwinObject, SerialViewer)
                _SerialViewerUserControl.AppObject = Me
                _SerialViewerUserControl.ParentWindow = _SerialViewerToolWindow
                _SerialViewerUserControl.VMWindowId = guidStr

                ' Both lists must be appended together, or the index lookup in the hiding handler
                ' would pair a window with the wrong control.
                SerialViewerToolWindows.Add(_SerialViewerToolWindow)
                SerialViewerUserControls.Add(_SerialViewerUserControl)

                ' An error here is reported, but the window stays in the lists and is still shown
                ' below.
                Try
                    _SerialViewerUserControl.BtnSend.Image = My.Resources.SerialSendText
                    _SerialViewerUserControl.cbAutoScroll.Checked = True
                    _SerialViewerUserControl.cbAutoClear.Checked = AppSettings.ComAutoClear
                    _SerialViewerUserControl.PortName = (sPortName)

                    'next line creates the serial connection...
                    _SerialViewerUserControl.BtnConnectDisconnect.Checked = True
                    _SerialViewerUserControl.chk_dtr.Checked = AppSettings.ComDtr
                    _SerialViewerUserControl.LineEndings.SelectedIndex = AppSettings.ComLineEndings
                    ' Example: a speed of "9600" selects 9600. A speed of "abc" fails TryParse,
                    ' leaving v at 0, so ComBaudRate is used, then 115200 if that is also 0. Any
                    ' non-empty speed stops the speed from being saved.
                    If _SerialViewerUserControl.DebugState = SerialViewer.DebugStates.Off Then
                        Dim v = 0
                        If sPortSpeed <> "" Then
                            Integer.TryParse(sPortSpeed, v)
                            _SerialViewerUserControl.CanSavePortSpeed = False 'protects
                        End If
                        If v = 0 Then v = AppSettings.ComBaudRate
                        If v = 0 Then v = 115200
                        If _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(v.ToString) = -1 Then _SerialViewerUserControl.txtPortSpeed.Items.Add(v.ToString)
                        _SerialViewerUserControl.txtPortSpeed.SelectedIndex = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(v.ToString)
                    End If

                Catch ex As Exception
                    MsgBox("Unable to load serial viewer on " & sPortName & Environment.NewLine & ex.Message, , VMICRO_AppShortTitle)
                End Try
            Else
                _SerialViewerToolWindow = SerialViewerToolWindows(currentIndex)
                _SerialViewerUserControl = SerialViewerUserControls(currentIndex)
            End If

            ' Clears the closing flag that the hiding handler sets, so a reused window behaves as
            ' open again.
            _SerialViewerUserControl.IsCloseing = False
            _SerialViewerUserControl.WindowSetVisibility(True)
            _SerialViewerUserControl.WindowActivate()

        Catch ex As Exception
            ' Leaves before the reconnect step, because _SerialViewerUserControl may not be valid.
            MsgBox(ex.Message, , VMICRO_AppShortTitle)
            Return
        End Try

        ' For a new window, PortName was already set during setup, so this is normally False. It
        ' is True when a reused window is pointed at a different port.
        Dim bPortChanged As Boolean = False
        Try
            'Change window title
            bPortChanged = _SerialViewerUserControl.PortName <> sPortName
            If bPortChanged Then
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
        Catch ex As Exception
        End Try

        ' A connected viewer on a changed port is disconnected and then reconnected. A viewer that
        ' is not connected is simply connected.
        If bPortChanged Or _SerialViewerUserControl.BtnConnectDisconnect.Checked = False Then
            Try
                If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                    _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                End If
                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
            Catch ex As Exception
                MsgBox("Unable to load serial viewer on " & sPortName & Environment.NewLine & ex.Message, , VMICRO_AppShortTitle)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Hiding a serial window marks its control as closing and disconnects the port. Windows that
    ''' are not serial viewers are ignored.
    ''' </summary>
    Private Sub _WindowVisibilityEvents_WindowHiding(ByVal Window As EnvDTE.Window)
        If Me.VMConfigIsNotValid Then Return
        If IsShuttingDown Then Return 'me.Cleanup is being called and tidying up
        Try
            Dim win2 As EnvDTE80.Window2 = Window 'to prevent OverLoad resolution troubles
            If SerialViewerToolWindows.IndexOf(win2) > -1 Then
                ' The control sits at the same index as its window because both lists are appended
                ' together.
                Dim serialPort As SerialViewer = SerialViewerUserControls.Item(SerialViewerToolWindows.IndexOf(win2))
                If serialPort IsNot Nothing Then
                    serialPort.IsCloseing = True
                    If serialPort.BtnConnectDisconnect.Checked Then
                        serialPort.SetCheckboxState(serialPort.BtnConnectDisconnect, False)
                    End If
                    serialPort.OnWindowHiding()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " IWin32Window Classes "

    Public Enum DirectUploadReason
        LastBuild = 0
        WwwwUpload = 1

    End Enum

#End Region

#Region " Message Consumers "

    Public Delegate Sub runnerExceptionMessageConsumer(ByVal s As String, ByVal re As Global.Visual.Micro.TorneZaAPI.debug.RunnerException)
    Public Delegate Sub outputMessageConsumer(ByVal s As String)
    Public Delegate Sub fileOrFolderMessageConsumer(ByVal s As String, ByVal pnorfn As String)
    Public Delegate Sub emptyParamActionConsumer()

#End Region


End Class
