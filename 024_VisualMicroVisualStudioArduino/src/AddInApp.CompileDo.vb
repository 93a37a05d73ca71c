' Prepares and runs a sketch compile for a Visual Studio project, with an optional second debug
' build. Project properties, board data and debug settings are gathered into a per-configuration
' settings store, saved, copied to a "Compile" settings type and reopened. The reopened settings
' are handed to a sketch builder, which builds and compiles a release version. When a debug start
' is requested and the debugger is enabled, a second builder loaded with IncludeDebug set builds
' and compiles a debug version, after optionally adding a trace point on loop(). The shared
' SketchEditor state (selected board, upload port, sketch) must be set first, because later steps
' read it back. Settings flags (IsCompiled, CompilerErrors, IncludesDebug) are saved at each exit
' so other code can see the outcome.
Option Strict On
Option Explicit On
Imports System.IO

Imports EnvDTE
Imports EnvDTE80
Imports System.Runtime.InteropServices
Imports processing.app
Imports System.Diagnostics
Imports Microsoft.VisualBasic
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Xml
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Linq


Partial Public Class AddInApp : Implements processing.app.debug.IdeMessageConsumer, System.Windows.Forms.IWin32Window




#Region "Compiling"


    Private Function CompileDo(ByVal oProject As Project, Optional ByVal IsDebugStartCommand As Boolean = False) As Boolean

        Dim started As DateTime = Now
        ' Trace stamps are minute:second with no zero padding, so 5 minutes 7 seconds prints as
        ' "5:7".
        traceMessage(String.Format("{0}:{1} Compile Started", Now().Minute.ToString(), Now().Second.ToString()))
        Dim dStartDT As DateTime = Now()
        Dim sPath As String = GetSketchFullName(oProject)
        ' An empty sketch path ends the call before any settings are touched.
        If sPath = "" Then Return False

        Dim _board As Board = SelectedBoard(oProject)
        If _board Is Nothing Then
            builderMessage("Unable to locate configuration data for this hardware. Please confirm you are using the correct ide (.exe) location")
            Return False
        End If
        ' The board and port are stored on SketchEditor before LoadSketch. The platform and board
        ' properties written below read SketchEditor.SelectedBoard rather than _board.
        SketchEditor.SelectedBoard = _board
        SketchEditor.SerialUploadPortName = GetProjectPort(oProject)

        Dim src As processing.app.SketchBuilder = SketchEditor.LoadSketch(sPath)
        src.AllowLibsInSketchParent = AppSettings.AllowParentLibraries
        Dim sConfigurationName As String = GetSolutionPlatform()
        Dim oRunTime As New Global.Visual.Micro.ProgramConfiguration.ProgramSettings(sPath, "Configuration." & sConfigurationName)

        ' The Board node is emptied so that ToXmlAttributes further down writes only the current
        ' board's attributes, with none left over from an earlier board.
        oRunTime.Board.RemoveAll()
        Dim VM_ReCompileLibsOnSourceMacroChange As String = GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject)
        Dim VM_ReCompileCoreOnSourceMacroChange As String = GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject)
        Dim VM_DoNotRebuildLibsOnMacroChange As Boolean = False
        ' The flag becomes True when either recompile property is exactly "1". It then decides,
        ' inside the Try below, whether the code model is extracted into VCCodeMacros.
        If VM_ReCompileLibsOnSourceMacroChange = "1" Or VM_ReCompileCoreOnSourceMacroChange = "1" Then VM_DoNotRebuildLibsOnMacroChange = True
        ' Turning off library optimisation always clears the flag, whatever the two project
        ' properties say.
        If AppSettings.CompilerOptimiseLibs = False Then VM_DoNotRebuildLibsOnMacroChange = False

        oRunTime.SetCompileProperty("ReCompileCoreOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnSourceMacroChange", oProject))
        oRunTime.SetCompileProperty("ReCompileLibsOnSourceMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnSourceMacroChange", oProject))
        oRunTime.SetCompileProperty("ReCompileLibsOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnProjectMacroChange", oProject))
        oRunTime.SetCompileProperty("ReCompileCoreOnProjectMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnProjectMacroChange", oProject))
        oRunTime.SetCompileProperty("ReCompileCoreOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileCoreOnMcuMacroChange", oProject))
        oRunTime.SetCompileProperty("ReCompileLibsOnMcuMacroChange", GetProjectStringProperty("VM_ReCompileLibsOnMcuMacroChange", oProject))
        ' IsDebugStart is stored as the strings "1" and "0", the same convention the other flags
        ' use.
        If IsDebugStartCommand Then
            oRunTime.SetCompileProperty("IsDebugStart", "1")
        Else
            oRunTime.SetCompileProperty("IsDebugStart", "0")
        End If

        Dim sADDITIONAL_PREPROC As String = ""
        'procs from the project template vcxproj
        Dim sADDITIONAL_PREPROC_Project As String = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)
        'procs from the PropertySheet.props
        sADDITIONAL_PREPROC = oRunTime.GetCompileProperty("ConfigurationAdditionalPreProcessor")
        ' The two lists are joined with one ";" only when both are non-empty. Project "A=1" and
        ' sheet "B" give "A=1;B". If either one is empty, the other passes through with no stray
        ' separator.
        If sADDITIONAL_PREPROC_Project <> "" And sADDITIONAL_PREPROC <> "" Then sADDITIONAL_PREPROC_Project = sADDITIONAL_PREPROC_Project & ";"
        sADDITIONAL_PREPROC_Project = sADDITIONAL_PREPROC_Project & sADDITIONAL_PREPROC

        ' This combined value is stored before _DEBUG and the debug extra flags are appended, so
        ' it never contains them. AdditionalPreprocessor, set further down, does.
        oRunTime.SetCompileProperty("CombinedProjectAdditionalPreProcs", sADDITIONAL_PREPROC_Project)

        Dim sDEBUG_LEVEL As String = oRunTime.GetCompileProperty("ConfigurationDefineDebugConstant")
        Dim nDEBUG_LEVEL As Integer = 0
        ' A non-numeric or empty debug constant leaves the level at 0, so no _DEBUG define is
        ' added.
        Integer.TryParse(sDEBUG_LEVEL, nDEBUG_LEVEL)
        If nDEBUG_LEVEL > 0 Then
            If sADDITIONAL_PREPROC_Project <> "" Then sADDITIONAL_PREPROC_Project = sADDITIONAL_PREPROC_Project & ";"
            ' With "A=1;B" and a level of 2, the list becomes "A=1;B;_DEBUG=2".
            sADDITIONAL_PREPROC_Project = sADDITIONAL_PREPROC_Project & "_DEBUG=" & nDEBUG_LEVEL.ToString()
        End If

        If IsDebugStartCommand Then
            ' The board's debug extra flags are appended only for a debug start command, so
            ' release-only compiles never receive them.
            If Not String.IsNullOrEmpty(_board.get("vm.debug.build.extra_flags")) Then
                If sADDITIONAL_PREPROC_Project <> "" Then sADDITIONAL_PREPROC_Project = sADDITIONAL_PREPROC_Project & ";"
                sADDITIONAL_PREPROC_Project = sADDITIONAL_PREPROC_Project + _board.get("vm.debug.build.extra_flags")
            End If
        End If

        Dim sVM_AUTOGEN_PROTOTYPES As String = GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject)
        oRunTime.SetCompileProperty("AutoGeneratePrototypes", sVM_AUTOGEN_PROTOTYPES)
        'scrap existing errors and set compile status to uncompiled
        oRunTime.SetCompileProperty("IsCompiled", "0")
        oRunTime.SetCompileProperty("CompilerErrors", "0")

        oRunTime.SetCompileProperty("ConfigurationName", sConfigurationName)
        oRunTime.SetCompileProperty("AdditionalPreprocessor", sADDITIONAL_PREPROC_Project)

        Dim bDebugMode As Boolean = False
        Dim sDebugMode As String = ""
        sDebugMode = oRunTime.GetDebugProperty("DebugMode")
        ' Any DebugMode value other than empty or "None" counts as debugging switched on for the
        ' project.
        If Not ((sDebugMode = "") Or (sDebugMode = "None")) Then
            bDebugMode = True
        End If
        Dim bomp As String = "0"
        If bDebugMode Then bomp = "1"
        oRunTime.SetDebugProperty("DebugEnabled", bomp)
        'If only a single flavour of debug is available then auto enable always
        If DebuggerIsAutoEnabled(sConfigurationName) And IsDebugStartCommand And DebugToolEnabled Then
            Try
                oRunTime.SetDebugProperty("DebugEnabled", "1")
            Catch ex As Exception

            End Try
        End If

        Dim bEnableDebugger As Boolean = False
        Dim bSkipCompile As Boolean = False
        ' The debugger is used only when a debug start is requested, the tool is enabled and
        ' DebugEnabled reads "1", whether the project set it or the auto-enable above did.
        If IsDebugStartCommand And DebugToolEnabled Then
            'we mus start the debugger this is either because of a manual or auto request
            If oRunTime.GetDebugProperty("DebugEnabled") = "1" Then
                bEnableDebugger = True
                'if validation skip is enabled and debugger is enabled then skip all builds and just redeploy and debug.
                If oRunTime.GetDebugProperty("ValidationSkip") = "1" Then
                    ' ValidationSkip suppresses only the release build and compile. Because
                    ' bEnableDebugger is also True here, the debug build further down still runs.
                    bSkipCompile = True
                End If
            Else
                bEnableDebugger = False
            End If
        End If
        ' CStr of a Boolean yields "True" or "False", so these three properties are stored in that
        ' form, not as "1"/"0".
        oRunTime.SetCompileProperty("StopOnError", CStr(AppSettings.CompilerStopOnError))
        oRunTime.SetCompileProperty("OptimiseLibs", CStr(AppSettings.CompilerOptimiseLibs))
        oRunTime.SetCompileProperty("OptimiseCore", CStr(AppSettings.CompilerOptimiseCore))

        oRunTime.SetCompileProperty("BuildPath", Src.BuildPath)
        oRunTime.SetPlatformProperty("Name", SketchEditor.SelectedBoard.Mcuapp.getName())
        oRunTime.SetPlatformProperty("Package", SketchEditor.SelectedBoard.TargetPackage.getName())
        oRunTime.SetPlatformProperty("Platform", SketchEditor.SelectedBoard.TargetPlatform.getName())
        oRunTime.SetPlatformProperty("Architecture", SketchEditor.SelectedBoard.ArchitectureName)

        oRunTime.SetBoardProperty("debug.tool", _board.get("debug.tool"))
        oRunTime.SetBoardProperty("Name", SketchEditor.SelectedBoard.BoardName)
        oRunTime.SetBoardProperty("Description", SketchEditor.SelectedBoard.BoardDesc)
        oRunTime.SetBoardProperty("CoreFolder", SketchEditor.SelectedBoard.CoreFolder)
        oRunTime.SetBoardProperty("VariantFullPath", SketchEditor.SelectedBoard.boardVariantFullPath)
        oRunTime.SetBoardProperty("McuIdePath", SketchEditor.SelectedBoard.Mcuapp.IdePath)
        oRunTime.SetBoardProperty("McuSketchBookPath", SketchEditor.SelectedBoard.Mcuapp.getSketchbookPath)

        ' The board's own attributes are written into the Board node that was cleared at the start
        ' of the method.
        SketchEditor.SelectedBoard.ToXmlAttributes(oRunTime.Board)

        ' The first save stores everything under "Configuration." plus the solution platform name.
        oRunTime.Save()
        traceMessage(String.Format("{0}:{1} Runtime settings saved ", Now().Minute.ToString(), Now().Second.ToString()))

        ' When enabled, the raw board definition is printed before the build so the properties in
        ' use can be checked.
        If AppSettings.CompilerShowBuildProperties Then
            CompilerOutputWindowPane.OutputString("Board Properties" & Environment.NewLine)
            CompilerOutputWindowPane.OutputString(SketchEditor.SelectedBoard.OriginalDefinition & Environment.NewLine)
        End If

        ' The configuration settings are also written out as the "Compile" type, which is then
        ' opened as a new instance on the next line. Every later change goes to that Compile
        ' instance, not to the configuration one.
        oRunTime.SaveAsType("Compile")

        oRunTime = New Global.Visual.Micro.ProgramConfiguration.ProgramSettings(sPath, "Compile")
        'guarantee no previously included debug code is included
        oRunTime.SetCompileProperty("IncludeDebug", "0")
        oRunTime.SetCompileProperty("IncludesDebug", "0")
        oRunTime.SetCompileProperty("IsCompiled", "0")
        oRunTime.SetCompileProperty("CompilerErrors", "0")
        oRunTime.SetCompileProperty("SketchName", SketchEditor.Sketch.getName())

        Try
            Dim oCodeModel As XmlNode = oRunTime.VCCodeMacros
            ' The macro node is always emptied, even when extraction is skipped, so stale macros
            ' never reach the builder.
            oCodeModel.RemoveAll()
            'Now is the time to wipe all previous macros so that New ones can be inserted

            If VM_DoNotRebuildLibsOnMacroChange Then
                Dim oDT As DateTime = New DateTime
                oDT = Now
                ' The code model of the project is written into the Compile settings. The elapsed
                ' time is traced because this step can be slow.
                AddInSketchDebugInfo.ExtractFileCodeModel(_applicationObject, oRunTime, oProject)

                Dim duration As TimeSpan = Now() - oDT
                traceMessage("Extract code model took (secs): " + duration.TotalSeconds().ToString())
            End If

        Catch ex As Exception
            ' Any failure while clearing or extracting macros aborts the compile with False,
            ' before the Compile settings are saved.
            Return False
        End Try

        oRunTime.Save()
        traceMessage(String.Format("{0}:{1} Compile settings saved ", Now().Minute.ToString(), Now().Second.ToString()))
        ' The builder created by LoadSketch at the start receives the reopened Compile settings,
        ' so the build sees the macros and reset flags.
        src.ProgramSettings = oRunTime

        If bSkipCompile = False Then
            builderMessage("Compiling '" & SketchEditor.Sketch.getName() & "' for '" & SketchEditor.SelectedBoard.BoardDesc & "'")
            If AppSettings.CompilerVerbose Or AppSettings.CompilerShowBuildFolder Then
                builderFolderMessage("Build Folder: " & Src.BuildPath, Src.BuildPath)
            End If
            ' A failed build records CompilerErrors="1" and stops. The compile step and the debug
            ' build are not attempted.
            If src.build(True) = False Then
                builderMessage("Build Failed")
                oRunTime.SetCompileProperty("CompilerErrors", "1")
                oRunTime.Save()
                Return False
            Else
                'compile complete
                traceMessage(String.Format("{0}:{1} Release build complete ", Now().Minute.ToString(), Now().Second.ToString()))
                ' IntelliSense is refreshed only after a successful build, when the builder's
                ' include paths are known.
                RefreshIntellisenseOfSketch(oProject, src) 'force sketch intellisense refresh
                traceMessage(String.Format("{0}:{1} Sketch intellisense force refresh complete ", Now().Minute.ToString(), Now().Second.ToString()))

                If AppSettings.CompilerVerbose Then CompilerOutputWindowPane.OutputString("SketchLibFolders" & _
                    Environment.NewLine & Src.AllIncludedPathsString & Environment.NewLine)
                If Not src.pdePreProcessor Is Nothing Then
                    If AppSettings.CompilerVerbose Then
                        CompilerOutputWindowPane.OutputString("Summary: Header=" + src.pdePreProcessor.headerCount.ToString() + " Prototypes=" + src.pdePreProcessor.prototypeCount.ToString() + " Imports=" + src.pdePreProcessor.programImports.Count.ToString() & Environment.NewLine)
                    End If
                End If

                Dim srcCompiler As processing.app.SketchCompilerArduino = New processing.app.SketchCompilerArduino
                traceMessage(String.Format("{0}:{1} Arduino compiler created ", Now().Minute.ToString(), Now().Second.ToString()))
                srcCompiler.StopOnError = AppSettings.CompilerStopOnError
                srcCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
                srcCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore
                'ok now compile release version
                If srcCompiler.compile(Src, Src.getName(), AppSettings.CompilerVerbose, False) = True Then
                    traceMessage(String.Format("{0}:{1} Release compile completed ", Now().Minute.ToString(), Now().Second.ToString()))
                    ' Without the debugger, a successful release compile is the end of the
                    ' process. With the debugger, control falls through to the debug build, and
                    ' the release flags are left unsaved.
                    If bEnableDebugger = False Then
                        oRunTime.SetCompileProperty("IncludesDebug", "0")
                        oRunTime.SetCompileProperty("IsCompiled", "1")
                        oRunTime.SetCompileProperty("CompilerErrors", "0")
                        oRunTime.Save()
                        traceMessage(String.Format("{0}:{1} Exiting release compilation ", Now().Minute.ToString(), Now().Second.ToString()))
                        Return True
                    End If
                Else
                    ' A failed release compile saves IsCompiled="0" and CompilerErrors="1" and
                    ' returns False. No debug build follows.
                    oRunTime.SetCompileProperty("IncludesDebug", "0")
                    oRunTime.SetCompileProperty("IsCompiled", "0")
                    oRunTime.SetCompileProperty("CompilerErrors", "1")
                    oRunTime.SetCompileProperty("SketchName", SketchEditor.Sketch.getName())
                    oRunTime.Save()
                    Return False
                End If
            End If
        End If
        If bEnableDebugger Then
            'massage the XPort properties as appropriate
            If String.IsNullOrEmpty(oRunTime.GetDebugProperty("RemotePort")) And (SketchEditor.SerialUploadPortName <> "") Then
                Dim sRemotePortTransport As String = oRunTime.GetDebugProperty("RemotePortTransport")
                If (String.IsNullOrEmpty(sRemotePortTransport) Or
                    sRemotePortTransport = "HardwareSerial" Or
                    sRemotePortTransport = "Auto") AndAlso SketchEditor.SerialUploadPortName.IndexOf(".") > 0 Then
                    oRunTime.SetDebugProperty("RemotePortTransport", "Bridge")
                End If
            End If
            traceMessage(String.Format("{0}:{1} Debug build begin ", Now().Minute.ToString(), Now().Second.ToString()))
            'ok now compile debug version
            Try
                If (AppSettings.DebuggerAutoCreateTracePoint) Then
                    Dim oDebugger2 As Debugger2 = CType(_applicationObject.Debugger, Debugger2)
                    ' A trace point is added only when the solution has no breakpoints at all, so
                    ' any existing breakpoint prevents the automatic one.
                    If oDebugger2.Breakpoints.Count = 0 Then
                        Dim lines() As String = System.IO.File.ReadAllLines(sPath)
                        Dim voidLoopLine = -1
                        Dim index As Integer = 0
                        For Each lineString In lines
                            If (lineString.Replace(" ", "").Replace(ControlChars.Tab, "").IndexOf("voidloop(") = 0) Then
                                voidLoopLine = index + 1
                                Exit For
                            End If
                            index += 1
                        Next
                        ' When no loop() line is found, no breakpoint is created.
                        If (voidLoopLine > -1) Then
                            Dim HitsEnabled As Boolean = AppSettings.DebuggerAutoCreateHitCounterEnabled
                            Dim HitsValue As Integer = AppSettings.DebuggerAutoCreateHitCountFrequency
                            ' A hit frequency of 0 in settings falls back to 250.
                            If (HitsValue = 0) Then HitsValue = 250 'default
                            Dim _bps As Breakpoints
                            If (AppSettings.DebuggerAutoCreateTracePointConditionEnabled) Then
                                Dim sExpression As String = AppSettings.DebuggerAutoCreateTracePointConditionalExpression
                                ' With no custom condition, a default expression is used, as its
                                ' own comment says.
                                If (sExpression = "") Then sExpression = "millis()>0 || millis()>1" 'default always true
                                If Not HitsEnabled Then
                                    ' The four Add calls differ only in the condition, which is
                                    ' the setting or empty, and the hit count, which is either
                                    ' none or a multiple of HitsValue.
                                    _bps = oDebugger2.Breakpoints.Add("", sPath, voidLoopLine, 1, sExpression, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    _bps = oDebugger2.Breakpoints.Add("", sPath, voidLoopLine, 1, sExpression, dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", HitsValue, dbgHitCountType.dbgHitCountTypeMultiple)
                                End If
                            Else
                                If Not HitsEnabled Then
                                    _bps = oDebugger2.Breakpoints.Add("", sPath, voidLoopLine, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", 0, dbgHitCountType.dbgHitCountTypeNone)
                                Else
                                    _bps = oDebugger2.Breakpoints.Add("", sPath, voidLoopLine, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "", "", 1, "", HitsValue, dbgHitCountType.dbgHitCountTypeMultiple)
                                End If
                            End If
                            ' Add returns a collection, and its first item is cast to Breakpoint2
                            ' so that a message can be set on it.
                            Dim _bp As Breakpoint2 = CType(_bps.Item(1), Breakpoint2)

                            If (AppSettings.DebuggerAutoCreateTracePointMessageEnabled) Then
                                Dim sExpression As String = AppSettings.DebuggerAutoCreateTracePointMessage
                                ' With no custom message, the trace point prints millis().
                                If (sExpression = "") Then sExpression = "{millis()}"
                                _bp.Message = sExpression
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                'any error is non fatal
            End Try

            ' This notice explains why the debugger started when the project's own DebugMode was
            ' off and only the global setting enabled it.
            If DebuggerIsAutoEnabled(sConfigurationName) And (bDebugMode = False) Then
                builderMessage(".")
                builderMessage("The usb debugger has been activated using global options")
                builderMessage("To prevent this message switch on the (Micro Debug) project properties (click the ? on the toolbar to view the properties)")
                builderMessage("Alternatively set 'Micro Debug - General>Always Use Debugger' = False in 'Tools>Options>Contoso'")
                builderMessage(".")
            End If
            ' Sketch breakpoints are collected from the IDE against the Compile settings before
            ' the debug builder is created.
            Dim cBreaks As Global.Visual.Micro.BreakPointManager.BreakPointManager = AddInSketchDebugInfo.GetSketchBreakPoints(_applicationObject, oRunTime, oProject)
            traceMessage(String.Format("{0}:{1} Breakpoints loaded ", Now().Minute.ToString(), Now().Second.ToString()))
            ' IncludeDebug is set before LoadSketch receives oRunTime, so the debug builder is
            ' created with the debug flag already on.
            oRunTime.SetCompileProperty("IncludeDebug", "1")

            ' The debug builder is a second instance loaded with the Compile settings. The release
            ' builder src is not reused.
            Dim srcDbg As processing.app.SketchBuilder = SketchEditor.LoadSketch(sPath, oRunTime)
            traceMessage(String.Format("{0}:{1} Loaded debug sketch builder ", Now().Minute.ToString(), Now().Second.ToString()))
            srcDbg.AllowLibsInSketchParent = AppSettings.AllowParentLibraries
            builderMessage("Compiling debug version of '" & SketchEditor.Sketch.getName() & "' for '" & SketchEditor.SelectedBoard.BoardDesc & "'")
            If AppSettings.CompilerVerbose Or AppSettings.CompilerShowBuildFolder Then
                builderFolderMessage("Build Folder: " & srcDbg.BuildPath, srcDbg.BuildPath)
            End If
            ' A failed debug build saves CompilerErrors="1" and returns False, leaving IsCompiled
            ' as last saved.
            If srcDbg.build(True) = False Then
                builderMessage("Debug build Failed")
                oRunTime.SetCompileProperty("CompilerErrors", "1")
                oRunTime.Save()
                Return False
            Else
                traceMessage(String.Format("{0}:{1} Build debug sketch complete ", Now().Minute.ToString(), Now().Second.ToString()))
                Dim srcDbgCompiler As processing.app.SketchCompilerArduino = New processing.app.SketchCompilerArduino
                traceMessage(String.Format("{0}:{1} Created debug arduino sketch compiler ", Now().Minute.ToString(), Now().Second.ToString()))
                srcDbgCompiler.StopOnError = AppSettings.CompilerStopOnError
                srcDbgCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
                srcDbgCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore
                srcDbgCompiler.StopOnError = AppSettings.CompilerStopOnError
                srcDbgCompiler.SkipExistingLibraries = AppSettings.CompilerOptimiseLibs
                srcDbgCompiler.SkipExistingCore = AppSettings.CompilerOptimiseCore
                Dim prevdir As String = ""
                ' Debugger extensions are reloaded before the debug compile, with an empty
                ' starting value for prevdir.
                ReloadDebuggerExtensions(prevdir)
                traceMessage(String.Format("{0}:{1} Loaded debugger extensions ", Now().Minute.ToString(), Now().Second.ToString()))
                ' The final argument True selects a debug compile.
                If srcDbgCompiler.compile(srcDbg, srcDbg.getName(), AppSettings.CompilerVerbose, True) = False Then
                    ' Failure state is saved before the help text is printed, so the stored flags
                    ' are correct even if output fails.
                    oRunTime.SetCompileProperty("IncludesDebug", "0")
                    oRunTime.SetCompileProperty("CompilerErrors", "1")
                    oRunTime.SetCompileProperty("IsCompiled", "0")
                    oRunTime.Save()
                    compilerMessage(".")
                    compilerMessage(".......................................................")
                    compilerMessage("***** Contoso Debugger Compiler Error Help *******")
                    compilerMessage(".......................................................")
                    ' The global-mode explanation is shown only when auto-enable caused the
                    ' debugger to start while project debugging was off.
                    If DebuggerIsAutoEnabled(sConfigurationName) And (bDebugMode = False) Then
                        compilerMessage(".")
                        compilerMessage("The Contoso debugger has been activated in 'global mode' which means that every Visual or Atmel Studio 'Debug>Start' command will start the usb debugger")
                        compilerMessage(".")
                        compilerMessage("The debugger does not need to be enabled on a global basis. It can also be enabled per project and configuration, for example Project 'Sketch1' might have debug enabled for the 'Debug' configuration")
                        compilerMessage("If you did not intend for the debugger to start then please switch off 'Tools>Options>Contoso>Micro Debug - General>Always Enable Debugger'")
                    End If

                    ' With ValidationSkip set, the release compile never ran, so ordinary code
                    ' errors may only surface here.
                    If oRunTime.GetDebugProperty("ValidationSkip") = "1" Then
                        compilerMessage(".")
                        compilerMessage("Validation skip has been enabled for this project. This means that user errors in code might be causing this error. If you are unsure then please set project property 'Validation Skip'=False")
                    End If
                    compilerMessage(".")
                    compilerMessage("There are a few things that can cause the debug compile to fail. Such as Breakpoints in invalid locations, invalid breakpoint conditions or 'when hit' messages.")
                    compilerMessage(".")
                    compilerMessage("Please study the error shown above this message to see if it gives indication of the problem. For syntax errors try to double click the error to see if that shows code with an obvious mistake")
                    compilerMessage("You might also need to review your code and/or breakpoint settings")
                    compilerMessage(".")
                    compilerMessage("It is also possible that the hardware you are using does not support the default debugger transport (Serial, SerialUSB etc.) or that the serial port has been manually initialized at a speed other than 115200 (the debugger default) ")
                    compilerMessage("In these cases there are properties in the Project 'Property Window' that enable the default settings to be altered")

                    ' The trace point hints appear only when automatic trace points are enabled
                    ' and the project is not in debug mode. If either custom setting is non-empty,
                    ' those values are echoed. Otherwise the message notes that only the location
                    ' can be wrong.
                    If AppSettings.DebuggerAutoCreateTracePoint And (bDebugMode = False) Then
                        If AppSettings.DebuggerAutoCreateTracePointConditionalExpression <> "" Or AppSettings.DebuggerAutoCreateTracePointMessage <> "" Then
                            compilerMessage(".")
                            compilerMessage("If you are using the single automatic breakpoint in the loop() method then please review these custom settings that you have altered in Tools>Options")
                            compilerMessage(".")
                            If AppSettings.DebuggerAutoCreateTracePointConditionalExpression <> "" Then
                                compilerMessage("loop() breakpoint condition=" & AppSettings.DebuggerAutoCreateTracePointConditionalExpression)
                            End If
                            If AppSettings.DebuggerAutoCreateTracePointMessage <> "" Then
                                compilerMessage("loop() breakpoint message/watch expressions=" & AppSettings.DebuggerAutoCreateTracePointMessage)
                            End If
                        Else
                            compilerMessage(".")
                            compilerMessage("If you are using the single automatic breakpoint created by Contoso then only the breakpoint location might be wrong.")
                        End If
                        compilerMessage(".")
                        compilerMessage("tip: if you make changes to the automatic loop() breakpoint configuration then delete the breakpoint for changes to take effect during the next debug build")
                    End If
                    compilerMessage(".")
                    compilerMessage("wiki: http://www.contoso.example")
                    compilerMessage("forum: http://www.contoso.example/forums")
                    compilerMessage(".")
                    compilerMessage(".")

                    compilerMessage("tip: 'Debug>Start without debugging' will always compile and upload without the debugger. The following notes only apply to 'Debug>Start'")
                    Return False
                End If
                traceMessage(String.Format("{0}:{1} Debug compilation complete ", Now().Minute.ToString(), Now().Second.ToString()))
                ' A successful debug compile marks the settings as compiled with debug code
                ' included.
                oRunTime.SetCompileProperty("IncludesDebug", "1")
                oRunTime.SetCompileProperty("IsCompiled", "1")
                oRunTime.SetCompileProperty("CompilerErrors", "0")
                oRunTime.Save()
            End If
        Else
            ' In this branch the debugger is not used, so IncludesDebug is cleared. IsCompiled is
            ' forced to "1" only when the compile was skipped.
            oRunTime.SetCompileProperty("IncludesDebug", "0")
            'we skip compiling either because of validation or because the project is read only!
            If bSkipCompile Then
                oRunTime.SetCompileProperty("IsCompiled", "1") 'we need to upload the hex file so pretend it is compiled
            End If
            oRunTime.SetCompileProperty("CompilerErrors", "0")
            oRunTime.Save()
        End If

        ' The duration is measured from the start of the method, so it covers settings
        ' preparation, both builds and breakpoint handling.
        Dim compileDuration As TimeSpan = Now() - started


        traceMessage(String.Format("{0}:{1} Compile Process Complete, Duration = {2} seconds ", Now().Minute.ToString(), Now().Second.ToString(), compileDuration.TotalSeconds().ToString()))
        ' True is reached only after a successful debug compile, or by way of the branch without
        ' the debugger. A successful release-only compile has already returned.
        Return True
    End Function

#End Region

End Class
