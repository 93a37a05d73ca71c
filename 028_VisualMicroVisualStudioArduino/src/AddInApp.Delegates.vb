' Declares, inside the partial AddInApp class, an upload-reason enum, several callback delegate
' signatures and a small project holder class, with no executable logic, so no call order or
' shared state is set here. Two empty top-level classes are also declared alongside it.
Imports EnvDTE
Imports EnvDTE80

Imports Microsoft.VisualStudio.Threading
Imports Newtonsoft.Json
Imports Visual.Micro.TorneZaAPI.Site
Imports Visual.Micro.Visual.Studio.Extensions
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports Task = System.Threading.Tasks.Task

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


#Region "Compile Events"

    ''' <summary>
    ''' The explicit values 0 and 1 fix each member's underlying integer, so stored or compared
    ''' numbers stay stable if members are reordered.
    ''' </summary>
    Public Enum DirectUploadReason
        LastBuild = 0
        WwwwUpload = 1
    End Enum

#End Region


#Region "UI methods and objects"


#Region "Delegate and Event"

#Region "vs base events"
    Public Delegate Sub _OnWindowVisibilityEvents_IVSFrameWindowHidingConsumer(s As Object)

#End Region

#End Region

#End Region

#Region "Debugger"
    Public Delegate Sub DebugerStarter()

#End Region


#Region "Message and delegates"

    Public Delegate Sub runnerExceptionMessageConsumer(s As String, re As Global.Visual.Micro.TorneZaAPI.debug.RunnerException)
    Public Delegate Sub outputMessageConsumer(s As String)
    Public Delegate Sub emptyParamActionConsumer()

    Public Delegate Sub fileOrFolderMessageConsumer(s As String, pnorfn As String)

#End Region

    ''' <summary>
    ''' Pairs a project, typed as Object so any representation fits, with its owning AddInApp.
    ''' </summary>
    Friend NotInheritable Class ProjectOwner
        Public DteProject As Object
        Public App As AddInApp
    End Class

End Class

Public Class AddInBarController
End Class

Public Class AddInCommandButtonEvent
End Class
