' Builds and looks up the add-in's entries in the Visual Studio command bars: the Standard and
' Project toolbars, the Project menu and its library submenus. Setup routines fetch a bar or popup
' through the lookup properties, then call helpers that find or register a named EnvDTE command,
' attach a control for it, and record command and control in the shared CommandsCreated and
' ControlsCreated dictionaries keyed by button name. The button name is also stored as each
' control's Tag, which is what the later FindControl lookups search for. Many steps swallow
' exceptions, so callers often receive Nothing instead of an error.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualBasic
Imports Microsoft.VisualStudio.CommandBars
Imports processing.app.debug

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

    ' The bars

#Region " Commands etc"

    ''' <summary>
    ''' Fetches the "Project" toolbar through GetCommandBar; when it is absent the user is told via
    ''' appMessage and Nothing is returned. Exceptions are discarded without tracing, unlike
    ''' GetStandardBar.
    ''' </summary>
    Friend Function GetProjectBar() As CommandBar
        Dim cb As CommandBar = Nothing
        Try
            cb = GetCommandBar("Project", "")
            If cb Is Nothing Then appMessage("Tool bar not found: Project")
        Catch ex As Exception
        End Try
        Return cb
    End Function

    ''' <summary>
    ''' Same lookup for the "Standard" toolbar, except that a thrown exception is traced as
    ''' "*GetStandardBar" before Nothing is returned.
    ''' </summary>
    Friend Function GetStandardBar() As CommandBar
        Dim cb As CommandBar = Nothing
        Try
            cb = GetCommandBar("Standard", "")
            If cb Is Nothing Then appMessage("Tool bar not found: Standard")
        Catch ex As Exception
            TraceWrite("*GetStandardBar", "Unable to get control" + vbCrLf + ex.Message, False)
        End Try
        Return cb
    End Function

    ''' <summary>
    ''' Resolves the "Add" popup on the Project toolbar; any exception is traced and Nothing is
    ''' returned.
    ''' </summary>
    Friend ReadOnly Property ProjectBarAddItemControl() As CommandBarPopup
        Get
            Dim cbc As CommandBarControl = Nothing
            Try
                cbc = GetCommandBarPopup(GetProjectBar(), "Add")
            Catch ex As Exception
                TraceWrite("*ProjectBarAddItemControl", "Unable to get control" + vbCrLf + ex.Message, False)
            End Try
            Return cbc
        End Get
    End Property


    ''' <summary>
    ''' Resolves the "Add Item" popup on the Standard toolbar, tracing and returning Nothing on
    ''' failure.
    ''' </summary>
    Friend ReadOnly Property StandardBarAddItemControl() As CommandBarPopup
        Get
            Dim cbc As CommandBarControl = Nothing
            Try
                cbc = GetCommandBarPopup(GetStandardBar(), "Add Item")
            Catch ex As Exception
                TraceWrite("*StandardBarAddItemControl", "Unable to get control" + vbCrLf + ex.Message, False)
            End Try
            Return cbc
        End Get
    End Property
    ''' <summary>
    ''' Adds the same three new-file buttons to two containers: pass 0 uses the Standard bar's "Add
    ''' Item" popup and pass 1 the Project bar's "Add" popup. All of them use the project-active
    ''' contexts. A single catch wraps the loop, so an exception on the first pass also skips the
    ''' second.
    ''' </summary>
    Private Sub SetupStandardBarMenuAddItem()
        Try
            For i As Integer = 0 To 1
                Dim oBar As CommandBarControl = Nothing
                If i = 0 Then
                    oBar = StandardBarAddItemControl
                ElseIf i = 1 Then
                    oBar = ProjectBarAddItemControl
                End If
                Dim cbp3 As CommandBarControl
                Dim contexts As Object() = CONTEXTS_PROJECTACTIVE
                cbp3 = AddCommandBarButton(oBar, "StandardAddItemArduinoCode", "Add New Sketch Source (.ino/.pde)", "Add one new .pde to project", 0, My.Resources.Resources.NewCodeFile, contexts, 0)
                ' BeginGroup draws a separator above the first of the three new entries in each
                ' popup.
                cbp3.BeginGroup = True
                cbp3 = AddCommandBarButton(oBar, "StandardAddItemArduinoCCode", "Add New C Item", "Add one new .c and one new .h to the project", 0, My.Resources.Resources.NewCCodeFile, contexts, 0)
                cbp3 = AddCommandBarButton(oBar, "StandardAddItemArduinoCppCode", "Add New Cpp Item", "Add one new .cpp and one new .h to the project", 0, My.Resources.Resources.NewCppCodeFile, contexts, 0)
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Looks up a top-level menu on MenuBar by name; with no Try block, any lookup exception
    ''' reaches the caller.
    ''' </summary>
    Friend ReadOnly Property GetMenuBar(ByVal sName As String) As CommandBarPopup
        Get
            Dim bar As CommandBarPopup = GetCommandBarPopup(MenuBar, sName)
            Return bar
        End Get
    End Property
    Friend ReadOnly Property MenuBarDebug() As CommandBarPopup
        Get
            Dim bar As CommandBarPopup = GetCommandBarPopup(MenuBar, "Debug")
            Return bar
        End Get
    End Property
    Friend ReadOnly Property MenuBarProject() As CommandBarPopup
        Get
            Dim bar As CommandBarPopup = GetCommandBarPopup(MenuBar, "Project")
            Return bar
        End Get
    End Property
    ''' <summary>
    ''' Fills a library popup with two empty submenus and two buttons that each start a new group.
    ''' AddSubPopup inserts every new popup at position 1, so "User", added after "Core", pushes
    ''' Core down and appears above it. A failure shows a message box rather than a trace entry.
    ''' </summary>
    Friend Sub AddLibsMenuHeaders(ByVal oBar As CommandBarPopup)
        Try
            ' The button names given here become the Tags that GetMenuBarProjectAddLibCore and
            ' GetMenuBarProjectAddLibUser search for.
            AddSubPopup(oBar, "StandardAddItemLibsMenuArduino", "Core", "Library folders", 0)
            AddSubPopup(oBar, "StandardAddItemLibsMenuUser", "User", "User libraries", 0)

            Dim cbc As CommandBarControl = AddCommandBarButton(oBar, "ToolsInstallFromZip", "Install new library from .Zip", "Add a new library to your configuration so that it appears on the libraries menu", 0, Nothing, Nothing, 0)
            cbc.BeginGroup = True

            Dim btn = AddCommandBarButton(oBar, "LibsMenuRefresh", "Reload libraries", "Refresh the libraries menus. Detect new libraries and remove deleted libraries", 1759, Nothing, Nothing, 0)
            btn.BeginGroup = True
        Catch ex As Exception
            MsgBox("Unable to create library headers menu")
        End Try
    End Sub


#Region "Menus"
    Friend Sub SetupMenuBarBuild()
        Try
            Dim c = MenuBarProject
            Dim contexts As Object() = CONTEXTS_PROJECTACTIVE

        Catch ex As Exception
            TraceWrite("*SetupMenuBarBuild", "Unable to get control" + vbCrLf + ex.Message, False)
        End Try
    End Sub
    Friend Sub SetupMenuBarDebug()
    End Sub
    ''' <summary>
    ''' Appends three commands to the Project menu, shown only in the project-active contexts.
    ''' Separators are placed above the first and the third, grouping the two upload commands apart
    ''' from the show-all-files toggle.
    ''' </summary>
    Friend Sub SetupMenuBarProject()
        Try
            Dim c = MenuBarProject
            Dim contexts As Object() = CONTEXTS_PROJECTACTIVE
            Dim cb = AddCommandBarButton(c, "SketchUploadWwwFiles", "Publish Www Sketch Files", "Upload the web server files contained in the 'www' sub folder of the current sketch to the selected network host (Example: Arduino Yun)", 610, Nothing, contexts, 0)
            cb.BeginGroup = True
            cb = AddCommandBarButton(c, "SketchUploadLastBuild", "Upload Last Sketch Build", "Upload the build for the currently selected hardware using the current upload settings", 186, Nothing, contexts, 0)
            cb = AddCommandBarButton(c, "StandardAddItemShowAllFiles", "Show Sketch Core and Library Sources", "Toggle/link all system and library files source in/out of the current project. Does not affect compiler and is not recommended for normal use.", 0, My.Resources.Resources.VisualMicroSmall, contexts, 0)
            cb.BeginGroup = True
        Catch ex As Exception
            TraceWrite("*SetupMenuBarProject", "Unable to get/create control" + vbCrLf + ex.Message, False)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts two popups at positions 1 and 2 of the Project menu, so they head that menu: the
    ''' new-file popup and the library popup. Their names are the Tags later searched for by
    ''' GetMenuBarProjectNewItemMenu and GetMenuBarProjectAddLibsMenu. If AddCommandBarPopup returns
    ''' Nothing, the next member access throws into the catch and the library popup is never
    ''' created.
    ''' </summary>
    Friend Sub SetupMenuBarProjectTemp()
        Try
            Dim c = MenuBarProject
            Dim contexts As Object() = CONTEXTS_PROJECTACTIVE
            Dim oBar As CommandBarPopup = AddCommandBarPopup(c, "StandardAddItemArduino", "Add New Arduino Code File", "Add a new file(s) to the current sketch project", 0, My.Resources.Resources.LibraryAdd, contexts, 1)
            oBar.BeginGroup = True
            CreateMenuBarProjectNewItemSubMenu(oBar)
            oBar = AddCommandBarPopup(c, "StandardAddItemLibsMenu", "Add/Import Arduino Library", "Library groups", 0, My.Resources.Resources.LibraryAdd, contexts, 2)
            AddLibsMenuHeaders(oBar)
        Catch ex As Exception
            TraceWrite("*SetupMenuBarProjectTemp", "Unable to get control" + vbCrLf + ex.Message, False)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the new-file popup with three buttons using CONTEXTS_NONE, named with a "ProjectMenu"
    ''' prefix so they differ from the toolbar buttons created in SetupStandardBarMenuAddItem.
    ''' </summary>
    Private Sub CreateMenuBarProjectNewItemSubMenu(ByVal oBar As CommandBarPopup)
        Dim btn As CommandBarControl = Nothing
        btn = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCode", "Add New Arduino Item", "Add one new .pde to project", 0, My.Resources.Resources.NewCodeFile, CONTEXTS_NONE, 0)
        btn.BeginGroup = True
        btn = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCCode", "Add New C Item", "Add one new .c and one new .h to the project", 0, My.Resources.Resources.NewCCodeFile, CONTEXTS_NONE, 0)
        btn = AddCommandBarButton(oBar, "ProjectMenuAddItemArduinoCppCode", "Add New Cpp Item", "Add one new .cpp and one new .h to the project", 0, My.Resources.Resources.NewCppCodeFile, CONTEXTS_NONE, 0)
    End Sub
    ''' <summary>
    ''' Searches the Project menu's command bar for the control whose Tag is
    ''' "StandardAddItemArduino", as set by AddCommandBarPopup; returns Nothing when no such control
    ''' exists.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectNewItemMenu() As CommandBarPopup
        Get
            Dim c = MenuBarProject
            Dim item As CommandBarPopup = CType(c.CommandBar.FindControl(, , "StandardAddItemArduino"), CommandBarPopup)
            Return item
        End Get
    End Property


    ''' <summary>
    ''' Same Tag search on the Project menu, for "StandardAddItemBoards".
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectBoardsMenu() As CommandBarPopup
        Get
            Dim c = MenuBarProject
            Dim item As CommandBarPopup = CType(c.CommandBar.FindControl(, , "StandardAddItemBoards"), CommandBarPopup)
            Return item
        End Get
    End Property

    ''' <summary>
    ''' Finds the library popup by the Tag given to it in SetupMenuBarProjectTemp.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibsMenu() As CommandBarPopup
        Get
            Dim c = MenuBarProject
            Dim item As CommandBarPopup = CType(c.CommandBar.FindControl(, , "StandardAddItemLibsMenu"), CommandBarPopup)
            Return item
        End Get
    End Property

    ''' <summary>
    ''' Two-step lookup: first the library popup, then inside its own command bar the "Core"
    ''' submenu. If the library popup is missing, reading CommandBar on Nothing throws, and nothing
    ''' here catches it.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibCore() As CommandBarPopup
        Get
            Dim item As CommandBarPopup = CType(GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(, , "StandardAddItemLibsMenuArduino"), CommandBarPopup)
            Return item
        End Get
    End Property

    ''' <summary>
    ''' Same two-step lookup for the "User" submenu.
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibUser() As CommandBarPopup
        Get
            Dim item As CommandBarPopup = CType(GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(, , "StandardAddItemLibsMenuUser"), CommandBarPopup)
            Return item
        End Get
    End Property
    ''' <summary>
    ''' Same two-step lookup for the Tag "StandardAddItemLibsMenuParent".
    ''' </summary>
    Private ReadOnly Property GetMenuBarProjectAddLibParent() As CommandBarPopup
        Get
            Dim item As CommandBarPopup = CType(GetMenuBarProjectAddLibsMenu.CommandBar.FindControl(, , "StandardAddItemLibsMenuParent"), CommandBarPopup)
            Return item
        End Get
    End Property

#End Region

    Private Sub SetContext_StandardBarMenuAddItem(ByVal isSketch As Boolean)
        Try
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Command bar manipulation helpers"
    ''' <summary>
    ''' Reuses the command named ApplicationRootClass plus buttonName when Commands.Item finds it;
    ''' otherwise it registers a new command with fixed status, style and control-type values. It
    ''' then always adds a new control at position 1 and records command and control without first
    ''' checking whether the name is already a key.
    ''' </summary>
    Public Function AddCommandBarCombo(ByVal oBar As CommandBar, ByVal buttonName As String, Optional ByVal Caption As String = "", Optional ByVal DefaultItemText As String = Nothing, Optional ByVal Hint As String = Nothing, Optional ByVal oPic As Object = Nothing, Optional ByVal contexts() As Object = Nothing) As CommandBarComboBox

        Dim cmdCombo As EnvDTE.Command = Nothing
        Try
            'Attempt to retrieve the command
            cmdCombo = Commands.Item(ApplicationRootClass & buttonName)
        Catch
        End Try

        If cmdCombo Is Nothing Then
            cmdCombo = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, Hint, False, Nothing, contexts, 17, 64, CType(32, vsCommandControlType))
        Else
            Dim a As String = ""
        End If
        CommandsCreated.Add(buttonName, cmdCombo)

        Dim cbcCombo As Object = cmdCombo.AddControl(oBar, 1)
        Dim cbc As CommandBarComboBox = DirectCast(cbcCombo, CommandBarComboBox)
        ControlsCreated.Add(buttonName, cbc)

        cbc.Caption = Caption
        cbc.Tag = buttonName
        If Hint IsNot Nothing Then
            cbc.TooltipText = Hint
        End If

        Return cbc
    End Function

    ''' <summary>
    ''' Always creates a new popup without looking for an existing one. An iPos below 1 means
    ''' append: on a bar holding 5 controls, iPos 0 becomes 6. On any exception, Nothing is
    ''' returned.
    ''' </summary>
    Public Function AddCommandBarPopup(ByVal oBar As CommandBarPopup, ByVal buttonName As String, _
            ByVal bCaption As String, ByVal bHint As String, Optional ByVal bIcon As Integer = 0, _
            Optional ByVal oPic As Object = Nothing, Optional ByVal contexts() As Object = Nothing, Optional _
            ByVal iPos As Integer = 1, Optional ByVal Temporary As Boolean = True) As CommandBarPopup
        Dim cbcp As CommandBarPopup = Nothing
        Try
            If iPos < 1 Then iPos = oBar.Controls.Count + 1
            cbcp = CType(oBar.Controls.Add(MsoControlType.msoControlPopup, System.Type.Missing, buttonName, iPos, Temporary), CommandBarPopup)
            cbcp.Caption = bCaption
            cbcp.Tag = buttonName
            cbcp.TooltipText = bHint
            ControlsCreated.Add(buttonName, cbcp)
        Catch ex As Exception

        End Try
        Return cbcp
    End Function

    ''' <summary>
    ''' Reuses a popup already in the container under the same caption, leaving its Tag and tooltip
    ''' unchanged; otherwise it creates a temporary popup at position 1. In both cases the popup is
    ''' recorded under buttonName.
    ''' </summary>
    Public Function AddSubPopup(ByVal oContainer As CommandBarPopup, ByVal buttonName As String, ByVal bCaption As String, ByVal bHint As String, ByVal bIcon As Integer) As CommandBarPopup
        Dim cbcp As CommandBarPopup = Nothing
        Try
            cbcp = CType(oContainer.Controls.Item(bCaption), CommandBarPopup)
        Catch ex As Exception
        End Try

        If cbcp Is Nothing Then
            cbcp = CType(oContainer.Controls.Add(MsoControlType.msoControlPopup, System.Type.Missing, buttonName, 1, True), CommandBarPopup)
            cbcp.Caption = bCaption
            cbcp.Tag = buttonName
            cbcp.TooltipText = bHint
        End If

        ControlsCreated.Add(buttonName, cbcp)
        Return cbcp
    End Function

    ''' <summary>
    ''' Resolves a toolbar popup in three steps: the ControlsCreated cache by name, then a
    ''' FindControl search by Tag on the toolbar, and only then creation at position 1. Repeated
    ''' calls with the same name therefore return the cached object.
    ''' </summary>
    Public Function AddToolBarPopup(ByVal oContainer As CommandBar, ByVal buttonName As String, ByVal bCaption As String, ByVal bHint As String, ByVal bIcon As Integer, Optional ByVal Position As Integer = -1) As CommandBarPopup
        Dim cbcp As CommandBarPopup = Nothing
        If ControlsCreated.ContainsKey(buttonName) Then
            Return CType(ControlsCreated(buttonName), CommandBarPopup)
        End If
        Try
            cbcp = CType(oContainer.FindControl(MsoControlType.msoControlPopup, , buttonName), CommandBarPopup)
        Catch ex As Exception

        End Try

        If cbcp Is Nothing Then
            Dim cbc As CommandBarControl = oContainer.Controls.Add(MsoControlType.msoControlPopup, System.Type.Missing, buttonName, 1, True)
            cbcp = CType(cbc, CommandBarPopup)
            cbcp.Caption = bCaption
            cbcp.Tag = buttonName
            cbcp.TooltipText = bHint

        End If
        ControlsCreated.Add(buttonName, cbcp)
        Return cbcp
    End Function
    Public Sub TestContextMenuItemClicked(ByVal p As String)
        Dim a As String = ""
    End Sub
    Public Sub TestContextMenuItemClicked()
        Dim a As String = ""
    End Sub
    ''' <summary>
    ''' Reuses or registers the command, then always replaces any control on the container carrying
    ''' the same Tag with a freshly added one. The control is appended unless a Position is given,
    ''' and on failure the result is Nothing.
    ''' </summary>
    Public Function AddToolBarButton(ByVal oContainer As CommandBar, ByVal Buttonname As String, ByVal bCaption As String, ByVal bHint As String, ByVal bIcon As Integer, Optional ByVal Position As Integer = -1, Optional ByVal oPic As Object = Nothing, Optional ByVal cmdStyle As vsCommandStyle = 0, Optional ByVal keyBinding As String = "") As CommandBarButton
        Dim cmdB As EnvDTE.Command = Nothing
        Dim cbcb As CommandBarButton = Nothing
        Try
            cmdB = Commands.Item(ApplicationRootClass & Buttonname)
        Catch

        End Try

        ' When no picture is given and bIcon is 0 or more, bIcon becomes the bitmap argument with
        ' the built-in icon flag set; for example, bIcon -1 with caption "Build" and no picture
        ' ends up as a text-only command.
        Dim useStandardIcons As Boolean = False
        If cmdB IsNot Nothing Then


        Else

            'GUESS THE STYLE
            If oPic IsNot Nothing Then
                ' A picture with no caption gives a picture-only style and moves the hint into the
                ' caption. A caller-supplied non-zero cmdStyle is never overridden.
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
                If bIcon > -1 Then
                    useStandardIcons = True
                    oPic = bIcon
                    If cmdStyle = 0 Then
                        cmdStyle = vsCommandStyle.vsCommandStylePictAndText
                    End If
                End If
                If cmdStyle = 0 Then
                    cmdStyle = vsCommandStyle.vsCommandStyleText
                End If
            End If
            'DECLARE 
            Dim StatusFlags As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            'CREATE THE COMMAND
            cmdB = Commands.AddNamedCommand2(_addInInstance, "" & Buttonname, bCaption, bHint, useStandardIcons, oPic, Nothing, StatusFlags, cmdStyle)
        End If
        ' The guard keeps a repeated call from adding the same name to CommandsCreated twice.
        If Not CommandsCreated.ContainsKey(Buttonname) Then
            CommandsCreated.Add(Buttonname, cmdB)
        End If
        ' An empty keyBinding leaves existing bindings unchanged, and errors from assigning
        ' Bindings are ignored.
        If Not String.IsNullOrEmpty(keyBinding) And cmdB IsNot Nothing Then
            Try
                cmdB.Bindings = keyBinding
            Catch ex As Exception
                'frigging //visual studio exceptions 

            End Try
        End If

        'always create a new control 
        Try
            ' Deleting the old control first means repeated calls do not stack duplicate buttons
            ' on the same bar.
            cbcb = CType(oContainer.FindControl(, , Buttonname), CommandBarButton)
            If cbcb IsNot Nothing Then
                cbcb.Delete()
                cbcb = Nothing
            End If
        Catch ex As Exception
        End Try

        ' A Position of -1 appends: with 4 controls the new button goes to position 5.
        If Position = -1 Then
            Position = oContainer.Controls.Count + 1
        End If

        Try
            ' If the command could not be obtained, cmdB is Nothing and this call throws; the
            ' catch traces it and Nothing is returned.
            cbcb = cmdB.AddControl(oContainer, Position)
            cbcb.Tag = Buttonname
            cbcb.TooltipText = bHint
            If Not ControlsCreated.ContainsKey(Buttonname) Then ControlsCreated.Add(Buttonname, cbcb)
        Catch ex As Exception
            TraceWrite("*AddToolBarButton", "Exception creating button " + Buttonname + ": " + ex.ToString, False)
        End Try

        Return cbcb
    End Function
    ''' <summary>
    ''' Deletes only controls recorded in ControlsCreated, returning False for an empty name or an
    ''' unknown one. The entry is removed before Delete is called, so when Delete throws the result
    ''' is False but the entry is already gone.
    ''' </summary>
    Private Function DeleteControl(ByVal ctlName As String) As Boolean
        Try
            If ctlName = "" Then Return False
            If Not ControlsCreated.ContainsKey(ctlName) Then Return False
            Dim ctl = CType(ControlsCreated(ctlName), CommandBarControl)
            ControlsCreated.Remove(ctlName)
            ctl.Delete()
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Looks for the file in an "Icons" folder beside the add-in's satellite DLL path; for example,
    ''' "open.bmp" loads &lt;dll folder&gt;\Icons\open.bmp as a Bitmap. Only .bmp files produce a
    ''' result; missing files, other extensions and exceptions all return Nothing.
    ''' </summary>
    Private Function getPictureResource(ByVal sPicName As String) As Object
        Dim pic As Object
        Try
            Dim fi As System.IO.FileInfo = New System.IO.FileInfo(_addInInstance.SatelliteDllPath)
            Dim fiIcon As System.IO.FileInfo = New System.IO.FileInfo(fi.DirectoryName & "\Icons\" & sPicName)
            If fiIcon.Exists Then
                Dim sExt As String = fiIcon.Extension.ToLower
                If sExt = ".ico" Then
                ElseIf sExt = ".bmp" Then
                    pic = New System.Drawing.Bitmap(fiIcon.FullName)
                    Return pic
                End If
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Reuses or registers the combo command, then reuses a control already on the bar with the
    ''' same Tag, adding one only when none is found. Both dictionaries are filled only for new
    ''' keys, so repeated calls return the existing control.
    ''' </summary>
    Public Function AddCommandBarComboBox(ByVal oBar As CommandBar, ByVal buttonName As String, _
                ByVal bHint As String, Optional ByVal width As Integer = 0, Optional ByVal contexts() As Object = Nothing, Optional ByVal CmdStatusMore As Integer = 0, _
                Optional ByVal Caption As String = " ", Optional ByVal Position As Integer = -1) As CommandBarComboBox
        Dim cmdB As EnvDTE.Command = Nothing

        Dim cbcb As CommandBarComboBox = Nothing

        Try
            'Attempt to retrieve the command
            cmdB = Commands.Item(ApplicationRootClass & buttonName)
        Catch

        End Try
        If cmdB Is Nothing Then
            'define 
            Dim StatusFlags As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            'add more?
            If CmdStatusMore <> 0 Then StatusFlags = StatusFlags Or CmdStatusMore
            Dim style As MsoComboStyle
            'do we have a caption?
            Select Case Caption
                Case "", " "
                    style = MsoComboStyle.msoComboNormal
                    Caption = bHint
                Case Else
                    style = MsoComboStyle.msoComboLabel
            End Select

            'CREATE THE COMMAND
            cmdB = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, bHint, False, Nothing, contexts, StatusFlags, style, CType(32, vsCommandControlType))
        End If
        If Not CommandsCreated.ContainsKey(buttonName) Then
            CommandsCreated.Add(buttonName, cmdB)
        End If

        ' The control is searched by Tag, which equals buttonName for every control created by
        ' these helpers.
        Dim cbc As CommandBarComboBox = CType(oBar.FindControl(, , buttonName), CommandBarComboBox)
        If cbc Is Nothing Then
            If Position = -1 Then
                Position = oBar.Controls.Count + 1
            End If
            cbc = CType(cmdB.AddControl(oBar, Position), CommandBarComboBox)
            cbc.Tag = buttonName
            cbc.TooltipText = bHint
        End If
        cbcb = cbc
        If Not ControlsCreated.ContainsKey(buttonName) Then ControlsCreated.Add(buttonName, cbcb)

        Return cbcb
    End Function

#End Region

End Class
