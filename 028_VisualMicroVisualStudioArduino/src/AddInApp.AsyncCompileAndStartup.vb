' Runs builds and startup work for the add-in while keeping Visual Studio automation calls on the
' UI thread. CompileAsync saves all documents on the main thread, checks the options and the
' licence gate, calls CompileBegin, and then runs CompileDo on a thread-pool thread;
' CompileAndUploadAsync offloads CompileAndUpload the same way. The build Output pane is created
' once, cached in _CompilerOutputWindowPane and reused. BuiltinToolsStartupPromptQueued makes sure
' the missing-tools prompt is queued at most once. The remaining methods re-add freshly installed
' libraries, print an experimental-feature notice and show or hide the toolbar.
Imports Visual.Micro.Processing.Action
Imports System.Drawing.Drawing2D
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio
Imports System
Imports System.ComponentModel
Imports System.Resources
Imports Microsoft.VisualStudio.Shell
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Visual.Studio.Arduino.Extensions
Imports Microsoft.Win32
Imports Csvreader
Imports Visual.Micro.Visual.Studio.Arduino.extras
Imports System.Threading
Imports SWF = System.Windows.Forms
Imports System.Threading.Tasks
Imports Microsoft.VisualStudio.Threading
Imports Visual.Micro.Debugger
Imports DTEConstants = EnvDTE.Constants
Imports System.Globalization.CultureInfo
Imports System.Drawing
Imports System.Windows.Forms.PairSplashscreen
Imports Microsoft.VisualStudio.Shell.Interop
Imports System.Threading.Thread
Imports EnvDTE.Constants
Imports System.Windows

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer
    Implements IWin32Window


#Region "Partitioned from assembly and reconstructed into source files"

#Region "Variables (partitioned from AddInApp)"


#End Region

#Region "Delegates (partitioned from AddInApp)"


#End Region

#Region "Subs and Functions (partitioned from AddInApp)"

    ''' <summary>
    ''' Returns False without compiling when DebugToolEnabled is off. Otherwise it returns whatever
    ''' CompileDo reports. A failure while saving is swallowed, so the build still goes ahead with
    ''' whatever is on disk.
    ''' </summary>
    Private Async Function CompileAsync(oProject As Object, IsDebugStartCommand As Boolean, IsRebuild As Boolean, Optional UseGdbIfAvailable As Boolean = False) As Task(Of Boolean)
        Try
            ' App.ExecuteCommand is a DTE call, so it must run on the UI thread. After this
            ' switch, the rest of the method up to Task.Run also runs there.
            Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
            App.ExecuteCommand("File.SaveAll", "")
        Catch ex As Exception
        End Try

        ' The options query runs before the licence check, so the user may still be asked for
        ' options even when the build is then refused.
        QueryUserOptionsIfRequired()
        If Not DebugToolEnabled Then
            ShowUnlicensedOutputWindowMessage()
            Return False
        End If

        ' CompileBegin runs on the UI thread before the build itself is moved off it.
        CompileBegin()
        ' The wait on .Result blocks a pool thread rather than the UI thread, which stays free
        ' while CompileDo works.
        Return Await Task.Run(Function()
                                  Return CompileDoAsync(oProject, IsDebugStartCommand, IsRebuild, UseGdbIfAvailable).Result
                              End Function)

    End Function

    ''' <summary>
    ''' Wraps the synchronous CompileDo in Task.Run. All flags default to False, which means a plain
    ''' build with no debug start and no rebuild.
    ''' </summary>
    Private Async Function CompileDoAsync(oProject As Object, Optional IsDebugStartCommand As Boolean = False, Optional isRebuild As Boolean = False, Optional UseGdbIfAvailable As Boolean = False) As Task(Of Boolean)
        Return Await Task.Run(Function()
                                  Return CompileDo(oProject, IsDebugStartCommand, isRebuild, UseGdbIfAvailable)
                              End Function)


    End Function


    ''' <summary>
    ''' Unlike CompileAsync, this wrapper saves nothing, checks no licence and does not call
    ''' CompileBegin before CompileAndUpload runs on a pool thread.
    ''' </summary>
    Private Async Function CompileAndUploadAsync(oProject As EnvDTE.Project, Optional IsDebugStartCommand As Boolean = False, Optional IsUploadLast As Boolean = False, Optional UseGdbIfAvailable As Boolean = False, Optional noLaunchDebug As Boolean = False) As Task(Of Boolean)

        Return Await Task.Run(Function()
                                  Return CompileAndUpload(oProject, IsDebugStartCommand, IsUploadLast, UseGdbIfAvailable, noLaunchDebug)
                              End Function)
    End Function



    ''' <summary>
    ''' Lazily finds or creates the build pane in the Output window and caches it in
    ''' _CompilerOutputWindowPane.
    ''' </summary>
    Private ReadOnly Property CompilerOutputWindowPane As EnvDTE.OutputWindowPane
        Get
            If _CompilerOutputWindowPane Is Nothing Then
                Try
                    ' JoinableTaskFactory.Run blocks the caller until the main-thread work
                    ' finishes. This lets the getter hand back the pane synchronously from any
                    ' thread.
                    ThreadHelper.JoinableTaskFactory.Run(Async Function()
                                                             Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                                                             Dim m_oWin As EnvDTE80.Window2 = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
                                                             ' The Output window is made visible as a side effect
                                                             ' of the first access.
                                                             m_oWin.Visible = True
                                                             Dim outputWindow As OutputWindow = m_oWin.Object
                                                             Try
                                                                 ' Item throws when no pane with this name exists.
                                                                 ' The empty Catch turns that into "not found", so
                                                                 ' Add runs next instead of the whole lookup failing.
                                                                 _CompilerOutputWindowPane = outputWindow.OutputWindowPanes.Item("Micro Build")
                                                             Catch
                                                             End Try
                                                             If _CompilerOutputWindowPane Is Nothing Then
                                                                 _CompilerOutputWindowPane = outputWindow.OutputWindowPanes.Add("Micro Build")
                                                                 ' UIYield runs only in the branch that creates a new
                                                                 ' pane.
                                                                 UIYield()
                                                             End If
                                                         End Function)
                Catch ex As Exception
                End Try
            End If
            ' If any step failed, the exceptions were swallowed and this returns Nothing. The
            ' field stays Nothing, so the next access tries again.
            Return _CompilerOutputWindowPane
        End Get
    End Property


    ''' <summary>
    ''' Queues the prompt without waiting for it. The flag is set before the async work starts, so a
    ''' second call made meanwhile returns at once.
    ''' </summary>
    Private Sub QueueBuiltinToolsStartupPromptOnce()
        If BuiltinToolsStartupPromptQueued OrElse IsShuttingDown Then Return
        BuiltinToolsStartupPromptQueued = True

        ThreadHelper.JoinableTaskFactory.RunAsync(Async Function()
                                                      Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()

                                                      Dim installer = CreateBuiltinToolsInstaller()
                                                      If installer Is Nothing Then
                                                          ' Only this path clears the flag. The early return
                                                          ' below leaves it set, so once the check has run,
                                                          ' the prompt is never queued again.
                                                          BuiltinToolsStartupPromptQueued = False ' allow a later retry
                                                          Return
                                                      End If

                                                      ' Prompts only when at least one writable platform
                                                      ' is installed and at least one builtin tool is
                                                      ' missing.
                                                      If Not installer.HasInstalledWritablePlatforms() OrElse Not installer.HasMissingBuiltinTools() Then Return

                                                      PromptInstallMissingBuiltinTools(
                                                      installer,
                                                      "Sketch Builder found missing Builtin tools required by the Serial Monitor. Install them now?",
                                                      False
                                                  )
                                                  End Function)
    End Sub

    ''' <summary>
    ''' Adds each library from SketchBase.LibrariesJustInstalled on the UI thread. A failure for one
    ''' library is ignored, so the loop carries on with the rest.
    ''' </summary>
    Private Async Function RunDelayedStartupAndSync_exp() As Task
        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()

        For Each l In SketchBase.LibrariesJustInstalled
            Try
                ExecCmdAddCustomLibUser(l, True)
            Catch ex As Exception

            End Try
        Next
    End Function


    ''' <summary>
    ''' Set from IsActive when RunDelayedStartupAndSync runs.
    ''' </summary>
    Private IsSaveSafeMode As Boolean

    ''' <summary>The add-in has launched and is not shutting down.</summary>
    Private ReadOnly Property IsActive As Boolean
        Get
            Return AppHasLaunched AndAlso Not IsShuttingDown
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless DebugToolEnabled is on. IsSaveSafeMode is recorded before _events_Opened
    ''' runs synchronously. The notice is then queued to the builder output and is not awaited.
    ''' </summary>
    Public Sub RunDelayedStartupAndSync()
        If Not DebugToolEnabled Then Exit Sub

        IsSaveSafeMode = IsActive
        _events_Opened()
        ThreadHelper.JoinableTaskFactory.RunAsync(Async Function()
                                                      Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                                                      ' Blank lines before and after set the notice apart
                                                      ' from the surrounding build output.
                                                      Me.builderMessage(" ")
                                                      Me.builderMessage("'vMicro>Debugger>Export Web Debugger' is enabled. This is an experimental feature.")
                                                      Me.builderMessage("    Open the serial monitor to run the soft debugger in Visual Studio.")
                                                      Me.builderMessage(" ")
                                                  End Function)
    End Sub

    ''' <summary>
    ''' Shows the toolbar only when it exists and is hidden. When VMicroToolBarvMicro is Nothing,
    ''' nothing happens.
    ''' </summary>
    Private Async Function VMicroToolBar() As Task
        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
        If VMicroToolBarvMicro IsNot Nothing AndAlso Not VMicroToolBarvMicro.Visible Then
            VMicroToolBarvMicro.Visible = True
        End If
    End Function

    ''' <summary>
    ''' Mirror of VMicroToolBar: hides the toolbar only when it exists and is currently visible.
    ''' </summary>
    Private Async Function VMicroDisableToolBar() As Task
        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
        If VMicroToolBarvMicro IsNot Nothing AndAlso VMicroToolBarvMicro.Visible Then
            VMicroToolBarvMicro.Visible = False
        End If
    End Function



#End Region

#End Region

End Class
