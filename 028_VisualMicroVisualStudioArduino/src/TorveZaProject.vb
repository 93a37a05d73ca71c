Imports System.IO
Imports EnvDTE
Imports Visual.Micro.VSCodeHelper

''' <summary>
''' The sketch project the add-in works on: a Visual Studio project, or a folder opened without a
''' project file, whose configuration is then kept in CppProperties.json (VMVSCodeProject).
''' Callers hand it on wherever a DTE project is expected, so it answers Name, FullName and Object
''' for both kinds.
''' </summary>
Public Class TorveZaProject

    Private ReadOnly _project As Object
    Private ReadOnly _dte As DTE
    Private ReadOnly _folder As String
    Private ReadOnly _folderConfig As VMVSCodeProject

    Private Sub New(oProject As Object, dte As DTE)
        _project = oProject
        _dte = dte
        Try
            Dim fullName As String = CStr(oProject.FullName)
            If Directory.Exists(fullName) Then _folder = fullName
        Catch ex As Exception
        End Try
        If _folder IsNot Nothing Then
            Dim cfg As New VMVSCodeProject(_folder)
            If cfg.HasValidFolderOnlyConfig Then _folderConfig = cfg
        End If
    End Sub

    ''' <summary>
    ''' Wraps a DTE project (or returns the wrapper it is given).
    ''' </summary>
    Public Shared Function VMProject(oProject As Object, dte As DTE) As TorveZaProject
        If TypeOf oProject Is TorveZaProject Then Return DirectCast(oProject, TorveZaProject)
        Return New TorveZaProject(oProject, dte)
    End Function

    Public Shared Function GetActiveSolutionConfigurationName(dte As DTE) As String
        Return dte.Solution.SolutionBuild.ActiveConfiguration.Name
    End Function

    Public ReadOnly Property VSProject As Object
        Get
            Return _project
        End Get
    End Property

    ''' <summary>The VC project object of a project; Nothing for a folder.</summary>
    Public ReadOnly Property [Object] As Object
        Get
            If IsFolderOnly Then Return Nothing
            Return _project.Object
        End Get
    End Property

    ''' <summary>The CppProperties.json configuration of a folder; Nothing for a project.</summary>
    Public ReadOnly Property VSCodeHelper As VMVSCodeProject
        Get
            Return _folderConfig
        End Get
    End Property

    Public ReadOnly Property IsFolderOnly As Boolean
        Get
            Return _folderConfig IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsLinuxProject As Boolean
        Get
            If IsFolderOnly Then Return False
            Try
                Return CStr(_project.Object.Keyword) = "Linux"
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property IsLinuxOrFolderOnlyProject As Boolean
        Get
            Return IsFolderOnly OrElse IsLinuxProject
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            If IsFolderOnly Then Return New DirectoryInfo(_folder).Name
            Return CStr(_project.Name)
        End Get
    End Property

    ''' <summary>
    ''' A folder answers a name inside itself, so that its DirectoryName is the folder, as for a
    ''' project file.
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            If IsFolderOnly Then Return Path.Combine(_folder, Name)
            Return CStr(_project.FullName)
        End Get
    End Property

    Public ReadOnly Property DirectoryName As String
        Get
            Return Path.GetDirectoryName(FullName)
        End Get
    End Property

    ''' <summary>
    ''' The configuration name the VC configurations are indexed by ("Debug|Win32"), or the
    ''' CppProperties configuration of a folder.
    ''' </summary>
    Public Function GetProjectPlatformName() As String
        If IsFolderOnly Then Return _folderConfig.GetProjectPlatformName
        Dim cfg As Configuration = _project.ConfigurationManager.ActiveConfiguration
        Return cfg.ConfigurationName & "|" & cfg.PlatformName
    End Function

    ''' <summary>
    ''' The sketch's main file, found by the add-in's own rule (project name .ino/.pde beside the
    ''' project or in src); "" when there is none.
    ''' </summary>
    Public Function GetMasterSketchFileFullName() As String
        Dim fn As String = Helper.AddInApp.GetSketchMasterInoCodeIncluded(Me, Name)
        If fn Is Nothing Then Return ""
        Return fn
    End Function

    Public Sub SaveConfigurationChanges()
        If IsFolderOnly Then _folderConfig.SaveActiveConfiguration()
    End Sub

End Class
