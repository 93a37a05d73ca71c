''' <summary>
''' Decides whether a Solution Explorer node in a sketch project gets a Visual Micro property
''' extender, and builds the right one. CanExtend first checks that the selected or active project
''' is a sketch. It then requires the extender name and category id to match this provider's.
''' GetExtender repeats that check and then picks the extender by the item name's extension: .ino
''' and .pde files get the project properties extender, .c and .cpp files get the file-node
''' extender, and any other item gets none.
''' </summary>
<System.CLSCompliant(False)>
Public Class AddInCppFileNodePropertiesExtenderProvider
    Implements EnvDTE.IExtenderProvider

#Region " Embedded Extender Provider Object "


    Private VmApp As AddInApp

    ''' <summary>
    ''' This is the name the provider answers to. CanExtend returns True only when it is asked for
    ''' exactly this name, and the comparison is case-sensitive.
    ''' </summary>
    Private Shared m_DynamicExtenderName As String = "Visual.Micro.CppFileNode.Extender"

    Public Shared ReadOnly Property DynamicExtenderName As String
        Get
            Return m_DynamicExtenderName
        End Get
    End Property

    Public Shared ReadOnly Property ProjectPropertiesCATID As String
        Get
            Return "{EE8299C9-19B6-4f20-ABEA-E1FD9A33B683}"
        End Get
    End Property


    Public Function CanExtend(ByVal ExtenderCATID As String, ByVal ExtenderName As String, ByVal ExtendeeObject As Object) As Boolean Implements EnvDTE.IExtenderProvider.CanExtend
        Try
            Dim selectedProject As EnvDTE.Project = Nothing
            Try
                ' The selected item's object is converted to a Project in its own Try. A selected
                ' file or folder therefore leaves selectedProject as Nothing, and the active
                ' project is used instead.
                Dim o = VmApp.GetSelectedSolutionExplorerItem.Object
                Try
                    selectedProject = o
                Catch
                End Try
            Catch
            End Try
            If selectedProject Is Nothing Then selectedProject = VmApp.ActiveProject
            Try
                If selectedProject.Object.IsSharedProject Then selectedProject = VmApp.StartupOrActiveProject
            Catch
            End Try
            ' Any exception in this block is swallowed, so a failed lookup skips the sketch test
            ' and falls through to the name and category checks.
            If Not VmApp.IsSketchProject(selectedProject) Then Return False
        Catch : End Try

        Dim isKnownProperyCATID As Boolean = False

        ' Check if extendee is a Project, extender name is our name,
        ' extender CATID is ours, and ExtenderCATID property is set (Implied!)
        ' If all true, we know whether extendee is a project or not, cool.
        Dim extenderCATIDProperty As ComponentModel.PropertyDescriptor = ComponentModel.TypeDescriptor.GetProperties(ExtendeeObject)("ExtenderCATID")
        ' All three conditions must hold: the exact extender name, our category id passed in, and
        ' the extendee's own ExtenderCATID property equal to that id. The id comparisons ignore
        ' case.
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

        If Not CanExtend(ExtenderCATID, ExtenderName, ExtendeeObject) Then
            Return Nothing
        End If


        Dim itemname As String = ""
        Try
            ' If the name cannot be read it stays empty, matches no extension below, and the
            ' method returns Nothing.
            itemname = ExtendeeObject.Name
        Catch
        End Try
        ' The extension tests ignore case, so "Blink.INO" counts as a sketch file and gets the
        ' project properties extender rather than a file extender.
        If itemname.ToLower.EndsWith(".ino") Or itemname.ToLower.EndsWith(".pde") Then
            ' Check if we must return the project or file object extender
            Dim sharedproject As Boolean = False
            Try
                If DirectCast(VmApp.ActiveProject, EnvDTE.Project).Object.IsSharedProject Then
                    sharedproject = True
                End If
            Catch
            End Try
            ' A sketch file inside a shared project gets no extender at all.
            If sharedproject Then
                Return Nothing
            End If
            Dim objAddInSharedProject As New AddInProjectPropertiesExtender
            objAddInSharedProject.Init(VmApp, ExtendeeObject, Cookie, ExtenderSite)
            Return objAddInSharedProject
        End If
        If itemname.ToLower.EndsWith(".cpp") Or itemname.ToLower.EndsWith(".c") Then
            Dim objAddInProject As New AddInCppFileNodePropertiesExtender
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
