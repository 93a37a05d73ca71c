''' <summary>
''' Answers whether a project is a shared platform project, and always returns False.
''' </summary>
Public Class AddinProjectHelper

    Friend Shared Function IsSharedPlatformProject(oProject As EnvDTE.Project) As Boolean
        Return False
    End Function

End Class
