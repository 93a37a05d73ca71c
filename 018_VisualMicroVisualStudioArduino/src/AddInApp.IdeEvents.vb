' Routes Visual Studio command and project events to sketch-specific handling, and keeps lists of
' serial viewer windows and controls looked up by port name. OnBeforeCommandEvent catches build,
' clean, deploy and debug commands and, for sketch projects in the allowed configuration, runs the
' add-in's own compile or upload, then cancels the IDE's default action. The project and item
' event handlers reset the cached _lastSketchProject fields and then check again whether the
' project is a sketch. A sketch file rename is split in two: _ProjectItemsEvents_ItemRenamed
' stores projectToRename, sketchReNamed and sketchOldName, and RenameSketch later reads and clears
' them to rename the project, its folder and its files.
Imports System
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80
Imports VSLangProj2
Imports VelteTo.Debug

Imports CR = Visual.Micro.TorneZaAPI.CommonRoutines
Imports AE = Visual.Micro.Arduino.Extension.Entities
Imports VC = Visual.Micro.Arduino.Extension.VisualCommander
Imports AT = Atmel.Studio.Services.Device
Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Linear search that returns the zero-based position of the first viewer whose PortName equals
    ''' the argument, or -1 when none does; e.g. with viewers for COM3 and COM5, "COM5" gives 1.
    ''' </summary>
    Private Function SerialViewerIndexOfPort(ByVal sPortName As String) As Integer
        Dim ix As Integer = 0
        For Each s As SerialViewer In Me.SerialViewerUserControls
            If s.PortName = sPortName Then Return ix
            ix += 1
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Gives the same result as SerialViewerIndexOfPort: the existing index, or -1 when no viewer
    ''' uses the port.
    ''' </summary>
    Private Function SerialViewerAvailableIndex(ByVal sPortName As String) As Integer
        Dim vmIx As Integer = SerialViewerIndexOfPort(sPortName)
        If vmIx > -1 Then Return vmIx
        Return -1
    End Function
    ''' <summary>
    ''' Creates the list on first access, so callers never get Nothing and can add to it directly.
    ''' </summary>
    Private ReadOnly Property SerialViewerToolWindows() As List(Of Window2)
        Get
            If _SerialViewerToolWindows Is Nothing Then
                _SerialViewerToolWindows = New List(Of Window2)
            End If
            Return _SerialViewerToolWindows
        End Get
    End Property
    ''' <summary>
    ''' Created on demand like SerialViewerToolWindows; its order is the order
    ''' SerialViewerIndexOfPort counts in.
    ''' </summary>
    Public ReadOnly Property SerialViewerUserControls() As List(Of SerialViewer)
        Get
            If _SerialViewerUserControls Is Nothing Then
                _SerialViewerUserControls = New List(Of SerialViewer)
            End If
            Return _SerialViewerUserControls
        End Get
    End Property
    ''' <summary>
    ''' Has no lazy creation, unlike the two lists, so callers should allow for Nothing.
    ''' </summary>
    Public ReadOnly Property SerialViewerUserControl() As SerialViewer
        Get
            Return _SerialViewerUserControl
        End Get
    End Property

    ''' <summary>
    ''' Runs before an IDE command executes. Commands that reach the end of a matched case have
    ''' CancelDefault set to True, so the add-in's compile or upload replaces the IDE's own build.
    ''' Cases that exit early, and Case Else, leave the IDE to run the command as usual. If the
    ''' command lookup returns Nothing without throwing, the Select is skipped and the default is
    ''' still cancelled.
    ''' </summary>
    Friend Sub OnBeforeCommandEvent(ByVal sGuid As String, ByVal ID As Integer, ByVal CustomIn As Object, ByVal CustomOut As Object, ByRef CancelDefault As Boolean)
        If VMConfigIsNotValid Then
            Return
        End If

        ' Passed as the second argument to CompileAndUpload; only the non-deploy commands set it
        ' True.
        Dim doCompileAndDeploy As Boolean = False
        Dim oCommand As EnvDTE.Command
        Try
            ' Commands.Item throws for an unknown guid/id pair; that exit leaves CancelDefault
            ' untouched.
            oCommand = App.Commands.Item(sGuid, ID)
        Catch ex As Exception
            Exit Sub
        End Try
        If Not oCommand Is Nothing Then
            Dim CommandName As String = oCommand.Name
            If CommandName = "" Then
                Exit Sub
            End If
            Select Case CommandName
                Case "Debug.StartDebuggingandBreak"
                    ' Exits before the final CancelDefault, so the IDE still performs its own
                    ' start-and-break after the debug state change.
                    DoChangeDebugState()
                    Exit Sub
                Case "Build.SolutionConfigurations"
                    ' On the first call LastKnowConfigName is empty, so the configuration is only
                    ' recorded. Later changes toggle the selected sketch item twice, which leaves
                    ' it selected as it was while still producing two selection changes.
                    Dim Configuration As String = CType(Me.AppObject.Solution, Solution2).SolutionBuild.ActiveConfiguration.Name
                    If LastKnowConfigName <> "" And Configuration <> LastKnowConfigName Then
                        Try
                            Dim item As EnvDTE.UIHierarchyItem = GetSelectedSolutionExplorerItem()
                            If Not item Is Nothing Then
                                Try
                                    Dim prj As Project = item.Object
                                    If Not prj Is Nothing Then
                                        If IsSketchProject(prj) Then
                                            item.Select(vsUISelectionType.vsUISelectionTypeToggle)
                                            item.Select(vsUISelectionType.vsUISelectionTypeToggle)
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                    ' Recorded on every call, and the command is never cancelled, so the IDE still
                    ' applies the chosen configuration.
                    LastKnowConfigName = Configuration
                    Exit Sub
                Case "Build.CleanSelection", "Build.CleanSolution", "ClassViewContextMenus.ClassViewProject.Clean"
                    ' When CompileNormalConfigurationName is set, commands in any other
                    ' configuration pass through to the IDE untouched; e.g. setting "Release" with
                    ' "Debug" active exits here. An empty setting lets every configuration
                    ' through. The same guard is repeated in each case below.
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso CType(Me.AppObject.Solution, Solution2).SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If
                    If (Not IsSketchProject(Me.StartupOrActiveProject)) Then Exit Sub
                    ProjectCleanLastBuildTemp(Me.StartupOrActiveProject)
                Case "Build.RebuildSolution", "Build.BuildSolution"
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso CType(Me.AppObject.Solution, Solution2).SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If
                    If (Not IsSketchProject(Me.StartupOrActiveProject)) Then Exit Sub
                    DoChangeDebugState()
                    CompileBegin()
                    ' EnvDTE's Projects collection is 1-based. Each sketch project compiles in its
                    ' own Try, so one failure is reported through compilerMessage and the other
                    ' projects still compile.
                    For ix As Integer = 1 To Me.App.Solution.Projects.Count
                        Dim prj As Project = Me.App.Solution.Projects.Item(ix)
                        If IsSketchProject(prj) Then
                            Try
                                CompileDo(prj, False)
                            Catch ex As Exception
                                compilerMessage(ex.ToString)
                            End Try
                        End If
                    Next
                Case "ClassViewContextMenus.ClassViewProject.Debug.Startnewinstance", "ClassViewContextMenus.ClassViewProject.Debug.StepIntonewinstance", "ClassViewContextMenus.ClassViewProject.Deploy", "Build.DeploySelection"
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso CType(Me.AppObject.Solution, Solution2).SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If
                    If Not IsSketchProject(Me.ActiveProject) Then Exit Sub
                    ' Commands whose name contains "Deploy" keep the flag False and change the
                    ' debug state first. The start or step into new instance commands set the flag
                    ' instead.
                    If CommandName.IndexOf("Deploy") = -1 Then
                        doCompileAndDeploy = True
                    Else
                        DoChangeDebugState()
                    End If

                    CompileAndUpload(Me.ActiveProject, doCompileAndDeploy, False)
                Case "Build.RebuildSelection", "Build.BuildSelection", "ClassViewContextMenus.ClassViewProject.Build", "ClassViewContextMenus.ClassViewProject.Rebuild", "Build.BuildOnlyProject", "Build.RebuildOnlyProject"
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso CType(Me.AppObject.Solution, Solution2).SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If
                    If Not IsSketchProject(Me.ActiveProject) Then Exit Sub
                    ' Compiles only; unlike the cases above, nothing is uploaded.
                    Compile(Me.ActiveProject, False)
                Case "Debug.Start", "Debug.StartWithoutDebugging", "Debug.StepOver", "Debug.StepInto", "Build.DeploySolution"
                    If AppSettings.CompileNormalConfigurationName <> "" AndAlso CType(Me.AppObject.Solution, Solution2).SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                        Exit Sub
                    End If
                    If (Not IsSketchProject(Me.StartupOrActiveProject)) Then Exit Sub
                    Try
                        ' The debug listener gets the first chance. If OnAppStartWithDebugClicked
                        ' returns True, the default is cancelled and no compile or upload runs.
                        ' Any exception it throws is swallowed, so the compile still goes ahead.
                        If Not ActiveDebugListener Is Nothing Then
                            If CommandName = "Debug.StartWithoutDebugging" Then
                                DoChangeDebugState()
                            End If
                            Try
                                If ActiveDebugListener.OnAppStartWithDebugClicked() Then
                                    CancelDefault = True
                                    Exit Sub
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                    ' StartWithoutDebugging and Build.DeploySolution leave the flag False; only
                    ' the three debug-start commands set it.
                    If CommandName = "Debug.Start" _
                        Or CommandName = "Debug.StepOver" _
                         Or CommandName = "Debug.StepInto" Then
                        doCompileAndDeploy = True
                    End If

                    CompileAndUpload(Me.StartupOrActiveProject, doCompileAndDeploy, False)
                Case Else
                    Exit Sub
            End Select
        End If
        ' Reached by the clean, build, deploy and debug cases after their own work, so the IDE's
        ' matching action does not run as well.
        CancelDefault = True
    End Sub

    ''' <summary>
    ''' Uses the command name saved in lastExecCommandName. It is cleared before any guard, so a
    ''' later call cannot reuse a stale name. The guards and the listener check match the debug case
    ''' in OnBeforeCommandEvent.
    ''' </summary>
    Private Overloads Sub OnStartEventClicked()
        Dim doCompileAndDeploy As Boolean
        Dim ExecCommand As String = lastExecCommandName
        lastExecCommandName = ""

        If AppSettings.CompileNormalConfigurationName <> "" AndAlso CType(Me.AppObject.Solution, Solution2).SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
            Exit Sub
        End If
        If (Not IsSketchProject(Me.StartupOrActiveProject)) Then Exit Sub

        If Not ActiveDebugListener Is Nothing AndAlso ActiveDebugListener.OnAppStartWithDebugClicked() Then
            Exit Sub
        End If
        If ExecCommand = "Debug.Start" _
            Or ExecCommand = "Debug.StepOver" _
             Or ExecCommand = "Debug.StepInto" Then
            doCompileAndDeploy = True
        End If

        CompileAndUpload(Me.StartupOrActiveProject, doCompileAndDeploy, False)
    End Sub


    ''' <summary>
    ''' Runs when a file is added to a project. Only .pde or .ino files re-run the sketch check, the
    ''' UI configuration and the IntelliSense refresh. The cached sketch result is cleared for every
    ''' added item, and any exception is swallowed.
    ''' </summary>
    Private Sub _ProjectItemsEvents_ItemAdded(ByVal ProjectItem As ProjectItem)
        If VmProjEventsDisabled Then
            Return
        End If
        If VMConfigIsNotValid Then
            Return
        End If

        Try
            _lastSketchProject = Nothing
            _lastSketchProjectChecked = Nothing
            ' The name is lower-cased first, so "Blink.INO" passes.
            If (Not ProjectItem.Name.ToLower.EndsWith(".pde")) And (Not ProjectItem.Name.ToLower.EndsWith(".ino")) Then
                Exit Sub
            End If

            Dim prj As Project = ProjectItem.ContainingProject
            Dim isasketch As Boolean = IsSketchProject(prj)
            UIConfigureForSketch(isasketch)
            If isasketch Then
                RefreshIntellisenseOfSketch(prj, Nothing)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Carries out a rename request stored by _ProjectItemsEvents_ItemRenamed. projectToRename is
    ''' cleared at once, so each request runs only once. It renames the project, saves and closes
    ''' the solution, moves the folder to a sibling named after the new sketch, and renames files
    ''' sharing the old stem. It then reopens the solution and returns the reloaded project, or the
    ''' original project when it cancels early.
    ''' </summary>
    Private Function RenameSketch() As Project
        Dim CurrentProject As Project

        CurrentProject = projectToRename
        projectToRename = Nothing
        Dim newName = sketchReNamed

        ' The old name may arrive as a full path; only the file name part is kept.
        If sketchOldName.IndexOf("\") > -1 Then
            Try
                Dim oldSketchFile As New IO.FileInfo(sketchOldName)
                sketchOldName = oldSketchFile.Name
            Catch ex As Exception

            End Try
        End If
        ' sketchOldName must contain a dot. The stem runs up to the first dot, e.g. "Blink.ino"
        ' gives "Blink" and "my.sketch.ino" gives "my".
        Dim oldSketchFileNameWithoutExt As String = sketchOldName.Substring(0, sketchOldName.IndexOf("."))

        Dim oldSolutionFileName As String = App.Solution.FullName
        Dim oldProjectFileName As String = CurrentProject.FullName
        Dim renamedSketchfileInfo As New IO.FileInfo(newName)
        Dim sketchDirectory As String = renamedSketchfileInfo.DirectoryName
        ' Generated header for the old stem, e.g. "<sketch folder>\Visual
        ' Micro\.Blink.vsarduino.h"; it is removed from the solution further down.
        Dim vManFileinfo As New IO.FileInfo(sketchDirectory + "\Visual Micro\." + oldSketchFileNameWithoutExt + ".vsarduino.h")
        Dim newSketchFileNameWithoutExt As String = IO.Path.GetFileNameWithoutExtension(newName)
        ' A new name such as ".ino" has an empty stem, so nothing is renamed.
        If newSketchFileNameWithoutExt = "" Then
            Return CurrentProject
        End If
        ' The renamed file still sits in the old folder, so its folder name must equal the old
        ' stem (case-insensitive) for this to count as a sketch.
        If renamedSketchfileInfo.Directory.Name.ToLower <> oldSketchFileNameWithoutExt.ToLower Then
            MsgBox("The name of the containing folder does not match the name of the sketch. Is this a sketch? Operation Cancelled", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            Return CurrentProject
        End If
        ' The project is renamed before Save, so the saved project file carries the new name.
        CurrentProject.Name = newSketchFileNameWithoutExt
        Try
            App.Solution.FindProjectItem(vManFileinfo.FullName).Delete()
        Catch ex As Exception

        End Try
        CurrentProject.Save()

        ' The project is removed and the solution closed (saving first) before the folder is moved
        ' beneath it.
        App.Solution.Remove(CurrentProject)
        App.Solution.Close(True)
        ' Sibling of the old folder, e.g. "...\Blink" becomes "...\Blinky".
        Dim newSketchDirInfo As New IO.DirectoryInfo(renamedSketchfileInfo.Directory.Parent.FullName + "\" + newSketchFileNameWithoutExt)
        Try
            IO.Directory.Move(renamedSketchfileInfo.Directory.FullName, newSketchDirInfo.FullName)
        Catch ex As Exception
            MsgBox("Unable to create a sketch folder with this name '" + newSketchFileNameWithoutExt + "'" + Environment.NewLine + ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            App.Solution.Open(oldSolutionFileName)
            CurrentProject = App.Solution.AddFromFile(oldProjectFileName)
            If (CurrentProject Is Nothing) Then
                CurrentProject = ActiveProject
            Else
                CurrentProject.Name = oldSketchFileNameWithoutExt
                CurrentProject.Save()
            End If
            Return CurrentProject
        End Try
        Try
            Dim files() As IO.FileInfo = newSketchDirInfo.GetFiles("*.*")
            For Each file As IO.FileInfo In files
                ' Compares the stem up to the first dot, case-insensitively. A match keeps
                ' everything from the first dot onward, e.g. "Blink.vcxproj.filters" becomes
                ' "Blinky.vcxproj.filters".
                Dim dotIndex As Integer = file.Name.IndexOf(".")
                Dim name As String = file.Name
                If dotIndex > -1 Then
                    name = file.Name.Substring(0, dotIndex)
                End If
                If name.ToLower = oldSketchFileNameWithoutExt.ToLower Then
                    Dim newFileName = newSketchFileNameWithoutExt
                    ' A file with no extension is renamed to the bare new stem.
                    If file.Extension <> "" Then
                        newFileName = newFileName + file.Name.Substring(file.Name.IndexOf("."))
                    End If
                    Dim newFileInfo As New IO.FileInfo(file.DirectoryName + "\" + newFileName)
                    IO.File.Move(file.FullName, newFileInfo.FullName)
                    ' file still holds the pre-move name, because the static File.Move does not
                    ' update it. The moved solution and project paths are then saved for the
                    ' reopen below.
                    If file.Name.ToLower = oldSketchFileNameWithoutExt.ToLower + SolutionFileExt Then
                        oldSolutionFileName = newFileInfo.FullName
                    End If
                    If file.Name.ToLower = oldSketchFileNameWithoutExt.ToLower + ProjectFileExt Then
                        oldProjectFileName = newFileInfo.FullName
                    End If
                Else
                    ' The sketch file already has the new stem, so a project file with that stem
                    ' is picked up here without being moved.
                    If file.Name.ToLower = newSketchFileNameWithoutExt.ToLower + ProjectFileExt Then
                        oldProjectFileName = file.FullName
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox("Unable to rename files in the new sketch folder " + newSketchDirInfo.FullName, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
        End Try
        ' Points at the sketch file inside the moved folder so it can be found and opened after
        ' the reopen.
        renamedSketchfileInfo = New IO.FileInfo(newSketchDirInfo.FullName + "\" + renamedSketchfileInfo.Name)
        Try
            App.Solution.Open(oldSolutionFileName)
            CurrentProject = App.Solution.AddFromFile(oldProjectFileName)
            Try
                Dim pir2 As ProjectItem = App.Solution.FindProjectItem(renamedSketchfileInfo.FullName)
                ' Opens the renamed sketch in an editor window and focuses it; failures here don't
                ' stop the save and IntelliSense refresh.
                If Not pir2 Is Nothing Then
                    Dim w As Window = pir2.Open("{7651A701-06E5-11D1-8EBD-00A0C90F26EA}")
                    w.Visible = True
                    w.SetFocus()
                End If
            Catch ex As Exception

            End Try
            App.ExecuteCommand("File.SaveAll")
            ProjectIntelliRefreshRequired = True
        Catch ex As Exception
            MsgBox("Unable to re-open solution after rename", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
        End Try
        Return CurrentProject
    End Function
    ''' <summary>
    ''' A sketch file rename only stores the request fields; RenameSketch does the actual work.
    ''' Extensions are matched without the dot, so any name ending in those letters passes. For
    ''' project Blink, renaming "Blink.ino" to "Blinky.ino" works like this: the old name contains
    ''' "blink.", the new name does not start with it (IndexOf gives -1), so the user is asked to
    ''' confirm.
    ''' </summary>
    Private Sub _ProjectItemsEvents_ItemRenamed(ByVal ProjectItem As EnvDTE.ProjectItem, ByVal OldName As String)
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        If (Not OldName.ToLower.EndsWith("pde")) And (Not OldName.ToLower.EndsWith("ino")) And (Not ProjectItem.Name.ToLower.EndsWith("pde")) And (Not ProjectItem.Name.ToLower.EndsWith("ino")) Then
            Exit Sub
        End If
        If VMConfigIsNotValid Then
            Exit Sub
        End If
        Dim isIno As Boolean = ProjectItem.Name.ToLower.EndsWith("ino")
        If (Not ProjectItem.Name.ToLower.EndsWith("pde")) And (Not OldName.ToLower.EndsWith("pde")) And (Not isIno) And (Not OldName.ToLower.EndsWith("ino")) Then
            Exit Sub
        End If

        Dim prj2 As Project = ProjectItem.ContainingProject
        If prj2 Is Nothing Then Exit Sub

        If ProjectItem.Name.ToLower.EndsWith("pde") Or isIno Then
            'avoid the renameproject trigger when renaming a sketch
            If OldName.ToLower.IndexOf(prj2.Name.ToLower + ".") > -1 Then
                If ProjectItem.Name.ToLower.IndexOf(prj2.Name.ToLower + ".") <> 0 Then
                    If MsgBox("Renaming this file will cause the project and containing folder to be renamed. This will involve saving, closing and re-opening the current project. Do you want to continue?" + Environment.NewLine _
                            + Environment.NewLine _
                            + " If you cancel you will need to rename the sketch back to its original name otherwise it will not be Arduino compatible.", MsgBoxStyle.OkCancel, VMICRO_AppShortTitle) = MsgBoxResult.Ok Then
                        Try
                            Me.projectToRename = prj2
                            ' Stores the full path of the renamed file; RenameSketch uses its
                            ' folder and stem.
                            Me.sketchReNamed = ProjectItem.FileNames(VSArrayIndexStart)
                            Me.sketchOldName = OldName
                        Catch ex As Exception
                            MsgBox("Sketch rename failed" + Environment.NewLine + ex.Message)
                        End Try
                    End If
                End If
            End If
        Else
            ' Reached when only the old name was a sketch. It exits before the sketch check and
            ' the IntelliSense refresh below.
            If ProjectItem.Name.ToLower.IndexOf(prj2.Name.ToLower + ".") = 0 Then
                'this allows the user to clear ardbit generated content from the project by renaming the project to be different to the ino.
                Dim vmProj As ProjectItem = FindProjectItem(prj2, VMICRO_AppShortTitle)
                If Not vmProj Is Nothing Then
                    vmProj.Remove()
                End If
                Exit Sub
            End If
        End If

        ' Also reached after a rename request is stored, so the UI reflects the project's state
        ' under the new file name.
        Dim isasketch As Boolean = IsSketchProject(prj2)
        UIConfigureForSketch(isasketch)
        If isasketch Then
            RefreshIntellisenseOfSketch(prj2, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The removed project is not examined; the UI is set up for whatever ActiveProject is now.
    ''' </summary>
    Private Sub _AppEvents_ProjectRemoved(ByVal Project As EnvDTE.Project)
        If VMConfigIsNotValid Then
            Exit Sub
        End If
        If UIBusy_IgnoreAllEvents Then
            Exit Sub
        End If
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        Dim isasketch As Boolean = IsSketchProject(Me.ActiveProject)
        UIConfigureForSketch(isasketch)
    End Sub

    ''' <summary>
    ''' Looks for "&lt;OldName&gt;.ino" and then "&lt;OldName&gt;.pde"; Item throws when an item is
    ''' missing, which counts as not found.
    ''' </summary>
    Private Sub _AppEvents_ProjectRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String)
        If UIBusy_IgnoreAllEvents Then
            Exit Sub
        End If
        If VMConfigIsNotValid Then
            Exit Sub
        End If
        Dim pirOldName As ProjectItem

        Try
            pirOldName = Project.ProjectItems.Item(OldName + ".ino")
        Catch ex As Exception
            pirOldName = Nothing
        End Try
        If pirOldName Is Nothing Then
            Try
                pirOldName = Project.ProjectItems.Item(OldName + ".pde")
            Catch ex As Exception
                pirOldName = Nothing
            End Try
        End If
        If Not pirOldName Is Nothing Then
            If MsgBox("This is a sketch project. Would you like to rename the project files, sketch files and folder?", MsgBoxStyle.OkCancel, VMICRO_AppShortTitle) = MsgBoxResult.Ok Then
                ' On OK, the project name is put back and only the sketch item is renamed. Replace
                ' changes every occurrence, e.g. OldName "Blink" and new "Blinky" turn "Blink.ino"
                ' into "Blinky.ino". It exits without clearing the cache or reconfiguring.
                Dim newProjectName As String = Project.Name
                Project.Name = OldName
                pirOldName.Name = pirOldName.Name.Replace(OldName, newProjectName)
                MsgBox(pirOldName.Name)
                Exit Sub
            End If
        End If
        ' Reached when the project has no sketch item named after OldName, or the user cancelled.
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        Dim prj As Project = Project
        Dim isasketch As Boolean = IsSketchProject(prj)
        If isasketch Then
            EnsureSketchFilesInProject(prj)
        End If
        UIConfigureForSketch(isasketch)

    End Sub

    ''' <summary>
    ''' Adding or removing a project only drops the cached sketch-project result, so the next check
    ''' evaluates again.
    ''' </summary>
    Private Sub _ProjectsEvents_ItemAdded(ByVal Project As EnvDTE.Project)
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
    End Sub

    Private Sub _ProjectsEvents_ItemRemoved(ByVal Project As EnvDTE.Project)
        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
    End Sub


    ''' <summary>
    ''' Unlike _AppEvents_ProjectRenamed, this handler offers no file rename; it only re-checks the
    ''' sketch and refreshes IntelliSense.
    ''' </summary>
    Private Sub _ProjectsEvents_ItemRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String)
        If VMConfigIsNotValid Then
            Exit Sub
        End If
        If UIBusy_IgnoreAllEvents Then
            Exit Sub
        End If

        _lastSketchProject = Nothing
        _lastSketchProjectChecked = Nothing
        Dim prj As Project = Project
        Dim isasketch As Boolean = IsSketchProject(prj)
        UIConfigureForSketch(isasketch)
        If isasketch Then
            RefreshIntellisenseOfSketch(prj, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Finds the Solution Explorer node of the sketch project that owns the current selection. It
    ''' returns Nothing when nothing is selected, when no project is found, when the project is not
    ''' a sketch, or when the walk upward reaches the root without a match. If the walk throws, the
    ''' selected item itself is returned.
    ''' </summary>
    Private Function GetSolutionExplorerItemProjectUINode(ByVal unselect As Boolean) As EnvDTE.UIHierarchyItem
        Dim win As Window2 = AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer)
        Dim hier As EnvDTE.UIHierarchy = win.Object
        Dim selectedItem As UIHierarchyItem = Me.GetSelectedSolutionExplorerItem
        If selectedItem Is Nothing Then Return Nothing
        Dim prj As Project = GetProjectofSolutionExplorerItem(Me.GetSelectedSolutionExplorerItem)
        Dim isAsketch As Boolean = False
        ' Falls back to ActiveProject, then StartupOrActiveProject, when the selected item yields
        ' no project.
        If prj Is Nothing Then
            prj = Me.ActiveProject
            If Me.ActiveProject Is Nothing Then prj = Me.StartupOrActiveProject
        End If
        If prj Is Nothing Then Return Nothing
        isAsketch = IsSketchProject(prj)
        If Not isAsketch Then Return Nothing
        ' When the project node itself is selected it is returned at once, and unselect has no
        ' effect.
        If selectedItem.Object.Equals(prj) Then Return selectedItem
        Dim item2 As UIHierarchyItem
        If unselect Then
            selectedItem.Select(EnvDTE.vsUISelectionType.vsUISelectionTypeToggle)
        End If
        Try
            ' Climbs parent by parent through Collection.Parent until a node's Object equals the
            ' project.
            item2 = selectedItem.Collection.Parent
            Do While Not (item2 Is Nothing)
                If (((item2.Object.Equals(prj)))) Then
                    Return item2
                End If
                If (item2.Collection Is Nothing) OrElse (item2.Collection.Parent Is Nothing) Then
                    Exit Function
                End If
                item2 = item2.Collection.Parent
            Loop
        Catch ex As Exception
            Return selectedItem
        End Try
        Exit Function
    End Function


    ''' <summary>
    ''' Selects the sketch project's Solution Explorer node and opens the Properties window for it.
    ''' It does nothing when no sketch node is found, and failures of either view command are
    ''' ignored.
    ''' </summary>
    Private Sub ShowProjectProperties()
        Try

            Dim pir As UIHierarchyItem = Me.GetSolutionExplorerItemProjectUINode(False)
            If Not pir Is Nothing Then
                Try
                    App.ExecuteCommand("View.SolutionExplorer")
                Catch ex As Exception
                End Try

                pir.Select(vsUISelectionType.vsUISelectionTypeSelect)
                Try
                    App.ExecuteCommand("View.PropertiesWindow")
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
