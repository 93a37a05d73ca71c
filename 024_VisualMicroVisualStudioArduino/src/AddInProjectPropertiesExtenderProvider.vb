''' <summary>
''' Supplies an extra set of project properties to the Visual Studio automation model, but only for
''' sketch projects. Visual Studio asks CanExtend whether an object qualifies, then calls
''' GetExtender, which checks again and builds an extender initialized with the AddInApp passed to
''' the constructor. An object qualifies when the extender name matches and the category ID matches,
''' case-insensitively, both in the request and in the object's own ExtenderCATID property.
''' </summary>
<System.CLSCompliant(False)> _
Public Class AddInProjectPropertiesExtenderProvider
    Implements EnvDTE.IExtenderProvider
    Private VmApp As AddInApp

    ''' <summary>
    ''' The name must match exactly, including case, unlike the category ID.
    ''' </summary>
    Private Shared m_DynamicExtenderName As String = "Visual.Micro.Project.Extender"

    Public Shared ReadOnly Property DynamicExtenderName() As String
        Get
            Return m_DynamicExtenderName
        End Get
    End Property

    Public Shared ReadOnly Property ProjectPropertiesCATID() As String
        Get
            Return "{EE8299CB-19B6-4f20-ABEA-E1FD9A33B683}"
        End Get
    End Property
    Public Function CanExtend(ByVal ExtenderCATID As String, ByVal ExtenderName As String, ByVal ExtendeeObject As Object) As Boolean Implements EnvDTE.IExtenderProvider.CanExtend

        ' Errors from the sketch check are swallowed. Only a project confirmed as non-sketch is
        ' rejected early; otherwise the test below decides.
        Try
            If Not VmApp.IsSketchProject(VmApp.ActiveProject) Then
                Return False
            End If
        Catch ex As Exception
        End Try

        Dim bCanExtend As Boolean

        Dim descriptor As System.ComponentModel.PropertyDescriptor
        descriptor = System.ComponentModel.TypeDescriptor.GetProperties(ExtendeeObject).Item("ExtenderCATID")

        ' AndAlso stops before GetValue when the object has no ExtenderCATID property.
        If ExtenderName = m_DynamicExtenderName AndAlso ExtenderCATID.ToUpper() = ProjectPropertiesCATID.ToUpper AndAlso _
                    Not descriptor Is Nothing AndAlso descriptor.GetValue(ExtendeeObject).ToString.ToUpper = ProjectPropertiesCATID.ToUpper Then
            bCanExtend = True
        Else
            bCanExtend = False
        End If

        Return bCanExtend

    End Function

    Public Function GetExtender(ByVal ExtenderCATID As String, ByVal ExtenderName As String,
        ByVal ExtendeeObject As Object, ByVal ExtenderSite As EnvDTE.IExtenderSite, ByVal Cookie As Integer) As Object Implements EnvDTE.IExtenderProvider.GetExtender

        Dim extender As AddInProjectPropertiesExtender = Nothing
        If CanExtend(ExtenderCATID, ExtenderName, ExtendeeObject) Then
            extender = New AddInProjectPropertiesExtender
            extender.Init(VmApp, ExtendeeObject, Cookie, ExtenderSite)
        End If
        ' This is Nothing when CanExtend refuses.
        Return extender

    End Function
    Public Sub New(ByVal _vmapp As AddInApp)
        VmApp = _vmapp
    End Sub
End Class
