' Builds and refreshes the add-in's Visual Studio command bars and menus. It creates the boards
' and serial-ports toolbars and the File, Standard and Solution menu entries once, and rebuilds
' the two library popups from the selected board's platform. It shows and disables a debug-stop
' toolbar button as debugging starts and stops, and offers helpers that read WinForms control
' values from any thread. It also copies project-level compiler flags and the chosen custom board
' menu options into a board's preferences before use. Most UI steps swallow their own exceptions,
' so a missing bar or popup leaves that item out without stopping setup.
#Region "Imports"
Imports System.IO.Ports
Imports System.Windows.Forms
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Visual.Micro.ArduinoIDE
Imports Visual.Micro.commands
Imports Visual.Micro.commands.Boards
Imports Visual.Micro.IDE.Tool.Object
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Utils
#End Region

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window
#Region " Shutdown procedures "
#End Region

    ''' <summary>
    ''' Prefix joined to a short bar name in GetAddInBar, so each toolbar is created and later
    ''' looked up under the same full name.
    ''' </summary>
    Public Const ApplicationRootClass As String = "Visual.Micro.Visual.Studio.Arduino.Helper."

#Region "Menu Handling"
    ''' <summary>
    ''' Clears the core and user library popups and refills them from the selected board's platform.
    ''' A library gets a button only if it has headers and its folder exists, and the core list also
    ''' leaves out VM_DBG. The folder's full path goes in the description argument of each button.
    ''' </summary>
    Public Sub RefreshCommandBarLibsMenu()
        ' Nothing to rebuild while the add-in is closing or when no sketch application is loaded.
        If IsShuttingDown Then Exit Sub
        If SketchBase.CurrentMCUApplication Is Nothing Then Exit Sub

        TraceWrite("Adding", "Creating project menu libraries for platform", False)
        TraceWrite("Adding", "Tools-and-libraries-menu-begin", False)
        Try
            Dim oBar As CommandBarPopup = Nothing
            oBar = GetMenuBarProjectAddLibCore
            If oBar Is Nothing Then Exit Sub

            'empty the list
            For iButton As Integer = oBar.Controls.Count To 1 Step -1
                ' Counts down from the last control to index 1 because the command bar collection
                ' is 1-based and each Delete shifts later items; a forward loop would skip every
                ' other control.
                Dim oButton As CommandBarControl = oBar.Controls(iButton)
                oButton.Delete()
            Next
            TraceWrite("Adding", "Libraries-menu-cleared", False)


            ' Checked again after clearing, so a shutdown during the rebuild leaves the popup
            ' empty instead of half filled.
            If IsShuttingDown Then Exit Sub


            Dim oPlatform As MCUTargetPlatform = Nothing
            Dim libs As SketchLibraryList = Nothing
            Dim Name As String = VMICRO_AppShortTitle
            Try
                ' If the selected board or its application is Nothing, oPlatform stays Nothing and
                ' both library loops are skipped, but the user popup below is still cleared.
                oPlatform = SketchEditor.SelectedBoard.TargetPlatform
                Name = SketchEditor.SelectedBoard.Mcuapp.getCaption
                ' For a board whose caption is "Uno" the Tools menu reads "Visual Micro (Uno)".
                ArduinoToolsMenu.Caption = "Visual Micro (" & Name & ")"
            Catch ex As Exception
                TraceWrite("Adding", "ToolBar-Tools-Menu-Caption-Error", False)
            End Try
            If oPlatform IsNot Nothing Then
                Try
                    TraceWrite("Task", "libs-get-for-ide", False)
                    libs = oPlatform.getIDELibs
                    For Each kvp As KeyValuePair(Of String, SketchLibrary) In libs
                        Dim [lib] As SketchLibrary = kvp.Value
                        ' The per-library Try lets one broken library be skipped while the rest
                        ' are still listed.
                        Try
                            If [lib].HeaderCount = 0 Then Continue For
                            If [lib].getName <> "VM_DBG" Then
                                Dim oDirectory As System.IO.DirectoryInfo = [lib].getFolder
                                If oDirectory.Exists Then
                                    TraceWrite("Adding", "Lib-core: " & [lib].getName, False)
                                    ' The "LibFolder_" prefix differs from the user list's
                                    ' "LibFolderUser_", so a core and a user library with the same
                                    ' folder name get different button tags.
                                    AddCommandBarButton(oBar, "LibFolder_" & MakeMacroFriendlyBoardName(oDirectory.Name), [lib].getCaption, [lib].getFolder.FullName, -1, Nothing, Nothing, 0)
                                Else
                                    TraceWrite("NOT FOUND", "Lib-not-found-error: " & oDirectory.FullName & " (" & [lib].getName & ")", False)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                Catch ex As Exception
                    TraceWrite("Error", "Lib-core-error" & vbCrLf & ex.ToString, False)
                End Try
            End If
            TraceWrite("Adding", "Lib-user-begin", False)

            ' Second popup, rebuilt the same way from the platform's user libraries.
            oBar = GetMenuBarProjectAddLibUser
            If oBar Is Nothing Then Exit Sub

            'empty the list
            For iButton As Integer = oBar.Controls.Count To 1 Step -1
                Dim oButton As CommandBarControl = oBar.Controls(iButton)
                oButton.Delete()
            Next
            TraceWrite("Adding", "Lib-user-cleared", False)


            If IsShuttingDown Then Exit Sub


            If oPlatform IsNot Nothing Then
                Try
                    TraceWrite("Task", "libs-get-for-user", False)
                    libs = oPlatform.getUserLibs
                    For Each kvp As KeyValuePair(Of String, SketchLibrary) In libs
                        Dim [lib] As SketchLibrary = kvp.Value
                        ' This header check sits outside the inner Try, so an exception here is
                        ' caught by the loop's outer Try and ends the user list early.
                        If [lib].HeaderCount = 0 Then Continue For

                        Try
                            Dim oDirectory As System.IO.DirectoryInfo = [lib].getFolder
                            If oDirectory.Exists Then
                                TraceWrite("Adding", "Lib-user: " & [lib].getName, False)
                                AddCommandBarButton(oBar, "LibFolderUser_" & MakeMacroFriendlyBoardName(oDirectory.Name), [lib].getCaption, [lib].getFolder.FullName, -1, Nothing, Nothing, 0)
                            Else
                                TraceWrite("NOT FOUND", "Lib-user-no-exist: " & [lib].getName, False)
                            End If
                        Catch ex As Exception
                            ' Logs the failure and moves on to the next user library.
                            TraceWrite("Error", "Lib-user-unknown: " & [lib].getName, False)
                        End Try
                    Next
                Catch ex As Exception
                End Try
            End If


        Catch ex As Exception
            TraceWrite("Error", "Library names to UI" & vbCrLf & ex.ToString, False)
            ' Only the error path reaches the cleanup label and its End trace; a normal run leaves
            ' through the Exit Sub below.
            GoTo cleanup
        End Try
        Exit Sub
cleanup:
        TraceWrite("End", "Libraries names to UI", False)
    End Sub

    ''' <summary>
    ''' Returns the name of the solution's active build configuration, or a fixed placeholder when
    ''' no solution is loaded.
    ''' </summary>
    Public Function GetSolutionPlatform() As String
        Dim s As String
        If AppObject.Solution Is Nothing Then
            s = "Unknown_Configuration_Name"
        Else
            Dim s1 As Solution = AppObject.Solution
            Dim activeConfig As SolutionConfiguration = s1.SolutionBuild.ActiveConfiguration
            s = activeConfig.Name
        End If
        Return s
    End Function

    ''' <summary>
    ''' Returns the project's active configuration name, or an empty string when no project is
    ''' given.
    ''' </summary>
    Public Function GetProjectPlatform(ByVal oProject As Project) As String
        If Not oProject Is Nothing Then
            Return oProject.ConfigurationManager.ActiveConfiguration.ConfigurationName
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Late-bound diagnostic that writes each control's caption and runtime type, tab separated and
    ''' one per line, to the status message.
    ''' </summary>
    Private Sub debugPrintControlNames(ByVal o As Object)
        Dim l = New List(Of String)
        For Each c As CommandBarControl In o.Controls
            l.Add(c.Caption & vbTab & c.GetType().ToString)
        Next
        statusMessage(Join(l.ToArray, Environment.NewLine))
    End Sub

    ''' <summary>
    ''' Creates the permanent menu items only when SetupCustomToolBars reports a fresh setup. When
    ''' the toolbars already hold controls, only the toolbar references are set. The control and
    ''' command tables are reset at the end either way.
    ''' </summary>
    Public Function CreateCommandBarItemsPerm() As Boolean
        TraceWrite("CreateCommandBarItemsPerm", "Begin AddinVer=" & AppSettings.AppVersion, False)
        Try
            Dim oCommands As Commands2 = DirectCast(_applicationObject.Commands, Commands2)
            If SetupCustomToolBars() Then

                SetupStandardBarMenuAddItem()
                UICreateFileMenu()
                UICreateStandardNewProjectMenu()

                Try
                    ' Adds "Add Existing Arduino Project" to the Solution context menu's Add
                    ' popup. A failure here is only traced, so the menus built above stay in
                    ' place.
                    Dim oBar As CommandBar = _applicationObject.CommandBars.Item("Solution")
                    Dim oItem As Microsoft.VisualStudio.CommandBars.CommandBarPopup = GetCommandBarPopup(oBar, "Add")
                    Dim oButton As Microsoft.VisualStudio.CommandBars.CommandBarButton = AddCommandBarButton(oItem, "FileAddExistingArduinoSketch", "Add Existing Arduino Project", "Add an existing sketch project", 0, My.Resources.ProjectOpen, Nothing, 0)
                    oButton.BeginGroup = True
                Catch ex As Exception
                    TraceWrite("*CreateCommandBarItemsPerm", "Unable to append Solution>Add", False)
                End Try
            End If
        Catch ex As Exception
            TraceWrite("*CreateCommandBarItemsPerm", "Unable to add permanent items" & vbCrLf & ex.Message, False)
            ' Unexpected setup errors are shown to the user and traced, not rethrown.
            MsgBox("There was an error during setup of the Visual Micro Arduino Addin" & vbCrLf & vbCrLf & ex.Message)
        End Try

        ' New tables are created on every call, success or failure, so later code starts from
        ' empty control and command tables.
        ControlsCreated = New Hashtable
        CommandsCreated = New Hashtable
        TraceWrite("CreateCommandBarItemsPerm", "End", False)
    End Function
    ''' <summary>
    ''' Finds the add-in toolbar by its prefixed name and caption, or creates it. The boards and
    ''' serial bars also try an alternate "Visual Micro ..." caption before a new bar is made.
    ''' </summary>
    Private Function GetAddInBar(ByVal bName As String, ByVal bCaption As String) As CommandBar
        Dim oBar As CommandBar = GetKnownCommandBar(ApplicationRootClass & bName, bCaption)
        If bCaption = "Arduino Boards" And oBar Is Nothing Then
            oBar = GetKnownCommandBar(ApplicationRootClass & bName, "Visual Micro Boards")
        End If
        If bCaption = "Arduino Serial Communications" And oBar Is Nothing Then
            oBar = GetKnownCommandBar(ApplicationRootClass & bName, "Visual Micro Serial Communications")
        End If

        ' A bar found by lookup has its Name set to the requested caption.
        If oBar IsNot Nothing Then oBar.Name = bCaption
        If oBar Is Nothing Then
            TraceWrite("Create tool bar", "Begin: " & bCaption, False)
            ' A new bar gets the prefixed name as Name and the caption as NameLocal, and is placed
            ' at row index 3.
            oBar = Commands.AddCommandBar(ApplicationRootClass & bName, vsCommandBarType.vsCommandBarTypeToolbar)
            oBar.Name = ApplicationRootClass & bName
            oBar.RowIndex = 3
            oBar.NameLocal = bCaption
            TraceWrite("Create tool bar", "End", False)
        End If

        Return oBar
    End Function

    ''' <summary>
    ''' Adds "New Arduino Project" as a new group in the Standard toolbar's New Project popup; any
    ''' error is swallowed.
    ''' </summary>
    Private Sub UICreateStandardNewProjectMenu()
        Try
            Dim Bar As CommandBar = GetCommandBar("Standard", "")
            ' Only a message is shown; execution continues, and any failure that follows is
            ' absorbed by the empty Catch.
            If Bar Is Nothing Then appMessage("Tool bar not found: Standard")
            Dim oItem As CommandBarControl = GetCommandBarPopup(Bar, "New Project")
            Dim oButton As CommandBarButton = AddCommandBarButton(oItem, "StandardNewArduinoSketch", "New Arduino Project", "Create a new arduino sketch project", 0, My.Resources.ProjectNew, CONTEXTS_NONE, 0)
            oButton.BeginGroup = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds or creates the "Recent Arduino Projects" popup under File &gt; Open and keeps it in
    ''' SketchFileOpenMRUMenu. Reusing an existing popup stops repeated calls from adding
    ''' duplicates.
    ''' </summary>
    Private Sub UICreateRecentArduinoProjectsMRU()
        Try
            Dim Bar As CommandBarPopup = GetCommandBarPopup(MenuBar, "File")
            Dim Sub1 As CommandBarPopup = GetCommandBarPopup(Bar, "Open")
            SketchFileOpenMRUMenu = GetCommandBarPopup(Sub1, "RecentSketchProjectsMRU")
            If SketchFileOpenMRUMenu Is Nothing Then

                ' The popup is added to the Open item's own command bar and starts a new group.
                SketchFileOpenMRUMenu = AddCommandBarPopup(Sub1.CommandBar, "RecentSketchProjectsMRU", "Recent Arduino Projects", "Open a recent sketch project", 0, Nothing, Nothing, 1, True)
                SketchFileOpenMRUMenu.BeginGroup = True
            End If
        Catch ex As Exception
            MsgBox("Visual Micro was unable to create sketch mru list UI" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds New, Open and Add-Existing Arduino project buttons to the File menu. When a submenu
    ''' exists the button goes inside it with the short caption "Arduino Project"; otherwise the
    ''' longer caption is used directly on File.
    ''' </summary>
    Private Sub UICreateFileMenu()
        Try
            Dim Bar As CommandBarPopup = GetCommandBarPopup(MenuBar, "File")

            Dim MenuItem As CommandBarPopup = GetCommandBarPopup(Bar, "New")
            Dim oButton As CommandBarButton
            If MenuItem Is Nothing Then
                MenuItem = Bar
                oButton = AddCommandBarButton(MenuItem, "SolutionNewArduinoSketch", "New Arduino Project", "Create a new Visual Micro sketch project", 0, My.Resources.ProjectNew, Nothing, 0)
            Else
                oButton = AddCommandBarButton(MenuItem, "SolutionNewArduinoSketch", "Arduino Project", "Create a new Visual Micro sketch project", 0, My.Resources.ProjectNew, Nothing, 0)
            End If
            oButton.BeginGroup = True
            MenuItem = GetCommandBarPopup(Bar, "Open")
            If MenuItem Is Nothing Then
                MenuItem = Bar
                oButton = AddCommandBarButton(MenuItem, "SolutionOpenArduinoSketch", "Open Arduino Project", "Open an existing Visual Micro sketch project, alternatively you can use File.Open", 0, My.Resources.ProjectOpen, Nothing, 0)
            Else
                oButton = AddCommandBarButton(MenuItem, "SolutionOpenArduinoSketch", "Arduino Project", "Open an existing Visual Micro sketch project, alternatively you can use File.Open", 0, My.Resources.ProjectOpen, Nothing, 0)
            End If
            oButton.BeginGroup = True

            MenuItem = GetCommandBarPopup(Bar, "Add")
            If MenuItem Is Nothing Then
                MenuItem = Bar
                ' Add Existing is tied to CONTEXTS_SOLUTIONOPEN, unlike the New and Open buttons,
                ' which take Nothing.
                oButton = AddCommandBarButton(MenuItem, "SolutionAddExistingArduinoSketch", "Add Existing Arduino Project", "Add an existing Visual Micro sketch project to the current solution", 0, My.Resources.ProjectOpen, CONTEXTS_SOLUTIONOPEN, 0)
            Else
                oButton = AddCommandBarButton(MenuItem, "SolutionAddExistingArduinoSketch", "Arduino Project", "Add an existing Visual Micro sketch project to the current solution", 0, My.Resources.ProjectOpen, CONTEXTS_SOLUTIONOPEN, 0)
            End If
            oButton.BeginGroup = True

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the checkbox state on the thread that owns the control. Off-thread callers go through
    ''' Invoke, which blocks until the UI thread returns the value.
    ''' </summary>
    Public Shared Function readCheckboxState(ByVal varControl As CheckBox) As CheckState
        If varControl.InvokeRequired Then
            Return varControl.Invoke(New Func(Of CheckState)(Function() varControl.CheckState))
        Else
            Return varControl.CheckState
        End If
    End Function

    ''' <summary>
    ''' Same thread marshalling as readCheckboxState, for any control's Text.
    ''' </summary>
    Public Shared Function readControlText(ByVal varControl As Control) As String
        If varControl.InvokeRequired Then
            Return varControl.Invoke(New Func(Of String)(Function() varControl.Text))
        Else
            Return varControl.Text
        End If
    End Function

    ''' <summary>
    ''' While a debug listener is in debug mode, sets the serial viewer's connect/disconnect
    ''' checkbox to unchecked. Errors are ignored.
    ''' </summary>
    Friend Sub DoChangeDebugState()

        Try

            If ActiveDebugListener IsNot Nothing AndAlso ActiveDebugListener.InDebugMode Then
                ActiveDebugListener.ParentSerialViewer.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called when debugging starts; makes sure the stop button exists.
    ''' </summary>
    Friend Sub OnUIDebugStarted()
        DebugShowStopButton()
    End Sub
    ''' <summary>
    ''' No action is taken on pause.
    ''' </summary>
    Friend Sub OnUIDebugPaused()
    End Sub
    ''' <summary>
    ''' Called when debugging stops.
    ''' </summary>
    Friend Sub OnUIDebugStopped()
        DebugHideStopButton()
    End Sub

    ''' <summary>
    ''' Disables the stop button instead of removing it, so DebugShowStopButton can reuse the cached
    ''' instance.
    ''' </summary>
    Private Sub DebugHideStopButton()
        If BtnDebugActiveState Is Nothing Then Exit Sub
        Try
            BtnDebugActiveState.Enabled = False
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Falls through and returns Nothing if the toolbar cannot be found or created.
    ''' </summary>
    Private Function GetPortsToolBar() As Object
        Try
            Return GetAddInBar("ToolBarPorts", "Arduino Serial Communications")
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Gets the ports toolbar on first use, then creates the debug-state button once and caches it
    ''' in BtnDebugActiveState. It is bound to Shift+F5 in the text editor and starts a new group.
    ''' </summary>
    Private Sub DebugShowStopButton()
        Try
            If VMicroToolBarPorts Is Nothing Then VMicroToolBarPorts = GetPortsToolBar()
            If VMicroToolBarPorts Is Nothing Then Exit Sub

            TraceWrite("Adding", "Debug status button to toolbar: Ports", False)
            If BtnDebugActiveState Is Nothing Then
                Dim oButton As CommandBarButton = AddToolBarButton(VMicroToolBarPorts, "ToolsActiveDebugState", "", "Click to Stop Debugging. The hardware will continue in debug mode until you upload a release (without debugging). Open the serial monitor to resume debugging.", 2998, -1, Nothing, vsCommandStyle.vsCommandStylePict, "Text Editor::Shift+F5")
                BtnDebugActiveState = oButton
                BtnDebugActiveState.BeginGroup = True
            End If
            Dim s = BtnDebugActiveState
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the boards toolbar was empty and has just been populated. An already
    ''' populated boards toolbar, or test mode, returns False, and CreateCommandBarItemsPerm then
    ''' skips the permanent menu items. The ports toolbar reference is set on both paths.
    ''' </summary>
    Private Function SetupCustomToolBars() As Boolean
        SetupCustomToolBars = True
        VMicroToolBarBoards = GetAddInBar("ToolBarBoards", "Arduino Boards")
        ' Or does not short-circuit, but the AndAlso already keeps Controls from being read on a
        ' Nothing bar.
        If VMicroToolBarBoards IsNot Nothing AndAlso (VMicroToolBarBoards.Controls.Count > 0 Or testmode) Then
            TraceWrite("Permanent Items Setup Requested", " - Exiting setup because some controls already exist", False)
            SetupCustomToolBars = False
            VMicroToolBarPorts = GetAddInBar("ToolBarPorts", "Arduino Serial Communications")
            Exit Function
        End If

        Try
            'this ensures the comm toolbar exists after uninstall/reinstall
            VMicroToolBarPorts = GetAddInBar("ToolBarPorts", "Arduino Serial Communications")
        Catch ex As Exception
        End Try

        TraceWrite("Adding", "Toolbar and combos", False)

        ' Each control is looked up by tag first, so running setup again does not add duplicate
        ' combos or buttons.
        If VMicroToolBarBoards.FindControl(, , "ArduinoBoardsComboBox") Is Nothing Then

            VMicroToolBarBoardsCombo = AddCommandBarComboBox(VMicroToolBarBoards, "ArduinoBoardsComboBox", "Micro Boards", 260, Nothing, 0, " ", -1)
        End If
        If VMicroToolBarPorts.FindControl(, , "ArduinoSerialPortsComboBox") Is Nothing Then
            VMicroToolBarPortsCombo = AddCommandBarComboBox(VMicroToolBarPorts, "ArduinoSerialPortsComboBox", "Serial Ports", 0, Nothing, 0, " ", -1)
        End If
        If VMicroToolBarPorts.FindControl(, , "ToolsSerialMonitor2") Is Nothing Then
            Dim oButton As CommandBarButton = AddToolBarButton(VMicroToolBarPorts, "ToolsSerialMonitor2", "", "Show the serial monitor tool window", 250, -1, My.Resources.SerialMonitor, 0, "")
        End If
        Try

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Searches by tag with FindControl first, then by exact caption over the bar's top-level
    ''' controls. An empty tag or caption skips that search, and Nothing comes back when neither
    ''' matches.
    ''' </summary>
    Private Function FindControlByTagOrCaption(ByVal p As CommandBar, ByVal sTag As String, ByVal sCaption As String) As CommandBarControl
        If p Is Nothing Then Return Nothing

        Dim oButton As CommandBarControl = Nothing
        If sTag <> "" Then
            oButton = p.FindControl(, , sTag)
            If oButton IsNot Nothing Then Return oButton
        End If

        If sCaption <> "" AndAlso oButton Is Nothing Then
            For Each ctl As CommandBarControl In p.Controls
                If ctl.Caption = sCaption Then
                    Return ctl
                End If
            Next
        End If
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Loads per-project compiler flag properties into the board's vm.extra_* keys. It then merges
    ''' the preference subtree for each selected custom board menu option. Any exception ends the
    ''' copy silently, leaving the remaining keys unset.
    ''' </summary>
    Sub CopyUserSelectedBoardOptionsToBoardPrefs(ByVal oBoard As Board, ByVal oProject As Project, ByVal ps As ProgramConfiguration.ProgramSettings)
        Try
            Dim extra_flags As String = ""
            extra_flags &= GetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", oProject)
            ' Joining the project flags and the configuration flags with a space and then trimming
            ' gives, for project "-DA" and no configuration flags, "-DA " and then "-DA".
            extra_flags &= " "
            If ps IsNot Nothing Then extra_flags &= ps.GetCompileProperty("ConfigurationAdditionalCompilerFlags")
            extra_flags = extra_flags.Trim
            oBoard.put("vm.extra_flags", extra_flags)

            extra_flags = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", oProject)
            oBoard.put("vm.extra_cpp_flags", extra_flags)

            extra_flags = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", oProject)
            oBoard.put("vm.extra_c_flags", extra_flags)

            extra_flags = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", oProject)
            oBoard.put("vm.extra_c_elf_flags", extra_flags)

            extra_flags = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", oProject)
            oBoard.put("vm.extra_s_flags", extra_flags)

            extra_flags = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", oProject)
            oBoard.put("vm.extra_ar_flags", extra_flags)

            extra_flags = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", oProject)
            oBoard.put("vm.extra_eep_flags", extra_flags)

            extra_flags = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", oProject)
            oBoard.put("vm.extra_elf2hex_flags", extra_flags)

            Dim customMenus As Dictionary(Of String, String) = Nothing
            ' Without a platform or custom menus, only the flag keys are set.
            If oBoard.TargetPlatform IsNot Nothing AndAlso oBoard.TargetPlatform.CustomMenus IsNot Nothing Then
                customMenus = oBoard.TargetPlatform.CustomMenus.getValues
            End If
            If customMenus Is Nothing Then Exit Sub

            ' Board options for this board, searched by menu key and then by selection.
            Dim prefs = oBoard.TargetPlatform.CustomBoardOptions(oBoard)
            For Each kvp As KeyValuePair(Of String, String) In customMenus
                Dim sMenuKey As String = kvp.Key
                Dim sMenuValue As String = kvp.Value
                ' Menus with an empty value are skipped, and so is the "cpu" menu.
                If String.IsNullOrEmpty(sMenuValue) Or sMenuKey = "cpu" Then Continue For
                Dim sSelection As String = AppSettings.BoardCustomMenuOptionGetValue(oBoard, sMenuKey, "")
                If String.IsNullOrEmpty(sSelection) Then
                    Try
                        ' With no saved selection, the first option under the menu key is used. An
                        ' empty subtree makes First throw, and the selection then stays empty.
                        sSelection = prefs.createSubTree(sMenuKey).First.Key
                    Catch ex As Exception
                    End Try
                End If

                ' No selection and no default means this menu adds nothing to the board.
                If String.IsNullOrEmpty(sSelection) Then Continue For
                Dim tree = prefs.createSubTree(sMenuKey).createSubTree(sSelection)
                ' Every entry under the chosen menu key and option is copied onto the board's
                ' preferences.
                oBoard.putAll(tree)
            Next

        Catch ex As Exception
        End Try
    End Sub

End Class
