' Builds and refreshes the Visual Studio command bar UI for the add-in: two custom toolbars
' (boards and serial ports), extra File, Standard and Solution menu items, and the board and
' library submenus. Lookup helpers find command bars by name or localised caption, caching hits in
' _FoundBars, and find popups by the name of their inner bar. CreateCommandBarItemsPerm uses
' SetupCustomToolBars as a gate, so the permanent items are only added while the boards toolbar
' has no controls. The refresh routines delete every item in a menu and rebuild it from SketchBase
' data, checking IsShuttingDown between steps so work stops once shutdown begins.
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80

Partial Public Class AddInApp
    Inherits processing.app.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window
#Region " Toolbars "

    ''' <summary>
    ''' Returns a cached bar for cName if one was found before; otherwise scans _CommandBars and
    ''' caches the first bar whose Name equals cName or whose NameLocal equals Caption. The cache is
    ''' keyed only by cName, so a later call with a different Caption still gets the first bar
    ''' cached.
    ''' </summary>
    Private Function GetKnownCommandBar(ByVal cName As String, Optional ByVal Caption As String = "") As Microsoft.VisualStudio.CommandBars.CommandBar
        If _FoundBars.ContainsKey(cName) Then
            Dim t As Microsoft.VisualStudio.CommandBars.CommandBar = _FoundBars(cName)
            Return t
        End If

        ' An empty Caption falls back to cName, so the caption test compares NameLocal against the
        ' internal name.
        If Caption = "" Then
            Caption = cName
        End If

        ' COM command bar collections are 1-based, so the loop runs from Count down to 1; scanning
        ' backwards means the last matching bar in the collection wins.
        For i As Integer = _CommandBars.Count To 1 Step -1
            Dim t As Microsoft.VisualStudio.CommandBars.CommandBar = _CommandBars.Item(i)
            ' VB's Or evaluates both sides, so NameLocal is read even when Name already matches.
            If t.Name = cName Or t.NameLocal = Caption Then
                _FoundBars.Add(cName, t)
                Return t
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same cache-then-search logic as GetKnownCommandBar, but enumerates the CommandBars property
    ''' with For Each instead of indexing _CommandBars.
    ''' </summary>
    Private Function GetCommandBar(ByVal cName As String, Optional ByVal Caption As String = "") As Microsoft.VisualStudio.CommandBars.CommandBar
        If _FoundBars.ContainsKey(cName) Then
            Dim t As Microsoft.VisualStudio.CommandBars.CommandBar = _FoundBars(cName)
            Return t
        End If

        If Caption = "" Then
            Caption = cName
        End If

        For Each t As Microsoft.VisualStudio.CommandBars.CommandBar In CommandBars
            If t.Name = cName Or t.NameLocal = Caption Then
                _FoundBars.Add(cName, t)
                Return t
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' oBar is late-bound, so any object with a Controls collection works. A match is a popup whose
    ''' inner CommandBar.Name equals cName_EN; Nothing is returned when no popup matches.
    ''' </summary>
    Friend Function GetCommandBarPopup(ByVal oBar As Object, ByVal cName_EN As String) As Microsoft.VisualStudio.CommandBars.CommandBarPopup
        Dim ResultPopup As Microsoft.VisualStudio.CommandBars.CommandBarPopup = Nothing
        For Each obj As Microsoft.VisualStudio.CommandBars.CommandBarControl In oBar.Controls
            Try
                ' Controls that are not popups make CType throw; the empty Catch skips them.
                ResultPopup = CType(obj, Microsoft.VisualStudio.CommandBars.CommandBarPopup)
                If (ResultPopup.CommandBar.Name = cName_EN) Then
                    Exit For
                End If
            Catch ex As System.Exception
            End Try
            ' Reached only when the control did not match, because Exit For leaves before this
            ' line. The reset keeps the last non-matching popup from being returned when the loop
            ' ends without a match.
            ResultPopup = Nothing
        Next
        Return ResultPopup
    End Function


#Region " Refresh "


    ''' <summary>
    ''' Rebuilds the boards menu with one button per named board in SketchBase.Boards.BoardsList. It
    ''' also sets DefaultBoard if it is still Nothing.
    ''' </summary>
    Private Sub RefreshCommandBarBoards()
        If IsShuttingDown Then Return

        TraceWrite("Adding", "UI Menu-Board-Items")
        Dim ctlNewBoardsExistingBoardsMenuItem As Microsoft.VisualStudio.CommandBars.CommandBarButton

        'remove existing menu if any
        Try
            ' Deletes from the last index down to 1 so each removal does not shift the items still
            ' to be visited.
            For i As Integer = ArduinoBoardsMenu.Controls.Count To 1 Step -1
                Dim tc As Microsoft.VisualStudio.CommandBars.CommandBarControl = ArduinoBoardsMenu.Controls.Item(i)
                tc.Delete(False)
            Next
        Catch ex As Exception
            TraceWrite("UI Clean Up", "Error removing UI board menu items" & vbCrLf & ex.ToString)
        End Try

        ' The old items are cleared before this check, so with no current MCU application the menu
        ' is left empty.
        If IsShuttingDown OrElse processing.app.SketchBase.CurrentMCUApplication Is Nothing Then Exit Sub

        'add new menu items for boards
        Try
            For Each Board As processing.app.Board In processing.app.SketchBase.Boards.BoardsList
                If IsShuttingDown Then Return
                ' UIYield lets other UI work run, so shutdown may start during the loop; the
                ' checks before and after it stop the rebuild at once.
                UIYield()
                If IsShuttingDown Then Return


                If Board.BoardName <> "" Then
                    ' The first board with a non-empty BoardName becomes the default, but only
                    ' when no default has been set yet.
                    If DefaultBoard Is Nothing Then
                        DefaultBoard = Board
                    End If
                    Try
                        ' The command name is "Board_" plus the macro-friendly board name, and
                        ' BoardDesc is used for both caption and tooltip. A failure for one board
                        ' is traced and the loop goes on to the next.
                        ctlNewBoardsExistingBoardsMenuItem = AddCommandBarButton(ArduinoBoardsMenu, "Board_" & MakeMacroFriendlyBoardName(Board.BoardName), Board.BoardDesc, Board.BoardDesc, 0)
                    Catch ex As Exception
                        TraceWrite("Error creating board menu item", String.Format("Unable to create menu item for board {1}, Name={0}", Board.BoardName, Board.BoardDesc))
                    End Try
                End If

            Next
        Catch ex As Exception
            TraceWrite("Error", "Error resetting ui board menu items" & vbCrLf & ex.ToString)
        End Try
        ' Cleared after every rebuild, including a failed one, so it does not keep board list data
        ' from before the rebuild.
        Helper.BoardNamesComboListData = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds two project submenus: core (IDE) libraries and user libraries of the selected
    ''' board's target platform. It also sets the Tools menu caption to the application's caption.
    ''' </summary>
    Public Sub RefreshCommandBarLibsMenu()
        If IsShuttingDown Then Exit Sub

        If processing.app.SketchBase.CurrentMCUApplication Is Nothing Then Exit Sub
        TraceWrite("Adding", "Creating project menu libraries for platform")
        TraceWrite("Adding", "ToolBar-Lib-Items")
        Try
            Dim ctlNewBoardsExistingBoardsMenuItem As Microsoft.VisualStudio.CommandBars.CommandBarButton
            Dim LibsMenu As Microsoft.VisualStudio.CommandBars.CommandBarPopup
            LibsMenu = GetMenuBarProjectAddLibCore
            ' If the core libraries menu is missing, the method returns before the user libraries
            ' menu is touched.
            If LibsMenu Is Nothing Then Exit Sub
            For i As Integer = LibsMenu.Controls.Count To 1 Step -1
                Dim tc As Microsoft.VisualStudio.CommandBars.CommandBarControl = LibsMenu.Controls.Item(i)
                tc.Delete(False)
            Next

            If IsShuttingDown Then Exit Sub

            Dim mcu As processing.app.MCUTargetPlatform = Nothing
            Dim arrLibsDirsCoreList As List(Of processing.app.SketchLibrary) = Nothing
            Dim ArduinoAppName As String = TORVEZA_AppShortTitle

            ' If reading the selected board fails, mcu stays Nothing. Both menus are then left
            ' empty and the caption keeps TORVEZA_AppShortTitle.
            Try
                mcu = SketchEditor.SelectedBoard.TargetPlatform
                ArduinoAppName = SketchEditor.SelectedBoard.Mcuapp.getCaption
                ArduinoToolsMenu.Caption = "Visual Micro (" & ArduinoAppName & ")"
            Catch ex As Exception
                'nop
            End Try


            If Not (mcu Is Nothing) Then
                Try
                    arrLibsDirsCoreList = mcu.getIDELibs
                    For Each [Lib] As processing.app.SketchLibrary In arrLibsDirsCoreList
                        Try
                            ' The library named "VM_DBG" is never listed in the core menu.
                            If [Lib].getName <> "VM_DBG" Then
                                Dim s As System.IO.DirectoryInfo = [Lib].getFolder
                                ' The command name uses the library folder's short name and the
                                ' tooltip shows the full folder path. Each library has its own
                                ' Try, so one bad library does not stop the rest.
                                ctlNewBoardsExistingBoardsMenuItem = AddCommandBarButton(LibsMenu, "LibFolder_" & s.Name, [Lib].getCaption, [Lib].getFolder.FullName, -1)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                End Try
            End If

            ' The user libraries menu goes through the same clear-then-fill steps as the core
            ' menu, using getUserLibs and the "LibFolderUser_" prefix.
            LibsMenu = GetMenuBarProjectAddLibUser
            If LibsMenu Is Nothing Then Exit Sub
            For i As Integer = LibsMenu.Controls.Count To 1 Step -1
                Dim tc As Microsoft.VisualStudio.CommandBars.CommandBarControl = LibsMenu.Controls.Item(i)
                tc.Delete(False)
            Next

            If IsShuttingDown Then Exit Sub

            If Not (mcu Is Nothing) Then
                Try
                    arrLibsDirsCoreList = mcu.getUserLibs
                    ' Unlike the core list, no library is filtered out here.
                    For Each [Lib] As processing.app.SketchLibrary In arrLibsDirsCoreList
                        Try
                            Dim s As System.IO.DirectoryInfo = [Lib].getFolder
                            ctlNewBoardsExistingBoardsMenuItem = AddCommandBarButton(LibsMenu, "LibFolderUser_" & s.Name, [Lib].getCaption, [Lib].getFolder.FullName, -1)
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            ' On an outer failure the method returns before the "Added" trace, so that trace only
            ' appears after a full run.
            TraceWrite("Error", "Library names to UI" & vbCrLf & ex.ToString)
            Exit Sub
        End Try
        TraceWrite("Added", "Library names to UI")
    End Sub

    ''' <summary>
    ''' Returns the active solution configuration name, or the fixed text
    ''' "Unknown_Configuration_Name" when the DTE has no solution object.
    ''' </summary>
    Public Function GetSolutionPlatform() As String
        If AppObject.Solution Is Nothing Then Return "Unknown_Configuration_Name"

        Return AppObject.Solution.SolutionBuild.ActiveConfiguration.Name
    End Function

    ''' <summary>
    ''' Returns the project's active configuration name, or an empty string when no project is
    ''' passed.
    ''' </summary>
    Public Function GetProjectPlatform(ByVal oProject As Project) As String
        If Not (oProject Is Nothing) Then
            Return oProject.ConfigurationManager.ActiveConfiguration.ConfigurationName
        End If
        Return ""
    End Function

#End Region

    ''' <summary>
    ''' Sends one line per control of o to statusMessage, each holding the caption and the control's
    ''' .NET type name separated by a tab.
    ''' </summary>
    Private Sub debugPrintControlNames(ByVal o As Object)
        Dim r As New List(Of String)
        For Each obj As Microsoft.VisualStudio.CommandBars.CommandBarControl In o.Controls
            r.Add(obj.Caption & vbTab & obj.GetType.ToString)
        Next

        statusMessage(Join(r.ToArray, Environment.NewLine))
    End Sub

    ''' <summary>
    ''' Adds the permanent UI. SetupCustomToolBars runs first and acts as a gate, so menu items are
    ''' added only when the boards toolbar was empty. The order is the Standard bar item, the File
    ''' menu items, the Standard "New Project" item, and then Solution &gt; Add.
    ''' </summary>
    Public Function CreateCommandBarItemsPerm() As Boolean
        TraceWrite("CreateCommandBarItemsPerm", "Begin AddinVer=" & AppSettings.AppVersion)

        Try
            Dim oCommands As EnvDTE80.Commands2 = _applicationObject.Commands

            If SetupCustomToolBars Then
                SetupStandardBarMenuAddItem()

                UICreateFileMenu()
                UICreateStandardNewProjectMenu()

                Try
                    Dim oBar As Microsoft.VisualStudio.CommandBars.CommandBar
                    Dim SolutionAddPopup As Microsoft.VisualStudio.CommandBars.CommandBarPopup
                    Dim ctlNewBoardsExistingBoardsMenuItem As Microsoft.VisualStudio.CommandBars.CommandBarButton
                    oBar = _applicationObject.CommandBars.Item("Solution")
                    ' Looks up the "Add" popup on the Solution context bar. If it is not found,
                    ' AddCommandBarButton is called with Nothing and the failure is only traced.
                    SolutionAddPopup = GetCommandBarPopup(oBar, "Add")

                    ctlNewBoardsExistingBoardsMenuItem = AddCommandBarButton(SolutionAddPopup, "FileAddExistingArduinoSketch", "Add Existing Sketch Project", "Add an existing sketch project", 0, My.Resources.ProjectOpen)
                    ctlNewBoardsExistingBoardsMenuItem.BeginGroup = True

                Catch ex As Exception
                    TraceWrite("*CreateCommandBarItemsPerm", "Unable to append Solution>Add")
                End Try
            End If
        Catch ex As Exception
            TraceWrite("*CreateCommandBarItemsPerm", "Unable to add permanent items" & vbCrLf & ex.Message)
            MsgBox("There was an error during setup of the Visual Micro Arduino Addin" & vbCrLf & vbCrLf & ex.Message)
        End Try

        ' Both tracking tables are replaced with new, empty ones on every run, whether setup
        ' succeeded, failed or was skipped.
        ControlsCreated = New System.Collections.Hashtable
        CommandsCreated = New System.Collections.Hashtable
        TraceWrite("CreateCommandBarItemsPerm", "End")

    End Function

    ''' <summary>
    ''' Finds an add-in toolbar by its internal name (ApplicationRootClass &amp; bName) or by
    ''' caption, and creates it if it does not exist.
    ''' </summary>
    Private Function GetAddInBar(ByVal bName As String, ByVal bCaption As String) As Microsoft.VisualStudio.CommandBars.CommandBar
        Dim oBar As Microsoft.VisualStudio.CommandBars.CommandBar = GetKnownCommandBar(ApplicationRootClass & bName, bCaption)
        ' Two captions also have a "Visual Micro ..." form, so a bar saved under that caption is
        ' still found.
        If bCaption = "Arduino Boards" And oBar Is Nothing Then oBar = GetKnownCommandBar(ApplicationRootClass & bName, "Visual Micro Boards")
        If bCaption = "Arduino Serial Communications" And oBar Is Nothing Then oBar = GetKnownCommandBar(ApplicationRootClass & bName, "Visual Micro Serial Communications")
        ' A bar that is found has its Name set to the caption, while a new bar gets the prefixed
        ' internal name. Later lookups still work because they match on either Name or NameLocal.
        If Not (oBar Is Nothing) Then oBar.Name = bCaption
        If oBar Is Nothing Then
            TraceWrite("Create tool bar", "Begin: " & bCaption)
            ' A new toolbar is docked at the top on row 3, made visible, and given the caption as
            ' its localised name.
            oBar = Commands.AddCommandBar(ApplicationRootClass & bName, vsCommandBarType.vsCommandBarTypeToolbar)
            oBar.Name = ApplicationRootClass & bName
            oBar.Position = MsoBarPosition.msoBarTop
            oBar.RowIndex = 3
            oBar.Visible = True
            oBar.NameLocal = bCaption
            TraceWrite("Create tool bar", "End")
        End If

        Return oBar
    End Function

    ''' <summary>
    ''' Adds a "New Sketch Project" button to the Standard bar's "New Project" popup. CONTEXTS_NONE
    ''' is passed as the button's context, and errors are ignored.
    ''' </summary>
    Private Sub UICreateStandardNewProjectMenu()
        Try
            Dim oBar As Microsoft.VisualStudio.CommandBars.CommandBar = GetCommandBar("Standard")
            If oBar Is Nothing Then appMessage("Tool bar not found: Standard")

            Dim StandardAddPopup As Microsoft.VisualStudio.CommandBars.CommandBarControl
            StandardAddPopup = GetCommandBarPopup(oBar, "New Project")

            Dim ctlNewArduinoSketchMenuItem As Microsoft.VisualStudio.CommandBars.CommandBarButton
            ctlNewArduinoSketchMenuItem = AddCommandBarButton(StandardAddPopup, "StandardNewArduinoSketch", "New Sketch Project", "Create a new arduino sketch project", 0, My.Resources.ProjectNew, CONTEXTS_NONE)
            ctlNewArduinoSketchMenuItem.BeginGroup = True
        Catch ex As Exception
            'nop
        End Try


    End Sub

    ''' <summary>
    ''' Finds File &gt; Open and reuses its "RecentSketchProjectsMRU" popup if it exists; otherwise
    ''' it creates the popup, so repeated calls do not add duplicates.
    ''' </summary>
    Private Sub UICreateRecentArduinoProjectsMRU()
        Try
            Dim FileMenuPopup As Microsoft.VisualStudio.CommandBars.CommandBarPopup = GetCommandBarPopup(MenuBar, "File")
            Dim FileMenuPopupOpen As Microsoft.VisualStudio.CommandBars.CommandBarPopup = GetCommandBarPopup(FileMenuPopup, "Open")
            SketchFileOpenMRUMenu = GetCommandBarPopup(FileMenuPopupOpen, "RecentSketchProjectsMRU")
            If (SketchFileOpenMRUMenu Is Nothing) Then
                ' The popup is added to the bar behind the Open popup, because AddCommandBarPopup
                ' takes a CommandBar rather than a popup.
                SketchFileOpenMRUMenu = AddCommandBarPopup(FileMenuPopupOpen.CommandBar, "RecentSketchProjectsMRU", "Recent Sketch Projects", "Open a recent sketch project", 0, Nothing, Nothing, 1, True)
                SketchFileOpenMRUMenu.BeginGroup = True
            End If
        Catch ex As Exception
            MsgBox("Visual Micro was unable to create sketch mru list UI" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds "Sketch Project" items under File &gt; New, Open and Add, each starting a new group.
    ''' All three share one Try, so if one fails, the ones after it are not added.
    ''' </summary>
    Private Sub UICreateFileMenu()

        Try
            Dim ctlNewSketchProjectMenuItem As Microsoft.VisualStudio.CommandBars.CommandBarButton
            Dim FileMenuPopup As Microsoft.VisualStudio.CommandBars.CommandBarPopup = GetCommandBarPopup(MenuBar, "File")
            Dim FileMenuPopupNew As Microsoft.VisualStudio.CommandBars.CommandBarPopup = GetCommandBarPopup(FileMenuPopup, "New")
            ctlNewSketchProjectMenuItem = AddCommandBarButton(FileMenuPopupNew, "SolutionNewArduinoSketch", "Sketch Project", "Create a new Visual Micro sketch project", 0, My.Resources.ProjectNew)
            ctlNewSketchProjectMenuItem.BeginGroup = True

            Dim FileMenuPopupOpen As Microsoft.VisualStudio.CommandBars.CommandBarPopup = GetCommandBarPopup(FileMenuPopup, "Open")
            ctlNewSketchProjectMenuItem = AddCommandBarButton(FileMenuPopupOpen, "SolutionOpenArduinoSketch", "Sketch Project", "Open an existing Visual Micro sketch project, alternatively you can use File.Open", 0, My.Resources.ProjectOpen)
            ctlNewSketchProjectMenuItem.BeginGroup = True

            Dim FileMenuPopupAdd As Microsoft.VisualStudio.CommandBars.CommandBarPopup = GetCommandBarPopup(FileMenuPopup, "Add")
            ' Only the Add item is given CONTEXTS_SOLUTIONOPEN, which ties it to an open solution.
            ctlNewSketchProjectMenuItem = AddCommandBarButton(FileMenuPopupAdd, "SolutionAddExistingArduinoSketch", "Sketch Project", "Add an existing Visual Micro sketch project to the current solution", 0, My.Resources.ProjectOpen, CONTEXTS_SOLUTIONOPEN)
            ctlNewSketchProjectMenuItem.BeginGroup = True
        Catch ex As Exception
            'nop
        End Try


    End Sub

    ''' <summary>
    ''' Returns True unless the boards toolbar already has controls; that False result stops
    ''' CreateCommandBarItemsPerm from adding the permanent items again.
    ''' </summary>
    Private Function SetupCustomToolBars() As Boolean
        SetupCustomToolBars = True

        TorveZaToolBarBoards = GetAddInBar("ToolBarBoards", "Arduino Boards")
        If TorveZaToolBarBoards IsNot Nothing AndAlso TorveZaToolBarBoards.Controls.Count > 0 Then
            TraceWrite("Permanent Items Setup Requested", " - Exiting setup because some controls already exist")
            SetupCustomToolBars = False
            Exit Function
        End If

        ' The ports toolbar is only fetched or created when setup goes ahead.
        TorveZaToolBarPorts = GetAddInBar("ToolBarPorts", "Arduino Serial Communications")
        TraceWrite("Adding", "Toolbar and combos")

        'add new combo
        If TorveZaToolBarBoards.FindControl(Type.Missing, Type.Missing, "ArduinoBoardsComboBox") Is Nothing Then
            ' FindControl's third argument is the control Tag, so each control is added only if no
            ' control with that tag exists. The boards combo is 260 wide; the ports combo is given
            ' width 0.
            TorveZaToolBarBoardsCombo = AddCommandBarComboBox(TorveZaToolBarBoards, "ArduinoBoardsComboBox", "Micro Boards", 260, Nothing, 0, " ", -1)
        End If

        If TorveZaToolBarPorts.FindControl(Type.Missing, Type.Missing, "ArduinoSerialPortsComboBox") Is Nothing Then
            TorveZaToolBarPortsCombo = AddCommandBarComboBox(TorveZaToolBarPorts, "ArduinoSerialPortsComboBox", "Serial Ports", 0, Nothing, 0, " ", -1)
        End If

        If TorveZaToolBarPorts.FindControl(Type.Missing, Type.Missing, "ToolsSerialMonitor2") Is Nothing Then
            Dim ctlNewBoardsExistingBoardsMenuItem As Microsoft.VisualStudio.CommandBars.CommandBarButton
            ' The serial monitor button has no caption, only an image and a tooltip.
            ctlNewBoardsExistingBoardsMenuItem = AddToolBarButton(TorveZaToolBarPorts, "ToolsSerialMonitor2", "", "Show the serial monitor tool window", 250, -1,
                My.Resources.SerialMonitor, 0)
        End If

        Try
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Looks for a control on p by Tag first and then by exact Caption; an empty tag or caption
    ''' skips that search. Returns Nothing for a null bar or when nothing matches.
    ''' </summary>
    Private Function FindControlByTagOrCaption(ByVal p As Microsoft.VisualStudio.CommandBars.CommandBar, ByVal sTag As String, ByVal sCaption As String) As Microsoft.VisualStudio.CommandBars.CommandBarControl

        If p Is Nothing Then Return Nothing

        Dim o As Microsoft.VisualStudio.CommandBars.CommandBarControl = Nothing
        If sTag <> "" Then
            o = p.FindControl(Type.Missing, Type.Missing, sTag)
            If Not (o Is Nothing) Then
                Return o
            End If
        End If
        If sCaption <> "" Then
            If o Is Nothing Then
                For Each oc As Microsoft.VisualStudio.CommandBars.CommandBarControl In p.Controls
                    If oc.Caption = sCaption Then
                        Return oc
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Restores the toolbar and combo references for a session where the bars already exist. It
    ''' does nothing once TorveZaToolBarBoards is set, so it runs at most until the boards bar is
    ''' obtained.
    ''' </summary>
    Private Sub GetCustomToolBarObjects()
        Try
            If Not TorveZaToolBarBoards Is Nothing Then Exit Sub
            TraceWrite("Get", "CustomToolBarObjects")
            TorveZaToolBarBoards = GetAddInBar("ToolBarBoards", "Arduino Boards")
            TorveZaToolBarPorts = GetAddInBar("ToolBarPorts", "Arduino Serial Communications")

            ' Each combo is found by its tag or caption; the values match those
            ' SetupCustomToolBars uses when it creates the combos.
            TorveZaToolBarBoardsCombo = FindControlByTagOrCaption(TorveZaToolBarBoards, "ArduinoBoardsComboBox", "Micro Boards")
            TorveZaToolBarPortsCombo = FindControlByTagOrCaption(TorveZaToolBarPorts, "ArduinoSerialPortsComboBox", "Serial Ports")

        Catch ex As Exception
            TraceWrite("*GetCustomToolBarObjects", ex.Message)
        End Try

        Try
        Catch ex As Exception
        End Try


    End Sub

#End Region

#Region " Com Food "

    #Region "Properties"

    #End Region

#End Region

End Class
