' Each wrapper first awaits SwitchToMainThreadAsync and only then touches Visual Studio UI state,
' so callers on background threads can await them safely. The state they touch is the toolbar
' fields, ActiveProject and the package helper, all shared through the partial class. The work
' itself is the visibility of four toolbars, UI invalidation, sketch-project detection, an MCU API
' reload, target-platform UI updates and an IntelliSense refresh. The thread switch must stay
' ahead of every UI access in each method.
Imports Microsoft.VisualStudio.CommandBars

Imports Visual.Micro.Debugger
Imports Visual.Micro.TorneZaAPI
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.Processing

Imports EnvDTE80
Imports System.Drawing.Drawing2D
Imports EnvDTE
Imports Visual.Micro.Debugger.Data
Imports Microsoft.VisualStudio.VCProject

Partial Public Class AddInApp
	Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer, IWin32Window


#Region "Code"
    ''' <summary>
    ''' A toolbar field that is still Nothing is skipped, so calling this before the toolbars exist
    ''' does nothing. The Ports and DebugOptions pairs read Visible first and assign only when the
    ''' state would change.
    ''' </summary>
    Private Async Function TorveZaToolBarPortsShow() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If VMicroToolBarPorts IsNot Nothing AndAlso Not VMicroToolBarPorts.Visible
            VMicroToolBarPorts.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarPortsHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If VMicroToolBarPorts IsNot Nothing AndAlso VMicroToolBarPorts.Visible
            VMicroToolBarPorts.Visible = False
        End If
    End Function

    ''' <summary>
    ''' Unlike the Ports pair, the Options and Programmers pairs assign Visible even when it already
    ''' holds the target value.
    ''' </summary>
    Private Async Function TorveZaToolBarOptionsShow() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If VMicroToolBarBoardOptions IsNot Nothing Then
            VMicroToolBarBoardOptions.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarOptionsHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If VMicroToolBarBoardOptions IsNot Nothing Then
            VMicroToolBarBoardOptions.Visible = False
        End If
    End Function

    Private Async Function TorveZaToolBarDebugOptionsShow() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If VMicroToolBarBoardDebugOptions IsNot Nothing AndAlso Not VMicroToolBarBoardDebugOptions.Visible
            VMicroToolBarBoardDebugOptions.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarDebugOptionsHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If VMicroToolBarBoardDebugOptions IsNot Nothing AndAlso VMicroToolBarBoardDebugOptions.Visible
            VMicroToolBarBoardDebugOptions.Visible = False
        End If
    End Function

    Private Async Function TorveZaToolBarProgrammersShow() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If VMicroToolBarProgrammers IsNot Nothing
            VMicroToolBarProgrammers.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarProgrammersHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        if VMicroToolBarProgrammers IsNot Nothing
            VMicroToolBarProgrammers.Visible = False
        End If
    End Function

    ''' <summary>
    ''' The thread switch must come before UiInvalidate, because command-status queries run against
    ''' UI objects.
    ''' </summary>
    Private Async Function UpdateUITask() As Task
        ' The package re-queries command status, which refreshes the toolbar combos.
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        Helper.VSPackage.UiInvalidate()
    End Function

    ''' <summary>
    ''' The result is IsSketchProject applied to whatever ActiveProject is at the moment this runs
    ''' on the main thread. The caller awaits a Boolean and gets False for a project that is not a
    ''' sketch.
    ''' </summary>
    Private Async Function UpdateEditorWindowIsopen() As Task(Of Boolean)
        ' Checking the active project on the UI thread also tells the core which solution is open.
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        Return IsSketchProject(ActiveProject)
    End Function

    ''' <summary>
    ''' This only moves ReloadMcuApiCore onto the main thread. An exception it throws surfaces to
    ''' whoever awaits this task.
    ''' </summary>
    Private Async Function ReloadMcuApi() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        ReloadMcuApiCore()
    End Function

#End Region


#Region "UI update"

    ''' <summary>
    ''' This and the "Only" variant below differ only in which synchronous handler they call after
    ''' the switch.
    ''' </summary>
    Private Async Function UIMcuTargetPlatformChangedAsync() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        UIMcuTargetPlatformChanged()
    End Function

    Private Async Function UIMcuTargetPlatformChangedOnlyAsync() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        UIMcuTargetPlatformChangedOnly()
    End Function

    ''' <summary>
    ''' The refresh runs only when the active project is a sketch, and Nothing is passed as the
    ''' second argument. Exceptions raised inside the Try, by the check or the refresh, are
    ''' discarded, so the awaiting caller never sees them.
    ''' </summary>
    Private Async Function UpdateReleodIntelliSense() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        Try


            If Me.IsSketchProject(ActiveProject) Then
                Me.RefreshIntellisenseOfSketch(ActiveProject, Nothing)
            End If

        Catch
        End Try
    End Function

#End Region

End Class
