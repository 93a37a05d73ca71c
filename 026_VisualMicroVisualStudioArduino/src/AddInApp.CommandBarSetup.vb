' Builds and refreshes the add-in's Visual Studio menus and toolbars, and copies project and
' board-menu settings into a board's preferences. CreateCommandBarItemsPerm is the setup entry
' point: SetupCustomToolBars decides whether the boards and ports toolbars are new, and only then
' are the File, Standard and Solution menu entries added. RefreshCommandBarLibsMenu rebuilds the
' core and user library popups from the selected board's platform each time it runs. The debug
' stop button is created lazily on the ports toolbar and is disabled when debugging stops. Toolbar
' lookups go through GetAddInBar, which reuses an existing bar before creating a new one, so
' repeated setup does not duplicate bars.
Imports Microsoft.VisualStudio.CommandBars
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Drawing
Imports System.ComponentModel
Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports System.Windows.Forms
Imports processing.app
Imports processing.app.debug
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.Utils


Partial Public Class AddInApp
    Implements processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Used as the fallback board caption when the selected board cannot be read, and as the prefix
    ''' of the tools menu caption.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"

    'Object bars we can refer to by object not by name


    Public Sub RefreshCommandBarLibsMenu()
        ' Clears and refills the two library popups from the selected board's platform. It does
        ' nothing while shutting down or when no MCU application is current, so the popups keep
        ' whatever they already held.
        If IsShuttingDown Then Exit Sub
        If SketchBase.CurrentMCUApplication Is Nothing Then Exit Sub

        TraceWrite("Adding", "Creating project menu libraries for platform", False)
        TraceWrite("Adding", "Tools-and-libraries-menu-begin", False)

        Try
            Dim oMenuBarProjectAddLibCore As CommandBarPopup = Nothing
            oMenuBarProjectAddLibCore = GetMenuBarProjectAddLibCore
            ' If the core library popup cannot be found, the user library popup is not refreshed
            ' either.
            If oMenuBarProjectAddLibCore Is Nothing Then Exit Sub

            Dim i As Int32
            Dim ci As CommandBarControl
            ' Deletes from the last index down to 1 because the collection is 1-based and each
            ' deletion shifts later items down. With 3 controls it deletes 3, then 2, then 1; a
            ' forward loop would skip every other item.
            For i = oMenuBarProjectAddLibCore.Controls.Count To 1 Step -1
                ci = oMenuBarProjectAddLibCore.Controls(i)
                ci.Delete(False)
            Next
            TraceWrite("Adding", "Libraries-menu-cleared", False)


            ' Checked again after clearing, so a shutdown that starts during the clear leaves the
            ' menu empty instead of refilling it.
            If IsShuttingDown Then Exit Sub

            Dim oPlatform As MCUTargetPlatform = Nothing
            Dim oLibs As SketchLibraryList = Nothing

            Dim brdName As String = TORVEZA_AppShortTitle
            ' If reading the selected board fails on the first line, oPlatform stays Nothing and
            ' both library lists are skipped, but the popups have already been cleared. If it
            ' fails on a later line, the platform is still used.
            Try
                oPlatform = SketchEditor.SelectedBoard.TargetPlatform
                brdName = SketchEditor.SelectedBoard.Mcuapp.getCaption
                ArduinoToolsMenu.Caption = "Visual Micro (" & brdName & ")"
            Catch ex As Exception
                TraceWrite("Adding", "ToolBar-Tools-Menu-Caption-Error", False)
            End Try


            If oPlatform IsNot Nothing Then
                Try

                    TraceWrite("Task", "libs-get-for-ide", False)
                    oLibs = oPlatform.getIDELibs
                    Dim oi As KeyValuePair(Of String, SketchLibrary)
                    Dim osm As SketchLibrary
                    For Each oi In oLibs
                        osm = oi.Value
                        Try
                            ' Libraries without headers are left out, and so is the library named
                            ' VM_DBG.
                            If osm.HeaderCount = 0 Then Continue For
                            If osm.getName = "VM_DBG" Then Continue For
                            Dim d As DirectoryInfo = osm.getFolder
                            If d.Exists Then
                                TraceWrite("Adding", "Lib-core: " & osm.getName, False)
                                ' The tag is built from the folder name, and the folder's full
                                ' path is passed as the button's description. A failure on one
                                ' library is swallowed by the inner Catch, so the rest of the list
                                ' is still added.
                                AddCommandBarButton(oMenuBarProjectAddLibCore, "LibFolder_" & MakeMacroFriendlyBoardName(d.Name), osm.getCaption, osm.getFolder.FullName, -1, Nothing, Nothing, 0)
                            Else
                                TraceWrite("NOT FOUND", "Lib-not-found-error: " & d.FullName & " (" & osm.getName & ")", False)
                            End If

                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                    TraceWrite("Error", "Lib-core-error" & vbCrLf & ex.ToString, False)
                End Try
            End If

            TraceWrite("Adding", "Lib-user-begin", False)
            ' The same variable is reused for the user library popup. If that popup is missing,
            ' the method exits after the core popup has already been rebuilt.
            oMenuBarProjectAddLibCore = GetMenuBarProjectAddLibUser
            If oMenuBarProjectAddLibCore Is Nothing Then Exit Sub



            For i = oMenuBarProjectAddLibCore.Controls.Count To 1 Step -1
                ci = oMenuBarProjectAddLibCore.Controls(i)
                ci.Delete(False)
            Next

            TraceWrite("Adding", "Lib-user-cleared", False)
            If IsShuttingDown Then Exit Sub


            If oPlatform IsNot Nothing Then
                Try
                    TraceWrite("Task", "libs-get-for-user", False)
                    oLibs = oPlatform.getUserLibs
                    Dim oi As KeyValuePair(Of String, SketchLibrary)
                    For Each oi In oLibs
                        Dim osm As SketchLibrary = oi.Value
                        ' Unlike the core list, the user list filters only on header count and has
                        ' no exclusion by library name.
                        If osm.HeaderCount <> 0 Then
                            Try
                                Dim f As DirectoryInfo = osm.getFolder
                                If f.Exists Then
                                    TraceWrite("Adding", "Lib-user: " & osm.getName, False)
                                    ' The LibFolderUser_ prefix keeps user library tags separate
                                    ' from core ones, even when a folder name appears in both
                                    ' lists.
                                    AddCommandBarButton(oMenuBarProjectAddLibCore, "LibFolderUser_" & MakeMacroFriendlyBoardName(f.Name), osm.getCaption, osm.getFolder.FullName, -1, Nothing, Nothing, 0)
                                Else
                                    TraceWrite("NOT FOUND", "Lib-user-no-exist: " & osm.getName, False)
                                End If
                            Catch ex As Exception
                                TraceWrite("Error", "Lib-user-unknown: " & osm.getName, False)
                            End Try
                        End If
                    Next
                Catch
                End Try
            End If
            ' A successful run leaves here, so the trace line after the Catch is written only
            ' after an exception has been logged.
            Exit Sub
        Catch ex As Exception
            TraceWrite("Error", "Library names to UI" & vbCrLf & ex.ToString, False)
        End Try

        TraceWrite("End", "Libraries names to UI", False)
    End Sub


    Public Function GetSolutionPlatform() As String
        ' Returns a fixed placeholder name when no solution is loaded. Otherwise it returns the
        ' active solution configuration's name.
        If AppObject.Solution Is Nothing Then Return "Unknown_Configuration_Name"
        Return AppObject.Solution.SolutionBuild.ActiveConfiguration.Name
    End Function
    Public Function GetProjectPlatform(oProject As EnvDTE.Project) As String
        ' Returns an empty string when no project is given.
        If Not oProject Is Nothing Then
            Return oProject.ConfigurationManager.ActiveConfiguration.ConfigurationName
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Takes a late-bound object and writes each child control's caption and runtime type,
    ''' tab-separated and one per line, to the status message.
    ''' </summary>
    Private Sub debugPrintControlNames(o)
        Dim l As New List(Of String)

        For Each b As CommandBarControl In o.Controls
            l.Add(b.Caption & vbTab & b.GetType.ToString)
        Next
        statusMessage(Join(l.ToArray, Environment.NewLine))
    End Sub


    ''' <summary>
    ''' Adds the File, Standard and Solution menu entries only when SetupCustomToolBars reports that
    ''' the boards toolbar was empty. If the toolbars already held controls, only the toolbar fields
    ''' are set.
    ''' </summary>
    Public Function CreateCommandBarItemsPerm() As Boolean 'Setup command bars and buttons into VS
        TraceWrite("CreateCommandBarItemsPerm", "Begin AddinVer=" & AppSettings.AppVersion, False)
        Dim m_commands As Commands2
        Try
            m_commands = _applicationObject.Commands


            If SetupCustomToolBars() Then

                SetupStandardBarMenuAddItem()

                UICreateFileMenu()
                UICreateStandardNewProjectMenu()

                Try
                    ' just in case they don't have addministrator rights for a vshive in the registry this will raise an error if not supported
                    Dim oCBIDE As CommandBar = _applicationObject.CommandBars.Item("Solution")
                    ' Adds to the Add popup of the Solution context bar. Failures here are logged
                    ' and do not stop the rest of setup.
                    Dim oCBIDEPU As CommandBarPopup = GetCommandBarPopup(oCBIDE, "Add")
                    Dim tbb As CommandBarButton = AddCommandBarButton(oCBIDEPU, "FileAddExistingArduinoSketch", "Add Existing Arduino Project", "Add an existing sketch project", 0, My.Resources.ProjectOpen, Nothing, 0)
                    tbb.BeginGroup = True
                Catch ex As Exception
                    TraceWrite("*CreateCommandBarItemsPerm", "Unable to append Solution>Add", False)
                End Try

            End If
        Catch ex As Exception
            TraceWrite("*CreateCommandBarItemsPerm", "Unable to add permanent items" & vbCrLf & ex.Message, False)
            ' Any other setup error is shown to the user in a message box rather than being thrown
            ' to the host.
            MsgBox("There was an error during setup of the Visual Micro Arduino Addin" & vbCrLf & vbCrLf & ex.Message)
        End Try
        ' Both tracking tables are replaced after setup, whether or not setup succeeded.
        ControlsCreated = New Hashtable
        CommandsCreated = New Hashtable
        TraceWrite("CreateCommandBarItemsPerm", "End", False)
    End Function

    ''' <summary>
    ''' Looks the bar up by its root-class-prefixed name and caption. For the boards and serial bars
    ''' it then tries the older "Visual Micro" captions. A bar that is found has its Name set to the
    ''' caption. Otherwise a new toolbar is created on row 3, with the prefixed name as Name and the
    ''' caption as NameLocal.
    ''' </summary>
    Private Function GetAddInBar(bName As String, bCaption As String) As CommandBar
        GetAddInBar = GetKnownCommandBar(ApplicationRootClass & bName, bCaption)

        If bCaption = "Arduino Boards" And GetAddInBar Is Nothing Then
            GetAddInBar = GetKnownCommandBar(ApplicationRootClass & bName, "Visual Micro Boards")
        End If
        If bCaption = "Arduino Serial Communications" And GetAddInBar Is Nothing Then
            GetAddInBar = GetKnownCommandBar(ApplicationRootClass & bName, "Visual Micro Serial Communications")
        End If
        If GetAddInBar IsNot Nothing Then
            GetAddInBar.Name = bCaption
        Else
            TraceWrite("Create tool bar", "Begin: " & bCaption, False)
            ' Creates a toolbar-type bar at position 1 through the add-in's Commands object.
            GetAddInBar = Commands.AddCommandBar(ApplicationRootClass & bName, EnvDTE.vsCommandBarType.vsCommandBarTypeToolbar, Nothing, 1)
            GetAddInBar.Name = ApplicationRootClass & bName
            GetAddInBar.RowIndex = 3
            GetAddInBar.NameLocal = bCaption
            TraceWrite("Create tool bar", "End", False)
        End If
    End Function

    Private Sub UICreateStandardNewProjectMenu()
        Try
            ' If the Standard bar is missing, a message is shown but the next calls still run. Any
            ' exception they raise is swallowed by the empty Catch.
            Dim commandbar As CommandBar = GetCommandBar("Standard", "")
            If commandbar Is Nothing Then appMessage("Tool bar not found: Standard")
            Dim cbc As CommandBarControl = GetCommandBarPopup(commandbar, "New Project")
            ' Passes CONTEXTS_NONE as the context, where the File menu buttons pass Nothing or
            ' CONTEXTS_SOLUTIONOPEN.
            Dim toBtn As CommandBarButton = AddCommandBarButton(cbc, "StandardNewArduinoSketch", "New Arduino Project", "Create a new arduino sketch project", 0, My.Resources.ProjectNew, CONTEXTS_NONE, 0)
            toBtn.BeginGroup = True
        Catch ex As Exception
        End Try
    End Sub


    Private Sub UICreateRecentArduinoProjectsMRU()
        'Creates a file MRU within the IDE arduino menu
        Try
            ' Finds the recent-projects popup under File > Open by its tag and keeps it in
            ' SketchFileOpenMRUMenu.
            Dim fileMenuCmd As CommandBarPopup = GetCommandBarPopup(MenuBar, "File")
            Dim fileMenuOpenMenu As CommandBarPopup = GetCommandBarPopup(fileMenuCmd, "Open")
            SketchFileOpenMRUMenu = GetCommandBarPopup(fileMenuOpenMenu, "RecentSketchProjectsMRU")
            ' The popup is created only when absent, so repeated calls do not add duplicates.
            If SketchFileOpenMRUMenu Is Nothing Then
                SketchFileOpenMRUMenu = AddCommandBarPopup(fileMenuOpenMenu.CommandBar, "RecentSketchProjectsMRU", "Recent Arduino Projects", "Open a recent sketch project", 0, Nothing, Nothing, 1, True)
                SketchFileOpenMRUMenu.BeginGroup = True
            End If
        Catch ex As Exception
            MsgBox("Visual Micro was unable to create sketch mru list UI" & vbCrLf & ex.Message)
        End Try
    End Sub


    Private Sub UICreateFileMenu()
        Try
            Dim toBtn As CommandBarButton
            ' For each of the New, Open and Add submenus: if the submenu is missing, the button
            ' goes straight onto File with a full caption such as "New Arduino Project". If the
            ' submenu exists, the shorter caption "Arduino Project" is used, because the submenu
            ' already supplies the verb.
            Dim fileMenuCmd As CommandBarPopup = GetCommandBarPopup(MenuBar, "File")
            Dim fileMenuNewMenu As CommandBarPopup = GetCommandBarPopup(fileMenuCmd, "New")
            Dim fileMenuOpenMenu As CommandBarPopup
            Dim solutionMenuAdd As CommandBarPopup
            If fileMenuNewMenu Is Nothing Then
                fileMenuNewMenu = fileMenuCmd
                toBtn = AddCommandBarButton(fileMenuNewMenu, "SolutionNewArduinoSketch", "New Arduino Project", "Create a new Visual Micro sketch project", 0, My.Resources.ProjectNew, Nothing, 0)
            Else
                toBtn = AddCommandBarButton(fileMenuNewMenu, "SolutionNewArduinoSketch", "Arduino Project", "Create a new Visual Micro sketch project", 0, My.Resources.ProjectNew, Nothing, 0)
            End If
            toBtn.BeginGroup = True

            fileMenuOpenMenu = GetCommandBarPopup(fileMenuCmd, "Open")
            If fileMenuOpenMenu Is Nothing Then
                fileMenuOpenMenu = fileMenuCmd
                toBtn = AddCommandBarButton(fileMenuOpenMenu, "SolutionOpenArduinoSketch", "Open Arduino Project", "Open an existing Visual Micro sketch project, alternatively you can use File.Open", 0, My.Resources.ProjectOpen, Nothing, 0)
            Else
                toBtn = AddCommandBarButton(fileMenuOpenMenu, "SolutionOpenArduinoSketch", "Arduino Project", "Open an existing Visual Micro sketch project, alternatively you can use File.Open", 0, My.Resources.ProjectOpen, Nothing, 0)
            End If
            toBtn.BeginGroup = True

            solutionMenuAdd = GetCommandBarPopup(fileMenuCmd, "Add")
            If solutionMenuAdd Is Nothing Then
                solutionMenuAdd = fileMenuCmd
                ' Both Add buttons pass CONTEXTS_SOLUTIONOPEN as their context, unlike the New and
                ' Open buttons, which pass Nothing.
                toBtn = AddCommandBarButton(solutionMenuAdd, "SolutionAddExistingArduinoSketch", "Add Existing Arduino Project", "Add an existing Visual Micro sketch project to the current solution", 0, My.Resources.ProjectOpen, CONTEXTS_SOLUTIONOPEN, 0)
            Else
                toBtn = AddCommandBarButton(solutionMenuAdd, "SolutionAddExistingArduinoSketch", "Arduino Project", "Add an existing Visual Micro sketch project to the current solution", 0, My.Resources.ProjectOpen, CONTEXTS_SOLUTIONOPEN, 0)
            End If
            toBtn.BeginGroup = True

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' When called from a worker thread, it re-runs itself on the control's UI thread through
    ''' Invoke. It maps Checked to Checked or Unchecked, so Indeterminate is never returned.
    ''' </summary>
    Public Shared Function readCheckboxState(varControl As CheckBox) As CheckState
        If varControl.InvokeRequired Then
            Return varControl.Invoke(Function() readCheckboxState(varControl))
        End If
        Return If(varControl.Checked, CheckState.Checked, CheckState.Unchecked)
    End Function
    ''' <summary>
    ''' Reads Text on the control's UI thread, marshalling through Invoke in the same way as
    ''' readCheckboxState.
    ''' </summary>
    Public Shared Function readControlText(varControl As Control) As String
        If varControl.InvokeRequired Then
            Return varControl.Invoke(Function() readControlText(varControl))
        End If
        Return varControl.Text
    End Function

    ''' <summary>
    ''' When a listener exists and is in debug mode, it unchecks the connect/disconnect checkbox
    ''' through the listener's parent serial viewer. Errors are ignored.
    ''' </summary>
    Friend Sub DoChangeDebugState()
        Try
            If Not ActiveDebugListener Is Nothing Then
                If ActiveDebugListener.InDebugMode Then
                    ActiveDebugListener.ParentSerialViewer.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Debug state changes reach the UI only through these handlers. A pause changes nothing.
    ''' </summary>
    Friend Sub OnUIDebugStarted()
        DebugShowStopButton()
    End Sub

    Friend Sub OnUIDebugPaused()
    End Sub

    Friend Sub OnUIDebugStopped()
        DebugHideStopButton()
    End Sub

    ''' <summary>
    ''' Disables the button but keeps the instance, so DebugShowStopButton finds it and does not
    ''' create it again.
    ''' </summary>
    Private Sub DebugHideStopButton()
        If BtnDebugActiveState Is Nothing Then
            Exit Sub
        End If
        Try
            BtnDebugActiveState.Enabled = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the ports toolbar cannot be found or created.
    ''' </summary>
    Private Function GetPortsToolBar() As Object
        Try
            Return GetAddInBar("ToolBarPorts", "Arduino Serial Communications")
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Sub DebugShowStopButton()
        Try
            ' Fetches the ports toolbar on first use. Without it, no button is added.
            If TorveZaToolBarPorts Is Nothing Then TorveZaToolBarPorts = GetPortsToolBar()
            If TorveZaToolBarPorts Is Nothing Then Exit Sub
            TraceWrite("Adding", "Debug status button to toolbar: Ports", False)
            If BtnDebugActiveState Is Nothing Then
                ' Created once and cached in BtnDebugActiveState. It uses face id 2998 in picture
                ' style and the Text Editor Shift+F5 key binding.
                Dim tb = AddToolBarButton(TorveZaToolBarPorts, "ToolsActiveDebugState", "", "Click to Stop Debugging. The hardware will continue in debug mode until you upload a release (without debugging). Open the serial monitor to resume debugging.", 2998, -1, Nothing, vsCommandStyle.vsCommandStylePict, "Text Editor::Shift+F5")
                BtnDebugActiveState = tb
                BtnDebugActiveState.BeginGroup = True
            End If
            Dim dummy = BtnDebugActiveState
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when the boards toolbar was just created or is empty, which tells the caller to
    ''' add the menu entries. If the bar already has controls, or testmode is set, it returns False.
    ''' In that case it still fetches the ports toolbar so the field is set. For example, a boards
    ''' bar that already holds 2 controls gives False.
    ''' </summary>
    Private Function SetupCustomToolBars() As Boolean
        SetupCustomToolBars = True
        TorveZaToolBarBoards = GetAddInBar("ToolBarBoards", "Arduino Boards")
        If TorveZaToolBarBoards IsNot Nothing AndAlso (TorveZaToolBarBoards.Controls.Count > 0 Or testmode) Then 'we are done since the upgrade has already occored.
            TraceWrite("Permanent Items Setup Requested", " - Exiting setup because some controls already exist", False)
            SetupCustomToolBars = False
            TorveZaToolBarPorts = GetAddInBar("ToolBarPorts", "Arduino Serial Communications")
            Exit Function
        End If


        TorveZaToolBarPorts = GetAddInBar("ToolBarPorts", "Arduino Serial Communications")

        TraceWrite("Adding", "Toolbar and combos", False)


        ' Each control is added only if no control with its tag exists yet. The boards combo is
        ' 260 wide; the ports combo passes 0.
        If TorveZaToolBarBoards.FindControl(, , "ArduinoBoardsComboBox") Is Nothing Then
            TorveZaToolBarBoardsCombo = AddCommandBarComboBox(TorveZaToolBarBoards, "ArduinoBoardsComboBox", "Micro Boards", 260, Nothing, 0, " ", -1)
        End If

        If TorveZaToolBarPorts.FindControl(, , "ArduinoSerialPortsComboBox") Is Nothing Then
            TorveZaToolBarPortsCombo = AddCommandBarComboBox(TorveZaToolBarPorts, "ArduinoSerialPortsComboBox", "Serial Ports", 0, Nothing, 0, " ", -1)
        End If

        If TorveZaToolBarPorts.FindControl(, , "ToolsSerialMonitor2") Is Nothing Then
            Dim toBtn = AddToolBarButton(TorveZaToolBarPorts, "ToolsSerialMonitor2", "", "Show the serial monitor tool window", 250, -1, My.Resources.SerialMonitor, 0, "")
        End If

        ' Runs on every full setup to remove the outdated hardware options toolbar when the UI
        ' version changes.
        GetBoardOptionsBar()

        Try
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Searches by tag with FindControl first. If nothing is found, it looks for an exact caption
    ''' match among the bar's direct controls. An empty tag or caption skips that search, and a
    ''' Nothing bar gives Nothing.
    ''' </summary>
    Private Function FindControlByTagOrCaption(p As CommandBar, sTag As String, sCaption As String) As CommandBarControl
        If p Is Nothing Then Return Nothing
        FindControlByTagOrCaption = Nothing
        If Not (sTag = "") Then
            FindControlByTagOrCaption = p.FindControl(Missing.Value, Missing.Value, sTag)
            If Not FindControlByTagOrCaption Is Nothing Then Exit Function
        End If

        If Not (sCaption = "") Then
            If FindControlByTagOrCaption Is Nothing Then
                For Each p2 As CommandBarControl In p.Controls
                    If p2.Caption = sCaption Then
                        Return p2
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function

#Region "Toolbar: Boards Options "

    Private Sub GetBoardOptionsBar()
        Try
            ' When the stored UI version is lower than AppVersion + AppMinorVersion, the old
            ' hardware options toolbar is deleted if it exists.
            If AppSettings.UIVer < AppSettings.AppVersion + AppSettings.AppMinorVersion Then
                Dim cb As CommandBar = GetKnownCommandBar(ApplicationRootClass & "ToolBarHardwareOptions", "Arduino Current Board Options")
                If cb IsNot Nothing Then cb.Delete()
            End If
            ' The version is recorded even when no bar was found, so the deletion is tried only
            ' once per version.
            AppSettings.UIVer = AppSettings.AppVersion + AppSettings.AppMinorVersion
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Writes the project's extra compiler flag properties into the board as vm.extra_* keys. It
    ''' then merges in the preferences for each selected custom board menu option.
    ''' </summary>
    Public Sub CopyUserSelectedBoardOptionsToBoardPrefs(oBoard As Board, oProject As EnvDTE.Project, ps As ProgramConfiguration.ProgramSettings)
        Dim o As String

        o = ""
        ' vm.extra_flags joins the project property and the configuration's
        ' ConfigurationAdditionalCompilerFlags with a space, then trims. For example, "-DA" with
        ' an empty configuration value gives "-DA " and then "-DA". When ps is Nothing, only the
        ' project flags are used.
        o &= GetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", oProject)
        o &= " " & If(ps Is Nothing, "", ps.GetCompileProperty("ConfigurationAdditionalCompilerFlags"))
        o = o.Trim
        oBoard.put("vm.extra_flags", o)

        ' The remaining flag keys are copied one-to-one from project properties without trimming.
        o = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", oProject)
        oBoard.put("vm.extra_cpp_flags", o)

        o = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", oProject)
        oBoard.put("vm.extra_c_flags", o)

        o = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", oProject)
        oBoard.put("vm.extra_c_elf_flags", o)

        o = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", oProject)
        oBoard.put("vm.extra_s_flags", o)

        o = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", oProject)
        oBoard.put("vm.extra_ar_flags", o)

        o = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", oProject)
        oBoard.put("vm.extra_eep_flags", o)

        o = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", oProject)
        oBoard.put("vm.extra_elf2hex_flags", o)

        Dim kv As Dictionary(Of String, String)
        kv = Nothing
        ' Exits when the platform or its custom menus are missing. The flag keys written above
        ' remain set.
        If Not oBoard.TargetPlatform Is Nothing AndAlso Not oBoard.TargetPlatform.CustomMenus Is Nothing Then
            kv = oBoard.TargetPlatform.CustomMenus.getValues
        End If
        If kv Is Nothing Then Exit Sub

        'need to put the vars into the builder in a namespaced addition...
        Dim maps As MCUPreferencesMap = oBoard.TargetPlatform.CustomBoardOptions(oBoard)

        For Each SourceBoardOptionKey As KeyValuePair(Of String, String) In kv
            Dim v_existing As String, k As String
            Dim v_new As Object
            Dim locboardfile As MCUPreferencesMap
            k = SourceBoardOptionKey.Key
            v_existing = SourceBoardOptionKey.Value
            ' Menus whose current value is empty are skipped, and so is the cpu menu.
            If (String.IsNullOrEmpty(v_existing)) Or k = "cpu" Then Continue For
            v_new = AppSettings.BoardCustomMenuOptionGetValue(oBoard, k, "")

            ' With no saved choice, it falls back to the first option under that menu. If that
            ' lookup throws, for example on an empty subtree, the error is swallowed and the menu
            ' is skipped below.
            If String.IsNullOrEmpty(v_new) Then
                Try
                    v_new = maps.createSubTree(k).First.Key
                Catch ex As Exception
                End Try
            End If
            If String.IsNullOrEmpty(v_new) Then Continue For

            ' Selects the option's subtree, such as menu "speed" option "fast" giving speed.fast,
            ' and merges all its entries into the board's preferences.
            locboardfile = maps.createSubTree(k).createSubTree(CStr(v_new))
            oBoard.putAll(locboardfile)
        Next
    End Sub

#End Region
End Class
