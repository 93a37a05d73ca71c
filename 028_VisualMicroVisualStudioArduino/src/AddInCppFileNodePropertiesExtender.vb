' Attaches Visual Micro properties to a single .c or .cpp file node of a sketch project, and is
' built and initialised by the file-node extender provider. Init records the extender site, cookie
' and file object, and picks the project to work with. The private helpers read and write values
' in that project's Globals store. Each helper resolves the project again on every call, so it
' follows whichever project is active at that moment, with a shared project replaced by the
' startup or active one.
Imports System.Runtime.InteropServices

<System.CLSCompliant(False)>
<ClassInterface(ClassInterfaceType.None)>
Public Class AddInCppFileNodePropertiesExtender
    Implements IAddInCppFileNodePropertiesExtender, EnvDTE.IFilterProperties


    Private m_VCFile As Object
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
    ''' Must run before any other member, and the provider calls it right after construction. If the
    ''' active project is a shared project, the startup or active project is used instead. Any
    ''' exception from these lookups is swallowed, which leaves m_Project with whatever was assigned
    ''' before the failure.
    ''' </summary>
    Public Sub Init(ByVal VmApp As AddInApp, ByVal ExtenderObject As Object, ByVal ExtenderCookie As Integer, ByVal ExtenderSite As EnvDTE.IExtenderSite) Implements IAddInCppFileNodePropertiesExtender.Init
        m_ExtenderSite = ExtenderSite
        m_SiteCookie = ExtenderCookie
        m_VCFile = ExtenderObject
        m_VmApp = VmApp
        Try
            m_Project = VmApp.ActiveProject
            If m_Project.Object.IsSharedProject Then
                m_Project = VmApp.StartupOrActiveProject
            End If
        Catch
        End Try
    End Sub
    Private ReadOnly Property AppSettings As AddInToolsOptions
        Get
            Return m_VmApp.AppSettings
        End Get
    End Property

#End Region

    ''' <summary>
    ''' A missing variable is first created as an empty, non-persisted entry, so reading an unknown
    ''' name returns an empty string instead of failing.
    ''' </summary>
    Private Function GetProjectProperty(pname As String) As String
        Try
            m_Project = m_VmApp.ActiveProject
            Try
                If m_Project.Object.IsSharedProject Then
                    m_Project = m_VmApp.StartupOrActiveProject
                End If
            Catch
            End Try
        Catch
        End Try
        With m_Project.Globals
            If (Not .VariableExists(pname)) Then
                .VariableValue(pname) = String.Empty
                .VariablePersists(pname) = False
            End If
            Return .VariableValue(pname).ToString
        End With
    End Function

    ''' <summary>
    ''' An empty value is kept only for the session, while a non-empty value is marked to persist
    ''' with the project.
    ''' </summary>
    Private Sub SetProjectProperty(pname As String, value As String)
        Try
            m_Project = m_VmApp.ActiveProject
            Try
                If m_Project.Object.IsSharedProject Then
                    m_Project = m_VmApp.StartupOrActiveProject
                End If
            Catch
            End Try
        Catch
        End Try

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

    '
    ' Property filter function, we tell IDE's will appear
    '
    Public Function IsPropertyHidden(PropertyName As String) As EnvDTE.vsFilterProperties Implements EnvDTE.IFilterProperties.IsPropertyHidden
        ' Returning None for every name keeps all of this extender's properties visible in the
        ' Properties window.
        Return EnvDTE.vsFilterProperties.vsFilterPropertiesNone
    End Function

#End Region

End Class
