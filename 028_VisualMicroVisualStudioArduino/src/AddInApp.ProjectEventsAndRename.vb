' Keeps the add-in's sketch state in step with Visual Studio project events and carries out the
' multi-step rename of a sketch project. Add, rename and remove handlers clear the cached
' _lastSketchProject, then re-run IsSketchProject so UIConfigureForSketch and
' RefreshIntellisenseOfSketch can update. A sketch-file rename is split in two: the item-renamed
' handler asks the user and stores projectToRename, sketchReNamed and sketchOldName, and
' RenameSketch needs all three set before it runs. RenameSketch then renames, closes, moves files
' and reopens. Serial viewer lookups, finding the sketch's Solution Explorer node for the
' Properties window, and opening tool windows complete the class.
#Region " Imports "

Imports Microsoft.VisualStudio.Threading

Imports EnvDTE80
Imports EnvDTE

Imports VB = Microsoft.VisualBasic

Imports Visual.Micro.TorneZaAPI.Utilities
Imports Visual.Micro.TorneZaAPI.Utilities.Extensions


Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.Visual.Studio.Helper

#End Region

''' <summary> Microsoft Visual Studio Add-in </summary>
Partial Public Class AddInApp
  Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase

#Region " private variables "



#End Region

#Region " SketchRename "

  'Rename calls
  '1 projectItem.itemAdded
  '2 projectItem.Renamed ' on ppt.pde file add
  '3 AppEvents.renamed


#End Region


#Region " Some keyboard methods "

#End Region

#Region " Roslyn "


#End Region

#Region "Set AS7 Compile Targets"

  ''' <summary>
  ''' Turns off ShouldBuild and ShouldDeploy for this project in every solution configuration;
  ''' oProject is late bound, so it needs a UniqueName member, and any error leaves the settings
  ''' partly changed with no report.
  ''' </summary>
  Private Sub setAS7BuildSettings(ByVal oProject As Object)
    Try

      GetSolutionPlatform()

      ' A project has one SolutionContext per configuration, so all configurations are visited,
      ' matching on UniqueName rather than display name.
      For Each mConfig As SolutionConfiguration In _applicationObject.Solution.SolutionBuild.SolutionConfigurations
        For Each xContext As SolutionContext In mConfig.SolutionContexts
          If xContext.ProjectName = oProject.UniqueName Then
            If xContext.ShouldBuild Then
              xContext.ShouldBuild = False
            End If
            If xContext.ShouldDeploy Then
              xContext.ShouldDeploy = False
            End If
          End If
        Next
      Next

    Catch ex As Exception
    End Try
  End Sub

  Private Sub _ProjectItemsEvents_ItemAdded(ByVal ProjectItem As EnvDTE.ProjectItem) Handles _ProjectItemsEvents.ItemAdded
    ' Every later step is skipped while events are disabled, the configuration is invalid or
    ' intellisense refresh events are suppressed.
    If VmProjEventsDisabled OrElse VMConfigIsNotValid() Then Return
    If SkipIntellisenseRefreshEvents Then Return
    Try
      ' The cache is cleared for any added item, before the extension check, so the next lookup
      ' recomputes the sketch project.
      _lastSketchProject = Nothing
      'workaround: for sketches added to the solution which is not yet loaded
      If Not ProjectItem.Name.ToLower().EndsWith(".pde") And Not ProjectItem.Name.ToLower().EndsWith(".ino") Then Return
      ' Only .pde or .ino files reach this point, compared in lower case, so "Blink.INO" qualifies
      ' and "Blink.h" returned above.
      Dim project As EnvDTE.Project = ProjectItem.ContainingProject
      Dim mIsSketch As Boolean = IsSketchProject(project)
      UIConfigureForSketch(mIsSketch)
      If mIsSketch Then
        RefreshIntellisenseOfSketch(project, Nothing)
      End If
    Catch ex As Exception
    End Try

  End Sub


  ''' <summary>
  ''' Consumes the pending rename stored by the item-renamed handler and returns the project to use
  ''' afterwards: the reopened project on success, the restored original if the folder move fails,
  ''' or ActiveProject if reopening fails.
  ''' </summary>
  Private Function RenameSketch() As EnvDTE.Project
    Dim prjectToRename As EnvDTE.Project = projectToRename
    ' The shared field is cleared immediately so the same pending rename cannot be applied twice;
    ' the local copy is used from here on.
    projectToRename = Nothing
    Dim sketchPath As String = sketchReNamed
    Dim mSketchOldName As String

    ' The old name may arrive as a full path; FileInfo reduces it to the file name, and if that
    ' fails the value is left unchanged.
    If sketchOldName.IndexOf("\") > -1 Then
      Try
        Dim fiSketchOldName As New IO.FileInfo(sketchOldName)
        sketchOldName = fiSketchOldName.Name
      Catch ex As Exception
      End Try
    End If
    mSketchOldName = sketchOldName
    ' Drops only the last extension, e.g. "Blink.ino" gives "Blink".
    Dim justSketchNameOld As String = mSketchOldName.Substring(0, mSketchOldName.LastIndexOf("."))

    Dim slnPath As String = App.Solution.FullName
    Dim prjectPath As String = prjectToRename.FullName
    Dim fiSketch As New IO.FileInfo(sketchPath)
    Dim hFilesDir As String = fiSketch.DirectoryName
    ' Path of the per-sketch header inside the project folder, e.g. "<sketch dir>\<project
    ' folder>\.Blink.vsarduino.h" for old name Blink.
    Dim fiSketchH As New IO.FileInfo(hFilesDir & "\" & VMICRO_ProjectFolderName(prjectToRename) & "\." & justSketchNameOld & ".vsarduino.h")

    Dim justSketchNameNew As String = IO.Path.GetFileNameWithoutExtension(sketchPath)
    ' An empty new name means there is nothing to rename, so the project is returned untouched.
    If justSketchNameNew = "" Then
      Return prjectToRename
    ElseIf (fiSketch.Directory.Name.ToLower <> justSketchNameOld.ToLower) Then
      ' The folder move below renames the folder after the sketch, so a folder such as "Projects"
      ' holding "Blink.ino" is refused here.
      MsgBox("The name Of the containing folder does Not match the name Of the sketch. Is this a sketch? Operation Cancelled", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
      Return prjectToRename
    End If

    '1 rename the project
    prjectToRename.Name = justSketchNameNew

    '2 delete the assosociated '.' file by force as it causes rename failure
    Try
      ' If the header is not in the solution, FindProjectItem gives nothing and the resulting
      ' error is swallowed, so the rename carries on.
      App.Solution.FindProjectItem(fiSketchH.FullName).Delete()
    Catch ex As Exception
    End Try
    '3 save the project
    prjectToRename.Save()
    '4 remove and close the project
    App.Solution.Remove(prjectToRename)
    ' Close(True) saves before closing; the folder is moved only after the solution is closed.
    App.Solution.Close(True)

    '5 move the containing folder with system call
    Dim diNewSketchFolder As New IO.DirectoryInfo(fiSketch.Directory.Parent.FullName & "\" & justSketchNameNew)
    Try
      ' On failure the old solution is reopened and the project re-added; step 1 already saved the
      ' new name, so it is set back to the old name and saved again.
      System.IO.Directory.Move(fiSketch.Directory.FullName, diNewSketchFolder.FullName)
    Catch ex As Exception
      MsgBox("Unable To create a sketch folder With this name '" + justSketchNameNew + "'" & System.Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
      App.Solution.Open(slnPath)
      prjectToRename = App.Solution.AddFromFile(prjectPath, False)
      If prjectToRename Is Nothing Then
        ' If the project cannot be re-added, the active project is returned instead.
        prjectToRename = ActiveProject
      Else
        prjectToRename.Name = justSketchNameOld
        prjectToRename.Save()

      End If
      Return prjectToRename
    End Try
    Try
      ' Non-recursive pass over the moved folder. With old "Blink" and new "Fade", "Blink.ino"
      ' becomes "Fade.ino" and "Blink.sln" becomes "Fade.sln"; "Blink.ino.bak" keeps its name
      ' because its base "Blink.ino" does not match.
      For Each mfPathOld As IO.FileInfo In diNewSketchFolder.GetFiles("*.*")
        Dim justfilenamenoextension As String = mfPathOld.Name
        If mfPathOld.Extension <> "" Then
          ' Only the text after the last dot counts as the extension, matching the earlier strip
          ' of the old sketch name.
          justfilenamenoextension = mfPathOld.Name.Substring(0, mfPathOld.Name.LastIndexOf("."))
        End If
        If justfilenamenoextension.ToLower = justSketchNameOld.ToLower Then
          Dim mfNewName As String = justSketchNameNew
          If mfPathOld.Extension <> "" Then
            mfNewName &= mfPathOld.Name.Substring(mfPathOld.Name.LastIndexOf("."))
          End If
          Dim micSketchH As New IO.FileInfo(mfPathOld.DirectoryName & "\" & mfNewName)

          'This old file is being moved to this new file

          System.IO.File.Move(mfPathOld.FullName, micSketchH.FullName)
          ' The renamed solution and project files become the paths to reopen; the comparison
          ' lowercases the file name, so it matches only if SolutionFileExt and ProjectFileExt are
          ' lower case.
          If mfPathOld.Name.ToLower = justSketchNameOld.ToLower & SolutionFileExt Then
            slnPath = micSketchH.FullName
          End If
          If mfPathOld.Name.ToLower = justSketchNameOld.ToLower & ProjectFileExt Then
            prjectPath = micSketchH.FullName
          End If
        ElseIf mfPathOld.Name.ToLower = justSketchNameNew.ToLower & ProjectFileExt Then
          ' A project file already carrying the new name is also taken as the project to reopen.
          prjectPath = mfPathOld.FullName
        End If
      Next
    Catch ex As Exception
      ' A failure here is reported but not fatal; reopening is still tried with whatever paths
      ' were updated.
      MsgBox("Unable to rename files in the new sketch folder " & diNewSketchFolder.FullName, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
    End Try
    'some old sketches have dubious *.sln  or *.vcproj
    'will fail to re-open even when renamed.
    fiSketch = New IO.FileInfo(diNewSketchFolder.FullName & "\" & fiSketch.Name)

    'open the solution
    Try
      ' fiSketch now points at the sketch file under its new name inside the moved folder, so it
      ' can be located after reopening.
      App.Solution.Open(slnPath)

      'add the renamed project
      prjectToRename = App.Solution.AddFromFile(prjectPath, False)
      'want to open the sketch file
      Try
        ' The renamed sketch is opened in code view and focused; if this fails, the rename still
        ' completes.
        Dim sketchItem As EnvDTE.ProjectItem = App.Solution.FindProjectItem(fiSketch.FullName)
        If sketchItem IsNot Nothing Then
          Dim wi As EnvDTE.Window = sketchItem.Open(EnvDTE.Constants.vsViewKindCode)
          wi.Visible = True
          wi.SetFocus()
        End If
      Catch ex As Exception
      End Try

      ' Saves everything in the reopened solution, then flags that project intellisense needs
      ' refreshing.
      App.ExecuteCommand("File.SaveAll")

      ProjectIntelliRefreshRequired = True
    Catch ex As Exception
      MsgBox("Unable to re-open the renamed sketch " & slnPath & System.Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
      ' If the solution cannot be reopened, the active project is returned after the error
      ' message.
      prjectToRename = ActiveProject
    End Try

    Return prjectToRename



  End Function
#End Region

  ''' <summary>
  ''' Other handlers clear the same field directly; both forms force the sketch project to be looked
  ''' up again.
  ''' </summary>
  Private Sub ClearLastRuntimeProjectCache()
    _lastSketchProject = Nothing
  End Sub

  '2.1
  Private Sub _ProjectItemsEvents_ItemRenamed(ByVal ProjectItem As EnvDTE.ProjectItem, ByVal OldName As String) Handles _ProjectItemsEvents.ItemRenamed
    ' The cache is cleared before the configuration check, so it is reset even when the rest of
    ' the handler is skipped.
    ClearLastRuntimeProjectCache()
    If VMConfigIsNotValid Then Return

    Dim project As EnvDTE.Project = Nothing
    Dim mIsSketch As Boolean
    ' A failure reading the containing project or testing it as a sketch ends the handler quietly.
    Try
      project = ProjectItem.ContainingProject
      mIsSketch = IsSketchProject(project)
    Catch ex As Exception
      Return
    End Try
    If project Is Nothing Then Return

    ' Neither name ends in pde or ino: renaming another file in a sketch project only flags an
    ' intellisense refresh.
    If (Not OldName.ToLower.EndsWith("pde")) And (Not OldName.ToLower.EndsWith("ino")) And (Not ProjectItem.Name.ToLower.EndsWith("pde")) And (Not ProjectItem.Name.ToLower.EndsWith("ino")) Then
      If mIsSketch Then
        ProjectIntelliRefreshRequired = True
      End If
      Return
    End If

    ' A stricter test with the dot, so a name such as "notes.mypde" passes the check above but
    ' stops here.
    If (ProjectItem.Name.ToLower.EndsWith(".pde") = False) And (OldName.ToLower.EndsWith(".pde") = False) And (ProjectItem.Name.ToLower.EndsWith(".ino") = False) And (OldName.ToLower.EndsWith(".ino") = False) Then Return
    If project Is Nothing Then Return
    'rename of sketch sketch.pde needs a re-build/re-open solution

    If (OldName.ToLower.EndsWith(".pde") = True Or OldName.ToLower.EndsWith(".ino") = True) And (ProjectItem.Name.ToLower.EndsWith(".pde") = True Or ProjectItem.Name.ToLower.EndsWith(".ino") = True) Then
      ' Both names are sketch files. With project "Blink", renaming "Blink.ino" to "Fade.ino" asks
      ' the user, because the old name contains "blink." and the new one does not start with it;
      ' "Fade.ino" to "Blink.ino" does nothing.
      If OldName.ToLower.IndexOf(project.Name.ToLower & ".") <= -1 OrElse ProjectItem.Name.ToLower.IndexOf(project.Name.ToLower & ".") = 0 Then
        'One or both of the file names do not contain the sketchbase name in the prefix.
        'nothing to do 
      ElseIf MsgBox("Renaming this file will cause the project and containing folder to be renamed. This will involve saving, closing and re-opening the current project. Do you want to continue?" & System.Environment.NewLine & System.Environment.NewLine & " If you cancel you will need to rename the sketch back to its original name otherwise it will not be Arduino compatible.", MsgBoxStyle.OkCancel, TORVEZA_AppShortTitle) = MsgBoxResult.Ok Then
        'safe to rename as a new 'sketch'   sketch.pde -> new1.pde or vice versa
        Try
          ' Only the pending rename is stored here; RenameSketch performs it later from these
          ' three fields.
          projectToRename = project
          sketchReNamed = ProjectItem.FileNames(VSArrayIndexStart)
          sketchOldName = OldName
        Catch ex As Exception
          MsgBox("Sketch rename failed" & System.Environment.NewLine & ex.Message)
        End Try
      End If
    Else
      ' Only one of the two names is a sketch file; if the new name starts with "<project>.", the
      ' "__vm" item is removed from the project when present.
      Try
        'if the old file was like newsketch.pde
        If ProjectItem.Name.ToLower.IndexOf(project.Name.ToLower & ".") = 0 Then
          Dim toRemove As EnvDTE.ProjectItem = FindProjectItem(project, "__vm")
          If toRemove IsNot Nothing Then toRemove.Remove()
        End If
      Catch ex As Exception
      End Try
    End If

    ' Sketch projects get their UI and intellisense refreshed after every sketch-file rename,
    ' whether or not a rename was queued.
    If mIsSketch Then
      UIConfigureForSketch(mIsSketch)
      RefreshIntellisenseOfSketch(project, Nothing)
    End If


  End Sub


  ''' <summary>
  ''' After a project is removed, the UI is configured for whichever project is now active.
  ''' </summary>
  Private Sub _AppEvents_ProjectRemoved(ByVal Project As Project) Handles _AppEvents.ProjectRemoved
    If VMConfigIsNotValid Then Return
    If UIBusy_IgnoreAllEvents Then Return
    _lastSketchProject = Nothing
    UIConfigureForSketch(IsSketchProject(ActiveProject))
  End Sub

  Private Sub _AppEvents_ProjectRenamed(ByVal Project As Project, ByVal OldName As String) Handles _AppEvents.ProjectRenamed
    ' Only projects of this Kind GUID are handled; all others are ignored.
    If Project.Kind = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}" Then
      If UIBusy_IgnoreAllEvents OrElse VMConfigIsNotValid() Then Return
      Dim mitem As ProjectItem = Nothing
      Try
        ' ProjectItems.Item throws when no item has that name, so .ino is tried first and .pde
        ' only if no .ino item is found.
        mitem = Project.ProjectItems.Item(OldName & ".ino")
      Catch ex As Exception
      End Try
      If mitem Is Nothing Then
        Try
          mitem = Project.ProjectItems.Item(OldName & ".pde")
        Catch ex As Exception
        End Try
        ' Returns when the found item's name is not exactly OldName plus the extension, e.g. when
        ' it differs only in case.
        If mitem IsNot Nothing AndAlso mitem.Name <> OldName & ".pde" Then
          Return
        End If
      ElseIf mitem.Name <> OldName & ".ino" Then
        Return
      End If

      If mitem IsNot Nothing AndAlso MsgBox("This is a sketch project. Would you like to rename the project files, sketch files and folder?", MsgBoxStyle.OkCancel, TORVEZA_AppShortTitle) = MsgBoxResult.Ok Then
        Dim newName As String = Project.Name
        ' The old name is put back so that renaming the sketch file leads the item-renamed
        ' handler to RenameSketch, which renames the project, its files and folder to newName.
        Project.Name = OldName
        ' Replace swaps every case-sensitive occurrence, e.g. old "Blink", new "Fade" turns
        ' "Blink.ino" into "Fade.ino".
        mitem.Name = mitem.Name.Replace(OldName, newName)
        MsgBox(mitem.Name)
      Else
        ' Without a sketch file, or if the user cancels, the project keeps its new name and the UI
        ' is reconfigured.
        _lastSketchProject = Nothing
        Dim mIsSketch As Boolean = IsSketchProject(Project)
        UIConfigureForSketch(mIsSketch)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Adding or removing a project only clears the cache; no sketch check is run.
  ''' </summary>
  Private Sub _ProjectsEvents_ItemAdded(ByVal Project As EnvDTE.Project) Handles _ProjectsEvents.ItemAdded
    _lastSketchProject = Nothing
  End Sub

  Private Sub _ProjectsEvents_ItemRemoved(ByVal Project As EnvDTE.Project) Handles _ProjectsEvents.ItemRemoved
    _lastSketchProject = Nothing
  End Sub

  ''' <summary>
  ''' Unlike ProjectRenamed, this handler only recomputes sketch status and intellisense, with no
  ''' file or folder changes.
  ''' </summary>
  Private Sub _ProjectsEvents_ItemRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String) Handles _ProjectsEvents.ItemRenamed
    If VMConfigIsNotValid OrElse UIBusy_IgnoreAllEvents Then Return
    _lastSketchProject = Nothing
    Dim mIsSketch As Boolean = IsSketchProject(Project)
    UIConfigureForSketch(mIsSketch)
    If mIsSketch Then RefreshIntellisenseOfSketch(Project, Nothing)

  End Sub

#Region " Serial Viewer code "

  ''' <summary>
  ''' Returns the position of the first viewer whose late-bound PortName equals sPortName, or -1 if
  ''' none matches.
  ''' </summary>
  Private Function SerialViewerIndexOfPort(sPortName As String) As Integer
    Dim idx As Integer = 0
    For Each oSerialViewer As Object In SerialViewerUserControls
      If oSerialViewer.PortName = sPortName Then
        Return idx
      End If
      idx += 1
    Next
    Return -1
  End Function

  ''' <summary>
  ''' Gives the same result as SerialViewerIndexOfPort: the existing index, or -1.
  ''' </summary>
  Private Function SerialViewerAvailableIndex(ByVal sPortName As String) As Integer
    Dim idx As Integer = SerialViewerIndexOfPort(sPortName)
    If idx > -1 Then Return idx
    Return -1
  End Function

  ''' <summary>
  ''' Created on first access, so callers always get a list, though it may be empty.
  ''' </summary>
  Private ReadOnly Property SerialViewerToolWindows() As List(Of Object)
    Get
      If _SerialViewerToolWindows Is Nothing Then
        _SerialViewerToolWindows = New List(Of Object)
      End If
      Return _SerialViewerToolWindows
    End Get
  End Property

  Public ReadOnly Property SerialViewerUserControls() As List(Of Object)
    Get
      If _SerialViewerUserControls Is Nothing Then
        _SerialViewerUserControls = New List(Of Object)
      End If
      Return _SerialViewerUserControls
    End Get
  End Property
  ''' <summary>
  ''' Returns the field as stored, with no lazy creation, so it may be Nothing.
  ''' </summary>
  Public ReadOnly Property SerialViewerUserControl As Object
    Get
      Return _SerialViewerUserControl
    End Get
  End Property

#End Region

#Region " project properties "


  ''' <summary>
  ''' Finds the Solution Explorer node of the sketch project behind the current selection. It
  ''' returns Nothing when nothing is selected or the project is not a sketch, and it can optionally
  ''' toggle the original selection off first.
  ''' </summary>
  Private Function GetSolutionExplorerItemProjectUINode(ByVal unselect As Boolean) As EnvDTE.UIHierarchyItem

    Dim uiHierarchy As EnvDTE.UIHierarchy = CType((AppObject.Windows.Item(EnvDTE.Constants.vsWindowKindSolutionExplorer)).Object, EnvDTE.UIHierarchy)
    Dim SelectedItem As EnvDTE.UIHierarchyItem = GetSelectedSolutionExplorerItem()
    If SelectedItem Is Nothing Then Return Nothing
    Dim SelectedSketchProject As EnvDTE.Project = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem())
    If SelectedSketchProject Is Nothing Then
      ' With no project behind the selection, falls back to the active project, or to the
      ' startup/active project if there is no active one.
      SelectedSketchProject = CType(ActiveProject, EnvDTE.Project)
      If ActiveProject Is Nothing Then SelectedSketchProject = CType(StartupOrActiveProject, EnvDTE.Project)
    End If
    If SelectedSketchProject Is Nothing Then Return Nothing
    If IsSketchProject(SelectedSketchProject) = False Then Return Nothing
    ' If the project node itself is selected, it is returned directly and the selection is left
    ' alone.
    If SelectedItem.Object.Equals(SelectedSketchProject) Then
      Return SelectedItem
    End If
    If unselect Then
      SelectedItem.Select(EnvDTE.vsUISelectionType.vsUISelectionTypeToggle)
    End If

    Try

      ' Walks up the tree until a node's object has the project's type and name, e.g. from
      ' "Blink\src\a.h" up to "Blink".
      Dim parent As EnvDTE.UIHierarchyItem = CType(SelectedItem.Collection.Parent, EnvDTE.UIHierarchyItem)
      While parent IsNot Nothing

        Try
          If parent.Object.[GetType]().Equals(CType(SelectedSketchProject, Object).GetType()) And parent.Object.Name = SelectedSketchProject.Name Then
            Return parent
          End If
        Catch ex3 As Exception
        End Try
        ' The walk stops at the top of the tree, and the method then returns Nothing.
        If parent.Collection Is Nothing OrElse parent.Collection.Parent Is Nothing Then Exit While
        parent = CType(parent.Collection.Parent, EnvDTE.UIHierarchyItem)
        'and again
      End While
    Catch ex2 As Exception
      Try
        If SelectedItem.Name <> SelectedSketchProject.Name Then
          ' If the upward walk fails, the path "<selected name>\<project name>" is tried, falling
          ' back to the original selection.
          Dim mProjItem As EnvDTE.UIHierarchyItem = GetSolutionExplorerItemOfPath(SelectedItem.Name & "\" & SelectedSketchProject.Name)
          If mProjItem IsNot Nothing Then
            SelectedItem = mProjItem
          End If
        End If
      Catch ex As Exception
      End Try
      Return SelectedItem
    End Try
    Return Nothing

  End Function

  Private Sub ShowProjectProperties()
    Try
      ' False keeps the current selection, so the project node is selected only after the Solution
      ' Explorer is shown.
      Dim item As EnvDTE.UIHierarchyItem = GetSolutionExplorerItemProjectUINode(False)

      If item IsNot Nothing Then


        'This method doesn't always correctly display the projects view.
        Try
          App.ExecuteCommand("View.SolutionExplorer")
        Catch ex As Exception
        End Try
        item.Select(vsUISelectionType.vsUISelectionTypeSelect)
        Try
          ' With the project node selected, the Properties window shows that project's properties;
          ' each command's errors are ignored on their own.
          App.ExecuteCommand("View.PropertiesWindow")
        Catch ex As Exception

        End Try
        Return
      End If
    Catch ex As Exception
    End Try


  End Sub

#End Region

#Region "BamBoo - Platform Explorer"


  ''' <summary>
  ''' An existing explorer control means the window was already created, so it is only shown again.
  ''' </summary>
  Friend Sub ShowPlatformExplorerWindow()
    If _PlatformExplorerUserControl IsNot Nothing Then
      _PlatformExplorerToolWindow.Show()
      Return
    End If
    Try
      Dim windowWid As String = "{DB5DD842-578C-4C40-9032-2723F0060557}"
      Dim sAssemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
      Dim windows2 As Windows2 = _applicationObject.Windows
      _PlatformExplorerToolWindow = Helper.VSPackage.CreateToolWindowMicroExplorer("Micro Explorer", windowWid, _PlatformExplorerUserControl)
      ' The new control gets back-references to this add-in, its window and the window id before
      ' the window is shown.
      _PlatformExplorerUserControl.AppObject = Me
      _PlatformExplorerUserControl.ParentWindow = _PlatformExplorerToolWindow
      _PlatformExplorerUserControl.VMWindowId = windowWid
      _PlatformExplorerToolWindow.Show()
    Catch ex As Exception
      MsgBox("Unable to open the explorer" & System.Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
    End Try
  End Sub


  ''' <summary>
  ''' JoinableTaskFactory.Run blocks the caller until ShowSerialToolWindow has finished on the UI
  ''' thread, so this can be called from a background thread.
  ''' </summary>
  Public Sub ShowSerialToolWindowThreadSafe(Optional sPortName As String = "", Optional sPortSpeed As String = "")
    Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.Run(Async Function()
                                                                        Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                                                                        ShowSerialToolWindow(sPortName, sPortSpeed)
                                                                      End Function)
  End Sub

#End Region

End Class
