' Builds the add-in's Visual Studio command bar interface: a popup under Tools holding boards,
' serial port, programmer and maintenance entries, extra items on the Debug and Project menus, and
' a custom boards toolbar. CreateCommandBarItems is the entry point. It adds the Debug and Project
' menu items first, then finds the main menu bar and its Tools popup, builds the Arduino tools
' popups and buttons, refills the programmer list from the selected board, repairs toolbar tags,
' and finally refreshes the board, serial port and library lists. It checks IsShuttingDown between
' most steps and stops early if it is set. Fields such as MenuBar, ToolsMenu and
' ArduinoToolsProgrammersMenu are assigned here for use by other members. Controls are found again
' later by Tag through FindControl, so the tag strings used here must match those lookups.
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE80
Imports processing.app
Imports processing.app.debug
Imports Visual.Micro.Utils

Partial Public Class AddInApp
    Implements processing.app.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Returns True only when every step completes. Any Exit Function returns the Boolean default
    ''' False, and in that case _UIIsSet is not set. Exceptions outside the local Try blocks, such
    ''' as one from the Programmers popup, propagate to the caller.
    ''' </summary>
    Public Function CreateCommandBarItems() As Boolean

        TraceWrite("CreateCommandBarItems", "Begin AddinVer=" & Me.AppSettings.AppVersion)
        Dim dteCommands As Commands2 = _applicationObject.Commands

        Dim aControl As CommandBarButton = Nothing
        Dim aPopup As CommandBarPopup = Nothing
        ' Selects the last used application before any menus are built, so later board and
        ' programmer lookups see it. A failure is ignored so that menu creation still proceeds.
        Try
            processing.app.SketchBase.setCurrentMcuApp(Me.AppSettings.LastApplicationName)
        Catch oex As Exception
        End Try
        ' Debug menu errors are swallowed here and also inside SetupMenuBarDebug, so a missing
        ' Debug menu never stops the rest of the UI.
        Try
            SetupMenuBarDebug()
            If IsShuttingDown Then Exit Function
        Catch ex As Exception
        End Try

        ' The Project menu popups are added before the plain Project buttons. A failure shows a
        ' message box but does not abort the method.
        Try
            SetupMenuBarProjectTemp()
            If IsShuttingDown Then Exit Function
            SetupMenuBarProject()
            If IsShuttingDown Then Exit Function
        Catch ox As Exception
            MsgBox("Create project bar objects: " & ox.Message)
        End Try

        ' Assigns the shared MenuBar field, which GetMenuBar, MenuBarDebug and MenuBarProject read
        ' through GetCommandBarPopup.
        MenuBar = GetCommandBar("MenuBar", "")

        If IsShuttingDown Then Exit Function

        TraceWrite("Get Bar", "Tools")

        ToolsMenu = GetCommandBarPopup(MenuBar, "Tools")
        If IsShuttingDown Then Exit Function

        TraceWrite("Create Bar", "Tools>Arduino")
        ' Every Tools item below is added to this popup, so it is created first and checked for
        ' Nothing straight away.
        ArduinoToolsMenu = AddCommandBarPopup(ToolsMenu, "ArduinoTools", TORVEZA_AppShortTitle, "visual micro add-in tools menu", 0, Nothing, Nothing, 1, True)
        ' Without the tools popup nothing else can be attached, so the user is told and the method
        ' returns False.
        If ArduinoToolsMenu Is Nothing Then
            TraceWrite("Created Bar", "ERROR Unable to find Arduino Tools menu")
            MsgBox("Error: Unable to find arduino tools menu")
            Exit Function
        End If

        'don't add anything else to menu if we are shutting down! Otherwise IDE may crash.
        If IsShuttingDown Then Exit Function

        ' A failure creating the Boards popup is traced and ends the method, so none of the later
        ' Tools items are created.
        Try
            ArduinoBoardsMenu = AddCommandBarPopup(ArduinoToolsMenu, "AddInBoards", "Boards", "from Boards.txt or vmboards.txt", 0, Nothing, Nothing, 1, True)
        Catch ex As Exception
            TraceWrite("Create Boards Menu", ex.ToString)
            Exit Function
        End Try

        If IsShuttingDown Then Exit Function

        Try
            TraceWrite("Adding", "Tools>Ports")
            ' BeginGroup draws a separator above the Serial Port popup. The Serial Monitor button
            ' is added in the same Try, so it is skipped if the popup fails.
            ArduinoSerialPortMenu = AddCommandBarPopup(ArduinoToolsMenu, "AddInPorts", "Serial Port", "Serial ports", 0, Nothing, Nothing, 2, True)
            ArduinoSerialPortMenu.BeginGroup = True
            aControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsSerialMonitor", "Serial Monitor", "Show the serial monitor tool window for the currently selected upload port", 0, My.Resources.SerialMonitor, Nothing, 0)
        Catch ex As Exception
            TraceWrite("Create Serial Ports Menu", ex.ToString)
            Exit Function
        End Try

        If IsShuttingDown Then Exit Function

        Try
            TraceWrite("Adding", "Tools>Other Ports")
            ArduinoOtherSerialPortMenu = AddCommandBarPopup(ArduinoToolsMenu, "AddInOtherPorts", "Other Serial Ports", "Monitor other serial ports", 0, Nothing, Nothing, 4, True)
            ArduinoOtherSerialPortMenu.BeginGroup = True
        Catch ex As Exception
            TraceWrite("Create Other Serial Ports Menu", ex.ToString)
            Exit Function
        End Try

        If IsShuttingDown Then Exit Function

        ' The popup is stored in ArduinoToolsProgrammersMenu so that AddProgramerToggleList can
        ' clear and refill it. This call is not wrapped in a Try.
        aPopup = AddCommandBarPopup(ArduinoToolsMenu, "ToolsProgrammerList", "Programmers", "Programmers can be used to upload or to burn a new bootloader", 0, Nothing, Nothing, 5, True)
        ArduinoToolsProgrammersMenu = aPopup
        aPopup.BeginGroup = True
        If IsShuttingDown Then Exit Function

        aControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsSetUploadUsingProgrammer", "Upload Using Programmer", "Override the upload method from serial to programmer. Do not tick this menu item unless you have a hardware programer (not usb). To upload normally press F5, or click any of the Visual Studio 'Debug, Start' options", 0, Nothing, Nothing, 0)
        If IsShuttingDown Then Exit Function
        ' A face id of -1 is passed together with a resource picture. Other buttons use built-in
        ' face ids such as 642 or 49 with no picture.
        aControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsBurnBootloader", "Burn Bootloader", "Burn bootloader", -1, My.Resources.Burn, Nothing, 0)
        aControl.BeginGroup = True
        If IsShuttingDown Then Exit Function
        aControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsReloadCurrentCore", "Reload Tool Chains", "Re-read all ide toolchains and core resources that are used during the build process (examples: applications, boards and libraries)", 642, Nothing, Nothing, 0)
        aControl.BeginGroup = True
        If IsShuttingDown Then Exit Function
        aControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsResetUI", "Reset User Interface", "If any Visual Micro menu items or tool bar controls are missing then use this option to perform a reset. This will only Visual Micro user interface elements and does not affect other Visual Studio commands.", -1, Nothing, Nothing, 0)
        If IsShuttingDown Then Exit Function

        aControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsPlatformExplorer", "Platform Explorer", "View help for the installed Visual Micro platforms", 49, Nothing, Nothing, 0)
        aControl.BeginGroup = True
        If IsShuttingDown Then Exit Function

        ' The upgrade item is added only when the debug tool is disabled and the user has not
        ' opted out through StopTryingToSellMeStuff.
        If Not DebugToolEnabled And Not AppSettings.StopTryingToSellMeStuff Then
            aControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsBUYUpgrade", "Try, Buy Or Activate The Full Version", "Try buy or activate the debugger and productivity pack. Includes faster compile times, arduino debugger, custom ide configuration and much more", 23, Nothing, Nothing, 0)
            aControl.BeginGroup = True
            If IsShuttingDown Then Exit Function
        End If

        Try
        Catch
        End Try

        ' Programmer list errors are ignored, leaving the Programmers popup as it was.
        Try
            AddProgramerToggleList()
        Catch
        End Try

        ' Lets the UI process pending work, then fetches the custom toolbar objects before
        ' TorveZaToolBarBoards is read below.
        UIYield()
        GetCustomToolBarObjects()
        If IsShuttingDown Then Exit Function

        ' Repairs the boards toolbar. Untagged controls get a tag chosen from their caption, and
        ' then any required control whose tag is still absent is recreated. For example, an
        ' untagged "Micro Apps" combo is tagged MicroAppsComboBox, so only the Help button is
        ' added if no PlatformExplorer tag exists.
        If TorveZaToolBarBoards IsNot Nothing Then
            Dim bar As CommandBar = TorveZaToolBarBoards
            Dim ctlount As Integer = bar.Controls.Count
            Dim tlist As New List(Of String)
            Dim cnames As New List(Of String)
            If ctlount > 0 Then
                ' Controls are indexed from 1. The scan runs from the last control to the first.
                For i As Integer = ctlount To 1 Step -1
                    ' Each control has its own Try, so one failing control does not stop the scan.
                    ' Its tag is then missing from tlist, which can cause its item to be added
                    ' again.
                    Try
                        Dim ctl As CommandBarControl = bar.Controls(i)
                        cnames.Add(ctl.Caption)
                        If ctl.Tag = "" Then
                            Select Case ctl.Caption
                                Case "Micro Apps"
                                    ctl.Tag = "MicroAppsComboBox"
                                Case "Micro Boards"
                                    ' "Micro Boards" deliberately keeps an empty tag, so it never
                                    ' matches either required tag.
                                    ctl.Tag = ""
                                Case "Help"
                                    ctl.Tag = "PlatformExplorer"
                            End Select
                        End If
                        tlist.Add(ctl.Tag)
                    Catch ex As Exception
                    End Try
                Next
            End If

            If Not tlist.Contains("MicroAppsComboBox") Then
                Dim aMicroAppsComboBox As CommandBarComboBox = AddCommandBarComboBox(TorveZaToolBarBoards, "MicroAppsComboBox", "Micro Apps", 150, Nothing, 0, " ", 1)
            End If
            If Not tlist.Contains("PlatformExplorer") Then
                Dim help As CommandBarButton = AddToolBarButton(TorveZaToolBarBoards, "PlatformExplorer", "Help", "View help for the current Visual Micro platform", 49, -1, Nothing, EnvDTE80.vsCommandStyle.vsCommandStylePict)
            End If
        End If
        ' Board, serial port and library lists are refreshed even when the toolbar was not found.
        RefreshCommandBarBoards()

        TraceWrite("Adding", "UI Menu-SerialPort-Items")
        AddSerialPortsList()

        If IsShuttingDown Then Exit Function

        RefreshCommandBarLibsMenu()

        If IsShuttingDown Then Exit Function

        ' Marks the UI as built only after every step has run without a shutdown exit.
        _UIIsSet = True
        Return True
    End Function

    ''' <summary>
    ''' Does nothing unless the platform explorer control has been created. Otherwise it asks that
    ''' control to refresh.
    ''' </summary>
    Private Sub RefreshMicroPlatformExplorerIfOpen()
        If _PlatformExplorerUserControl Is Nothing Then Exit Sub
        _PlatformExplorerUserControl.RequestRefreshPlatform()
    End Sub


    ''' <summary>
    ''' Replaces each "-" with "_DASH_", so "uno-r3" becomes "uno_DASH_r3".
    ''' RevertMacroFriendlyBoardName undoes this, but a name that already contains "_DASH_" would
    ''' come back with dashes.
    ''' </summary>
    Private Function MakeMacroFriendlyBoardName(ByVal bname As String) As String
        Return bname.Replace("-", "_DASH_")
    End Function
    Private Function RevertMacroFriendlyBoardName(ByVal bname As String) As String
        Return bname.Replace("_DASH_", "-")
    End Function

    ''' <summary>
    ''' Rebuilds the Programmers popup from the selected board's platform. It exits quietly if there
    ''' is no sketch editor, no selected board or no popup.
    ''' </summary>
    Private Sub AddProgramerToggleList()
        Dim pdictionary As Dictionary(Of String, MCUPreferencesMap)
        Dim aBar As CommandBarPopup
        Try
            If SketchEditor Is Nothing Then Exit Sub
            If SketchEditor.SelectedBoard Is Nothing Then Exit Sub
            If ArduinoToolsProgrammersMenu Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        aBar = ArduinoToolsProgrammersMenu
        ' This line is outside the guard Try, so a failure reading TargetPlatform propagates to
        ' the caller. CreateCommandBarItems catches it.
        pdictionary = SketchEditor.SelectedBoard.TargetPlatform.Programmers

        ' Deletes existing entries from last to first so the 1-based indexes stay valid while
        ' items are removed.
        For i As Integer = aBar.Controls.Count To 1 Step -1
            Dim acontrol As CommandBarControl = aBar.Controls(i)
            acontrol.Delete()
        Next
        Dim ctl As CommandBarButton
        ' Each programmer key becomes one button. The key is stored in Parameter and in the tag
        ' "ToolsProgrammer_" plus the key, and the caption and tooltip both come from the "name"
        ' preference. A shutdown mid-loop leaves a partial list.
        For Each rsk As String In pdictionary.Keys
            If IsShuttingDown Then Exit Sub
            Dim aPreferencesMap As MCUPreferencesMap = pdictionary(rsk)
            Dim Caption As String = aPreferencesMap.get("name")
            ctl = AddCommandBarButton(aBar, "ToolsProgrammer_" & rsk, Caption, Caption, 0, Nothing, Nothing, 0)
            ctl.Parameter = rsk
            ctl.Tag = "ToolsProgrammer_" & rsk
        Next
    End Sub

    ''' <summary>
    ''' Looks the control up by name in ControlsCreated. It returns Nothing for an unregistered
    ''' name; otherwise it sets Enabled and returns the control.
    ''' </summary>
    Private Function SetCreatedControlState(ByVal ctlName As String, ByVal ctlState As Boolean) As CommandBarControl
        If Not ControlsCreated.ContainsKey(ctlName) Then Return Nothing
        Dim ctl As CommandBarControl = ControlsCreated.Item(ctlName)
        ctl.Enabled = ctlState
        Return ctl
    End Function
    ''' <summary>
    ''' Same lookup as SetCreatedControlState, but sets Visible instead of Enabled.
    ''' </summary>
    Private Function SetCreatedControlVisibility(ByVal sName As String, ByVal visibility As Boolean) As CommandBarControl
        If Not ControlsCreated.ContainsKey(sName) Then Return Nothing
        Dim ctl As CommandBarControl = ControlsCreated.Item(sName)
        ctl.Visible = visibility
        Return ctl
    End Function

    ''' <summary>
    ''' Returns Nothing when the bar is missing and reports it through appMessage. Exceptions are
    ''' swallowed without a trace.
    ''' </summary>
    Friend Function GetToolBar(ByVal sName As String) As CommandBar
        Dim oBar As CommandBar = Nothing
        Try
            oBar = GetCommandBar(sName, "")
            If oBar Is Nothing Then appMessage("Tool bar not found: " & sName)
        Catch ex As Exception
        End Try
        Return oBar
    End Function
    Friend Function GetProjectBar() As CommandBar
        Dim oBar As CommandBar = Nothing
        Try
            oBar = GetCommandBar("Project", "")
            If oBar Is Nothing Then appMessage("Tool bar not found: Project")
        Catch ex As Exception
        End Try
        Return oBar
    End Function
    ''' <summary>
    ''' Same as GetProjectBar but for the Standard bar, and exceptions are traced here.
    ''' </summary>
    Friend Function GetStandardBar() As CommandBar
        Dim oBar As CommandBar = Nothing
        Try
            oBar = GetCommandBar("Standard", "")
            If oBar Is Nothing Then appMessage("Tool bar not found: Standard")
        Catch ex As Exception
            TraceWrite("*GetStandardBar", "Unable to get control" & vbCrLf & ex.Message)
        End Try
        Return oBar
    End Function

    ''' <summary>
    ''' Finds the "Add" popup on the Project bar. It returns Nothing when the bar or popup cannot be
    ''' obtained.
    ''' </summary>
    Friend ReadOnly Property ProjectBarAddItemControl() As CommandBarPopup
        Get
            Dim oControl As CommandBarControl = Nothing
            Try
                oControl = GetCommandBarPopup(GetProjectBar, "Add")
            Catch ex As Exception
                TraceWrite("*ProjectBarAddItemControl", "Unable to get control" & vbCrLf & ex.Message)
            End Try
            Return oControl
        End Get
    End Property
    ''' <summary>
    ''' Finds the "Add Item" popup on the Standard bar and returns Nothing on failure.
    ''' </summary>
    Friend ReadOnly Property StandardBarAddItemControl() As CommandBarPopup
        Get
            Dim oControl As CommandBarControl = Nothing
            Try
                oControl = GetCommandBarPopup(GetStandardBar, "Add Item")
            Catch ex As Exception
                TraceWrite("*StandardBarAddItemControl", "Unable to get control" & vbCrLf & ex.Message)
            End Try
            Return oControl
        End Get
    End Property

    ''' <summary>
    ''' The loop passes twice to add the same three buttons to the Standard bar's Add Item popup and
    ''' then to the Project bar's Add popup. One Try covers both passes, so a failure on the first
    ''' popup also skips the second.
    ''' </summary>
    Private Sub SetupStandardBarMenuAddItem()
        Try
            Dim aControl As CommandBarControl
            Dim Ctx() As Object
            For i As Integer = 0 To 1
                Dim aPopup As CommandBarPopup = Nothing
                Select Case i
                    Case 0
                        aPopup = StandardBarAddItemControl
                    Case 1
                        aPopup = ProjectBarAddItemControl
                End Select

                ' These buttons get CONTEXTS_PROJECTACTIVE, the same context used by the Project
                ' and Debug menu items.
                Ctx = CONTEXTS_PROJECTACTIVE
                aControl = AddCommandBarButton(aPopup, "StandardAddItemArduinoCode", "Add New Sketch Source (.ino/.pde)", "Add one new .pde to project", 0, My.Resources.NewCodeFile, Ctx, 0)
                aControl.BeginGroup = True
                aControl = AddCommandBarButton(aPopup, "StandardAddItemArduinoCCode", "Add New C Item", "Add one new .c and one new .h to the project", 0, My.Resources.NewCCodeFile, Ctx, 0)
                aControl = AddCommandBarButton(aPopup, "StandardAddItemArduinoCppCode", "Add New Cpp Item", "Add one new .cpp and one new .h to the project", 0, My.Resources.NewCppCodeFile, Ctx, 0)
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Finds a popup on the main MenuBar by its caption. It depends on MenuBar having been
    ''' assigned.
    ''' </summary>
    Friend ReadOnly Property GetMenuBar(ByVal sName As String) As CommandBarPopup
        Get
            Return GetCommandBarPopup(MenuBar, sName)
        End Get
    End Property
    Friend ReadOnly Property MenuBarDebug() As CommandBarPopup
        Get
            Return GetCommandBarPopup(MenuBar, "Debug")
        End Get
    End Property
    Friend ReadOnly Property MenuBarProject() As CommandBarPopup
        Get
            Return GetCommandBarPopup(MenuBar, "Project")
        End Get
    End Property

    ''' <summary>
    ''' The tags StandardAddItemLibsMenuArduino and StandardAddItemLibsMenuUser are the ones
    ''' GetMenuBarProjectAddLibCore and GetMenuBarProjectAddLibUser search for. The Refresh button
    ''' is separated from them by BeginGroup.
    ''' </summary>
    Friend Sub AddLibsMenuHeaders(ByVal oBar As CommandBarPopup)
        Try
            AddSubPopup(oBar, "StandardAddItemLibsMenuArduino", "Core", "Library folders", 0)
            AddSubPopup(oBar, "StandardAddItemLibsMenuUser", "User", "User libraries", 0)

            Dim aControl As CommandBarControl = AddCommandBarButton(oBar, "LibsMenuRefresh", "Refresh", "Refresh the libraries menus. Detect new libraries and remove deleted libraries", 1759, Nothing, Nothing, 0)
            aControl.BeginGroup = True

        Catch ex As Exception
            MsgBox("Unable to create library headers menu")
        End Try
    End Sub

    Friend Sub SetupMenuBarBuild()
        Try
            Dim oBar As CommandBarPopup
            Dim Ctx() As Object

            oBar = MenuBarProject
            Ctx = CONTEXTS_PROJECTACTIVE
        Catch ex As Exception
            TraceWrite("*SetupMenuBarBuild", "Unable to get control" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one Debug menu button with the project-active context. Any exception, including a
    ''' missing Debug menu, is silently ignored.
    ''' </summary>
    Friend Sub SetupMenuBarDebug()
        Try
            Dim oBar As CommandBarPopup
            Dim Ctx() As Object

            oBar = MenuBarDebug
            Ctx = CONTEXTS_PROJECTACTIVE

            Dim aControl As CommandBarControl = AddCommandBarButton(oBar, "SketchLaunchDebugTool", "Debug Existing Sketch", "Launch the debugger using the last known uploaded configuration (usb/soft debugger must have been uploaded with debug enabled otherwise debug data will not be available)", 186, Nothing, Ctx, 0)
            aControl.BeginGroup = True


        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Adds three Project menu buttons. Publish and Show All Sketch Files start new groups, so
    ''' Upload Last Sketch Build sits in the Publish group.
    ''' </summary>
    Friend Sub SetupMenuBarProject()
        Try
            Dim oBar As CommandBarPopup
            Dim Ctx() As Object

            oBar = MenuBarProject
            Ctx = CONTEXTS_PROJECTACTIVE


            Dim aControl As CommandBarControl = AddCommandBarButton(oBar, "SketchUploadWwwFiles", "Publish Www Sketch Files", "Upload the web server files contained in the 'www' sub folder of the current sketch to the selected network host (Example: Arduino Yun)", 610, Nothing, Ctx, 0)
            aControl.BeginGroup = True

            aControl = AddCommandBarButton(oBar, "SketchUploadLastBuild", "Upload Last Sketch Build", "Upload the build for the currently selected hardware using the current upload settings", 186, Nothing, Ctx, 0)

            Dim aControl2 As CommandBarControl = AddCommandBarButton(oBar, "StandardAddItemShowAllFiles", "Show All Sketch Files", "Toggle all system and library files in/out of the current project. Does not affect compiler and is not recommended for normal use. Reminder.. 'Find and Replace in files' will include more than your sketch files!", 303, Nothing, Ctx, 0)
            aControl2.BeginGroup = True

        Catch ex As Exception
            TraceWrite("*SetupMenuBarProject", "Unable to get control" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Creates two popups on the Project menu and leaves both hidden. Their tags match the
    ''' FindControl lookups in GetMenuBarProjectNewItemMenu and GetMenuBarProjectAddLibsMenu.
    ''' </summary>
    Friend Sub SetupMenuBarProjectTemp()
        Try
            Dim oBar As CommandBarPopup
            Dim Ctx() As Object


            oBar = MenuBarProject
            Ctx = CONTEXTS_PROJECTACTIVE

            Dim aPopup As CommandBarPopup = AddCommandBarPopup(oBar, "StandardAddItemArduino", "Add New Sketch Item", "Add a new file(s) to the current sketch project", 0, My.Resources.LibraryAdd, Ctx, 1, True)
            aPopup.BeginGroup = True
            ' The popup is made visible while its submenu is filled and hidden again afterwards.
            aPopup.Visible = True
            CreateMenuBarProjectNewItemSubMenu(aPopup)
            aPopup.Visible = False

            ' The library popup is hidden before its Core, User and Refresh headers are added.
            aPopup = AddCommandBarPopup(oBar, "StandardAddItemLibsMenu", "Add/Import Sketch Library", "Library groups", 0, My.Resources.LibraryAdd, Ctx, 2, True)
            aPopup.Visible = False
            AddLibsMenuHeaders(aPopup)
        Catch ex As Exception
            TraceWrite("*SetupMenuBarProjectTemp", "Unable to get control" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The submenu items use CONTEXTS_NONE, unlike their parent popup, which uses
    ''' CONTEXTS_PROJECTACTIVE.
    ''' </summary>
    Private Sub CreateMenuBarProjectNewItemSubMenu(ByVal oBar As CommandBarPopup)
        Dim aControl As CommandBarControl = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCode", "Add New Arduino Item", "Add one new .pde to project", 0, My.Resources.NewCodeFile, CONTEXTS_NONE, 0)
        aControl.BeginGroup = True
        aControl = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCCode", "Add New C Item", "Add one new .c and one new .h to the project", 0, My.Resources.NewCCodeFile, CONTEXTS_NONE, 0)
        aControl = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCppCode", "Add New Cpp Item", "Add one new .cpp and one new .h to the project", 0, My.Resources.NewCppCodeFile, CONTEXTS_NONE, 0)
    End Sub


    ''' <summary>
    ''' FindControl searches the Project menu's command bar by Tag and returns Nothing when no
    ''' control matches. CType then passes Nothing through.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectNewItemMenu() As CommandBarPopup
        Get
            Dim pop As CommandBarPopup = CType(MenuBarProject.CommandBar.FindControl(Tag:="StandardAddItemArduino"), CommandBarPopup)
            Return pop
        End Get
    End Property

    Private ReadOnly Property GetMenuBarProjectBoardsMenu() As CommandBarPopup
        Get
            Dim pop As CommandBarPopup = CType(MenuBarProject.CommandBar.FindControl(Tag:="StandardAddItemBoards"), CommandBarPopup)
            Return pop
        End Get
    End Property

    Private ReadOnly Property GetMenuBarProjectAddLibsMenu() As CommandBarPopup
        Get
            Dim pop As CommandBarPopup = CType(MenuBarProject.CommandBar.FindControl(Tag:="StandardAddItemLibsMenu"), CommandBarPopup)
            Return pop
        End Get
    End Property

    ''' <summary>
    ''' Searches inside the library popup's own command bar, so it relies on
    ''' GetMenuBarProjectAddLibsMenu finding that popup first.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibCore() As CommandBarPopup
        Get
            Dim pop As CommandBarPopup = CType(GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(Tag:="StandardAddItemLibsMenuArduino"), CommandBarPopup)
            Return pop
        End Get
    End Property

    ''' <summary>
    ''' Same lookup as GetMenuBarProjectAddLibCore, using the User header's tag.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibUser() As CommandBarPopup
        Get
            Dim pop As CommandBarPopup = CType(GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(Tag:="StandardAddItemLibsMenuUser"), CommandBarPopup)
            Return pop
        End Get
    End Property

    Private ReadOnly Property GetMenuBarProjectAddLibParent() As CommandBarPopup
        Get
            Dim pop As CommandBarPopup = CType(GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(Tag:="StandardAddItemLibsMenuParent"), CommandBarPopup)
            Return pop
        End Get
    End Property

    Private Sub SetContext_StandardBarMenuAddItem(ByVal isSketch As Boolean)
        Try

        Catch ex As Exception

        End Try
    End Sub

End Class
