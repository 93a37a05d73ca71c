Imports EnvDTE
Imports EnvDTE80

''' <summary>
''' Looks up and adds solution folders through the development environment's DTE object.
''' </summary>
Public Class SolutionFolderHelper
    Private Shared ReadOnly Property Appsettings As AddInToolsOptions
        Get
            Return Helper.AddInApp.AppSettings
        End Get
    End Property

    Private Shared ReadOnly Property AppDTE As DTE2
        Get
            Return Helper.AddInApp.AppObject
        End Get
    End Property

    ''' <summary>
    ''' The SolutionFolder is taken from the Object of the Project that represents the folder.
    ''' </summary>
    Public Shared Function SolutionFolderGetOrCreateAsSolutionFolder(folderNamesStr As String) As SolutionFolder
        Return SolutionFolderGetOrCreateAsProject(folderNamesStr).Object
    End Function

    Public Shared Function SolutionFolderGetOrCreateAsProject(folderNamesStr As String) As Project
        Dim slnParent As Solution2 = AppDTE.Solution
        ' The folder path is split on backslashes, one part per nesting level.
        Dim fldrParts = folderNamesStr.Split("\")
        Dim fldr = CType(Nothing, Object)

        For Each part In fldrParts
            fldr = getSolutionSubFolder(fldr, Appsettings.DynamicallyCreatedPlatformProjectsSolutionFolderName)
            If fldr Is Nothing Then fldr = fldr.AddSolutionFolder(Appsettings.DynamicallyCreatedPlatformProjectsSolutionFolderName)
        Next
        Return fldr
    End Function

    ''' <summary>
    ''' retreive a project of the specified name within the root of a solution folder. Not using guid to avoid dependancies.
    ''' </summary>
    Private Shared Function getSolutionSubFolder(solution As SolutionFolder, subfolder As String) As Project
        ' Matches an exact, case-sensitive name among ActiveSolutionProjects and returns
        ' Nothing when none match. The solution argument is not read.
        Return Helper.AddInApp.AppObjectDTE2.ActiveSolutionProjects.Cast(Of Project).FirstOrDefault(Function(p) String.Equals(p.Name, subfolder, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' retrieve a project of the specified name within the root of solution.
    ''' </summary>
    Private Shared Function getSolutionSubFolder(solution As Solution2, subfolder As String) As Project
        ' Same lookup as the SolutionFolder overload: an exact, case-sensitive name match
        ' among ActiveSolutionProjects. The solution argument is not read.
        Return Helper.AddInApp.AppObjectDTE2.ActiveSolutionProjects.Cast(Of Project).FirstOrDefault(Function(p) String.Equals(p.Name, subfolder, StringComparison.Ordinal))
    End Function

End Class
