' Builds the Visual Studio menu and toolbar entries for Arduino sketch work. Lookup helpers find
' the Standard and Project command bars, the main menu popups, and popups found again by their
' Tag. Setup routines add Arduino buttons and popups through these helpers. The factory functions
' share two name-keyed collections, CommandsCreated and ControlsCreated, and DeleteControl later
' removes controls through ControlsCreated. A command is first looked up as ApplicationRootClass
' plus the button name and is created with AddNamedCommand2 only when that lookup fails. The Tag
' getters return Nothing until the matching setup routine has tagged the popup.
Imports EnvDTE
Imports EnvDTE80
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.CommandBars
Imports Visual.Micro.TorneZaAPI.debug

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Asks GetCommandBar for the bar named Project. ProjectBarAddItemControl and the second pass
    ''' of SetupStandardBarMenuAddItem rely on this result.
    ''' </summary>
    Friend Function GetProjectBar() As CommandBar
        Dim Bar As CommandBar = Nothing
        ' Errors are traced, as in GetStandardBar. A missing bar returns
        ' Nothing after a message.
        Try
            Bar = GetCommandBar("Project", "")

            If (Bar Is Nothing) Then
                appMessage("Tool bar not found: Project")
            End If

        Catch e As Exception
            TraceWrite("*GetProjectBar", "Unable to get control" + vbCrLf + e.Message, False)
        End Try
        Return Bar
    End Function

    ''' <summary>
    ''' Same pattern as GetProjectBar, for the Standard bar. A missing bar shows a message and an
    ''' exception is only traced, so either way the caller receives Nothing.
    ''' </summary>
    Friend Function GetStandardBar() As CommandBar
        Dim Bar As CommandBar = Nothing
        Try
            Bar = GetCommandBar("Standard", "")

            If (Bar Is Nothing) Then
                appMessage("Tool bar not found: Standard")
            End If
        Catch e As Exception
            TraceWrite("*GetStandardBar", "Unable to get control" + vbCrLf + e.Message, False)
        End Try
        Return Bar
    End Function

    ''' <summary>
    ''' Finds the popup captioned Add on the Project bar. The control is held as CommandBarControl
    ''' and narrowed to CommandBarPopup on return. An exception from either lookup leaves the result
    ''' Nothing.
    ''' </summary>
    Friend ReadOnly Property ProjectBarAddItemControl As CommandBarPopup
        Get
            Dim barItem As CommandBarControl = Nothing
            Try
                barItem = GetCommandBarPopup(GetProjectBar(), "Add")
            Catch e As Exception
                TraceWrite("*ProjectBarAddItemControl", "Unable to get control" + vbCrLf + e.Message, False)
            End Try
            Return barItem
        End Get
    End Property

    ''' <summary>
    ''' Finds the popup captioned Add Item on the Standard bar, with the same Nothing-on-error
    ''' behaviour as ProjectBarAddItemControl.
    ''' </summary>
    Friend ReadOnly Property StandardBarAddItemControl As CommandBarPopup
        Get
            Dim barItem As CommandBarControl = Nothing
            Try
                barItem = GetCommandBarPopup(GetStandardBar(), "Add Item")
            Catch e As Exception
                TraceWrite("*StandardBarAddItemControl", "Unable to get control" + vbCrLf + e.Message, False)
            End Try
            Return barItem
        End Get
    End Property

    ''' <summary>
    ''' Adds the same four new-file buttons twice: on pass 0 under the Standard bar's Add Item
    ''' popup, on pass 1 under the Project bar's Add popup. Both passes use the same button names.
    ''' Because the whole loop is inside one Try, an exception on pass 0 also skips pass 1.
    ''' </summary>
    Private Sub SetupStandardBarMenuAddItem()
        Try
            Dim bar As CommandBarControl
            For i As Integer = 0 To 1
                Dim buttontype As CommandBarControl = Nothing
                If i = 0 Then
                    buttontype = StandardBarAddItemControl
                ElseIf i = 1 Then
                    buttontype = ProjectBarAddItemControl
                End If
                ' All four buttons get the project-active context list.
                Dim contexts() As Object = CONTEXTS_PROJECTACTIVE
                bar = AddCommandBarButton(buttontype, "StandardAddItemArduinoCode", "Add empty Arduino .ino file", "Add one new .pde to project", 0, My.Resources.NewCodeFile, contexts, 0)
                ' BeginGroup on the first button draws a separator, so the four Arduino entries
                ' form their own group in the popup.
                bar.BeginGroup = True
                bar = AddCommandBarButton(buttontype, "StandardAddItemArduinoCCode", "Add empty Arduino .c file and header", "Add one new .c and one new .h to the project", 0, My.Resources.NewCCodeFile, contexts, 0)
                bar = AddCommandBarButton(buttontype, "StandardAddItemArduinoCppCode", "Add empty Arduino .cpp file and header", "Add one new .cpp and one new .h to the project", 0, My.Resources.NewCppCodeFile, contexts, 0)
                bar = AddCommandBarButton(buttontype, "StandardAddItemArduinoCppClass", "Add new Arduino .cpp class file and header", "Add a new .cpp and .h, automatically create a basic class", 0, My.Resources.NewCppCodeFile, contexts, 0)
            Next

        Catch e As Exception
            TraceWrite("*SetupStandardBarMenuAddItem", "Unable to get/create control" + vbCrLf + e.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Parameterized property that returns the top-level MenuBar popup named sName. MenuBarDebug
    ''' and MenuBarProject are fixed-name forms of the same lookup.
    ''' </summary>
    Friend ReadOnly Property GetMenuBar(ByVal sName As String) As CommandBarPopup
        Get
            Dim Debug As CommandBarPopup = GetCommandBarPopup(MenuBar, sName)

            Return Debug
        End Get
    End Property

    Friend ReadOnly Property MenuBarDebug As CommandBarPopup
        Get
            Dim Debug As CommandBarPopup = GetCommandBarPopup(MenuBar, "Debug")

            Return Debug
        End Get
    End Property

    ''' <summary>
    ''' Every access repeats the lookup. The setup routines and the Tag getters below all start from
    ''' this popup.
    ''' </summary>
    Friend ReadOnly Property MenuBarProject As CommandBarPopup
        Get
            Dim Project As CommandBarPopup = GetCommandBarPopup(MenuBar, "Project")

            Return Project
        End Get
    End Property

    ''' <summary>
    ''' Fills a library popup with the Core and User sub-popups, then two buttons that each start a
    ''' new group. AddSubPopup inserts at position 1, so User, added second, ends up above Core. The
    ''' tags StandardAddItemLibsMenuArduino and StandardAddItemLibsMenuUser are the ones
    ''' GetMenuBarProjectAddLibCore and GetMenuBarProjectAddLibUser search for.
    ''' </summary>
    Friend Sub AddLibsMenuHeaders(ByVal oBar As CommandBarPopup)
        Try
            AddSubPopup(oBar, "StandardAddItemLibsMenuArduino", "Core", "Library folders", 0)
            AddSubPopup(oBar, "StandardAddItemLibsMenuUser", "User", "User libraries", 0)
            Dim bar As CommandBarControl = AddCommandBarButton(oBar, "ToolsInstallFromZip", "Install new library from .Zip", "Add a new library to your configuration so that it appears on the libraries menu", 0, Nothing, Nothing, 0)
            bar.BeginGroup = True
            bar = AddCommandBarButton(oBar, "LibsMenuRefresh", "Reload libraries", "Refresh the libraries menus. Detect new libraries and remove deleted libraries", 1759, Nothing, Nothing, 0)
            bar.BeginGroup = True
        Catch e As Exception
            ' Unlike the other routines, a failure here is shown to the user instead of traced.
            ' Any items after the failing step are not added.
            MsgBox("Unable to create library headers menu")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the Project menu popup and the project-active contexts. An exception during the
    ''' lookup is traced.
    ''' </summary>
    Friend Sub SetupMenuBarBuild()
        Try
            Dim oBar As CommandBarPopup = MenuBarProject
            Dim contexts As Object() = CONTEXTS_PROJECTACTIVE
        Catch e As Exception
            TraceWrite("*SetupMenuBarBuild", "Unable to get control" + vbCrLf + e.Message, False)
        End Try
    End Sub

    Friend Sub SetupMenuBarDebug()
    End Sub

    ''' <summary>
    ''' Appends the sketch publishing and upload buttons and the source-visibility toggle to the
    ''' Project menu. Every button uses the project-active context list.
    ''' </summary>
    Friend Sub SetupMenuBarProject()
        Try
            Dim oBar As CommandBarPopup = MenuBarProject
            Dim contexts As Object() = CONTEXTS_PROJECTACTIVE

            ' The Publish button starts a new group, which separates the Arduino entries from the
            ' existing Project menu items.
            Dim bar As CommandBarControl = AddCommandBarButton(oBar, "SketchUploadWwwFiles", "Publish Www Sketch Files", "Upload the web server files contained in the 'www' sub folder of the current sketch to the selected network host (Example: Arduino Yun)", 610, Nothing, contexts, 0)
            bar.BeginGroup = True

            bar = AddCommandBarButton(oBar, "SketchUploadLastBuild", "Upload Last Sketch Build", "Upload the build for the currently selected hardware using the current upload settings", 186, Nothing, contexts, 0)
            ' The inner Try means a failure while reading settings skips only the import button;
            ' the Show button below is still added.
            Try
                ' The import button appears only when the ProjectCanImportSketchApi setting reads
                ' "1" or "true". Because Or does not short-circuit, GetProperty is called twice.
                If ProductManager.Settings.GetProperty("ProjectCanImportSketchApi") = "1" Or ProductManager.Settings.GetProperty("ProjectCanImportSketchApi") = "true" Then
                    bar = AddCommandBarButton(oBar, "StandardAddItemImportAllFiles", "Import Sketch Core and Library Sources", "Import a copy of all system and library files in/out of the current project. Does not affect compiler and is not recommended for normal use.", 0, Nothing, contexts, 0)
                    bar.BeginGroup = True
                End If
            Catch
            End Try
            ' The Show button starts its own group, so it is separated from the upload or import
            ' entries above it.
            bar = AddCommandBarButton(oBar, "StandardAddItemShowAllFiles", "Show Sketch Core and Library Sources", "Toggle/link all system and library files source in/out of the current project. Does not affect compiler and is not recommended for normal use.", 0, My.Resources.VisualMicroSmall, contexts, 0)
            bar.BeginGroup = True
        Catch e As Exception
            TraceWrite("*SetupMenuBarProject", "Unable to get/create control" + vbCrLf + e.Message, False)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts two temporary popups at the top of the Project menu: the new-file popup at position
    ''' 1 and the library popup at position 2. Their tags, StandardAddItemArduino and
    ''' StandardAddItemLibsMenu, are the ones GetMenuBarProjectNewItemMenu and
    ''' GetMenuBarProjectAddLibsMenu look up.
    ''' </summary>
    Friend Sub SetupMenuBarProjectTemp()
        Try
            Dim oBar As CommandBarPopup = MenuBarProject
            Dim contexts As Object() = CONTEXTS_PROJECTACTIVE

            Dim bar As CommandBarPopup = AddCommandBarPopup(oBar, "StandardAddItemArduino", "Add New Arduino Code", "Add a new file(s) to the current sketch project", 0, My.Resources.LibraryAdd, contexts, 1, True)
            bar.BeginGroup = True
            ' The popup is filled right after creation, while the reference is still at hand.
            CreateMenuBarProjectNewItemSubMenu(bar)

            ' Position 2 places the library popup directly below the new-file popup created just
            ' above.
            bar = AddCommandBarPopup(oBar, "StandardAddItemLibsMenu", "Add/Import Arduino Library", "Library groups", 0, My.Resources.LibraryAdd, contexts, 2, True)
            AddLibsMenuHeaders(bar)

        Catch e As Exception
            TraceWrite("*SetupMenuBarProjectTemp", "Unable to get control" + vbCrLf + e.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the same four new-file items as SetupStandardBarMenuAddItem, using names distinct from
    ''' those, so their commands and dictionary entries do not clash. Errors are swallowed silently,
    ''' and any items after a failure are missing.
    ''' </summary>
    Private Sub CreateMenuBarProjectNewItemSubMenu(ByVal oBar As CommandBarPopup)
        Dim contexts() As Object = CONTEXTS_PROJECTACTIVE
        Try
            Dim bar As CommandBarControl = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCode", "Add empty Arduino .ino file", "Add one new .pde to project", 0, My.Resources.NewCodeFile, contexts, 0)
            bar.BeginGroup = True
            bar = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCCode", "Add empy Arduino .c file and header", "Add one new .c and one new .h to the project", 0, My.Resources.NewCCodeFile, contexts, 0)
            bar = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCppCode", "Add empty Arduino .cpp file and header", "Add one new .cpp and one new .h to the project", 0, My.Resources.NewCppCodeFile, contexts, 0)
            bar = AddCommandBarButton(oBar, "ProjectAddItemArduinoCppClass", "Add new Arduino .cpp class file and header", "Add a new .cpp and .h, automatically create a basic class", 0, My.Resources.NewCppCodeFile, contexts, 0)
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' FindControl's third argument matches the Tag, so this returns the popup
    ''' SetupMenuBarProjectTemp tagged StandardAddItemArduino, or Nothing if it has not been
    ''' created.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectNewItemMenu As CommandBarPopup
        Get
            Dim oBar As CommandBarPopup = MenuBarProject.CommandBar.FindControl(, , "StandardAddItemArduino")
            Return oBar
        End Get
    End Property

    ''' <summary>
    ''' Looks up the popup tagged StandardAddItemBoards on the Project menu by Tag. The result is
    ''' Nothing when no such control exists.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectBoardsMenu As CommandBarPopup
        Get
            Dim oBar As CommandBarPopup = MenuBarProject.CommandBar.FindControl(, , "StandardAddItemBoards")
            Return oBar
        End Get
    End Property

    ''' <summary>
    ''' Returns the library popup tagged by SetupMenuBarProjectTemp. The Core, User and Parent
    ''' getters below search inside it.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibsMenu As CommandBarPopup
        Get
            Dim oBar As CommandBarPopup = MenuBarProject.CommandBar.FindControl(, , "StandardAddItemLibsMenu")
            Return oBar
        End Get
    End Property
    ''' <summary>
    ''' Searches only the library popup's own bar. It therefore depends on both
    ''' SetupMenuBarProjectTemp and AddLibsMenuHeaders having run.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibCore As CommandBarPopup
        Get
            Dim oBar As CommandBarPopup = GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(, , "StandardAddItemLibsMenuArduino")
            Return oBar
        End Get
    End Property
    ''' <summary>
    ''' Same dependency as GetMenuBarProjectAddLibCore, for the User popup.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibUser As CommandBarPopup
        Get
            Dim oBar As CommandBarPopup = GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(, , "StandardAddItemLibsMenuUser")
            Return oBar
        End Get
    End Property
    ''' <summary>
    ''' Same nested lookup, for the tag StandardAddItemLibsMenuParent.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibParent As CommandBarPopup
        Get
            Dim oBar As CommandBarPopup = GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(, , "StandardAddItemLibsMenuParent")
            Return oBar
        End Get
    End Property

    Private Sub SetContext_StandardBarMenuAddItem(ByVal isSketch As Boolean)
        Try
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Create a toolbar combobox.
    ''' </summary>
    Public Function AddCommandBarCombo(ByVal oBar As CommandBar, _
                                    ByVal buttonName As String, _
                                    Optional ByVal Caption As String = "",
                                    Optional ByVal DefaultItemText As String = Nothing, _
                                    Optional ByVal Hint As String = Nothing, _
                                    Optional ByVal oPic As Object = Nothing, _
                                    Optional ByVal contexts() As Object = Nothing _
                                    ) As CommandBarComboBox

        ' Looks up the fully qualified command name. If the command does not exist, the lookup
        ' throws; the Catch leaves command Nothing so it is created below.
        Dim command As EnvDTE.Command = Nothing
        Try
            command = Commands.Item(ApplicationRootClass + buttonName)
        Catch
            ' Command does not exist!
        End Try

        ' Add a command using the macros addin.
        If command Is Nothing Then
            ' A new command starts as supported but invisible and is registered as a drop-down
            ' combo with the given contexts.
            command = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, Hint, False, Nothing, contexts, vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible, 64, vsCommandControlType.vsCommandControlTypeDropDownCombo)
        Else
            Dim empty As String = ""
        End If
        ' Unlike AddToolBarButton, neither this Add nor the ControlsCreated Add below is preceded
        ' by a ContainsKey check, so each buttonName is expected here only once.
        CommandsCreated.Add(buttonName, command)

        ' Add a button to the toolbar that exists.
        Dim btn As CommandBarComboBox = command.AddControl(oBar, 1)
        ' The control was placed at position 1, the front of the bar, and is recorded under the
        ' same key as its command.
        ControlsCreated.Add(buttonName, btn)
        btn.Caption = Caption
        btn.Tag = buttonName

        ' The tooltip is set only when a hint was passed.
        If Not (Hint Is Nothing) Then
            btn.TooltipText = Hint
        End If

        Return btn
    End Function

    ''' <summary>
    ''' Create a toolbar dropdown menu that can hold many items.
    ''' </summary>
    Public Function AddCommandBarPopup(ByVal oBar As CommandBarPopup, _
                                    ByVal buttonName As String, _
                                    ByVal bCaption As String, _
                                    ByVal bHint As String, _
                                    Optional ByVal bIcon As Integer = 0, _
                                    Optional ByVal oPic As Object = Nothing, _
                                    Optional ByVal contexts() As Object = Nothing,
                                    Optional ByVal iPos As Integer = 1,
                                    Optional ByVal Temporary As Boolean = True) As CommandBarPopup
        ' Builds a popup directly with Controls.Add, with no DTE command behind it, and returns
        ' Nothing if anything throws.
        Dim Popup As CommandBarPopup = Nothing

        Try
            ' A position below 1 means append: on a popup with 5 controls, an iPos of 0 becomes 6.
            If (iPos < 1) Then
                iPos = oBar.Controls.Count + 1
            End If
            ' Arguments are type, Id, Parameter, Before and Temporary. Temporary controls are not
            ' saved with the host's command bar layout.
            Popup = oBar.Controls.Add(MsoControlType.msoControlPopup, Type.Missing, buttonName, iPos, Temporary)
            Popup.Caption = bCaption
            ' The Tag is what later FindControl lookups match on.
            Popup.Tag = buttonName
            Popup.TooltipText = bHint
            ControlsCreated.Add(buttonName, Popup)
        Catch e As Exception
        End Try
        Return Popup
    End Function

    ''' <summary>
    ''' Create a toolbar dropdown menu that can hold many items. It should be a child.
    ''' </summary>
    Public Function AddSubPopup(ByVal oContainer As CommandBarPopup, _
                                        ByVal buttonName As String, _
                                        ByVal bCaption As String, _
                                        ByVal bHint As String, _
                                        ByVal bIcon As Integer) As CommandBarPopup
        Dim Popup As CommandBarPopup = Nothing

        ' Find if the toolbar exists.
        Try
            ' Looks up an existing child by caption, so a repeated call reuses the popup rather
            ' than adding a second one. A missing caption throws and is ignored.
            Popup = oContainer.Controls.Item(bCaption)
        Catch e As Exception

        End Try
        ' If the control is not found, add it
        If Popup Is Nothing Then
            ' New sub-popups are inserted at position 1, so each later addition lands above the
            ' earlier ones.
            Popup = oContainer.Controls.Add(MsoControlType.msoControlPopup, Type.Missing, buttonName, 1, True)
            Popup.Caption = bCaption
            Popup.Tag = buttonName
            Popup.TooltipText = bHint
        End If
        ' The dictionary Add runs for both a reused and a new popup.
        ControlsCreated.Add(buttonName, Popup)
        Return Popup
    End Function

    ''' <summary>
    ''' Create a toolbar dropdown menu that can hold many items. It should be a child.
    ''' </summary>
    Public Function AddToolBarPopup(ByVal oContainer As CommandBar, _
                                        ByVal buttonName As String, _
                                        ByVal bCaption As String, _
                                        ByVal bHint As String, _
                                        ByVal bIcon As Integer, _
                                        Optional ByVal Position As Integer = -1) As CommandBarPopup
        Dim Popup As CommandBarPopup = Nothing

        ' A name already recorded in ControlsCreated returns that control without checking which
        ' container it belongs to.
        If ControlsCreated.ContainsKey(buttonName) Then
            Return ControlsCreated(buttonName)
        End If

        ' Find if the toolbar exists.
        Try
            ' Searches oContainer for an existing popup with this tag before creating one.
            Popup = oContainer.FindControl(MsoControlType.msoControlPopup, , buttonName)
        Catch e As Exception

        End Try
        ' If the control is not found, add it
        If Popup Is Nothing Then
            ' A new popup goes in at position 1, ahead of the container's existing controls.
            Dim btn As CommandBarControl = _
                oContainer.Controls.Add(MsoControlType.msoControlPopup, Type.Missing, buttonName, 1, True)
            Popup = btn
            Popup.Caption = bCaption
            Popup.Tag = buttonName
            Popup.TooltipText = bHint
        End If
        ControlsCreated.Add(buttonName, Popup)
        Return Popup
    End Function


    Public Sub TestContextMenuItemClicked(ByVal p As String)
        Dim test As String = ""
    End Sub
    Public Sub TestContextMenuItemClicked()
        Dim test As String = ""
    End Sub

    ''' <summary>
    ''' Reuses or creates the named command, records it, optionally binds a shortcut, then deletes
    ''' any control with the same tag and adds a fresh one. A repeated setup therefore replaces the
    ''' button instead of duplicating it.
    ''' </summary>
    Public Function AddToolBarButton(ByVal oContainer As CommandBar, _
                                     ByVal Buttonname As String, _
                                     ByVal bCaption As String, _
                                     ByVal bHint As String, _
                                     ByVal bIcon As Integer, _
                                     Optional ByVal Position As Integer = -1, _
                                     Optional ByVal oPic As Object = Nothing,
                                     Optional ByVal cmdStyle As vsCommandStyle = 0,
                                     Optional ByVal keyBinding As String = "") As CommandBarButton

        ' Add a command using the macros addin
        Dim command As EnvDTE.Command = Nothing
        Dim btn As CommandBarButton = Nothing
        Try
            command = Commands.Item(ApplicationRootClass + Buttonname)
        Catch
            ' Command does not exist!
        End Try

        ' Passed as the MSOButton argument, which tells AddNamedCommand2 whether the picture is an
        ' Office face id rather than a bitmap.
        Dim bIsIcon As Boolean = False
        If (command IsNot Nothing) Then
            '  Just using the existing command
        Else
            ' Style defaults only apply when cmdStyle was left at 0. With oPic and an empty
            ' caption, the button is picture-only and the hint becomes the caption. With oPic and
            ' a caption, it shows picture and text. Without oPic it shows text, and a bIcon of 0
            ' or more is passed as the face id.
            If Not (oPic Is Nothing) Then
                If bCaption = "" Then
                    If cmdStyle = 0 Then
                        cmdStyle = vsCommandStyle.vsCommandStylePict
                    End If
                    bCaption = bHint
                Else
                    If cmdStyle = 0 Then
                        cmdStyle = vsCommandStyle.vsCommandStylePictAndText
                    End If
                End If
            Else
                If cmdStyle = 0 Then
                    cmdStyle = vsCommandStyle.vsCommandStyleText
                End If
                If bIcon > -1 Then
                    bIsIcon = True
                    oPic = bIcon
                    If cmdStyle = 0 Then
                        cmdStyle = vsCommandStyle.vsCommandStylePictAndText
                    End If

                End If

            End If

            Dim status As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            Dim contexts As Object() = Nothing
            command = Commands.AddNamedCommand2(_addInInstance, "" & Buttonname, bCaption, bHint, bIsIcon, oPic, contexts, status, cmdStyle, vsCommandControlType.vsCommandControlTypeButton)

        End If


        ' The guarded Add makes repeated calls with the same name safe.
        If CommandsCreated.ContainsKey(Buttonname) = False Then
            CommandsCreated.Add(Buttonname, command)
        End If

        ' Both operands of And are evaluated, which is harmless here. A binding string the IDE
        ' rejects throws, the exception is ignored, and the button is still created.
        If Not String.IsNullOrEmpty(keyBinding) And (command IsNot Nothing) Then
            Try
                command.Bindings = keyBinding
            Catch ex2 As Exception
            End Try

        End If

        Try
            ' FindControl matches on Tag. An existing button is removed so the new control below
            ' replaces it.
            btn = oContainer.FindControl(, , Buttonname)
            ' If the button exists, then delete it
            If Not (btn Is Nothing) Then
                btn.Delete()
                btn = Nothing
            End If
        Catch ex5 As Exception

        End Try
        ' Position -1 appends: a bar with 3 controls receives the button at position 4.
        If (Position = -1) Then
            Position = oContainer.Controls.Count + 1
        End If

        Try
            ' add the button to the bar
            btn = command.AddControl(oContainer, Position)
            btn.Tag = Buttonname
            btn.TooltipText = bHint
            ' Only the first control recorded under a name is kept in ControlsCreated.
            If Not ControlsCreated.ContainsKey(Buttonname) Then
                ControlsCreated.Add(Buttonname, btn)

            End If

        Catch ex As Exception
            TraceWrite("*AddToolBarButton", "Exception creating button " + Buttonname + ": " + ex.ToString, False)
        End Try
        Return btn
    End Function

    ''' <summary>
    ''' Deletes a control that the factories recorded in ControlsCreated. It returns True only when
    ''' the name was found and Delete succeeded; an empty name, an unknown name or an exception
    ''' gives False.
    ''' </summary>
    Private Function DeleteControl(ByVal ctlName As String) As Boolean
        Try
            If ctlName = "" Then
                Return False
            End If
            If ControlsCreated.ContainsKey(ctlName) Then
                Dim btn As CommandBarControl = ControlsCreated.Item(ctlName)
                ' The entry is removed before Delete, so a Delete that throws still drops the name
                ' from the dictionary.
                ControlsCreated.Remove(ctlName)
                btn.Delete()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Resolves sPicName inside an Icons folder next to the satellite DLL. Only a .bmp file
    ''' produces a Bitmap; a missing file or any other extension gives Nothing.
    ''' </summary>
    Private Function getPictureResource(ByVal sPicName As String) As Object
        Try
            Dim info As FileInfo = New FileInfo(_addInInstance.SatelliteDllPath)
            Dim iconFile As FileInfo = New FileInfo(info.DirectoryName & "\Icons\" & sPicName)
            If iconFile.Exists Then
                ' Lower-casing lets ".BMP" match the ".bmp" case.
                Select Case iconFile.Extension.ToLower
                    Case ".ico"
                    Case ".bmp"
                        Return New Bitmap(iconFile.FullName)
                End Select
            End If
        Catch e As Exception

        End Try
        Return Nothing
    End Function

    Public Function AddCommandBarComboBox(ByVal oBar As CommandBar, _
                                    ByVal buttonName As String, _
                                    ByVal bHint As String, _
                                    Optional ByVal width As Int32 = 0, _
                                    Optional ByVal contexts() As Object = Nothing, _
                                    Optional ByVal CmdStatusMore As Int32 = 0, _
                                    Optional ByVal Caption As String = " ", _
                                    Optional ByVal Position As Int32 = -1 _
                                    ) As CommandBarComboBox
        ' Add a command using the macros addin
        Dim command As EnvDTE.Command = Nothing
        ' Assigning the function name sets the return value, so an exception before the end
        ' returns Nothing.
        AddCommandBarComboBox = Nothing

        Try
            command = Commands.Item(ApplicationRootClass + buttonName)
        Catch
            ' Command does not exist!
        End Try
        Dim btn As CommandBarComboBox
        If command Is Nothing Then
            ' Extra status bits are ORed in. For example, a CmdStatusMore carrying an enabled flag
            ' is combined with the base supported and invisible flags.
            Dim CmdStatus As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            If Not (CmdStatusMore = 0) Then
                CmdStatus = CmdStatus Or CmdStatusMore
            End If
            Dim cmdType As Microsoft.VisualStudio.CommandBars.MsoComboStyle

            ' A blank or single-space caption, including the default " ", selects a normal combo
            ' and uses the hint as the caption. Any other caption selects label style so the text
            ' shows beside the box.
            Select Case Caption
                Case "", " "
                    cmdType = MsoComboStyle.msoComboNormal
                    Caption = bHint
                Case Else
                    cmdType = MsoComboStyle.msoComboLabel
            End Select

            command = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, bHint, False, Nothing, contexts, CmdStatus, cmdType, vsCommandControlType.vsCommandControlTypeDropDownCombo)
        End If
        ' add the button to the bar
        If CommandsCreated.ContainsKey(buttonName) = False Then
            CommandsCreated.Add(buttonName, command)
        End If
        ' An existing control with this tag is kept and returned. Otherwise a newly added
        ' control is returned.
        btn = oBar.FindControl(, , buttonName)
        ' Position -1 appends after the bar's current controls, as in AddToolBarButton.
        If btn Is Nothing Then
            If (Position = -1) Then
                Position = oBar.Controls.Count + 1
            End If
            btn = command.AddControl(oBar, Position)
            btn.Tag = buttonName
            btn.TooltipText = bHint
        End If
        AddCommandBarComboBox = btn
        ' The returned control is recorded only when the name is not already in ControlsCreated.
        If Not ControlsCreated.ContainsKey(buttonName) Then
            ControlsCreated.Add(buttonName, AddCommandBarComboBox)
        End If
    End Function


End Class
