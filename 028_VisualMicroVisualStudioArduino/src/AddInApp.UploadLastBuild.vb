' Uploads a sketch's file system, re-uploads or attaches to the last build, and runs a compile
' with post-build reporting. Each upload path clears BuilderWrapper, creates a new builder for the
' project and reads saved ProgramSettings of type "Upload" (falling back to "Compile") to decide
' what to send and whether debug information exists. A serial viewer holding the upload port is
' either disconnected and reconnected around the upload, or handed the upload itself. CompileDo
' brackets _CompileDo with the shared building flag. _lastTorveZaProject caches the most recently
' resolved project wrapper.
Option Strict Off
Option Explicit On


Imports EnvDTE
Imports EnvDTE80
Imports EnvDTE100
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.VisualStudio.CommandBars
Imports System.Linq
Imports System.Reflection
Imports System.Collections.Generic
Imports Visual.Micro.Builder
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.arduino
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.THREAD
Imports Visual.Micro.Utils
Imports Visual.Micro.VisualStudio
Imports Visual.Micro.VisualStudio.Shell
Imports Visual.Micro.VisualStudio.Interfaces
Imports DalleVio
Imports VMDbg
Imports System.Threading.Thread
Imports Visual.Micro.Utils.Lib
Imports System.ComponentModel.Design
Imports System.Net.NetworkInformation

Imports VSLangProj2
Imports VSLangProj80
Imports VSLangProj90
Imports VSLangProj110
Imports VSLangProj140
Imports VSLangProj150
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports Microsoft.VisualStudio.Text
Imports Microsoft.VisualStudio.Text.Editor


Partial Public Class AddInApp
  Inherits SketchAddInAppBase
  Implements IWin32Window
  Implements IdeMessageConsumer


  ''' <summary>
  ''' Last wrapper returned by GetTorveZaProjectNotCached. GetTorveZaProjectFromCacheOrNew reuses it
  ''' only while its VSProject is the same object as the one requested.
  ''' </summary>
  Private _lastTorveZaProject As TorveZaProject


  ''' <summary>
  ''' Uploads the file system image to the port in the board's serial.port preference. An open
  ''' serial viewer on that port is disconnected first and reconnected afterwards.
  ''' </summary>
  Private Sub UploadWwwFiles()
    Dim oProjects As Project = VMProjectToBuild
    If Not IsSketchProject(oProjects) Then Return

    Dim procBw As SketchEditor

    ' The shared builder is cleared before a new one is created for this project, as in the other
    ' upload paths here.
    BuilderWrapper = Nothing
    procBw = BuilderWrapperCreate(oProjects, True)

    CompilerWindowPaneReset()
    CompilerWindowPaneActivate()

    Dim comToolWin As Object = Nothing
    Try

      Dim procPort = procBw.boardPreferences.get("serial.port")

      ' Only a non-empty port without a dot goes through serial viewer handling. A value
      ' containing a dot skips it.
      If (procPort.IndexOf(".") = -1 And procPort <> "") Then
        Dim comIndex = SerialViewerAvailableIndex(procPort)
        ' With single-instance serial windows enabled and at least one window present, index 0 is
        ' used whatever the port.
        If AppSettings.ComSingleInstance AndAlso SerialViewerToolWindows.Count > 0 Then comIndex = 0
        comToolWin = SerialViewerUserControls(comIndex)
        ' An open viewer is disconnected through its connect checkbox and given 500 ms before the
        ' upload. A closed one is dropped from comToolWin, so nothing is reconnected at the end.
        If comToolWin.SerialPort.IsOpen = True Then
          comToolWin.SetCheckboxState(CType(comToolWin, SerialViewer).BtnConnectDisconnect, False)
          Sleep(500)
        Else
          comToolWin = Nothing
        End If

      End If
    Catch ex As Exception
    End Try

    Try
      Dim UploadResult As Boolean = False
      ' UploadFileSystem runs on a background task while the UI thread pumps messages with
      ' DoEvents. UploadResult is set by the task and read only after the task has completed.
      Dim procUploadTask As Task = New Task(
        Sub()
          UploadResult = procBw.UploadFileSystem()

        End Sub)
      AppObject.StatusBar.Animate(True, vsStatusAnimation.vsStatusAnimationSync)
      procUploadTask.Start()

      While procUploadTask.IsCompleted = False
        Application.DoEvents()
      End While
      ' Wait on a faulted task throws an AggregateException, which the Catch below reports as a
      ' failed file system upload.
      procUploadTask.Wait()
      If Not UploadResult Then
        builderMessage("Failed to create micro file system on " + procBw.getBoardPreferences.get("name"))
      End If

    Catch ex As Exception
      builderMessage("Failed to create micro file system on " + procBw.getBoardPreferences.get("name"))
      If AppSettings.UploadVerbose Then
        builderMessage(ex.ToString)
      End If
    Finally
      ' The status bar animation is stopped whether the upload succeeded, failed or threw.
      AppObject.StatusBar.Animate(False, vsStatusAnimation.vsStatusAnimationSync)
    End Try

    Try
      ' Reconnects only the viewer that was disconnected above.
      If Not comToolWin Is Nothing Then comToolWin.SetCheckboxState(CType(comToolWin, SerialViewer).BtnConnectDisconnect, True)
    Catch ex As Exception
    End Try
  End Sub


  ''' <summary>
  ''' Returns False after telling the user when no saved Upload settings exist, or when they lack
  ''' IncludesDebug = "1". Otherwise it fills in debug ports and opens or restarts the debugger.
  ''' </summary>
  Private Function SerialDebugAttachToLast(ByVal oProject As Project) As Boolean

    BuilderWrapper = Nothing

    Dim procBw = BuilderWrapperCreate(oProject, True)
    Dim procPs As ProgramSettings

    Try
      ' Any exception while loading the Upload settings is treated as no information about a
      ' previous upload.
      procPs = New ProgramSettings(procBw.SketchFullName, "Upload")

    Catch ex As Exception
      MsgBox("Software Debug Is Enabled: Unable to find information about the last upload. Please upload a debug build to the micro-controller.")
      Return False
    End Try

    If procPs.GetCompileProperty("IncludesDebug") <> "1" Then
      MsgBox("Software Debug Is Enabled: Debug build information is not available. Please upload a debug version of the program to the micro-controller.")
      Return False
    End If

    ' Port values are copied into the settings before the debugger is opened with them.
    SetCompiledDebugPortOfProject(oProject, procPs)
    OpenOrReStartDebuggerAfterUploadThreadSafe(oProject, procPs)
    Return True
  End Function

  ''' <summary>
  ''' Copies the project's debug local port, remote port and local port speed into the settings. A
  ''' value is copied only when the project value is non-empty and the settings have none, so values
  ''' already saved with the build are kept.
  ''' </summary>
  Private Sub SetCompiledDebugPortOfProject(oProject As Project, ps As ProgramSettings)
    Dim procRemotePort = GetProjectStringProperty("debug.remote.portname", oProject)
    Dim localPort = GetProjectStringProperty("debug.local.portname", oProject)
    If localPort <> "" And ps.GetDebugProperty("LocalPort") = "" Then
      ps.SetDebugProperty("LocalPort", localPort)
    End If

    If procRemotePort <> "" And ps.GetDebugProperty("RemotePort") = "" Then
      ps.SetDebugProperty("RemotePort", procRemotePort)
    End If

    'set this to the waitspeed of teh debug port
    Dim waitspeed = GetProjectStringProperty("debug.local.portspeed", oProject)
    If waitspeed <> "" And ps.GetDebugProperty("LocalPortSpeed") = "" Then
      ps.SetDebugProperty("LocalPortSpeed", waitspeed)
    End If
  End Sub


  ''' <summary>
  ''' Uploads the previous build without compiling, then starts the debugger or serial monitor. With
  ''' attachOnly True no upload happens: the saved settings are only loaded, checked for
  ''' DebugEnabled and assigned to the builder.
  ''' </summary>
  Private Sub UploadLastBuild(Optional ByVal attachOnly As Boolean = False)
    Dim oProjects As Project = VMProjectToBuild
    If oProjects Is Nothing Then Return
    If Not IsSketchProject(oProjects) Then Return


    BuilderWrapper = Nothing

    Dim procBw = BuilderWrapperCreate(oProjects, True)
    If procBw Is Nothing Then Return

    CompilerWindowPaneReset()
    CompilerWindowPaneActivate()

    With procBw
      .SerialUploadPortName = GetProjectPort(oProjects)
      .ProgrammerName = SelectedProgrammerName
      .ProgrammerUploadUsing = False
      ' Programmer upload is chosen only when vm.upload.useprogrammer resolves to "1". Any other
      ' value keeps the serial upload.
      If GetProjectBoardOptionProperty("vm.upload.useprogrammer", oProjects, procBw.getBoardPreferences()) = "1" Then
        .ProgrammerUploadUsing = True
      End If
    End With

    Dim procUploadData As ProgramSettings
    Try
      'see if we our last upload,, or last compile can be found... which ever is found
      procUploadData = New ProgramSettings(procBw.SketchFullName, "Upload")
    Catch
      ' If the user agrees, the last Compile settings are saved as type Upload and reloaded, so
      ' the next call finds Upload settings directly.
      If MsgBox("Unable to find information about the last upload. Would you like to attempt to upload the last build instead?", vbYesNo) = vbNo Then Return
      Try
        procUploadData = New ProgramSettings(procBw.SketchFullName, "Compile")
        procUploadData.SaveAsType("Upload")
        procUploadData = New ProgramSettings(procBw.SketchFullName, "Upload")
      Catch ex As Exception
        MsgBox("Unable to upload because a previous build could not be located")
        Return
      End Try
    End Try


    procBw.ProgramSettings = procUploadData

    If attachOnly Then
      ' Attach requires DebugEnabled = "1" in the saved debug properties.
      If procUploadData.GetDebugProperty("DebugEnabled") <> "1" Then
        MsgBox("Debugger build information is not available. Please upload a debug version of the program to the micro-controller.")
        Return
      End If
    End If

    Try
      ' A serial viewer that has the upload port open is given the upload through
      ' SuspendAndUpload, with PSUploaded holding the settings, and this method returns. A viewer
      ' on the port that is closed is only marked JustUploaded, and the upload continues here.
      If Not attachOnly AndAlso procBw.SerialUploadPortName <> "" Then
        Dim procPortIndex = SerialViewerIndexOfPort(procBw.SerialUploadPortName)
        If (procPortIndex > -1) Then
          _SerialViewerUserControl = SerialViewerUserControls(procPortIndex)
          _SerialViewerToolWindow = _SerialViewerToolWindows(procPortIndex)
          If _SerialViewerUserControl IsNot Nothing AndAlso Not _SerialViewerUserControl.IsDisposed AndAlso _SerialViewerUserControl.PortName = procBw.SerialUploadPortName AndAlso _SerialViewerUserControl.SerialPort IsNot Nothing Then
            If _SerialViewerUserControl.SerialPort.IsOpen Then
              PSUploaded = procUploadData
              _SerialViewerUserControl.SuspendAndUpload(procBw)
              Return
            Else
              _SerialViewerUserControl.JustUploaded = True
            End If
          End If
        End If
      End If
      Try
        Dim procUploaded = False
        ' Verbose output is decided from the board preferences.
        Dim procVerbose = CanUploadVerbose(procBw.boardPreferences)
        If Not attachOnly Then
          AppObject.StatusBar.Animate(True, vsStatusAnimation.vsStatusAnimationSync)
          Try
            procUploaded = procBw.Upload(procVerbose)
          Catch ex As Exception
            builderMessage("Upload failed: " + ex.Message)
          Finally
            AppObject.StatusBar.Animate(False, vsStatusAnimation.vsStatusAnimationSync)
          End Try
        End If

        ' After a successful upload, a build with IncludesDebug = "1" opens or restarts the
        ' debugger, unless CompilerExportWebDebugger is set. A non-debug build opens the serial
        ' monitor when UploadAutoOpenSerialMonitor is set.
        If procUploaded Then
          If procUploadData.GetCompileProperty("IncludesDebug") = "1" Then
            ' Pending UI messages are processed before the debugger step.
            Application.DoEvents()
            If AppSettings.CompilerExportWebDebugger Then
              showSoftDebugRunWithWebDebugMsg()
            Else
              OpenOrReStartDebuggerAfterUploadThreadSafe(oProjects, procUploadData)
            End If
          Else
            If AppSettings.UploadAutoOpenSerialMonitor Then
              ShowSerialToolWindowThreadSafe("", "")
            End If
          End If
        End If

      Catch ex As Exception
      End Try

    Catch ex As Exception
    End Try
    Return
  End Sub


  Private Sub showSoftDebugRunWithWebDebugMsg()
  End Sub

  ''' <summary>
  ''' True only when auto-enable is on and the configuration name contains "debug" in any case. For
  ''' example, "Debug" and "Release-Debug" give True and "Release" gives False.
  ''' </summary>
  Private Function DebuggerIsAutoEnabled(ByVal cfgName As String) As Boolean
    If Not AppSettings.DebuggerAutoEnable Then Return False
    If cfgName.ToLower.Contains("debug") Then Return True
    Return False
  End Function

  Friend Sub ShowGlobalEventCancelledDialog()
    MsgBox("This free software needs to be updated." &
           vbCrLf & vbCrLf &
           "Please upgrade to the latest free release of Boardwright (www.boardwright.example) or buy an unlimited license key." &
           vbCrLf & vbCrLf &
           " This annoying message appears after many months of missing free updates!", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
  End Sub

  ''' <summary>
  ''' Wraps the shared SketchBase.IsBuilding flag. CompileDo sets it before _CompileDo and reads it
  ''' afterwards to detect a cancel.
  ''' </summary>
  Private Property IsBusyBuilding() As Boolean
    Get
      Return SketchBase.IsBuilding
    End Get
    Set(ByVal value As Boolean)
      SketchBase.IsBuilding = value
    End Set
  End Property

  ''' <summary>
  ''' Runs _CompileDo with the building flag set, reports a cancel if the flag was cleared during
  ''' the build, and optionally exports a zip of the combined sketch sources. It then writes license
  ''' expiry notes to the compiler output and returns _CompileDo's result.
  ''' </summary>
  Private Function CompileDo(ByVal oProject As Object, Optional ByVal IsDebugStartCommand As Boolean = False, Optional ByVal isRebuild As Boolean = False, Optional UseGdbIfAvailable As Boolean = False) As Boolean
    Try
      ' An object with an empty FullName never starts as a debug build. With Option Strict Off
      ' this is a late-bound call, so its errors are ignored.
      If oProject.FullName = "" Then IsDebugStartCommand = False
    Catch
    End Try

    CompileDo = False
    Try
      IsBusyBuilding = True
      CompileDo = _CompileDo(oProject, IsDebugStartCommand, isRebuild, False)
      ' The flag is still True here unless it was cleared while _CompileDo ran, and that case is
      ' reported as a user cancel.
      If IsBusyBuilding = False Then
        builderMessage("Build cancelled by user")
      ElseIf AppSettings.CompilerExportCombinedProjectZipAuto Then
        Try
          ' The export options are written into the builder preferences before DalleVioer is
          ' constructed with that builder. Its LastExportedFileName is reported only when
          ' non-empty.
          BuilderWrapper.boardPreferences.put("builder.project_path", oProject.FullName)
          BuilderWrapper.boardPreferences.put("builder.export_sketch", "true")
          BuilderWrapper.boardPreferences.put("builder.export_sources_to_zip", "true")

          Dim zipped = New DalleVioer(BuilderWrapper)
          If Not String.IsNullOrEmpty(zipped.LastExportedFileName) Then
            builderMessage("Sketch zip exported to file://" + zipped.LastExportedFileName)
          End If

        Catch ex As Exception
          builderMessage("Error exporting zip of combined sketch code: " + ex.ToString)
        End Try
      End If
    Catch ex As Exception
      ' The exception is rethrown after the Finally block clears the building flag and stops the
      ' progress bar.
      Throw
    Finally
      IsBusyBuilding = False
      Try
        AppObject.StatusBar.Progress(False)
      Catch ex As Exception
      End Try
    End Try

    Try
      If IsTrialLicenseKey = True And IsLicenseExpired = False Then
        'Do stuff related to trial license
        compilerMessage("")
        compilerMessage(String.Format("TRIAL Version of Boardwright (Expires On {0})", ProductManager.GetLicenseExpirationDateAsString))
        If SketchBase.VSVersionAsInt(SketchBase.VS_VER) = 18 Then
          compilerMessage("(Existing customer? CTRL+click Or go to this link (https://www.boardwright.example/page/Trial-Mode-VS2026.aspx)")
        Else
          compilerMessage("(Existing customer? CTRL+click Or go to this link (https://www.boardwright.example/page/Trial-Mode-VS2022.aspx)")
        End If

        compilerMessage("")
      End If
    Catch
    End Try

    Try
      If IsTrialLicenseKey = False And IsLicenseExpired = False And ProductManager.IsDateBoundLicense = True Then
        Dim daysRemain As Integer = ProductManager.GetLicenseExpirationDaysRemaining
        ' A date-bound non-trial license is noted only in its last 45 days: 0 to 45 days remaining
        ' prints a note, while 46 or a negative count does not.
        If daysRemain >= 0 And daysRemain <= 45 Then
          Dim LicenseExpirationDateAsString = ProductManager.GetLicenseExpirationDateAsString
          compilerMessage("")
          compilerMessage(String.Format("Annual License of Boardwright (Expires in {0} days, on {1})", daysRemain, LicenseExpirationDateAsString))
        End If
      End If
    Catch ex As Exception
      compilerMessage(String.Format("Unable to to calculate remaning license days. Please report this error to our forum. Thank you {0}", ex.Message))
    End Try

  End Function

#Region " gets TorveZaProject from cache,, this helps when the current VC project is requested multiple times"

  Private Function GetTorveZaProjectFromCacheOrNew(oProject As Object) As TorveZaProject
    ' The cache test compares object references, so a different object for the same project misses
    ' the cache and creates a new wrapper.
    If _lastTorveZaProject IsNot Nothing AndAlso _lastTorveZaProject.VSProject Is oProject Then
      Return _lastTorveZaProject
    End If
    Return GetTorveZaProjectNotCached(oProject)
  End Function

  Private Function GetTorveZaProjectNotCached(oProject As Object) As TorveZaProject
    ' Every uncached lookup replaces the cache entry, so only the most recent project is kept.
    Dim vmProject = TorveZaProject.VMProject(oProject, AppObject)
    _lastTorveZaProject = vmProject
    Return vmProject
  End Function

#End Region
End Class
