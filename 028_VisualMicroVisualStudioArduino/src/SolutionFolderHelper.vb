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
        Dim fldr As Project = Nothing

        For Each part In fldrParts
            If fldr Is Nothing Then
                fldr = getSolutionSubFolder(slnParent, part)
                If fldr Is Nothing Then fldr = slnParent.AddSolutionFolder(part)
            Else
                Dim parentFolder As SolutionFolder = CType(fldr.Object, SolutionFolder)
                fldr = getSolutionSubFolder(parentFolder, part)
                If fldr Is Nothing Then fldr = parentFolder.AddSolutionFolder(part)
            End If
        Next
        Return fldr
    End Function

    ''' <summary>
    ''' retreive a project of the specified name within the root of a solution folder. Not using guid to avoid dependancies.
    ''' </summary>
    Private Shared Function getSolutionSubFolder(solution As SolutionFolder, subfolder As String) As Project
        ' Matches an exact, case-sensitive name among the sub-projects of the folder's own items
        ' and returns Nothing when none match.
        Return solution.Parent.ProjectItems.Cast(Of ProjectItem)().Select(Function(pi) pi.SubProject).FirstOrDefault(Function(p) p IsNot Nothing AndAlso String.Equals(p.Name, subfolder, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' retrieve a project of the specified name within the root of solution.
    ''' </summary>
    Private Shared Function getSolutionSubFolder(solution As Solution2, subfolder As String) As Project
        ' The same exact, case-sensitive name match, among the solution's top-level projects.
        Return solution.Projects.Cast(Of Project)().FirstOrDefault(Function(p) String.Equals(p.Name, subfolder, StringComparison.Ordinal))
    End Function

End Class
