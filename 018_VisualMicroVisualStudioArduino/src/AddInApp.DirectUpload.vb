' Adds to the add-in class the commands that re-run board tools without a fresh build: starting an
' external debugger for the last build, uploading a sketch's web files, and re-uploading the last
' build. Both upload commands first run the debug tool check, load a sketch for the startup or
' active project only when the editor has none, reset and show the compiler pane, then take the
' upload port from the project. UploadLastBuild reads the saved Upload settings, or falls back to
' the Compile ones. It hands the upload to an open serial viewer on the same port when there is
' one; otherwise it uploads directly and may restart the debugger.
Imports VB = Microsoft.VisualBasic

Imports System.IO
Imports System.ComponentModel

Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars

Imports System.Xml.XPath
Imports Microsoft.Win32

Imports LibShared

Imports Visual.Micro.ProgramConfiguration

Imports Visual.Micro.Utils
Imports Visual.Micro.IDE
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Visual.Studio.Arduino.compile_menu.AddInApp
Imports Visual.Micro.Visual.Studio.Arduino.compile_menu
Imports Visual.Micro.Visual.Studio.Arduino.debug_menu
Imports Visual.Micro.Visual.Studio.Arduino.examples_menu
Imports Visual.Micro.Visual.Studio.Arduino.FirmwareMenu
Imports Visual.Micro.Visual.Studio.Arduino.IncludeMenu
Imports Visual.Micro.Visual.Studio.Arduino.programmer_menu
Imports Visual.Micro.Visual.Studio.Arduino.SketchMenu
Imports Visual.Micro.Visual.Studio.Arduino.target_menu
Imports Visual.Micro.Visual.Studio.Arduino.web_menu

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window



    ''' <summary>
    ''' Runs up to two board-defined commands, the pre_init step and then the start step of the tool
    ''' named by debug.tool, each only when its pattern is non-empty. It returns silently when the
    ''' settings are Nothing or the board map is missing or empty.
    ''' </summary>
    Friend Sub LaunchDebuggerForLastBuild(ByVal ps As ProgramSettings)
        If ps Is Nothing Then Return

        Dim CompileMap = MCUPreferencesMap.FromXmlNode(ps.Board)
        If CompileMap Is Nothing Then Return

        If CompileMap.Count = 0 Then Return

        Dim Pattern As String
        Dim DebugTool = CompileMap.get("debug.tool")
        ' For example, debug.tool = X gives the keys debug.tools.X.pre_init.pattern, .path and
        ' .cmd.
        Dim Key = "debug.tools." & DebugTool & ".pre_init"
        Pattern = CompileMap.get(Key & ".pattern")
        If Pattern <> "" Then
            ' path and cmd are written into the shared map so the pattern's placeholders resolve
            ' to this step's values; the start step overwrites them, so the step order matters.
            CompileMap.put("path", CompileMap.get(Key & ".path"))
            CompileMap.put("cmd", CompileMap.get(Key & ".cmd"))
            Dim args As New List(Of String)
            args.InsertRange(0, CompilerStringReplacer.formatAndSplit(Pattern, CompileMap, True))
            ' A launch failure is reported to the build output and does not stop the start step
            ' from running.
            Try
                ProcessRunner.StartUIProcess(args)
            Catch ex As Exception
                builderMessage("Unable to run debug pre-init " & String.Join(" ", args.ToArray) & vbCrLf & ex.Message)

            End Try
        End If

        Key = "debug.tools." & DebugTool & ".start"
        Pattern = CompileMap.get(Key & ".pattern")
        If Pattern <> "" Then
            CompileMap.put("path", CompileMap.get(Key & ".path"))
            CompileMap.put("cmd", CompileMap.get(Key & ".cmd"))
            Dim args As New List(Of String)
            args.InsertRange(0, CompilerStringReplacer.formatAndSplit(Pattern, CompileMap, True))
            Try
                ProcessRunner.StartUIProcess(args)
            Catch ex As Exception
                builderMessage("Unable to run debug start " & String.Join(" ", args.ToArray) & vbCrLf & ex.Message)

            End Try
        End If
    End Sub

    Private Sub UploadWwwFiles()
        ' The check is repeated after the dialog because the dialog may change its result; the
        ' command stops only if it is still false.
        If Not DebugToolEnabled() Then
            AddinDialogs.UnlicensedDebuggerDialog(False)
            If Not DebugToolEnabled Then Return
        End If

        Dim prj As EnvDTE.Project = StartupOrActiveProject
        If Not IsSketchProject(StartupOrActiveProject) Then Return

        ' A sketch is loaded only when the editor has none; an already loaded sketch is kept as
        ' is.
        If SketchEditor.SketchFullName = "" Then
            Dim filename = GetSketchFullName(prj)

            If filename = "" Then Return
            SketchEditor.SelectedBoard = SelectedBoard(prj)
            Dim builder As SketchBuilder = SketchEditor.LoadSketch(filename)
        End If

        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()

        SketchEditor.SerialUploadPortName = GetProjectPort(prj)

        Try
            Dim Success As Boolean = False
            ' Failure can come back as False or as an exception; both give the same message, and
            ' the exception adds its own text.
            Success = SketchEditor.UploadWwwFiles(AppSettings.CompilerVerbose)
            If Not Success Then builderMessage("Unable to upload web files")
        Catch ex As Exception
            builderMessage("Unable to upload web files" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike UploadWwwFiles, this also passes the programmer name and upload method, and it needs
    ''' saved settings from an earlier Upload or Compile.
    ''' </summary>
    Private Sub UploadLastBuild()
        If Not DebugToolEnabled() Then
            AddinDialogs.UnlicensedDebuggerDialog(False)
            If Not DebugToolEnabled Then Return
        End If

        Dim prj As EnvDTE.Project = StartupOrActiveProject
        If Not IsSketchProject(StartupOrActiveProject) Then Return
        Dim PS As ProgramSettings
        If SketchEditor.SketchFullName = "" Then
            Dim filename = GetSketchFullName(prj)

            If filename = "" Then Return
            SketchEditor.SelectedBoard = SelectedBoard(prj)
            Dim builder As SketchBuilder = SketchEditor.LoadSketch(filename)
        End If

        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()

        SketchEditor.SerialUploadPortName = GetProjectPort(prj)
        SketchEditor.ProgrammerName = SelectedProgrammerName
        SketchEditor.ProgrammerUploadUsing = AppSettings.ProgrammerUploadUsing

        Try
            PS = New ProgramSettings(SketchEditor.SketchFullName, "Upload")
        Catch ex As Exception
            ' A failure to read the Upload record lets the user choose to reuse the Compile record
            ' instead. That record is saved under the Upload type and then read back.
            If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Return
            End If
            Try
                PS = New ProgramSettings(SketchEditor.SketchFullName, "Compile")
                PS.SaveAsType("Upload")
                PS = New ProgramSettings(SketchEditor.SketchFullName, "Upload")
            Catch ex2 As Exception
                MsgBox("Unable to upload because a previous build could not be located")
                Return
            End Try
        End Try

        Try
            If SketchEditor.SerialUploadPortName <> "" Then
                ' A result of -1 means no serial viewer is tracked for this port.
                Dim port = SerialViewerIndexOfPort(SketchEditor.SerialUploadPortName)
                If port > -1 Then
                    _SerialViewerUserControl = SerialViewerUserControls(port)
                    _SerialViewerToolWindow = _SerialViewerToolWindows(port)

                    'stabilty check ensure that the user control is not disposed (it can happen)
                    If _SerialViewerUserControl IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed Then
                        If _SerialViewerUserControl.PortName = SketchEditor.SerialUploadPortName AndAlso _SerialViewerUserControl.SerialPort IsNot Nothing Then

                            ' With the port open, the viewer performs the upload itself through
                            ' SuspendAndUpload. The settings are kept in PSUploaded, and the
                            ' Return skips the direct upload and the debugger step below.
                            If _SerialViewerUserControl.SerialPort.IsOpen Then
                                PSUploaded = PS
                                _SerialViewerUserControl.SuspendAndUpload(SketchEditor)
                                Return
                            Else
                                ' A closed port only marks the viewer as just uploaded; the direct
                                ' upload below still runs.
                                _SerialViewerUserControl.JustUploaded = True
                            End If
                        End If
                    End If
                End If
            End If

            Try
                Dim Success As Boolean = False
                Success = SketchEditor.Upload(AppSettings.CompilerVerbose)
                If Success Then
                    ' The debugger is opened or restarted only after a successful upload of a
                    ' build whose saved DebugEnabled property is "1".
                    If PS.GetDebugProperty("DebugEnabled") = "1" Then
                        OpenOrReStartDebuggerAfterUpload(prj, PS)
                    End If
                End If
            Catch ex As Exception
                builderMessage("Unable to upload" & vbCrLf & ex.Message)
            End Try

        Catch ex As Exception
            builderMessage("Unable to upload" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the auto-enable setting is on and the configuration name does not
    ''' contain "release" in any letter case. For example, "Release|Win32" gives False and "Debug"
    ''' gives True.
    ''' </summary>
    Private Function DebuggerIsAutoEnabled(ByVal cfgName As String) As Boolean
        If Not AppSettings.DebuggerAutoEnable Then
            Return False
        ElseIf cfgName.ToLower.IndexOf("release") <> -1 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Shows a single OK message box titled with the application's short title.
    ''' </summary>
    Friend Sub ShowGlobalEventCancelledDialog()
        MsgBox("Please buy a license key or upgrade to the latest free release of Visual Micro (www.visualmicro.com)", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
    End Sub

End Class
