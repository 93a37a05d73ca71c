' Connects the add-in to Visual Studio command, project-item and project events so that sketch
' projects are built, uploaded and renamed by the add-in rather than by the IDE.
' OnBeforeCommandEvent turns each command's guid and id into a command name, picks the sketch
' project, calls the add-in's compile and upload routines and then sets CancelDefault so the IDE's
' own action does not also run. A sketch-file rename asks the user first and stores
' projectToRename, sketchReNamed and sketchOldName; RenameSketch later reads those values and runs
' the close, move, rename and reopen sequence. The other handlers reset _lastSketchProject, call
' IsSketchProject again, and refresh the sketch UI or intellisense. The file also keeps lazily
' created serial viewer lists and shows or hides the platform explorer tool window.
Imports EnvDTE80
Imports EnvDTE
Imports System.IO
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Runtime.InteropServices
Imports System.Threading

Imports Microsoft.VisualBasic
Imports System
Imports System.Diagnostics
Imports System.Reflection


Partial Public Class AddInApp
    Implements processing.app.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


#Region "Declarations"

    ''' <summary>
    ''' Used as the caption of every message box shown in this file.
    ''' </summary>
    Friend Const VMICRO_AppShortTitle As String = "Sketch Tools"

    ''---
    'ToolWindows

    Private ReadOnly Property SerialViewerToolWindows() As List(Of Window2)
        Get
            ' Created on first access, so callers always get a list and never Nothing.
            If _SerialViewerToolWindows Is Nothing Then _SerialViewerToolWindows = New List(Of Window2)
            Return _SerialViewerToolWindows
        End Get
    End Property
  
    Public ReadOnly Property SerialViewerUserControls() As List(Of SerialViewer)
        Get
            ' Created lazily like the tool window list, so a port lookup on an empty set simply
            ' finds nothing.
            If _SerialViewerUserControls Is Nothing Then _SerialViewerUserControls = New List(Of SerialViewer)
            Return _SerialViewerUserControls
        End Get
    End Property

    ''' <summary>
    ''' Linear search that returns the zero-based position of the first viewer whose PortName equals
    ''' the argument. For example, with viewers on COM3 and COM5, "COM5" returns 1 and "COM7"
    ''' returns -1.
    ''' </summary>
    Private Function SerialViewerIndexOfPort(ByVal sPortName As String) As Integer
        Dim index As Integer = 0
        For Each vmSerialViewUserControl As SerialViewer In SerialViewerUserControls
            If vmSerialViewUserControl.PortName = sPortName Then
                Return index
            Else
                index += 1
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Gives the same answer as SerialViewerIndexOfPort: either the found index or -1.
    ''' </summary>
    Private Function SerialViewerAvailableIndex(ByVal sPortName As String) As Integer
        Dim index As Integer = SerialViewerIndexOfPort(sPortName)
        If index > -1 Then Return index

        Return -1
    End Function


    ''' <summary>
    ''' Returns the backing field without creating it, so the result can be Nothing.
    ''' </summary>
    Public ReadOnly Property SerialViewerUserControl() As SerialViewer
        Get
            Return _SerialViewerUserControl
        End Get

    End Property

#End Region

    ''' <summary>
    ''' Finds the Solution Explorer node of the sketch project for the current selection. The
    ''' project is taken from the selected item, then ActiveProject, then StartupOrActiveProject.
    ''' The result is Nothing when nothing is selected, no project is found, the project is not a
    ''' sketch, or no ancestor node holds that project.
    ''' </summary>
    Private Function GetSolutionExplorerItemProjectUINode(ByVal unselect As Boolean) As UIHierarchyItem
        Dim solExplorer As Window2 = AppObject.Windows.Item(EnvDTE.Constants.vsext_wk_SProjectWindow)
        Dim solHier As UIHierarchy = solExplorer.Object
        Dim item As UIHierarchyItem = GetSelectedSolutionExplorerItem()
        If item Is Nothing Then Return Nothing
        Dim SelectedProject As Project = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem())

        Dim isSketch As Boolean = False
        If (SelectedProject Is Nothing) Then
            SelectedProject = ActiveProject
            If (ActiveProject Is Nothing) Then SelectedProject = StartupOrActiveProject
        End If
        If (SelectedProject Is Nothing) Then
            Return Nothing
        End If
        isSketch = IsSketchProject(SelectedProject)
        If Not isSketch Then Return Nothing

        ' You have to select the project node for the intellisense to be picked up
        If item.Object.Equals(SelectedProject) Then
            Return item
        Else

            ' With unselect True the originally selected child node has its selection toggled, so
            ' it does not stay selected beside the project node that the caller selects next.
            If (unselect) Then
                item.Select(vsUISelectionType.vsUISelectionTypeToggle)
            End If

            ' Climbs the tree through each collection's Parent item until the project node is
            ' found or the root is reached, where Collection or Parent is Nothing.
            Dim parentItem As UIHierarchyItem = item.Collection.Parent
            Do Until parentItem Is Nothing
                If parentItem.Object.Equals(SelectedProject) Then
                    Return parentItem
                End If
                If parentItem.Collection Is Nothing Then Exit Do
                If parentItem.Collection.Parent Is Nothing Then Exit Do
                parentItem = parentItem.Collection.Parent
            Loop
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' The project node must be selected in Solution Explorer before the Properties window opens,
    ''' so the window shows that project. Each command has its own Try block, so a failure to show
    ''' one window does not stop the other step, and any failure leaves the IDE unchanged.
    ''' </summary>
    Private Sub ShowProjectProperties()
        Try
            Dim projNode As UIHierarchyItem = GetSolutionExplorerItemProjectUINode(True)
            If projNode IsNot Nothing Then
                Try
                    App.ExecuteCommand("View.SolutionExplorer")
                Catch ex As System.Exception
                End Try
                projNode.Select(vsUISelectionType.vsUISelectionTypeSelect)
                Try
                    App.ExecuteCommand("View.PropertiesWindow")
                Catch ex As System.Exception
                End Try
            End If

        Catch ex As System.Exception
            ' Unable to open Project Designer
        End Try
    End Sub

    Private Sub ShowPlatformExplorerWindow()
        ' Once the control exists, each call only flips the visibility of its tool window; the
        ' window is built on the first call only.
        If _PlatformExplorerUserControl IsNot Nothing Then
            ' if your toolwindow visible, make it invisible and vice versa
            If Not _PlatformExplorerToolWindow.Visible Then
                _PlatformExplorerToolWindow.Visible = True
            Else
                _PlatformExplorerToolWindow.Visible = False
            End If
        Else
            Try
                ' Fixed GUID that identifies this tool window to the IDE; it is also stored on the
                ' control as VMWindowId.
                Dim guid As String = "{DB5DD842-578C-4C40-9032-2723F0060557}"
                Dim assemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                Dim vsWindows As Windows2
                vsWindows = _applicationObject.Windows

                ' CreateToolWindow2 returns the hosted control through its last ByRef argument,
                ' which fills _PlatformExplorerUserControl and makes later calls take the toggle
                ' branch.
                _PlatformExplorerToolWindow = vsWindows.CreateToolWindow2(AddInInstance, assemblyPath, GetType(MicroPlatformExplorer).FullName, "Micro Explorer", guid, _PlatformExplorerUserControl)
                _PlatformExplorerUserControl.AppObject = Me
                _PlatformExplorerUserControl.ParentWindow = _PlatformExplorerToolWindow
                _PlatformExplorerUserControl.VMWindowId = guid

                _PlatformExplorerToolWindow.Visible = True
                ' Docks the window on its first ever load only; setting the flag keeps later loads
                ' from changing the user's layout.
                If Not AppSettings.PlatformExplorerFirstLoaded Then
                    _PlatformExplorerToolWindow.IsFloating = False
                    AppSettings.PlatformExplorerFirstLoaded = True
                End If
                ' DoEvents lets the new window finish showing before InitUI runs and the platform
                ' refresh is requested.
                System.Windows.Forms.Application.DoEvents()
                _PlatformExplorerUserControl.InitUI()

                _PlatformExplorerUserControl.RequestRefreshPlatform()
                System.Windows.Forms.Application.DoEvents()
            Catch ex As System.Exception
                MsgBox("Unable to open the explorer" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            End Try

        End If
        ' Runs after both the create path and the toggle path, so it also runs when the window is
        ' being hidden.
        If AppSettings.MicroExplorerOpensProjectProperties Then
            ShowProjectProperties()
        End If
    End Sub

#Region "Ide events"

#Region "OnBeforeCommand"


    ''' <summary>
    ''' Called before each IDE command runs. Commands that are not recognised, and early exits,
    ''' leave CancelDefault untouched, so the IDE carries out the command as usual. Recognised
    ''' build, clean, deploy and debug commands on a sketch are done by the add-in, and then the
    ''' default action is cancelled.
    ''' </summary>
    Friend Sub OnBeforeCommandEvent(ByVal sGuid As String, ByVal ID As Integer, ByVal CustomIn As Object, ByVal CustomOut As Object,
                                           ByRef CancelDefault As Boolean)
        If VMConfigIsNotValid Then Exit Sub

        Dim bDeploy As Boolean = False ' if deploy is requested then no need to also upload with default programmer

        Dim cmd As EnvDTE.Command
        Try
            ' Commands.Item throws for a guid and id pair that it cannot resolve, and such a
            ' command is ignored.
            cmd = App.Commands.Item(sGuid, ID)

        Catch ex As System.Exception
            Exit Sub
        End Try

        If cmd IsNot Nothing Then
            Dim sName As String = cmd.Name
            If sName = "" Then Exit Sub

            Select Case sName

                ' Returns without setting CancelDefault, so the IDE starts debugging and breaks as
                ' normal.
                Case "Debug.StartDebuggingandBreak"
                    ' Must have put a breakpoint in. We do want to break here.
                    Exit Sub

                Case "Build.SolutionConfigurations"
                    ' This command fires when the configuration selector is used. An empty
                    ' LastKnowConfigName means no earlier configuration has been seen, so no
                    ' cleanup runs.
                    Dim ConfigName As String = AppObject.Solution.SolutionBuild.ActiveConfiguration.Name
                    If Not LastKnowConfigName = "" And Not ConfigName = LastKnowConfigName Then
                        ' LastKnowConfigName="" -> app is loading for the 1st time. Don't do any cleanup.
                        ' MAIN AND PUBLIC configuration has changed. Time to clean up the main sketch project so it does not fail to compile due to
                        ' some missing files
                        Try
                            Dim vsSelItem As UIHierarchyItem = GetSelectedSolutionExplorerItem()
                            If (vsSelItem IsNot Nothing) Then
                                Try
                                    Dim vmProj As Project = vsSelItem.Object
                                    If vmProj IsNot Nothing Then
                                        If IsSketchProject(vmProj) Then
                                            ' Toggling twice leaves the sketch project node's
                                            ' selection state as it was, so the node goes through
                                            ' one deselect and reselect.
                                            vsSelItem.Select(vsUISelectionType.vsUISelectionTypeToggle)
                                            vsSelItem.Select(vsUISelectionType.vsUISelectionTypeToggle)
                                        End If
                                    End If
                                Catch exxc As Exception

                                End Try

                            End If
                        Catch exx As Exception
                        End Try

                    End If
                    ' Recorded in every case, so the next switch is compared with this
                    ' configuration. Exit Sub lets the IDE complete the switch.
                    LastKnowConfigName = ConfigName
                    Exit Sub

                Case "Build.CleanSelection",
                     "Build.CleanSolution",
                     "ClassViewContextMenus.ClassViewProject.Clean"

                    'these cleaning operations do not need to be nornalized at all. The cleaning and the building occur in the projects dir. 
                    'Furthermore there are no intellisense issues. we do need to get rid of temploop.cpp if present though.
                    If AppSettings.CompileNormalConfigurationName <> "" Then
                        ' When a normal configuration name is set, the add-in only acts in that
                        ' configuration; any other configuration gets the IDE default. An empty
                        ' setting means every configuration is handled. The same check guards each
                        ' case below.
                        If AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                            Exit Sub
                        End If
                    End If

                    If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub
                    ' Deletes the last build's temporary files, then reaches CancelDefault below,
                    ' so the IDE's own clean does not run.
                    ProjectCleanLastBuildTemp(StartupOrActiveProject)

                Case "Build.BuildSolution", "Build.RebuildSolution"
                    If AppSettings.CompileNormalConfigurationName <> "" Then
                        If AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                            Exit Sub
                        End If
                    End If

                    If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub
                    ' CompileBegin runs once, then every sketch in the 1-based Projects collection
                    ' is compiled. An exception in one project is written to the compiler output
                    ' and the loop moves on to the next project.
                    CompileBegin()
                    For i As Integer = 1 To App.Solution.Projects.Count
                        Dim project As Project = App.Solution.Projects.Item(i)
                        If IsSketchProject(project) Then
                            Try
                                CompileDo(project, False)
                            Catch ex As System.Exception
                                compilerMessage(ex.ToString)
                            End Try
                        End If
                    Next

                Case "ClassViewContextMenus.ClassViewProject.Debug.Startnewinstance",
                     "ClassViewContextMenus.ClassViewProject.Debug.StepIntonewinstance",
                     "ClassViewContextMenus.ClassViewProject.Deploy",
                     "Build.DeploySelection"

                    If AppSettings.CompileNormalConfigurationName <> "" Then
                        If AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                            Exit Sub
                        End If
                    End If

                    If Not IsSketchProject(ActiveProject) Then Exit Sub
                    ' bDeploy is True when the name lacks "Deploy": the two new-instance debug
                    ' commands set it, while Build.DeploySelection and ClassViewProject.Deploy
                    ' leave it False.
                    If sName.IndexOf("Deploy") = -1 Then bDeploy = True
                    CompileAndUpload(ActiveProject, bDeploy, False)

                Case "ClassViewContextMenus.ClassViewProject.Rebuild",
                     "ClassViewContextMenus.ClassViewProject.Build",
                     "Build.RebuildOnlyProject",
                     "Build.RebuildSelection",
                     "Build.BuildOnlyProject",
                     "Build.BuildSelection"

                    If AppSettings.CompileNormalConfigurationName <> "" Then
                        If AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                            Exit Sub
                        End If
                    End If

                    If Not IsSketchProject(ActiveProject) Then Exit Sub
                    ' Project-level build and rebuild commands only compile the active project;
                    ' nothing is uploaded.
                    Compile(ActiveProject, False)


                Case "Debug.Start",
                     "Debug.StartWithoutDebugging",
                     "Debug.StepOver",
                     "Debug.StepInto",
                     "Build.DeploySolution"

                    'don't upload twice
                    If AppSettings.CompileNormalConfigurationName <> "" Then
                        If AppObject.Solution.SolutionBuild.ActiveConfiguration.Name <> AppSettings.CompileNormalConfigurationName Then
                            Exit Sub
                        End If
                    End If

                    ' Solution-level start and deploy commands act on StartupOrActiveProject,
                    ' while the project-menu commands above use ActiveProject.
                    If Not IsSketchProject(StartupOrActiveProject) Then Exit Sub

                    ' Debug: pausing
                    If ActiveDebugListener IsNot Nothing AndAlso ActiveDebugListener.OnAppStartWithDebugClicked Then
                        CancelDefault = True
                        Exit Sub
                    End If

                    ' Only these three names set bDeploy; Debug.StartWithoutDebugging and
                    ' Build.DeploySolution pass False.
                    If sName = "Debug.Start" Or sName = "Debug.StepOver" Or sName = "Debug.StepInto" Then
                        bDeploy = True
                    End If
                    CompileAndUpload(StartupOrActiveProject, bDeploy, False)

                Case Else
                    ' Commands with no case here leave CancelDefault as it was.
                    Exit Sub

            End Select ' commandname
            ' Reached only after a handled case, and it stops the IDE from also running its own
            ' build, clean or debug.
            CancelDefault = True

        End If ' command name is not nothing
    End Sub

#End Region

#Region "ItemAdded ItemRemoved ItemRenamed ProjectRemoved ProjectRenamed"

    ' Item added
    Private Sub _ProjectItemsEvents_ItemAdded(ByVal ProjectItem As ProjectItem)
        ' Returns at once while project events are disabled. After that, only added .pde or .ino
        ' files lead to a sketch check and a UI update.
        If (VmProjEventsDisabled) Then Exit Sub
        If VMConfigIsNotValid Then Exit Sub

        Try
            If Not (ProjectItem.Name.ToLower.EndsWith(".pde") Or (ProjectItem.Name.ToLower.EndsWith(".ino"))) Then
                Exit Sub
            End If
            Dim isSketch As Boolean
            ' Cleared before IsSketchProject is evaluated again for the project that now holds the
            ' new file.
            _lastSketchProject = Nothing
            Dim currentProject As Project = ProjectItem.ContainingProject

            isSketch = IsSketchProject(currentProject)

            UIConfigureForSketch(isSketch)
            If isSketch Then
                RefreshIntellisenseOfSketch(currentProject, Nothing)
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Carries out a rename stored by _ProjectItemsEvents_ItemRenamed and clears projectToRename so
    ''' it runs once. Steps: check the folder name, rename and save the project, close the solution,
    ''' move the folder, rename matching files, reopen, then show the sketch. The return value is
    ''' the project as reopened; on an early exit it is the unchanged project.
    ''' </summary>
    Private Function RenameSketch() As Project
        Dim renamedProject As Project = projectToRename
        projectToRename = Nothing
        Dim tryNewSketchName As String = sketchReNamed

        ' The old name may come as a full path; only the file name part is kept.
        If (sketchOldName.IndexOf("\") > -1) Then
            Try
                Dim fi As System.IO.FileInfo = New System.IO.FileInfo(sketchOldName)
                sketchOldName = fi.Name
            Catch ex As System.Exception

            End Try
        End If
        ' Base name up to the first dot, so "Blink.ino" gives "Blink".
        Dim sketchOldNameNE As String = sketchOldName.Substring(0, sketchOldName.IndexOf("."))

        Dim sFullName As String = App.Solution.FullName
        Dim ProjectFullName As String = renamedProject.FullName
        Dim fi2 As System.IO.FileInfo = New System.IO.FileInfo(tryNewSketchName)
        Dim newFolder As String = fi2.DirectoryName

        ' Path of the old name's header inside the new file's folder, such as ...\Blink\Visual
        ' Micro\.Blink.vsarduino.h; this item is deleted from the project below.
        Dim prjConfg As System.IO.FileInfo = New System.IO.FileInfo(newFolder & "\Visual Micro\." & sketchOldNameNE & ".vsarduino.h")
        Dim newSketchName = System.IO.Path.GetFileNameWithoutExtension(tryNewSketchName)
        If (newSketchName = "") Then Return renamedProject

        ' The sketch folder must still carry the old sketch name, compared without case. Renaming
        ' Blink.ino to Flash.ino inside a folder named Blink passes, but the same rename inside a
        ' folder named Other is cancelled.
        If fi2.Directory.Name.ToLower <> sketchOldNameNE.ToLower Then
            MsgBox("The name of the containing folder does not match the name of the sketch. Is this a sketch? Operation Cancelled", vbOKOnly, VMICRO_AppShortTitle)
            Return renamedProject
        End If
        renamedProject.Name = newSketchName
        Try
            ' When the header item is not found the call fails, and the failure is ignored.
            App.Solution.FindProjectItem(prjConfg.FullName).Delete()
        Catch ex As System.Exception

        End Try
        renamedProject.Save()

        App.Solution.Remove(renamedProject)

        ' The solution is closed before the folder moves, because the project and solution files
        ' are inside it.
        App.Solution.Close(True)

        ' The new folder sits beside the old one: ...\Sketches\Blink becomes ...\Sketches\Flash.
        Dim siblingDirectoryInfo As New DirectoryInfo(fi2.Directory.Parent.FullName & "\" & newSketchName)
        Try
            System.IO.Directory.Move(fi2.Directory.FullName, siblingDirectoryInfo.FullName)
        Catch ex As System.Exception
            ' If the move fails, the solution is reopened from its original paths and the project
            ' gets its old name back, so the project matches the folder again.
            MsgBox("Unable to create a sketch folder with this name '" & newSketchName & "'" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            ' just reopen the project with the project name out of sync from the folder name. 
            App.Solution.Open(sFullName)
            renamedProject = App.Solution.AddFromFile(ProjectFullName, False)
            If (renamedProject Is Nothing) Then
                renamedProject = ActiveProject
            Else
                renamedProject.Name = sketchOldNameNE
                renamedProject.Save()
            End If
            Return renamedProject
        End Try

        Try
            Dim dir As New DirectoryInfo(siblingDirectoryInfo.FullName)
            ' Only top-level files are checked. A file whose text before its first dot matches the
            ' old name, ignoring case, keeps everything from that dot on: "Blink.vcxproj.filters"
            ' becomes "Flash.vcxproj.filters". The new solution and project paths are recorded
            ' along the way.
            Dim di As FileInfo() = dir.GetFiles("*.*")
            For Each fi As System.IO.FileInfo In di
                Dim targetFR As System.IO.FileInfo
                Dim FRName As String = fi.Name
                If fi.Name.IndexOf(".") > -1 Then FRName = fi.Name.Substring(0, fi.Name.IndexOf("."))
                If FRName.ToLower = sketchOldNameNE.ToLower Then
                    Dim newFRName As String = newSketchName
                    If fi.Extension <> "" Then newFRName = newFRName & fi.Name.Substring(fi.Name.IndexOf("."))
                    targetFR = New System.IO.FileInfo(fi.DirectoryName & "\" & newFRName)
                    System.IO.File.Move(fi.FullName, targetFR.FullName)
                    ' fi still holds the old name after File.Move, so these checks compare names
                    ' from before the move.
                    If fi.Name.ToLower = sketchOldNameNE.ToLower + SolutionFileExt Then
                        sFullName = targetFR.FullName
                    End If
                    If fi.Name.ToLower = sketchOldNameNE.ToLower + ProjectFileExt Then
                        ProjectFullName = targetFR.FullName
                    End If
                Else
                    ' A project file that already carries the new name is used as the project to
                    ' reopen.
                    If fi.Name.ToLower = newSketchName.ToLower + ProjectFileExt Then
                        ProjectFullName = (fi.FullName)
                    End If
                End If
            Next
        Catch ex As System.Exception
            ' The loop stops at the first failure; files already moved keep their new names, and
            ' reopening is still attempted.
            MsgBox("Unable to rename files in the new sketch folder " & siblingDirectoryInfo.FullName, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            ' failed to rename files in the new folder.
        End Try

        ' The renamed sketch file now lives in the moved folder; its own name already uses the new
        ' sketch name, so it was not renamed again.
        fi2 = New System.IO.FileInfo(siblingDirectoryInfo.FullName + "\" & fi2.Name)
        Try

            App.Solution.Open(sFullName)

            renamedProject = App.Solution.AddFromFile(ProjectFullName, False)

            Try
                ' Opens the sketch file in the code editor and focuses it, if the reopened
                ' solution contains it.
                Dim WindowDocFile As ProjectItem = App.Solution.FindProjectItem(fi2.FullName)
                If (WindowDocFile IsNot Nothing) Then
                    Dim Win As Window = WindowDocFile.Open(EnvDTE.Constants.vsViewKindCode)
                    Win.Visible = True
                    Win.SetFocus()
                End If
            Catch ex As System.Exception
            End Try

            ' Saves the renamed project state and flags that intellisense must be rebuilt.
            App.ExecuteCommand("File.SaveAll")
            ProjectIntelliRefreshRequired = True
        Catch ex As System.Exception
            MsgBox("Unable to re-open solution after rename", MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
            ' failed to open solution after rename -> that's serious!
        End Try
        Return renamedProject
    End Function

    ' Item renmaed
    Private Sub _ProjectItemsEvents_ItemRenamed(ByVal ProjectItem As ProjectItem, ByVal OldName As String)
        ' Only names ending in pde or ino are handled; all other renames are ignored.
        If Not (ProjectItem.Name.ToLower.EndsWith("pde") Or ProjectItem.Name.ToLower.EndsWith("ino")) Then Exit Sub
        If VMConfigIsNotValid Then Exit Sub

        If Not ProjectItem.Name.ToLower.EndsWith("pde") And Not OldName.ToLower.EndsWith("pde") _
            And Not ProjectItem.Name.ToLower.EndsWith("ino") And Not OldName.ToLower.EndsWith("ino") Then Exit Sub
        Dim isSketch As Boolean
        _lastSketchProject = Nothing
        Dim currentProject As Project = ProjectItem.ContainingProject
        If currentProject Is Nothing Then Exit Sub
        If (ProjectItem.Name.ToLower.EndsWith("pde") Or ProjectItem.Name.ToLower.EndsWith("ino")) Then
            ' Asks only when the old name contains "<project>." and the new name does not start
            ' with it. For project Blink, Blink.ino to Flash.ino asks, but Blink.ino to Blink.pde
            ' does not. Values are only stored here; RenameSketch uses them later.
            If (OldName.ToLower.IndexOf(currentProject.Name.ToLower & ".") > -1) AndAlso ProjectItem.Name.ToLower.IndexOf(currentProject.Name.ToLower & ".") <> 0 Then
                If (MsgBox("Renaming this file will cause the project and containing folder to be renamed. This will involve saving, closing and re-opening the current project. Do you want to continue?" & Environment.NewLine & Environment.NewLine & " If you cancel you will need to rename the sketch back to its original name otherwise it will not be Arduino compatible.", MsgBoxStyle.OkCancel, VMICRO_AppShortTitle) = MsgBoxResult.Ok) Then
                    Try
                        projectToRename = currentProject
                        ' Full path of the renamed file; RenameSketch takes the sketch folder and
                        ' the new name from it.
                        sketchReNamed = ProjectItem.FileNames(VSArrayIndexStart)
                        sketchOldName = OldName
                    Catch ex As System.Exception
                        MsgBox("Sketch rename failed" & Environment.NewLine & ex.Message)
                    End Try
                End If
            End If
        End If


        ' Runs whether the user accepted or cancelled, so the UI follows the project's current
        ' sketch status.
        isSketch = IsSketchProject(currentProject)
        UIConfigureForSketch(isSketch)
        If isSketch Then
            RefreshIntellisenseOfSketch(currentProject, Nothing)
        End If
    End Sub

    ' Project Removed
    Private Sub _AppEvents_ProjectRemoved(ByVal Project As EnvDTE.Project)
        If VMConfigIsNotValid Then Exit Sub
        If UIBusy_IgnoreAllEvents Then Exit Sub
        ' need to check whether we have left a sketch project. 
        UIConfigureForSketch(IsSketchProject(ActiveProject))

    End Sub


    Private Sub _AppEvents_ProjectRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String)
        If UIBusy_IgnoreAllEvents Then Exit Sub
        If VMConfigIsNotValid Then Exit Sub

        Dim projectItem As ProjectItem = Nothing
        Try
            ' ProjectItems.Item throws when the name is missing, so "<old>.ino" is tried first and
            ' then "<old>.pde".
            projectItem = Project.ProjectItems.Item(OldName & ".ino")
        Catch ex As System.Exception
        End Try
        If projectItem Is Nothing Then
            Try
                projectItem = Project.ProjectItems.Item(OldName & ".pde")
            Catch ex As System.Exception
            End Try
        End If
        If projectItem IsNot Nothing Then
            If (MsgBox("This is a sketch project. Would you like to rename the project files, sketch files and folder?", MsgBoxStyle.OkCancel, VMICRO_AppShortTitle) = MsgBoxResult.Ok) Then
                Dim newName As String = Project.Name
                ' The project keeps its old name, and the sketch file is renamed instead, with
                ' every occurrence replaced: old Blink and new Flash turn Blink.ino into
                ' Flash.ino.
                Project.Name = OldName
                projectItem.Name = projectItem.Name.Replace(OldName, newName)
                MsgBox(projectItem.Name)

                ' Returns without re-checking the project or updating the UI.
                Exit Sub
            End If
        End If
        Dim isSketch As Boolean
        _lastSketchProject = Nothing
        Dim currentProject As Project = Project
        isSketch = IsSketchProject(currentProject)
        If isSketch Then
            ' Renamed sketch projects are checked for their sketch files before the UI is
            ' reconfigured.
            EnsureSketchFilesInProject(currentProject)
        End If
        UIConfigureForSketch(isSketch)
    End Sub

    ' Project added not doing anything as yet.
    Private Sub _ProjectsEvents_ItemAdded(ByVal Project As EnvDTE.Project)
        ' Any IDE Plugin code for a project might run in a parallel thread to this one.
        ' This would cause a second process to appear, possibly conflicting with the frist process.
    End Sub

    ' Project renamed. Need to check whether the caption for sketch on/off should change.
    Private Sub _ProjectsEvents_ItemRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String)
        If VMConfigIsNotValid Then Exit Sub
        If UIBusy_IgnoreAllEvents Then Exit Sub

        ' Unlike the project-item handler, this rename updates the sketch UI and intellisense
        ' only, with no prompt or file changes.
        Dim isSketch As Boolean = IsSketchProject(Project)
        UIConfigureForSketch(isSketch)
        If isSketch Then
            RefreshIntellisenseOfSketch(Project, Nothing)
        End If

    End Sub

#End Region

#End Region

End Class
