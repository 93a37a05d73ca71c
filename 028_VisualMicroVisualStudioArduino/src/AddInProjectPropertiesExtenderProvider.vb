'=============================================================================
' Top level class AddInProjectPropertiesExtenderProvider
'=============================================================================
<System.CLSCompliant(False)>
Public Class AddInProjectPropertiesExtenderProvider
    Implements EnvDTE.IExtenderProvider

#Region " Embedded Extender Provider Object "


    ''' <summary>
    ''' This is set once by the constructor. CanExtend and GetExtender both use it to find the
    ''' selected, active and startup projects.
    ''' </summary>
    Private VmApp As AddInApp

    Private Shared m_DynamicExtenderName As String = "Visual.Micro.Project.Extender"

    Public Shared ReadOnly Property DynamicExtenderName As String
        Get
            Return m_DynamicExtenderName
        End Get
    End Property

    Public Shared ReadOnly Property ProjectPropertiesCATID As String
        Get
            Return "{EE8299CB-19B6-4f20-ABEA-E1FD9A33B683}"
        End Get
    End Property

    ''' <summary>
    ''' CanExtend sets this to the selected project when that project is shared. It is overwritten
    ''' only when another shared project is found and is never cleared.
    ''' </summary>
    Public Property m_SharedProject() As Object

    ''' <summary>
    ''' CanExtend resets this flag and the sketch flag and recomputes them on each call. GetExtender
    ''' reads both straight after its own CanExtend call, so the flags describe the most recent
    ''' request.
    ''' </summary>
    Public Property m_IsSharedProject() As Boolean

    Public Property m_IsSketchProject() As Boolean

    Public Function CanExtend(ByVal ExtenderCATID As String, ByVal ExtenderName As String, ByVal ExtendeeObject As Object) As Boolean Implements EnvDTE.IExtenderProvider.CanExtend
        Try
            Dim selectedProject As EnvDTE.Project = Nothing
            Try
                selectedProject = VmApp.GetSelectedSolutionExplorerItem.Object
            Catch
            End Try
            If selectedProject Is Nothing Then
                selectedProject = VmApp.ActiveProject
            End If
            m_IsSharedProject = False
            m_IsSketchProject = False
            Try
                If selectedProject.Object.IsSharedProject = True Then
                    m_IsSharedProject = True
                    m_SharedProject = selectedProject
                End If
            Catch
            End Try

            m_IsSketchProject = VmApp.IsSketchProject(selectedProject)
            ' A project that is either shared or a sketch may be extended, and one that is neither
            ' is refused. Errors in this block are swallowed, which can leave both flags False and
            ' let the name and category checks decide.
            If Not m_IsSharedProject AndAlso Not m_IsSketchProject Then Return False
        Catch : End Try

        Dim isKnownProperyCATID As Boolean = False

        ' Check if extendee is a Project, extender name is our name,
        ' extender CATID is ours, and ExtenderCATID property is set (Implied!)
        ' If all true, we know whether extendee is a project or not, cool.
        Dim extenderCATIDProperty As ComponentModel.PropertyDescriptor = ComponentModel.TypeDescriptor.GetProperties(ExtendeeObject)("ExtenderCATID")
        ' This is the same three-part match as the other providers: the exact extender name, our
        ' category id, and the extendee's ExtenderCATID property, with case ignored for the ids.
        If (ExtenderName = m_DynamicExtenderName) AndAlso _
           (ExtenderCATID.ToUpper() = ProjectPropertiesCATID.ToUpper()) AndAlso _
           (Not extenderCATIDProperty Is Nothing AndAlso _
           extenderCATIDProperty.GetValue(ExtendeeObject).ToString().ToUpper() = ProjectPropertiesCATID.ToUpper()) Then
            isKnownProperyCATID = True
        Else
            isKnownProperyCATID = False
        End If


        Return isKnownProperyCATID

    End Function

    Public Function GetExtender(ByVal ExtenderCATID As String, ByVal ExtenderName As String, ByVal ExtendeeObject As Object, ByVal ExtenderSite As EnvDTE.IExtenderSite, ByVal Cookie As Integer) As Object Implements EnvDTE.IExtenderProvider.GetExtender

        ' CanExtend must run here even though the IDE has already called it, because it refreshes
        ' the flags read below.
        If Not CanExtend(ExtenderCATID, ExtenderName, ExtendeeObject) Then
            Return Nothing
        End If

        ' Check if we must return the project or file object extender
        If m_IsSharedProject And Not m_IsSketchProject Then
            Try
                If VmApp.IsSketchProject(VmApp.StartupOrActiveProject) Then
                    Dim objAddInSharedProject As New AddInSharedProjectPropertiesExtender
                    objAddInSharedProject.Init(VmApp, ExtendeeObject, Cookie, ExtenderSite)
                    Return objAddInSharedProject
                End If
            Catch : End Try
        Else
            Dim objAddInProject As New AddInProjectPropertiesExtender
            objAddInProject.Init(VmApp, ExtendeeObject, Cookie, ExtenderSite)
            Return objAddInProject
        End If
        Return Nothing
    End Function

    Public Sub New(ByVal _vmapp As AddInApp)
        VmApp = _vmapp

    End Sub

#End Region

End Class
