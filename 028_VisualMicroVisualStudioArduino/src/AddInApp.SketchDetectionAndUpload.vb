' Detects whether a Visual Studio project or loose document is a sketch, switches the sketch UI to
' match, and runs the compile, upload and post-upload debug or serial steps. IsSketchProject and
' _IsSketchProject check the project kind and look for a master sketch file named after the
' project. A positive result is cached in _lastSketchProject and pushes the project's board, port
' and programmer into DefaultBoard, SelectedPort and the status bar text. CompileAndUpload
' compiles on a background task, then either hands the upload to a serial viewer that already
' holds the port or uploads itself. After a successful upload it may start a debugger, a gdb
' launch or a serial monitor. The _SerialViewerUserControl and _SerialViewerToolWindow fields are
' always set together from the same index, so later code uses a matching viewer and window pair.
Imports EnvDTE
Imports Microsoft.VisualStudio.CommandBars
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Extensibility
Imports System.Resources
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.VisualStudio.OLE.Interop
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports System.Threading
Imports System.Diagnostics
Imports System.Threading.Tasks
Imports System.ComponentModel.Design
Imports System.Collections.Generic
Imports Visual.Micro.McuUtils
Imports Visual.Micro.ContentTypes
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.TorneZaAPI
Imports System.Windows.Forms.Design
Imports Newtonsoft.Json
Imports Visual.Micro.TorneZaAPI.serial
Imports Visual.Micro.TaskDialog
Imports Visual.Micro.Processing.Sketch
Imports Form = System.Windows.Forms.Form
Imports System.Runtime.CompilerServices
Imports Visual.Micro.MpideDebuggerServices
Imports Visual.Micro.Arduino.Constants

Partial Public Class AddInApp : Inherits SketchAddInAppBase : Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer, IWin32Window



    ''' <summary>
    ''' Writes the message and then the full exception text to the active output pane through late
    ''' binding; no line break is added between or after them.
    ''' </summary>
    Sub TraceException(ByVal sMsg As String, ex As Exception)
        CObj(AppObject).ToolWindows.OutputWindow.ActivePane.OutputString(sMsg)
        CObj(AppObject).ToolWindows.OutputWindow.ActivePane.OutputString(ex.ToString)
    End Sub


    ''' <summary>
    ''' Any failure, such as a missing property or a Nothing Value whose ToString throws, is
    ''' swallowed and gives "".
    ''' </summary>
    Private Function GetPropertyString(ByVal oProperties As Properties, ByVal sName As String) As String
        Try
            Return oProperties.Item(sName).Value.ToString
        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns Nothing instead of throwing when the named property is absent.
    ''' </summary>
    Private Function FindPropertyByName(ByVal oProperties As Properties, ByVal sName As String) As [Property]
        Try
            Return oProperties.Item(sName)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Clearing the cache means the next _IsSketchProject call cannot match the new project by name
    ''' against a stale entry, so the file-based check runs again.
    ''' </summary>
    Private Sub _events_ProjectAdded(Project As Project) Handles _AppEvents.ProjectAdded
        _lastSketchProject = Nothing
    End Sub
    Private Sub DocumentEvents_DocumentOpened(ByVal Document As Document) Handles _DocEvents.DocumentOpened
        If VMConfigIsNotValid Then Exit Sub
        ' SilentFileOpen is a one-shot flag: the first open event after it is set is skipped, and
        ' the flag is reset.
        If SilentFileOpen Then
            SilentFileOpen = False
            Exit Sub
        End If
        traceMessage("OnDocumenetOpened: " & Document.FullName)

        Dim sfile As String = Document.FullName

        ' Acts only when auto-open or auto-create is enabled and this path is not already the
        ' sketch waiting to be opened, so the same sketch is not offered twice.
        If _SketchToAutoOpen <> sfile AndAlso (AppSettings.AutoOpen Or AppSettings.AutoCreate) Then
            If (sfile.ToLower.EndsWith(".pde") Or sfile.ToLower.EndsWith(".ino")) Then
                Try
                    ' Continues only when the solution has no saved path, its first project has no
                    ' file path, and that project holds exactly one item. Any exception here, for
                    ' example when there is no first project, ends the handler quietly.
                    If AppObject.Solution.FullName <> "" Then Exit Sub
                    If AppObject.Solution.Projects.Item(1).FullName <> "" Then Exit Sub
                    If AppObject.Solution.Projects.Item(1).ProjectItems.Count <> 1 Then Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try
                ' The master sketch file is named after its folder. Opening C:\Work\Blink\led.ino
                ' gives the candidates C:\Work\Blink\Blink.pde and C:\Work\Blink\Blink.ino.
                Dim samefileinfo As New FileInfo(Document.FullName)
                Dim sameSketchName = samefileinfo.DirectoryName & "\" & samefileinfo.Directory.Name
                Dim samePrmName = sameSketchName & ".pde"
                Dim sameInoName = sameSketchName & ".ino"
                ' When the opened file is not the master itself, the master is looked up on disk.
                ' The .ino check runs last, so it wins when both files exist. If neither exists,
                ' nothing is offered.
                If samefileinfo.FullName.ToLower <> samePrmName.ToLower And samefileinfo.FullName.ToLower <> sameInoName.ToLower Then
                    samefileinfo = Nothing

                    Dim sameinoFi = New FileInfo(sameInoName)
                    Dim samePrmFi = New FileInfo(samePrmName)
                    If samePrmFi.Exists Then samefileinfo = samePrmFi
                    If sameinoFi.Exists Then samefileinfo = sameinoFi
                    If samefileinfo Is Nothing Then Exit Sub
                End If

                If samefileinfo.Exists Then
                    sfile = samefileinfo.FullName
                    ' Any answer other than No queues the sketch: the opened document is
                    ' remembered for closing, and the master path is remembered for opening.
                    If MsgBox("Would you like to open a project for sketch '" & samefileinfo.Directory.Name & "'?", MsgBoxStyle.YesNo) <> MsgBoxResult.No Then
                        _DocToAutoClose = Document
                        _SketchToAutoOpen = sfile
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no active document the sketch UI is turned off. A document inside a project defers to
    ''' the project test. A loose document counts when its name contains .pde or .ino anywhere,
    ''' because IndexOf is used, so a name such as "a.ino.bak" also counts.
    ''' </summary>
    Private Sub Activated_UIConfigureForSketch()
        If AppObject.ActiveDocument Is Nothing Then
            UIConfigureForSketch(False)
        ElseIf AppObject.ActiveDocument.ProjectItem IsNot Nothing Then
            UIConfigureForSketch(IsSketchProject(AppObject.ActiveDocument.ProjectItem.ContainingProject))
        Else
            If AppObject.ActiveDocument.Name.ToLower.IndexOf(".pde") <> -1 Or AppObject.ActiveDocument.Name.ToLower.IndexOf(".ino") <> -1 Then
                UIConfigureForSketch(True)
            Else
                UIConfigureForSketch(False)
            End If
        End If

    End Sub

    Public Sub UIConfigureForSketch(ByVal isSketch As Boolean)
        ' Does nothing while shutting down or before the UI has been set up. The enabled flag is
        ' only assigned when it actually changes.
        If IsShuttingDown OrElse Not _UIIsSet Then Exit Sub
        If sketchProjectUIEnabled <> isSketch Then sketchProjectUIEnabled = isSketch

        isSketch = False
        ' The selection-based check calls IsSketchProject, which can refresh _lastSketchProject,
        ' the default board, the port and the status bar text as side effects.
        Dim oProject As Project = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem)
        If oProject IsNot Nothing Then isSketch = IsSketchProject(oProject)


        If IsShuttingDown Then Exit Sub


    End Sub
    ''' <summary>
    ''' Clears the cached serial port list and marks the UI as not set. After that,
    ''' UIConfigureForSketch returns early until _UIIsSet is set again.
    ''' </summary>
    Public Sub UICleanUp(Optional ByVal bTemporary As Boolean = False)
        If Not _UIIsSet Then Exit Sub

        _SerialPortsList = ""

        _UIIsSet = False

    End Sub

    Public Function IsSketchProject() As Boolean
        Return IsSketchProject(ActiveProject)
    End Function
    ''' <summary>
    ''' Checks for a file named after projectName beside the project file. The order is root .ino,
    ''' src\.ino, root .pde, then src\.pde, and the first one found wins. For
    ''' C:\P\Blink\Blink.vcxproj with only src\Blink.ino, the result is C:\P\Blink\src\Blink.ino. An
    ''' exception gives Nothing.
    ''' </summary>
    Public Function GetSketchMasterInoCodeIncluded(ByVal oProject As Object, ByVal projectName As String) As String
        If oProject Is Nothing Then Return False
        Try
            Dim FullName As String = New FileInfo(oProject.FullName).DirectoryName

            If File.Exists(FullName & "\" & projectName & ".ino") Then
                Return FullName & "\" & projectName & ".ino"
            End If
            If File.Exists(FullName & "\" & "src" & "\" & projectName & ".ino") Then
                Return FullName & "\" & "src" & "\" & projectName & ".ino"
            End If
            If File.Exists(FullName & "\" & projectName & ".pde") Then
                Return FullName & "\" & projectName & ".pde"
            End If
            If File.Exists(FullName & "\" & "src" & "\" & projectName & ".pde") Then
                Return FullName & "\" & "src" & "\" & projectName & ".pde"
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Every positive result, including a cache hit, notifies SketchBase.CurrentSolution with the
    ''' solution's full path.
    ''' </summary>
    Public Function IsSketchProject(ByVal oProject As Object) As Boolean
        If _applicationObject Is Nothing Then Return False
        Dim result As Boolean = _IsSketchProject(oProject)
        If result Then
            SketchBase.CurrentSolution.OnOpened(_applicationObject.Solution.FullName)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Any exception in the whole check gives False.
    ''' </summary>
    Public Function _IsSketchProject(ByVal oProject As Object) As Boolean
        Try
            If oProject Is Nothing Then Return False
            Try 'check if project has code model (ie is a code project)
                Dim sGuid As String = "{e66e83b9-2572-4076-b26e-6be79ff3018a}"
                ' Accepts only two fixed kind GUIDs or the miscellaneous-files kind. The first and
                ' third comparisons upper-case Kind, but the sGuid comparison matches its
                ' lowercase text exactly.
                If oProject.Kind.ToString.ToUpper <> "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}" And oProject.Kind.ToString <> sGuid And oProject.kind.ToString.ToUpper <> EnvDTE.Constants.vsProjectKindMisc Then
                    Return False
                End If
                If oProject.ProjectItems Is Nothing Then Return False
            Catch ex As Exception
                ' When reading Kind or ProjectItems throws, the project is still considered only
                ' if folder-only C++ projects are supported.
                If Not (canDoCppDirOnlyProjects) Then Return False
                'we want to accept non code projects not just code projects, 
                'this allows C#/VB projects that use building to compile the sketch
                'and the vso build/sln build task.
            End Try

            Dim IsValid As Boolean

            Dim lookupProject As Object = oProject
            ' For folder-only projects, the file path, name, board and port lookups below use the
            ' TorveZaProject object, while the cache still stores the original oProject.
            If canDoCppDirOnlyProjects Then
                Dim folderProject As TorveZaProject = GetTorveZaProjectFromCacheOrNew(oProject)
                If folderProject.IsFolderOnly Then
                    lookupProject = folderProject
                End If
            End If


            ' Cache hit: the same object, or any project with the same Name, returns True without
            ' checking files. If comparing throws, for example because the cached object no longer
            ' answers, the cache is cleared and the full check runs.
            If _lastSketchProject IsNot Nothing Then
                Try
                    Dim areSameIsh As Boolean = False
                    If _lastSketchProject Is oProject Then
                        areSameIsh = True
                    ElseIf _lastSketchProject.Name = oProject.Name Then
                        areSameIsh = True
                    End If
                    If areSameIsh Then
                        Return True
                    End If

                Catch ex As Exception
                    _lastSketchProject = Nothing
                End Try
            End If

            ' The lookup path must contain ProjectFileExt somewhere. The test uses a
            ' case-sensitive IndexOf, not an ending match.
            If lookupProject.FullName.IndexOf(ProjectFileExt) = -1 Then
                Return False
            End If


            IsValid = False
            'Project Property check isn't the best, so we go file based instead

            If Not IsValid Then
                Try

                    ' The project is a sketch only when a master file named after the project
                    ' exists, using GetSketchMasterInoCodeIncluded's search order.
                    If GetSketchMasterInoCodeIncluded(lookupProject, lookupProject.Name) IsNot Nothing Then IsValid = True

                Catch ex As Exception

                End Try
            End If

            If IsValid Then

                ThreadHelper.JoinableTaskFactory.Run(
                    Function()
                        Return System.Threading.Tasks.Task.Run(Sub()
                                                               End Sub)
                    End Function)

            End If

            If IsValid Then

                ' The cache is set before the board and port work. Exceptions there are swallowed,
                ' so the result stays True even if they fail.
                _lastSketchProject = oProject

                Try
                    ' The project's board, when found, becomes DefaultBoard. A non-empty project
                    ' port replaces SelectedPort, and an empty one leaves the previous port in
                    ' place.
                    Dim selBoard As Board = SelectedBoard(lookupProject)
                    If selBoard IsNot Nothing Then
                        DefaultBoard = SelectedBoard(lookupProject)
                    End If

                    Dim s As String = GetProjectPort(lookupProject)
                    If s <> "" Then SelectedPort = s

                    Dim useProgrammer As String = GetProjectBoardOptionProperty("vm.upload.useprogrammer", lookupProject, selBoard)
                    Dim programmerName As String = ""
                    Try
                        programmerName = GetProjectBoardOptionProperty("vm.programmer_name", lookupProject, selBoard)
                    Catch ex As Exception

                    End Try
                    Dim portText As String = ""
                    ' The status suffix shows the programmer name when vm.upload.useprogrammer is
                    ' "1" and a name is set; otherwise it shows the selected port, if there is
                    ' one.
                    If useProgrammer = "1" And programmerName <> "" Then
                        portText = programmerName
                    ElseIf (SelectedPort <> "") Then
                        portText = SelectedPort
                    End If


                    If portText <> "" Then
                        Dim staturbar As String = Helper.VSPackage._lastStatusBarMessage
                        ' An earlier " using ..." suffix is cut only when it comes after the last
                        ' apostrophe, so text inside a quoted name survives. "Build 'x' using
                        ' COM3" becomes "Build 'x' using COM5". "Build 'a using b'" is not cut and
                        ' becomes "Build 'a using b' using COM5".
                        Dim usingPos As Integer = staturbar.LastIndexOf(" using ")
                        If (usingPos > -1) Then
                            If (usingPos > staturbar.LastIndexOf("'"c)) Then
                                staturbar = staturbar.Substring(0, usingPos)
                            End If
                        End If
                        Helper.VSPackage._lastStatusBarMessage = staturbar & " using " & portText
                    End If


                Catch ex As Exception
                End Try


                Return True
            End If
            Return False
        Catch ex As Exception
        End Try
        Return False
    End Function


    Private Sub _DocEvents_DocumentSaved(ByVal Document As Document) Handles _DocEvents.DocumentSaved
        If (VMConfigIsNotValid) Then Exit Sub
        ' Saving a .pde or .ino file only sets a flag that a refresh is needed; no refresh runs
        ' here.
        If Document.FullName.ToLower.EndsWith(".pde") Or Document.FullName.ToLower.EndsWith(".ino") Then
            ProjectIntelliRefreshRequired = True
        End If
    End Sub

    Private Sub ActivateExistingSerial(ByVal sPortName As String)
    End Sub

    ''' <summary>
    ''' Returns True only when a serial viewer takes over the upload, or when the upload completes
    ''' and noLaunchDebug is False. A licence check failure, a missing builder, a failed compile or
    ''' any exception gives False.
    ''' </summary>
    Private Function CompileAndUpload(ByVal oProject As Project, Optional ByVal IsDebugStartCommand As Boolean = False, Optional ByVal IsUploadLast As Boolean = False, Optional ByVal UseGdbIfAvailable As Boolean = False, Optional ByVal noLaunchDebug As Boolean = False) As Boolean
        If oProject Is Nothing Then Return False

        If Not DebugToolEnabled Then
            ShowUnlicensedOutputWindowMessage()
            Return False
        End If


        ' The shared BuilderWrapper is reset before a builder is created for this project.
        BuilderWrapper = Nothing

        Dim bldr As SketchEditor = BuilderWrapperCreate(oProject, True)
        If bldr Is Nothing Then Return False

        Dim IsValid As Boolean = False



        ' Compile runs on a thread-pool task while JoinableTaskFactory.Run blocks this thread
        ' until the task ends. IsValid is written inside the lambda and read only after Run
        ' returns.
        ThreadHelper.JoinableTaskFactory.Run(
            Function()
                Return System.Threading.Tasks.Task.Run(Sub()
                                                           IsValid = Compile(oProject, IsDebugStartCommand, False, UseGdbIfAvailable)
                                                       End Sub)
            End Function)

        If IsValid Then

            ' The port is also copied to the shared SketchEditor.SerialUploadPortName.
            ' OpenOrReStartDebuggerAfterUpload falls back to that value when no debug LocalPort is
            ' set.
            bldr.SerialUploadPortName = GetProjectPort(oProject)
            SketchEditor.SerialUploadPortName = bldr.SerialUploadPortName

            ' The settings saved as type Compile are saved again as type Upload and then reloaded
            ' under Upload, so the upload uses the compile-time values.
            Dim uploadSettings As New ProgramSettings(bldr.SketchFullName, "Compile")
            uploadSettings.SaveAsType("Upload")
            uploadSettings = New ProgramSettings(bldr.SketchFullName, "Upload")


            bldr.ProgramSettings = uploadSettings
            Try
                ' Applies only to serial uploads, not programmer uploads. If an open viewer owns
                ' the port, the upload is delegated to SuspendAndUpload, PSUploaded records the
                ' settings, and True is returned straight away without the debug launch steps. A
                ' viewer whose port is closed is only marked JustUploaded, and the normal upload
                ' runs.
                If bldr.SerialUploadPortName <> "" And Not bldr.ProgrammerUploadUsing Then
                    Dim index As Integer = SerialViewerIndexOfPort(bldr.SerialUploadPortName)

                    If index > -1 Then
                        _SerialViewerUserControl = SerialViewerUserControls(index)
                        _SerialViewerToolWindow = _SerialViewerToolWindows(index)
                        If _SerialViewerUserControl IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed AndAlso _SerialViewerUserControl.PortName = bldr.SerialUploadPortName AndAlso _SerialViewerUserControl.SerialPort IsNot Nothing Then
                            If _SerialViewerUserControl.SerialPort.IsOpen Then
                                PSUploaded = uploadSettings
                                _SerialViewerUserControl.SuspendAndUpload(bldr)
                                Return True
                            Else
                                _SerialViewerUserControl.JustUploaded = True
                            End If
                        End If
                    End If

                End If


                Try
                    Dim uploadComplete As Boolean = False

                    ' For this programmer name, the IDE's Tools.DeviceProgramming command counts
                    ' as the upload. If the command throws, the normal upload runs instead.
                    If bldr.ProgrammerUploadUsing AndAlso bldr.ProgrammerName = "atmel_studio_device_programming" Then
                        Try
                            AppObject.ExecuteCommand("Tools.DeviceProgramming")
                            uploadComplete = True
                        Catch ex As Exception
                            'can't start device programming, as its already loaded, so use normal upload as normal.
                        End Try
                    End If

                    If uploadComplete = False Then
                        Dim verbose As Boolean = CanUploadVerbose(bldr.boardPreferences)
                        Try
                            ' An exception from Upload becomes a builder message and leaves
                            ' uploadComplete False. The Finally block stops the deploy animation
                            ' in every case.
                            Try
                                AppObject.StatusBar.Animate(True, vsStatusAnimation.vsStatusAnimationDeploy)
                                uploadComplete = bldr.Upload(verbose)
                            Catch ex As System.Exception
                                builderMessage("Upload failed: " + ex.Message)
                            End Try
                        Finally
                            AppObject.StatusBar.Animate(False, vsStatusAnimation.vsStatusAnimationDeploy)
                        End Try

                    End If


                    ' For gdb projects, the build output is copied into the VS output directory
                    ' when that directory exists and differs from the project folder. The local
                    ' debugger properties are then updated, and this happens even if the upload
                    ' failed.
                    If IsGdbProject(oProject, bldr.getBoardPreferences) Then
                        'debugging case only.
                        Try
                            Dim sPath As String = GetVSProjectOutputDirectory(oProject, "")
                            If Not String.IsNullOrEmpty(sPath) Then
                                Dim newDir As DirectoryInfo = New DirectoryInfo(sPath)
                                If Not String.IsNullOrEmpty(newDir.FullName) And (newDir.FullName) <> IO.Path.GetDirectoryName(oProject.FileName) AndAlso newDir.Exists Then
                                    bldr.Sketch.CopyOutputToFinalBuildFolder(newDir)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        'then update the final binary location to the original build location
                        SetVCLocalDebuggerProps(oProject, bldr.getBoardPreferences)
                    End If

                    Dim useGdbDuringCompile = uploadComplete
                    ' With DebugEnabled set to "1", only a debug-start command opens the debugger,
                    ' or shows the web debugger message when exporting for the web debugger.
                    ' Otherwise a gdb project with IsDebugStart "1" launches gdb for the last
                    ' build, or the serial monitor opens if that setting is on. A successful
                    ' upload with noLaunchDebug True still falls through to False.
                    If useGdbDuringCompile And Not noLaunchDebug Then
                        Dim isDebug As String = uploadSettings.GetDebugProperty("DebugEnabled")
                        If isDebug = "1" Then
                            If IsDebugStartCommand Then
                                'ok so this is a debug command, so launch a debugger
                                UIYield()
                                If AppSettings.CompilerExportWebDebugger Then
                                    showSoftDebugRunWithWebDebugMsg()
                                Else
                                    OpenOrReStartDebuggerAfterUploadThreadSafe(oProject, uploadSettings)

                                End If
                            End If
                        Else
                            If IsGdbProject(oProject, bldr.getBoardPreferences) And uploadSettings.GetCompileProperty("IsDebugStart") = "1" Then
                                LaunchDebuggerForLastBuild(uploadSettings)

                            ElseIf AppSettings.UploadAutoOpenSerialMonitor Then ' should we open a serial monitor?
                                ShowSerialToolWindowThreadSafe("", "")
                            End If
                        End If

                        Return True
                    End If
                Catch ex As Exception
                End Try



            Catch ex As Exception
            End Try

        End If

        Return False


    End Function


    ''' <summary>
    ''' JoinableTaskFactory.Run blocks the caller until the work ends, while letting that work
    ''' switch to the main thread without deadlocking.
    ''' </summary>
    Friend Sub OpenOrReStartDebuggerAfterUploadThreadSafe(ByVal oProject As Project, ByVal uploadSettings As ProgramSettings)
        ThreadHelper.JoinableTaskFactory.Run(
            Async Function()
                ' Tool windows and WinForms controls are touched inside
                ' OpenOrReStartDebuggerAfterUpload, so the work is moved to the main thread first.
                Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                OpenOrReStartDebuggerAfterUpload(oProject, uploadSettings)
            End Function)
    End Sub

    Friend Sub OpenOrReStartDebuggerAfterUpload(ByVal oProject As Project, ByVal uploadSettings As ProgramSettings)
        ' Does nothing unless SupportBronze is set. The port comes from the debug LocalPort,
        ' falling back to the last upload port. The speed comes from LocalPortSpeed, falling back
        ' to RemotePortSpeedWrittenToDebugSource.
        If SketchBase.SupportBronze Then

            Dim sDebugPort As String = ""
            Dim sDebugportSpeed As String = ""
            sDebugPort = uploadSettings.GetDebugProperty("LocalPort")
            sDebugportSpeed = uploadSettings.GetDebugProperty("LocalPortSpeed")

            If sDebugPort = "" Then
                sDebugPort = SketchEditor.SerialUploadPortName
            End If

            If sDebugportSpeed = "" Then
                Dim sPortSpeed As String = uploadSettings.GetDebugProperty("RemotePortSpeedWrittenToDebugSource")
                If sPortSpeed <> "" Then
                    sDebugportSpeed = sPortSpeed
                End If
            End If


            Dim builder As SketchEditor = BuilderWrapperCreate(oProject, True)
            ' In web debugger mode, the chosen port and speed are saved as the Last* debug
            ' properties, the pre-open hook action runs, and the serial viewer is left alone.
            If builder.boardPreferences.[get]("vm.live_debugger.use_web_debugger") = "true" Then
                uploadSettings.SetDebugProperty("LastSerialPortSpeed", sDebugportSpeed)
                uploadSettings.SetDebugProperty("LastSerialPort", sDebugPort)
                uploadSettings.Save()

                builder.runActions("hooks.vmlaunch.vm_web_debugger_preopen")
                Exit Sub
            End If


            ' A match sets both shared viewer fields to the same index, so the window and the
            ' control belong together.
            Dim index As Integer = SerialViewerIndexOfPort(sDebugPort)
            If index > -1 Then
                _SerialViewerUserControl = SerialViewerUserControls(index)
                _SerialViewerToolWindow = _SerialViewerToolWindows(index)
            End If

            If index > -1 Then

                If _SerialViewerUserControl IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed Then
                    'just to reopened the debugger

                    _SerialViewerToolWindow.Show()
                    _SerialViewerUserControl.IsCloseing = False

                    Dim nSpeed As Integer = 0
                    ' An empty or non-numeric speed parses to 0 and becomes 115200, while "9600"
                    ' stays 9600. The speed is added to the dropdown if missing and then selected.
                    ' If a port was open when the selection changed, its connect box is unchecked
                    ' so the old connection closes.
                    Integer.TryParse(sDebugportSpeed, nSpeed)
                    If nSpeed = 0 Then nSpeed = 115200

                    _SerialViewerUserControl.CanSavePortSpeed = False
                    If _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nSpeed.ToString) = -1 Then
                        _SerialViewerUserControl.txtPortSpeed.Items.Add(nSpeed.ToString)
                    End If
                    If _SerialViewerUserControl.txtPortSpeed.SelectedIndex <> _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nSpeed.ToString) Then
                        _SerialViewerUserControl.txtPortSpeed.SelectedIndex = _SerialViewerUserControl.txtPortSpeed.Items.IndexOf(nSpeed.ToString)

                        If _SerialViewerUserControl.SerialPort IsNot Nothing AndAlso _SerialViewerUserControl.SerialPort.IsOpen Then
                            'close old port, open new port
                            _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                        End If
                    End If

                    ' If the viewer already holds the upload port open and connected, nothing more
                    ' is needed. If the port is closed but the box is still checked, the box is
                    ' unchecked to match.
                    If SketchEditor.SerialUploadPortName = sDebugPort AndAlso _SerialViewerUserControl.SerialPort IsNot Nothing Then
                        If _SerialViewerUserControl.SerialPort.IsOpen Then
                            'if serial is actually open and connected then we are done
                            If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                                Return ' we are done so return.
                            End If
                        Else
                            If _SerialViewerUserControl.BtnConnectDisconnect.Checked Then
                                _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                            End If
                        End If

                    End If
                    ' After the debug session restarts, an unchecked box is checked to connect. An
                    ' already connected port instead has its stale input discarded.
                    _SerialViewerUserControl.ReStartDebugSession(oProject)
                    If (Not _SerialViewerUserControl.BtnConnectDisconnect.Checked) Then
                        _SerialViewerUserControl.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, True)
                    ElseIf Not _SerialViewerUserControl.SerialPort Is Nothing AndAlso Not _SerialViewerUserControl.IsDisposed Then
                        _SerialViewerUserControl.SerialPort.DiscardInBuffer()
                    End If

                End If

            Else
                'no serial monitor open? then open one
                If sDebugportSpeed = "" Then sDebugportSpeed = "115200"
                ' No viewer holds this port, so a new serial window opens, with the speed
                ' defaulting to "115200" when none is known.
                ShowSerialToolWindowThreadSafe(sDebugPort, sDebugportSpeed)

            End If

        End If


    End Sub

End Class
