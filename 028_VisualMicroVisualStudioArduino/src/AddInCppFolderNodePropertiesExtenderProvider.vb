''' <summary>
''' Offers the folder-node extender for folders of sketch projects. CanExtend checks that the
''' selected or active project is a sketch, then requires the extender name and category id to match
''' this provider's. GetExtender builds and initialises an extender only when CanExtend agrees, and
''' returns Nothing otherwise.
''' </summary>
<System.CLSCompliant(False)>
Public Class AddInCppFolderNodePropertiesExtenderProvider
    Implements EnvDTE.IExtenderProvider

#Region " Embedded Extender Provider Object "


    Private VmApp As AddInApp

    Private Shared m_DynamicExtenderName As String = "Visual.Micro.CppFolderNode.Extender"

    Public Shared ReadOnly Property DynamicExtenderName As String
        Get
            Return m_DynamicExtenderName
        End Get
    End Property

    Public Shared ReadOnly Property ProjectPropertiesCATID As String
        Get
            Return "{593DCFCE-20A7-48e4-ACA1-49ADE9049887}"
        End Get
    End Property


    Public Function CanExtend(ByVal ExtenderCATID As String, ByVal ExtenderName As String, ByVal ExtendeeObject As Object) As Boolean Implements EnvDTE.IExtenderProvider.CanExtend
        Try
            Dim selectedProject As EnvDTE.Project = Nothing
            Try
                ' If the selected item's object is not a Project the assignment throws, so
                ' selectedProject stays Nothing and the active project is checked instead.
                selectedProject = VmApp.GetSelectedSolutionExplorerItem.Object
            Catch
            End Try
            If selectedProject Is Nothing Then selectedProject = VmApp.ActiveProject
            ' Errors in this block are swallowed, so a failed lookup skips the sketch test rather
            ' than refusing the request. Unlike the file-node provider, this one does not swap a
            ' shared project for the startup project.
            If Not VmApp.IsSketchProject(selectedProject) Then Return False
        Catch : End Try

        Dim isKnownProperyCATID As Boolean = False

        ' Check if extendee is a Project, extender name is our name,
        ' extender CATID is ours, and ExtenderCATID property is set (Implied!)
        ' If all true, we know whether extendee is a project or not, cool.
        Dim extenderCATIDProperty As ComponentModel.PropertyDescriptor = ComponentModel.TypeDescriptor.GetProperties(ExtendeeObject)("ExtenderCATID")
        ' The name must match exactly. Both the category id passed in and the extendee's
        ' ExtenderCATID property must equal ours, ignoring case.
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
        Dim objAddInProject As AddInCppFolderNodePropertiesExtender = Nothing
        If CanExtend(ExtenderCATID, ExtenderName, ExtendeeObject) Then
            ' Check if we must return the project or file object extender
            objAddInProject = New AddInCppFolderNodePropertiesExtender
            ' Init must follow construction, because it gives the extender the folder object whose
            ' Name and FullName it reads.
            objAddInProject.Init(VmApp, ExtendeeObject, Cookie, ExtenderSite)
        End If

        Return objAddInProject
    End Function

    Public Sub New(ByVal _vmapp As AddInApp)
        VmApp = _vmapp

    End Sub


#End Region


End Class
