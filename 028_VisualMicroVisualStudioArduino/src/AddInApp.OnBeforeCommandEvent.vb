' Intercepts Visual Studio commands before they run and, for sketch projects, replaces the IDE's
' debug, attach, configuration, clean, build, deploy and start handling with the add-in's own
' builder, uploader and debugger launch. The command's GUID and ID are resolved to a name, and
' that name selects one case. A case that leaves early with Exit Sub hands the command back to
' Visual Studio, unless it has already set CancelDefault itself. A case that runs to its end falls
' through to the final assignment, which cancels the IDE's default action. Most cases apply the
' same guards in turn: the busy-build flag, the configured normal configuration name, and a
' sketch-project test. Before compiling, the shared BuilderWrapper field is reset and recreated
' for the target project, and its board preferences choose between the GDB local-debugger path and
' the plain or serial upload path.
Imports System.IO
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.TorneZaAPI
Imports TaskDialogInterop
Imports System.Threading
Imports Task = System.Threading.Tasks.Task
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Intercepts IDE commands before they run and handles those that apply to sketch projects.
    ''' </summary>
    ''' 
    ''' <param name="sGuid">Commands GUID property.</param>
    ''' <param name="ID">Commands pre-defined ID.</param> 
    ''' <param name="CustomIn">In parameters of the custom input command in a VARIANT.</param>
    ''' <param name="CustomOut">Out parameters of the custom output command in a VARIANT.</param>
    ''' <param name="CancelDefault">Return true if you wish to cancel the default command action.</param> 
    Friend Sub OnBeforeCommandEvent(ByVal sGuid As String, ID As Integer, ByVal CustomIn As Object, ByVal CustomOut As Object, ByRef CancelDefault As Boolean)

        ' While the configuration is invalid nothing is intercepted, so CancelDefault keeps its
        ' incoming value and the IDE runs the command normally.
        If VMConfigIsNotValid Then Exit Sub

        ' The outer handler swallows any exception thrown by the cases, so a failure never reaches
        ' the IDE. CancelDefault then keeps whatever value a case had already set.
        Try

            Dim PrevCommand = PreviousCmdName

            ' Declared as Object but only ever holds True or False. It is passed to
            ' CompileAndUpload to select the GDB flow.
            Dim bIsGdbFlow As Object = False
            Dim vCmd As Command
            Try
                ' The lookup can throw for IDs that have no command object. Such commands are left
                ' entirely to Visual Studio.
                vCmd = App.Commands.Item(sGuid, ID)
            Catch e As Exception
                Exit Sub
            End Try
            If vCmd IsNot Nothing Then

            Dim sCmd$ = vCmd.Name
            ' An unnamed command cannot match any case, and it does not overwrite the recorded
            ' previous command.
            If sCmd = "" Then Exit Sub
            ' Recorded before the Select, so it holds the last named command seen, whether or not
            ' a case below handles it.
            PreviousCmdName = sCmd

            ' The order of the cases does not matter because each command name appears in only one
            ' of them.
            Select Case sCmd
                Case "Debug.StopDebugging"
                    'If this is Arduino, ensure the Stop command is not processed more than once.
                    Try
                        If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub
                        ' CmdRequestTerminateMIDebug works as a one-shot latch. The first Stop for
                        ' a sketch sets it and cancels the IDE stop; later Stops return at once
                        ' until other code clears the flag.
                        If CmdRequestTerminateMIDebug Then Exit Sub
                        CmdRequestTerminateMIDebug = True
                        miCmdsToRun = -1
                        CancelDefault = True ' do not allow the VS command to propagate forward.
                    Catch ex As Exception
                    End Try

                    ' Returns directly rather than reaching the closing cancel. A non-sketch
                    ' project or an exception in the block leaves the Stop to Visual Studio.
                    Exit Sub
                Case "Debug.AttachtoProcess", "Debug.AttachtoTarget"
                    Try
                        If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub
                    Catch e As Exception
                        traceMessage("Visual Micro was unable to determine the Startup or Active project.")
                        Exit Sub
                    End Try

                    Try
                        ' An attach made while the debugger is already in break or run mode is
                        ' left to the IDE. If reading the mode throws, the check is skipped and
                        ' the attach carries on.
                        If AppObject.Debugger.CurrentMode = dbgDebugMode.dbgBreakMode Or AppObject.Debugger.CurrentMode = dbgDebugMode.dbgRunMode Then
                            traceMessage("Visual Micro has not started the project because debugging is active.")
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try

                    ' The field is cleared and then recreated for the startup or active project,
                    ' so the board preferences read below belong to that project.
                    BuilderWrapper = Nothing
                    BuilderWrapperCreate(StartupOrActiveProject)
                    Try
                        ' For a non-GDB sketch the serial debugger is reattached to the last
                        ' target. A GDB sketch gets its local debugger properties set and the
                        ' local debugger launched. Both paths cancel the IDE attach, while an
                        ' exception here leaves the attach to Visual Studio.
                        If IsSketchProject(ActiveProject) Then
                            If Not IsGdbProject(StartupOrActiveProject, BuilderWrapper.getBoardPreferences) Then
                                SerialDebugAttachToLast(ActiveProject)
                                CancelDefault = True
                                Exit Sub
                            End If
                            Try
                                ' A failure to set the debugger properties is ignored, so the
                                ' launch still goes ahead with whatever properties are already in
                                ' place.
                                SetVCLocalDebuggerProps(StartupOrActiveProject, BuilderWrapper.getBoardPreferences)
                            Catch e As Exception
                            End Try
                            Helper.VSPackage.LaunchLocalDebugger(BuilderWrapper.getBoardPreferences)
                            CancelDefault = True
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                    Exit Sub
                Case "Debug.StartDebuggingandBreak"   ' This is VS Debug-->Attacch to active au menu.
                    Try
                        ' If a debug session is already active, the command passes through to
                        ' Visual Studio unchanged.
                        If AppObject.Debugger.CurrentMode = dbgDebugMode.dbgBreakMode Or AppObject.Debugger.CurrentMode = dbgDebugMode.dbgRunMode Then
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        ' For sketches only GDB boards are handled here. A non-GDB sketch, or a
                        ' failed wrapper creation, returns without cancelling. A non-sketch
                        ' project only has its debug state changed and still runs the IDE command.
                        If IsSketchProject(StartupOrActiveProject) Then
                            BuilderWrapper = Nothing
                            If BuilderWrapperCreate(StartupOrActiveProject) Is Nothing Then Exit Sub
                            If IsGdbProject(StartupOrActiveProject, BuilderWrapper.getBoardPreferences) Then
                                Helper.VSPackage.LaunchLocalDebugger(BuilderWrapper.getBoardPreferences)
                                CancelDefault = True
                                Exit Sub
                            End If
                        Else
                            DoChangeDebugState()
                        End If

                    Catch ex As Exception
                    End Try
                    Exit Sub
                Case "Build.SolutionConfigurations"
                    ' Switching configuration during a build is refused by cancelling the command.
                    If IsBusyBuilding Then CancelDefault = True : Exit Sub

                    Dim CurrConfigName = AppObject.Solution.SolutionBuild.ActiveConfiguration.Name

                    ' The name is read before the switch command runs, so this compares the
                    ' current configuration with the one recorded on the previous call. For
                    ' example, the first call reads "Debug" and only records it; after the user
                    ' moves to "Release", the next call reads "Release", sees a change and toggles
                    ' the selection.
                    If LastKnowConfigName <> "" And CurrConfigName <> LastKnowConfigName Then
                        ' Reload a project if the config changes from or to a MIDebug config for a .ino project 
                        Try
                            Dim oActiveProject As UIHierarchyItem = GetSelectedSolutionExplorerItem()
                            If oActiveProject IsNot Nothing Then
                                Try
                                    Dim oCpp = CType(oActiveProject.Object, EnvDTE.Project)
                                    If oCpp IsNot Nothing Then
                                        If IsSketchProject(oCpp) Then
                                            ' The two toggles leave the item in its original
                                            ' selection state.
                                            oActiveProject.[Select](vsUISelectionType.vsUISelectionTypeToggle)
                                            ' see microsoft.developer.vsx newsgroup message: Having problems switching build configurations in a C++ MFC project
                                            oActiveProject.[Select](vsUISelectionType.vsUISelectionTypeToggle)
                                            ' duplicated due to bug: KB823384 FIX: Setup May Be Enabled or Disabled in Error When You Switch to a Release Build in a Microsoft Visual C++ .NET Project
                                        End If
                                    End If
                                Catch e As Exception
                                End Try
                            End If
                        Catch e As Exception
                        End Try
                    End If
                    ' Recorded on every call, and the case then returns, so the configuration
                    ' command itself always runs in Visual Studio unless a build is busy.
                    LastKnowConfigName = CurrConfigName
                    Exit Sub
                Case "ClassViewContextMenus.ClassViewProject.Clean"
                    If IsBusyBuilding Then CancelDefault = True : Exit Sub
                    ' When a normal configuration name is set, cleans in any other configuration
                    ' are left to Visual Studio. When the setting is empty, the add-in's clean
                    ' applies in every configuration. The build cases below apply the same rule.
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If

                    ' This context-menu clean targets VMProjectToBuild rather than the active
                    ' project and prints no completion message. Afterwards it falls through to the
                    ' closing cancel.
                    If Not IsSketchProject(VMProjectToBuild) Then Exit Sub

                    ProjectCleanLastBuildTemp(VMProjectToBuild, False)

                Case "Build.CleanSelection"
                    If IsBusyBuilding Then CancelDefault = True : Exit Sub
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If

                    If Not IsSketchProject(ActiveProject) Then Exit Sub

                    ' The menu clean works on the active project only and then reports completion.
                    ProjectCleanLastBuildTemp(ActiveProject, False)
                    compilerMessage("Build Clean Complete")

                Case "Build.CleanSolution"
                    If IsBusyBuilding Then CancelDefault = True : Exit Sub
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If

                    ' The solution clean needs the active project to be a sketch, but then cleans
                    ' every sketch project in the solution. A failure on one project is swallowed
                    ' so the remaining projects are still cleaned.
                    If Not IsSketchProject(ActiveProject) Then Exit Sub

                    For Each currentproject In AppObject.Solution.Projects
                        Try
                            If IsSketchProject(currentproject) Then
                                ProjectCleanLastBuildTemp(currentproject, False)
                            End If
                        Catch e As Exception
                        End Try
                    Next

                    Try
                        ' The shared cores cache is deleted only when sharing and
                        ' clear-on-solution-clean are both enabled, and only from this
                        ' solution-level clean.
                        If AppSettings.CompilerSharedCoresCache And AppSettings.CompilerSharedCoresCacheClearOnSolutionClean Then
                            If IO.Directory.Exists(SketchBase.SharedCoresCachePathRoot) Then
                                IO.Directory.Delete(SketchBase.SharedCoresCachePathRoot, True)
                                compilerMessage("The shared cache for platform cores has been cleared.")
                                If AppSettings.MicroTutorialMode Then
                                    compilerMessage("  tip: Clean a project instead of a solution to preserve the shared cache.")
                                End If
                            End If
                        End If
                    Catch e As Exception
                        ' A failed delete reports the cache root as a file URI so the folder can
                        ' be found and removed by hand. The completion message below is still
                        ' printed.
                        builderMessage(" Unable to fully clear the cache. The cache folder can be removed manually: file:///" + New Uri(SketchBase.SharedCoresCachePathRoot).AbsolutePath.ToString)

                    End Try

                    compilerMessage("Solution Clean Complete")

                Case "Build.RebuildSolution", "Build.BuildSolution"
                    If IsBusyBuilding Then CancelDefault = True : Exit Sub

                    Dim bRebuildSolution As Boolean = False
                    ' Both solution commands share this path, and only the flag differs:
                    ' "Build.RebuildSolution" forces a rebuild of each project.
                    If sCmd = "Build.RebuildSolution" Then bRebuildSolution = True

                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then Exit Sub

                    If Not IsSketchProject(VMProjectToBuild) Then Exit Sub

                    QueryUserOptionsIfRequired()

                    ' Without the debug tool enabled the add-in neither builds nor cancels, so
                    ' Visual Studio goes on to perform its own build.
                    If Not DebugToolEnabled Then
                        builderMessage("Please support Visual Micro and purchase a license. Thank you.")
                        builderMessage("https://www.vendor.example/page/shop.aspx")
                        Exit Sub
                    End If

                    ' The debug state change and CompileBegin run once, before the per-project
                    ' loop.
                    DoChangeDebugState()
                    CompileBegin()

                    Dim nProjs = App.Solution.Projects.Count
                    Dim np As Integer
                    ' Solution.Projects is a 1-based collection, so the loop runs from 1 to Count.
                    ' Each sketch gets a freshly created wrapper, and a compile exception is
                    ' printed so the loop moves on to the next project. A failed wrapper creation
                    ' ends the whole command without cancelling the IDE build.
                    For np = 1 To nProjs
                        Dim currentproject As EnvDTE.Project = App.Solution.Projects.Item(np)
                        If IsSketchProject(currentproject) Then
                            BuilderWrapper = Nothing
                            If BuilderWrapperCreate(currentproject) Is Nothing Then Exit Sub
                            Try
                                CompileDo(currentproject, True, bRebuildSolution, False)
                            Catch e As Exception
                                compilerMessage(e.ToString)
                            End Try
                        End If
                    Next

                Case "ClassViewContextMenus.ClassViewProject.Debug.Startnewinstance", "ClassViewContextMenus.ClassViewProject.Debug.StepIntonewinstance", "ClassViewContextMenus.ClassViewProject.Deploy", "Build.DeploySelection"
                    If IsBusyBuilding Then CancelDefault = True : Exit Sub

                    ' Deploy the Debug build of project from selected code window. 
                    ' This system command usually does something like Deploy and Debug in one step (F5) BUT want to define deploy as just compile and upload, not do a debug.

                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then Exit Sub

                    If Not IsSketchProject(ActiveProject) Then Exit Sub

                    BuilderWrapper = Nothing
                    If BuilderWrapperCreate(ActiveProject) Is Nothing Then Exit Sub

                    ' Only the Deploy entries contain "Deploy". For example,
                    ' "Build.DeploySelection" changes the debug state, while the
                    ' start-new-instance and step-into entries set bIsGdbFlow instead.
                    If sCmd.IndexOf("Deploy") = -1 Then
                        bIsGdbFlow = True
                    Else
                        DoChangeDebugState()
                    End If
                    ' The fifth argument is the same one that receives bDoUpload in the start case
                    ' below, and it is False here.
                    CompileAndUpload(ActiveProject, bIsGdbFlow, False, True, False) ' Need to choose a menu entry that does not attempt to attach to the serial port after upload, or attach debugpp workflows.
                Case "ClassViewContextMenus.ClassViewProject.Rebuild", "ClassViewContextMenus.ClassViewProject.Build", "Build.RebuildOnlyProject", "Build.RebuildSelection", "Build.BuildOnlyProject", "Build.BuildSelection"
                    If IsBusyBuilding Then CancelDefault = True : Exit Sub

                    'Rebuild the selected project
                    ' Need the debug pp tools to modify the code within the selected project before generating the temporary sketch files
                    Dim bRebuild As Boolean = False
                    ' Any name containing "Rebuild", such as "Build.RebuildSelection", requests a
                    ' full rebuild. "Build.BuildSelection" leaves bRebuild False.
                    If sCmd.IndexOf("Rebuild") > -1 Then bRebuild = True

                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then Exit Sub

                    ' This case tests and compiles ActiveVSProject rather than ActiveProject or
                    ' VMProjectToBuild.
                    If Not IsSketchProject(ActiveVSProject) Then Exit Sub

                    BuilderWrapper = Nothing
                    If BuilderWrapperCreate(ActiveVSProject) Is Nothing Then Exit Sub

                    ' Compilation only, with no upload. Afterwards the case falls through to the
                    ' closing cancel so the IDE build does not also run.
                    Compile(ActiveVSProject, True, bRebuild, True)

                Case "Debug.Start", "Debug.StartWithoutDebugging", "Debug.StepOver", "Debug.StepInto", "Build.DeploySolution"
                    ' Left ctrl-F5 kicks off "Debug.StartWithoutDebugging"
                    ' F5 which kicks off the debug proccess in VS2010 calls both "Debug.Start","Debug.StartWithoutDebugging" events.
                    ' RC is calling "Debug.Start"

                    If StartupProject IsNot Nothing _
                            AndAlso (StartupProject.Kind.ToString <> "{e66e83b9-2572-4076-b26e-6be79ff3018a}" And StartupProject.Kind.ToString.ToUpper <> "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}") Then Exit Sub

                    ' Execution reaches here only when there is no startup project, or when the
                    ' startup project is of one of the two project kinds checked above. A start
                    ' issued while a build is busy clears the flag and is cancelled.
                    If IsBusyBuilding Then
                        IsBusyBuilding = False
                        'Note: IsBusyBuilding is flagged if the builder was already processing and the user click debug/start again.
                        'we cannot do a debug state change between building and starting.
                        CancelDefault = True
                        Exit Sub
                    End If

                    Dim bDoUpload As Object = False

                    ' Only arduino should pass through all this code

                    If IsBusyBuilding Then CancelDefault = True : Exit Sub
                    traceMessage("Starting the build process")
                    Try
                        ' If the project cannot be resolved, a trace is written and the command is
                        ' left to Visual Studio.
                        If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub
                    Catch e As Exception
                        traceMessage("Unable to establish a Startup or Active project")
                        Exit Sub
                    End Try
                    traceMessage("Begin build a valid sketch .ino project")

                    Try
                        If AppObject.Debugger.CurrentMode = dbgDebugMode.dbgBreakMode Or AppObject.Debugger.CurrentMode = dbgDebugMode.dbgRunMode Then
                            traceMessage("Project has not been started because native debugging is active")
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                    traceMessage("VS is not in native debug mode. The build can progress. Checking configuration name.")


                    Try
                        ' Trim makes a whitespace-only setting count as empty here, unlike in the
                        ' other cases. An exception while reading the configuration lets the build
                        ' proceed.
                        If AppSettings.CompileNormalConfigurationName.Trim <> "" AndAlso AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                    traceMessage("Configuration is allowed for Arduino build.")
                    traceMessage("Check if Visual Micro debug is running and apply workflows.")

                    Try
                        ' When a debug listener is active, starting without debugging first
                        ' changes the debug state. The listener may then take over the start
                        ' completely, in which case the IDE start is cancelled.
                        If ActiveDebugListener IsNot Nothing Then
                            If sCmd = "Debug.StartWithoutDebugging" Then
                                traceMessage("Starting without debug and vm debug is running. Stop the debugger and apply state change.")
                                DoChangeDebugState()
                            End If
                            Try
                                If ActiveDebugListener.OnAppStartWithDebugClicked() Then
                                    traceMessage("Starting with debug has completed. Cancelling standard VS build and exiting command.")
                                    CancelDefault = True
                                    Exit Sub
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                    traceMessage("Active debug workflows where not required.")

                    ' The debug-start commands select the GDB flow and leave bDoUpload False.
                    ' "Debug.StartWithoutDebugging" and "Build.DeploySolution" set bDoUpload
                    ' instead.
                    If sCmd = "Debug.Start" Or sCmd = "Debug.StepOver" Or sCmd = "Debug.StepInto" Then
                        ' standard code path VS2010: Debug, Start works as expected.
                        traceMessage("Setting: Is VS Start Debug command")

                        bIsGdbFlow = True
                    Else
                        bDoUpload = True
                    End If

                    traceMessage("Test if GDB project and GDB is installed?")

                    ' A GDB board forces the GDB flow even for start-without-debugging, so
                    ' bIsGdbFlow and bDoUpload can both be True at once.
                    If IsGdbProject(StartupOrActiveProject, SketchEditor.getBoardPreferences) Then
                        bIsGdbFlow = True
                        traceMessage("Setting: Is VS Start Debug command")
                    End If

                    Dim bDidDoUpload As Boolean
                    Try
                        traceMessage("Try do compile and upload")
                        ' If this throws, bDidDoUpload keeps its default of False. The GDB launch
                        ' below is then skipped, but the command is still cancelled at the end.
                        bDidDoUpload = CompileAndUpload(StartupOrActiveProject, bIsGdbFlow, False, True, bDoUpload) ' Need to choose a menu entry that does not attempt to attach to the serial port after upload, or attach debugpp workflows.
                        traceMessage("Compile and upload completed")
                    Catch ex As Exception
                        traceMessage("*Compile and upload error: " + ex.ToString)
                    End Try
                    Try
                        ' Only a GDB flow whose compile and upload reported success gets this far.
                        ' When bDoUpload is True the properties are still set but the launch is
                        ' skipped. For example, "Debug.Start" on a GDB board launches the local
                        ' debugger, while start-without-debugging on the same board does not.
                        If bIsGdbFlow = True And bDidDoUpload = True Then
                            traceMessage("Last command was debug and upload completed OK")
                            Try
                                traceMessage("If gdb then launch local gdb debugger")
                                If IsGdbProject(StartupOrActiveProject, SketchEditor.getBoardPreferences) Then
                                    Try
                                        SetVCLocalDebuggerProps(StartupOrActiveProject, SketchEditor.getBoardPreferences)
                                    Catch ex As Exception
                                    End Try
                                    If bDoUpload = False Then Helper.VSPackage.LaunchLocalDebugger(BuilderWrapper.getBoardPreferences)
                                    CancelDefault = True
                                    Exit Sub
                                End If
                            Catch ex As Exception
                                ' An error while resolving GDB is traced, and control carries on
                                ' to the closing cancel.
                                traceMessage("*Error resolving gdb. Continue without gdb debug: " + ex.ToString)
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                    traceMessage("Start command is fully processed and handled by Visual Micro")
                Case Else
                    ' Any command not listed above is left untouched.
                    Exit Sub
            End Select

            End If

            ' Reached by each case that ran to its end without Exit Sub. From here Visual Studio
            ' does not also execute its own version of the command.
            traceMessage("Visual Micro handled this event and prevented Visual Studio from continuing.")
            CancelDefault = True
        Catch ex As Exception


        End Try

    End Sub

End Class
