' Builds the add-in's menus and toolbars through the Visual Studio automation model, and fills two
' serial-port submenus with one entry per port. Most helpers look up a named command under the
' ApplicationRootClass prefix, register it with AddNamedCommand2 only when it is missing, and then
' reuse or create a command-bar control whose Tag holds the button name. Commands and controls are
' recorded by button name in the shared CommandsCreated and ControlsCreated maps, which
' DeleteControl and AddToolBarPopup read back. AddSerialPortsList empties both port submenus with
' clearSubmenu, then calls AddCommandBarButton for each port, and caches the previous port list so
' that menus are rebuilt only when the list changes. GetCommandBarName turns a bar name into a
' localized resource string.
#Region "Imports"

Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.Collections.Generic
Imports System.CodeDom.Compiler
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports Microsoft.VisualStudio.VCCodeModel
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Text
Imports Microsoft.Win32
Imports Visual.Micro.Utils

Imports System.Security
Imports processing.app
Imports processing.app.debug
Imports processing.app.forms
Imports System.Threading
Imports Visual.Micro.Processing.Sketch
Imports System.IO.Compression

#End Region

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Title shown on the message boxes raised when a port menu item cannot be added.
    ''' </summary>
    Friend Const TORVEZA_AppShortTitle As String = "Boardwright"


    ''' <summary>
    ''' Adds a drop-down combo to the bar. The command is registered only when the lookup by
    ''' prefixed name fails. A control is then added on every call without first looking for an
    ''' existing one.
    ''' </summary>
    Public Function AddCommandBarCombo(oBar As CommandBar, buttonName As String, Optional Caption As String = "", Optional DefaultItemText As String = Nothing, Optional Hint As String = Nothing, Optional oPic As Object = Nothing, Optional contexts() As Object = Nothing) As CommandBarComboBox
        Dim c As Command = Nothing
        Try
            ' A lookup for a command that does not exist throws, so the empty Catch leaves c as
            ' Nothing, which means "not yet registered".
            c = Commands.Item(ApplicationRootClass & buttonName)
        Catch
        End Try

        Dim dbcc As String
        Dim oControl As CommandBarComboBox


        If c Is Nothing Then
            c = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, Hint, False, _
             Nothing, contexts, 17, vsCommandStyle.vsCommandStyleComboCaseSensitive, vsCommandControlType.vsCommandControlTypeDropDownCombo)

        Else
            dbcc = ""
        End If
        ' Recorded without a ContainsKey check, unlike the button helpers, so a repeated
        ' buttonName depends on how these maps treat a duplicate key.
        CommandsCreated.Add(buttonName, c)
        Dim co As Object = c.AddControl(oBar)
        oControl = DirectCast(co, CommandBarComboBox)
        ControlsCreated.Add(buttonName, oControl)
        oControl.Caption = Caption
        oControl.Tag = buttonName
        If Hint IsNot Nothing Then
            oControl.TooltipText = Hint
        End If
        Return oControl
    End Function

    ''' <summary>
    ''' Adds a popup submenu under another popup. Any iPos below 1 appends it: with 3 existing
    ''' controls and iPos 0, it goes to position 4.
    ''' </summary>
    Public Function AddCommandBarPopup(oBar As CommandBarPopup, buttonName As String, bCaption As String, bHint As String, Optional bIcon As Integer = 0, Optional oPic As Object = Nothing, Optional contexts() As Object = Nothing, Optional iPos As Integer = 1, Optional Temporary As Boolean = True) As CommandBarPopup
        If iPos < 1 Then
            iPos = oBar.Controls.Count + 1
        End If
        ' The Temporary flag, True by default, asks the command-bar host to discard the control
        ' when the application closes, so it is not kept between sessions.
        Dim oControl As CommandBarPopup = CType(oBar.Controls.Add(MsoControlType.msoControlPopup, Type.Missing, buttonName, iPos, Temporary), CommandBarPopup)
        oControl.Caption = bCaption
        oControl.Tag = buttonName
        oControl.TooltipText = bHint

        ControlsCreated.Add(buttonName, oControl)

        Return oControl
    End Function

    ''' <summary>
    ''' Reuses a child popup whose caption matches bCaption. Otherwise it inserts a new one at the
    ''' top, position 1. bIcon is accepted but not read.
    ''' </summary>
    Public Function AddSubPopup(oContainer As CommandBarPopup, buttonName As String, bCaption As String, bHint As String, bIcon As Integer) As CommandBarPopup
        Dim oControl As CommandBarPopup = Nothing
        Try
            ' Indexing Controls by caption throws when nothing matches; the empty Catch leaves
            ' oControl as Nothing so that a new popup is created.
            oControl = CType(oContainer.Controls(bCaption), CommandBarPopup)
        Catch ex As Exception
        End Try

        If oControl Is Nothing Then
            oControl = CType(oContainer.Controls.Add(MsoControlType.msoControlPopup, Type.Missing, buttonName, 1, True), CommandBarPopup)
            oControl.Caption = bCaption
            oControl.Tag = buttonName
            oControl.TooltipText = bHint
        End If


        ControlsCreated.Add(buttonName, oControl)
        Return oControl
    End Function

    ''' <summary>
    ''' Returns the popup already cached under buttonName. Failing that, it reuses one on the bar
    ''' found by Tag. Failing both, it inserts a new popup at position 1.
    ''' </summary>
    Public Function AddToolBarPopup(oContainer As CommandBar, buttonName As String, bCaption As String, bHint As String, bIcon As Integer, Optional Position As Integer = -1) As CommandBarPopup
        Dim oControl As CommandBarPopup = Nothing

        If ControlsCreated.ContainsKey(buttonName) Then
            Return CType(ControlsCreated(buttonName), CommandBarPopup)

        End If
        Try
            ' FindControl matches on the Tag set below, which is how a popup left on the bar from
            ' an earlier run is found again.
            oControl = CType(oContainer.FindControl(MsoControlType.msoControlPopup, Type.Missing, buttonName), CommandBarPopup)
        Catch ex As Exception
        End Try

        If oControl Is Nothing Then
            Dim xx As CommandBarControl = oContainer.Controls.Add(MsoControlType.msoControlPopup, Type.Missing, buttonName, 1, True)
            oControl = CType(xx, CommandBarPopup)
            oControl.Caption = bCaption
            oControl.Tag = buttonName
            oControl.TooltipText = bHint
        End If

        ControlsCreated.Add(buttonName, oControl)
        Return oControl
    End Function

    ''' <summary>
    ''' Ensures the button command exists, removes any control on the container already tagged with
    ''' Buttonname, and adds a fresh control at Position. It can return Nothing if AddControl fails.
    ''' </summary>
    Public Function AddToolBarButton(oContainer As CommandBar, Buttonname As String, bCaption As String, bHint As String, bIcon As Integer, Optional Position As Integer = -1, Optional oPic As Object = Nothing, Optional cmdStyle As vsCommandStyle = CType(0, vsCommandStyle)) As CommandBarButton
        Dim c As Command = Nothing
        Dim oControl As CommandBarButton = Nothing

        Try
            c = Commands.Item(ApplicationRootClass & Buttonname)
        Catch
        End Try
        Dim NamedOnPic As Boolean = False
        ' Style is chosen only when the command is new: with a picture and no caption it is
        ' picture-only and the hint doubles as caption; with a picture and a caption it is picture
        ' and text; without a picture it is text.
        If c Is Nothing Then
            Dim cmdStatus As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible

            If oPic IsNot Nothing Then
                If bCaption = "" Then
                    If cmdStyle = 0 Then cmdStyle = vsCommandStyle.vsCommandStylePict
                    bCaption = bHint
                Else
                    If cmdStyle = 0 Then cmdStyle = vsCommandStyle.vsCommandStylePictAndText
                End If
            Else
                If cmdStyle = 0 Then cmdStyle = vsCommandStyle.vsCommandStyleText
                If bIcon > -1 Then
                    NamedOnPic = True
                    oPic = bIcon
                    If cmdStyle = 0 Then cmdStyle = vsCommandStyle.vsCommandStylePictAndText
                End If
            End If

            Dim b As Boolean = True
            Dim contexts() As Object = Nothing

            ' An icon index of 0 or below is replaced by 204 before registration. For example,
            ' bIcon 0 goes through the NamedOnPic branch and is then registered as 204.
            If bIcon <= 0 Then bIcon = 204
            c = Commands.AddNamedCommand2(_addInInstance, "" & Buttonname, bCaption, bHint, b, bIcon, _
            contexts, cmdStatus, cmdStyle, vsCommandControlType.vsCommandControlTypeButton)

        End If
        If Not CommandsCreated.ContainsKey(Buttonname) Then CommandsCreated.Add(Buttonname, c)

        'at this point c should not be nothing. 
        Try
            ' Deleting the old control before adding stops repeated setup runs from leaving
            ' duplicate buttons with the same tag on the bar.
            oControl = oContainer.FindControl(Missing.Value, Missing.Value, Buttonname, Missing.Value, Missing.Value)
            If oControl IsNot Nothing Then
                oControl.Delete()
                oControl = Nothing
            End If
        Catch ex As Exception
        End Try

        ' -1 means append: with 5 controls the button is added at position 6.
        If Position = -1 Then
            Position = oContainer.Controls.Count + 1
        End If
        Try
            oControl = c.AddControl(oContainer, Position)
            'this code might throw an exception if Position is out of range
            oControl.Tag = Buttonname
            oControl.TooltipText = bHint

            If Not ControlsCreated.ContainsKey(Buttonname) Then ControlsCreated.Add(Buttonname, oControl)
        Catch ex As Exception
            ' Failures are only traced; oControl stays Nothing or holds a control that is not yet
            ' cached, and the caller gets that value.
            TraceWrite("*AddToolBarButton", "Exception creating button " & Buttonname & ": " & ex.ToString())
        End Try

        Return oControl
    End Function

    ''' <summary>
    ''' Removes the control from the cache before deleting it, so a failed Delete still drops the
    ''' entry. An empty or unknown name does nothing. The result is False on every path.
    ''' </summary>
    Private Function DeleteControl(ctlName As String) As Boolean
        Try
            If ctlName = "" Then Return False

            If Not ControlsCreated.ContainsKey(ctlName) Then
                Return False
            End If

            Dim ctl As CommandBarControl = CType(ControlsCreated(ctlName), CommandBarControl)
            ControlsCreated.Remove(ctlName)
            ctl.Delete()
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads an image from the Icons folder beside the satellite DLL. Only a .bmp file produces a
    ''' Bitmap; a .ico file, any other extension, a missing file or an exception all give Nothing.
    ''' </summary>
    Private Function getPictureResource(sPicName As String) As Object
        Dim retPictureReturn As Object
        Try
            Dim AddonFile As FileInfo = New FileInfo(_addInInstance.SatelliteDllPath)
            Dim PictureFile As New FileInfo(AddonFile.DirectoryName & "\Icons\" & sPicName)
            If PictureFile.Exists Then
                Select Case PictureFile.Extension.ToLower()
                    Case ".ico"
                    Case ".bmp"
                        retPictureReturn = New Bitmap(PictureFile.FullName)
                        Return retPictureReturn
                End Select
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Finds or creates a drop-down combo command and control. A width of 0, which the Nothing
    ''' default becomes, leaves the control's width unchanged.
    ''' </summary>
    Public Function AddCommandBarComboBox(oBar As CommandBar, buttonName As String, bHint As String, Optional width As Integer = Nothing, Optional contexts() As Object = Nothing,
     Optional CmdStatusMore As Integer = 0, Optional Caption As String = " ", Optional Position As Integer = -1) As CommandBarComboBox
        Dim c As Command = Nothing
        Dim oControl As CommandBarComboBox = Nothing

        Try
            c = Commands.Item(ApplicationRootClass & buttonName)
        Catch
        End Try

        Dim foundControl As CommandBarComboBox
        If c Is Nothing Then
            Dim cmdStatus As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            ' Extra status flags are ORed onto Supported|Invisible; 0 adds none.
            If CmdStatusMore <> 0 Then cmdStatus = cmdStatus Or CmdStatusMore

            Dim cmdStyle As MsoComboStyle
            ' A blank caption, including the default single space, gives a plain combo labelled
            ' with the hint; any other caption gives a combo that shows its label.
            Select Case Caption
                Case "", " "
                    cmdStyle = MsoComboStyle.msoComboNormal
                    Caption = bHint
                Case Else
                    cmdStyle = MsoComboStyle.msoComboLabel
            End Select

            c = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, bHint, False, _
                                          Nothing, contexts, cmdStatus, cmdStyle, vsCommandControlType.vsCommandControlTypeDropDownCombo)
        End If
        If Not CommandsCreated.ContainsKey(buttonName) Then CommandsCreated.Add(buttonName, c)

        ' An existing control with this tag is reused as it is, so Tag, tooltip and width are set
        ' only on a control created here.
        foundControl = oBar.FindControl(Missing.Value, Missing.Value, buttonName, Missing.Value, Missing.Value)
        If foundControl Is Nothing Then
            If Position = -1 Then
                Position = oBar.Controls.Count + 1
            End If
            foundControl = c.AddControl(oBar, Position)
            foundControl.Tag = buttonName
            foundControl.TooltipText = bHint
            oControl = foundControl

            If width > 0 Then oControl.Width = width
        Else
            oControl = foundControl
        End If
        If Not ControlsCreated.ContainsKey(buttonName) Then ControlsCreated.Add(buttonName, oControl)
        Return oControl
    End Function

    ''' <summary>
    ''' Same find-or-create pattern as the combo helper, but for an MRU-list command; a new control
    ''' is always appended after the bar's current controls.
    ''' </summary>
    Public Function AddCommandBarMRUList(oBar As CommandBar, buttonName As String, Caption As String, bHint As String, Optional contexts() As Object = Nothing, Optional CmdStatusMore As Integer = 0) As CommandBarControl
        Dim c As Command = Nothing
        Dim oControl As CommandBarControl = Nothing
        Dim cmdStatus As vsCommandStatus

        Try
            c = Commands.Item(ApplicationRootClass & buttonName)
        Catch
        End Try

        Dim foundControl As CommandBarControl
        If c Is Nothing Then
            cmdStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            If CmdStatusMore <> 0 Then cmdStatus = cmdStatus Or CmdStatusMore
            Dim cmdStyle As MsoButtonStyle

            ' A blank caption makes an icon-style command with the hint as caption; any other
            ' caption makes a caption-style command.
            Select Case Caption
                Case "", " "
                    cmdStyle = MsoButtonStyle.msoButtonIcon
                    Caption = bHint
                Case Else
                    cmdStyle = MsoButtonStyle.msoButtonCaption
            End Select

            c = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, Caption, bHint, False, _
            Nothing, contexts, cmdStatus, cmdStyle, vsCommandControlType.vsCommandControlTypeMRUList)
        End If
        If Not CommandsCreated.ContainsKey(buttonName) Then CommandsCreated.Add(buttonName, c)

        foundControl = oBar.FindControl(Missing.Value, Missing.Value, buttonName, Missing.Value, Missing.Value)
        If foundControl Is Nothing Then
            foundControl = c.AddControl(oBar, oBar.Controls.Count + 1)
            oControl = foundControl
            oControl.Tag = buttonName
            oControl.TooltipText = bHint
        Else
            oControl = foundControl
        End If
        If Not ControlsCreated.ContainsKey(buttonName) Then ControlsCreated.Add(buttonName, oControl)
        Return oControl

    End Function

    ''' <summary>
    ''' Adds a button inside a popup. The popup's inner CommandBar is reached through late binding,
    ''' so oBar must be a control that exposes a CommandBar property at run time.
    ''' </summary>
    Public Function AddCommandBarButton(oBar As CommandBarControl, buttonName As String, bCaption As String, bHint As String, bIcon As Integer, Optional oPic As Object = Nothing, Optional contexts() As Object = Nothing, Optional CmdStatusMore As Integer = 0) As CommandBarButton
        Dim c As Command = Nothing
        Dim oControl As CommandBarButton = Nothing

        Try
            c = Commands.Item(ApplicationRootClass & buttonName)
        Catch
        End Try

        If c Is Nothing Then
            Dim cmdStatus As vsCommandStatus = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            If CmdStatusMore <> 0 Then cmdStatus = cmdStatus Or CmdStatusMore

            Dim bNamedIcon As Boolean = False
            Dim cmdStyle As vsCommandStyle
            If oPic IsNot Nothing Then
                'messes with icons/text when on a toolbar
                If bCaption = "" Then
                    cmdStyle = vsCommandStyle.vsCommandStylePict
                Else
                    cmdStyle = vsCommandStyle.vsCommandStylePictAndText
                End If
            Else
                ' A positive bIcon selects picture-and-text with that icon. Zero or less gives a
                ' text-only style.
                If bIcon > 0 Then
                    oPic = bIcon
                    bNamedIcon = True
                    cmdStyle = vsCommandStyle.vsCommandStylePictAndText
                Else
                    'messes with icons/text when on a toolbar
                    cmdStyle = vsCommandStyle.vsCommandStyleText
                End If
            End If
            ' Only -1 is remapped, to 201; an icon of 0 is registered as 0. The port menus always
            ' pass 0, so their buttons are text-only.
            If bIcon = -1 Then bIcon = 201

            c = Commands.AddNamedCommand2(_addInInstance, "" & buttonName, bCaption, bHint, True, _
                                          bIcon, contexts, cmdStatus, cmdStyle, vsCommandControlType.vsCommandControlTypeButton)
        End If
        If Not CommandsCreated.ContainsKey(buttonName) Then CommandsCreated.Add(buttonName, c)

        Try
            ' Looks up the prefixed name among the popup's controls; when the lookup throws,
            ' oControl stays Nothing and a new button is appended.
            oControl = CObj(oBar).CommandBar.Controls.Item(ApplicationRootClass & buttonName)
        Catch ex As Exception

        End Try

        If oControl Is Nothing Then
            oControl = c.AddControl(CObj(oBar).CommandBar, CObj(oBar).CommandBar.Controls.Count + 1)
            oControl.Tag = buttonName
            oControl.TooltipText = bHint

            ' Caption is set only on a new control, so a reused button keeps its earlier caption.
            oControl.Caption = bCaption
        End If

        If Not ControlsCreated.ContainsKey(buttonName) Then ControlsCreated.Add(buttonName, oControl)
        Return oControl


    End Function

    ''' <summary>
    ''' Looks up the localized name under the key "&lt;language&gt;Tools". For example, a German
    ''' locale gives the two-letter code "de" and reads "deTools".
    ''' </summary>
    Public Function GetCommandBarName(barName As String) As String
        Dim ci As CultureInfo = New CultureInfo(_applicationObject.LocaleID)
        TraceWrite("Command bar international lookup", "Global Culture" & ci.TwoLetterISOLanguageName)

        Try
            TraceWrite("Command bar international lookup", "Begin" & vbTab & barName)
            Dim resourceManager As Resources.ResourceManager = New Resources.ResourceManager((ApplicationRootClass & ".CommandBar"), System.Reflection.Assembly.GetExecutingAssembly())
            'ResourceManager GetString() returns the cult specific string.
            'The resource string must be of the form <resmgr base>.<lang>.resx
            'We must strip off our current culture info which will be en-us, en-gb or de.
            'Let's say C# is localized as C# en-uk.resx and C# de.resx
            TraceWrite("Command bar international lookup", "Resource Culture" & vbTab & ci.TwoLetterISOLanguageName)
            'don't auto convert from two letter id to LCID. To convert the string to an int would require probing and switch statememt for any new language additions.
            ' Assuming CultureInfo , at least on my XP system always looks automatically in [Program Files]\Common Files\Microsoft Shared\MSEnv\1036 directory for the satellite resource DLL
            Dim resourceName As String
            If ci.TwoLetterISOLanguageName = "zh" Then
                'this is a work around for a design flaw in System.Resource.Locations.FileBasedResourceGroveler class
                ' It constructs the path to the resources based on System.Globalization.CultureInfo.Parent property.
                'By definition System.Globalization.CultureInfo.Parent CultureInfos.Name by default is 'en-uk' 'en-us' 'zh-CHT' etc.
                'System.Resource.Locations.FileBasedResourceGroveler incorporates the parent item's name into the path
                'the method is trying to return Name = [aaa-bbb]-cc path, when it should be Name = aaa-bbb path

                Dim ciParent As CultureInfo = ci.Parent
                ' For Chinese, the parent culture's Name is used in the key instead of the
                ' two-letter code, in line with the comments above.
                resourceName = resourceManager.GetString(ciParent.Name & "Tools")
            Else

                resourceName = resourceManager.GetString(ci.TwoLetterISOLanguageName & "Tools")
            End If
            'Perhaps more easily done as a Dictionary(Of String,String)
            barName = resourceName
            TraceWrite("Command bar international lookup", "End" & vbTab & barName)
        Catch ex As Exception
            'what is more annoying, multiple tools menu items or tools menu item with incorrect lang?
            TraceWrite("GET_COMMAND_BAR_INTERNATIONAL", "EXCEPTION" & vbTab & barName)
        End Try
        Return barName
    End Function

    ''' <summary>
    ''' Deletes every control in the popup's bar, walking from the last index to 1 because each
    ''' Delete shifts later controls down. A forward loop would skip every other item.
    ''' </summary>
    Private Sub clearSubmenu(sender As CommandBarPopup)
        Dim cbls As Integer = sender.CommandBar.Controls.Count
        Dim button As CommandBarButton
        For cbls = cbls To 1 Step -1
            button = sender.CommandBar.Controls(cbls)
            button.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds both serial-port submenus. It does nothing until the UI is set up and stops as soon
    ''' as shutdown begins, including partway through the loops.
    ''' </summary>
    Public Sub AddSerialPortsList()
        If Not _UIIsSet Then Return
        If IsShuttingDown Then Return

        Dim ports() As String
        Dim boardports As Dictionary(Of String, BoardPort) = Nothing


        Dim spl As String = ""
        ports = spl.Split(";")

        Dim changedList As Boolean = False
        Dim index As Integer = -1

        ' With the discovery manager, ports come from a dictionary keyed by port address. The
        ' discovered ports are also published on SketchBase for other code to use.
        If processing.app.SketchBase.discoveryManagerAvailable Then
            Try
                boardports = processing.app.SketchBase.discoveryManager.discovery()
                processing.app.SketchBase.discoveredPorts = boardports
                If boardports IsNot Nothing Then
                    ports = boardports.Keys.ToArray()
                End If
                ' The new and previous names are compared by joining each with CRLF, so a change
                ' in order also counts as a change. An unchanged list skips the rebuild entirely.
                If String.Join(vbCrLf, lastBoardPortNames) <> String.Join(vbCrLf, ports) Then
                    lastBoardPortNames = ports
                    changedList = True

                    ' Labels start as a copy of the names and are replaced by the real labels once
                    ' the menus are rebuilt.
                    lastBoardPortLabels = New List(Of String)(lastBoardPortNames)
                End If
            Catch ex As Exception
            End Try

            If changedList Then
                Try
                    ' The shutdown check between the two clears avoids touching the second menu
                    ' once the add-in is closing; a clear failure is shown on the status bar, not
                    ' thrown.
                    clearSubmenu(Me.ArduinoSerialPortMenu)
                    If IsShuttingDown Then Return
                    clearSubmenu(Me.ArduinoOtherSerialPortMenu)
                Catch ex As Exception
                    _applicationObject.StatusBar.Text = "Serial Port List Clear Subs Exception: " & ex.ToString
                End Try

                Try
                    If boardports IsNot Nothing Then
                        Dim lst As List(Of String) = New List(Of String)
                        For Each de As KeyValuePair(Of String, BoardPort) In boardports
                            If IsShuttingDown Then Return
                            ' Each port gets two buttons: one in the programming/serial menu and
                            ' one in the monitor-only menu. Dots in the key become underscores in
                            ' the button name, so key "a.b" yields "SerialPort_a_b".
                            Dim p As String = de.Key
                            index += 1
                            Try
                                Dim label As String = de.Value.getLabel()
                                lst.Add(label)
                                Dim BoardSerialPort As CommandBarButton = AddCommandBarButton(
                                    ArduinoSerialPortMenu, "SerialPort_" + de.Key.Replace(".", "_"), label, label + " used for programming or serial, can debug", 0)

                                Dim OtherSerialPort As CommandBarButton = AddCommandBarButton(
                                    ArduinoOtherSerialPortMenu, "OtherSerialPort_" + de.Key.Replace(".", "_"), label, label + " monitor. Does not affect upload settings. This is just a simple serial port viewer", 0)
                            Catch ex As Exception
                                ' A failed item is skipped. It is reported in a message box only
                                ' when add-in tracing is enabled, and the other ports are still
                                ' added.
                                If AppSettings.AddInTrace Then MsgBox("Error adding network port menu item " & de.Key, , TORVEZA_AppShortTitle)
                            End Try
                        Next

                        lastBoardPortLabels = lst
                    End If
                Catch ex As Exception
                End Try
                ' The discovery path ends here after a rebuild and never falls through to the
                ' plain serial-port path.
                Return
            End If
        Else
            ' Without discovery, port names come from AddInSerial.SerialPorts, and
            ' _SerialPortsList holds the CRLF-joined names from the previous build.
            Dim spls() As String = AddInSerial.SerialPorts
            Dim portsListChanged As Boolean = False
            If _SerialPortsList IsNot Nothing And spls IsNot Nothing AndAlso _SerialPortsList = String.Join(vbCrLf, spls) Then
                portsListChanged = True
            End If

            ' here is where subsystems come into play.
            ' the top menu is really the serial port display for programming and monitoring.
            ' the sub menu may also be a serial port display monitoring debugging or programming.
            ' when a device is programmed or choses as a monitor one menu needs to block this.

            If changedList Then portsListChanged = False
            ' Despite its name, portsListChanged is True when the joined current names equal the
            ' cached string, and then the menus are left as they are.
            If portsListChanged Then Return

            Try
                clearSubmenu(Me.ArduinoSerialPortMenu)
                If IsShuttingDown Then Return
                clearSubmenu(Me.ArduinoOtherSerialPortMenu)
            Catch ex As Exception
                _applicationObject.StatusBar.Text = "Serial Port List Clear Subs Exception: " & ex.ToString
            End Try

            ' With no ports, both caches are reset before the menus are refilled.
            If spls Is Nothing Then
                _SerialPortsList = Nothing
                _SerialPortsFriendlyList = New List(Of String)
                If ports.Count = 0 Then Return
            End If

            Try
                Dim strList As String = String.Join(vbCrLf, spls)
                ' spn starts as a copy of the raw names, so friendly names can replace entries in
                ' place by position.
                Dim spn As List(Of String) = New List(Of String)(spls)
                For Each p As String In spls
                    If IsShuttingDown Then Return
                    Dim name As String = p
                    ' index starts at -1 and is raised before use, so it follows the position in
                    ' spls. With {"COM3","COM4"}, the second pass writes spn(1).
                    index += 1

                    If AppSettings.ComFriendlyPortNamesOnMenus Then
                        Try
                            name = SerialPortHelper.GetNiceName(p)
                            ' If GetNiceName throws, the raw port name is kept both in spn and on
                            ' the menu.
                            spn(index) = name
                        Catch ex As Exception
                        End Try
                    End If
                    Try


                        Dim BoardSerialPort As CommandBarButton = AddCommandBarButton(ArduinoSerialPortMenu, "SerialPort_" + p, name, p + " used for programming or serial, can debug", 0)
                        ' The monitor menu's caption carries a "Monitor " prefix here, unlike the
                        ' discovery path, and the tooltip always shows the raw port name.
                        Dim OtherSerialPort As CommandBarButton = AddCommandBarButton(ArduinoOtherSerialPortMenu, "OtherSerialPort_" + p, "Monitor " + name, p + " monitor. Does not affect upload settings. This is just a simple serial port viewer", 0)
                    Catch ex As Exception

                        If AppSettings.AddInTrace Then MsgBox("Error adding serial port menu item " & p, , TORVEZA_AppShortTitle)
                    End Try
                Next
                ' The raw joined list is cached for the next change check, and the display names
                ' are kept separately for other code that shows them.
                _SerialPortsList = strList
                _SerialPortsFriendlyList = spn
            Catch ex As Exception
            End Try
        End If


    End Sub

End Class
