' Opens a sketch file in the Visual Studio solution through the EnvDTE automation model, and
' creates sketch builders for a loose sketch or a project. OpenOrCreateSketch looks for a project
' file named after the sketch's folder. If one exists and is not already loaded, it adds that
' project, adds and opens the sketch file if needed, and then calls EnsureSketchFilesInProject;
' otherwise it calls CreateNewSketchProject. Both builder factories select the default board by
' name before LoadSketch and then apply settings. The Find helpers search project items by full
' path or bare file name, recursing through child items.
Imports EnvDTE80
Imports Extensibility
Imports EnvDTE
Imports System.IO
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.VisualStudio.CommandBars
Imports processing.app
Imports processing.app.debug


Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Used as the title of the message boxes shown by this code.
    ''' </summary>
    Friend Const VMICRO_AppShortTitle As String = "Visual Micro"

#Region " OpenOrCreateSketch "

    ''' <summary>
    ''' Any exception not handled inside is swallowed by the outer Try, so the caller gets no signal
    ''' of failure.
    ''' </summary>
    Friend Sub OpenOrCreateSketch(ByVal fn As String)
        Try

            Dim fi As New System.IO.FileInfo(fn)
            If fi.Exists = False Then
                MsgBox("OpenOrCreateSketch(): Not found " & fi.FullName, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
                Return
            End If

            Dim dir As New System.IO.DirectoryInfo(fi.Directory.FullName)
            ' The project file sits in the sketch's folder and is named after that folder, e.g.
            ' Blink\Blink.ino looks for Blink\Blink followed by ProjectFileExt.
            Dim fiSK As New FileInfo(dir.FullName & "\" & fi.Directory.Name + ProjectFileExt)

            If fiSK.Exists = True Then
                Try
                    Dim oProject As EnvDTE.Project = Nothing
                    Try
                        ' Item throws when the key is absent; the empty Catch leaves oProject as
                        ' Nothing, which is read as "not yet in the solution".
                        oProject = AppObject.Solution.Projects.Item(fiSK.FullName)
                    Catch ex As Exception
                    End Try

                    If Not oProject Is Nothing Then
                        MsgBox("A project containing this sketch included in the solution")
                        Return
                    End If

                    Try

                        ' Passing False as the Exclusive argument adds the project to the open
                        ' solution instead of replacing it.
                        oProject = AppObject.Solution.AddFromFile(fiSK.FullName, False)

                        Dim oItem As EnvDTE.ProjectItem = Nothing
                        Try
                            ' A missing item throws here, leaving oItem Nothing so the sketch file
                            ' gets added below.
                            oItem = oProject.ProjectItems.Item(fi.Name)
                        Catch ex As Exception
                        End Try
                        If oItem Is Nothing Then
                            Dim oProjectItem = oProject.ProjectItems.AddFromFile(fi.FullName)
                            Try
                                ' A failure to open the editor is ignored; the item has already
                                ' been added to the project at this point.
                                oProjectItem.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                            Catch ex As Exception
                            End Try
                        End If
                        ' Reached whether or not the sketch file had to be added, as long as the
                        ' project loaded.
                        EnsureSketchFilesInProject(oProject)

                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    MsgBox("OpenOrCreateSketch: " & ex.Message, MsgBoxStyle.Exclamation, VMICRO_AppShortTitle)
                End Try
            Else
                ' No project file exists yet, so the folder name is used as the new project's
                ' name.
                CreateNewSketchProject(fi.Directory.Name, fi)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Project Opening Decision "
    Private Sub ProjectOpened(ByVal SketchToOpen As String)
    End Sub


    ''' <summary>
    ''' Each of the three top-level items gets its own Try because Item throws for an absent key; a
    ''' missing one must not stop the others from being removed.
    ''' </summary>
    Public Sub HideAllExtraFiles(ByVal oProject As Project)
        Dim oProjectItem As ProjectItem = Nothing
        Try
            oProjectItem = oProject.ProjectItems.Item("_platform")
            If Not oProjectItem Is Nothing Then
                oProjectItem.Remove()
            End If
        Catch ex As Exception
        End Try

        Try
            oProjectItem = oProject.ProjectItems.Item("_core")
            If Not oProjectItem Is Nothing Then
                oProjectItem.Remove()
            End If
        Catch ex As Exception
        End Try

        Try
            oProjectItem = oProject.ProjectItems.Item("_libraries")
            If Not oProjectItem Is Nothing Then
                oProjectItem.Remove()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Sketch Builders "
    ''' <summary>
    ''' An empty name returns Nothing. Unlike the project version, only AllowLibsInSketchParent is
    ''' applied, and BuildPath is left as it is.
    ''' </summary>
    Private Function getNewGlobalSketchBuilder(ByVal skFullName As String) As processing.app.SketchBuilder
        If skFullName = "" Then
            Return Nothing
        End If
        If Not DefaultBoard Is Nothing Then
            SketchEditor.SelectBoardByName(DefaultBoard.BoardName)
        End If
        Dim sb As processing.app.SketchBuilder = SketchEditor.LoadSketch(skFullName)
        sb.AllowLibsInSketchParent = AppSettings.AllowParentLibraries
        Return sb
    End Function

    ''' <summary>
    ''' The sketch name comes from the project, so a project without one yields Nothing.
    ''' </summary>
    Private Function getNewSketchBuilder(ByVal oProject As EnvDTE.Project) As processing.app.SketchBuilder
        Dim sb As processing.app.SketchBuilder
        Dim skFullName As String = GetSketchFullName(oProject)
        If skFullName = "" Then
            Return Nothing
        End If
        If Not DefaultBoard Is Nothing Then
            SketchEditor.SelectBoardByName(DefaultBoard.BoardName)
        End If
        sb = SketchEditor.LoadSketch(skFullName)
        sb.AllowLibsInSketchParent = AppSettings.AllowParentLibraries
        sb.AutoGeneratePrototypes = True
        ' Prototype generation stays on unless the property is exactly "0"; an empty or any other
        ' value keeps it enabled.
        If GetProjectStringProperty("VM_AUTOGEN_PROTOTYPES", oProject) = "0" Then
            sb.AutoGeneratePrototypes = False
        End If
        ' BuildPath is a shared (static) setting, so it changes the build folder for every
        ' builder, not only this one.
        processing.app.SketchBase.BuildPath = AppSettings.CompilerBuildTempFolderName
        Return sb
    End Function
#End Region


#Region "helper objects/functions"
    'Helper function to find a ProjectItem, given the ProjectItem and a file's full name
    Friend Shared Function FindProjectItemOfItem(ByVal oProjectItem As EnvDTE.ProjectItem, ByVal sItemFullName As String) As EnvDTE.ProjectItem
        ' Checks in order: the item's own first file name, then a direct child keyed by the name,
        ' then a depth-first search of the children. It returns the first match and Nothing on no
        ' match or any error.
        Try
            Try
                If oProjectItem.FileNames(VSArrayIndexStart) = sItemFullName Then
                    Return oProjectItem
                End If
            Catch ex As Exception
            End Try

            Try
                Dim oSubProjectItem As EnvDTE.ProjectItem = oProjectItem.ProjectItems.Item(sItemFullName)
                If (Not oSubProjectItem Is Nothing) Then Return oSubProjectItem
            Catch ex As Exception
            End Try

            For Each oSubProjectItem As EnvDTE.ProjectItem In oProjectItem.ProjectItems
                Dim oNewSubProjectItem As EnvDTE.ProjectItem = FindProjectItemOfItem(oSubProjectItem, sItemFullName)
                If (Not oNewSubProjectItem Is Nothing) Then Return oNewSubProjectItem
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    'Another helper that will return first ProjectItem found with a given file name
    Friend Shared Function FindProjectItem(ByVal oProject As EnvDTE.Project, ByVal sItemFullName As String) As EnvDTE.ProjectItem
        Try
            ' The lookup tries the full path as a key and then the bare file name. If Item throws,
            ' the Catch moves on to the scan below.
            Dim poi As EnvDTE.ProjectItem = oProject.ProjectItems.Item(sItemFullName)
            If poi Is Nothing Then
                poi = oProject.ProjectItems.Item(Path.GetFileName(sItemFullName))
            End If
            If Not poi Is Nothing Then
                Return poi
            End If
        Catch ex As Exception
        End Try

        Try
            For Each oProjectItem As EnvDTE.ProjectItem In oProject.ProjectItems
                ' Items with these names are skipped and never searched.
                If oProjectItem.Name = "Dependencies" Or oProjectItem.Name = "External Dependencies" Then
                Else
                    Try
                        If oProjectItem.FileNames(VSArrayIndexStart) = sItemFullName Then Return oProjectItem
                        ' Top-level items also match on the bare file name, whereas the recursive
                        ' search below compares only the full name.
                        If oProjectItem.FileNames(VSArrayIndexStart) = Path.GetFileName(sItemFullName) Then Return oProjectItem
                    Catch ex As Exception
                    End Try
                    Try
                        Dim oNewProjectItem As EnvDTE.ProjectItem = FindProjectItemOfItem(oProjectItem, sItemFullName)
                        If Not oNewProjectItem Is Nothing Then Return oNewProjectItem
                    Catch ex As Exception
                    End Try
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region


End Class
