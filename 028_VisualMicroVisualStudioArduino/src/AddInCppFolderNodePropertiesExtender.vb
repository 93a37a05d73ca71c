' Adds a folder-node property that marks a sketch project folder for a cached full library search.
' The flag is stored as a semicolon-separated list of lower-cased folder names in the project's
' VM_FILENAMES_FULL_SEARCH_CACHE global, which is read and written through the private Globals
' helpers. Init must run first because it fixes the project used by every later read and write.
' Unlike the file-node extender, the project is taken once and is not resolved again.
Imports System.Runtime.InteropServices

<System.CLSCompliant(False)>
<ClassInterface(ClassInterfaceType.None)>
Public Class AddInCppFolderNodePropertiesExtender
    Implements IAddInCppFolderNodePropertiesExtender, EnvDTE.IFilterProperties



    Private m_VCProject As Object
    Private m_Project As EnvDTE.Project
    Private m_ExtenderSite As EnvDTE.IExtenderSite = Nothing
    Private m_SiteCookie As Integer = 0
    Private m_VmApp As AddInApp

    Private m_SolutionActiveConfigName As String = ""
    Private m_vmProgramSettings As Global.Visual.Micro.ProgramConfiguration.ProgramSettings

#Region " Implemenetation Details "


#Region " Standard Extender Parameters "

    '============================================================================
    ' Initialization method for the project properties extender object.  It 
    ' sets the extender parent and persistence parameters.
    '============================================================================
    Sub New()
    End Sub
    ''' <summary>
    ''' Stores the active project once, and a shared project is not replaced here.
    ''' </summary>
    Public Sub Init(ByVal VmApp As AddInApp, ByVal ExtenderObject As Object, ByVal ExtenderCookie As Integer, ByVal ExtenderSite As EnvDTE.IExtenderSite) Implements IAddInCppFolderNodePropertiesExtender.Init
        m_ExtenderSite = ExtenderSite
        m_SiteCookie = ExtenderCookie
        m_VCProject = ExtenderObject
        m_VmApp = VmApp

        m_Project = VmApp.ActiveProject

    End Sub
    Private ReadOnly Property AppSettings As AddInToolsOptions
        Get
            Return m_VmApp.AppSettings
        End Get
    End Property

#End Region

    ''' <summary>
    ''' A missing name is created empty and non-persisted, so the read yields an empty string rather
    ''' than failing.
    ''' </summary>
    Private Function GetProjectProperty(pname As String) As String
        With m_Project.Globals
            If (Not .VariableExists(pname)) Then
                .VariableValue(pname) = String.Empty
                .VariablePersists(pname) = False
            End If

            Return .VariableValue(pname).ToString
        End With
    End Function

    ''' <summary>
    ''' An empty value is not persisted, while a non-empty one is saved with the project.
    ''' </summary>
    Private Sub SetProjectProperty(pname As String, value As String)
        With m_Project.Globals
            .VariableValue(pname) = value
            If value = String.Empty Then
                .VariablePersists(pname) = False
            Else
                .VariablePersists(pname) = True
                .VariableValue(pname) = value
            End If
        End With

    End Sub


    ''' <summary>
    ''' Folder names are lower-cased, so "Src" and "src" share one entry. For example, with the
    ''' stored list "libs;src", a folder named "Src" reads True, and setting it to False writes back
    ''' "libs".
    ''' </summary>
    Public Property MicroCacheLibrarySearchUntilRebuildOrChange As Boolean Implements IAddInCppFolderNodePropertiesExtender.MicroCacheLibrarySearchUntilRebuildOrChange
        Get
            ' Any exception while reading, such as an extendee without Name or FullName, is
            ' swallowed and reported as False.
            Try
                Dim projectname As String = m_VCProject.FullName
                Dim foldername As String = "" & m_VCProject.Name.ToString.ToLower
                Dim _s As String = GetProjectProperty("VM_FILENAMES_FULL_SEARCH_CACHE")
                Dim folderlist As New List(Of String)(_s.Split(";"c))
                If folderlist.Contains(foldername) Then Return True
                Return False

            Catch
            End Try
            Return False
        End Get
        Set(ByVal value As Boolean)
            ' The setter has no error handling. An empty stored value splits into one empty entry,
            ' so adding "src" to it writes ";src".
            Dim foldername As String = "" & m_VCProject.Name.ToString.ToLower
            Dim _s As String = GetProjectProperty("VM_FILENAMES_FULL_SEARCH_CACHE")
            Dim folderlist As New List(Of String)(_s.Split(";"c))
            Dim existing As Boolean = folderlist.Contains(foldername)
            If value Then
                If Not existing Then
                    folderlist.Add(foldername)
                End If
            Else
                If existing Then
                    ' Remove drops only the first matching entry.
                    folderlist.Remove(foldername)
                End If
            End If
            Dim newproperty As String = String.Join(";", folderlist)
            ' The list is written only when the joined result differs, so setting a value that is
            ' already in effect leaves the project globals untouched.
            If newproperty <> _s Then
                SetProjectProperty("VM_FILENAMES_FULL_SEARCH_CACHE", newproperty)
            End If
        End Set
    End Property

    '
    ' Property filter function, we tell IDE's will appear
    '
    Public Function IsPropertyHidden(PropertyName As String) As EnvDTE.vsFilterProperties Implements EnvDTE.IFilterProperties.IsPropertyHidden
        ' Every property stays visible.
        Return EnvDTE.vsFilterProperties.vsFilterPropertiesNone
    End Function

#End Region

End Class
