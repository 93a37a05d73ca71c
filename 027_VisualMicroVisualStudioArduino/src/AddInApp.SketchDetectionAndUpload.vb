' Decides whether a Visual Studio project is a sketch project, and runs compile-then-upload with
' follow-up debugger or serial-monitor handling. IsSketchProject filters by project kind, file
' extension and a .pde or .ino item named after the project. It caches the last match in
' _lastSketchProject and copies that project's board, port and programmer into the shared
' selection state. CompileAndUpload resets BuilderWrapper, compiles, copies the Compile settings
' as Upload settings, then uploads through an open serial viewer, a Visual Studio command or the
' builder. After a good upload it may call OpenOrReStartDebuggerAfterUpload, which reuses the
' serial viewer bound to the debug port or opens a new one; the chosen viewer is held in
' _SerialViewerUserControl and _SerialViewerToolWindow.
Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Microsoft.VisualStudio.Shell
Imports System.Windows.Forms
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.McuUtils

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer, IWin32Window

    ''' <summary>
    ''' Returns True only when the project has one of three accepted kinds, has project items, its
    ''' FullName contains ProjectFileExt and an item named after the project with .pde or .ino
    ''' exists. Any exception at either Try level yields False.
    ''' </summary>
    Function IsSketchProject(ByVal oProject As Object) As Boolean
        Try
            If oProject Is Nothing Then Return False
            Try
                'https://msdn.microsoft.com/en-us/library/microsoft.visualstudio.shell.interop.__vsvirtualfolder.aspx
                Dim oProjectKind As Object = "{e66e83b9-2572-4076-b26e-6be79ff3018a}" '  require this new sub project Interop.VSWebSite.l
                ' The first and third kinds are compared after upper-casing, while the kind in
                ' oProjectKind is compared exactly as stored.
                If oProject.Kind.ToString.ToUpper <> "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}" And oProject.Kind.ToString <> oProjectKind And oProject.kind.ToString.ToUpper <> "{66A2671D-8FB5-11D2-AA7E-00C04F688DDE}" Then Return False
                If oProject.ProjectItems Is Nothing Then Return False ' website and C++ projects have no project items node

                Dim oProjectToCheck As Object = oProject

                Dim oTorveZaProject = GetTorveZaProjectFromCacheOrNew(oProject)

                ' With canDoCppDirOnlyProjects set, the name, FullName, board and port come from
                ' the cached wrapper instead of the DTE project. Item lookups still go through
                ' oProject.ProjectItems.
                If canDoCppDirOnlyProjects Then oProjectToCheck = oTorveZaProject

                ' A project whose Name equals that of the last confirmed sketch project is
                ' accepted without further checks. If reading the cached Name throws, the cache is
                ' cleared and the full check runs.
                If Not _lastSketchProject Is Nothing Then
                    Try
                        If (_lastSketchProject.Name = oProject.Name) Then Return True
                    Catch ex As Exception
                        _lastSketchProject = Nothing
                    End Try
                End If

                ' Exit Try leaves the inner Try, so control reaches the final Return False.
                If oProjectToCheck.FullName.IndexOf(ProjectFileExt) = -1 Then Exit Try

                Dim oPdeExists As Boolean = False

                ' A lookup that throws counts as not found. .pde is tried first and .ino only if
                ' it is missing, so project Blink matches Blink.pde or Blink.ino.
                Try ' what about not using a PDE
                    If oProject.ProjectItems.Item(oProjectToCheck.Name + ".pde") IsNot Nothing Then oPdeExists = True
                Catch ex As Exception
                End Try

                If Not oPdeExists Then
                    Try
                        If oProject.ProjectItems.Item(oProjectToCheck.Name + ".ino") IsNot Nothing Then oPdeExists = True
                    Catch ex As Exception
                    End Try
                End If

                If oPdeExists Then
                    ThreadHelper.JoinableTaskFactory.Run(
                        Async Function()
                            Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()


                        End Function)

                End If


                If oPdeExists Then ' only want out Sketch Projects for builder

                    ' The project is cached before the board and port work, so later calls take
                    ' the shortcut above even if that work fails.
                    _lastSketchProject = oProject

                    Try
                        ' DefaultBoard changes only when the project yields a board, so a missing
                        ' board keeps the previous default.
                        Dim oArduinoBoard = SelectedBoard(oProjectToCheck)
                        If oArduinoBoard IsNot Nothing Then
                            DefaultBoard = SelectedBoard(oProjectToCheck)
                        End If

                        Dim sProjectPort As String

                        sProjectPort = GetProjectPort(oProjectToCheck)
                        ' An empty project port leaves SelectedPort unchanged.
                        If sProjectPort <> "" Then SelectedPort = sProjectPort

                        ' The status bar text gets the programmer name when the board option
                        ' vm.upload.useprogrammer is "1" and a programmer is selected, otherwise
                        ' the port. Errors here are swallowed and the project is still reported as
                        ' a sketch.
                        If GetProjectBoardOptionProperty("vm.upload.useprogrammer", oProjectToCheck, oArduinoBoard) = "1" And SelectedProgrammerName <> "" Then
                            Helper.VSPackage._lastStatusBarMessage += " using " + SelectedProgrammerName
                        ElseIf SelectedPort <> "" Then
                            Helper.VSPackage._lastStatusBarMessage += " using " + SelectedPort
                        End If
                    Catch
                    End Try

                    Return True
                End If

                Return False

            Catch
            End Try


        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <param name="Document"></param>
    Private Sub _DocEvents_DocumentSaved(ByVal Document As Document)

        ' Only saves of .pde or .ino files, matched case-insensitively, flag a refresh, and only
        ' while the configuration is valid.
        If Not Me.VMConfigIsNotValid AndAlso (Document.FullName.ToLower.EndsWith(".pde") Or Document.FullName.ToLower.EndsWith(".ino")) Then
            ProjectIntelliRefreshRequired = True
        End If
    End Sub

    ''' <param name="sPortName"></param>
    Private Sub ActivateExistingSerial(ByVal sPortName As String)
    End Sub

    ''' <summary>
    ''' Returns True when a serial viewer took over the upload, or when the upload succeeded and
    ''' noLaunchDebug is False. A failed compile, a failed upload or a success with noLaunchDebug
    ''' set all return False.
    ''' </summary>
    Private Function CompileAndUpload(ByVal oProject As Project, Optional ByVal IsDebugStartCommand As Boolean = False, Optional ByVal IsUploadLast As Boolean = False, Optional UseGdbIfAvailable As Boolean = False, Optional noLaunchDebug As Boolean = False) As Boolean
        If oProject Is Nothing Then Return False

        BuilderWrapper = Nothing '<< needed to reset between sketches

        Dim oSketchEx = BuilderWrapperCreate(oProject)

        If oSketchEx Is Nothing Then Return False
        If Compile(oProject, IsDebugStartCommand, False, UseGdbIfAvailable) Then

            ' The port is copied to SketchEditor too, so OpenOrReStartDebuggerAfterUpload can fall
            ' back to it when no debug port is set.
            oSketchEx.SerialUploadPortName = GetProjectPort(oProject)
            SketchEditor.SerialUploadPortName = oSketchEx.SerialUploadPortName
            oSketchEx.ProgrammerName = SelectedProgrammerName
            oSketchEx.ProgrammerUploadUsing = False

            If GetProjectBoardOptionProperty("vm.upload.useprogrammer", oProject, SketchEditor.getBoardPreferences()) = "1" Then
                oSketchEx.ProgrammerUploadUsing = True
            End If


            ' The Compile settings are saved under type Upload and reloaded, so the Upload
            ' settings start as a copy of those from the compile just done.
            Dim uploadSettings As New ProgramConfiguration.ProgramSettings(oSketchEx.SketchFullName, "Compile")
            uploadSettings.SaveAsType("Upload")
            uploadSettings = New ProgramConfiguration.ProgramSettings(oSketchEx.SketchFullName, "Upload")
            oSketchEx.ProgramSettings = uploadSettings

            Try

                ' For a serial upload only: if a viewer exists for this port and its port is open,
                ' the viewer suspends itself and uploads. The method then returns True at once and
                ' skips the gdb and debug steps. If the viewer's port is closed, it is only marked
                ' JustUploaded and the normal upload goes on.
                If oSketchEx.SerialUploadPortName <> "" And Not oSketchEx.ProgrammerUploadUsing Then
                    ' serial monitor in available and active so we do not need to creat a new window

                    Dim iIdx = SerialViewerIndexOfPort(oSketchEx.SerialUploadPortName)
                    If iIdx > -1 Then
                        _SerialViewerUserControl = SerialViewerUserControls.Item(iIdx)
                        _SerialViewerToolWindow = _SerialViewerToolWindows.Item(iIdx)

                        If _SerialViewerUserControl IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed AndAlso _SerialViewerUserControl.PortName = oSketchEx.SerialUploadPortName AndAlso _SerialViewerUserControl.SerialPort IsNot Nothing Then
                            If _SerialViewerUserControl.SerialPort.IsOpen Then
                                PSUploaded = uploadSettings
                                _SerialViewerUserControl.SuspendAndUpload(oSketchEx)
                                ' should schedule the attach/viewer Stop/Start
                                Return True
                            Else
                                _SerialViewerUserControl.JustUploaded = True
                            End If
                        End If
                    End If
                End If

                Try

                    Dim bres = False

                    ' For this programmer name the IDE's Tools.DeviceProgramming command runs
                    ' instead of an upload. If the command throws, bres stays False and the
                    ' builder upload below runs.
                    If oSketchEx.ProgrammerUploadUsing AndAlso oSketchEx.ProgrammerName = "atmel_studio_device_programming" Then

                        Try

                            AppObject.ExecuteCommand("Tools.DeviceProgramming")
                            bres = True

                        Catch ex As Exception
                        End Try
                    End If

                    If Not bres Then
                        Dim bCanVerboseUpload As Boolean = CanUploadVerbose(oSketchEx.boardPreferences)

                        Try
                            ' Stopping the animation in Finally keeps it from running on after an
                            ' exception. The exception message is logged and bres stays False.
                            AppObject.StatusBar.Animate(True, vsStatusAnimation.vsStatusAnimationDeploy)

                            bres = oSketchEx.Upload(bCanVerboseUpload)

                        Catch ex As Exception
                            builderMessage("Upload failed: " & ex.Message)
                        Finally
                            AppObject.StatusBar.Animate(False, vsStatusAnimation.vsStatusAnimationDeploy)
                        End Try
                    End If

                    ' Runs whether or not the upload succeeded. Build output is copied only when
                    ' the project's output directory exists and differs from the project file's
                    ' folder.
                    If IsGdbProject(oProject, oSketchEx.getBoardPreferences) Then
                        'update out Vs output to ensure UI reflects last build as needed
                        Try
                            Dim val = GetVSProjectOutputDirectory(oProject, "")
                            If Not String.IsNullOrEmpty(val) Then
                                Dim dir As New IO.DirectoryInfo(val)
                                If (Not String.IsNullOrEmpty(dir.FullName)) And dir.FullName <> IO.Path.GetDirectoryName(oProject.FileName) Then
                                    If dir.Exists Then
                                        oSketchEx.Sketch.CopyOutputToFinalBuildFolder(dir)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try

                        SetVCLocalDebuggerProps(oProject, oSketchEx.getBoardPreferences)

                    End If


                    ' One follow-up is picked in order. If DebugEnabled is "1" in the Upload
                    ' settings, it acts only for a debug start command. Else a gdb project whose
                    ' compile set IsDebugStart launches the debugger. Else the serial monitor
                    ' opens if auto-open is on. True is returned in every branch.
                    If bres And Not noLaunchDebug Then

                        ' OK this is the uploaded so we try to attach to USB serial and scheduled Attach

                        If uploadSettings.GetDebugProperty("DebugEnabled") = "1" Then

                            'Get debug level from project NOT board
                            If IsDebugStartCommand Then

                                UIYield()

                                ' need a dropp out here if web debug porvider
                                If AppSettings.CompilerExportWebDebugger Then
                                    ' With the web debugger export on, only a message is shown and
                                    ' no serial debugger session is started.
                                    showSoftDebugRunWithWebDebugMsg()
                                Else
                                    OpenOrReStartDebuggerAfterUpload(oProject, uploadSettings)
                                End If
                            End If
                        ElseIf (IsGdbProject(oProject, oSketchEx.getBoardPreferences) And uploadSettings.GetCompileProperty("IsDebugStart") = "1") Then

                            LaunchDebuggerForLastBuild(uploadSettings)

                        ElseIf AppSettings.UploadAutoOpenSerialMonitor Then ' could have configured to auto open psUploaded , enabled raise event on boot
                            ShowSerialToolWindow("", "")
                        End If

                        Return True
                    End If

                Catch ex As Exception
                    'like to get genuine build errors logged
                End Try

            Catch ex As Exception
                'like to get genuine build errors logged
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' Tool window paired with _SerialViewerUserControl; both come from parallel lists at the index
    ''' that SerialViewerIndexOfPort returns.
    ''' </summary>
    Dim _SerialViewerToolWindow As Object
    Dim _SerialViewerToolWindows As List(Of Object)


    ''' <summary>
    ''' Does nothing unless SketchBase.SupportBronze. The port is LocalPort, else
    ''' SketchEditor.SerialUploadPortName. The speed is LocalPortSpeed, else
    ''' RemotePortSpeedWrittenToDebugSource.
    ''' </summary>
    Friend Sub OpenOrReStartDebuggerAfterUpload(oProject As Project, uploadSettings As ProgramConfiguration.ProgramSettings)

        If SketchBase.SupportBronze Then
            Dim sport As String = ""
            Dim spportspeed As String = ""
            sport = uploadSettings.GetDebugProperty("LocalPort")
            spportspeed = uploadSettings.GetDebugProperty("LocalPortSpeed")

            If sport = "" Then sport = SketchEditor.SerialUploadPortName

            If spportspeed = "" Then
                Dim val = uploadSettings.GetDebugProperty("RemotePortSpeedWrittenToDebugSource")
                If val <> "" Then spportspeed = val
            End If

            Dim uploadEditor = BuilderWrapperCreate(oProject)

            ' Web debugger boards store the port and speed in the settings, save them, run the
            ' pre-open hook and return without touching any serial viewer.
            If uploadEditor.boardPreferences.get("vm.live_debugger.use_web_debugger") = "true" Then
                uploadSettings.SetDebugProperty("LastSerialPortSpeed", spportspeed)
                uploadSettings.SetDebugProperty("LastSerialPort", sport)
                uploadSettings.Save()

                ' need to fetch debugliveprogramerhttppath from prgramsettings file cache after options

                uploadEditor.runActions("hooks.vmlaunch.vm_web_debugger_preopen")

                Return

            End If

            Dim iIdx = SerialViewerIndexOfPort(sport)
            If iIdx > -1 Then
                _SerialViewerUserControl = SerialViewerUserControls.Item(iIdx)
                _SerialViewerToolWindow = _SerialViewerToolWindows.Item(iIdx)
            End If

            If iIdx > -1 Then ' viewer window exists then reconnect it

                If _SerialViewerUserControl IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed Then

                    _SerialViewerToolWindow.Show()

                    _SerialViewerUserControl.IsCloseing = False
                    Dim i As Integer = 0
                    ' An empty or non-numeric speed parses to 0 and becomes 115200, while "9600"
                    ' stays 9600. The value is added to the speed list if it is not already there.
                    Int32.TryParse(spportspeed, i)
                    If i = 0 Then i = 115200

                    _SerialViewerUserControl.CanSavePortSpeed = False

                    If _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(i.ToString) = -1 Then
                        _SerialViewerUserControl.txtPortSpeed.Items.Add(i.ToString)
                    End If

                    ' Changing the selected speed while the port is open unchecks the connect
                    ' button, so the port is reconnected below at the new speed.
                    If _SerialViewerUserControl.txtPortSpeed.SelectedIndex <> _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(i.ToString) Then
                        _SerialViewerUserControl.txtPortSpeed.SelectedIndex = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(i.ToString)
                        If Not _SerialViewerUserControl.SerialPort Is Nothing AndAlso _SerialViewerUserControl.SerialPort.IsOpen Then
                            _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                        End If
                    End If

                    ' A viewer already connected on the upload port with its button checked is
                    ' left alone. A closed port with a checked button is unchecked so the button
                    ' matches the port state.
                    If SketchEditor.SerialUploadPortName = sport AndAlso _SerialViewerUserControl.SerialPort IsNot Nothing Then
                        If _SerialViewerUserControl.SerialPort.IsOpen Then
                            If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                                Return
                            End If
                        Else
                            If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                            End If
                        End If
                    End If

                    ' After the restart an unchecked button is checked to connect. If it is
                    ' already checked, pending input is discarded instead.
                    _SerialViewerUserControl.ReStartDebugSession(oProject)

                    If Not _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                        _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
                    Else

                        ' probably best to pause init as still in programming mode until serial opens ok

                        If _SerialViewerUserControl.SerialPort IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed Then
                            _SerialViewerUserControl.SerialPort.DiscardInBuffer()

                        End If
                    End If
                End If

            Else
                ' With no viewer for the port, a new one opens, defaulting to 115200 baud.
                If spportspeed = "" Then spportspeed = "115200"
                ShowSerialToolWindow(sport, spportspeed)
            End If
        End If
    End Sub

End Class
