' Compiles an Arduino sketch project from inside the Visual Studio add-in, with an optional second
' pass that builds a debug-instrumented version. The single method reads project properties and
' add-in settings and writes them into the board preferences and a ProgramSettings object. It
' saves that object as the "Compile" type and reloads it, then runs build followed by compile on a
' SketchCompilerArduino. The release and debug passes share the reloaded settings object. Its
' IsCompiled, CompilerErrors and IncludesDebug flags are saved after each outcome, so the stored
' settings reflect the result. Whether the project uses GDB, whether the runtime debugger is
' enabled and whether tutorial mode is on decide which flags are written and which passes run.
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ProgramConfiguration
Imports System.Environment

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


    ''' <summary>
    ''' oProject is used late-bound as the Visual Studio project; its FileName is read near the end.
    ''' The method returns False if no builder can be created, if the sketch name is empty, if
    ''' clearing the watch macros fails, or if a build or compile step fails, and True otherwise.
    ''' When a runtime debug build is chosen, the release pass is skipped and only the debug pass
    ''' runs.
    ''' </summary>
    Private Function _CompileDo(ByVal oProject As Object, ByVal IsDebugStartCommand As Boolean, ByVal isRebuild As Boolean, Optional UseGdbIfAvailable As Boolean = False) As Boolean
        If IsExpired Then ShowGlobalEventCancelledDialog()
        ' This start time is used only for the duration reported in the final trace message.
        Dim timeNowcompile As DateTime = New DateTime()
        timeNowcompile = System.DateTime.Now

        traceMessage(String.Format("{0}:{1} Compile Started", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
        Dim start As DateTime = DateTime.Now
        ' The shared wrapper is cleared so that the builder created next for oProject replaces any
        ' builder from an earlier compile.
        BuilderWrapper = Nothing
        Dim builderEditor = BuilderWrapperCreate(oProject)

        ' These early exits happen before any preference or setting is written, so nothing from
        ' this run is saved.
        If builderEditor Is Nothing Then Return False


        Dim BuilderSketchName$ = builderEditor.SketchFullName

        If BuilderSketchName = "" Then Return False
        Dim boardPreferences = builderEditor.getBoardPreferences
        Dim prefSettings = builderEditor.ProgramSettings

        Dim IsGdbBuilder As Boolean

        IsGdbBuilder = False

        ' If detecting GDB throws, the exception is ignored and IsGdbBuilder stays False, so the
        ' whole compile is treated as a non-GDB build.
        Try

            IsGdbBuilder = IsGdbProject(oProject, boardPreferences)
        Catch Ex As Exception

        End Try


        ' ***** Setup Preferences pre save ****
        boardPreferences.put("vm.runtime.compile.skip_library_file_if_exists_in_project", IIf(GetSketchAllowLibrarySourceOverride(oProject), "true", "false"))

        ' Board preferences hold these switches as the strings "true" and "false", chosen through
        ' IIf from the project's Boolean properties.
        boardPreferences.put("vm.runtime.compiler.auto_discover_includes", IIf(GetProjectAutoDiscoverIncludes(oProject), "true", "false"))
        boardPreferences.put("vm.runtime.compiler.auto_discover_includes_cache", IIf(GetProjectAutoDiscoverIncludesCache(oProject), "true", "false"))

        ' Configuration name, build-folder mode, upload port and full-compile state are set on the
        ' editor before LoadSketch. This means the loaded sketch, whose BuildPath is saved later,
        ' is created with the current configuration.
        builderEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName

        builderEditor.ConfigurationName = GetSolutionPlatform()
        builderEditor.SerialUploadPortName = GetProjectPort(oProject)
        SetEditorForFullCompile(oProject, builderEditor)
        Dim builderSketch = builderEditor.LoadSketch(BuilderSketchName)

        ' The Board section is emptied here and refilled further down from the selected board, so
        ' keys left over from a previously selected board are not carried into the saved settings.
        prefSettings.Board.RemoveAll()
        Dim CompileForce As String, ReCompileCoreOnSourceMacroChange As String, CompilerOptimise As Boolean
        CompileForce = GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject)
        ReCompileCoreOnSourceMacroChange = GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject)
        CompilerOptimise = CompileForce = "1" Or ReCompileCoreOnSourceMacroChange = "1" ' if forcing recompile on core then optimise is off
        CompilerOptimise = AppSettings.CompilerOptimiseLibs
        prefSettings.SetCompileProperty("ReCompileCoreOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject))
        prefSettings.SetCompileProperty("ReCompileLibsOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject))
        prefSettings.SetCompileProperty("ReCompileLibsOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", oProject))
        prefSettings.SetCompileProperty("ReCompileCoreOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", oProject))
        ' A value other than "0" is forced to "1" unless this is a rebuild. For example, an empty
        ' property becomes "1" on a normal build, "0" stays "0", and on a rebuild the raw property
        ' value is stored unchanged.
        Dim ReCompileIfSourceIsOlder$ = GetProjectStringProperty("VM_ReCompileIfSourceIsNewer", oProject)
        If ReCompileIfSourceIsOlder <> "0" AndAlso Not isRebuild Then
            ReCompileIfSourceIsOlder = "1"
        End If
        prefSettings.SetCompileProperty("ReCompileIfSourceIsNewer", ReCompileIfSourceIsOlder)
        prefSettings.SetCompileProperty("ReCompileCoreOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", oProject))
        prefSettings.SetCompileProperty("ReCompileLibsOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", oProject))

        ' IsDebugStart records whether this compile came from a debug-start command, so the stored
        ' settings show which kind of run produced them.
        If IsDebugStartCommand Then
            prefSettings.SetCompileProperty("IsDebugStart", "1")
        Else
            prefSettings.SetCompileProperty("IsDebugStart", "0")
        End If

        Dim originalProjectDebugPreproc$ = ""

        ' The project's extra preprocessor list and the configuration's list are joined with ";"
        ' only when both are non-empty. For example, "A=1" and "B" give "A=1;B", and "A=1" with ""
        ' stays "A=1".
        Dim PreProcCombined$ = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)
        originalProjectDebugPreproc = prefSettings.GetCompileProperty("ConfigurationAdditionalPreProcessor")
        If PreProcCombined <> "" And originalProjectDebugPreproc <> "" Then
            PreProcCombined += ";"
        End If
        PreProcCombined += originalProjectDebugPreproc

        ' This combined value is stored before the debug constant and the board's debug flags are
        ' appended, so CombinedProjectAdditionalPreProcs never holds them; the full list goes into
        ' AdditionalPreprocessor further down.
        prefSettings.SetCompileProperty("CombinedProjectAdditionalPreProcs", PreProcCombined)
        Dim iDebugLev = prefSettings.GetCompileProperty("ConfigurationDefineDebugConstant")

        Dim intDebugLevel As Integer = 0
        ' TryParse leaves intDebugLevel at 0 for empty or non-numeric text, so no _DEBUG define is
        ' added. A value of "2" appends "_DEBUG=2", turning "A=1;B" into "A=1;B;_DEBUG=2".
        Integer.TryParse(iDebugLev, intDebugLevel)

        If intDebugLevel > 0 Then
            If PreProcCombined <> "" Then
                PreProcCombined += ";"
            End If
            PreProcCombined += "_DEBUG=" + intDebugLevel.ToString()
        End If

        ' These board keys are reset to their defaults on every compile, so values from an earlier
        ' debug run do not persist. vmdebug is raised to "1" further down only for a runtime debug
        ' build.
        boardPreferences.put("build.vm.build.vmdebug", "0")
        boardPreferences.put("build.vm.build.isgdb", "0")

        boardPreferences.put("build.vm.build.optimised", "1")
        ' Flag adjustments for GDB and per-area optimisation are applied only when the compile
        ' comes from a debug-start command. Otherwise the board's extra flags are left as they
        ' are.
        If IsDebugStartCommand Then
            Dim extraFlags$ = boardPreferences.get("build.vm.extra_flags") 'make sure we use whats ever extra flags the compiler files have for optimisation

            ' For a GDB debug build, "-g3 -DVM_DEBUG_GDB" is appended unless the exact marker text
            ' is already present. Otherwise only the exact padded text "   -g3   " is removed, so
            ' the match depends on the surrounding spaces being identical.
            If IsGdbBuilder And IsDebugStartCommand And extraFlags.IndexOf("   -g -DVM_DEBUG_GDB ") = -1 Then

                extraFlags += "   -g3 -DVM_DEBUG_GDB "
            Else

                extraFlags = extraFlags.Replace("   -g3   ", "")
            End If

            If Not boardPreferences.get("vm_disable_opt") = "" Then
            End If

            Dim vmdisableoptProject$
            ' Each vm_disable_opt_* board property is merged to a single flag string. It is used
            ' for its area only when the configuration does not itself ask to disable
            ' optimisation.
            vmdisableoptProject = boardPreferences.getMergeAndToString("vm_disable_opt_project")
            Dim vmdisableoptLibrary$
            vmdisableoptLibrary = boardPreferences.getMergeAndToString("vm_disable_opt_libraries")
            Dim vmdisableoptCore$
            vmdisableoptCore = boardPreferences.getMergeAndToString("vm_disable_opt_core")

            ' -Og is the GCC optimisation level intended for debugging. It is appended to an
            ' area's flags when that area's configuration switch disables optimisation.
            Dim DebugOptimisationFlags = " -Og "
            Dim combinedFlags As String = ""

            Dim CompilerOptimisationDlagCore As Boolean
            ' Core, library and project areas follow the same rule: the configuration's extra
            ' flags plus either -Og or the board's disable-opt string. For example, core flags
            ' "-Wall" with the switch on become "-Wall -Og ", and with it off they become "-Wall"
            ' followed by the merged vm_disable_opt_core text.
            CompilerOptimisationDlagCore = prefSettings.GetCompilePropertyBoolean("ConfigurationOptimizationDisableCore")
            combinedFlags = prefSettings.GetCompileProperty("ConfigurationExtraFlagsCore")
            If CompilerOptimisationDlagCore Then
                combinedFlags += DebugOptimisationFlags
            Else
                combinedFlags += vmdisableoptCore
            End If

            boardPreferences.put("build.vm.extra_flags.core", combinedFlags)

            Dim CompilerOptimisationDlagLibs As Boolean
            CompilerOptimisationDlagLibs = prefSettings.GetCompilePropertyBoolean("ConfigurationOptimizationDisableLibs")
            combinedFlags = prefSettings.GetCompileProperty("ConfigurationExtraFlagsLibs")
            If CompilerOptimisationDlagLibs Then
                combinedFlags += DebugOptimisationFlags
            Else
                combinedFlags += vmdisableoptLibrary
            End If
            boardPreferences.put("build.vm.extra_flags.library", combinedFlags)

            Dim CompilerOptimisationDlagProj As Boolean
            CompilerOptimisationDlagProj = prefSettings.GetCompilePropertyBoolean("ConfigurationOptimizationDisableProject")
            combinedFlags = prefSettings.GetCompileProperty("ConfigurationExtraFlagsProject")
            If CompilerOptimisationDlagProj Then
                combinedFlags += DebugOptimisationFlags
            Else
                combinedFlags += vmdisableoptProject
            End If
            boardPreferences.put("build.vm.extra_flags.project", combinedFlags)

            ' The adjusted extra flags are written back so that ExtraBuildFlags, read from this
            ' key further down, picks up the GDB changes.
            boardPreferences.put("build.vm.extra_flags", extraFlags)

            ' The board's debug build extras are added to the preprocessor list, separated by ";",
            ' not to the compiler flags.
            If Not String.IsNullOrEmpty(boardPreferences.get("vm.debug.build.extra_flags")) Then
                If PreProcCombined <> "" Then
                    PreProcCombined += ";"
                End If
                PreProcCombined += boardPreferences.get("vm.debug.build.extra_flags")
            End If
        End If

        Dim originalProjectDebugAutoGenPrototyping$
        originalProjectDebugAutoGenPrototyping = GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject)
        prefSettings.SetCompileProperty("AutoGeneratePrototypes", originalProjectDebugAutoGenPrototyping)

        ' IsCompiled and CompilerErrors are reset to "0" before building. A saved result from a
        ' previous run therefore cannot survive a compile that stops before setting them again.
        prefSettings.SetCompileProperty("IsGdb", IIf(IsGdbBuilder, "1", "0"))
        prefSettings.SetCompileProperty("IsCompiled", "0")
        prefSettings.SetCompileProperty("CompilerErrors", "0")
        prefSettings.SetCompileProperty("ConfigurationName", builderEditor.ConfigurationName)

        If (builderEditor.BuildFolderBasedOnConfigurationName) Then
            prefSettings.SetCompileProperty("UseConfigurationNameInBuildFolder", "True")
        Else
            prefSettings.SetCompileProperty("UseConfigurationNameInBuildFolder", "False")
        End If

        prefSettings.SetCompileProperty("AdditionalPreprocessor", PreProcCombined)

        prefSettings.SetCompileProperty("ExtraBuildFlags", boardPreferences.get("build.vm.extra_flags"))

        ' DebugEnabled starts as "1" only when the board's debug.tool is "auto". An empty
        ' debug.tool forces "0". An empty tool is switched back to "1" when the configuration
        ' auto-enables the debugger, the command is a debug start, paid menus are supported and
        ' the project is not GDB.
        Dim AutoEnableDebug As Boolean = False
        Dim enableDebugger$ = "0"
        If boardPreferences.get("debug.tool") = "auto" Then
            AutoEnableDebug = True
        End If

        If AutoEnableDebug Then
            enableDebugger = "1"
        End If

        prefSettings.SetDebugProperty("DebugEnabled", enableDebugger)
        ' EnableBreak follows the add-in's default-break setting; a failure to set it is ignored
        ' and does not stop the compile.
        If (Not AppSettings.MicroDebugDefaultBreakPause) Then
            Try
                prefSettings.SetDebugProperty("EnableBreak", "0")
            Catch ex As Exception

            End Try
        Else
            Try
                prefSettings.SetDebugProperty("EnableBreak", "1")
            Catch ex As Exception

            End Try
        End If

        If (boardPreferences.get("debug.tool") = "") Then
            prefSettings.SetDebugProperty("DebugEnabled", "0")
        End If

        If (boardPreferences.get("debug.tool") = "") And DebuggerIsAutoEnabled(builderEditor.ConfigurationName) And IsDebugStartCommand And SketchBase.SupportPaidMenus Then
            If Not IsGdbBuilder Then
                Try
                    prefSettings.SetDebugProperty("DebugEnabled", "1")
                Catch ex As Exception

                End Try
            End If
        End If
        Dim IsRuntimeDebugBuild As Boolean = False
        Dim IsBinaria As Boolean = False

        ' A runtime debug build needs a debug start, paid menu support, and either a non-GDB
        ' project or a stored DebugEnabled of "2". It then requires DebugEnabled to be "1" or "2".
        ' For example, debug.tool "auto" on a non-GDB project gives "1", so both flags become True
        ' and the release pass is skipped.
        If (IsDebugStartCommand And SketchBase.SupportPaidMenus And
                        (Not IsGdbBuilder Or prefSettings.GetDebugProperty("DebugEnabled") = "2")) Then
            If prefSettings.GetDebugProperty("DebugEnabled") = "1" Or prefSettings.GetDebugProperty("DebugEnabled") = "2" Then
                IsRuntimeDebugBuild = True
                IsBinaria = True
            Else
                IsRuntimeDebugBuild = False
            End If
        End If



        ' Marking the board preferences as a vmdebug build happens only after the runtime debug
        ' decision above is final.
        If IsRuntimeDebugBuild Then
            boardPreferences.put("build.vm.build.vmdebug", "1")
        End If

        prefSettings.SetCompileProperty("StopOnError", AppSettings.CompilerStopOnError.ToString())
        prefSettings.SetCompileProperty("OptimiseLibs", AppSettings.CompilerOptimiseLibs)
        prefSettings.SetCompileProperty("OptimiseCore", AppSettings.CompilerOptimiseCore)

        ' The build path is kept both in the compile settings and in the board's vm.last.buildpath
        ' key.
        prefSettings.SetCompileProperty("BuildPath", builderSketch.BuildPath)
        boardPreferences.put("vm.last.buildpath", builderSketch.BuildPath)

        ' Platform and board identity, core and variant paths and the tool paths are written into
        ' the Board and Platform sections. ToXmlAttributes then adds the selected board's own
        ' attributes to the Board section that was emptied earlier.
        prefSettings.SetPlatformProperty("Name", builderEditor.SelectedBoard.Mcuapp.getName)
        prefSettings.SetPlatformProperty("Package", builderEditor.SelectedBoard.TargetPackage.getName)
        prefSettings.SetPlatformProperty("Platform", builderEditor.SelectedBoard.TargetPlatform.getName)
        prefSettings.SetPlatformProperty("Architecture", builderEditor.SelectedBoard.ArchitectureName)

        prefSettings.SetBoardProperty("debug.tool", boardPreferences.get("debug.tool"))

        prefSettings.SetBoardProperty("Name", builderEditor.SelectedBoard.BoardName)
        prefSettings.SetBoardProperty("Description", builderEditor.SelectedBoard.BoardDesc)

        prefSettings.SetBoardProperty("CoreFolder", builderSketch.corePath)
        prefSettings.SetBoardProperty("VariantFullPath", builderSketch.variantPath)
        prefSettings.SetBoardProperty("McuIdePath", builderEditor.SelectedBoard.Mcuapp.IdePath)
        prefSettings.SetBoardProperty("McuSketchBookPath", builderEditor.SelectedBoard.Mcuapp.getSketchbookPath)

        builderEditor.SelectedBoard.ToXmlAttributes(prefSettings.Board)


        traceMessage(String.Format("{0}:{1} Runtime settings saved ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
        Dim showprop = AppSettings.CompilerShowBuildProperties
        ' With the show-properties setting on, the board's original definition is printed to the
        ' compiler pane and verbose build properties are turned on for the build.
        If (showprop) Then
            CompilerOutputWindowPane.OutputString("Board Properties" + Environment.NewLine)

            CompilerOutputWindowPane.OutputString(builderEditor.SelectedBoard.OriginalDefinition() + Environment.NewLine)
            boardPreferences.put("vm.build.verbose_build_properties", "true")
        Else
            boardPreferences.put("vm.build.verbose_build_properties", "false")
        End If

        If (AppSettings.CompilerExportBinaryAuto) Then
            boardPreferences.put("vm.build.export_binary", "true")
        Else
            boardPreferences.put("vm.build.export_binary", "false")
        End If

        ' The web-debugger export switch is written both to the compile settings and to the board
        ' preferences, so either side can read it.
        If (AppSettings.CompilerExportWebDebugger) Then
            prefSettings.SetCompileProperty("ExportWebDebugger", "1")
            boardPreferences.put("vm.build.export_web_debugger", "true")
        Else
            prefSettings.SetCompileProperty("ExportWebDebugger", "0")
            boardPreferences.put("vm.build.export_web_debugger", "false")
        End If

        ' Everything above is saved as the "Compile" type and a fresh ProgramSettings is loaded
        ' from it. From here on, prefSettings refers to the reloaded object, while
        ' builderEditor.ProgramSettings still refers to the one that was saved.
        prefSettings.SaveAsType("Compile")
        'debug will go here when saved
        prefSettings = New ProgramSettings(BuilderSketchName, "Compile")


        ' Throttling is only switched off here when full speed is the default; it is not switched
        ' back on when that setting is off.
        If (AppSettings.MicroDebugDefaultFullSpeedNoThrottle) Then
            Try
                prefSettings.SetDebugProperty("BandWidthThrottleEnabled", "0")
            Catch ex As Exception

            End Try
        End If

        If (AppSettings.MicroDebugDefaultInBreakLiveViewInjectCode) Then
            prefSettings.SetDebugProperty("InBreakLiveView", "1")
        Else
            prefSettings.SetDebugProperty("InBreakLiveView", "0")
        End If

        If (AppSettings.MicroDebugDefaultPerfStats) Then
            prefSettings.SetDebugProperty("PerfStats", "1")
        Else
            prefSettings.SetDebugProperty("PerfStats", "0")
        End If

        ' The release pass runs without debug code. IncludeDebug is changed to "1" only when the
        ' debug pass is prepared.
        prefSettings.SetCompileProperty("IncludeDebug", "0")
        prefSettings.SetCompileProperty("IncludesDebug", "0")

        prefSettings.SetCompileProperty("IsCompiled", "0")
        prefSettings.SetCompileProperty("CompilerErrors", "0")
        prefSettings.SetCompileProperty("SketchName", builderEditor.Sketch.getName)

        Dim debugrp$ = GetProjectStringProperty("debug.remote.portname", oProject)

        Dim debuglp$ = GetProjectStringProperty("debug.local.portname", oProject)
        ' Project port names are copied only when the editor's existing settings have no value for
        ' that port, so a port already stored there is not overwritten.
        If debuglp <> "" And builderEditor.ProgramSettings.GetDebugProperty("LocalPort") = "" Then
            prefSettings.SetDebugProperty("LocalPort", debuglp)
        End If
        If debugrp <> "" And builderEditor.ProgramSettings.GetDebugProperty("RemotePort") = "" Then
            prefSettings.SetDebugProperty("RemotePort", debugrp)
        End If

        Dim debugrs$ = GetProjectStringProperty("debug.remote.portspeed", oProject)

        Dim debuglS$ = GetProjectStringProperty("debug.local.portspeed", oProject)
        If debuglS <> "" And builderEditor.ProgramSettings.GetDebugProperty("LocalPortSpeed") = "" Then
            prefSettings.SetDebugProperty("LocalPortSpeed", debuglS)
        End If
        If debugrs <> "" And builderEditor.ProgramSettings.GetDebugProperty("RemotePortSpeed") = "" Then
            prefSettings.SetDebugProperty("RemotePortSpeed", debugrs)
        End If

        ' Pin and free-memory reporting are only turned on here, never off. Free memory is also
        ' skipped when the board declares ide.support.debug.free_memory as "false".
        If GetProjectStringProperty("debug.view.DigitalPins", oProject) = "1" Then
            prefSettings.SetDebugProperty("AutoReportDigitalPins", "1")
        End If

        If GetProjectStringProperty("debug.view.AnalogPins", oProject) = "1" Then
            prefSettings.SetDebugProperty("AutoReportAnalogPins", "1")
        End If
        If (builderEditor.boardPreferences.get("ide.support.debug.free_memory") <> "false") Then
            If GetProjectStringProperty("debug.view.FreeMemory", oProject) = "1" Then
                prefSettings.SetDebugProperty("AutoReportFreeMemory", "1")
            End If
        End If

        'remove console watch preserved variables
        Try
            ' If clearing the preserved watch macros throws, the method returns False before this
            ' reloaded object is saved. The "Compile" settings saved earlier remain on disk.
            prefSettings.VCCodeMacros.RemoveAll()
        Catch ex As Exception
            Return False
        End Try
        prefSettings.Save()

        traceMessage(String.Format("{0}:{1} Compile settings saved ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))


        ' *** DO RELEASE COMPILE AS SOON AS POSSIBLE ***
        builderSketch.ProgramSettings = prefSettings
        ' A rebuild cleans the sketch's build output before the build starts, so nothing from the
        ' previous build is reused.
        If isRebuild Then
            builderSketch.buildClean(False)

        End If

        ' When paid menus are not supported, a purchase notice is written to the build output
        ' before compiling.
        If Not SketchBase.SupportPaidMenus Then
            builderMessage("Sketch Forge. CTRL+click for secure purchase https://www.sketchforge.example/page/shop.aspx")
        End If

        ' The release pass runs only when no runtime debug build was chosen. A runtime debug build
        ' goes straight to the debug pass below.
        If Not IsBinaria Then
            builderMessage("")
            Dim dDescripcion$ = "Compiling '" & builderEditor.Sketch.getName & "' for '" & builderEditor.SelectedBoard.BoardDesc & "'"
            Dim debugTool$ = builderEditor.SelectedBoard.get("debug.tool")
            ' A debug.tool value other than the listed special values is used as a board key, and
            ' that key's value is printed as the debugger name. This happens only with verbose
            ' messages or verbose upload, and lookup errors are ignored.
            If debugTool <> "" And debugTool <> "auto" And debugTool <> "no_debug" And debugTool <> "dbg_external" Then
                Try
                    Dim strDebugger$ = builderEditor.SelectedBoard.get(debugTool)

                    If strDebugger <> "" AndAlso (builderEditor.VerboseMessages Or builderEditor.VerboseUpload) Then
                        builderMessage("Debugger: " + strDebugger)
                    End If
                Catch ex As Exception

                End Try

            End If

            builderMessage(dDescripcion)

            If AppSettings.CompilerVerbose Or (AppSettings.CompilerShowBuildFolder) Then
                builderFolderMessage("Build Folder: " & builderSketch.BuildPath, builderSketch.BuildPath)
            End If

            ' build(True) prepares the sketch before the compiler runs. A build failure stores
            ' CompilerErrors "1" and saves it before returning False.
            If Not builderSketch.build(True) Then
                If builderSketch.FullVersionRequiredWarning Then
                    builderMessage("The full version of Sketch Forge is required to use local libraries.")
                    builderMessage("Please buy and support this software or move the libraries to your 'Arduino sketchbook\libraries' folder (then click Rescan on the Micro Explorer or ReStart)")
                End If
                builderMessage("Build Failed")
                prefSettings.SetCompileProperty("CompilerErrors", "1")
                prefSettings.Save()
                Return False
            Else
                traceMessage(String.Format("{0}:{1} Release build complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
                ' IntelliSense is refreshed from the built sketch before compiling, and again
                ' after a successful compile.
                RefreshIntellisenseOfSketch(oProject, builderSketch)
                IsBusyBuilding = True
                Try
                    ' A missing board preference set ends the compile with False; an exception
                    ' while checking it is ignored and compiling continues.
                    If builderEditor.getBoardPreferences Is Nothing Then Return False
                Catch ex As Exception
                End Try
                traceMessage(String.Format("{0}:{1} Sketch intellisense force refresh complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

                ' The summary prints how many headers, prototypes and imports the sketch
                ' preprocessor recorded. It appears only with verbose output.
                If builderSketch.pdePreProcessor IsNot Nothing AndAlso AppSettings.CompilerVerbose Then
                    CompilerOutputWindowPane.OutputString("Summary: Header=" + builderSketch.pdePreProcessor.headerCount.ToString() + " Prototypes=" + builderSketch.pdePreProcessor.prototypeCount.ToString() + " Imports=" + builderSketch.pdePreProcessor.programImports.Count.ToString & Environment.NewLine)
                End If

                ' Each pass gets its own compiler, which uses the reloaded settings through
                ' ProgramSettingsOverride. It takes stop-on-error and the skip-existing core and
                ' library options from the add-in settings.
                Dim builder As SketchCompilerArduino

                builder = New SketchCompilerArduino()

                builder.ProgramSettingsOverride = prefSettings
                traceMessage(String.Format("{0}:{1} Arduino compiler created ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
                builder.StopOnError = AppSettings.CompilerStopOnError
                builder.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs

                builder.SkipExistingCore = AppSettings.CompilerOptimiseCore

                ' The last argument is False for this release compile and True for the debug
                ' compile further down.
                If builder.compile(builderSketch, builderSketch.getName, AppSettings.CompilerVerbose, False) Then
                    Try
                        RefreshIntellisenseOfSketch(oProject, builderSketch)
                        builderSketch.IncludePathsHaveChanged = False
                    Catch ex As Exception

                    End Try
                    traceMessage(String.Format("{0}:{1} Release compile completed ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))


                    If Not IsRuntimeDebugBuild Then
                        Try
                            ' Output is copied to the intermediate output path only when that path
                            ' is set and differs from the project's folder. Any error in the copy
                            ' is ignored, so it cannot fail a compile that has already succeeded.
                            Dim newFolder As Object = boardPreferences.get("vm.runtime.build.intermediate_output_path")
                            If Not String.IsNullOrEmpty(newFolder) Then
                                Dim oDirInfo As New System.IO.DirectoryInfo(newFolder)

                                If Not String.IsNullOrEmpty(oDirInfo.FullName) And oDirInfo.FullName <> System.IO.Path.GetDirectoryName(oProject.FileName) Then
                                    builderSketch.CopyOutputToFinalBuildFolder(oDirInfo)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        ' A successful release compile stores IsCompiled "1" with no errors and no
                        ' debug code, then returns True.
                        prefSettings.SetCompileProperty("IncludesDebug", "0")
                        prefSettings.SetCompileProperty("IsCompiled", "1")
                        prefSettings.SetCompileProperty("CompilerErrors", "0")

                        prefSettings.Save()
                        traceMessage(String.Format("{0}:{1} Exiting release compilation ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
                        Return True
                    End If
                Else
                    ' A failed release compile records the errors and the sketch name before
                    ' returning False. Failure to show the message is ignored.
                    prefSettings.SetCompileProperty("IncludesDebug", "0")
                    prefSettings.SetCompileProperty("IsCompiled", "0")
                    prefSettings.SetCompileProperty("CompilerErrors", "1")
                    prefSettings.SetCompileProperty("SketchName", builderEditor.Sketch.getName)
                    prefSettings.Save()
                    Try
                        compilerMessage("Build failed for project '" + builderEditor.Sketch.getName + "'")
                    Catch ex As Exception

                    End Try
                    Return False
                End If

            End If

        End If



        ' *** DO DEBUG COMPILE as SOON AS POSSIBLE  (MAY NOT BE COMPILING THIS TIME)


        If IsRuntimeDebugBuild Then
            ' When no remote debug port is set, the transport is chosen from the upload port. This
            ' applies only when the transport is empty, "HardwareSerial" or "Auto", and the port
            ' is not a "\\.\" device path. A port name with a dot past its first character, such
            ' as a network host name, becomes "Bridge" if the board uploads over ssh and "Udp"
            ' otherwise. A name such as "COM3" leaves the transport unchanged.
            If String.IsNullOrEmpty(prefSettings.GetDebugProperty("RemotePort")) And builderEditor.SerialUploadPortName <> "" Then
                Dim dedug = prefSettings.GetDebugProperty("RemotePortTransport")
                If (String.IsNullOrEmpty(dedug) Or dedug = "HardwareSerial" Or dedug = "Auto") AndAlso builderEditor.SerialUploadPortName.IndexOf("\\.\") = -1 Then
                    If builderEditor.SerialUploadPortName.IndexOf(".") > 0 And builderEditor.SelectedBoard.get("upload.via_ssh") = "true" Then
                        prefSettings.SetDebugProperty("RemotePortTransport", "Bridge")
                    End If
                    If (builderEditor.SerialUploadPortName.IndexOf(".") > 0 And builderEditor.SelectedBoard.get("upload.via_ssh") <> "true") Then
                        prefSettings.SetDebugProperty("RemotePortTransport", "Udp")
                    End If
                End If
            End If
            traceMessage(String.Format("{0}:{1} Debug build begin ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
            Try


                ' A demonstration tracepoint is created only when auto trace point, tutorial mode
                ' and auto-enable are all on, the solution has no breakpoints and the project is
                ' not GDB. Any exception in this block is caught and ignored.
                If AppSettings.DebuggerAutoCreateTracePoint And AppSettings.MicroTutorialMode And AppSettings.DebuggerAutoEnable Then
                    Dim debug As Debugger = _applicationObject.Debugger
                    Dim debug2 As Debugger2 = debug
                    If debug2.Breakpoints.Count = 0 And Not IsGdbBuilder Then
                        Dim sLines As String()
                        sLines = IO.File.ReadAllLines(BuilderSketchName)
                        Dim LoopBreakPointLine = -1
                        Dim lineno = 0
                        For Each line As String In sLines
                            If line.Replace(" ", "").Replace(vbTab, "").IndexOf("voidloop(") = 0 Then
                                LoopBreakPointLine = lineno + 1
                                Exit For
                            End If
                            lineno += 1
                        Next

                        If (LoopBreakPointLine > -1) Then
                            Dim bdc = AppSettings.DebuggerAutoCreateHitCounterEnabled
                            Dim bdc_freq = AppSettings.DebuggerAutoCreateHitCountFrequency

                            ' A hit-count frequency of 0 is replaced by 250, so a hit counter is
                            ' never added with a zero count.
                            If (bdc_freq = 0) Then
                                bdc_freq = 250
                            End If

                            Dim bp2 As EnvDTE.Breakpoints
                            If (AppSettings.DebuggerAutoCreateTracePointConditionEnabled) Then
                                Dim bdce = AppSettings.DebuggerAutoCreateTracePointConditionalExpression
                                If (String.IsNullOrEmpty(bdce)) Then

                                    ' Without a configured condition, one is built from the
                                    ' board's millis debug expression, joined as two comparisons
                                    ' with "||".
                                    bdce = String.Format("{0}>0 || {0}>1", builderEditor.getBoardPreferences().DbgStr_Millis)

                                End If
                                If (Not bdc) Then
                                    ' With the hit counter on, the breakpoint fires on every
                                    ' multiple of bdc_freq hits. Otherwise it has no hit count. In
                                    ' both cases the condition, when present, is evaluated as
                                    ' "when true".
                                    bp2 = debug2.Breakpoints.Add("", BuilderSketchName, CType(LoopBreakPointLine, Integer), 1, bdce, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    bp2 = debug2.Breakpoints.Add("", BuilderSketchName, CType(LoopBreakPointLine, Integer), 1, bdce, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", bdc_freq, dbgHitCountType.dbgHitCountTypeMultiple)
                                End If
                            Else
                                If (Not bdc) Then
                                    bp2 = debug2.Breakpoints.Add("", BuilderSketchName, CType(LoopBreakPointLine, Integer), 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    bp2 = debug2.Breakpoints.Add("", BuilderSketchName, CType(LoopBreakPointLine, Integer), 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", bdc_freq, dbgHitCountType.dbgHitCountTypeMultiple)
                                End If
                            End If

                            ' Item(1) takes the first breakpoint in the collection returned by Add
                            ' and uses it as the tracepoint to configure.
                            Dim b2 As Breakpoint2 = bp2.Item(1)
                            If AppSettings.DebuggerAutoCreateTracePointMessageEnabled Then
                                Dim msA = AppSettings.DebuggerAutoCreateTracePointMessage
                                If (String.IsNullOrEmpty(msA)) Then
                                    msA = "  Millis is currently {" + builderEditor.getBoardPreferences().DbgStr_Millis + "}." + vbCrLf +
                                    "    This tutorial debug trace point prints a message every 250ms" + vbCrLf +
                                    "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." + vbCrLf +
                                    "    To stop debug, click stop debugging or close/stop the serial monitor." + vbCrLf +
                                    "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." + vbCrLf +
                                    "    This breakpoint exists at the start of the loop() function, where you see a red dot." + vbCrLf +
                                    "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" + vbCrLf +
                                    "    This breakpoint is automatically set by Sketch Forge to demonstrate the Arduino debugger." + vbCrLf +
                                    "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." + vbCrLf +
                                    "    Read more about the Sketch Forge debugger at https://www.sketchforge.example/page/Debugging-for-Arduino.aspx" + vbCrLf +
                                    "    Take some time to learn about debugging, it’s worth it!" + vbCrLf +
                                    "    To switch the demo breakpoint and other tips off, deselect Sketch Forge>General>Tutorial Mode." + vbCrLf +
                                    "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'"
                                End If

                                ' Setting a message and turning BreakWhenHit off makes the
                                ' breakpoint print its message without pausing.
                                b2.Message = msA
                                b2.BreakWhenHit = False
                            End If
                        End If


                        ' These notes and the two-second pause are shown whenever the solution had
                        ' no breakpoints, even if no loop line was found and no breakpoint was
                        ' created.
                        builderMessage("-")
                        builderMessage("An example debugger breakpoint has been created.")
                        builderMessage("To switch the demo breakpoint off, deselect Sketch Forge>General>Tutorial Mode.")
                        Threading.Thread.Sleep(2000)
                    End If
                End If
            Catch
            End Try
            If DebuggerIsAutoEnabled(builderEditor.ConfigurationName) And Not AutoEnableDebug And AppSettings.MicroTutorialMode Then

            End If
            ' Breakpoints are read into prefSettings before it is saved, so the debug sketch
            ' loaded next is built with them.
            AddInSketchDebugInfo.GetSketchBreakPoints(_applicationObject, prefSettings, oProject)

            traceMessage(String.Format("{0}:{1} Breakpoints loaded ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            'load the debug sketch
            prefSettings.SetCompileProperty("IncludeDebug", "1")
            If (IsGdbBuilder) Then
                prefSettings.SetDebugProperty("IsGdb", "1")
            Else
                prefSettings.SetDebugProperty("IsGdb", "0")
            End If
            prefSettings.Save()
            ' The debug sketch is loaded with the saved settings, whose IncludeDebug is now "1".
            ' It may therefore have its own build path, which the build folder message reports.
            Dim builderSketchDebug = builderEditor.LoadSketch(BuilderSketchName, prefSettings)

            traceMessage(String.Format("{0}:{1} Loaded debug sketch builder ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
            builderMessage("")
            builderMessage("Compiling debug version of '" + builderEditor.Sketch.getName + "' for '" & builderEditor.SelectedBoard.BoardDesc & "'")
            If AppSettings.CompilerVerbose Or (AppSettings.CompilerShowBuildFolder) Then
                builderFolderMessage("Build Folder: " & builderSketchDebug.BuildPath, builderSketchDebug.BuildPath)
            End If

            ' The editor is switched to the reloaded settings only at this point. Earlier checks
            ' on the editor's settings, such as the port checks, saw the object that was saved
            ' before the reload.
            builderEditor.ProgramSettings = prefSettings


            ' A debug build failure stores CompilerErrors "1" and saves it before returning False.
            If Not builderSketchDebug.build(True) Then
                If builderSketch.FullVersionRequiredWarning Then
                    builderMessage("The full version of Sketch Forge is required to use local libraries.")
                    builderMessage("Please buy and support this software or move the libraries to your 'Arduino sketchbook\libraries' folder (then click Rescan on the Micro Explorer or ReStart)")

                End If
                builderMessage("Debug build Failed")
                prefSettings.SetCompileProperty("CompilerErrors", "1")
                prefSettings.Save()
                Return False
            End If
            traceMessage(String.Format("{0}:{1} Build debug sketch complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))


            Dim builderDebug As SketchCompilerArduino

            builderDebug = New SketchCompilerArduino()

            builderDebug.ProgramSettingsOverride = prefSettings
            traceMessage(String.Format("{0}:{1} Created debug arduino sketch compiler ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            builderDebug.StopOnError = AppSettings.CompilerStopOnError
            builderDebug.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
            builderDebug.SkipExistingCore = AppSettings.CompilerOptimiseCore
            Dim strDebugError$ = ""
            ' Debugger extensions are reloaded just before the debug compile; any error text goes
            ' into strDebugError and is not checked here.
            ReloadDebuggerExtensions(strDebugError)
            traceMessage(String.Format("{0}:{1} Loaded debugger extensions ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            ' A failed debug compile records errors, no debug code and not compiled, then returns
            ' False. Failure to show the message is ignored.
            If builderDebug.compile(builderSketchDebug, builderSketchDebug.getName, AppSettings.CompilerVerbose, True) = False Then
                prefSettings.SetCompileProperty("IncludesDebug", "0")
                prefSettings.SetCompileProperty("CompilerErrors", "1")
                prefSettings.SetCompileProperty("IsCompiled", "0")

                prefSettings.Save()
                Try
                    compilerMessage("Debug build failed for project '" + builderEditor.Sketch.getName + "'")
                Catch ex As Exception

                End Try
                Return False
            End If
            traceMessage(String.Format("{0}:{1} Debug compilation complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

            ' A successful debug compile marks the settings as compiled with debug code, before
            ' IntelliSense refresh and the output copy, whose failures are ignored.
            prefSettings.SetCompileProperty("IncludesDebug", "1")
            prefSettings.SetCompileProperty("IsCompiled", "1")
            prefSettings.SetCompileProperty("CompilerErrors", "0")
            prefSettings.Save()
            Try
                RefreshIntellisenseOfSketch(oProject, builderSketch)
                builderSketchDebug.IncludePathsHaveChanged = False
            Catch ex As Exception

            End Try
            Try
                Dim newFolder As Object = boardPreferences.get("vm.runtime.build.intermediate_output_path")
                If Not String.IsNullOrEmpty(newFolder) Then
                    Dim FinalBuildOutput As New System.IO.DirectoryInfo(newFolder)

                    ' As in the release pass, debug output is copied only when the intermediate
                    ' output path is set and differs from the project's folder.
                    If Not String.IsNullOrEmpty(FinalBuildOutput.FullName) And FinalBuildOutput.FullName <> System.IO.Path.GetDirectoryName(oProject.FileName) Then
                        builderSketchDebug.CopyOutputToFinalBuildFolder(FinalBuildOutput)

                    End If
                End If

            Catch ex As Exception

            End Try

        Else
            ' With no debug pass, IncludesDebug is cleared. IsCompiled is set only when IsBinaria
            ' is True, and otherwise keeps the "0" written earlier.
            prefSettings.SetCompileProperty("IncludesDebug", "0")
            If IsBinaria Then
                prefSettings.SetCompileProperty("IsCompiled", "1")
            End If
            prefSettings.SetCompileProperty("CompilerErrors", "0")
            prefSettings.Save()
        End If

        ' The duration is measured from the start time taken when the method began, so the trace
        ' message reports the whole compile, both passes included.
        Dim ts As System.TimeSpan = New TimeSpan()
        ts = System.DateTime.Now - timeNowcompile
        traceMessage(String.Format("{0}:{1} Compile Process Complete, Duration = {2} seconds ", System.DateTime.Now.Minute.ToString(), System.DateTime.Now.Second.ToString(), ts.TotalSeconds.ToString()))
        ' This point is reached after a successful debug pass, or through the branch without a
        ' debug pass.
        Return True
    End Function


End Class
