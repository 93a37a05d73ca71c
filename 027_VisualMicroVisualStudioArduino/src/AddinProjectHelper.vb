''' <summary>
''' Answers whether a project is a shared platform project; it always returns False.
''' </summary>
Public Class AddinProjectHelper

    Friend Shared Function IsSharedPlatformProject(ByVal oProject As EnvDTE.Project) As Boolean
        Return False
    End Function
End Class
