Imports EnvDTE80
Imports EnvDTE
Imports System.Linq
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Finds solution folders by exact name through the DTE automation model.
''' </summary>
Public Class SolutionFolderHelper
    Private Shared ReadOnly Property Appsettings As AddInToolsOptions
        Get
            Return Helper.AddInApp.AppSettings
        End Get
    End Property
    Private Shared ReadOnly Property AppDTE As DTE2
        Get
            ' Throws InvalidCastException if AppObject is not a DTE2.
            Return CType(Helper.AddInApp.AppObject, DTE2)
        End Get
    End Property

    ''' <summary>
    ''' Reads the folder's Project.Object as a SolutionFolder.
    ''' </summary>
    Public Shared Function SolutionFolderGetOrCreateAsSolutionFolder(folderNamesStr As String) As SolutionFolder
        Return CType(SolutionFolderGetOrCreateAsProject(folderNamesStr).Object, SolutionFolder)
    End Function

    ' Note, best to call this from main GUI thread (but not required when called from textEditorAPICompletionClass
    Public Shared Function SolutionFolderGetOrCreateAsProject(folderNamesStr As String) As Project
        Dim solution As Solution2 = AppDTE.Solution

        ' "A\B" splits into {"A", "B"}.
        Dim splitnames As String() = folderNamesStr.Split("\")

        Dim projX As Project = Nothing
        For Each nameStr As String In splitnames
            ' If it's not already in ArduinoIDE folder then add it
            If projX Is Nothing Then
                ' The first name is looked up and added at the solution root.
                projX = getSolutionSubFolder(solution, nameStr)
                If projX Is Nothing Then
                    projX = solution.AddSolutionFolder(nameStr)
                End If
            Else
                ' Each further name is looked up and added inside the folder found before it.
                Dim parentFolder As SolutionFolder = CType(projX.Object, SolutionFolder)
                projX = getSolutionSubFolder(parentFolder, nameStr)
                If projX Is Nothing Then
                    projX = parentFolder.AddSolutionFolder(nameStr)
                End If
            End If
        Next
        Return projX
    End Function

    ''' <summary>
    ''' Searches the sub-projects of the folder's own items. Names match case-sensitively.
    ''' Returns the first match, or Nothing when none match.
    ''' </summary>
    Private Shared Function getSolutionSubFolder(solution As SolutionFolder, subfolder As String) As EnvDTE.Project
        Return solution.Parent.ProjectItems.Cast(Of EnvDTE.ProjectItem)().Select(Function(pi) pi.SubProject).FirstOrDefault(Function(p) p IsNot Nothing AndAlso String.Equals(p.Name, subfolder, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Searches only the solution's top-level projects, with the same exact-name rule.
    ''' </summary>
    Private Shared Function getSolutionSubFolder(solution As Solution2, subfolder As String) As EnvDTE.Project
        Return solution.Projects.Cast(Of EnvDTE.Project)().FirstOrDefault(Function(p) String.Equals(p.Name, subfolder, StringComparison.Ordinal))
    End Function
End Class
