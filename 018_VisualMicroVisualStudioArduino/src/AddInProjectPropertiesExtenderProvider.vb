<CLSCompliant(False)> _
Public Class AddInProjectPropertiesExtenderProvider
   Implements EnvDTE.IExtenderProvider

   Public Shared ReadOnly Property DynamicExtenderName() As String
      Get
         Return m_DynamicExtenderName
      End Get
   End Property
   Private Shared m_DynamicExtenderName As String = "Visual.Micro.Project.Extender"

   Public Shared ReadOnly Property ProjectPropertiesCATID() As String
      Get
         Return "{39795712-E751-445D-AADC-66B4E102D343}"
      End Get
   End Property

   Private VmApp As AddInApp

   Public Function CanExtend(ByVal ExtenderCATID As String, ByVal ExtenderName As String, ByVal ExtendeeObject As Object) As Boolean Implements EnvDTE.IExtenderProvider.CanExtend
      ' If looking up the project throws, the sketch check is skipped and only the name and
      ' category tests below decide.
      Try
         Dim p As EnvDTE.Project = Nothing
         ' The item selected in Solution Explorer takes precedence; the active project is used
         ' when that item is not a project or cannot be read.
         Try
            p = CType(VmApp.GetSelectedSolutionExplorerItem.Object, EnvDTE.Project)
         Catch ex As Exception

         End Try
         If p Is Nothing Then
            p = VmApp.ActiveProject
         End If

         If (Not VmApp.IsSketchProject(p)) Then
            Return False
         End If
      Catch ex As Exception

      End Try

      ' Return true if the extender name, extender category ID and extendee object
      '     match the values for this extender.
      Dim bExtenderCATIDMatches = False

      ' Get the ExtenderCATID property value of the extendee object
      ' Because the extendee may not always support this property,
      ' Call GetProperties method on the TypeDescriptor class to query for the extendee object's
      ' ExtenderCATID property. By calling GetProperties method, you no longer need to know 
      ' what type the extendee object is.
      Dim ExtenderCATIDProperty As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(ExtendeeObject).Item("ExtenderCATID")
      ' All four conditions must hold; case is ignored in the category comparisons, and GetValue
      ' is reached only when the extendee exposes ExtenderCATID.
      If ExtenderName = m_DynamicExtenderName AndAlso _
          ExtenderCATID.ToUpper() = ProjectPropertiesCATID.ToUpper() AndAlso _
          Not (ExtenderCATIDProperty Is Nothing) AndAlso _
          ExtenderCATIDProperty.GetValue(ExtendeeObject).ToString().ToUpper() = ProjectPropertiesCATID.ToUpper() Then
         bExtenderCATIDMatches = True
      Else
         bExtenderCATIDMatches = False
      End If

      CanExtend = bExtenderCATIDMatches
   End Function

   Public Function GetExtender(ByVal ExtenderCATID As String, ByVal ExtenderName As String, ByVal ExtendeeObject As Object, ByVal ExtenderSite As EnvDTE.IExtenderSite, ByVal Cookie As Integer) As Object Implements EnvDTE.IExtenderProvider.GetExtender
      Dim Extender As AddInProjectPropertiesExtender = Nothing
      ' Returns Nothing unless CanExtend agrees, so a mismatching request gets no extender.
      If CanExtend(ExtenderCATID, ExtenderName, ExtendeeObject) Then
         Extender = New AddInProjectPropertiesExtender
         Extender.Init(VmApp, ExtendeeObject, Cookie, ExtenderSite)
      End If
      GetExtender = Extender
   End Function

   Public Sub New(ByVal _vmapp As AddInApp)
      Me.VmApp = _vmapp
   End Sub
End Class
