' Shows the IDE locations window, runs queued compile tasks one at a time, and shows or hides the
' boards and project toolbars. The dialog and toolbar methods switch to the Visual Studio main
' thread through the joinable task factory before they touch the UI or the configuration flags.
' The queue processor drains _compileQueue in order and awaits each task factory before it
' dequeues the next one. _isProcessingQueue keeps a second drain loop from starting while one is
' active, and CancelBuildQueue ends the loop.
Imports Visual_Micro_Debugger_Data_Extensions
Imports EnvDTE
Imports System.Collections.Concurrent
Imports Microsoft.VisualStudio.Shell
Imports Visual.Micro.TorneZaAPI.debug
Imports VMDataExtensions

Imports VMDataAPI.Data
Imports VMDataAPI.Data.Directives
Imports System.Collections.Generic
Imports VMDataAPI.Data.Impl
Imports VMDataAPI.Data.Ast
Imports VMDataAPI

Imports VMDataAPI.Data.Queries
Imports VMDataAPI.Data.Projects
Imports VMDataAPI.Data.Directives.CmdLines
Imports VMDataAPI.Data.Directives.CmdLines.Impl
Imports VMDataAPI.Data.Topics
Imports VMDataAPI.Diff
Imports VMDataAPI.Data.Bootloaders
Imports VMDataAPI.Data.Configuration
Imports VMDataAPI.Data.Target
Imports VMDataAPI.Data.Targets
Imports VMDataAPI.Data.Status
Imports VMDataAPI.Data.Ast.Source.Impl
Imports VMDataAPI.Data.Boards
Imports VMDataAPI.Data.Properties
Imports VMDataAPI.Queries
Imports VMDataAPI.Data.Boards.Impl
Imports VMDataAPI.Data.Variants
Imports VMDataAPI.Data.Descriptions
Imports globals = VMDataAPI.Data.globals

Imports System.Threading.Tasks
Imports Microsoft.VisualStudio.Threading
Imports Microsoft.VisualStudio
Imports System.Windows.Forms
Imports System.Xml.XPath

Partial Public Class AddInApp
    Inherits TorneZaAPI.SketchAddInAppBase
    Implements TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Show the IDELocations dialog. Can be called from UI or via API.
    ''' </summary>
    Friend Sub ShowIDELocationsDialog()
        ' Throws unless the caller is on the UI thread. RunAsync then starts the work, and this
        ' sub returns without waiting for the dialog's result.
        ThreadHelper.ThrowIfNotOnUIThread("ShowIDELocationsDialog")
        ' Run asynchronously
        ThreadHelper.JoinableTaskFactory.RunAsync(Async Function()
                                                      ' Call the async window show method
                                                      If Await Helper.VSPackage.ShowIDELocationsWindowAsync Then
                                                          ' The continuation after awaiting the window may run
                                                          ' off the main thread, so it switches back before it
                                                          ' writes the message, sets the flag and raises the
                                                          ' options change.
                                                          Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                                                          ' Process results if OK was pressed
                                                          Helper.AddInApp.builderMessage("IDE Locations configuration changed.")
                                                          ' Set before OnAddInPropertiesChanged is called, so
                                                          ' the flag is already True while that call runs.
                                                          McuAppConfigChanged = True
                                                          ' Trigger any additional actions after configuration change
                                                          OnAddInPropertiesChanged(New AddInToolsOptions)
                                                      End If
                                                  End Function)
    End Sub

#Region "Compile queue to avoid  projects sharing a single target board simultaneously compiling"
    ''' <summary>
    ''' Callers can call this after every enqueue, because a running loop picks up entries added
    ''' later through its next TryDequeue.
    ''' </summary>
    Private Sub StartQueueProcessor()
        ' A call made while a loop is active returns at once and starts nothing new.
        If _isProcessingQueue Then Return
        _isProcessingQueue = True
        ' Forget discards the JoinableTask, so the caller never waits for the queue to drain. An
        ' exception from a task ends the loop through the Finally block.
        Microsoft.VisualStudio.Threading.TplExtensions.Forget(ThreadHelper.JoinableTaskFactory.RunAsync(Async Function()
                                                                                            Try
                                                                                                Dim taskFactory As Func(Of Task) = Nothing
                                                                                                ' TryDequeue runs before CancelBuildQueue is read.
                                                                                                ' With three entries and the cancel flag set while
                                                                                                ' the first runs, the second is dequeued but not
                                                                                                ' run, and the third stays queued.
                                                                                                While _compileQueue.TryDequeue(taskFactory) AndAlso Not CancelBuildQueue
                                                                                                    ' Awaiting each factory serializes the compiles: the
                                                                                                    ' next task is not even created until the previous
                                                                                                    ' one has completed.
                                                                                                    Await taskFactory()
                                                                                                End While
                                                                                            Finally
                                                                                                ' Reset in Finally so that a thrown task or a cancel
                                                                                                ' leaves the flag clear and a later
                                                                                                ' StartQueueProcessor call can start a new loop.
                                                                                                _isProcessingQueue = False
                                                                                            End Try
                                                                                        End Function).Task)
    End Sub
#End Region


#Region "Toolbar update -called on any buildevent"

    ''' <summary>
    ''' Does nothing when the toolbar is Nothing. Visible is written only when it differs from the
    ''' wanted state.
    ''' </summary>
    Private Async Function ToolbarboardShowAsync() As Task
        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
        If VMicroToolBarBoards IsNot Nothing AndAlso Not VMicroToolBarBoards.Visible Then VMicroToolBarBoards.Visible = True
    End Function
    ''' <summary>
    ''' Same pattern as the show method: switch to the main thread first, then hide only if the
    ''' toolbar is currently visible.
    ''' </summary>
    Private Async Function ToolbarboardHideAsync() As Task
        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
        If VMicroToolBarBoards IsNot Nothing AndAlso VMicroToolBarBoards.Visible Then VMicroToolBarBoards.Visible = False
    End Function
    ''' <summary>
    ''' Mirrors the boards helpers for the project toolbar.
    ''' </summary>
    Private Async Function ToolbarProjectHideAsync() As Task
        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
        If VMicroToolBarProject IsNot Nothing AndAlso VMicroToolBarProject.Visible Then VMicroToolBarProject.Visible = False
    End Function
    ''' <summary>
    ''' Shows the project toolbar only when it exists and is hidden.
    ''' </summary>
    Private Async Function ToolbarProjectShowAsync() As Task
        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
        If VMicroToolBarProject IsNot Nothing AndAlso Not VMicroToolBarProject.Visible Then VMicroToolBarProject.Visible = True
    End Function
#End Region

End Class
