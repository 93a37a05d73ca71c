' Builds and maintains the add-in's Visual Studio command bar UI: a popup under Tools with boards,
' board options, serial ports, programmers and toggle buttons, plus repair of the custom toolbars.
' CreateCommandBarItems runs the one-time build in a fixed order and checks IsShuttingDown between
' steps so teardown halts it. OnQueryUICurrentBoardChanged and AddProgramerToggleList later
' rebuild the board options popup and the programmer list. They rely on the popups the build
' stored in shared fields, such as ArduinoBoardOptionsMenu and ArduinoToolsProgrammersMenu. The
' remaining helpers change the enabled state or visibility of controls registered in
' ControlsCreated, look up toolbars, and encode board option names for control names.
Imports System
Imports System.Reflection
Imports System.Drawing
Imports System.Array
Imports System.Diagnostics
Imports System.Threading
Imports System.Windows.Forms
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Xml.XPath
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE2
Imports EnvDTE80
Imports Microsoft.VisualStudio.Shell


Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window


#Region "Visual.Studio.DTE2"
    ''' <summary>
    ''' Rebuilds the board options popup for the given board: one combo box per custom menu title,
    ''' with both mappings between option key and value recorded per title. The programmer list is
    ''' refreshed first, because it depends only on the board's platform. Every exception is
    ''' swallowed, so a failure part way through leaves the popup partly rebuilt.
    ''' </summary>
    Public Sub OnQueryUICurrentBoardChanged(ByVal oBoard As Global.Visual.Micro.TorneZaAPI.Board)
        Try
            ' Fails while the boards list is not yet built; the error is ignored so the options
            ' rebuild still runs.
            Try
                AddProgramerToggleList(oBoard)
            Catch e As Exception
                'ignore as we have not built the boards list yet
            End Try

            ' Both dictionaries are replaced on every call, even when oBoard is Nothing. In that
            ' case the maps end up empty while the popup's existing controls stay in place.
            VMBoardOptionsCurrentMenuItems = New Dictionary(Of String, Global.Visual.Micro.Utils.MCUPreferencesMap)
            VMBoardOptionsCurrentMenuItemsKeyValueMap = New Dictionary(Of String, Global.Visual.Micro.Utils.MCUPreferencesMap)

            If oBoard Is Nothing Then
                Exit Sub
            End If

            ' Removes the combo boxes created for the previous board. Entries holding Nothing are
            ' skipped rather than deleted.
            For Each keyvaluepair In BoardOptionsBarControlsList
                Dim oComboBox As CommandBarComboBox
                oComboBox = keyvaluepair.Value
                If oComboBox Is Nothing Then
                    'Removal of some controls can make the count smaller - so pass over deleted ones
                Else
                    oComboBox.Delete()
                End If
            Next
            BoardOptionsBarControlsList.Clear()

            Dim ncont As Integer

            ' CommandBarControls is 1-based, and deleting an item shifts the later ones down, so
            ' the loop walks from Count down to 1. With 3 controls it deletes 3, then 2, then 1,
            ' and each index stays valid.
            For ncont = ArduinoBoardOptionsMenu.Controls.Count To 1 Step -1
                Dim oCommandBarControl As CommandBarControls
                ' The collection is fetched again on each pass, so the index always refers to the
                ' live collection after the previous delete.
                oCommandBarControl = ArduinoBoardOptionsMenu.Controls
                oCommandBarControl(ncont).Delete()
            Next


            Dim oMap As Global.Visual.Micro.Utils.MCUPreferencesMap

            Dim curMenu As Dictionary(Of String, String) = Nothing
            ' Without a target platform or custom menus, curMenu stays Nothing and the sub exits
            ' at the next check. The popup is then left empty and its caption is not updated.
            If Not oBoard.TargetPlatform Is Nothing AndAlso Not oBoard.TargetPlatform.CustomMenus Is Nothing Then
                curMenu = oBoard.TargetPlatform.CustomMenus.getValues()
            End If


            If curMenu Is Nothing Then Exit Sub
            ' Board-specific option tree from which each title's choices are taken below.
            oMap = oBoard.TargetPlatform.CustomBoardOptions(oBoard)

            For Each keyvaluepair In DirectCast(curMenu, Dictionary(Of String, String))

                Dim title, value As String
                title = keyvaluepair.Key
                value = keyvaluepair.Value

                ' Entries with an empty value, and the "cpu" title, never get a combo box. Because
                ' Or does not short-circuit, both tests always run.
                If String.IsNullOrEmpty(value) Or title = "cpu" Then
                    Continue For
                End If

                ' Guards the Add calls below against a key already present, which would make
                ' Dictionary.Add throw.
                If Not BoardOptionsBarControlsList.ContainsKey(title) Then

                    Try
                        ' A title with no entries for this board is skipped. If the lookup throws,
                        ' the exception is swallowed and the combo box is still created.
                        If DirectCast(oBoard.TargetPlatform.CustomBoardOptions(oBoard), Global.Visual.Micro.Utils.MCUPreferencesMap).createSubTree(title).Count = 0 Then
                            Continue For
                        End If
                    Catch e As Exception
                    End Try

                    ' For example, the title "upload.speed" gives the control name
                    ' "BoardOption_upload_DOT_speed".
                    Dim sBoardUnique As String = MakeMacroFriendlyBoardName(title)
                    Dim oBoardOptionComboBoxCtl As CommandBarComboBox = AddCommandBarComboBox(ArduinoBoardOptionsMenu.CommandBar, "BoardOption_" & sBoardUnique, value, 0, Nothing, 0, " ", -1)
                    BoardOptionsBarControlsList.Add(title, oBoardOptionComboBoxCtl)

                    Dim boardOptions = New List(Of String)()
                    Dim oMapValueVariants As Global.Visual.Micro.Utils.MCUPreferencesMap
                    ' The title's subtree is reduced to its single-level entries, each mapping an
                    ' option key to its value.
                    Dim oMapValueVariantsKeyValueMap As Global.Visual.Micro.Utils.MCUPreferencesMap = oMap.createSubTree(title)
                    oMapValueVariants = oMapValueVariantsKeyValueMap.GetSingleLevelMap()
                    ' The reversed map is a separate new object, so the forward map stored below
                    ' and this one share no instance.
                    Dim revMapping = New Global.Visual.Micro.Utils.MCUPreferencesMap

                    For Each [option] In CType(oMapValueVariants, Dictionary(Of String, String))
                        Dim bopt = [option].Key
                        Dim btitle = [option].Value
                        ' For an entry "k1" -> "Fast", the reversed map gets "Fast" -> "k1", so a
                        ' selected value can be turned back into its key.
                        revMapping.put(btitle, bopt) 'keeping this reversed mapping as the backupVal->DevId mapping unlike the oMapValueVar..not good to share things by reference
                    Next
                    ' Both maps are stored under the same title, so an option can be looked up
                    ' from key to value or from value to key.
                    VMBoardOptionsCurrentMenuItemsKeyValueMap.Add(title, revMapping)

                    VMBoardOptionsCurrentMenuItems.Add(title, oMapValueVariants)
                End If
            Next
            Try
                ' The count includes only titles that got a combo box. If every title was skipped,
                ' a board described as "X" shows "X (No options available)"; otherwise it shows
                ' "Options for X".
                If VMBoardOptionsCurrentMenuItems.Count = 0 Then
                    ArduinoBoardOptionsMenu.Caption = oBoard.BoardDesc & " (No options available)"
                Else
                    ArduinoBoardOptionsMenu.Caption = "Options for " & oBoard.BoardDesc & ""
                End If
            Catch e As Exception
            End Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up the boards and serial toolbars and their combo boxes, found by tag or caption. The
    ''' lookup runs only while VMicroToolBarBoards is Nothing, so it repeats on later calls until
    ''' the boards bar is found. Errors are traced, not raised.
    ''' </summary>
    Sub GetCustomToolBarObjects()
        Try
            If VMicroToolBarBoards Is Nothing Then
                TraceWrite("Get", "CustomToolBarObjects", False)
                VMicroToolBarBoards = GetAddInBar("ToolBarBoards", "Arduino Boards")
                VMicroToolBarPorts = GetAddInBar("ToolBarPorts", "Arduino Serial Communications")
                VMicroToolBarBoardsCombo = FindControlByTagOrCaption(VMicroToolBarBoards, "ArduinoBoardsComboBox", "Micro Boards")
                VMicroToolBarPortsCombo = FindControlByTagOrCaption(VMicroToolBarPorts, "ArduinoSerialPortsComboBox", "Serial Ports")
            End If
        Catch e As Exception
            TraceWrite("*GetCustomToolBarObjects", e.Message, False)
        End Try
        Try

        Catch e As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Builds the whole Tools menu and toolbar set. It returns True only when it reaches the end;
    ''' every early Exit Function, and any error outside the inner Try blocks, leaves the Boolean
    ''' default of False. Order matters: ArduinoToolsMenu must exist before its children, and the
    ''' programmers popup must exist before AddProgramerToggleList is called near the end.
    ''' </summary>
    Public Function CreateCommandBarItems() As Boolean
        Try
            TraceWrite("CreateCommandBarItems", "Begin AddinVer=" & AppSettings.AppVersion, False)

            Dim commands As EnvDTE80.Commands2
            commands = _applicationObject.Commands
            Dim oCommandBarControl As CommandBarButton

            Try
                ' Selects the application saved in settings before any menus are built, and traces
                ' any status messages it produced.
                Global.Visual.Micro.TorneZaAPI.SketchBase.setCurrentMcuApp(AppSettings.LastApplicationName)
                If Global.Visual.Micro.TorneZaAPI.SketchBase.mcuApplications.StatusMessages.Count > 0 Then
                    TraceWrite("Status", String.Join(vbCrLf, Global.Visual.Micro.TorneZaAPI.SketchBase.mcuApplications.StatusMessages.ToArray), True)
                End If
            Catch e As Exception
            End Try

            Try
                SetupMenuBarDebug()
                If IsShuttingDown Then Exit Function
            Catch e As Exception
            End Try

            Try
                DebugShowStopButton()

            Catch e As Exception
            End Try

            Try

                ' Project bar errors are reported with a message box, but the build continues.
                SetupMenuBarProjectTemp()
                If IsShuttingDown Then Exit Function

                SetupMenuBarProject()
                If IsShuttingDown Then Exit Function
            Catch ex As Exception
                MsgBox("Create project bar objects: " & ex.Message)
            End Try

            ' These lookups are outside any inner Try, so an exception here falls to the outer
            ' handler and the function returns False.
            MenuBar = GetCommandBar("MenuBar", "")
            If IsShuttingDown Then Exit Function

            TraceWrite("Get Bar", "Help", False)
            HelpMenu = GetCommandBarPopup(MenuBar, "Help")
            If IsShuttingDown Then Exit Function

            TraceWrite("Get Bar", "Tools", False)
            ToolsMenu = GetCommandBarPopup(MenuBar, "Tools")
            If IsShuttingDown Then Exit Function

            TraceWrite("Create Bar", "Tools>Arduino", False)
            ArduinoToolsMenu = AddCommandBarPopup(ToolsMenu, "ArduinoTools", VMICRO_AppShortTitle, "visual micro add-in tools menu", 0, Nothing, Nothing, 1, True)

            ' Every later item hangs off this popup, so without it the build stops and reports the
            ' problem.
            If ArduinoToolsMenu Is Nothing Then
                TraceWrite("Created Bar", "ERROR Unable to find Arduino Tools menu", False)
                MsgBox("Error: Unable to find arduino tools menu")
                Exit Function
            End If
            If IsShuttingDown Then Exit Function

            Try
                ' Failing to create the boards popup aborts the build. A failure creating the
                ' board options popup, just below, is ignored.
                ArduinoBoardsMenu = AddCommandBarPopup(ArduinoToolsMenu, "AddInBoards", "Boards", "from Boards.txt or vmboards.txt", 0, Nothing, Nothing, 0, True)
            Catch e As Exception
                TraceWrite("Create Boards Menu", e.ToString, False)
                Exit Function
            End Try
            If IsShuttingDown Then Exit Function

            Try
                ArduinoBoardOptionsMenu = AddCommandBarPopup(ArduinoToolsMenu, "ArduinoBoardOptionsMenu", "Board Options", "Arduino Current Board Options Menus", 0, Nothing, Nothing, 2, True)
                If IsShuttingDown Then Exit Function
            Catch e As Exception
            End Try


            Try
                TraceWrite("Adding", "Tools>Ports", False)
                ' Failing to create the serial port popup or the serial monitor button aborts the
                ' build.
                ArduinoSerialPortMenu = AddCommandBarPopup(ArduinoToolsMenu, "AddInPorts", "Serial Port", "Serial ports", 0, Nothing, Nothing, 3, True)
                ArduinoSerialPortMenu.BeginGroup = True
                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsSerialMonitor", "Serial Monitor", "Show the Visual Micro Serial Monitor for the currently selected upload port.", 0, My.Resources.SerialMonitor, Nothing, 0)

            Catch e As Exception
                TraceWrite("Create Serial Ports Menu", e.ToString, False)
                Exit Function
            End Try
            If IsShuttingDown Then Exit Function

            Try
                TraceWrite("Adding", "Tools>Other Ports", False)
                ArduinoOtherSerialPortMenu = AddCommandBarPopup(ArduinoToolsMenu, "AddInOtherPorts", "Other Serial Ports", "Monitor other serial ports", 0, Nothing, Nothing, 5, True)
                ArduinoOtherSerialPortMenu.BeginGroup = True
            Catch e As Exception
                TraceWrite("Create Other Serial Ports Menu", e.ToString, False)
                Exit Function
            End Try
            If IsShuttingDown Then Exit Function

            Try
                Dim t As CommandBarPopup

                ' Stored in ArduinoToolsProgrammersMenu, which AddProgramerToggleList needs before
                ' it can fill anything in.
                t = AddCommandBarPopup(ArduinoToolsMenu, "ToolsProgrammerList", "Programmers", "Programmers can be used to upload or to burn a new bootloader", 0, Nothing, Nothing, 6, True)
                ArduinoToolsProgrammersMenu = t
                t.BeginGroup = True
            Catch ex As Exception
            End Try

            If IsShuttingDown Then Exit Function
            Try
                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsSetUploadUsingProgrammer", "Use programmer for upload", "Override the upload method from serial to programmer. Do not tick this menu item unless you have a hardware programer (not usb). To upload normally press F5, or click any of the Visual Studio 'Debug, Start' options", 0, Nothing, Nothing, 0)

                If IsShuttingDown Then Exit Function
                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsBurnBootloader", "Burn Bootloader", "Burn bootloader", -1, My.Resources.Burn, Nothing, 0)
                oCommandBarControl.BeginGroup = True
            Catch ex As Exception
            End Try
            If IsShuttingDown Then Exit Function

            Try
                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsAlwaysUseDebugger", "Automatic Debugging", "Auto enable debugging for all configurations with a name that does not include the text 'release'. Alternatively use the configuration dependent project settings such as (Micro Debug=Full)", 0, Nothing, Nothing, 0)
                oCommandBarControl.BeginGroup = True
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsDefaultDebugBreakPause", "Debug Trace Only", "Prevent the debugger from breaking.", 0, Nothing, Nothing, 0)
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsTutorialMode", "Tutorial Mode", "For novices", 0, Nothing, Nothing, 0)
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsVerboseMessages", "Verbose Messages", "Show detailed build and upload reports", 0, Nothing, Nothing, 0)
                oCommandBarControl.BeginGroup = True
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsCompilerWarnings", "Compiler Warnings", "Show compiler warnings in the output", 0, Nothing, Nothing, 0)
                If IsShuttingDown Then Exit Function
            Catch ex As Exception
            End Try

            Try

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsReloadCurrentCore", "Reload Toolchains", "Reload/Rescan all ide toolchains and core resources that are used during the build process (examples: applications, boards and libraries)", 642, Nothing, Nothing, 0)
                oCommandBarControl.BeginGroup = True
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsAutHideBoardsBarUI", "Auto Hide Boards Toolbar", "", -1, Nothing, Nothing, 0)
                oCommandBarControl.BeginGroup = True
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsAutHideSerialBarUI", "Auto Hide Serial Monitor Toolbar", "", -1, Nothing, Nothing, 0)
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsResetUI", "Reset User Interface", "If any Visual Micro menu items or tool bar controls are missing then use this option to perform a reset. This will only Visual Micro user interface elements and does not affect other Visual Studio commands.", -1, Nothing, Nothing, 0)
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsConfigurationManager", "Configure Ide Locations", "Configure the location of Arduino and other Ide's and optional sketchbook folders.", -1, Nothing, Nothing, 0)
                oCommandBarControl.BeginGroup = True
                If IsShuttingDown Then Exit Function

            Catch ex As Exception
            End Try


            Try

            Catch ex As Exception
            End Try


            Try
                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsPlatformExplorer", "Visual Micro Explorer", "View help for the installed Visual Micro platforms", 49, Nothing, Nothing, 0)
                oCommandBarControl.BeginGroup = True
                If IsShuttingDown Then Exit Function
            Catch
            End Try

            Try
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "VisualMicroHome", "Visual Micro Home", "Visual Mircro forum, latest updates and contact us", 0, My.Resources.VisualMicroSmall, Nothing, 0)
                oCommandBarControl.BeginGroup = True
                If IsShuttingDown Then Exit Function

                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "VisualMicroHelp", "Visual Micro Documentation", "Visual Micro on-line documenation and tutorials", 0, My.Resources.VisualMicroSmall, Nothing, 0)

            Catch ex As Exception
            End Try
            If IsShuttingDown Then Exit Function

            ' The upgrade item is added only when the debug tool is not enabled and the setting
            ' that suppresses it is off.
            If Not DebugToolEnabled And Not AppSettings.StopTryingToSellMeStuff Then
                oCommandBarControl = AddCommandBarButton(ArduinoToolsMenu, "ToolsBUYUpgrade", "Try, buy or activate the full version", "Try buy or activate the debugger and productivity pack. Includes faster compile times, arduino debugger, custom ide configuration and much more", 23, Nothing, Nothing, 0)
                If IsShuttingDown Then Exit Function
            End If

            Try
            Catch e As Exception
            End Try

            Try
                ' Must run before the toolbar check below, which depends on VMicroToolBarBoards
                ' being set here.
                GetCustomToolBarObjects()
            Catch e As Exception
            End Try
            If IsShuttingDown Then Exit Function


            ' Repairs the boards toolbar. It records each control's caption and tag from last to
            ' first, and gives untagged controls with known captions a tag so they are recognised.
            ' Any expected tag still missing causes that control to be added again.
            Try
                If Not VMicroToolBarBoards Is Nothing Then
                    Dim ncont As Integer

                    Dim t As CommandBar = VMicroToolBarBoards
                    ncont = t.Controls.Count

                    Dim c As CommandBarControl
                    Dim tagsFound As New List(Of String)()
                    Dim captionsFound As New List(Of String)()

                    ' A bar with one control is not scanned, so tagsFound stays empty and both
                    ' controls below are added.
                    If ncont > 1 Then
                        For ncount As Integer = ncont To 1 Step -1
                            Try
                                c = t.Controls(ncount)
                                captionsFound.Add(c.Caption)
                                ' An empty or missing tag compares equal to "" here. "Micro
                                ' Boards" is deliberately given an empty tag.
                                If c.Tag = "" Then
                                    Select Case c.Caption
                                        Case "Micro Apps"
                                            c.Tag = "MicroAppsComboBox"
                                        Case "Micro Boards"
                                            c.Tag = ""
                                        Case "Help"
                                            c.Tag = "PlatformExplorer"
                                    End Select
                                End If
                                tagsFound.Add(c.Tag)
                            Catch e As Exception
                            End Try
                        Next
                    End If
                    ' For example, a bar holding "Micro Boards", an untagged "Micro Apps" and a
                    ' "Help" button tagged "PlatformExplorer" gets a tag on "Micro Apps" and has
                    ' nothing added.
                    If Not tagsFound.Contains("MicroAppsComboBox") Then
                        Dim o As CommandBarComboBox = AddCommandBarComboBox(VMicroToolBarBoards, "MicroAppsComboBox", "Micro Apps", 150, Nothing, 0, " ", 1)
                    End If

                    If Not tagsFound.Contains("PlatformExplorer") Then
                        Dim oExplorerButton As CommandBarButton
                        oExplorerButton = AddToolBarButton(VMicroToolBarBoards, "PlatformExplorer", "Help", "Open the Visual Micro Explorer. Includes:- Boards Manager, Library Manager, Code Reference, Documentation and see What's New", 49, -1, Nothing, EnvDTE80.vsCommandStyle.vsCommandStylePict, "")
                    End If
                End If
            Catch ex As Exception
            End Try


            Try
                ' Populates the menus and lists now that their containers exist. Each step's
                ' failure is ignored so the others still run.
                RefreshCommandBarBoards()
            Catch e As Exception
            End Try

            Try
                TraceWrite("Adding", "Seral port menu items", False)
                AddSerialPortsList()


            Catch e As Exception
            End Try

            Try
                ' Passing Nothing makes the programmer list use the editor's selected board or the
                ' default board.
                AddProgramerToggleList(Nothing)
            Catch e As Exception
            End Try
            ' Lets pending UI work run before the libraries menu is refreshed.
            UIYield()
            If IsShuttingDown Then Exit Function

            Try
                RefreshCommandBarLibsMenu()
            Catch e As Exception
            End Try
            If IsShuttingDown Then Exit Function



            ' Marks the UI as built. This is set only when every step above has been passed.
            _UIIsSet = True
            CreateCommandBarItems = True
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Returns the refresh result when the explorer control exists; otherwise it returns the
    ''' Boolean default of False.
    ''' </summary>
    Private Function RefreshMicroPlatformExplorerIfOpen() As Boolean
        If Not _PlatformExplorerUserControl Is Nothing Then
            Return _PlatformExplorerUserControl.RequestRefreshPlatform()
        End If
    End Function

    ''' <summary>
    ''' Turns "-" and "." into tokens usable in control names; for example, "a-b.c" becomes
    ''' "a_DASH_b_DOT_c". RevertMacroFriendlyBoardName undoes this, but the round trip is exact only
    ''' if the input never contained those tokens. A Nothing argument throws.
    ''' </summary>
    Public Shared Function MakeMacroFriendlyBoardName(ByVal bname As String) As String
        Return bname.Replace("-", "_DASH_").Replace(".", "_DOT_")
    End Function

    Public Shared Function RevertMacroFriendlyBoardName(ByVal bname As String) As String
        Return bname.Replace("_DASH_", "-").Replace("_DOT_", ".")
    End Function

    ''' <summary>
    ''' Fills the programmers popup from the board's platform. The board comes from the argument,
    ''' then the editor's selected board, then _defaultBoard; the sub exits if none exists or the
    ''' popup has not been created. The rebuild is skipped when the platform is the same instance as
    ''' last time.
    ''' </summary>
    Private Sub AddProgramerToggleList(Optional oBoard As Global.Visual.Micro.TorneZaAPI.Board = Nothing)
        Try
            If oBoard Is Nothing Then
                If Not SketchEditor Is Nothing Then
                    oBoard = SketchEditor.SelectedBoard
                End If
                If oBoard Is Nothing Then
                    oBoard = _defaultBoard
                End If
                If oBoard Is Nothing Then
                    Exit Sub
                End If
            End If
            If ArduinoToolsProgrammersMenu Is Nothing Then
                Exit Sub
            End If
        Catch e As Exception
            Exit Sub
        End Try

        Try
            If Not lastProgrammerPlatform Is Nothing AndAlso oBoard.TargetPlatform Is lastProgrammerPlatform Then
                Exit Sub
            End If
            ' Recorded before the rebuild, so if the rebuild fails part way, later calls with the
            ' same platform skip it.
            lastProgrammerPlatform = oBoard.TargetPlatform

            Dim pProgrammer As CommandBarPopup = ArduinoToolsProgrammersMenu

            Dim ncont As Integer
            ' Deletes from the last control down, because the 1-based indices shift after each
            ' delete.
            For ncont = pProgrammer.Controls.Count To 1 Step -1
                Dim inControl As CommandBarControl
                inControl = pProgrammer.Controls(ncont)
                inControl.Delete()
            Next

            ' Keys are programmer ids. For example, key "p1" gets the caption from its "name"
            ' entry, the Parameter "p1" and the tag "ToolsProgrammer_p1".
            Dim pList As Dictionary(Of String, Global.Visual.Micro.Utils.MCUPreferencesMap) = oBoard.TargetPlatform.getAllKnownProgrammersOfPlatformName()

            For Each k In pList.Keys
                ' Checked on each item, so shutdown can stop the list part way.
                If IsShuttingDown Then
                    Exit Sub
                End If
                Dim pItem As Global.Visual.Micro.Utils.MCUPreferencesMap = pList(k)
                Dim sCaption, sValue As String
                sCaption = pItem.get("name")
                sValue = k
                Dim oCB As CommandBarButton = AddCommandBarButton(pProgrammer, "ToolsProgrammer_" & sValue, sCaption, sCaption, 0, Nothing, Nothing, 0)
                oCB.Parameter = sValue
                oCB.Tag = "ToolsProgrammer_" & sValue
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up a control registered by name in ControlsCreated and sets its Enabled state. It
    ''' returns that control, or Nothing for an unknown name.
    ''' </summary>
    Private Function SetCreatedControlState(ByVal ctlName As String, ByVal ctlState As Boolean) As CommandBarControl
        If Not ControlsCreated.ContainsKey(ctlName) Then
            Return Nothing
        Else
            SetCreatedControlState = ControlsCreated.Item(ctlName)
            SetCreatedControlState.Enabled = ctlState
        End If
    End Function

    ''' <summary>
    ''' Same lookup as SetCreatedControlState, but sets Visible instead of Enabled.
    ''' </summary>
    Private Function SetCreatedControlVisibility(ByVal sName As String, ByVal visibility As Boolean) As CommandBarControl

        If Not ControlsCreated.ContainsKey(sName) Then
            Return Nothing
        Else
            SetCreatedControlVisibility = ControlsCreated.Item(sName)
            SetCreatedControlVisibility.Visible = visibility
        End If

    End Function

    ''' <summary>
    ''' Returns the named command bar, or Nothing when it is not found. A miss is reported through
    ''' appMessage, while an exception is swallowed and also yields Nothing.
    ''' </summary>
    Friend Function GetToolBar(ByVal sName As String) As CommandBar
        GetToolBar = Nothing

        Try
            GetToolBar = GetCommandBar(sName, "")
            If GetToolBar Is Nothing Then
                appMessage("Tool bar not found: " & sName)
            End If

        Catch ex As Exception
        End Try
    End Function

#End Region

End Class
