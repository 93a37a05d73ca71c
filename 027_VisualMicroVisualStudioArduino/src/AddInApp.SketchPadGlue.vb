' Connects the IDE project model to the sketch build and upload engine. BuilderWrapperCreate turns
' a project into a configured SketchEditor by filling a Board preference map with settings, port
' data, time stamps and local overrides. It caches the builder in BuilderWrapper and
' buildWrapperProject, so a later call for a project of the same name reuses it. CompileDo wraps
' _CompileDo in the shared building flag and can then export a zip from that same builder.
' UploadLastBuild discards the cached builder, builds a fresh one and loads the saved Upload or
' Compile settings. It then either hands the upload to an open serial monitor or uploads directly
' and may start a debugger.
Imports EnvDTE
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils
Imports System.IO

Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Used as the title of the update dialog shown by ShowGlobalEventCancelledDialog.
    ''' </summary>
    Friend Const VMICRO_AppShortTitle As String = "Circuit Forge"
    ''' <summary>
    ''' Single-entry cache written by GetVMicroProjectNotCached and read by
    ''' GetVMicroProjectFromCacheOrNew; it holds only the most recently wrapped project.
    ''' </summary>
    Private _lastVMicroProject As VMicroProject

    ''' <summary>
    ''' Uploads the output of the last build without compiling again. When attachOnly is True, no
    ''' upload runs and the serial monitor hand-off is skipped, and the saved settings must have
    ''' DebugEnabled set to "1" or the method stops with a message.
    ''' </summary>
    Private Sub UploadLastBuild(Optional ByVal attachOnly As Boolean = False)

        Dim oSelectedProject As Project = Me.VMProjectToBuild
        If oSelectedProject Is Nothing Then Exit Sub

        If Me.IsSketchProject(oSelectedProject) Then
            ' Clearing the cached builder makes BuilderWrapperCreate build a new one, so board,
            ' port and option settings are read again rather than reused from an earlier build.
            BuilderWrapper = Nothing

            Dim oBuilder As TorneZaAPI.SketchEditor = Me.BuilderWrapperCreate(oSelectedProject)
            If oBuilder Is Nothing Then Exit Sub

            Me.CompilerWindowPaneReset()
            Me.CompilerWindowPaneActivate()

            oBuilder.SerialUploadPortName = Me.GetProjectPort(oSelectedProject)

            oBuilder.ProgrammerName = Me.SelectedProgrammerName
            oBuilder.ProgrammerUploadUsing = False
            ' Programmer upload is used only when the project board option vm.upload.useprogrammer
            ' is exactly "1"; any other value, including empty, leaves it off.
            If Me.GetProjectBoardOptionProperty("vm.upload.useprogrammer", oSelectedProject, oBuilder.getBoardPreferences) = "1" Then
                oBuilder.ProgrammerUploadUsing = True
            End If

            Dim programSettings As ProgramConfiguration.ProgramSettings

            ' Settings saved under the Upload type are preferred. If they cannot be loaded, the
            ' user may choose to promote the Compile settings: they are saved as Upload and read
            ' back, so a later call finds Upload settings directly.
            Try
                programSettings = New ProgramConfiguration.ProgramSettings(oBuilder.SketchFullName, "Upload")
            Catch ex As Exception
                If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", vbYesNo) = MsgBoxResult.No Then
                    Exit Sub
                End If
                Try
                    programSettings = New ProgramConfiguration.ProgramSettings(oBuilder.SketchFullName, "Compile")
                    programSettings.SaveAsType("Upload")
                    programSettings = New ProgramConfiguration.ProgramSettings(oBuilder.SketchFullName, "Upload")
                Catch exa As Exception
                    MsgBox("Unable to upload because a previous build could not be located")
                    Exit Sub
                End Try
            End Try

            oBuilder.ProgramSettings = programSettings

            If attachOnly Then
                If programSettings.GetDebugProperty("DebugEnabled") <> "1" Then
                    MsgBox("Debugger build information is not available. Please upload a debug version of the program to the micro-controller.")
                    Exit Sub
                End If
            End If

            Try
                If Not attachOnly Then
                    If oBuilder.SerialUploadPortName <> "" Then
                        'if we have a serial monitor - have it disconnect and reconnect after the upload
                        Dim idx As Integer = Me.SerialViewerIndexOfPort(oBuilder.SerialUploadPortName)
                        ' SerialViewerIndexOfPort gives -1 when no viewer matches the port. The
                        ' matching control and tool window are kept in the class fields before
                        ' they are checked.
                        If idx > -1 Then
                            _SerialViewerUserControl = Me.SerialViewerUserControls(idx)
                            _SerialViewerToolWindow = _SerialViewerToolWindows(idx)

                            If (_SerialViewerUserControl IsNot Nothing) AndAlso (Not _SerialViewerUserControl.IsDisposed) AndAlso (_SerialViewerUserControl.PortName = oBuilder.SerialUploadPortName) Then
                                ' When the monitor port is open, the viewer runs the upload
                                ' through SuspendAndUpload. This method records the settings in
                                ' PSUploaded and returns without uploading or starting a debugger
                                ' itself.
                                If _SerialViewerUserControl.SerialPort IsNot Nothing Then
                                    If _SerialViewerUserControl.SerialPort.IsOpen Then
                                        PSUploaded = programSettings
                                        _SerialViewerUserControl.SuspendAndUpload(oBuilder)
                                        Exit Sub
                                    Else
                                        _SerialViewerUserControl.JustUploaded = True 'prevent an upload cycle
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If

                Try
                    Dim fUploadedOK As Boolean = False
                    ' Verbose is computed from the builder's board preferences.
                    Dim Verbose As Boolean = CanUploadVerbose(oBuilder.boardPreferences)
                    If Not attachOnly Then
                        Me.AppObject.StatusBar.Animate(True, vsStatusAnimation.vsStatusAnimationDeploy)
                        ' Upload exceptions are reported, and fUploadedOK stays False so no
                        ' debugger is started. The Finally always stops the status bar
                        ' animation.
                        Try
                            fUploadedOK = oBuilder.Upload(Verbose)
                        Catch ex As Exception
                            builderMessage("Upload failed: " & ex.Message)
                        Finally
                            Me.AppObject.StatusBar.Animate(False, vsStatusAnimation.vsStatusAnimationDeploy)
                        End Try
                    End If

                    ' The debugger path is taken only after a successful upload of a build whose
                    ' compile settings record IncludesDebug as "1". DoEvents lets pending UI
                    ' messages run first.
                    If fUploadedOK Then
                        If programSettings.GetCompileProperty("IncludesDebug") = "1" Then
                            System.Windows.Forms.Application.DoEvents()

                            ' With web debugger export enabled, showSoftDebugRunWithWebDebugMsg is
                            ' called instead of opening or restarting the debugger.
                            If Me.AppSettings.CompilerExportWebDebugger Then
                                showSoftDebugRunWithWebDebugMsg()
                            Else
                                'check if debug enabled and start the debugger
                                Me.OpenOrReStartDebuggerAfterUpload(oSelectedProject, programSettings)
                            End If
                        End If
                    End If

                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try

        End If
    End Sub

    Private Sub showSoftDebugRunWithWebDebugMsg()
    End Sub

    ''' <summary>
    ''' Returns True only when auto-enable is on and the configuration name contains "debug" in any
    ''' letter case. For example, "Debug" and "MyDEBUGBuild" both qualify, while "Release" does not.
    ''' </summary>
    Private Function DebuggerIsAutoEnabled(ByVal cfgName As String) As Boolean
        If Me.AppSettings.DebuggerAutoEnable = True Then
            If cfgName.ToLower.Contains("debug") Then Return True
        End If
        Return False
    End Function

    Friend Sub ShowGlobalEventCancelledDialog()
        MsgBox("This free software needs to be updated." & vbCrLf & vbCrLf & "Please upgrade to the latest free release of Circuit Forge (www.circuitforge.example) or buy an unlimited license key." & vbCrLf & vbCrLf & " This annoying message appears after many months of missing free updates!", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
    End Sub

    ''' <summary>
    ''' Reads and writes a shared flag on SketchBase, so the building state is the same for every
    ''' sketch object and not held by this instance.
    ''' </summary>
    Private Property IsBusyBuilding As Boolean
        Get
            Return TorneZaAPI.SketchBase.IsBuilding
        End Get
        Set(value As Boolean)
            TorneZaAPI.SketchBase.IsBuilding = value
        End Set
    End Property

    ''' <summary>
    ''' Runs _CompileDo with the building flag set. Returns _CompileDo's result, and a rethrown
    ''' exception still passes through the Finally cleanup.
    ''' </summary>
    Private Function CompileDo(ByVal oProject As Object, Optional ByVal IsDebugStartCommand As Boolean = False, Optional ByVal isRebuild As Boolean = False, Optional ByVal UseGdbIfAvailable As Boolean = False) As Boolean
        Try
            ' A project with an empty FullName cannot start debugging, so the debug-start request
            ' is dropped. If late-bound access to FullName throws, the error is ignored and the
            ' flag is left as passed.
            If oProject.FullName = "" Then IsDebugStartCommand = False
        Catch
        End Try

        Dim res As Boolean = False
        Try
            IsBusyBuilding = True
            res = _CompileDo(oProject, IsDebugStartCommand, isRebuild, UseGdbIfAvailable)
            ' The flag was set True just before _CompileDo, so finding it False means it was
            ' cleared during the build. That case is reported as a user cancel and the zip export
            ' is skipped.
            If Not IsBusyBuilding Then
                builderMessage("Build cancelled by user")
            Else
                'compile export sketch zip
                If AppSettings.CompilerExportCombinedProjectZipAuto Then
                    Try
                        ' The zip export reuses the builder left by the build and marks it for
                        ' export before creating DalleVioer.
                        BuilderWrapper.boardPreferences.put("builder.project_path", oProject.FullName)
                        BuilderWrapper.boardPreferences.put("Builder.export_sketch", "true")
                        Dim b As DalleVio.DalleVioer = New DalleVio.DalleVioer(BuilderWrapper)
                        ' Only a non-empty LastExportedFileName is reported to the user.
                        If (Not String.IsNullOrEmpty(b.LastExportedFileName)) Then
                            builderMessage("Sketch zip exported to file://" & b.LastExportedFileName)
                        End If
                    Catch ex As Exception
                        builderMessage("Error exporting zip of combined sketch code: " & ex.ToString)
                    End Try
                End If
            End If
        Catch ex As System.Exception
            Throw
        Finally
            ' The Finally always clears the building flag and hides the status bar progress,
            ' whether the build succeeded, was cancelled or threw. Errors from the progress call
            ' are ignored.
            IsBusyBuilding = False
            Try
                Me.AppObject.StatusBar.Progress(False, "", 0, 0)
            Catch
            End Try
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reuses the cached wrapper only when it wraps the very same object reference, tested with Is.
    ''' A different object for an equally named project gets a new wrapper.
    ''' </summary>
    Private Function GetVMicroProjectFromCacheOrNew(ByVal oProject As Object) As VMicroProject
        If ((_lastVMicroProject IsNot Nothing) AndAlso (_lastVMicroProject.VSProject Is oProject)) Then
            Return _lastVMicroProject
        Else
            Return GetVMicroProjectNotCached(oProject)
        End If
    End Function

    ''' <summary>
    ''' Always creates a new wrapper and replaces the cache, so a following
    ''' GetVMicroProjectFromCacheOrNew call for the same object returns this one.
    ''' </summary>
    Private Function GetVMicroProjectNotCached(ByVal oProject As Object) As VMicroProject
        Dim prj As VMicroProject = VMicroProject.VMProject(oProject)
        _lastVMicroProject = prj
        Return prj
    End Function

    ''' <summary>
    ''' Returns the cached builder when the cached project has the same Name as oProject; otherwise
    ''' it builds and caches a new one. Returns Nothing when a toolchain reload is pending, the
    ''' project is Nothing, no sketch name is found or no board is selected.
    ''' </summary>
    Public Function BuilderWrapperCreate(ByVal oProject As Object) As TorneZaAPI.SketchEditor

        If SketchBase.ToolChainReloadRequired Then
            Return Nothing
        End If
        If oProject Is Nothing Then
            builderMessage("A project is required to build or upload")
            Return Nothing
        End If

        ' With canDoCppDirOnlyProjects set, oProject is replaced by its wrapper. The Name
        ' comparison and all later lookups then use the wrapper, and the single-entry cache is
        ' refreshed.
        If canDoCppDirOnlyProjects Then oProject = GetVMicroProjectNotCached(oProject)


        ' The match is by Name, not by reference. If reading a Name throws, the cached builder is
        ' passed over and a new one is built.
        If Not ((BuilderWrapper Is Nothing) OrElse (Me.buildWrapperProject Is Nothing)) Then
            Try
                If buildWrapperProject.Name = oProject.Name Then
                    Return BuilderWrapper
                End If
            Catch ex As Exception
            End Try
        End If

        Dim sketchFullName As String = GetSketchFullName(oProject)
        If sketchFullName = "" Then
            builderMessage("A valid sketch name could not be found for project " + oProject.Name)
            Return Nothing
        End If

        Dim board As TorneZaAPI.Board = Me.SelectedBoard(oProject)

        If board Is Nothing Then
            ' The install hint is shown at most once every 30 seconds.
            ' boardInstallRequiredNotified records when it last appeared, so repeated builds
            ' without a board do not flood the output.
            If (DateTime.Now - boardInstallRequiredNotified).TotalSeconds > 30 Then

                builderMessage("Circuit Forge new installation? Please install Arduino compatible board packages using the Micro Explorer -> Board Manager or set a valid location for an Arduino IDE in the IDE Locations dialog. The Board Manager in the Arduino IDE can also be used to install packages.")
                builderMessage("Documentation can be found here https://www.circuitforge.example/page/User-Guide.aspx")

                boardInstallRequiredNotified = DateTime.Now
            End If
            Return Nothing
        End If

        board.OriginalPropertiesEnsure()
        ' A new Board is made from the selected one, and every put below writes to that new
        ' object.
        board = New TorneZaAPI.Board(board)

        If board Is Nothing Then
            builderMessage("Unable to locate configuration data for this hardware. Please confirm you have the correct board package installed.")
            Return Nothing
        End If

        ' BuildPathCores is set here and set again at the end, after the project-specific settings
        ' have been applied.
        SketchBase.BuildPathCores = Me.AppSettings.CompilerBuildCoresTempFolderName

        If Me.AppSettings.CompilerSharedCoresCache Then
            board.put("vm.runtime.compiler.cached_cores_path", board.mcuapp.buildFolderCoreCache)
        End If

        ' Flags are stored as the strings "true" or "false". IIf evaluates both branches, which
        ' has no effect here because both are literals.
        board.put("vm.runtime.compiler.showwarnings", IIf(Me.AppSettings.CompilerVerboseWarnings, "true", "false"))
        board.put("vm.runtime.compiler.showwarnings_core", IIf(Me.AppSettings.CompilerVerboseWarningsCore, "true", "false"))
        board.put("vm.runtime.compiler.showwarnings_library", IIf(Me.AppSettings.CompilerVerboseWarningsLibrary, "true", "false"))


        board.put("vm.runtime.upload.verbose", IIf(CanUploadVerbose(board), "true", "false"))
        board.put("vm.runtime.upload.verify", IIf(Me.AppSettings.UploadVerify, "true", "false"))

        ' The platforms folder is resolved next to the location of the running assembly.
        board.put("runtime.vm.ide.platforms.path", System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "Micro Platforms"))
        board.put("runtime.vm.ide.tools.openocd.path", "{runtime.tools.openocd-0.9.0.path}")

        board.put("runtime.vm.openocd.path", "{runtime.tools.openocd-0.9.0.path}")
        Try
            ' Output folders come from the IDE project. If the lookup throws, the remaining keys
            ' in this block are left unset. With in-project build folders on, the intermediate
            ' path goes to builder.ProjectBuildPath instead.
            If Not Me.AppSettings.CompilerBuildInProjectBuildFolder Then
                board.put("vm.runtime.build.intermediate_output_path", GetVSProjectOutputDirectory(oProject, "IntermediateDirectory"))
            End If
            board.put("vm.runtime.build.final_output_path", GetVSProjectOutputDirectory(oProject, "OutputDirectory"))

        Catch ex As Exception
        End Try


        ' On these two keys, off is stored as an empty string, not "false".
        If Me.AppSettings.CompilerIncludeProjectFolder Then
            board.put("compiler.always_include_sketchfolder", "true")
        Else
            board.put("compiler.always_include_sketchfolder", "")
        End If
        If Me.AppSettings.CompilerIncludeSharedProjectFolders Then
            board.put("compiler.always_include_sharedprojectfolders", "true")
        Else
            board.put("compiler.always_include_sharedprojectfolders", "")
        End If

        board.put("vm.runtime.compiler.auto_discover_includes", IIf(Me.GetProjectAutoDiscoverIncludes(oProject), "true", "false"))

        board.put("vm.runtime.compiler.allow_library_debugging", IIf(Me.AppSettings.MicroDebugDefaultAllowLibraryDebugging, "true", "false"))


        ' The SketchEditor passed to the constructor below gets these values first, and the same
        ' values are then set on the new builder itself.
        SketchEditor.VerboseMessages = Me.AppSettings.CompilerVerbose
        SketchEditor.VerboseUpload = CanUploadVerbose(board)

        Dim builder As TorneZaAPI.SketchEditor = New TorneZaAPI.SketchEditor(SketchEditor) 'Create

        Try
            If Me.AppSettings.CompilerBuildInProjectBuildFolder Then
                builder.ProjectBuildPath = GetVSProjectOutputDirectory(oProject, "IntermediateDirectory")
            End If
        Catch ex As Exception
        End Try

        builder.VerboseMessages = Me.AppSettings.CompilerVerbose
        builder.VerboseUpload = CanUploadVerbose(builder.boardPreferences)

        builder.ParallelBuild = Me.AppSettings.CompilerParallelBuild

        builder.SetFixedBoard(board)
        builder.LoadSketch(sketchFullName)

        builder.BuildFolderBasedOnConfigurationName = Me.AppSettings.BuildFolderBasedOnConfigurationName

        builder.ConfigurationName = Me.GetSolutionPlatform()

        ' Program settings are keyed by the sketch and by "Configuration." plus the solution
        ' platform. For example, platform "Debug" gives "Configuration.Debug".
        builder.ProgramSettings = New ProgramConfiguration.ProgramSettings(sketchFullName, "Configuration." & builder.ConfigurationName)
        builder.SerialUploadPortName = Me.GetProjectPort(oProject)
        SketchEditor.SerialUploadPortName = builder.SerialUploadPortName

        Dim EndpointType As String = "serial"
        If SketchEditor.SerialUploadPortName.IndexOf(".") > 0 And SketchEditor.SerialUploadPortName.IndexOf("\\.\") = -1 Then EndpointType = "network"

        ' Boards flagged ignoreSerialDuringUpload get no port keys. For "COM7", serial.port.num
        ' becomes "7".
        If Not board.ignoreSerialDuringUpload Then
            Try
                board.put("serial.port.file", builder.SerialUploadPortName)
                board.put("serial.port", builder.SerialUploadPortName)
                If builder.SerialUploadPortName.StartsWith("COM") Then board.put("serial.port.num", builder.SerialUploadPortName.Replace("COM", ""))
            Catch ex As Exception
            End Try

            Dim pn As String = SketchEditor.SerialUploadPortName
            Try
                ' When the port was found by discovery, its preferences are merged into the board
                ' under their own names.
                If SketchBase.discoveredPorts IsNot Nothing AndAlso SketchBase.discoveredPorts.ContainsKey(pn) Then
                    builder.boardPort = SketchBase.discoveredPorts(pn)
                    If builder.boardPort.getPrefs IsNot Nothing AndAlso builder.boardPort.getPrefs.Count > 0 Then
                        board.putAll(builder.boardPort.getPrefs)
                    End If
                End If
            Catch
            End Try
        End If

        Try
            ' Both values count seconds since 1970. The local value subtracts the epoch from local
            ' time, so it exceeds the UTC value by the current offset, for example by 7200 at
            ' UTC+2.
            Dim Time_t As New DateTime(1970, 1, 1, 0, 0, 0)
            Dim s As Int64 = (DateTime.UtcNow - Time_t).TotalSeconds()
            Dim sl As Int64 = (DateTime.Now - Time_t).TotalSeconds()
            board.put("extra.time.local", sl.ToString())
            board.put("extra.time.utc", s.ToString())
            ' zone is the standard offset from UTC and dst the daylight-saving part on top of
            ' it. At UTC+1 in summer, zone is "3600" and dst is "3600".
            board.put("extra.time.dst", (TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow) - TimeZoneInfo.Local.BaseUtcOffset).TotalSeconds.ToString())
            board.put("extra.time.zone", TimeZoneInfo.Local.BaseUtcOffset.TotalSeconds.ToString())
        Catch
        End Try

        Try
            ' Discovered port preferences are copied again with the endpoint type as a prefix, so
            ' a key vid becomes serial.vid on a serial port or network.vid on a network port. Each
            ' lookup that fails is ignored individually.
            If SketchBase.discoveredPorts IsNot Nothing AndAlso SketchBase.discoveredPorts.ContainsKey(builder.SerialUploadPortName) Then
                builder.boardPort = SketchBase.discoveredPorts(builder.SerialUploadPortName)
                For Each kvp As KeyValuePair(Of String, String) In builder.boardPort.getPrefs
                    board.put(EndpointType + "." + kvp.Key, kvp.Value)
                Next
                Try
                    board.put("serial.port.iserial", builder.boardPort.getPrefs.[get]("iserial"))
                Catch ex As Exception
                End Try
                Try
                    MCUPreferencesVidPidHelper.load(board, builder.boardPort)
                Catch
                End Try
            End If
        Catch ex As Exception
        End Try

        ' Project runtime properties, the sketch-folder board.txt and the user board options are
        ' applied to the board in that order.
        ApplyProjectRuntimeBoardPropertiesForBuilder(oProject, builder, board)
        Dim sketchPath As String = System.IO.Path.GetDirectoryName(sketchFullName)
        If AppSettings.AllowLocalBoardsTXT Then
            Try
                ' Lines of board.txt in the sketch folder are loaded into a preferences map and
                ' merged into the board. A read or parse error is reported and the build continues
                ' without them.
                Dim localPropertyFile As String = System.IO.Path.Combine(sketchPath, "board.txt")
                If IO.File.Exists(localPropertyFile) Then
                    If AppSettings.CompilerVerbose Then
                        builderMessage(String.Format("Using project build property overrides from {0}", localPropertyFile))
                    End If
                    Dim ppp2 As MCUPreferencesMap = New MCUPreferencesMap
                    ppp2.load(IO.File.ReadAllLines(localPropertyFile))
                    board.putAll(ppp2)
                End If
            Catch ex As Exception
                builderMessage("Unable to load the local project boards.txt")
            End Try
        End If

        Me.CopyUserSelectedBoardOptionsToBoardPrefs(board, oProject, builder.ProgramSettings)
        'set these post project settings because they override everything - as these are private build folders
        SketchBase.BuildPath = AppSettings.CompilerBuildTempFolderName
        SketchBase.BuildPathCores = AppSettings.CompilerBuildCoresTempFolderName

        ' The cache is written only here, so any earlier Nothing return leaves the previous
        ' builder and project in place.
        buildWrapperProject = oProject
        BuilderWrapper = builder
        Return BuilderWrapper

    End Function


    ''' <summary>
    ''' Returns Nothing when the output directory is empty or the lookup throws. Otherwise it
    ''' returns a DirectoryInfo for the path, which need not exist on disk.
    ''' </summary>
    Private Function GetProjectOutputDirectory(oProject As EnvDTE.Project) As System.IO.DirectoryInfo
        Dim projDir As String = ""
        Dim oDir As DirectoryInfo = Nothing
        Try
            projDir = GetVSProjectOutputDirectory(oProject, "")
            If String.IsNullOrEmpty(projDir) Then Return oDir
            oDir = New DirectoryInfo(projDir)
        Catch ex As Exception
        End Try
        Return oDir
    End Function

End Class
