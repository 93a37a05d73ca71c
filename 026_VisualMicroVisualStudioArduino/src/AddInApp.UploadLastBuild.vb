' Re-sends the sketch's most recent build to the board without recompiling it. It first checks the
' debug tool flag and that the project is a sketch project, and loads the sketch into the shared
' SketchEditor if none is loaded yet. It then points the editor at the project's port and
' programmer and reads the saved "Upload" settings; if the user agrees, it falls back to copying
' the "Compile" settings into "Upload". If a serial viewer holds the upload port open, that viewer
' does the upload; otherwise the editor uploads directly and starts the debugger when the settings
' enable debugging.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.VisualStudio.CommandBars
Imports Extensibility
Imports EnvDTE
Imports EnvDTE80

Imports System.Resources
Imports Microsoft.VisualStudio
Imports Visual.Micro
Imports System.Windows.Forms

Imports Microsoft.VisualStudio.VCCodeModel
Imports Microsoft.VisualStudio.VCProject
Imports processing.app
Imports processing.app.debug
Imports System.Windows.Threading
Imports Microsoft.VisualBasic.CompilerServices
Imports Visual_Studio_Arduino_Package
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window


    ''' <summary>
    ''' Used as the caption of the message boxes shown by this class.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"

    Private Sub UploadLastBuild()
        ' The dialog can change DebugToolEnabled, so the flag is read again after it closes.
        If Not DebugToolEnabled Then
            AddinDialogs.UnlicensedDebuggerDialog(False)
            If Not DebugToolEnabled Then
                Return
            End If
        End If
        Dim project As EnvDTE.Project = StartupOrActiveProject
        If Not IsSketchProject(StartupOrActiveProject) Then
            Return
        End If
        Dim settings As ProgramConfiguration.ProgramSettings
        ' A sketch that is already loaded is kept as it is. Only when none is loaded is the
        ' project's sketch found and loaded, and an empty sketch name ends the method.
        If SketchEditor.SketchFullName = "" Then
            Dim builder As processing.app.SketchBuilder
            Dim sketchFullName As String = GetSketchFullName(project)
            If sketchFullName = "" Then
                Return
            End If
            SketchEditor.SelectedBoard = SelectedBoard(project)
            builder = SketchEditor.LoadSketch(sketchFullName)
        End If
        ' The output pane is cleared and brought forward so that only this run's messages appear
        ' in it.
        CompilerWindowPaneReset()
        CompilerWindowPaneActivate()
        SketchEditor.SerialUploadPortName = GetProjectPort(project)
        SketchEditor.ProgrammerName = SelectedProgrammerName
        SketchEditor.ProgrammerUploadUsing = AppSettings.ProgrammerUploadUsing
        Try
            ' The constructor throws when no upload record exists for the sketch, which leads to
            ' the compile-record fallback.
            settings = New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Upload")
        Catch ex As Exception
            If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Return
            End If
            Try
                ' The compile record is saved under the "Upload" type and read back, so later
                ' calls find an upload record directly.
                settings = New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Compile")
                settings.SaveAsType("Upload")
                settings = New ProgramConfiguration.ProgramSettings(SketchEditor.SketchFullName, "Upload")
            Catch ex2 As Exception
                MsgBox("Unable to upload because a previous build could not be located", MsgBoxStyle.OkOnly)
                Return
            End Try
        End Try
        Try
            If SketchEditor.SerialUploadPortName <> "" Then
                Dim portIndex As Integer = SerialViewerIndexOfPort(SketchEditor.SerialUploadPortName)
                ' A negative index means no serial viewer is registered for this port, so the
                ' direct upload below runs.
                If portIndex > -1 Then
                    _SerialViewerUserControl = SerialViewerUserControls(portIndex)
                    _SerialViewerToolWindow = _SerialViewerToolWindows(portIndex)
                    If _SerialViewerUserControl IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed AndAlso _SerialViewerUserControl.PortName = SketchEditor.SerialUploadPortName AndAlso _SerialViewerUserControl.SerialPort IsNot Nothing Then
                        ' The port is open in the viewer, so the viewer suspends itself and does
                        ' the upload. PSUploaded is set first so that it holds these settings
                        ' during that upload.
                        If _SerialViewerUserControl.SerialPort.IsOpen Then
                            PSUploaded = settings
                            _SerialViewerUserControl.SuspendAndUpload(SketchEditor)
                            Return
                        End If
                        ' The port is closed, so the flag is set and the direct upload below goes
                        ' ahead.
                        _SerialViewerUserControl.JustUploaded = True
                    End If
                End If
            End If
            Try
                Dim uploaded As Boolean = False
                uploaded = SketchEditor.Upload(AppSettings.CompilerVerbose)
                ' The debugger is started only when the upload returned True and the debug
                ' property is exactly "1".
                If uploaded AndAlso DirectCast(settings, ProgramConfiguration.ProgramSettingsReader).GetDebugProperty("DebugEnabled") = "1" Then
                    OpenOrReStartDebuggerAfterUpload(project, settings)
                End If
                Return
            Catch ex As Exception
                ' Upload failures are reported to the user and end the method.
                MsgBox("Upload failed: " & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Return
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the auto-enable setting is on and the name has no "release" in any
    ''' letter case. For example, "Debug" gives True and "MyRelease" gives False.
    ''' </summary>
    Private Function DebuggerIsAutoEnabled(cfgName As String) As Boolean
        If Not AppSettings.DebuggerAutoEnable Then
            Return False
        End If
        If cfgName.ToLower().IndexOf("release") <> -1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shows a fixed OK-only message with the short title as its caption.
    ''' </summary>
    Friend Sub ShowGlobalEventCancelledDialog()
        MsgBox("Please buy a license key or upgrade to the latest free release of Visual Micro (www.vendor.example)", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
    End Sub

End Class
