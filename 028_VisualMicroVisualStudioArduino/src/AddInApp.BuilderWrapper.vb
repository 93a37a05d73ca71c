' Builds and caches a configured sketch editor that compiles and uploads a project's sketch
' separately from the IDE's own build. BuilderWrapperCreate resolves the project and builds a new
' Board from the selected board. It then fills that Board with runtime keys drawn from app
' settings, project properties, the upload port, discovered-port preferences and the local clock,
' and finally applies any local board.txt overrides through CopyBoardTXTIntoPrefs. The finished
' editor is stored in BuilderWrapper together with buildWrapperProject, and a later call for a
' project with the same name returns that stored instance. Several steps write the same keys, such
' as upload.port.address and the discovered-port preferences, so their order matters.
Imports System.IO
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports EnvDTE100
Imports Microsoft.VisualBasic.ApplicationServices
Imports Visual.Micro.Utils.Extensions
Imports Visual.Micro.Utils
Imports Visual.Micro.McuUtils.MicroIO
Imports Visual.Micro.McuUtils
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Visual.Studio.Arduino.Node
Imports Visual.Micro.Visual.Studio.Arduino.Extensions

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer, IWin32Window

    ''' <summary>
    ''' retrieve a wrapper that can be used to compile and upload without affecting the current project or running the IDE build
    ''' </summary>
    Public Function BuilderWrapperCreate(oProject As Object, Optional showVerboseExtra As Boolean = False) As Global.Visual.Micro.TorneZaAPI.SketchEditor
        ' Callers must treat Nothing as "no builder"; it is also returned for an empty sketch
        ' name, a pending toolchain reload or an unconfigured board.
        If oProject Is Nothing Then
            builderMessage("A project is required to build or upload")
            Return Nothing
        End If
        ' From here on, the project found by GetTorveZaProjectNotCached replaces the one passed
        ' in, so both the cache check and all property lookups use it.
        If canDoCppDirOnlyProjects Then 'this will find the vm project for the VS project pass to it
            oProject = GetTorveZaProjectNotCached(oProject)
        End If
        ' Reuse is keyed only on project name, so settings changed since the cached wrapper was
        ' built are not applied to it. If comparing the names throws, the exception is swallowed
        ' and a fresh wrapper is built.
        If Not BuilderWrapper Is Nothing Then
            Try
                If buildWrapperProject.Name = oProject.Name Then
                    Return BuilderWrapper
                End If
            Catch ex As Exception
            End Try
        End If
        Dim skFullName As String = GetSketchFullName(oProject)
        If skFullName = "" Then
            builderMessage("A valid sketch name could not be found for project " + oProject.Name)
            Return Nothing
        End If

        ' Returns Nothing without any message while a toolchain reload is pending.
        If SketchBase.ToolChainReloadRequired Then Return Nothing

        Dim boardPreferences = SelectedBoard(oProject)
        If boardPreferences Is Nothing Then Return Nothing 'board needs to be configured
        ' All keys put below land on the new Board instance, not on the object SelectedBoard
        ' returned.
        boardPreferences.OriginalPropertiesEnsure()
        boardPreferences = New Board(boardPreferences)

        If boardPreferences Is Nothing Then
            builderMessage("Unable to locate configuration data for this hardware. Please confirm you have the correct board package installed.")
            Return Nothing
        End If

        Try
            ' This is only a warning; if the check itself throws, the error is ignored and the
            ' build setup continues.
            If Not Directory.Exists(boardPreferences.Mcuapp.IdePath) Then
                statusMessage($"WARNING: The '{boardPreferences.Mcuapp.getCaption()}' IDE Location is incorrect. Please configure or clear the location. A location is only required when using Visual Micro alongside Arduino 1x IDE.")
            End If
        Catch ex As Exception
        End Try


        ' BuildPathCores is assigned again, together with BuildPath, just before the method
        ' returns.
        SketchBase.BuildPathCores = AppSettings.CompilerBuildCoresTempFolderName
        If AppSettings.CompilerSharedCoresCache Then
            boardPreferences.put("vm.runtime.compiler.cached_cores_path", boardPreferences.Mcuapp.BuildFolderCoreCache)
        End If
        ' Boolean settings are stored as the strings "true" or "false" through IIf. The two
        ' include-folder keys further down use "true" or an empty string instead.
        boardPreferences.put("vm.runtime.compiler.compile_files_on_disk", IIf(AppSettings.AlwaysIncludeProjectFolderSources, "true", "false"))
        boardPreferences.put("vm.runtime.compiler.showwarnings", IIf(AppSettings.CompilerVerboseWarnings, "true", "false"))
        boardPreferences.put("vm.runtime.compiler.showwarnings_core", IIf(AppSettings.CompilerVerboseWarningsCore, "true", "false"))
        boardPreferences.put("vm.runtime.compiler.showwarnings_library", IIf(AppSettings.CompilerVerboseWarningsLibrary, "true", "false"))
        boardPreferences.put("vm.runtime.upload.verbose", IIf(CanUploadVerbose(boardPreferences), "true", "false")) 'if programmer does not support verbose upload, then ensure we do not pass extra switch to uploader.
        boardPreferences.put("vm.runtime.upload.verify", IIf(AppSettings.UploadVerify, "true", "false"))

        ' Points at a "Micro Platforms" folder beside the running assembly. For example, an
        ' assembly in folder ext gives ext\Micro Platforms.
        boardPreferences.put("runtime.vm.ide.platforms.path", IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "Micro Platforms"))
        ' Stored unexpanded, as a reference to another property written in braces.
        boardPreferences.put("runtime.vm.ide.tools.openocd.path", "{runtime.tools.openocd-0.9.0.path}")
        '' backward compatibility (leaving both variables, as some platform might refer to either one)
        boardPreferences.put("runtime.vm.openocd.path", "{runtime.tools.openocd-0.9.0.path}")
        boardPreferences.put("vm.runtime.compiler.build_analysis", IIf(DoBuildAnalysis, "true", "false"))

        ' Both output paths come from the VS project configuration. If any lookup throws, the
        ' remaining keys in this block are skipped and may be absent.
        Try
            boardPreferences.put("vm.runtime.build.intermediate_output_path", GetVSProjectOutputDirectory(oProject, "IntermediateDirectory"))
            boardPreferences.put("vm.runtime.build.intermediate_output_enabled", IIf(AppSettings.CompilerBuildInProjectBuildFolder, "true", "false"))
            boardPreferences.put("vm.runtime.build.final_output_path", GetVSProjectOutputDirectory(oProject, "OutputDirectory"))
        Catch ex As Exception
        End Try

        If AppSettings.CompilerIncludeProjectFolder Then
            boardPreferences.put("compiler.always_include_sketchfolder", "true")
        Else
            boardPreferences.put("compiler.always_include_sketchfolder", "")
        End If
        If AppSettings.CompilerIncludeSharedProjectFolders Then
            boardPreferences.put("compiler.always_include_sharedprojectfolders", "true")
        Else
            boardPreferences.put("compiler.always_include_sharedprojectfolders", "")
        End If

        boardPreferences.put("vm.runtime.compiler.auto_discover_includes", IIf(GetProjectAutoDiscoverIncludes(oProject), "true", "false"))
        boardPreferences.put("vm.runtime.compiler.auto_discover_includes_shallow", IIf(GetProjectAutoDiscoverIncludesShallow(oProject), "true", "false"))
        boardPreferences.put("vm.runtime.compiler.allow_library_debugging", IIf(AppSettings.MicroDebugDefaultAllowLibraryDebugging, "true", "false"))
        boardPreferences.put("vm.runtime.compiler.auto_discover_includes_scons", "false")
        ' The two lib-search values are stored exactly as the project getters return them, not
        ' mapped to "true"/"false".
        boardPreferences.put("vm.preproc.lib-search.lib-in-lib", GetProjectDeepSearchLibsInLibs(oProject))
        boardPreferences.put("vm.preproc.lib-search.lib-in-sketch", GetProjectDeepSearchLibsInSketch(oProject))

        ' These flags are set on the shared SketchEditor before it is passed to the new editor's
        ' constructor; they are then set again on the new editor.
        SketchEditor.VerboseMessages = AppSettings.CompilerVerbose
        SketchEditor.VerboseUpload = CanUploadVerbose(boardPreferences)

        Dim lSketchEditor = New Global.Visual.Micro.TorneZaAPI.SketchEditor(SketchEditor)
        Try
            If AppSettings.CompilerBuildInProjectBuildFolder Then
                Dim projectBuildPath = GetVSProjectOutputDirectory(oProject, "IntermediateDirectory")
                projectBuildPath = projectBuildPath.TrimEnd("\"c).TrimEnd("/"c)
                If boardPreferences.get("vm.build_path.use_board_name") <> "false" Then
                    projectBuildPath &= $"{Path.DirectorySeparatorChar}_{Path.DirectorySeparatorChar}{boardPreferences.BoardName}"
                End If
                lSketchEditor.ProjectBuildPath = projectBuildPath
            End If
        Catch ex As Exception
        End Try

        lSketchEditor.VerboseMessages = AppSettings.CompilerVerbose
        lSketchEditor.VerboseUpload = CanUploadVerbose(lSketchEditor.boardPreferences)
        lSketchEditor.ParallelBuild = AppSettings.CompilerParallelBuild
        lSketchEditor.SetFixedBoard(boardPreferences)

        ' build.variant.path is read from the sketch loaded here, so it can only be set after
        ' LoadSketch.
        lSketchEditor.LoadSketch(skFullName)
        boardPreferences.put("build.variant.path", lSketchEditor.Sketch.variantPath)

        lSketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
        ' The configuration name also names the ProgramSettings section ("Configuration.<name>")
        ' and prefixes the per-configuration board.txt subtrees.
        lSketchEditor.ConfigurationName = GetSolutionPlatform()
        boardPreferences.put("vm.solution.configuration_name", lSketchEditor.ConfigurationName)

        Try
            lSketchEditor.PlatformName = GetProjectPlatform(oProject)
            ' For a platform name containing "|", only the part after the first "|" is kept:
            ' "Debug|x64" gives "x64". If anything here throws, vm.solution.platform_name is not
            ' set.
            If lSketchEditor.PlatformName.Contains("|") Then
                lSketchEditor.PlatformName = lSketchEditor.PlatformName.Split("|"c)(1)
            End If
            boardPreferences.put("vm.solution.platform_name", lSketchEditor.PlatformName)
        Catch ex As Exception
        End Try
        lSketchEditor.ProgramSettings = New ProgramSettings(skFullName, $"Configuration.{lSketchEditor.ConfigurationName}")
        ' The port is also copied to the shared SketchEditor, which the connection-type test and
        ' the discovered-port lookup below read.
        lSketchEditor.SerialUploadPortName = GetProjectPort(oProject)
        SketchEditor.SerialUploadPortName = lSketchEditor.SerialUploadPortName

        Dim connectionType = "serial"
        ' Network when the name has a dot after its first character and is not a "\\.\" device
        ' path. "host.local" gives network; "\\.\COM10" and "COM3" stay serial.
        If SketchEditor.SerialUploadPortName.IndexOf(".") > 0 And SketchEditor.SerialUploadPortName.IndexOf("\\.\") = -1 Then
            connectionType = "network"
        End If

        lSketchEditor.ProgrammerUploadUsing = False

        ' Programmer upload is switched on only when the option equals exactly "1"; otherwise
        ' ProgrammerName is not assigned here.
        If GetProjectBoardOptionProperty("vm.upload.useprogrammer", oProject, boardPreferences) = "1" Then
            lSketchEditor.ProgrammerUploadUsing = True
            Dim programmers = GetProjectBoardOptionProperty("vm.programmer_name", oProject, boardPreferences)
            lSketchEditor.ProgrammerName = programmers
        End If

        boardPreferences.put("vm.project.debug_local_port", GetProjectStringProperty("debug.local.portname", oProject))
        boardPreferences.put("vm.project.debug_remote_port", GetProjectStringProperty("debug.remote.portname", oProject))

        ' All port keys in this block are skipped for boards that ignore serial during upload.
        ' serial.port.num drops "COM", so "COM7" gives "7".
        If Not boardPreferences.ignoreSerialDuringUpload Then
            Try
                boardPreferences.put("serial.port.file", lSketchEditor.SerialUploadPortName)
                boardPreferences.put("serial.port", lSketchEditor.SerialUploadPortName)
                If lSketchEditor.SerialUploadPortName.StartsWith("COM") Then boardPreferences.put("serial.port.num", lSketchEditor.SerialUploadPortName.Replace("COM", ""))
            Catch ex As Exception
            End Try

            Dim discoveredPortLabel = SketchEditor.SerialUploadPortName
            Try
                ' Discovered ports are keyed by port name. When a match has any preferences, they
                ' are merged into the board here; the later block repeats the lookup even when
                ' serial is ignored.
                If SketchBase.discoveredPorts IsNot Nothing AndAlso SketchBase.discoveredPorts.ContainsKey(discoveredPortLabel) Then
                    lSketchEditor.boardPort = SketchBase.discoveredPorts(discoveredPortLabel)
                    If lSketchEditor.boardPort.getPrefs IsNot Nothing AndAlso lSketchEditor.boardPort.getPrefs.Count > 0 Then
                        boardPreferences.putAll(lSketchEditor.boardPort.getPrefs)
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        Try
            Dim ts1 As Long = (DateTime.UtcNow.Ticks - (New DateTime(1970, 1, 1)).Ticks) / 10000000

            Dim epochUtc = New DateTime(1970, 1, 1, 0, 0, 0)

            ' Both counts are seconds since the 1970 epoch, and the local one reads the local
            ' clock against that same epoch. At UTC+1 with daylight saving active, local exceeds
            ' utc by 7200, dst is 3600 and zone is 3600. An exception skips whichever time keys
            ' remain.
            Dim secFromepochUtc As Long = (DateTime.UtcNow - epochUtc).TotalSeconds
            Dim secFromEpochLocal As Long = (DateTime.Now - epochUtc).TotalSeconds

            boardPreferences.put("extra.time.local", secFromEpochLocal.ToString)
            boardPreferences.put("extra.time.utc", secFromepochUtc.ToString)

            Dim ts = TimeZoneInfo.FindSystemTimeZoneById(TimeZoneInfo.Local.Id)

            Dim secFromEpoch As Long = (TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, ts) - epochUtc).TotalSeconds


            ' This is the current offset minus the standard offset: 3600 while daylight saving
            ' applies, 0 otherwise.
            boardPreferences.put("extra.time.dst", (TimeZoneInfo.Local.GetUtcOffset(System.DateTime.UtcNow) - TimeZoneInfo.Local.BaseUtcOffset).TotalSeconds.ToString())
            ' This is the standard offset from UTC without daylight saving; UTC+2 gives 7200.
            boardPreferences.put("extra.time.zone", TimeZoneInfo.Local.BaseUtcOffset.TotalSeconds.ToString())
        Catch ex As Exception
        End Try


        Try
            ' The upload.port.* keys are first set from the port name and connection type, then
            ' overwritten by matching port preferences. Each preference is also copied as
            ' "<connectionType>.<key>" and "upload.port.properties.<key>"; for example, label on a
            ' serial port gives serial.label, upload.port.properties.label and upload.port.label.
            If SketchBase.discoveredPorts IsNot Nothing AndAlso SketchBase.discoveredPorts.ContainsKey(lSketchEditor.SerialUploadPortName) Then
                lSketchEditor.boardPort = SketchBase.discoveredPorts(lSketchEditor.SerialUploadPortName)
                boardPreferences.put("upload.port.address", lSketchEditor.SerialUploadPortName)
                boardPreferences.put("upload.port.protocol", connectionType)
                ' Falls back to the port name when serial.port.file was not set, as happens for
                ' boards that ignore serial during upload.
                boardPreferences.put("upload.port.label", boardPreferences.get("serial.port.file", lSketchEditor.SerialUploadPortName))

                For Each kvp In lSketchEditor.boardPort.getPrefs
                    boardPreferences.put($"{connectionType}.{kvp.Key}", kvp.Value)
                    boardPreferences.put($"upload.port.properties.{kvp.Key}", kvp.Value)
                    Select Case kvp.Key
                        Case "address"
                            boardPreferences.put("upload.port.address", kvp.Value)
                        Case "protocol"
                            boardPreferences.put("upload.port.protocol", kvp.Value)
                        Case "label"
                            boardPreferences.put("upload.port.label", kvp.Value)
                        Case "protocolLabel"
                            boardPreferences.put("upload.port.protocolLabel", kvp.Value)
                        Case "iserial"
                            boardPreferences.put("upload.port.properties.serialNumber", kvp.Value)
                    End Select
                Next

                Try
                    boardPreferences.put("serial.port.iserial", lSketchEditor.boardPort.getPrefs.get("iserial"))
                Catch ex As Exception
                End Try

                Try
                    ' Finally merges the raw port preferences under their own unprefixed keys,
                    ' after all the prefixed copies.
                    boardPreferences.putAll(lSketchEditor.boardPort.getPrefs)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

        ' Order here: project runtime properties, then local board.txt overrides, then
        ' user-selected board options, and the FQBN is computed last from the combined result.
        ApplyProjectRuntimeBoardPropertiesForBuilder(oProject, lSketchEditor, boardPreferences)

        CopyBoardTXTIntoPrefs(showVerboseExtra, skFullName, boardPreferences, lSketchEditor)

        CopyUserSelectedBoardOptionsToBoardPrefs(boardPreferences, oProject, lSketchEditor.ProgramSettings)

        boardPreferences.put("build.fqbn", GetArduinoCLIFQBN(boardPreferences))

        SketchBase.BuildPath = AppSettings.CompilerBuildTempFolderName
        SketchBase.BuildPathCores = AppSettings.CompilerBuildCoresTempFolderName

        Dim p = boardPreferences.ArchitectureName
        ' Stored so the name check at the top can return this editor on the next call.
        buildWrapperProject = oProject
        BuilderWrapper = lSketchEditor
        Return lSketchEditor
    End Function

    ''' <summary>
    ''' Does nothing unless AllowLocalBoardsTXT is set. Otherwise it reads board.txt from the
    ''' sketch's folder and merges all its keys. It then merges subtrees chosen by target_platform,
    ''' build.mcu, build.board and originalid, and finally the same four prefixed with the
    ''' configuration name.
    ''' </summary>
    Private Sub CopyBoardTXTIntoPrefs(showVerboseExtra As Boolean, skFullName As String, boardPreferences As Board, lSketchEditor As Global.Visual.Micro.TorneZaAPI.SketchEditor)
        Dim projectPath As String = Path.GetDirectoryName(skFullName)
        If AppSettings.AllowLocalBoardsTXT Then
            Try
                Dim localizedPath As String = Path.Combine(projectPath, "board.txt")
                If File.Exists(localizedPath) Then
                    If AppSettings.CompilerVerbose And showVerboseExtra Then
                        builderMessage($"Using project build property overrides from {localizedPath}")
                    End If
                    Dim lines As String() = MicroIO.FileWatcherManager.Manager.GetFileContentLines(localizedPath)
                    Dim props As New MCUPreferencesMap()
                    props.load(lines)
                    boardPreferences.putAll(props)

                    'copy extended properties two level above
                    Dim p As MCUPreferencesMap = Nothing
                    ' Subtree keys are read after the full-file merge, so a value that board.txt
                    ' itself sets, such as build.mcu, decides which subtree applies.
                    ' target_platform and originalid are used without the empty check applied to
                    ' build.mcu and build.board.
                    p = props.createSubTree(boardPreferences.get("target_platform"))
                    If p.Count > 0 Then
                        boardPreferences.putAll(p)
                    End If
                    If Not String.IsNullOrEmpty(boardPreferences.get("build.mcu")) Then
                        p = props.createSubTree(boardPreferences.get("build.mcu"))
                        If p.Count > 0 Then
                            boardPreferences.putAll(p)
                        End If
                    End If

                    If Not String.IsNullOrEmpty(boardPreferences.get("build.board")) Then
                        p = props.createSubTree(boardPreferences.get("build.board"))
                        If p.Count > 0 Then
                            boardPreferences.putAll(p)
                        End If
                    End If

                    p = props.createSubTree(boardPreferences.get("originalid"))
                    If p.Count > 0 Then
                        boardPreferences.putAll(p)
                    End If

                    ' The configuration-prefixed subtrees run after the plain ones. With
                    ' configuration Release and build.mcu atmega328p, the prefix is
                    ' "Release.atmega328p".
                    Dim config = lSketchEditor.ConfigurationName
                    'copy extended properties two level above
                    p = props.createSubTree($"{config}." & boardPreferences.get("target_platform"))
                    If p.Count > 0 Then
                        boardPreferences.putAll(p)
                    End If
                    If Not String.IsNullOrEmpty(boardPreferences.get("build.mcu")) Then
                        p = props.createSubTree($"{config}." & boardPreferences.get("build.mcu"))
                        If p.Count > 0 Then
                            boardPreferences.putAll(p)
                        End If
                    End If

                    If Not String.IsNullOrEmpty(boardPreferences.get("build.board")) Then
                        p = props.createSubTree($"{config}." & boardPreferences.get("build.board"))
                        If p.Count > 0 Then
                            boardPreferences.putAll(p)
                        End If
                    End If
                    p = props.createSubTree($"{config}." & boardPreferences.get("originalid"))
                    If p.Count > 0 Then
                        boardPreferences.putAll(p)
                    End If


                End If
            Catch ex As Exception
                ' Any read or parse error stops further merging; keys merged before the failure
                ' stay in the board.
                builderMessage($"Unable to load the local project boards.txt")
            End Try
        End If
    End Sub

End Class
