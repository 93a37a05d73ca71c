' Compiles the sketch of a late-bound project through one or two passes and records each outcome
' in the program settings. A sketch editor is created, and its board preferences (bd) and
' ProgramSettings (ps) are filled with compile, debug, platform and board properties. The settings
' are saved as the "Compile" type and reloaded into a fresh ps, which is attached to the sketch
' builder. Without a debug compile, the builder prepares the sketch, a SketchCompilerArduino
' compiles it on a worker task, and the method returns. With a debug compile, the method may add a
' demo tracepoint, collects breakpoints, and then builds and compiles a second builder in debug
' mode. The ps keys IsCompiled, CompilerErrors and IncludesDebug carry the result of each pass.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.TorneZaAPI.debug
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.TorneZaAPI.AddInAppExtensions
Imports VisualMicro
Imports Microsoft
Imports System.Runtime.InteropServices

Imports Newtonsoft.Json

Imports EnvDTE90a
Imports System.ComponentModel.Design
Imports System.IO
Imports Visual.Micro.McuUtils.osBasics
Imports Visual.Micro.TorneZaAPI
Imports vMicroProjectConvertToLinux
Imports System.Threading
Imports Visual.Micro.Utils
Imports Task = System.Threading.Tasks.Task
Imports System.Threading.Tasks
Imports Visual.Micro.McuUtils
Imports Visual.Micro.Visual.Studio.Arduino.Extensions
Imports Visual.Micro.TorneZaAPI.Project
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Utils.Common.Mapper
Imports Visual.Micro.Debugger.Data.Extensions
Imports Visual.Micro.Processing
Imports Visual.Micro.Processing.Commands
Imports Visual.Micro.TorneZaAPI.BoardSupport
Imports Visual.Micro.TorneZaAPI.Intellisense
Imports Visual.Micro.TorneZaAPI.TargetPackage


Partial Public Class AddInApp
	Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
	Implements IdeMessageConsumer
	Implements System.Windows.Forms.IWin32Window

	''' <summary>
	''' Returns False when no editor can be created, the sketch name is empty, clearing the code
	''' macros throws, or a build or compile step fails; otherwise it returns True. oProject is used
	''' late-bound (Option Strict Off), for example oProject.FileName when copying output.
	''' </summary>
	Private Function _CompileDo(ByVal oProject As Object, ByVal IsDebugStartCommand As Boolean, ByVal isRebuild As Boolean, Optional ByVal UseGdbIfAvailable As Boolean = False) As Boolean
		' When IsExpired is set, the cancelled dialog is shown, but execution continues into the
		' compile below.
		If IsExpired Then
			ShowGlobalEventCancelledDialog()
		End If
		Dim start As DateTime = New DateTime()
		' start is the reference point for the total duration traced at the end of the debug path.
		start = DateTime.Now
		Dim elapsed As DateTime = DateTime.Now
		' Clears BuilderWrapper so that BuilderWrapperCreate builds a new one for oProject instead
		' of reusing one left by an earlier compile.
		BuilderWrapper = Nothing
		Dim mSketchEditor As Global.Visual.Micro.TorneZaAPI.SketchEditor = BuilderWrapperCreate(oProject, True)
		If mSketchEditor Is Nothing Then
			Return False
		End If
		' Preferences holds the sketch's full file name. It is passed to LoadSketch, used to
		' construct the fresh ProgramSettings, and read line by line for the demo breakpoint; an
		' empty name leaves nothing to build.
		Dim Preferences As String = mSketchEditor.SketchFullName
		If (Preferences = "") Then
			Return False
		End If

		Dim bd As Global.Visual.Micro.TorneZaAPI.Board
		' bd is written with build.* and vm.* keys throughout this method, and several of them
		' (debug.tool, build.vm.extra_flags, vm.runtime.build.intermediate_output_path) are read
		' back from it later.
		bd = mSketchEditor.getBoardPreferences

		If SketchEditor.IsLinuxProject Then
			' The Linux-project flag is stored as the string "true" or "false" rather than as a
			' Boolean.
			bd.Add("vm.settings.IsLinuxProject", "true")
		Else
			bd.Add("vm.settings.IsLinuxProject", "false")
		End If

		Dim ps As ProgramSettings
		ps = mSketchEditor.ProgramSettings

		Dim IsGdb As Boolean = False
		Try
			' If IsGdbProject throws, IsGdb stays False, so a failed detection falls through to
			' the non-gdb branches below.
			IsGdb = IsGdbProject(oProject, bd)
		Catch ex As System.Exception

		End Try

		' The build folder rule, configuration name and upload port are set on the editor before
		' LoadSketch, so the builder it returns is created with them.
		mSketchEditor.BuildFolderBasedOnConfigurationName = AppSettings.BuildFolderBasedOnConfigurationName
		mSketchEditor.ConfigurationName = GetSolutionPlatform()
		mSketchEditor.SerialUploadPortName = GetProjectPort(oProject)
		SetEditorForFullCompile(oProject, mSketchEditor)
		' builder is the release-pass builder; BuildPath, corePath and variantPath are taken from
		' it below.
		Dim builder As SketchBuilder = mSketchEditor.LoadSketch(Preferences)

		Dim addProjMacros, addAutoGenECS As String

		' Empties ps.Board; it is filled again from SelectedBoard.ToXmlAttributes further down, so
		' board attributes from an earlier compile do not remain.
		ps.Board.RemoveAll()

		Dim reCompileLibsOnSourceMacroChange As String = GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject)
		Dim reCompileCoreOnSourceMacroChange As String = GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject)

		Dim compilerOptimiseLibs As Boolean = AppSettings.CompilerOptimiseLibs
		'these project level properties will override any other setting from a settings file and is best set from the property page.
		ps.SetCompileProperty("ReCompileCoreOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject))
		ps.SetCompileProperty("ReCompileLibsOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject))

		ps.SetCompileProperty("ReCompileLibsOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", oProject))
		ps.SetCompileProperty("ReCompileCoreOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", oProject))

		Dim ReCompileIfSourceIsNewer As String = GetProjectStringProperty("VM_ReCompileIfSourceIsNewer", oProject)
		' Any project value other than "0" becomes "1" on a normal build, and a rebuild keeps the
		' project value. Example: "" with isRebuild False gives "1", "0" stays "0", and "" with
		' isRebuild True stays "".
		If (ReCompileIfSourceIsNewer <> "0") Then
			If (isRebuild = False) Then
				'forced to auto detect - unless user turned it off, or this is a build after clean command
				ReCompileIfSourceIsNewer = "1"
			End If
		End If
		ps.SetCompileProperty("ReCompileIfSourceIsNewer", ReCompileIfSourceIsNewer)

		ps.SetCompileProperty("ReCompileCoreOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", oProject))
		ps.SetCompileProperty("ReCompileLibsOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", oProject))

		' IsDebugStart records the kind of command as "1" or "0" for later build steps.
		If IsDebugStartCommand Then
			ps.SetCompileProperty("IsDebugStart", "1")
		Else
			ps.SetCompileProperty("IsDebugStart", "0")
		End If

		addProjMacros = ""
		addAutoGenECS = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)
		addProjMacros = ps.GetCompileProperty("ConfigurationAdditionalPreProcessor")

		' A ";" is placed between the two lists only when both are non-empty. Example: "A=1" and
		' "B" give "A=1;B"; "" and "B" give "B".
		If ((addAutoGenECS <> "") And (addProjMacros <> "")) Then
			addAutoGenECS = addAutoGenECS & ";"
		End If
		addAutoGenECS = addAutoGenECS & addProjMacros
		ps.SetCompileProperty("CombinedProjectAdditionalPreProcs", addAutoGenECS)

		' A debug-constant value that is not numeric, or is 0 or less, leaves gen at 0 and adds
		' nothing. "2" appends "_DEBUG=2", for example "A=1;B;_DEBUG=2". This change lands in
		' AdditionalPreprocessor, not in CombinedProjectAdditionalPreProcs, which is already set.
		Dim ca As String = ps.GetCompileProperty("ConfigurationDefineDebugConstant")
		Dim gen As Integer = 0
		Integer.TryParse(ca, gen)
		If gen > 0 Then
			If (addAutoGenECS <> "") Then
				addAutoGenECS = addAutoGenECS & ";"
			End If
			addAutoGenECS += "_DEBUG=" + gen.ToString

		End If

		' Both flags are reset to "0" on every compile; vmdebug is raised to "1" further down only
		' for a background debug compile.
		bd.put("build.vm.build.vmdebug", "0")
		bd.put("build.vm.build.isgdb", "0")

		Dim extraFlags As String
		' extraFlags must come back from bd.get as a non-null string, because IndexOf and Replace
		' are called on it below.
		bd.put("build.vm.build.optimised", "1")
		extraFlags = bd.get("build.vm.extra_flags")

		' A gdb debug start gets "-g3" unless " -g " is already present or ignore_gdb_extra_flags
		' is "1". -DVM_DEBUG_GDB is appended only once. The matches include the surrounding
		' spaces, so a token with no space before it is not found.
		If IsDebugStartCommand And IsGdb Then
			If (extraFlags.IndexOf(" -g ") = -1) And (bd.get("build.vm.ignore_gdb_extra_flags") <> "1") Then
				extraFlags += "   -g3  "
			End If
			If extraFlags.IndexOf(" -DVM_DEBUG_GDB ") = -1 Then
				extraFlags += " -DVM_DEBUG_GDB "
			End If
		Else
			' Outside a gdb debug start, the padded -g3 token is removed from the local copy of
			' the flags.
			extraFlags = extraFlags.Replace("   -g3   ", "")
		End If

		' This block runs only on a debug start. It builds separate extra flags for core,
		' libraries and project, and stores the final extraFlags back in bd.
		If IsDebugStartCommand Then
			Dim vm_disable_opt As String = bd.get("vm_disable_opt")
			Dim test As Boolean = (vm_disable_opt <> "")
			' getMergeAndToString reads the scope-specific optimisation values; an empty result
			' lets the gdb rule below choose the debug flags.
			Dim vm_disable_opt_project As String = bd.getMergeAndToString("vm_disable_opt_project")
			Dim vm_disable_opt_libraries As String = bd.getMergeAndToString("vm_disable_opt_libraries")
			Dim vm_disable_opt_core As String = bd.getMergeAndToString("vm_disable_opt_core")
			Dim ide_compiler_flags_debug As String = bd.getMergeAndToString("ide.compiler_flags_debug")
			' When the board defines no ide.compiler_flags_debug, " -Og " is used.
			If bd.ContainsKey("ide.compiler_flags_debug") = False Then
				ide_compiler_flags_debug = " -Og "
			End If

			' The debug flags are padded with spaces so they stay separate tokens when appended to
			' the custom flags. For example "-O0" becomes " -O0 ", and an empty value stays empty.
			If ide_compiler_flags_debug.StartsWith(" ") = False And ide_compiler_flags_debug.Length > 0 Then
				ide_compiler_flags_debug = " " & ide_compiler_flags_debug
			End If
			If ide_compiler_flags_debug.EndsWith(" ") = False And ide_compiler_flags_debug.Length > 0 Then
				ide_compiler_flags_debug = ide_compiler_flags_debug & " "
			End If

			Dim extraflagsCustom As String = ""

			Dim ConfigurationOptimizationDisableCore As Boolean = ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableCore")
			extraflagsCustom = ps.GetCompileProperty("ConfigurationExtraFlagsCore")
			' The debug flags are used when the project disables core optimisation, or on a gdb
			' debug start where vm_disable_opt_core is empty; otherwise vm_disable_opt_core is
			' appended. Example: "-Wall", IsGdb True and an empty core value give "-Wall -Og ".
			If ConfigurationOptimizationDisableCore Or (IsGdb And IsDebugStartCommand And vm_disable_opt_core = "") Then
				extraflagsCustom = extraflagsCustom & ide_compiler_flags_debug
			Else
				extraflagsCustom = extraflagsCustom & vm_disable_opt_core
			End If
			bd.put("build.vm.extra_flags.core", extraflagsCustom)

			Dim ConfigurationOptimizationDisableLibs As Boolean = ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableLibs")
			extraflagsCustom = ps.GetCompileProperty("ConfigurationExtraFlagsLibs")
			' Same rule for libraries, using ConfigurationOptimizationDisableLibs and
			' vm_disable_opt_libraries.
			If ConfigurationOptimizationDisableLibs Or (IsGdb And IsDebugStartCommand And vm_disable_opt_libraries = "") Then
				extraflagsCustom = extraflagsCustom & ide_compiler_flags_debug
			Else
				extraflagsCustom = extraflagsCustom & vm_disable_opt_libraries
			End If
			bd.put("build.vm.extra_flags.library", extraflagsCustom)

			Dim ConfigurationOptimizationDisableProject As Boolean = ps.GetCompilePropertyBoolean("ConfigurationOptimizationDisableProject")
			extraflagsCustom = ps.GetCompileProperty("ConfigurationExtraFlagsProject")
			' Same rule for the project's own sources, using
			' ConfigurationOptimizationDisableProject and vm_disable_opt_project.
			If ConfigurationOptimizationDisableProject Or (IsGdb And IsDebugStartCommand And vm_disable_opt_project = "") Then
				extraflagsCustom = extraflagsCustom & ide_compiler_flags_debug
			Else
				extraflagsCustom = extraflagsCustom & vm_disable_opt_project
			End If
			bd.put("build.vm.extra_flags.project", extraflagsCustom)

			' Only this branch writes extraFlags back to bd, so ExtraBuildFlags below reflects the
			' gdb additions only on a debug start.
			bd.put("build.vm.extra_flags", extraFlags)

			'this fix c++ generic object code size bloat caused by the gcc compiler version
			'this addresses a delivered (bloat fix) solution that has relocated the bloat to the sketch folder from the core folder thereby increasing size of the sketch and precipitating link errors.
			Try
				' Applies only when the compiler path names the arm-none-eabi gcc toolchain with
				' the "7-2017q4" marker. The two -I paths keep the {runtime.tools...} placeholder
				' for later expansion by the recipe.
				Dim compilerPath = bd.getMergeAndToString("compiler.path")
				If (compilerPath.Contains("7-2017q4") And compilerPath.Contains("arm-none-eabi-gcc")) Then
					Dim compilerLibsPath As String
					compilerLibsPath = "-I""{runtime.tools.arm-none-eabi-gcc.path}/arm-none-eabi/include/c++/7.2.1"" -I""{runtime.tools.arm-none-eabi-gcc.path}/arm-none-eabi/include/c++/7.2.1/arm-none-eabi"""
					' The include paths are appended for each of the C, C++ and assembler recipes
					' whose pattern contains -iprefix. Any exception, such as a missing recipe
					' key, is ignored so the compile goes on.
					If (bd.get("recipe.c.o.pattern").Contains("-iprefix")) Then
						Dim extraflagscpp As String
						extraflagscpp = bd.get("compiler.c.extra_flags")
						bd.put("compiler.c.extra_flags", String.Format("{0} {1}", extraflagscpp, compilerLibsPath))
					End If
					If (bd.get("recipe.cpp.o.pattern").Contains("-iprefix")) Then
						Dim extraflagscpp As String
						extraflagscpp = bd.get("compiler.cpp.extra_flags")
						bd.put("compiler.cpp.extra_flags", String.Format("{0} {1}", extraflagscpp, compilerLibsPath))
					End If
					If (bd.get("recipe.S.o.pattern").Contains("-iprefix")) Then
						Dim extraflagscpp As String
						extraflagscpp = bd.get("compiler.S.extra_flags")
						bd.put("compiler.S.extra_flags", String.Format("{0} {1}", extraflagscpp, compilerLibsPath))
					End If
				End If
			Catch ex As Exception

			End Try

			' Board-supplied debug build flags join the preprocessor list, separated by ";" like
			' the other entries.
			If Not String.IsNullOrEmpty(bd.get("vm.debug.build.extra_flags")) Then
				If (addAutoGenECS <> "") Then
					addAutoGenECS = addAutoGenECS & ";"
				End If
				addAutoGenECS += bd.get("vm.debug.build.extra_flags")
			End If
		End If

		Dim AutoGeneratePrototypes As String = GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject)
		ps.SetCompileProperty("AutoGeneratePrototypes", AutoGeneratePrototypes)

		' IIf returns an Object; with Option Strict Off it is passed on as the string "1" or "0".
		ps.SetCompileProperty("IsGdb", IIf(IsGdb, "1", "0"))

		' The status keys are reset before building; the compile outcome overwrites them later on
		' the reloaded settings.
		ps.SetCompileProperty("IsCompiled", "0")
		ps.SetCompileProperty("CompilerErrors", "0")
		ps.SetCompileProperty("ConfigurationName", mSketchEditor.ConfigurationName)
		If (mSketchEditor.BuildFolderBasedOnConfigurationName) Then
			ps.SetCompileProperty("UseConfigurationNameInBuildFolder", "True")
		Else
			ps.SetCompileProperty("UseConfigurationNameInBuildFolder", "False")
		End If
		ps.SetCompileProperty("AdditionalPreprocessor", addAutoGenECS)

		ps.SetCompileProperty("ExtraBuildFlags", bd.get("build.vm.extra_flags"))


		Dim autoDebug As Boolean = False
		Dim enableDebugger As String = "0"

		' debug.tool is resolved in three steps. "no_debug" becomes "auto" in a configuration
		' where the debugger is auto-enabled. "auto" in such a configuration sets autoDebug.
		' "universal" sets it in every configuration. Example: "no_debug" in an auto-enabled Debug
		' configuration ends with DebugEnabled "1"; in an unrelated configuration it stays
		' "no_debug" with "0".
		If bd.get("debug.tool") = "no_debug" And DebuggerIsAutoEnabled(mSketchEditor.ConfigurationName) Then
			bd.put("debug.tool", "auto") 'debug is ON for Debug config and OFF for the Release config
		End If

		If bd.get("debug.tool") = "auto" And DebuggerIsAutoEnabled(mSketchEditor.ConfigurationName) Then
			'debug is ON for Debug config and OFF for the Release config
			autoDebug = True
		End If
		If bd.get("debug.tool") = "universal" Then
			autoDebug = True
		End If

		If autoDebug Then
			enableDebugger = "1"
		End If

		ps.SetDebugProperty("DebugEnabled", enableDebugger)

		' EnableBreak follows the default-pause setting; any exception from SetDebugProperty is
		' ignored.
		If AppSettings.MicroDebugDefaultBreakPause = False Then
			Try
				ps.SetDebugProperty("EnableBreak", "0")
			Catch ex As Exception

			End Try
		Else
			Try
				ps.SetDebugProperty("EnableBreak", "1")
			Catch ex As Exception
			End Try
		End If
		'note - it is important to turn the debugger off for NECESSARY but is usually NOT, to avoid #including files that should not be included for the release build
		If bd.get("debug.tool") = "" Then
			' An empty debug.tool first forces DebugEnabled to "0"; the next check can set it back
			' to "1", so these two steps must stay in this order.
			ps.SetDebugProperty("DebugEnabled", "0")
		End If
		' On a non-gdb debug start in an auto-enabled configuration, an empty or "auto" tool turns
		' the debugger on, overriding the earlier value.
		If (bd.get("debug.tool") = "" Or bd.get("debug.tool") = "auto") And DebuggerIsAutoEnabled(mSketchEditor.ConfigurationName) And IsDebugStartCommand And Not IsGdb Then
			Try
				ps.SetDebugProperty("DebugEnabled", "1")
			Catch ex As Exception
			End Try
		End If

		'if this is a backgound/fast compile, the .ino/cpp file we opened is read only and we cant make any changes to it, for example in order 
		'to inject additional vmdebug statements - so we process a copy of the file, leaving the original file as is.
		Dim backgroundCompile As Boolean = False
		Dim debugCompile As Boolean = False


		' A debug compile needs a debug start, paid menus, and either no gdb or DebugEnabled "2".
		' Example: IsGdb True with DebugEnabled "1" takes the release-only path; IsGdb False with
		' "1" or "2" sets both flags.
		If (IsDebugStartCommand) And SketchBase.SupportPaidMenus And Not (IsGdb And (ps.GetDebugProperty("DebugEnabled") <> "2")) Then
			If ps.GetDebugProperty("DebugEnabled") = "1" Or ps.GetDebugProperty("DebugEnabled") = "2" Then
				backgroundCompile = True
				debugCompile = True
			Else
				backgroundCompile = False
			End If
		End If

		If backgroundCompile Then
			' vmdebug tells the build that this compile injects debugger code.
			bd.put("build.vm.build.vmdebug", "1")
		End If

		ps.SetCompileProperty("StopOnError", AppSettings.CompilerStopOnError.ToString())

		ps.SetCompileProperty("OptimiseLibs", AppSettings.CompilerOptimiseLibs)
		ps.SetCompileProperty("OptimiseCore", AppSettings.CompilerOptimiseCore)
		' The release builder's BuildPath goes into ps and is also kept in bd as
		' vm.last.buildpath.
		ps.SetCompileProperty("BuildPath", builder.BuildPath)
		bd.put("vm.last.buildpath", builder.BuildPath)

		' Platform identity (application name, package, platform, architecture) comes from the
		' selected board.
		ps.SetPlatformProperty("Name", mSketchEditor.SelectedBoard.Mcuapp.getName)
		ps.SetPlatformProperty("Package", mSketchEditor.SelectedBoard.TargetPackage.getName)
		ps.SetPlatformProperty("Platform", mSketchEditor.SelectedBoard.TargetPlatform.getName)
		ps.SetPlatformProperty("Architecture", mSketchEditor.SelectedBoard.ArchitectureName)

		ps.SetBoardProperty("debug.tool", bd.get("debug.tool"))

		ps.SetBoardProperty("Name", mSketchEditor.SelectedBoard.BoardName)
		ps.SetBoardProperty("Description", mSketchEditor.SelectedBoard.BoardDesc)

		' The core folder and variant path come from the builder, which resolved them during
		' LoadSketch.
		ps.SetBoardProperty("CoreFolder", builder.corePath)
		ps.SetBoardProperty("VariantFullPath", builder.variantPath)

		ps.SetBoardProperty("build.variant.path", builder.variantPath)

		ps.SetBoardProperty("McuIdePath", mSketchEditor.SelectedBoard.Mcuapp.IdePath)
		ps.SetBoardProperty("McuSketchBookPath", mSketchEditor.SelectedBoard.Mcuapp.getSketchbookPath)


		' Refills ps.Board, which was emptied near the top, with the selected board's attributes.
		mSketchEditor.SelectedBoard.ToXmlAttributes(ps.Board)

		' Verbose build properties also print the board's original definition to the build output.
		If AppSettings.CompilerShowBuildProperties Then
			builderMessage("Board Properties" + Environment.NewLine)
			builderMessage(mSketchEditor.SelectedBoard.OriginalDefinition + Environment.NewLine)
			'arduino and vm tools write out the syntax to export the bin etc files
			bd.put("vm.build.verbose_build_properties", "true") 'arduino .26 or later
		Else
			'arduino and vm tools stop writing out the syntax to export the bin etc files
			bd.put("vm.build.verbose_build_properties", "false") 'arduino .26 or later
		End If

		If AppSettings.CompilerExportBinaryAuto Then
			'arduino and vm tools write out the syntax to export the bin etc files
			bd.put("vm.build.export_binary", "true") 'arduino .26 or later
		Else
			'arduino and vm tools stop writing out the syntax to export the bin etc files
			bd.put("vm.build.export_binary", "false") 'arduino .26 or later
		End If

		If AppSettings.CompilerExportWebDebugger Then
			'arduino and vm tools write out the syntax to export the bin etc files
			ps.SetCompileProperty("ExportWebDebugger", "1")
			bd.put("vm.build.export_web_debugger", "true") 'arduino .26 or later
		Else
			'arduino and vm tools stop writing out the syntax to export the bin etc files
			ps.SetCompileProperty("ExportWebDebugger", "0")
			bd.put("vm.build.export_web_debugger", "false") 'arduino .26 or later
		End If

		' Everything set on ps so far must be saved here, because ps is replaced on the next
		' statement.
		ps.SaveAsType("Compile")

		'create a new program settings object
		'variations off the compilers original settings will then be made starting from the original as created by the above
		'if a debug compile is required, debug has already been set to off and true state in the above command
		ps = New ProgramSettings(Preferences, "Compile")

		'for the debug configurations

		If AppSettings.MicroDebugDefaultFullSpeedNoThrottle Then
			Try
				ps.SetDebugProperty("BandWidthThrottleEnabled", "0")
			Catch ex As Exception
			End Try
		End If
		If AppSettings.MicroDebugDefaultInBreakLiveViewInjectCode Then
			ps.SetDebugProperty("InBreakLiveView", "1")
		Else
			ps.SetDebugProperty("InBreakLiveView", "0")
		End If
		If AppSettings.MicroDebugDefaultPerfStats Then
			ps.SetDebugProperty("PerfStats", "1")
		Else
			ps.SetDebugProperty("PerfStats", "0")
		End If

		' Both debug-include flags start at "0"; the debug path sets them to "1" after the
		' breakpoints are loaded and the debug compile succeeds.
		ps.SetCompileProperty("IncludeDebug", "0")
		ps.SetCompileProperty("IncludesDebug", "0")

		ps.SetCompileProperty("IsCompiled", "0")
		ps.SetCompileProperty("CompilerErrors", "0")
		ps.SetCompileProperty("SketchName", mSketchEditor.Sketch.getName)

		Dim remoteport As String = GetProjectStringProperty("debug.remote.portname", oProject)
		Dim localport As String = GetProjectStringProperty("debug.local.portname", oProject)
		' A port from the project is applied only when the editor's settings have none, so an
		' existing setting takes precedence. The same rule applies to remote ports and both
		' speeds.
		If localport <> "" And mSketchEditor.ProgramSettings.GetDebugProperty("LocalPort") = "" Then
			ps.SetDebugProperty("LocalPort", localport)
		End If
		If remoteport <> "" And mSketchEditor.ProgramSettings.GetDebugProperty("RemotePort") = "" Then
			ps.SetDebugProperty("RemotePort", remoteport)
		End If

		Dim remotespeed As String = GetProjectStringProperty("debug.remote.portspeed", oProject)
		Dim localportspeed As String = GetProjectStringProperty("debug.local.portspeed", oProject)
		If localportspeed <> "" And mSketchEditor.ProgramSettings.GetDebugProperty("LocalPortSpeed") = "" Then
			ps.SetDebugProperty("LocalPortSpeed", localportspeed)
		End If
		If remotespeed <> "" And mSketchEditor.ProgramSettings.GetDebugProperty("RemotePortSpeed") = "" Then
			ps.SetDebugProperty("RemotePortSpeed", remotespeed)
		End If

		' The auto-report options are switched on only for the exact value "1" and are never set
		' to "0" here.
		If GetProjectStringProperty("debug.view.DigitalPins", oProject) = "1" Then
			ps.SetDebugProperty("AutoReportDigitalPins", "1")
		End If
		If GetProjectStringProperty("debug.view.RunDigitalMonitorsOnAllBP", oProject) = "1" Then
			ps.SetDebugProperty("AutoReportAllDigitalsOnBP", "1")
		End If
		If GetProjectStringProperty("debug.view.RunAnalogMonitorsOnAllBP", oProject) = "1" Then
			ps.SetDebugProperty("AutoReportAllAnalogsOnBP", "1")
		End If
		If GetProjectStringProperty("debug.view.AnalogPins", oProject) = "1" Then
			ps.SetDebugProperty("AutoReportAnalogPins", "1")
		End If
		' Free-memory reporting is offered unless the board explicitly sets
		' ide.support.debug.free_memory to "false".
		If mSketchEditor.boardPreferences.get("ide.support.debug.free_memory") <> "false" Then
			If GetProjectStringProperty("debug.view.FreeMemory", oProject) = "1" Then
				ps.SetDebugProperty("AutoReportFreeMemory", "1")
			End If
		End If
		Try
			' If clearing the code macros throws, the compile stops with False before the settings
			' are saved.
			ps.VCCodeMacros.RemoveAll()
		Catch moduleEx As System.Exception
			Return False
		End Try

		' Saved and attached to the builder, so both the build and the compiler read these values.
		ps.Save()

		builder.ProgramSettings = ps

		If isRebuild Then
			' A rebuild cleans the build output first, before any build step.
			builder.buildClean(False)
		End If

		' Builds without paid menus print an extra line to the build output.
		If SketchBase.SupportPaidMenus = False Then
			builderMessage("Boardsmith. CTRL+click for secure purchase https://www.boardsmith.example/page/shop.aspx")
		End If

		' Release-only path: every branch inside returns, so the code after this block runs only
		' for a debug compile.
		If Not debugCompile Then

			builderMessage("")
			Dim strMsg = "Compiling '" & mSketchEditor.Sketch.getName() & "' for '" & mSketchEditor.SelectedBoard.BoardDescPretty & "'"
			Dim debugTool As String = mSketchEditor.SelectedBoard.get("debug.tool")
			' The debugger description is looked up on the board using the tool name as the key.
			' It is printed only when verbose and only for tools other than the four listed.
			If debugTool = "" Or debugTool = "auto" Or debugTool = "no_debug" Or debugTool = "dbg_external" Then

			Else
				Try
					Dim debugToolDesc As String = mSketchEditor.SelectedBoard.get(debugTool)
					If (debugToolDesc <> "") Then
						If (mSketchEditor.VerboseMessages) Or (mSketchEditor.VerboseUpload) Then
							builderMessage("Debugger: " & debugToolDesc)
						End If
					End If
				Catch ex As Exception

				End Try
			End If
			builderMessage(strMsg)
			If AppSettings.CompilerVerbose Or AppSettings.CompilerShowBuildFolder Then
				builderFolderMessage("Build Folder: " & builder.BuildPath, builder.BuildPath)
			End If
			' build(True) prepares the sketch for compiling; on failure CompilerErrors is saved as
			' "1" and the method returns False.
			If Not builder.build(True) Then
				If builder.FullVersionRequiredWarning Then
					builderMessage("The full version of Boardsmith is required to use local libraries.")
					builderMessage("Please buy and support this software or move the libraries to your 'Arduino sketchbook\libraries' folder (then click Rescan on the Micro Explorer or ReStart)")
				End If
				builderMessage("Build Failed")
				ps.SetCompileProperty("CompilerErrors", "1")
				ps.Save()
				Return False
			End If

			traceMessage(String.Format("{0}:{1} Release build complete ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))
			RefreshIntellisenseOfSketch(oProject, builder)
			IsBusyBuilding = True
			Try
				' A missing board-preference object ends the compile with False; exceptions from
				' the check are ignored.
				If mSketchEditor.getBoardPreferences Is Nothing Then
					Return False
				End If
			Catch ex As Exception

			End Try

			If builder.pdePreProcessor IsNot Nothing Then
				If AppSettings.CompilerVerbose Then
					builderMessage("Summary: Header=" & builder.pdePreProcessor.headerCount.ToString & " Prototypes=" & builder.pdePreProcessor.prototypeCount.ToString & " Imports=" & builder.pdePreProcessor.programImports.Count.ToString)
				End If
			End If

			' The compiler takes ps as an override and skips existing core and library output
			' according to the optimise settings.
			Dim SketchCompiler As Global.Visual.Micro.TorneZaAPI.SketchCompilerArduino = New Global.Visual.Micro.TorneZaAPI.SketchCompilerArduino()
			SketchCompiler.ProgramSettingsOverride = ps

			SketchCompiler.StopOnError = AppSettings.CompilerStopOnError
			SketchCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
			SketchCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore
			' DoEvents lets the UI thread process pending messages before it blocks on the task
			' below.
			Application.DoEvents()
			Dim WaitedForUpload As Boolean = False
			' The compile runs on a thread-pool task while the caller blocks on Wait. The async
			' lambda has no Await, so compile runs straight through inside the task. The final
			' False marks the release pass; the debug pass passes True.
			Task.Run(Async Function() As Task
						 WaitedForUpload = SketchCompiler.compile(builder, builder.getName(), AppSettings.CompilerVerbose, False)
					 End Function).Wait()
			' WaitedForUpload holds the compile result, not an upload state.
			If WaitedForUpload Then

				Try
					RefreshIntellisenseOfSketch(oProject, builder)
					' IncludePathsHaveChanged is cleared after a successful compile and set on
					' failure.
					builder.IncludePathsHaveChanged = False
				Catch ex As Exception

				End Try


				If Not backgroundCompile Then
					Try
						' Output is copied only when copying is enabled, the intermediate path is
						' non-empty, and it differs from the project's own folder; any error is
						' ignored.
						If AppSettings.CompilerCopyOutputToProject Then
							Dim pathobj As Object = bd.get("vm.runtime.build.intermediate_output_path")
							If (String.IsNullOrEmpty(pathobj) = False) Then
								Dim targetBuildDirectory As IO.DirectoryInfo = New IO.DirectoryInfo(pathobj)
								If (String.IsNullOrEmpty(targetBuildDirectory.FullName) = False) And (targetBuildDirectory.FullName <> IO.Path.GetDirectoryName(oProject.FileName) Or False) Then
									builder.CopyOutputToFinalBuildFolder(targetBuildDirectory)
								End If
							End If
						End If
					Catch ex0 As Exception

					End Try
				End If


				' Success is recorded on the saved settings: compiled, no errors, no debug code
				' included.
				ps.SetCompileProperty("IncludesDebug", "0")
				ps.SetCompileProperty("IsCompiled", "1")
				ps.SetCompileProperty("CompilerErrors", "0")
				ps.Save()

				traceMessage(String.Format("{0}:{1} Exiting release compilation ", DateTime.Now.Minute.ToString, DateTime.Now.Second.ToString))
				Return True
			Else

				' Failure is recorded, the sketch name is written again, and the settings are
				' saved before the message is shown.
				ps.SetCompileProperty("IncludesDebug", "0")
				ps.SetCompileProperty("IsCompiled", "0")
				ps.SetCompileProperty("CompilerErrors", "1")

				ps.SetCompileProperty("SketchName", mSketchEditor.Sketch.getName)

				ps.Save()
				Try
					compilerMessage("Build failed for project '" & mSketchEditor.Sketch.getName & "'")
				Catch ex As Exception

				End Try
				RefreshIntellisenseOfSketch(oProject, builder)
				builder.IncludePathsHaveChanged = True
				Return False
			End If

		End If


		'check to see if we can discover the remote port of the board after it has been uploaded

		If (backgroundCompile) Then
			' The transport is inferred only when no remote port is set, an upload port exists,
			' and the transport is empty, "HardwareSerial" or "auto" (case-insensitive).
			If String.IsNullOrEmpty(ps.GetDebugProperty("RemotePort")) And (mSketchEditor.SerialUploadPortName <> "") Then
				Dim remotePortTransport As String = ps.GetDebugProperty("RemotePortTransport")

				If (String.IsNullOrEmpty(remotePortTransport) Or remotePortTransport = "HardwareSerial" Or remotePortTransport.ToLower() = "auto") Then
					' Names containing "\\.\" are left alone. Otherwise a name with a dot after
					' its first character counts as a network port: "Bridge" when upload.via_ssh
					' is "true", else "Udp". A name such as "COM3" is left unchanged.
					If (mSketchEditor.SerialUploadPortName.IndexOf("\\.\") = -1) Then
						If (mSketchEditor.SerialUploadPortName.IndexOf(".") > 0) And (mSketchEditor.SelectedBoard.get("upload.via_ssh") = "true") Then
							ps.SetDebugProperty("RemotePortTransport", "Bridge")
						End If
						If (mSketchEditor.SerialUploadPortName.IndexOf(".") > 0) And (mSketchEditor.SelectedBoard.get("upload.via_ssh") <> "true") Then
							ps.SetDebugProperty("RemotePortTransport", "Udp")
						End If
					End If
				End If
			End If

			Try
				' The demo tracepoint is created only when all three settings are on, the debugger
				' has no breakpoints, and the project is not gdb; any exception is ignored.
				If (AppSettings.DebuggerAutoCreateTracePoint And AppSettings.MicroTutorialMode And AppSettings.DebuggerAutoEnable) Then
					Dim dbg As Debugger2 = _applicationObject.Debugger
					If dbg.Breakpoints.Count = 0 And IsGdb = False Then

						Dim lines() As String = MicroIO.FileHelper.ReadAllLines(Preferences)
						Dim lineNumber As Integer = -1
						Dim counter As Integer = 0

						' Spaces and tabs are removed before matching, so "void loop(" matches at
						' the start of a line. lineNumber is 1-based, so a match at index 11 gives
						' 12; no match leaves -1 and no breakpoint is added.
						For Each line As String In lines
							If (line.Replace(" ", "").Replace(vbTab, "").IndexOf("voidloop(") = 0) Then
								lineNumber = counter + 1
								Exit For
							End If
							counter = counter + 1
						Next

						If lineNumber > -1 Then
							Dim createCounter As Boolean = AppSettings.DebuggerAutoCreateHitCounterEnabled
							Dim hitCount As Integer = AppSettings.DebuggerAutoCreateHitCountFrequency
							' A hit-count frequency of 0 is replaced by 250.
							If (hitCount = 0) Then
								hitCount = 250
							End If
							Dim bps As Breakpoints
							If AppSettings.DebuggerAutoCreateTracePointConditionEnabled Then
								Dim trueIfExpression As String = AppSettings.DebuggerAutoCreateTracePointConditionalExpression
								' An empty condition defaults to a millis expression built from
								' the board's DbgStr_Millis name.
								If String.IsNullOrEmpty(trueIfExpression) Then
									trueIfExpression = String.Format("{0}>0 || {0}>1", mSketchEditor.getBoardPreferences.DbgStr_Millis)
								End If
								' With the counter enabled, the breakpoint gets hitCount with the
								' "multiple" hit type; without it, it gets count 0 and no hit
								' type.
								If Not createCounter Then
									bps = dbg.Breakpoints.Add("", Preferences, lineNumber, 1, trueIfExpression, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
								Else
									bps = dbg.Breakpoints.Add("", Preferences, lineNumber, 1, trueIfExpression, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", hitCount, dbgHitCountType.dbgHitCountTypeMultiple)
								End If
							Else
								If Not createCounter Then
									bps = dbg.Breakpoints.Add("", Preferences, lineNumber, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
								Else
									bps = dbg.Breakpoints.Add("", Preferences, lineNumber, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", hitCount, dbgHitCountType.dbgHitCountTypeMultiple)
								End If
							End If

							' Breakpoints.Add returns a collection; item 1 (the index is 1-based)
							' is the breakpoint just created.
							Dim bp As EnvDTE80.Breakpoint2 = bps.Item(1)

							If (AppSettings.DebuggerAutoCreateTracePointMessageEnabled()) Then
								Dim trustedMessage As String = AppSettings.DebuggerAutoCreateTracePointMessage
								If (String.IsNullOrEmpty(trustedMessage)) Then
									trustedMessage = "  Millis is currently {" & mSketchEditor.getBoardPreferences.DbgStr_Millis & "}." & vbCrLf & "    This tutorial debug trace point prints a message every 250ms" & vbCrLf & "    The break point property called 'Continue Execution' controls if code should pause here and wait for you to click 'Continue'." & vbCrLf & "    To stop debug, click stop debugging or close/stop the serial monitor." & vbCrLf & "    When debug ends, serial debug will continue to break/pause the mcu or transmit trace message, wifi debug will not." & vbCrLf & "    This breakpoint exists at the start of the loop() function, where you see a red dot." & vbCrLf & "    The red dot is a ‘breakpoint’. Edit the properties of a breakpoint by right clicking it or open the 'Debug>Other Windows>Breakpoint List'" & vbCrLf & "    This breakpoint is automatically set by Boardsmith to demonstrate the Arduino debugger." & vbCrLf & "    Add your own breakpoints by placing the cursor on any code line and pressing F9. Press F9 again to delete the breakpoint." & vbCrLf & "    Read more about the Boardsmith debugger at https://www.boardsmith.example/page/Debugging-for-Arduino.aspx" & vbCrLf & "    Take some time to learn about debugging, it’s worth it!" & vbCrLf & "    To switch the demo breakpoint and other tips off, deselect Boardsmith>General>Tutorial Mode." & vbCrLf & "    Switch debugging off by changing from tool bar (Configuratin) from 'Debug' to 'Release'"
								End If
								bp.Message = trustedMessage
								' A message plus BreakWhenHit False makes the breakpoint a
								' tracepoint that prints and then continues.
								bp.BreakWhenHit = False
							End If
						End If

						builderMessage("-")
						builderMessage("An example debugger breakpoint has been created.")
						builderMessage("To switch the demo breakpoint off, add your own breakpoint(s) or deselect Boardsmith>General>Tutorial Mode.")
						System.Threading.Thread.Sleep(2000)
					End If
				End If
			Catch ex As System.Exception
			End Try

			' ReSharper disable once JoinDeclarationAndInitializer
			Dim CustomDebugger As Boolean

			CustomDebugger = DebuggerIsAutoEnabled(mSketchEditor.ConfigurationName) And Not autoDebug And AppSettings.MicroTutorialMode

			' Breakpoints are gathered into ps before it is saved and passed to the debug builder.
			AddInSketchDebugInfo.GetSketchBreakPoints(_applicationObject, ps, oProject)
			traceMessage(String.Format("{0}:{1} Breakpoints loaded ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

			' IncludeDebug and the gdb flag are saved before LoadSketch, so the debug builder is
			' created with them.
			ps.SetCompileProperty("IncludeDebug", "1")
			If IsGdb Then
				ps.SetDebugProperty("IsGdb", "1")
			Else
				ps.SetDebugProperty("IsGdb", "0")
			End If
			ps.Save()

			'load the debugging build object
			Dim debugBuilder As SketchBuilder = mSketchEditor.LoadSketch(Preferences, ps)
			traceMessage(String.Format("{0}:{1} Loaded debug sketch builder ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

			builderMessage("")
			builderMessage("Compiling debug version of '" & mSketchEditor.Sketch.getName() & "' for '" & mSketchEditor.SelectedBoard.BoardDescPretty & "'")


			Try

				If AppSettings.CompilerVerbose Then
					' The IDE version is judged by its major number: 17 or higher is reported as
					' 2022, anything lower as 2019.
					If SketchBase.VSVersionAsInt(AppObject.Version) >= 17 Then
						builderMessage("Visual Studio Version: 2022 [" & _applicationObject.Version.ToString() & "]")
					Else
						builderMessage("Visual Studio Version: 2019 [" & _applicationObject.Version.ToString() & "]")
					End If
				End If

			Catch generatedExceptionName As Exception
			End Try

			If AppSettings.CompilerVerbose Or AppSettings.CompilerShowBuildFolder Then
				builderFolderMessage("Build Folder: " & debugBuilder.BuildPath, debugBuilder.BuildPath)
			End If

			'typically an #if...#endif is inserted to control what gets seen and what doesn't for both a debug and release compile.

			mSketchEditor.ProgramSettings = ps

			'build the debug version of the run time variables but dont create the final sketch cpp file
			If Not debugBuilder.build(True) Then
				If builder.FullVersionRequiredWarning Then
					builderMessage("The full version of Boardsmith is required to use local libraries.")
					builderMessage("Please buy and support this software or move the libraries to your 'Arduino sketchbook\libraries' folder (then click Rescan on the Micro Explorer or ReStart)")
				End If
				builderMessage("Debug build Failed")
				ps.SetCompileProperty("CompilerErrors", "1")
				ps.Save()
				Return False
			End If

			traceMessage(String.Format("{0}:{1} Build debug sketch complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

			' The debug compiler is configured like the release one and takes ps as its override.
			Dim debugSketchCompiler = New Global.Visual.Micro.TorneZaAPI.SketchCompilerArduino()
			debugSketchCompiler.ProgramSettingsOverride = ps

			traceMessage(String.Format("{0}:{1} Created debug arduino sketch compiler ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))
			debugSketchCompiler.StopOnError = AppSettings.CompilerStopOnError
			debugSketchCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
			debugSketchCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore
			Dim DebuggerExtensionsPath As String = ""
			ReloadDebuggerExtensions(DebuggerExtensionsPath)
			traceMessage(String.Format("{0}:{1} Loaded debugger extensions ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

			'compile the debuggable projec

			'compile the sketch again but this time generate the sketch cpp file for debug 
			If Not debugSketchCompiler.compile(debugBuilder, debugBuilder.getName(), AppSettings.CompilerVerbose, True) Then
				' On failure, nothing is recorded as compiled, and CompilerErrors "1" is saved
				' before the message is shown.
				ps.SetCompileProperty("IncludesDebug", "0")
				ps.SetCompileProperty("CompilerErrors", "1")
				ps.SetCompileProperty("IsCompiled", "0")
				ps.Save()
				Try
					compilerMessage("Debug build failed for project '" & mSketchEditor.Sketch.getName & "'")
				Catch ex As Exception

				End Try
				Return False
			End If
			traceMessage(String.Format("{0}:{1} Debug compilation complete ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString()))

			' IncludesDebug "1" with IsCompiled "1" records a successful debug compile.
			ps.SetCompileProperty("IncludesDebug", "1")
			ps.SetCompileProperty("IsCompiled", "1")
			ps.SetCompileProperty("CompilerErrors", "0")

			ps.Save()
			Try
				RefreshIntellisenseOfSketch(oProject, builder)
				debugBuilder.IncludePathsHaveChanged = False
			Catch ex As Exception

			End Try

			Try
				Dim pathobj As Object = bd.get("vm.runtime.build.intermediate_output_path")
				' The debug builder's output is copied under the same rules as the release copy;
				' any error is ignored.
				If AppSettings.CompilerCopyOutputToProject And (String.IsNullOrEmpty(pathobj) = False) Then
					Dim targetBuildDirectory As IO.DirectoryInfo = New IO.DirectoryInfo(pathobj)
					If (String.IsNullOrEmpty(targetBuildDirectory.FullName) = False) And (targetBuildDirectory.FullName <> IO.Path.GetDirectoryName(oProject.FileName) Or False) Then
						debugBuilder.CopyOutputToFinalBuildFolder(targetBuildDirectory)
					End If
				End If
			Catch ex0 As Exception

			End Try

		Else

			ps.SetCompileProperty("IncludesDebug", "0")
			If debugCompile Then
				ps.SetCompileProperty("IsCompiled", "1")
			End If
			ps.SetCompileProperty("CompilerErrors", "0")
			ps.Save()
		End If


		Dim compileProcessDuration As TimeSpan = New TimeSpan()
		' The total duration covers setup and the debug pass, and is traced in seconds.
		compileProcessDuration = DateTime.Now - start
		traceMessage(String.Format("{0}:{1} Compile Process Complete, Duration = {2} seconds ", DateTime.Now.Minute.ToString(), DateTime.Now.Second.ToString(), compileProcessDuration.TotalSeconds.ToString()))
		Return True

	End Function

End Class
