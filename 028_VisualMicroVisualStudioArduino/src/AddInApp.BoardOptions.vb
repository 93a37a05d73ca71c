' Copies a board's user-selected build, debug and platform menu choices into the board's
' preference map, fills per-board menu lookup dictionaries for the UI, and shows a debug-state
' toolbar button. CopyUserSelectedBoardOptionsToBoardPrefs writes the extra compiler flag keys
' first. When GDB debugging is enabled it then calls CopyUserSelectedDebugOptionsToBoardPrefs.
' After that it resolves each platform custom menu to one chosen value and merges that value's
' option subtree into the board. The two OnQueryUI handlers reset and refill shared dictionaries
' keyed by menu name, each with a forward map and a value-to-key map. Nearly every method swallows
' exceptions, so a failure part-way leaves whatever was already written in place without any
' report.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Threading
Imports EnvDTE
Imports EnvDTE80
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32
Imports EnvDTE90
Imports Visual.Micro
Imports Visual.Micro.Utils
Imports Visual.Micro.Debugger.Debugger
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.ProgramConfiguration
Imports Office = Microsoft.VisualStudio.CommandBars

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

#Region " Globals "
#Region " Private Global Variables "

#End Region

#Region " "

    ''' <summary>
    ''' When a listener exists and is in debug mode, unchecks the serial viewer's connect/disconnect
    ''' button through the listener's parent viewer; any exception is discarded.
    ''' </summary>
    Friend Sub DoChangeDebugState()
        Try
            If ActiveDebugListener IsNot Nothing Then
                If ActiveDebugListener.InDebugMode Then
                    ActiveDebugListener.ParentSerialViewer.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Debug start only shows the stop button; pause does nothing here.
    ''' </summary>
    Friend Sub OnUIDebugStarted()
        DebugShowStopButton()
    End Sub

    Friend Sub OnUIDebugPaused()
    End Sub


    ''' <summary>
    ''' Stopping does not remove the button object; it only flags the UI for invalidation through
    ''' DebugHideStopButton.
    ''' </summary>
    Friend Sub OnUIDebugStopped()
        DebugHideStopButton()
    End Sub

    ''' <summary>
    ''' Sets RequireInvalidateUI only if the button was ever created, so nothing happens when
    ''' debugging never showed it.
    ''' </summary>
    Private Sub DebugHideStopButton()
        If (BtnDebugActiveState Is Nothing = False) Then
            RequireInvalidateUI = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until the Ports toolbar exists, and creates the button at most once, because it
    ''' is reused while BtnDebugActiveState is non-null.
    ''' </summary>
    Private Sub DebugShowStopButton()
        Try
            If VMicroToolBarPorts Is Nothing Then
                Return
            End If
            TraceWrite("Adding", "Debug status button to toolbar: Ports", False)

            If (BtnDebugActiveState Is Nothing = True) Then
                ' Icon 2998 with picture style and a Shift+F5 text-editor binding; BeginGroup then
                ' draws a separator before it.
                BtnDebugActiveState = AddToolBarButton(VMicroToolBarPorts, "ToolsActiveDebugState", "", "Click to Stop Debugging. The hardware will continue in debug mode until you upload a release (without debugging). Open the serial monitor to resume debugging.", 2998, -1, Nothing, vsCommandStyle.vsCommandStylePict, "Text Editor::Shift+F5")

                BtnDebugActiveState.BeginGroup = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Looks a control up by tag first and falls back to a linear scan comparing captions exactly,
    ''' case-sensitively. It returns Nothing for a null bar, or when both tag and caption are empty
    ''' or match nothing.
    ''' </summary>
    Private Function FindControlByTagOrCaption(ByVal p As Office.CommandBar, ByVal sTag As String, ByVal sCaption As String) As Office.CommandBarControl

        If p Is Nothing Then Return Nothing

        Dim pid As Office.CommandBarControl = Nothing

        If sTag <> "" Then
            pid = p.FindControl(, , sTag)
            If pid IsNot Nothing Then
                Return pid
            End If
        End If

        If sCaption <> "" Then
            If pid Is Nothing Then
                For Each pid In p.Controls
                    If pid.Caption = sCaption Then
                        Return pid
                    End If
                Next
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Merges the debug option subtrees for the resolved debugger type into the board. It returns
    ''' early, writing nothing, when the board has no custom debug menus.
    ''' </summary>
    Public Sub CopyUserSelectedDebugOptionsToBoardPrefs(ByVal oBoard As Board, ByVal oProject As Object)
        Try

            Dim customMenus As Dictionary(Of String, String) = Nothing

            If (oBoard.CustomDebugMenus Is Nothing = False) Then
                customMenus = oBoard.CustomDebugMenus.getValues()
            End If
            If customMenus Is Nothing Then
                Return
            End If
            Dim genericOptions As MCUPreferencesMap
            genericOptions = oBoard.CustomBoardDebugOptions()

            ' handle the debugger type option
            Dim DebuggerType As String = GetProjectBoardDebugOptionProperty("debugger_type", oProject, oBoard)
            ' Auto-enable only applies when no debugger is chosen. For example, a solution
            ' platform "Debug" contains "debug" case-insensitively, so "universal" is stored back
            ' into the project and used. Any other platform yields "none" without being saved.
            If (DebuggerType = "" Or DebuggerType = "none") AndAlso AppSettings.DebuggerAutoEnable Then
                Try

                    If GetSolutionPlatform().ToLower.Contains("debug") Then
                        SetProjectBoardDebugOptionProperty("debugger_type", oProject, oBoard, "universal")
                        DebuggerType = "universal"
                    Else
                        DebuggerType = "none"
                    End If
                Catch ex As Exception
                End Try
            End If

            If DebuggerType = "" Then DebuggerType = "none"
            For Each de As KeyValuePair(Of String, String) In customMenus
                Dim TargetOption As String = de.Key
                Dim OptionValue As String = de.Value

                If TargetOption = "" Then Continue For ' do not do empty option
                ' Keeps a menu only if it belongs to the resolved type, or is one of the two
                ' shared keys. With type "universal", "debugger_type.universal.x" and
                ' "universal.port" pass, while "serial.speed" is skipped.
                If Not TargetOption.StartsWith("debugger_type." & DebuggerType) And
                    TargetOption <> "debugger_type" And
                    TargetOption <> "vm_disable_optimization" And
                    Not TargetOption.StartsWith(DebuggerType) Then Continue For ' only do options for the selected debugger_type

                If String.IsNullOrEmpty(OptionValue) Then Continue For
                Dim UserOption As String = ""

                ' The project's saved choice wins. Otherwise the first key of the menu's subtree
                ' becomes the default, and an exception there just leaves the option unset.
                UserOption = GetProjectBoardDebugOptionProperty(TargetOption, oProject, oBoard)
                If String.IsNullOrEmpty(UserOption) Then
                    ' we do not have a selection for an option in the set - let's set it to the default option
                    Try
                        Dim dp As MCUPreferencesMap = genericOptions.createSubTree(TargetOption)
                        If (dp.Count > 0) Then
                            UserOption = dp.First.Key
                        End If
                    Catch ex As Exception

                    End Try
                End If
                If Not String.IsNullOrEmpty(UserOption) Then

                    ' First tries the subtree named by the chosen value alone. Only if that is
                    ' empty does it look under the menu's own subtree. For example,
                    ' "debugger_type" with choice "universal" tries "universal", then
                    ' "debugger_type" → "universal".
                    Dim pOptions As MCUPreferencesMap = genericOptions.createSubTree(UserOption)
                    If (pOptions.Count = 0) Then
                        pOptions = genericOptions.createSubTree(TargetOption).createSubTree(UserOption)
                    End If

                    oBoard.putAll(pOptions)
                End If
            Next


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills the board's build.vm.* extra flag keys from project properties, then layers on debug
    ''' and platform menu selections. The order matters because later merges write into the same
    ''' board map.
    ''' </summary>
    Public Sub CopyUserSelectedBoardOptionsToBoardPrefs(ByVal oBoard As Board, ByVal oProject As Object, ByVal ps As ProgramConfiguration.ProgramSettings)
        Try

            ' compiler options
            Dim str As String = ""
            ' Project flags and configuration flags are joined by one space and then trimmed. So
            ' "-O2" plus an empty configuration value becomes "-O2", with no stray space.
            str = str & GetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", oProject)
            str = str & " "
            If ps IsNot Nothing Then
                str = str & ps.GetCompileProperty("ConfigurationAdditionalCompilerFlags")
            End If
            str = str.Trim
            oBoard.put("build.vm.extra_flags", str)

            ' Each remaining flag key is written from its project property on every call, whatever
            ' that property returns, so values left on the board from an earlier project do not
            ' carry over.
            str = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", oProject)
            oBoard.put("build.vm.extra_cpp_flags", str)

            str = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", oProject)
            oBoard.put("build.vm.extra_c_flags", str)

            str = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", oProject)
            oBoard.put("build.vm.extra_c_elf_flags", str)

            str = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", oProject)
            oBoard.put("build.vm.extra_s_flags", str)

            str = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", oProject)
            oBoard.put("build.vm.extra_ar_flags", str)

            str = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", oProject)
            oBoard.put("build.vm.extra_eep_flags", str)

            str = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", oProject)
            oBoard.put("build.vm.extra_elf2hex_flags", str)

            ' debugger options - experimental and tied to OS version
            If AppSettings.DebuggerGdbEnabled Then
                ' Debug options are merged before platform menus, so a platform subtree written
                ' later can overwrite the same keys.
                CopyUserSelectedDebugOptionsToBoardPrefs(oBoard, oProject)
            End If

            ' platform options
            Dim customMenus As Dictionary(Of String, String) = Nothing

            If ((oBoard.TargetPlatform Is Nothing) = False AndAlso (oBoard.TargetPlatform.CustomMenus Is Nothing = False)) Then
                customMenus = oBoard.TargetPlatform.CustomMenus.getValues()
            End If
            ' Without platform menus the method stops here, but the flag keys above are already on
            ' the board.
            If customMenus Is Nothing Then
                Return
            End If
            Dim genericOptions As MCUPreferencesMap
            genericOptions = oBoard.TargetPlatform.CustomBoardOptions(oBoard)

            For Each de As KeyValuePair(Of String, String) In customMenus
                Dim TargetOption As String = de.Key
                Dim OptionValue As String = de.Value

                If TargetOption = "" Then Continue For ' do not do empty option
                ' Menus with an empty value and the "cpu" menu are skipped, because the board
                ' variant supplies those.
                If String.IsNullOrEmpty(OptionValue) Or TargetOption = "cpu" Then Continue For ' do not do options set by variant
                ' The menu named by vm.board_menu_variation is also skipped, so the board's own
                ' variation key is never overridden by an option merge.
                If (TargetOption = oBoard.get("vm.board_menu_variation")) Then Continue For ' we do not do "options" for this value
                Dim UserOption As String = ""

                ' Choice precedence is the project property, then the per-board application
                ' setting, then the first key of the menu's subtree as the default.
                UserOption = GetProjectBoardOptionProperty(TargetOption, oProject, oBoard)

                If String.IsNullOrEmpty(UserOption) Then
                    UserOption = AppSettings.BoardCustomMenuOptionGetValue(oBoard, TargetOption, "")
                End If

                If String.IsNullOrEmpty(UserOption) Then
                    ' we do not have a selection for an option in the set - let's set it to the default option
                    Try
                        Dim dp As MCUPreferencesMap = genericOptions.createSubTree(TargetOption)
                        If (dp.Count > 0) Then
                            UserOption = dp.First.Key
                        End If
                    Catch ex As Exception

                    End Try
                End If
                If Not String.IsNullOrEmpty(UserOption) Then


                    ' Unlike the debug path, the value is always looked up nested under its menu.
                    ' For example, menu "speed" with choice "80" merges the "speed" → "80"
                    ' subtree.
                    Dim pOptions As MCUPreferencesMap = genericOptions.createSubTree(TargetOption).createSubTree(UserOption)


                    oBoard.putAll(pOptions)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Both dictionaries are replaced before any check, so a null board or a platform without menus
    ''' leaves them empty rather than holding the previous board's items.
    ''' </summary>
    Public Sub OnQueryUICurrentBoardChanged(ByVal oBoard As Board)
        Try

            VMBoardOptionsCurrentMenuItems = New Dictionary(Of String, MCUPreferencesMap)
            VMBoardOptionsCurrentMenuItemsKeyValueMap = New Dictionary(Of String, MCUPreferencesMap)
            If oBoard Is Nothing Then
                Return
            End If
            Dim customMenus As Dictionary(Of String, String) = Nothing

            If ((oBoard.TargetPlatform Is Nothing) = False AndAlso (oBoard.TargetPlatform.CustomMenus Is Nothing = False)) Then
                customMenus = oBoard.TargetPlatform.CustomMenus.getValues()
            End If
            If customMenus Is Nothing Then
                Return
            End If
            Dim genericOptions As MCUPreferencesMap = oBoard.TargetPlatform.CustomBoardOptions(oBoard)

            For Each de As KeyValuePair(Of String, String) In customMenus
                Dim TargetOption As String = de.Key
                Dim OptionValue As String = de.Value
                ' Menus that already have a control in BoardOptionsBarControlsList are left out of
                ' the new dictionaries.
                If BoardOptionsBarControlsList.ContainsKey(TargetOption) Then Continue For


                Try
                    ' Menus with no option entries are skipped. If the lookup throws, the menu is
                    ' still processed.
                    If oBoard.TargetPlatform.CustomBoardOptions(oBoard).createSubTree(TargetOption).Count = 0 Then
                        Continue For
                    End If
                Catch ex As Exception
                End Try

                Dim options As New List(Of String)
                ' Takes only the menu's direct entries, key to value, as the forward map for this
                ' menu.
                Dim genericOptionsCustomMenu As MCUPreferencesMap = genericOptions.createSubTree(TargetOption).GetSingleLevelMap()
                Dim genericOptionsMapKeyValue As MCUPreferencesMap = New MCUPreferencesMap

                For Each deGenericOptionCustomMenus As KeyValuePair(Of String, String) In genericOptionsCustomMenu
                    Dim kk As String = deGenericOptionCustomMenus.Key
                    Dim Vv As String = deGenericOptionCustomMenus.Value
                    ' The reversed map turns a displayed value back into its option key when the
                    ' UI reports a selection.
                    genericOptionsMapKeyValue.put(Vv, kk)
                Next
                VMBoardOptionsCurrentMenuItemsKeyValueMap.Add(TargetOption, genericOptionsMapKeyValue)


                VMBoardOptionsCurrentMenuItems.Add(TargetOption, genericOptionsCustomMenu)


            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns before touching the dictionaries when GDB is disabled, so they keep whatever an
    ''' earlier call stored. Otherwise it mirrors OnQueryUICurrentBoardChanged but uses the board's
    ''' debug menus.
    ''' </summary>
    Public Sub OnQueryUICurrentBoardDebugOptionsChanged(ByVal oBoard As Board)
        Try
            If Not AppSettings.DebuggerGdbEnabled Then Return


            VMBoardDebugOptionsCurrentMenuItems = New Dictionary(Of String, MCUPreferencesMap)
            VMBoardDebugOptionsCurrentMenuItemsKeyValueMap = New Dictionary(Of String, MCUPreferencesMap)
            If oBoard Is Nothing Then
                Return
            End If
            ' Debug menus are loaded onto the board here, before CustomDebugMenus is read below.
            oBoard.CustomDebugMenuLoad()

            If oBoard Is Nothing Then
                Return
            End If
            Dim customMenus As Dictionary(Of String, String) = Nothing

            If oBoard.CustomDebugMenus Is Nothing = False Then
                customMenus = oBoard.CustomDebugMenus.getValues()
            End If
            If customMenus Is Nothing Then
                Return
            End If
            Dim genericOptions As MCUPreferencesMap = oBoard.CustomBoardDebugOptions()

            For Each de As KeyValuePair(Of String, String) In customMenus
                Dim TargetOption As String = de.Key
                Dim OptionValue As String = de.Value
                ' Filters against the same BoardOptionsBarControlsList as the platform menus, so a
                ' debug menu sharing a platform menu's name is skipped too.
                If BoardOptionsBarControlsList.ContainsKey(TargetOption) Then Continue For


                Try
                    If oBoard.CustomBoardDebugOptions().createSubTree(TargetOption).Count = 0 Then Continue For

                Catch ex As Exception
                End Try

                Dim options As New List(Of String)
                Dim genericOptionsCustomMenu As MCUPreferencesMap = genericOptions.createSubTree(TargetOption).GetSingleLevelMap()
                Dim genericOptionsMapKeyValue As MCUPreferencesMap = New MCUPreferencesMap

                For Each deGenericOptionCustomMenus As KeyValuePair(Of String, String) In genericOptionsCustomMenu
                    Dim kk As String = deGenericOptionCustomMenus.Key
                    Dim Vv As String = deGenericOptionCustomMenus.Value
                    genericOptionsMapKeyValue.put(Vv, kk)
                Next
                VMBoardDebugOptionsCurrentMenuItemsKeyValueMap.Add(TargetOption, genericOptionsMapKeyValue)


                VMBoardDebugOptionsCurrentMenuItems.Add(TargetOption, genericOptionsCustomMenu)


            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Makes a board name usable as a macro identifier. For example, "esp32-dev.v2" becomes
    ''' "esp32_DASH_dev_DOT_v2".
    ''' </summary>
    Public Shared Function MakeMacroFriendlyBoardName(ByVal bname As String) As String
        Return bname.Replace("-", "_DASH_").Replace(".", "_DOT_")
    End Function

    ''' <summary>
    ''' Inverse of MakeMacroFriendlyBoardName. A name that already contained "_DASH_" or "_DOT_"
    ''' does not round-trip; it comes back with "-" or ".".
    ''' </summary>
    Public Shared Function RevertMacroFriendlyBoardName(ByVal bname As String) As String
        Return bname.Replace("_DASH_", "-").Replace("_DOT_", ".")
    End Function

#End Region

    Friend Sub SetupMenuBarDebug()

    End Sub

    Public Overloads Function AddToolBarButton(ByVal oContainer As Office.CommandBar,
                                        ByVal Buttonname As String,
                                        ByVal bCaption As String,
                                        ByVal bHint As String,
                                        ByVal bIcon As Integer,
                                        Optional ByVal Position As Integer = -1,
                                        Optional ByVal oPic As Object = Nothing,
                                        Optional ByVal cmdStyle As vsCommandStyle = CType(0, vsCommandStyle),
                                        Optional keyBinding As String = "") As Office.CommandBarButton
        Return Nothing
    End Function

#End Region

End Class
