' Handles Visual Studio project and project-item events for Arduino sketch projects, keeps the
' sketch UI and intellisense up to date, and carries out the multi-step sketch rename. When a
' sketch file rename is accepted, _ProjectItemsEvents_ItemRenamed only records projectToRename,
' sketchReNamed and sketchOldName; RenameSketch later consumes that state to rename the project,
' folder and files and then reopen the solution. Every event handler clears the cached last sketch
' project through ClearLastRuntimeProjectCache before or instead of recomputing. The file also
' finds open serial viewers by port, locates the sketch project's node in Solution Explorer, and
' creates or re-shows the platform explorer tool window.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Extensibility
Imports EnvDTE
Imports EnvDTE80
Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports Microsoft.VisualStudio.CommandBars
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel
Imports Visual.Micro.Visual.Studio.Arduino.Framework
Imports System.ComponentModel.Composition
Imports Visual.Micro.Visual.Studio.Arduino.Debugger
Imports Visual.Micro.Visual.Studio.Arduino.Modules
Imports Visual.Micro.TorneZaAPI.debug
Imports System.Globalization.CultureInfo


Partial Public Class AddInApp

   Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase

   Private _PlatformExplorerToolWindow As Object

   ''' <summary>
   ''' ShowPlatformExplorerWindow treats a non-Nothing value as meaning the tool window already
   ''' exists, and then only re-shows it.
   ''' </summary>
   Private _PlatformExplorerUserControl As MicroPlatformExplorer

   ''' <summary>
   ''' Created lazily by SerialViewerUserControls; SerialViewerIndexOfPort returns positions in this
   ''' list.
   ''' </summary>
   Private _SerialViewerUserControls As List(Of Object)

   Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"


   ''' <summary>
   ''' Full path of the sketch file after a rename, recorded by _ProjectItemsEvents_ItemRenamed for
   ''' RenameSketch.
   ''' </summary>
   Private sketchReNamed As String
   ''' <summary>
   ''' Old name as reported by the rename event; RenameSketch reduces it to a bare file name if it
   ''' holds a backslash.
   ''' </summary>
   Private sketchOldName As String



   ''' <summary>
   ''' Only .pde and .ino additions reconfigure the UI and refresh intellisense, and all exceptions
   ''' are swallowed.
   ''' </summary>
   Private Sub _ProjectItemsEvents_ItemAdded(ByVal ProjectItem As EnvDTE.ProjectItem)
      If VmProjEventsDisabled Then Exit Sub
      If VMConfigIsNotValid Then Exit Sub
      If SkipIntellisenseRefreshEvents Then Exit Sub

      Try
         ClearLastRuntimeProjectCache()

         ' The cache is cleared before this test, so adding a non-sketch file still invalidates
         ' it; the test ignores case, so "Blink.INO" counts.
         If Not ProjectItem.Name.ToLower.EndsWith(".pde") And Not ProjectItem.Name.ToLower.EndsWith(".ino") Then Exit Sub

         Dim project As EnvDTE.Project = ProjectItem.ContainingProject
         Dim isSketch As Boolean = IsSketchProject(project)
         UIConfigureForSketch(isSketch)
         If isSketch Then
            RefreshIntellisenseOfSketch(project, Nothing)
         End If
      Catch ex As Exception
      End Try
   End Sub

   ''' <summary>
   ''' Uses the rename recorded by _ProjectItemsEvents_ItemRenamed. It renames the project, deletes
   ''' the old generated header and saves. It closes the solution, moves the sketch folder to the
   ''' new name, renames matching files, then reopens the solution and the sketch file. Returns the
   ''' reopened project, or the original one when the rename is abandoned.
   ''' </summary>
   Private Function RenameSketch() As EnvDTE.Project

      Dim project As Project = projectToRename
      ' Clearing the field makes each recorded rename usable only once.
      projectToRename = Nothing

      Dim sketchFileNew = sketchReNamed

      If sketchOldName.IndexOf("\") > -1 Then
         Try
            Dim fiOld2 As New FileInfo(sketchOldName)
            sketchOldName = fiOld2.Name
         Catch ex As Exception
         End Try
      End If

      Dim sketchNameOld As String = sketchOldName
      ' Drops the extension, e.g. "Blink.ino" gives "Blink".
      sketchNameOld = sketchNameOld.Substring(0, sketchNameOld.LastIndexOf("."))
      Dim solutionFileOld As String = App.Solution.FullName
      Dim projectFileOld As String = project.FullName

      Dim sketchFileNew2 As New FileInfo(sketchFileNew)
      Dim sketchFolderNew As String = sketchFileNew2.DirectoryName
      ' Generated header for the old name inside the project's subfolder, e.g. "<sketch
      ' folder>\<project folder>\.Blink.vsarduino.h".
      Dim sketchHFile As New FileInfo(sketchFolderNew & "\" & TORVEZA_ProjectFolderName(project) & "\." & sketchNameOld + ".vsarduino.h")

      Dim sketchNameNew As String = System.IO.Path.GetFileNameWithoutExtension(sketchFileNew)
      ' An empty new name abandons the rename before anything has changed.
      If sketchNameNew = "" Then
         Return project
      End If

      ' The sketch folder must still carry the old sketch name, e.g. "...\Blink\Blinky.ino";
      ' otherwise nothing has been changed yet and the project is returned as is.
      If sketchFileNew2.Directory.Name.ToLower <> sketchNameOld.ToLower Then
         MsgBox("The name Of the containing folder does Not match the name Of the sketch. Is this a sketch? Operation Cancelled", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
         Return project
      End If

      ' The name is changed before saving so that the saved project carries the new name.
      project.Name = sketchNameNew

      Try

         ' Errors are ignored, e.g. when the header is not in the solution.
         App.Solution.FindProjectItem(sketchHFile.FullName).Delete()
      Catch

      End Try

      ' The project is saved, removed and the solution closed so that nothing in the folder is
      ' loaded while it is moved.
      project.Save()
      App.Solution.Remove(project)
      App.Solution.Close(True)

      ' The new folder is a sibling of the old one, e.g. "...\Blink" becomes "...\Blinky".
      Dim folderNew As New IO.DirectoryInfo(sketchFileNew2.Directory.Parent.FullName & "\" & sketchNameNew)

      Try
         ' If the move fails, the old solution and project are reopened and the project name set
         ' at the top is reverted.
         Directory.Move(sketchFileNew2.Directory.FullName, folderNew.FullName)
      Catch ex As Exception
         MsgBox("Unable To create a sketch folder With this name '" & sketchNameNew & "'" & Environment.NewLine & ex.Message, , TORVEZA_AppShortTitle)
         App.Solution.Open(solutionFileOld)
         project = App.Solution.AddFromFile(projectFileOld)
         If project Is Nothing Then
            ' When the project file cannot be added back, the active project is returned instead.
            project = ActiveProject
         Else
            project.Name = sketchNameOld
            project.Save()
         End If
         Return project
      End Try

      Try
         ' Only top-level files are scanned. Each file whose base name equals the old sketch name
         ' (ignoring case) keeps its extension under the new name, e.g. "Blink.sln" becomes
         ' "Blinky.sln". The solution and project paths follow these renames so the reopen below
         ' finds them.
         For Each fileFolder As System.IO.FileInfo In folderNew.GetFiles("*.*")
            Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(fileFolder.Name).ToLower
            If fileName = sketchNameOld.ToLower Then

               Dim fileNameNew As String = sketchNameNew
               If fileFolder.Extension <> "" Then
                  fileNameNew &= fileFolder.Name.Substring(fileFolder.Name.LastIndexOf("."))
               End If

               Dim fiNew As New FileInfo(fileFolder.DirectoryName & "\" & fileNameNew)
               File.Move(fileFolder.FullName, fiNew.FullName)

               If fileFolder.Name.ToLower = sketchNameOld.ToLower & SolutionFileExt Then
                  solutionFileOld = fiNew.FullName
               End If

               If fileFolder.Name.ToLower = sketchNameOld.ToLower & ProjectFileExt Then
                  projectFileOld = fiNew.FullName
               End If
            ElseIf fileFolder.Name.ToLower = sketchNameNew.ToLower & ProjectFileExt Then
               projectFileOld = fileFolder.FullName
            End If
         Next
      Catch ex As Exception
         ' Files renamed before the failure stay renamed, and the reopen below is still attempted.
         MsgBox("Unable to rename files in the new sketch folder " & folderNew.FullName, , TORVEZA_AppShortTitle)
      End Try

      ' The sketch file at its new location, which is opened in the code view after the reopen.
      Dim projectFileName As FileInfo = New FileInfo(folderNew.FullName & "\" & sketchFileNew2.Name)
      Try
         App.Solution.Open(solutionFileOld)
         project = App.Solution.AddFromFile(projectFileOld)

         Try
            Dim projectItem = App.Solution.FindProjectItem(projectFileName.FullName)
            If (Not projectItem Is Nothing) Then
               Dim w As Object = projectItem.Open(EnvDTE.Constants.vsViewKindCode)
               w.Visible = True
               w.SetFocus()
            End If
         Catch ex As Exception
         End Try

         ' Saves everything and flags an intellisense refresh for the renamed project.
         App.ExecuteCommand("File.SaveAll")

         ProjectIntelliRefreshRequired = True
      Catch ex As Exception
         MsgBox("Unable to re-open solution after rename", , TORVEZA_AppShortTitle)
      End Try

      Return project
   End Function

   ''' <summary>
   ''' Forgets the cached last sketch project so that the next lookup recomputes it.
   ''' </summary>
   Private Sub ClearLastRuntimeProjectCache()
      _lastSketchProject = Nothing
   End Sub

   ''' <summary>
   ''' Renames of non-sketch files in a sketch project only flag an intellisense refresh. For a
   ''' sketch file, e.g. project Blink, "Blink.ino" to "Blink.pde" still starts with "blink." and
   ''' just refreshes. "Blink.ino" to "Demo.ino" asks the user; on OK it records the rename for
   ''' RenameSketch and returns without refreshing.
   ''' </summary>
   Private Sub _ProjectItemsEvents_ItemRenamed(ByVal ProjectItem As EnvDTE.ProjectItem, ByVal OldName As String)
      Dim isSketch As Boolean
      Dim project As Project = Nothing

      ClearLastRuntimeProjectCache()

      If VMConfigIsNotValid Then Exit Sub

      Try
         project = ProjectItem.ContainingProject
         isSketch = IsSketchProject(project)
      Catch ex As Exception
         Exit Sub
      End Try
      If project Is Nothing Then Exit Sub

      ' These tests omit the dot, so "casino" passes them, but the dotted test below then exits
      ' without any refresh.
      If (Not OldName.ToLower.EndsWith("pde")) And (Not OldName.ToLower.EndsWith("ino")) And (Not ProjectItem.Name.ToLower.EndsWith("pde")) And (Not ProjectItem.Name.ToLower.EndsWith("ino")) Then
         If isSketch Then
            ProjectIntelliRefreshRequired = True
         End If
      Else
         If (Not ProjectItem.Name.ToLower.EndsWith(".pde") And Not OldName.ToLower.EndsWith(".pde") And Not ProjectItem.Name.ToLower.EndsWith(".ino") And Not OldName.ToLower.EndsWith(".ino")) Then Exit Sub

         If project Is Nothing Then Exit Sub

         If ProjectItem.Name.ToLower.EndsWith(".pde") Or ProjectItem.Name.ToLower.EndsWith(".ino") Then

            ' The old name must contain the project name plus a dot; otherwise the rename falls
            ' through to the normal refresh.
            If OldName.ToLower.IndexOf(project.Name.ToLower & ".") > -1 Then
               If ProjectItem.Name.ToLower.IndexOf(project.Name.ToLower & ".") = 0 Then
                  GoTo updated
               Else
                  ' Cancelling leaves the file under its new name and only refreshes.
                  If MsgBox("Renaming this file will cause the project and containing folder to be renamed. This will involve saving, closing and re-opening the current project. Do you want to continue?" & Environment.NewLine & Environment.NewLine & " If you cancel you will need to rename the sketch back to its original name otherwise it will not be Arduino compatible.", MsgBoxStyle.OkCancel, TORVEZA_AppShortTitle) <> MsgBoxResult.Ok Then
                     AppDebug("   user skipped sketch rename")
                     GoTo updated
                  End If
               End If
               Try
                  projectToRename = project
                  ' The full path of the renamed file, taken from FileNames at VSArrayIndexStart.
                  sketchReNamed = ProjectItem.FileNames(VSArrayIndexStart)
                  sketchOldName = OldName
               Catch ex As Exception
                  MsgBox("Sketch rename failed" & Environment.NewLine & ex.Message)
               End Try
               ' No refresh here: RenameSketch sets ProjectIntelliRefreshRequired once the rename
               ' is done.
               Exit Sub
            End If

         Else
            Try
               ' A sketch file renamed to a non-sketch extension, whose new name still starts with
               ' the project name, causes the "__vm" item to be removed; errors are ignored.
               If ProjectItem.Name.ToLower.IndexOf(project.Name.ToLower & ".") = 0 Then
                  Dim item = FindProjectItem(project, "__vm")
                  If Not item Is Nothing Then
                     item.Remove()
                  End If
               End If
            Catch ex As Exception
            End Try
            Exit Sub
         End If
updated:
         If isSketch Then
            UIConfigureForSketch(isSketch)
            RefreshIntellisenseOfSketch(project, Nothing)
         End If
      End If
   End Sub

   ''' <summary>
   ''' After a removal, the UI is configured for whichever project is now active.
   ''' </summary>
   Private Sub _AppEvents_ProjectRemoved(ByVal Project As EnvDTE.Project)
      If VMConfigIsNotValid Then Exit Sub
      If UIBusy_IgnoreAllEvents Then Exit Sub
      ClearLastRuntimeProjectCache()
      UIConfigureForSketch(IsSketchProject(ActiveProject))
   End Sub

   Private Sub _AppEvents_ProjectRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String)
      ' Only projects of this one kind are handled.
      If Project.Kind <> "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}" Then Exit Sub
      If UIBusy_IgnoreAllEvents Then Exit Sub
      If VMConfigIsNotValid Then Exit Sub

      Dim item As EnvDTE.ProjectItem = Nothing
      Try
         ' Looks for the sketch file named after the old project name, .ino before .pde; Item
         ' throws when absent, which is caught. Only an exact name match goes on.
         item = Project.ProjectItems.Item(OldName & ".ino") ' try first means new type of sketch
      Catch ex As Exception
      End Try
      If item Is Nothing Then
         Try
            item = Project.ProjectItems.Item(OldName & ".pde")
         Catch ex As Exception
         End Try
         ' With no sketch file the rename is treated as an ordinary project rename at nope.
         If item Is Nothing Then GoTo nope ' nope not a sketch file
         If item.Name <> OldName & ".pde" Then Exit Sub ' nope not a sketch file
      Else
         If item.Name <> OldName & ".ino" Then Exit Sub ' nope not a sketch file
      End If

      If item Is Nothing Then GoTo nope ' nope not a sketch file
      ' Declining also falls back to the ordinary handling.
      If MsgBox("This is a sketch project. Would you like to rename the project files, sketch files and folder?", MsgBoxStyle.OkCancel, TORVEZA_AppShortTitle) <> MsgBoxResult.Ok Then GoTo nope

      ' The project name goes back to OldName and the sketch file is renamed instead, e.g.
      ' "Blink.ino" becomes "Blinky.ino". If _ProjectItemsEvents_ItemRenamed receives that item
      ' rename, the old file name still matches the project name and the full sketch rename is
      ' offered there.
      Dim newName As String = Project.Name
      Project.Name = OldName
      item.Name = item.Name.Replace(OldName, newName)
      MsgBox(item.Name)

      Exit Sub

' Ordinary rename: the cache is cleared, a sketch project has its sketch files ensured, and the UI
' is reconfigured.
nope:
      ClearLastRuntimeProjectCache()
      Dim isSketch As Boolean
      Dim renamedProject = Project

      isSketch = IsSketchProject(renamedProject)
      If isSketch Then EnsureSketchFilesInProject(renamedProject)
      UIConfigureForSketch(isSketch)
   End Sub

   Private Sub _ProjectsEvents_ItemAdded(ByVal Project As EnvDTE.Project)
      ClearLastRuntimeProjectCache()
   End Sub

   Private Sub _ProjectsEvents_ItemRemoved(ByVal Project As EnvDTE.Project)
      ClearLastRuntimeProjectCache()
   End Sub

   Private Sub _ProjectsEvents_ItemRenamed(ByVal Project As EnvDTE.Project, ByVal OldName As String)
      If VMConfigIsNotValid Then Exit Sub
      If UIBusy_IgnoreAllEvents Then Exit Sub
      ClearLastRuntimeProjectCache()
      Dim isSketch As Boolean
      isSketch = IsSketchProject(Project)
      UIConfigureForSketch(isSketch)
      If isSketch Then RefreshIntellisenseOfSketch(Project, Nothing)
   End Sub

   ' serialViewers
   Private Function SerialViewerIndexOfPort(sPortName As String) As Int32
      Dim current = 0
      For Each w In SerialViewerUserControls
         If w.PortName = sPortName Then
            Return current
         End If
         current += 1
      Next
      Return -1
   End Function

   ''' <summary>
   ''' Gives the same result as SerialViewerIndexOfPort: an existing viewer's index, otherwise -1.
   ''' </summary>
   Private Function SerialViewerAvailableIndex(sPortName As String) As Int32
      Dim index = SerialViewerIndexOfPort(sPortName)
      If index > -1 Then
         Return index
      End If
      Return -1
   End Function

   ''' <summary>
   ''' Created on first access, so callers never get Nothing.
   ''' </summary>
   Private ReadOnly Property SerialViewerToolWindows As List(Of Object)
      Get
         If _SerialViewerToolWindows Is Nothing Then
            _SerialViewerToolWindows = New List(Of Object)
         End If
         Return _SerialViewerToolWindows
      End Get
   End Property

   ReadOnly Property SerialViewerUserControls() As List(Of Object)
      Get
         If _SerialViewerUserControls Is Nothing Then
            _SerialViewerUserControls = New List(Of Object)
         End If
         Return _SerialViewerUserControls
      End Get
   End Property


   ''' <summary>
   ''' May be Nothing; nothing here assigns it.
   ''' </summary>
   ReadOnly Property SerialViewerUserControl() As Object
      Get
         Return _SerialViewerUserControl
      End Get
   End Property


   ''' <summary>
   ''' Finds the Solution Explorer node of the sketch project that owns the selected item. The
   ''' project comes from the selection, else ActiveProject, else StartupOrActiveProject. Returns
   ''' Nothing for no selection or a non-sketch project. Otherwise it walks up the parent nodes
   ''' until one wraps an object of the project's type and name.
   ''' </summary>
   Private Function GetSolutionExplorerItemProjectUINode(unselect As Boolean) As UIHierarchyItem
      Dim hierarchy As UIHierarchy = CType(CType(AppObject.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}"), EnvDTE80.Window2).Object, EnvDTE.UIHierarchy)
      Dim uiItem As UIHierarchyItem = GetSelectedSolutionExplorerItem()
      If uiItem Is Nothing Then Return Nothing

      Dim project = GetProjectofSolutionExplorerItem(GetSelectedSolutionExplorerItem())
      If project Is Nothing Then
         project = CType(ActiveProject, EnvDTE.Project)
         ' The startup fallback is used only when ActiveProject itself is Nothing.
         If ActiveProject Is Nothing Then
            project = CType(StartupOrActiveProject, EnvDTE.Project)
         End If
      End If
      If project Is Nothing Then Return Nothing

      If Not IsSketchProject(project) Then Return Nothing


      If uiItem.Object.Equals(project) Then
         Return uiItem
      End If

      If unselect Then
         ' When asked, the child's selection is toggled off before its ancestors are searched.
         uiItem.Select(vsUISelectionType.vsUISelectionTypeToggle)
      End If

      Try
         Dim parentUI As UIHierarchyItem = CType(uiItem.Collection.Parent, UIHierarchyItem)
         While Not (parentUI Is Nothing)
            Try
               ' An error while reading a node's object is ignored and the walk moves on to that
               ' node's parent.
               If parentUI.Object.GetType.Equals(project.GetType()) And parentUI.Object.Name = project.Name Then
                  Return parentUI
               End If
            Catch
            End Try
            ' The walk stops at the top of the tree, and the method then returns Nothing.
            If parentUI.Collection Is Nothing OrElse parentUI.Collection.Parent Is Nothing Then Exit While
            parentUI = CType(parentUI.Collection.Parent, UIHierarchyItem)
         End While

      Catch
         ' If the walk throws, it tries the path "<selected name>\<project name>" and returns that
         ' node if found, else the selected node.
         Try
            If uiItem.Name <> project.Name Then
               Dim result = GetSolutionExplorerItemOfPath(uiItem.Name & "\" & project.Name)
               If Not result Is Nothing Then
                  uiItem = result
               End If
            End If
         Catch
         End Try
         Return uiItem
      End Try

      Return Nothing
   End Function


   ''' <summary>
   ''' Selects the sketch project's node in Solution Explorer and then opens the Properties window
   ''' for it; all errors are swallowed.
   ''' </summary>
   Private Sub ShowProjectProperties()
      Try
         Dim uiItem = GetSolutionExplorerItemProjectUINode(False)
         If Not uiItem Is Nothing Then
            Try
               App.ExecuteCommand("View.SolutionExplorer")
            Catch ex As Exception
            End Try
            uiItem.Select(vsUISelectionType.vsUISelectionTypeSelect)
            Try
               App.ExecuteCommand("View.PropertiesWindow")   ' otherwise may display VS6 ui
            Catch ex As Exception
            End Try
         End If
      Catch ex As Exception
      End Try
   End Sub


   ''' <summary>
   ''' A later call only re-shows the existing window. The first call creates it, links the control
   ''' back to this object and to the window, then shows it. Any failure is reported in a message
   ''' box.
   ''' </summary>
   Friend Sub ShowPlatformExplorerWindow()
      If Not _PlatformExplorerUserControl Is Nothing Then
         _PlatformExplorerToolWindow.Show()
         Return
      End If

      Try
         Dim strWindowId = "{DB5DD842-578C-4C40-9032-2723F0060557}"

         Dim path = Assembly.GetExecutingAssembly().Location
         Dim windows2 As EnvDTE80.Windows2 = CType(_applicationObject.Windows, EnvDTE80.Windows2)
         _PlatformExplorerToolWindow = Helper.VSPackage.CreateToolWindowMicroExplorer("Micro Explorer", strWindowId, _PlatformExplorerUserControl)

         _PlatformExplorerUserControl.AppObject = Me
         _PlatformExplorerUserControl.ParentWindow = _PlatformExplorerToolWindow
         _PlatformExplorerUserControl.VMWindowId = strWindowId
         _PlatformExplorerToolWindow.Show()

      Catch ex As Exception
         MsgBox("Unable to open the explorer" & Environment.NewLine & ex.Message, , TORVEZA_AppShortTitle)
      End Try
   End Sub


End Class
