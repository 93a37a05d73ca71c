' Opens, reuses and tears down serial monitor tool windows for the add-in, and runs
' project-configuration updates on the UI thread. ShowSerialToolWindow creates a tool window
' through the package, or finds an existing one, then makes sure it is connected to the requested
' port. It stores each tool window and its SerialViewer control at the same index in two parallel
' lists. The hiding handlers use that index to find the control and disconnect it. The two
' "_OnThread" helpers block the caller while the actual work runs on the main thread.
Imports EnvDTE
Imports EnvDTE80


Imports System
Imports System.Reflection
Imports System.Diagnostics
Imports Microsoft.VisualStudio
Imports System.Windows.Forms
Imports vIDE = Microsoft.VisualStudio.Shell.Interop
Imports VSLangProj
Imports System.Threading.Thread
Imports Extensibility
Imports EnvDTE90a
Imports System.Collections.Generic
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports System.Security.Permissions
Imports Microsoft.VisualStudio.CommandBars
Imports System.Management

Imports Microsoft.VisualStudio.LanguageServices.Implementation
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.Processing.Board
Imports Visual.Micro.Processing.Project
Imports Visual.Micro.McuUtils
Imports Microsoft.VisualStudio.Threading
Imports Microsoft.VisualStudio.Debugger.Interop.Internal
Imports Visual.Micro.UI
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug


Imports Microsoft.Win32
Imports System.Security

Imports AddInShared = Visual.Micro.TorneZaAPI.AddInShared
Imports Utils = Visual.Micro.Utils
Imports Microsoft.VisualStudio.Debugger.Interop
Imports DTE = EnvDTE.DTE

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"

    Public Sub ShowSerialToolWindow(Optional ByVal sPortName As String = "", Optional ByVal sPortSpeed As String = "")
        ' When the add-in reports expiry, the global cancellation dialog is shown and nothing is
        ' opened.
        If IsExpired Then
            ShowGlobalEventCancelledDialog()
            Exit Sub
        End If
        ' An empty argument falls back to the port currently selected in the add-in; if that is
        ' also empty, the user is prompted and the method returns.
        If sPortName = "" Then sPortName = SelectedPort
        If sPortName = "" Then
            MsgBox("Please select a serial port", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Exit Sub
        End If
        ' An index of -1 means no existing viewer can serve this port, so a new tool window is
        ' built below. In single-instance mode the first stored viewer is always reused once any
        ' exists.
        Dim nVwid As Integer = SerialViewerAvailableIndex(sPortName)
        If AppSettings.ComSingleInstance AndAlso SerialViewerToolWindows.Count > 0 Then nVwid = 0
        Try
            If nVwid = -1 Then
                Dim newSerialViewer As SerialViewer = Nothing
                Dim win2 As Windows2 = DirectCast(_applicationObject.Windows, Windows2)
                Dim sAsmLocation As String = Assembly.GetExecutingAssembly().Location
                Dim sWindowId As String = ""
                ' The new window is appended to both lists further down, so the current count is
                ' the index it will occupy.
                nVwid = SerialViewerToolWindows.Count
                ' Single-instance mode always uses the same fixed window id. Otherwise each port
                ' gets its own id, kept under "Serial Viewers" in user config, so that port
                ' reopens with the same tool window identity.
                If AppSettings.ComSingleInstance Then
                    sWindowId = "60F51229-8C9E-47FC-A97F-19E85854FDB4" 'a magic number
                Else
                    sWindowId = AddInShared.UserConfigSettings.Get("Serial Viewers", sPortName, "")
                    If sWindowId = "" Then
                        ' First use of this port: a fresh GUID is generated and saved for later
                        ' calls.
                        sWindowId = Guid.NewGuid().ToString
                        AddInShared.UserConfigSettings.Set("Serial Viewers", sPortName, sWindowId)
                    End If
                End If
                Dim sPrefix As String = "Serial"
                If sPortName.IndexOf(".") > 0 And sPortName.IndexOf("\\.\") = -1 Then sPrefix = "Network"
                sPrefix = sPrefix & " | "
                Dim sCaption As String = sPrefix & sPortName
                If AppSettings.ComFriendlyPortNames Then
                    ' If the friendly-name lookup throws, the caption keeps the raw port name
                    ' built just above.
                    Try
                        sCaption = sPrefix & Utils.SerialPortHelper.GetNiceName(sPortName)
                    Catch ex As Exception
                    End Try
                End If
                newSerialViewer = New SerialViewer
                ' The window id is passed in braced GUID form as the tool window's identity.
                _SerialViewerToolWindow = Helper.VSPackage.CreateToolWindowSerialViewer( _
                    sCaption, _
                    "{" & sWindowId & "}", _
                  newSerialViewer)

                If _SerialViewerToolWindow Is Nothing Then
                    MsgBox("Visual Studio failed to create the tool window", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                    Exit Sub
                End If
                If newSerialViewer Is Nothing Then
                    MsgBox("The serial window class object failed to create", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                    Exit Sub
                End If

                ' The control needs its owner, its host window and its id before it is shown and
                ' initialised.
                _SerialViewerUserControl = newSerialViewer
                _SerialViewerUserControl.AppObject = Me
                _SerialViewerUserControl.ParentWindow = _SerialViewerToolWindow
                _SerialViewerUserControl.VMWindowId = sWindowId
                ' Both lists must grow together; the hiding handlers rely on equal indexes to pair
                ' a window with its control.
                SerialViewerToolWindows.Add(_SerialViewerToolWindow)
                SerialViewerUserControls.Add(_SerialViewerUserControl)

                ' Each start-up step has its own Try, so one failure is reported and the remaining
                ' steps still run.
                Try
                    _SerialViewerUserControl.WindowSetVisibility(True)
                Catch ex As Exception
                    MsgBox("Unable to set the new serial control visibility", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                End Try
                Try
                    _SerialViewerToolWindow.Show()
                Catch ex As System.Exception
                    MsgBox("Unable to show the tool window: " & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                End Try
                Try
                    _SerialViewerUserControl.InitUIViaInvoke()
                Catch ex As Exception
                    MsgBox("Unable to intialize the serial widow variables: " & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                End Try
                Try
                    _SerialViewerUserControl.FirstLoadAndStartMonitorToolWindowViaInvoke(sPortName, sPortSpeed)
                Catch ex As Exception
                    MsgBox("Unable to start the serial moniitor: " & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                End Try
            Else
                _SerialViewerToolWindow = SerialViewerToolWindows(nVwid)
                _SerialViewerUserControl = DirectCast(SerialViewerUserControls(nVwid), SerialViewer)
            End If
            ' The hiding handlers set IsCloseing to True, so a reused window must be reset before
            ' it is shown again.
            _SerialViewerUserControl.IsCloseing = False
            _SerialViewerUserControl.WindowSetVisibility(True)
            _SerialViewerUserControl.WindowActivate()
        Catch ex As Exception
            ' Any failure while creating or locating the window ends the call before any
            ' connection is attempted.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
            Exit Sub
        End Try

        ' This is captured before PortName is overwritten below, so it compares the old port with
        ' the requested one.
        Dim bPortChanged As Boolean = _SerialViewerUserControl.PortName <> sPortName
        Try
            If _SerialViewerUserControl.PortName <> sPortName Then
                _SerialViewerUserControl.PortName = sPortName
                If AppSettings.ComFriendlyPortNames Then
                    Try
                        ' The caption is rebuilt for the new port; if the friendly-name lookup
                        ' throws, the plain port name is used.
                        _SerialViewerToolWindow.Caption = "Serial | " & Global.Visual.Micro.Utils.SerialPortHelper.GetNiceName(sPortName)
                    Catch ex As Exception
                        _SerialViewerToolWindow.Caption = "Serial " & sPortName
                    End Try
                Else
                    _SerialViewerToolWindow.Caption = "Serial " & sPortName

                End If
            End If
        Catch ex As Exception
        End Try
        ' If the port object exists but is closed while the button still shows connected, the
        ' button is unchecked so the UI matches the real state.
        If _SerialViewerUserControl.SerialPort IsNot Nothing AndAlso Not _SerialViewerUserControl.SerialPort.IsOpen Then
            If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
            End If
        End If

        ' The viewer reconnects when the port changed or it is not connected. For example, a
        ' viewer connected to COM3 asked for COM4 is unchecked and then checked again, reopening
        ' on COM4.
        If bPortChanged Or Not _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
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

    Public Sub OnWindowVisibilityEvents_IVSFrameWindowHiding(ByVal window As Object) Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer.OnWindowVisibilityEvents_IVSFrameWindowHiding
    End Sub

    ''' <summary>
    ''' This handler only acts when a hidden window is one of the stored serial tool windows. It
    ''' marks the paired control as closing, disconnects it if connected and lets it react to
    ''' hiding. Nothing happens when configuration is invalid or the IDE is shutting down.
    ''' </summary>
    Private Sub _OnWindowVisibilityEvents_IVSFrameWindowHiding(ByVal window As Object)
        If VMConfigIsNotValid Then Exit Sub
        If IsShuttingDown Then Exit Sub

        Try
            Dim wndw = window
            If SerialViewerToolWindows.IndexOf(wndw) > -1 Then
                ' The control is late-bound as Object and found at the same index as its window in
                ' the parallel list.
                Dim wndwUser As Object = SerialViewerUserControls(SerialViewerToolWindows.IndexOf(wndw))
                If Not wndwUser Is Nothing Then
                    wndwUser.IsCloseing = True
                    If wndwUser.BtnConnectDisconnect.Checked = True Then
                        wndwUser.SetCheckboxState(wndwUser.BtnConnectDisconnect, False)
                    End If
                    wndwUser.OnWindowHiding()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This is the DTE-event version of the hiding logic above. A window that is not a Window2
    ''' fails the cast, and the exception is swallowed like any other error here.
    ''' </summary>
    Private Sub _WindowVisibilityEvents_WindowHiding(ByVal Window As EnvDTE.Window)
        If VMConfigIsNotValid Then Exit Sub
        If IsShuttingDown Then Exit Sub
        Try
            Dim wndw As Window2 = DirectCast(Window, Window2)
            If SerialViewerToolWindows.IndexOf(wndw) > -1 Then
                Dim wndwUser As Object = SerialViewerUserControls(SerialViewerToolWindows.IndexOf(wndw))
                If Not wndwUser Is Nothing Then
                    wndwUser.IsCloseing = True
                    If wndwUser.BtnConnectDisconnect.Checked = True Then
                        wndwUser.SetCheckboxState(wndwUser.BtnConnectDisconnect, False)
                    End If
                    wndwUser.OnWindowHiding()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub _ProjectItemsEvents_ItemRemoved(ByVal ProjectItem As EnvDTE.ProjectItem)
        ' Removing an item from a project invalidates the cached runtime project information.
        ClearLastRuntimeProjectCache()
    End Sub

    ''' <summary>
    ''' JoinableTaskFactory.Run blocks the calling thread until the delegate finishes. The delegate
    ''' first switches to the main thread, so the include-path update on the project automation
    ''' model runs there.
    ''' </summary>
    Private Sub _SKB_SetProjectIncludePaths_OnThread(ByVal project As Object, ByVal builderSketch As SketchBuilder)
        Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.Run(
            Async Function()
                Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                _SKB_SetProjectIncludePaths(project, builderSketch)
            End Function, JoinableTaskCreationOptions.LongRunning)
    End Sub

    ''' <summary>
    ''' This follows the same blocking pattern, moving the preprocessor-definition update for the
    ''' given lines and match text onto the main thread.
    ''' </summary>
    Private Sub _SetProjectVCCLCompilerPreProcessorDefs_OnThread(ByVal project As Object, ByVal lines As List(Of String), ByVal sMatch As String)
        Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.Run(
            Async Function()
                Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                _SetProjectVCCLCompilerPreProcessorDefs(project, lines, sMatch)
            End Function, JoinableTaskCreationOptions.LongRunning)
    End Sub
End Class
