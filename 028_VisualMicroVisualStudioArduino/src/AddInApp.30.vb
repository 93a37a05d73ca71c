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
    Private Async Function TorveZaToolBarPortsShow() As Task
        ' Toolbar visibility must be changed on the UI thread, so callers on any thread can await
        ' this. If the toolbar has not been created, the call does nothing.
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        ' Visible is assigned only when it would change, so repeated calls leave the toolbar
        ' untouched.
        If TorveZaToolBarPorts IsNot Nothing AndAlso Not TorveZaToolBarPorts.Visible
            TorveZaToolBarPorts.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarPortsHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If TorveZaToolBarPorts IsNot Nothing AndAlso TorveZaToolBarPorts.Visible
            TorveZaToolBarPorts.Visible = False
        End If
    End Function

    Private Async Function TorveZaToolBarOptionsShow() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        ' Unlike the ports toolbar, Visible is set even when it is already true.
        If TorveZaToolBarBoardOptions IsNot Nothing Then
            TorveZaToolBarBoardOptions.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarOptionsHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If TorveZaToolBarBoardOptions IsNot Nothing Then
            TorveZaToolBarBoardOptions.Visible = False
        End If
    End Function

    Private Async Function TorveZaToolBarDebugOptionsShow() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        ' As with the ports toolbar, Visible is assigned only on a change.
        If TorveZaToolBarBoardDebugOptions IsNot Nothing AndAlso Not TorveZaToolBarBoardDebugOptions.Visible
            TorveZaToolBarBoardDebugOptions.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarDebugOptionsHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        If TorveZaToolBarBoardDebugOptions IsNot Nothing AndAlso TorveZaToolBarBoardDebugOptions.Visible
            TorveZaToolBarBoardDebugOptions.Visible = False
        End If
    End Function

    Private Async Function TorveZaToolBarProgrammersShow() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        ' Set unconditionally, like the board-option toolbar.
        If TorveZaToolBarProgrammers IsNot Nothing
            TorveZaToolBarProgrammers.Visible = True
        End If
    End Function

    Private Async Function TorveZaToolBarProgrammersHide() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        if TorveZaToolBarProgrammers IsNot Nothing
            TorveZaToolBarProgrammers.Visible = False
        End If
    End Function

    Private Async Function ReloadMcuApi() As Task
        ' The core reload always runs on the UI thread, whatever thread the caller is on.
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        ReloadMcuApiCore()
    End Function

#End Region


#Region "UI update"

    Private Async Function UIMcuTargetPlatformChangedAsync() As Task
        ' Switching first makes the UI update run on the main thread.
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        UIMcuTargetPlatformChanged()
    End Function

    Private Async Function UIMcuTargetPlatformChangedOnlyAsync() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        UIMcuTargetPlatformChangedOnly()
    End Function

    Private Async Function UpdateReleodIntelliSense() As Task
        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync
        ' Any exception from the project check or the refresh is discarded, so this task completes
        ' normally even when the refresh throws.
        Try


            ' Only sketch projects get a refresh. For any other active project this does nothing.
            If Me.IsSketchProject(ActiveProject) Then
                Me.RefreshIntellisenseOfSketch(ActiveProject, Nothing)
            End If

        Catch
        End Try
    End Function

#End Region

End Class
