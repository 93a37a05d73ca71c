' Opens serial monitor tool windows and keeps them in two lists, SerialViewerToolWindows and
' SerialViewerUserControls, which share indexes: the tool window at position i hosts the control
' at position i. The hiding handlers use that pairing to find and disconnect the control behind a
' window that is closing. CreatePortableSolution builds a portable folder tree with sketch and
' info projects, then saves, closes and reopens the solution. It can also install a board platform
' on a background task while the UI thread keeps pumping messages. The compile commands either
' queue a deferred build through EnqueueCompile or start a compile-and-upload directly.
Option Explicit On

Imports System.Collections.Concurrent
Imports System.ComponentModel.Design

Imports EnvDTE
Imports System.Linq
Imports System.Threading.Tasks
Imports EnvDTE80
Imports Microsoft.VisualStudio.VCProjectEngine
Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window


    ''' <summary>
    ''' Gets the port from the argument or, failing that, from SelectedPort. It then reuses or
    ''' creates a viewer and forces a reconnect when needed, so calling it for the port already
    ''' shown just brings that window to the front. For example, calling with no arguments while
    ''' SelectedPort is "COM3" behaves like ShowSerialToolWindow("COM3").
    ''' </summary>
    Public Sub ShowSerialToolWindow(Optional sPortName As String = "", Optional sPortSpeed As String = "")
        ' Validate if event hasn't expired
        If IsExpired = True Then
            ShowGlobalEventCancelledDialog()
            Return
        End If
        ' If both the argument and SelectedPort are empty, the user is told to pick a port and
        ' nothing is opened.
        If sPortName = "" Then sPortName = SelectedPort
        If sPortName = "" Then
            MsgBox("Please select a serial port", vbOKOnly, TORVEZA_AppShortTitle)
            Return
        End If

        ' Every path below needs the serial tools, so the method stops here when they are not
        ' available.
        If EnsureBuiltinToolsAvailableForSerialMonitor() = False Then Return
        ' The code below treats -1 as "no window for this port yet". In single-instance mode any
        ' existing window at index 0 is reused, whatever port it currently shows.
        Dim index As Integer = SerialViewerAvailableIndex(sPortName)
        If AppSettings.ComSingleInstance AndAlso SerialViewerToolWindows.Count > 0 Then
            'if we are to use a single com window then lets just use the first one.
            index = 0
        End If
        Try
            If index = -1 Then
                ' Window doesn't exist, need to create it
                Dim oNewSerialViewer As SerialViewer = Nothing
                Dim windows2 As Windows2 = CType(_applicationObject.Windows, Windows2)
                Dim asmLocation As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                index = SerialViewerToolWindows.Count
                Dim sComId As String = ""

                ' Single-instance mode always uses one fixed window id. Per-port mode generates a
                ' GUID the first time and stores it under "Serial Viewers" in the user config, so
                ' the same port gets the same window id on later calls and sessions.
                If AppSettings.ComSingleInstance Then
                    sComId = "60F51229-8C9E-47FC-A97F-19E85854FDB4"
                Else
                    sComId = CStr(AddInShared.UserConfigSettings.Get("Serial Viewers", sPortName, ""))
                    If sComId = "" Then
                        sComId = Guid.NewGuid().ToString()
                        AddInShared.UserConfigSettings.Set("Serial Viewers", sPortName, sComId)
                    End If
                End If

                Dim sComDescription As String = "Serial"

                ' A dotted name that is not a "\\.\" device path is labelled Console. For example,
                ' "\\.\COM10" has IndexOf(".") = 2 but contains "\\.\", so it stays "Serial";
                ' "COM3" has no dot, so it is also "Serial".
                If (sPortName.IndexOf(".") > 0) And (sPortName.IndexOf("\\.\") = -1) Then
                    sComDescription = "Console"
                End If
                sComDescription &= " | "
                Dim sComNiceName As String = sComDescription & sPortName
                ' If the friendly-name lookup throws, the caption keeps the raw port name built on
                ' the line above.
                If AppSettings.ComFriendlyPortNames Then
                    Try
                        sComNiceName = sComDescription & Global.Visual.Micro.Utils.SerialPortHelper.GetNiceName(sPortName)
                    Catch ex As Exception
                    End Try
                End If

                oNewSerialViewer = New SerialViewer()
                ' The stored id has no braces, so they are added here to form the window GUID
                ' string.
                _SerialViewerToolWindow = Helper.VSPackage.CreateToolWindowSerialViewer(sComNiceName, "{" & sComId & "}", oNewSerialViewer)

                If _SerialViewerToolWindow Is Nothing Then
                    MsgBox("Visual Studio failed to create the tool window", vbOKOnly, TORVEZA_AppShortTitle)
                    Return
                End If
                If oNewSerialViewer Is Nothing Then
                    MsgBox("The serial window class object failed to create", vbOKOnly, TORVEZA_AppShortTitle)
                    Return
                End If

                ' These two fields always point at the viewer being worked on; the rest of the
                ' method reads and writes them.
                _SerialViewerUserControl = oNewSerialViewer
                _SerialViewerUserControl.AppObject = Me
                _SerialViewerUserControl.ParentWindow = _SerialViewerToolWindow
                _SerialViewerUserControl.VMWindowId = sComId
                SerialViewerToolWindows.Add(_SerialViewerToolWindow)
                SerialViewerUserControls.Add(_SerialViewerUserControl)

                ' Each startup step has its own Try, so a failure is reported and the later steps
                ' still run. The order is visibility, Show, UI init, then the first load that
                ' starts monitoring with the requested port and speed.
                Try
                    _SerialViewerUserControl.WindowSetVisibility(True)
                Catch ex As Exception
                    MsgBox("Unable to set the new serial control visibility", vbOKOnly, TORVEZA_AppShortTitle)
                End Try
                Try
                    _SerialViewerToolWindow.Show()
                Catch ex As Exception
                    MsgBox("Unable to show the tool window: " & ex.Message, vbOKOnly, TORVEZA_AppShortTitle)
                End Try
                Try
                    _SerialViewerUserControl.InitUIViaInvoke()
                Catch ex As Exception
                    MsgBox("Unable to intialize the serial widow variables: " & ex.Message, vbOKOnly, TORVEZA_AppShortTitle)
                End Try
                Try
                    _SerialViewerUserControl.FirstLoadAndStartMonitorToolWindowViaInvoke(sPortName, sPortSpeed)
                Catch ex As Exception
                    MsgBox("Unable to start the serial moniitor: " & ex.Message, vbOKOnly, TORVEZA_AppShortTitle)
                End Try
            Else
                ' An existing window is reused by taking the control at the same index as its tool
                ' window.
                _SerialViewerToolWindow = SerialViewerToolWindows(index)
                _SerialViewerUserControl = CType(SerialViewerUserControls(index), SerialViewer)
            End If

            ' The hiding handlers set IsCloseing to True, so it is cleared here before the window
            ' is shown again.
            _SerialViewerUserControl.IsCloseing = False
            _SerialViewerUserControl.WindowSetVisibility(True)
            _SerialViewerUserControl.WindowActivate()
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, TORVEZA_AppShortTitle)
            Return
        End Try
        Dim bPortChanged As Boolean = _SerialViewerUserControl.PortName <> sPortName
        Try
            If _SerialViewerUserControl.PortName <> sPortName Then
                _SerialViewerUserControl.PortName = sPortName
                If AppSettings.ComFriendlyPortNames Then
                    Try
                        ' If the friendly-name lookup fails, the caption falls back to the raw
                        ' name with a "Serial " prefix instead of "Serial | ".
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
        ' correct checkbox state if it's out of synch
        If Not _SerialViewerUserControl.SerialPort Is Nothing Then
            ' A checked button with a closed port is unchecked, so the block below treats the
            ' viewer as disconnected and reconnects.
            If Not _SerialViewerUserControl.SerialPort.IsOpen Then
                If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                    _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                End If
            End If
        End If

        ' A reconnect happens when the port changed or the viewer is not connected. Toggling off
        ' and then on closes and reopens the port. For example, a viewer connected on COM3 and
        ' called with COM4 has bPortChanged True, so it is unchecked and then checked again on
        ' COM4.
        If bPortChanged Or Not _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
            ' force reconnect on the desired port ...
            Try
                If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                    _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                End If
                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
            Catch ex As Exception
                MsgBox("Unable to load serial viewer on " & sPortName & Environment.NewLine & ex.Message, vbOKOnly, TORVEZA_AppShortTitle)
            End Try
        End If


    End Sub
    Public Sub OnWindowVisibilityEvents_IVSFrameWindowHiding(window As Object)
    End Sub
    ''' <summary>
    ''' The window is looked up in SerialViewerToolWindows and its control is taken from the same
    ''' index in SerialViewerUserControls. Members are then called late-bound on Object. Marking the
    ''' control as closing and unchecking the button disconnects the port before OnWindowHiding
    ''' runs. Any error is swallowed, and nothing happens during shutdown or when the configuration
    ''' is invalid.
    ''' </summary>
    Private Sub _OnWindowVisibilityEvents_IVSFrameWindowHiding(window As Object)
        If VMConfigIsNotValid = False AndAlso IsShuttingDown = False Then
            Try
                Dim oToolWindow As Object = window
                If SerialViewerToolWindows.IndexOf(oToolWindow) > -1 Then
                    Dim oSerialCtrl As Object = SerialViewerUserControls(SerialViewerToolWindows.IndexOf(oToolWindow))
                    If oSerialCtrl IsNot Nothing Then
                        oSerialCtrl.IsCloseing = True
                        If oSerialCtrl.BtnConnectDisconnect.Checked = True Then
                            oSerialCtrl.SetCheckboxState(oSerialCtrl.BtnConnectDisconnect, False)
                        End If
                        oSerialCtrl.OnWindowHiding()
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' This does the same disconnect as the handler above, for the DTE hiding event. If the window
    ''' is not a Window2, DirectCast throws and the empty Catch ignores it.
    ''' </summary>
    Private Sub _WindowVisibilityEvents_WindowHiding(ByVal Window As EnvDTE.Window) Handles _WindowVisibilityEvents.WindowHiding
        If IsShuttingDown = False AndAlso VMConfigIsNotValid = False Then
            Try
                Dim oToolWindow As EnvDTE80.Window2 = DirectCast(Window, EnvDTE80.Window2)
                If SerialViewerToolWindows.IndexOf(oToolWindow) > -1 Then
                    Dim oSerialCtrl As Object = SerialViewerUserControls(SerialViewerToolWindows.IndexOf(oToolWindow))
                    If oSerialCtrl IsNot Nothing Then
                        oSerialCtrl.IsCloseing = True
                        If oSerialCtrl.BtnConnectDisconnect.Checked = True Then
                            oSerialCtrl.SetCheckboxState(oSerialCtrl.BtnConnectDisconnect, False)
                        End If
                        oSerialCtrl.OnWindowHiding()
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removing a project item invalidates the cached runtime project, so the next lookup rebuilds
    ''' it.
    ''' </summary>
    Private Sub _ProjectItemsEvents_ItemRemoved(ProjectItem As ProjectItem) Handles _ProjectItemsEvents.ItemRemoved
        ClearLastRuntimeProjectCache()
    End Sub

    ''' <summary>
    ''' Returns True when an existing portable solution is opened or a new one is completed. Returns
    ''' False when the user cancels, creation throws, the solution file already exists, or the board
    ''' install faults. The layout is
    ''' &lt;SolutionPath&gt;\&lt;SolutionName&gt;\arduino-portable\sketchbook, with the sketch at
    ''' sketchbook\&lt;SketchName&gt;\&lt;SketchName&gt;\&lt;SketchName&gt;.ino and the info project
    ''' at sketchbook\Info\Info\Info.ino.
    ''' </summary>
    Public Function CreatePortableSolution(ByVal SolutionName As String, ByVal SolutionPath As String, ByVal SketchName As String, ByVal IncludeSketchInSolution As Boolean, ByVal CreateFirstSketchProject As Boolean, ByVal InstallCoreLater As Boolean, ByVal SelectedPlatform As ContentAPI.contributions.packages.ContributedPlatform, ByVal ProgressCallback As System.Action(Of String), ByVal Win32WindowHandle As IWin32Window) As Boolean
        Dim SolutionDir As New IO.DirectoryInfo(String.Format("{0}\\{1}", SolutionPath, SolutionName))
        Dim ArduinoPortableDir As New IO.DirectoryInfo(String.Format("{0}\\arduino-portable", SolutionDir))
        Dim ArduinoPortableSolutionFile As New IO.FileInfo(String.Format("{0}\\{1}.sln", SolutionDir, SolutionName))
        Dim SketchProjDir As String = String.Format("{0}\\sketchbook\\{1}\\{2}", ArduinoPortableDir.FullName, SketchName, SketchName)
        Dim SketchVSSolDir As String = IO.Path.Combine(String.Format("{0}\\sketchbook\\{1}", ArduinoPortableDir.FullName, SketchName), String.Format("{0}.sln", SketchName))
        Dim InfoProjDir As String = String.Format("{0}\\sketchbook\\Info\\Info", ArduinoPortableDir.FullName)
        Dim InfoVSSolDir As String = IO.Path.Combine(String.Format("{0}\\sketchbook\\Info", ArduinoPortableDir.FullName), "Info.sln")
        Dim MyPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        ' When the folder, the portable folder and the .sln all exist, the user is only offered
        ' the chance to open it. OK opens it and returns True; Cancel returns False.
        If SolutionDir.Exists And ArduinoPortableDir.Exists And ArduinoPortableSolutionFile.Exists Then
            If MessageBox.Show(Win32WindowHandle, String.Format("A Portable Solution with this name already exists.{0}{1}Would you like to open the Portable Solution?", vbCrLf, vbCrLf), "Solution Exists", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) = System.Windows.Forms.DialogResult.OK Then
                OpenOrCreateSketch(ArduinoPortableSolutionFile.FullName)
                Return True
            Else
                Return False
            End If
        Else
            ' Creation runs only when the .sln does not exist yet. Any exception inside is shown
            ' and the method returns False.
            If ArduinoPortableSolutionFile.Exists = False Then
                Try
                    IO.Directory.CreateDirectory(SolutionDir.FullName)
                    IO.Directory.CreateDirectory(String.Format("{0}", ArduinoPortableDir.FullName))
                    IO.Directory.CreateDirectory(String.Format("{0}\\sketchbook", ArduinoPortableDir.FullName))
                    IO.Directory.CreateDirectory(String.Format("{0}\\sketchbook\\libraries", ArduinoPortableDir.FullName))


                    'Create new sketch project (SketchName.ino in \arduino-portable\sketchbook\SketchName)
                    If CreateFirstSketchProject Then
                        ProgressCallback.Invoke(String.Format("Creating Sketch {0}...", SketchName))
                        ' The sketch project and the info project are both seeded from the same
                        ' InfoProject.ino template beside the add-in assembly.
                        Dim strTemplate As String = IO.File.ReadAllText(IO.Path.Combine(MyPath, "WPFTemplates", "InfoProject.ino"))
                        IO.Directory.CreateDirectory(SketchProjDir)
                        Dim IOSketchName As String = System.IO.Path.Combine(SketchProjDir, String.Format("{0}.ino", SketchName))
                        Dim SketchInfoFile As System.IO.FileInfo = New System.IO.FileInfo(IOSketchName)
                        IO.File.WriteAllText(IOSketchName, strTemplate)
                        IO.File.WriteAllText(SketchVSSolDir, "")
                        ProgressCallback.Invoke("Creating Sketch Project...")
                        CreateNewSketchProject(SketchInfoFile.Directory.Name, SketchInfoFile)
                    End If

                    'Create info.ino sketch project (info.ino in \arduino-portable\sketchbook\info)
                    If IncludeSketchInSolution = False Or CreateFirstSketchProject = False Then
                        ProgressCallback.Invoke("Creating Info Project...")
                        Dim strTemplate As String = IO.File.ReadAllText(IO.Path.Combine(MyPath, "WPFTemplates", "InfoProject.ino"))
                        IO.Directory.CreateDirectory(InfoProjDir)
                        Dim InfoInoFile As String = IO.Path.Combine(InfoProjDir, "Info.ino")
                        Dim InfoIOFile As System.IO.FileInfo = New System.IO.FileInfo(InfoInoFile)
                        IO.File.WriteAllText(InfoInoFile, strTemplate)
                        IO.File.WriteAllText(InfoVSSolDir, "")
                        ProgressCallback.Invoke("Creating Info Sketch Project...")
                        CreateNewSketchProject(InfoIOFile.Directory.Name, InfoIOFile)
                    End If

                    'Save and close sln
                    ProgressCallback.Invoke("Amending Solution...")
                    ' The open solution, which now holds the new projects, is saved under the
                    ' portable .sln name.
                    If App.Solution.IsOpen Then
                        App.Solution.SaveAs(ArduinoPortableSolutionFile.FullName)
                    End If

                    ' When the sketch was created but must not be included, the saved .sln is
                    ' deleted and a fresh solution is created in the same folder. That fresh
                    ' solution does not hold the sketch project.
                    If CreateFirstSketchProject And IncludeSketchInSolution = False Then
                        IO.File.Delete(ArduinoPortableSolutionFile.FullName)
                        App.Solution.Create(ArduinoPortableSolutionFile.Directory.FullName, ArduinoPortableSolutionFile.Name)
                    End If

                    'Set Sketchbook
                    ProgressCallback.Invoke("Setting Sketchbook...")
                    ' The platform's sketchbook location points at the portable sketchbook, so
                    ' sketches and libraries resolve inside the solution folder.
                    TorneZaAPI.SketchBase.CurrentMCUApplication.[set]("location.sketchbook", String.Format("{0}\\sketchbook", ArduinoPortableDir.FullName))

                Catch ex As Exception
                    MessageBox.Show(Win32WindowHandle, String.Format("There was an error creating the Portable Solution: {0}{1}", vbCrLf, ex.Message), "Error", MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    Return False
                End Try
            ElseIf SolutionDir.Exists And Not ArduinoPortableDir.Exists Then
                'existing in place project?
                Dim PdeFile As New IO.FileInfo(SolutionDir.FullName & "\\" & SolutionDir.Name & ".pde")
                If Not PdeFile.Exists Then
                    Dim InoFile As New IO.FileInfo(SolutionDir.FullName & "\\" & SolutionDir.Name & ".ino")
                End If
                Dim CPPFile As New IO.FileInfo(SolutionDir.FullName & "\\" & SolutionDir.Name & ".vcxproj")
                ' This branch is reached only when the .sln already exists but the portable folder
                ' does not. The existing path is reported and nothing is created.
                If ArduinoPortableSolutionFile.Exists Then
                    'Found other files!
                    MessageBox.Show(Win32WindowHandle, String.Format("Please try again with a different name, as the Solution below already exists:{0}{1}", vbCrLf, ArduinoPortableSolutionFile.FullName), "Error", MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    Return False
                End If
            End If

            'Save and close sln
            If App.Solution.IsOpen Then
                App.Solution.SaveAs(ArduinoPortableSolutionFile.FullName)
            End If


            ' The placeholder .sln files written beside the projects are removed once the portable
            ' solution has been saved.
            If IO.File.Exists(SketchVSSolDir) Then
                IO.File.Delete(SketchVSSolDir)
            End If

            If IO.File.Exists(InfoVSSolDir) Then
                IO.File.Delete(InfoVSSolDir)
            End If

            'Reload Locations
            ProgressCallback.Invoke("Reloading Locations...")

            ' The current application name is kept so that it can be restored after
            ' ReInitMCUPlatform, on both the success path and the install-failure path.
            Dim strSketch As String = TorneZaAPI.SketchBase.CurrentMCUApplication.getName()
            If App.Solution.IsOpen Then
                App.Solution.SaveAs(ArduinoPortableSolutionFile.FullName)
                App.Solution.Close()
            End If

            'Reopen the sln
            ProgressCallback.Invoke("Re-Opening Solution...")
            Helper.VSPackage.IDEOpenSolutionAndAddToRecentList(ArduinoPortableSolutionFile.FullName)

            'Reload Tools
            TorneZaAPI.SketchBase.ReInitMCUPlatform()

            'Install Boards Package if available

            If InstallCoreLater = False Then

                Dim variable As ContentAPI.contributions.packages.ContributionInstaller
                Dim target As Object
                Dim list As List(Of String)
                ProgressCallback.Invoke("Installing Board Package...")
                ' The installer is built on the current application's indexer. The platform is
                ' marked not installed so that InstallPlatform treats it as needing installation.
                variable = New ContentAPI.contributions.packages.ContributionInstaller(TorneZaAPI.SketchBase.mcuApplicationCurrent.indexer)
                SelectedPlatform.setInstalled(False)

                target = New Object()
                list = New List(Of String)()

                ' The install runs on the thread pool. The title progress handler forwards status
                ' text to the view title through Helper.VSPackage.SetViewTitle.
                Dim myTask As Task = Task.Run(Sub()
                                                  Dim progress As New System.Progress(Of String)()
                                                  Dim TitleProgress As New System.Progress(Of String)(Sub(title) Helper.VSPackage.SetViewTitle(title))
                                                  variable.InstallPlatform(progress, TitleProgress, SelectedPlatform, True, True)
                                              End Sub)

                ' The UI thread polls every 100 ms and calls DoEvents, so the IDE keeps repainting
                ' while the task runs.
                While (Not myTask.IsCompleted And Not myTask.IsFaulted)
                    If Not list Is Nothing And list.Count > 0 Then Exit While
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(100)
                End While
                ' On failure the saved application is restored and the innermost exception message
                ' is shown, then the method returns False.
                If myTask.IsFaulted Then
                    TorneZaAPI.SketchBase.setCurrentMcuApp(strSketch)
                    MessageBox.Show(Win32WindowHandle, String.Format("There was an error installing the Board Package: {0}{1}", vbCrLf, myTask.Exception.GetBaseException().Message), "Error", MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    Return False
                End If
                ' After an install the toolchain is flagged for reload.
                If list IsNot Nothing Then
                    TorneZaAPI.SketchBase.ToolChainReloadRequired = True
                End If
            End If

            TorneZaAPI.SketchBase.setCurrentMcuApp(strSketch)

            ' A final save keeps the portable .sln in step with any changes made by the reopen and
            ' install.
            If App.Solution.IsOpen Then
                App.Solution.SaveAs(ArduinoPortableSolutionFile.FullName)
            End If

            ProgressCallback.Invoke("Completed!")
            Return True

        End If
    End Function
    ''' <summary>
    ''' The lambda defers CompileDoAsync until dequeue. oProject and isRebuild are captured
    ''' as they are at enqueue time.
    ''' </summary>
    Public Sub EnqueueCompile(ByVal oProject As Object, isRebuild As Boolean)
        ' CompileDoAsync is called with False as its second argument. Building the Func(Of Task)
        ' starts nothing here; StartQueueProcessor is called after every enqueue.
        Dim compileTask = New Func(Of Task)(
            Function() As Task
                Return CompileDoAsync(oProject, False, isRebuild)
            End Function)
        _compileQueue.Enqueue(compileTask)
        StartQueueProcessor()
    End Sub

    ''' <summary>
    ''' A compile command: creating it queues the project's build, a rebuild when asked.
    ''' </summary>
    Public Class VM_CompileEvent
        Public Sub New(oProject As EnvDTE.Project, isRebuild As Boolean, isDebugEnabled As Boolean)
            ' The call goes through the shared AddInApp held by Helper, so these events use the
            ' same compile queue as any direct EnqueueCompile call.
            Helper.AddInApp.EnqueueCompile(oProject, isRebuild)
        End Sub
    End Class

    ''' <summary>
    ''' A compile-and-upload command: creating it starts the build and upload of the project.
    ''' </summary>
    Public Class VM_CompileUploadEvent
        Public Sub New(oProject As EnvDTE.Project)
            ' The returned task is not awaited, so the constructor returns as soon as
            ' CompileAndUploadAsync hands back its task. This path does not go through the compile
            ' queue.
            Helper.AddInApp.CompileAndUploadAsync(oProject)
        End Sub
    End Class
End Class
