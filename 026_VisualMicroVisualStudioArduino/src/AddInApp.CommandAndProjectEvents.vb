' Intercepts Visual Studio commands and project events for Arduino sketch projects, and sends
' build, deploy and debug commands to the add-in's own compile and upload routines.
' OnBeforeCommandEvent resolves the command's name and checks the active configuration and whether
' the target is a sketch project. It then calls Compile, CompileAndUpload or CompileDo and cancels
' the default action. Project and item events clear the cached
' _lastSketchProject/_lastSketchProjectChecked pair before reconfiguring the UI and refreshing
' Intellisense. Renaming a sketch file is split in two: ItemRenamed records projectToRename,
' sketchReNamed and sketchOldName, and RenameSketch reads and clears them to move the folder and
' files and reopen the solution.
Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports System.Windows.Forms

Partial Public Class AddInApp
    Inherits processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

#Region " Auomation API Objects "

#End Region

    ''' <summary>
    ''' Runs before a command executes. Every handled case that reaches the end sets cancelDefault
    ''' so Visual Studio's own action is suppressed. Early returns, the Case Else branch and the
    ''' config-dropdown and break-debug cases leave cancelDefault as passed in, so the built-in
    ''' command still runs.
    ''' </summary>
    Friend Overloads Sub OnBeforeCommandEvent(ByVal sGuid As String, ByVal id As Integer, ByVal customIn As Object, _
         ByVal customOut As Object, ByRef cancelDefault As Boolean)

        If VMConfigIsNotValid Then Return

        ' Starts False and is set True only for start, step and new-instance commands. It is then
        ' passed as the run flag to CompileAndUpload.
        Dim runRemote As Object = False

        Dim cmd As Command
        ' Commands.Item throws for an unknown guid/id pair; such commands are ignored and default
        ' handling continues.
        Try
            cmd = DirectCast(App, EnvDTE.DTE).Commands.Item(sGuid, id)
        Catch e As Exception
            Return
        End Try

        If Not cmd Is Nothing Then
            Dim command As String = cmd.Name
            If command = "" Then
                Return
            End If

            Select Case command
                ' Only switches the add-in's debug state and returns without cancelling, so the
                ' built-in command still runs.
                Case "Debug.StartDebuggingandBreak"
                    DoChangeDebugState()
                    Return

                ' Handles a change of solution configuration.
                Case "Build.SolutionConfigurations"
                    Dim config As String = AppObject.Solution.SolutionBuild.ActiveConfiguration.Name
                    ' The first time, LastKnowConfigName is "", so the new name is only recorded.
                    ' For example, recorded "Release" followed by "Debug" enters the block. The
                    ' two toggles on a selected sketch project node return it to its original
                    ' selection state.
                    If (Not LastKnowConfigName = "") And (Not config = LastKnowConfigName) Then
                        Try
                            Dim Item = GetSelectedSolutionExplorerItem()
                            If Not Item Is Nothing Then
                                Try
                                    Dim p = CType(Item.Object, [Project])
                                    If Not p Is Nothing Then
                                        If IsSketchProject(p) Then
                                            Item.Select(vsUISelectionType.vsUISelectionTypeToggle)
                                            Item.Select(vsUISelectionType.vsUISelectionTypeToggle)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    ' Recorded on every pass, whether or not the node was toggled; returns without
                    ' cancelling the dropdown command.
                    LastKnowConfigName = config
                    Return

                Case "Build.CleanSelection", "Build.CleanSolution", "ClassViewContextMenus.ClassViewProject.Clean"

                    ' The same guard opens every build branch. An empty
                    ' CompileNormalConfigurationName means every configuration is handled.
                    ' Otherwise, for example active "Debug" against setting "Release", the method
                    ' returns and Visual Studio performs the command itself.
                    If Not AppSettings.CompileNormalConfigurationName = "" _
                      AndAlso Not AppObject.Solution.SolutionBuild.ActiveConfiguration.Name = AppSettings.CompileNormalConfigurationName Then
                        Return
                    End If

                    If Not IsSketchProject(StartupOrActiveProject) Then Return

                    ' Cleans only the startup or active sketch, then falls through to
                    ' cancelDefault so Visual Studio's clean does not run.
                    ProjectCleanLastBuildTemp(StartupOrActiveProject)


                Case "Build.RebuildSolution", "Build.BuildSolution"
                    'rebuild all
                    If Not AppSettings.CompileNormalConfigurationName = "" _
                    AndAlso Not AppObject.Solution.SolutionBuild.ActiveConfiguration.Name = AppSettings.CompileNormalConfigurationName Then
                        Return
                    End If

                    ' The startup or active project only decides whether the loop runs; the loop
                    ' below compiles every sketch project in the solution.
                    If IsSketchProject(StartupOrActiveProject) = False Then Return

                    DoChangeDebugState()
                    CompileBegin()

                    ' DTE collections are 1-based, hence 1 To Count.
                    For i As Integer = 1 To App.Solution.Projects.Count
                        Dim p As [Project] = App.Solution.Projects.Item(i)
                        If IsSketchProject(p) Then
                            ' One project's failure is reported through compilerMessage and the
                            ' loop goes on with the remaining projects.
                            Try
                                CompileDo(p, False)
                            Catch e As Exception
                                compilerMessage(e.ToString)
                            End Try
                        End If
                    Next i


                Case "ClassViewContextMenus.ClassViewProject.Debug.Startnewinstance", _
                        "ClassViewContextMenus.ClassViewProject.Debug.StepIntonewinstance", _
                        "ClassViewContextMenus.ClassViewProject.Deploy", "Build.DeploySelection"

                    If Not AppSettings.CompileNormalConfigurationName = "" _
                    AndAlso Not AppObject.Solution.SolutionBuild.ActiveConfiguration.Name = AppSettings.CompileNormalConfigurationName Then
                        Return
                    End If

                    If Not IsSketchProject(ActiveProject) Then
                        Return
                    End If
                    ' The new-instance commands contain no "Deploy", so they set runRemote True.
                    ' The two deploy commands instead call DoChangeDebugState and upload with
                    ' runRemote False.
                    If command.IndexOf("Deploy") = -1 Then
                        runRemote = True
                    Else
                        DoChangeDebugState()
                    End If
                    CompileAndUpload(ActiveProject, runRemote, False)

                Case "ClassViewContextMenus.ClassViewProject.Rebuild", _
                        "ClassViewContextMenus.ClassViewProject.Build", _
                        "Build.RebuildOnlyProject", "Build.RebuildSelection", _
                        "Build.BuildOnlyProject", "Build.BuildSelection"

                    If Not AppSettings.CompileNormalConfigurationName = "" _
                    AndAlso Not AppObject.Solution.SolutionBuild.ActiveConfiguration.Name = AppSettings.CompileNormalConfigurationName Then
                        Return
                    End If

                    If Not IsSketchProject(ActiveProject) Then
                        Return
                    End If
                    ' Single-project build and rebuild only compile ActiveProject; nothing is
                    ' uploaded.
                    Compile(ActiveProject, False)

                Case "Debug.Start", "Debug.StartWithoutDebugging", _
                        "Debug.StepOver", "Debug.StepInto", "Build.DeploySolution"

                    If Not AppSettings.CompileNormalConfigurationName = "" _
                    AndAlso Not AppObject.Solution.SolutionBuild.ActiveConfiguration.Name = AppSettings.CompileNormalConfigurationName Then
                        Return
                    End If

                    If Not IsSketchProject(StartupOrActiveProject) Then
                        Return
                    End If

                    Try
                        ' The debug listener gets the first say. If it returns True, the default
                        ' is cancelled and nothing is compiled. Exceptions it throws are
                        ' swallowed, so the command falls through to compile and upload.
                        If (ActiveDebugListener IsNot Nothing) Then
                            If command = "Debug.StartWithoutDebugging" Then DoChangeDebugState()
                            Try
                                If ActiveDebugListener.OnAppStartWithDebugClicked() = True Then
                                    cancelDefault = True
                                    Return
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Catch e As Exception
                    End Try

                    ' Debug.StartWithoutDebugging and Build.DeploySolution keep runRemote False.
                    If command = "Debug.Start" Or command = "Debug.StepOver" Or command = "Debug.StepInto" Then
                        runRemote = True
                    Else
                        'do nothing both debug and run on run command
                    End If
                    CompileAndUpload(StartupOrActiveProject, runRemote, False)

                Case Else
                    Return
            End Select

        End If

        cancelDefault = True
    End Sub


    ''' <summary>
    ''' Repeats the Debug.Start branch for the command name saved in lastExecCommandName. It clears
    ''' that name first so a second call sees "" and uploads with runRemote False. Unlike
    ''' OnBeforeCommandEvent, listener exceptions are not caught here.
    ''' </summary>
    Private Sub OnStartEventClicked()
        Dim command As String = lastExecCommandName
        lastExecCommandName = ""

        If Not AppSettings.CompileNormalConfigurationName = "" _
         AndAlso Not AppObject.Solution.SolutionBuild.ActiveConfiguration.Name = AppSettings.CompileNormalConfigurationName Then
            Return
        End If
        If IsSketchProject(StartupOrActiveProject) = False Then
            Return
        End If

        Dim runRemote As Boolean = False

        If (Not ActiveDebugListener Is Nothing) Then
            If ActiveDebugListener.OnAppStartWithDebugClicked() = True Then Return
        End If

        If command = "Debug.Start" Or command = "Debug.StepOver" Or command = "Debug.StepInto" Then
            runRemote = True
        Else
            'do nothing both debug and run on run command
        End If
        CompileAndUpload(StartupOrActiveProject(), runRemote, False)
    End Sub

    ''' <summary>
    ''' Any added item clears the sketch cache once the two guards pass. Only .pde and .ino files go
    ''' on to reconfigure the UI.
    ''' </summary>
    Private Sub _ProjectItemsEvents_ItemAdded(ByVal projectItem As EnvDTE.ProjectItem)

        If VmProjEventsDisabled Then Return
        If VMConfigIsNotValid Then Return
        Try
            _lastSketchProject = Nothing
            _lastSketchProjectChecked = Nothing

            ' ToLower makes the test case-insensitive, so "Blink.INO" matches.
            If (Not projectItem.Name.ToLower.EndsWith(".pde")) And (Not projectItem.Name.ToLower.EndsWith(".ino")) Then
                Return
            End If

            Dim sketchProject As [Project] = projectItem.ContainingProject
            Dim IsSketch As Boolean = IsSketchProject(sketchProject)
            UIConfigureForSketch(IsSketch)

            If IsSketch Then
                RefreshIntellisenseOfSketch(sketchProject, Nothing)
            End If

        Catch e As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Performs the rename recorded by _ProjectItemsEvents_ItemRenamed. It renames the project,
    ''' closes the solution, moves the sketch folder, renames matching files and reopens the
    ''' solution. It returns the project as it stands afterwards, which is the original project when
    ''' the rename is refused.
    ''' </summary>
    Private Function RenameSketch() As [Project]
        Dim solutionPath As String
        Dim projectPath As String
        Dim sketchPath As String
        Dim contaningDirectory As String
        Dim vsarduinoHFile As FileInfo

        ' Taken and cleared at once so a recorded request is consumed only once.
        Dim sketchProject As [Project] = projectToRename
        projectToRename = Nothing

        sketchPath = sketchReNamed
        Dim baseName As String
        ' An old name given with a path is reduced to its file name.
        If sketchOldName.IndexOf("\") > -1 Then
            Try
                Dim i As FileInfo = New FileInfo(sketchOldName)
                sketchOldName = i.Name
            Catch e As Exception
            End Try
        End If

        Dim v = sketchOldName
        ' Everything before the first dot: "Blink.ino" gives "Blink", and "my.test.ino" gives
        ' "my".
        baseName = v.Substring(0, v.IndexOf("."))

        projectPath = sketchProject.FullName
        solutionPath = App.Solution.FullName

        Dim defaultIino As FileInfo
        defaultIino = New FileInfo(sketchPath)
        contaningDirectory = defaultIino.DirectoryName
        ' The generated header for the old name, for example "...\Blink\Visual
        ' Micro\.Blink.vsarduino.h".
        vsarduinoHFile = New FileInfo(contaningDirectory + "\Visual Micro\." + baseName + ".vsarduino.h")

        Dim NewName As String
        ' Taken from the renamed file's path, for example "...\Blink\Blinky.ino" gives "Blinky".
        NewName = System.IO.Path.GetFileNameWithoutExtension(sketchPath)
        If (NewName = "") Then
            Return sketchProject
        End If

        ' The folder must carry the old sketch name (compared case-insensitively) before anything
        ' is changed; otherwise the rename is refused.
        If Not (defaultIino.Directory.Name.ToLower = baseName.ToLower) Then
            MsgBox("The name of the containing folder does not match the name of the sketch. Is this a sketch? Operation Cancelled", , VMICRO_AppShortTitle)
            Return sketchProject
        End If

        ' The project is renamed and saved, and the old header removed, before the solution is
        ' closed. The folder move comes only after the close.
        sketchProject.Name = NewName
        Try
            App.Solution.FindProjectItem(vsarduinoHFile.FullName).Delete()
        Catch ex As Exception
        End Try
        sketchProject.Save()

        App.Solution.Remove(sketchProject)
        App.Solution.Close(True)

        ' The new folder is a sibling of the old one, named after the new sketch.
        Dim newDirectory As DirectoryInfo = New DirectoryInfo(defaultIino.Directory.Parent.FullName & "\" & NewName)
        Try
            System.IO.Directory.Move(defaultIino.Directory.FullName, newDirectory.FullName)
        Catch ex As Exception
            ' When the move fails, the original solution is reopened and the project re-added
            ' under its old name, or ActiveProject is used if re-adding returns Nothing.
            MsgBox("Unable to create a sketch folder with this name '" & NewName & "'" & Environment.NewLine & ex.Message, , VMICRO_AppShortTitle)
            App.Solution.Open(solutionPath)
            sketchProject = App.Solution.AddFromFile(projectPath)
            If sketchProject Is Nothing Then
                sketchProject = ActiveProject
            Else
                sketchProject.Name = baseName
                sketchProject.Save()
            End If
            Return sketchProject
        End Try

        Try
            ' Each file whose name up to the first dot equals the old base name keeps everything
            ' from that dot on. For example, "Blink.ino" becomes "Blinky.ino" and "Blink.a.b"
            ' becomes "Blinky.a.b".
            For Each file As System.IO.FileInfo In newDirectory.GetFiles("*.*")
                Dim nameOnly As String = file.Name
                If file.Name.IndexOf(".") > -1 Then
                    nameOnly = file.Name.Substring(0, file.Name.IndexOf("."))
                End If
                If (nameOnly.ToLower = baseName.ToLower) Then
                    Dim finalName = NewName
                    If Not file.Extension = "" Then
                        finalName = finalName + file.Name.Substring(file.Name.IndexOf("."))
                    End If
                    Dim newFile As FileInfo = New FileInfo(file.DirectoryName & "\" & finalName)
                    System.IO.File.Move(file.FullName, newFile.FullName)
                    ' The renamed solution and project files become the paths reopened below. A
                    ' project file already carrying the new name is picked up by the ElseIf.
                    If (file.Name.ToLower = (baseName.ToLower + SolutionFileExt)) Then
                        solutionPath = newFile.FullName
                    End If
                    If (file.Name.ToLower = (baseName.ToLower + ProjectFileExt)) Then
                        projectPath = newFile.FullName
                    End If
                ElseIf (file.Name.ToLower = (NewName.ToLower + ProjectFileExt)) Then
                    projectPath = file.FullName
                End If
            Next
        Catch ex As Exception
            MsgBox("Unable to rename files in the new sketch folder " & newDirectory.FullName, , VMICRO_AppShortTitle)
        End Try

        ' defaultIino.Name is already the new sketch file name, so this points at the sketch
        ' inside the moved folder.
        defaultIino = New FileInfo(newDirectory.FullName & "\" & defaultIino.Name)
        Try
            App.Solution.Open(solutionPath)
            sketchProject = App.Solution.AddFromFile(projectPath)
            Try
                Dim p As ProjectItem = App.Solution.FindProjectItem(defaultIino.FullName)
                If Not p Is Nothing Then
                    ' Opens the sketch in the view named by this GUID and brings it to the front;
                    ' failures here do not stop the reopen.
                    Dim window As Object = p.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                    window.Visible = True
                    window.SetFocus()
                End If
            Catch ex As Exception
            End Try
            App.ExecuteCommand("File.SaveAll", "")
            ' Flags that Intellisense must be refreshed for the reopened project.
            ProjectIntelliRefreshRequired = True

        Catch ex As Exception
            MsgBox("Unable to re-open solution after rename", , VMICRO_AppShortTitle)
        End Try

        Return sketchProject
    End Function

    ''' <summary>
    ''' Asks the user to confirm when the main sketch file is renamed away from the project name. It
    ''' then only records the request for RenameSketch and exits.
    ''' </summary>
    Private Sub _ProjectItemsEvents_ItemRenamed(ByVal projectItem As EnvDTE.ProjectItem, ByVal oldName As String)

        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing

        ' EndsWith has no dot here, so any name ending in those letters passes, for example
        ' "recipe".
        If (Not oldName.ToLower.EndsWith("pde")) And (Not oldName.ToLower.EndsWith("ino")) And (Not projectItem.Name.ToLower.EndsWith("pde")) And (Not projectItem.Name.ToLower.EndsWith("ino")) Then
            Return
        End If
        If VMConfigIsNotValid Then Return

        If (Not projectItem.Name.ToLower.EndsWith("pde")) And (Not oldName.ToLower.EndsWith("pde")) _
        And (Not projectItem.Name.ToLower.EndsWith("ino")) And (Not oldName.ToLower.EndsWith("ino")) Then
            Return
        End If

        Dim sketchProject As [Project] = projectItem.ContainingProject


        If sketchProject Is Nothing Then Return

        If projectItem.Name.ToLower.EndsWith("pde") _
        Or projectItem.Name.ToLower.EndsWith("ino") Then

            ' Example with project "Blink": "Blink.ino" renamed to "Blinky.ino" contains "blink."
            ' before and does not start with it after, so the prompt appears. On Cancel,
            ' processing continues to the UI refresh below.
            If oldName.ToLower.IndexOf(sketchProject.Name.ToLower & ".") > -1 Then
                If Not projectItem.Name.ToLower.IndexOf(sketchProject.Name.ToLower & ".") = 0 Then
                    If MsgBox("Renaming this file will cause the project and containing folder to be renamed. This will involve saving, closing and re-opening the current project. Do you want to continue?" & Environment.NewLine & _
                              Environment.NewLine & " If you cancel you will need to rename the sketch back to its original name otherwise it will not be Arduino compatible.", MsgBoxStyle.OkCancel, VMICRO_AppShortTitle) = MsgBoxResult.Ok Then
                        Try
                            projectToRename = sketchProject
                            sketchReNamed = projectItem.FileNames(VSArrayIndexStart)
                            sketchOldName = oldName
                        Catch ex As Exception
                            MsgBox("Sketch rename failed" & Environment.NewLine & ex.Message)
                        End Try
                        Exit Sub
                    End If
                End If
            End If
        Else
            ' A file renamed to a non-sketch extension that still starts with "<project>." drops
            ' the item named VMICRO_AppShortTitle from the project and returns.
            If projectItem.Name.ToLower.IndexOf(sketchProject.Name.ToLower & ".") = 0 Then
                Dim item As EnvDTE.ProjectItem = FindProjectItem(sketchProject, VMICRO_AppShortTitle)
                If (Not item Is Nothing) Then
                    item.Remove()
                End If
                Return
            End If
        End If

        Dim IsSketch As Boolean = IsSketchProject(sketchProject)
        UIConfigureForSketch(IsSketch)
        If IsSketch Then
            RefreshIntellisenseOfSketch(sketchProject, Nothing)
        End If


    End Sub


    ''' <summary>
    ''' Ignored while UIBusy_IgnoreAllEvents is set; otherwise clears the cache and reconfigures the
    ''' UI for the active project.
    ''' </summary>
    Private Sub _AppEvents_ProjectRemoved(ByVal [project] As EnvDTE.[Project])
        If VMConfigIsNotValid Then Return
        If UIBusy_IgnoreAllEvents = True Then Return
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        UIConfigureForSketch(IsSketchProject(ActiveProject))
    End Sub

    ''' <summary>
    ''' Looks up the sketch file under the old project name, first as .ino and then as .pde. Item
    ''' throws when missing, which leaves oldProject Nothing.
    ''' </summary>
    Private Sub _AppEvents_ProjectRenamed(ByVal [project] As [Project], ByVal oldName As String)
        If UIBusy_IgnoreAllEvents = True Then Return
        If VMConfigIsNotValid Then Return
        Dim oldProject As ProjectItem = Nothing
        Try
            oldProject = [project].ProjectItems.Item(oldName & ".ino")
        Catch ex As Exception
        End Try
        If (oldProject Is Nothing) Then
            Try
                oldProject = [project].ProjectItems.Item(oldName & ".pde")
            Catch ex As Exception
            End Try
        End If

        If (Not oldProject Is Nothing) Then
            Dim result = MsgBox("This is a sketch project. Would you like to rename the project files, sketch files and folder?", _
                        MsgBoxStyle.OkCancel, VMICRO_AppShortTitle)
            ' On OK the project name is put back and the sketch file is renamed instead. The
            ' method returns without clearing the cache.
            If result = MsgBoxResult.Ok Then
                Dim newName As String = [project].Name
                [project].Name = oldName
                ' Replace changes every occurrence: old "Blink" and new "Blinky" turn "Blink.ino"
                ' into "Blinky.ino".
                oldProject.Name = oldProject.Name.Replace(oldName, newName)
                MsgBox(oldProject.Name)
                Return
            End If
        End If
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing

        Dim p As [Project] = [project]
        Dim isSketchNow As Boolean = IsSketchProject(p)
        If (isSketchNow) Then
            EnsureSketchFilesInProject(p)
        End If
        UIConfigureForSketch(isSketchNow)
    End Sub

    ''' <summary>
    ''' Adding or removing a project only invalidates the cached sketch-project lookup.
    ''' </summary>
    Private Sub _ProjectsEvents_ItemAdded(ByVal [project] As [Project])
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
    End Sub

    Private Sub _ProjectsEvents_ItemRemoved(ByVal [project] As [Project])
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
    End Sub

    Private Sub _ProjectsEvents_ItemRenamed(ByVal [project] As [Project], ByVal OldName As String)
        If VMConfigIsNotValid Then Return
        If UIBusy_IgnoreAllEvents = True Then Return

        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        Dim IsSketch As Boolean = IsSketchProject([project])
        UIConfigureForSketch(IsSketch)
        If IsSketch Then
            RefreshIntellisenseOfSketch([project], Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Returns the position of the first viewer whose PortName equals sPortName exactly, or -1 if
    ''' none does.
    ''' </summary>
    Private Function SerialViewerIndexOfPort(ByVal sPortName As String) As Integer
        Dim index As Integer = 0
        For Each sv As SerialViewer In SerialViewerUserControls
            If sv.PortName = sPortName Then
                Return index
            End If
            index = index + 1
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Currently gives the same result as SerialViewerIndexOfPort: an existing index, or -1.
    ''' </summary>
    Private Function SerialViewerAvailableIndex(ByVal sPortName As String) As Integer
        Dim Index As Integer = SerialViewerIndexOfPort(sPortName)
        If Index > -1 Then
            Return Index
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Created on first access, so callers never receive Nothing.
    ''' </summary>
    Private ReadOnly Property SerialViewerToolWindows() As List(Of Window2)
        Get
            If _SerialViewerToolWindows Is Nothing Then
                _SerialViewerToolWindows = New List(Of Window2)()
            End If
            Return _SerialViewerToolWindows
        End Get
    End Property

    Public ReadOnly Property SerialViewerUserControls() As List(Of SerialViewer)
        Get
            If _SerialViewerUserControls Is Nothing Then
                _SerialViewerUserControls = New List(Of SerialViewer)()
            End If
            Return _SerialViewerUserControls
        End Get
    End Property

    Public ReadOnly Property SerialViewerUserControl() As SerialViewer
        Get
            Return _SerialViewerUserControl
        End Get
    End Property

    ''' <summary>
    ''' Finds the Solution Explorer node of the sketch project owning the selected item. It returns
    ''' Nothing when nothing is selected, no project is found or the project is not a sketch.
    ''' </summary>
    Private Function GetSolutionExplorerItemProjectUINode(ByVal unselect As Boolean) As UIHierarchyItem
        Dim solutionExplorer As Window2 = CType(AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}"), Window2)
        Dim hierarchy As UIHierarchy = CType(solutionExplorer.Object, UIHierarchy)
        Dim selectedItem As UIHierarchyItem = GetSelectedSolutionExplorerItem()
        If selectedItem Is Nothing Then
            Return Nothing
        End If

        ' Falls back to ActiveProject, then StartupOrActiveProject, when the selection has no
        ' project.
        Dim sketchProject As [Project] = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem())
        Dim isSketch As Boolean = False
        If sketchProject Is Nothing Then
            sketchProject = ActiveProject
            If ActiveProject Is Nothing Then
                sketchProject = StartupOrActiveProject
            End If
        End If
        If sketchProject Is Nothing Then
            Return Nothing
        End If

        isSketch = IsSketchProject(sketchProject)
        If Not isSketch Then
            Return Nothing
        End If

        If selectedItem.Object.Equals(sketchProject) Then
            Return selectedItem
        End If

        ' With unselect set, the current selection is toggled off before the tree is climbed.
        If unselect Then
            selectedItem.Select(vsUISelectionType.vsUISelectionTypeToggle)
        End If

        Try
            ' Climbs through Collection.Parent until a node's Object equals the project. Reaching
            ' the top returns Nothing, while an exception (such as a non-item parent at the root)
            ' returns the selected item.
            Dim parentItem As UIHierarchyItem = CType(selectedItem.Collection.Parent, UIHierarchyItem)
            Do While parentItem IsNot Nothing
                If parentItem.Object.Equals(sketchProject) Then
                    Return parentItem
                End If
                If parentItem.Collection Is Nothing Then Exit Do
                If parentItem.Collection.Parent Is Nothing Then Exit Do
                parentItem = CType(parentItem.Collection.Parent, UIHierarchyItem)
            Loop
        Catch ex As Exception
            Return selectedItem
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Shows Solution Explorer, selects the sketch project node and opens the Properties window.
    ''' Every failure is swallowed, and nothing happens when no sketch node is found.
    ''' </summary>
    Private Sub ShowProjectProperties()
        Try
            Dim projectNode As UIHierarchyItem = GetSolutionExplorerItemProjectUINode(False)
            If Not projectNode Is Nothing Then

                Try
                    App.ExecuteCommand("View.SolutionExplorer", "")
                Catch ex As Exception
                End Try

                projectNode.Select(vsUISelectionType.vsUISelectionTypeSelect)
                Try
                    App.ExecuteCommand("View.PropertiesWindow", "")
                Catch ex As Exception
                End Try

            End If
        Catch e As Exception
        End Try
    End Sub

End Class
