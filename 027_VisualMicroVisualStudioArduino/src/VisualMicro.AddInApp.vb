' Keeps the add-in's board state, option menus and port list in step with the active project and
' the ports found on the machine. CopyUserSelectedBoardOptionsToBoardPrefs merges project compiler
' flags and the chosen custom-menu values into a board's preferences. The two OnQueryUI handlers
' rebuild the dictionaries of current menu items, each paired with an inverse label-to-key map.
' AddSerialPortsList polls network discovery or the local serial ports at most once every two
' seconds, and may auto-select a newly appeared port and the board whose vid_pid matches it. The
' constructor captures the DTE event sources and settings, while InitVS registers the property
' extender providers that ExtendersDispose later unregisters by cookie.
Imports System.IO
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE80
Imports System.CodeDom.Compiler

Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports Microsoft.VisualStudio.TextManager.Interop
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Utils
Imports Visual.Micro.Debugger.Data.Extensions

Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.ProgramConfiguration.SerialPortEx


Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer, System.Windows.Forms.IWin32Window

    ''' <summary>
    ''' Fills the build.vm.* flag keys and the custom-menu option values of oBoard, reading from the
    ''' project first, then from app settings, then from the platform's first option. Any exception
    ''' is swallowed, so a failure partway through leaves the board with only the keys written up to
    ''' that point.
    ''' </summary>
    Public Sub CopyUserSelectedBoardOptionsToBoardPrefs(ByVal oBoard As Board, ByVal oProject As Object, ByVal ps As ProgramSettings)
        Try

            Dim sProjPropValue = ""
            ' The general extra flags join the project property and the configuration flags with
            ' one space, then trim. For example, "-DA" plus "-DB" gives "-DA -DB". When ps is
            ' Nothing, "-DA " is trimmed to "-DA".
            sProjPropValue &= GetProjectStringProperty("VM_ADDITIONAL_COMPILER_FLAGS", oProject)
            sProjPropValue &= " "
            If ps IsNot Nothing Then sProjPropValue &= ps.GetCompileProperty("ConfigurationAdditionalCompilerFlags")
            sProjPropValue = sProjPropValue.Trim()
            oBoard.put("build.vm.extra_flags", sProjPropValue)
            ' Unlike extra_flags, the language- and tool-specific flag sets come only from the
            ' project property and ignore the configuration settings.
            sProjPropValue = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_CPP_FLAGS", oProject)
            oBoard.put("build.vm.extra_cpp_flags", sProjPropValue)
            sProjPropValue = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_FLAGS", oProject)
            oBoard.put("build.vm.extra_c_flags", sProjPropValue)

            sProjPropValue = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_C_ELF_FLAGS", oProject)
            oBoard.put("build.vm.extra_c_elf_flags", sProjPropValue)

            sProjPropValue = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_S_FLAGS", oProject)
            oBoard.put("build.vm.extra_s_flags", sProjPropValue)

            sProjPropValue = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_AR_FLAGS", oProject)
            oBoard.put("build.vm.extra_ar_flags", sProjPropValue)

            sProjPropValue = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_EEP_FLAGS", oProject)
            oBoard.put("build.vm.extra_eep_flags", sProjPropValue)

            sProjPropValue = GetProjectStringProperty("VM_ADDITIONAL_COMPILER_ELF2HEX_FLAGS", oProject)
            oBoard.put("build.vm.extra_elf2hex_flags", sProjPropValue)

            ' Debug options are copied only while the GDB debugger is enabled, and before the
            ' custom menus are applied.
            If AppSettings.DebuggerGdbEnabled Then Me.CopyUserSelectedDebugOptionsToBoardPrefs(oBoard, oProject)

            Dim bcustomMenus As Dictionary(Of String, String) = Nothing
            If oBoard.TargetPlatform IsNot Nothing AndAlso oBoard.TargetPlatform.CustomMenus IsNot Nothing Then
                bcustomMenus = oBoard.TargetPlatform.CustomMenus.getValues()
            End If

            ' A board whose platform has no custom menus keeps only the flag keys set above.
            If bcustomMenus Is Nothing Then Return

            Dim bcustomBoardOptions As MCUPreferencesMap = oBoard.TargetPlatform.CustomBoardOptions(oBoard)

            For Each kvp In bcustomMenus
                Dim k As String = kvp.Key
                Dim v As String = kvp.Value
                ' no point testing the conf file it is a nonsense for custom boards
                If k <> "" AndAlso (Not (String.IsNullOrEmpty(v) Or (k = "cpu"))) AndAlso k <> oBoard.get("vm.board_menu_variation") Then
                    Dim sbProjValue As String = ""
                    sbProjValue = GetProjectBoardOptionProperty(k, oProject, oBoard)
                    ' The value is chosen in priority order: first the project's board option,
                    ' then the value the app settings remember for this board and menu.
                    If String.IsNullOrEmpty(sbProjValue) Then sbProjValue = AppSettings.BoardCustomMenuOptionGetValue(oBoard, k, "")

                    If String.IsNullOrEmpty(sbProjValue) Then
                        Try
                            ' As a last resort, the first entry of the menu's option subtree is
                            ' used. A failure while building that subtree is ignored, and the menu
                            ' is left unset.
                            Dim kxii = bcustomBoardOptions.createSubTree(k)
                            If kxii.Count > 0 Then
                                sbProjValue = kxii.First.Key
                            End If
                        Catch e As Exception

                        End Try
                    End If

                    If Not String.IsNullOrEmpty(sbProjValue) Then
                        ' Copies every preference under menu.value into the board. Keys it holds
                        ' replace any keys of the same name already set on oBoard.
                        Dim submap As MCUPreferencesMap = bcustomBoardOptions.createSubTree(k).createSubTree(sbProjValue)
                        oBoard.putAll(submap)
                    End If
                End If
            Next
        Catch oEX As Exception
        End Try
    End Sub
    Private HasCheckForUpdate As Boolean = False

    Public Sub OnQueryUICurrentBoardChanged(ByVal oBoard As Board)
        Try
            ' Both maps are replaced before the null check. A Nothing board, or a platform without
            ' custom menus, therefore leaves them empty rather than holding the previous board's
            ' items.
            VMBoardOptionsCurrentMenuItems = New Dictionary(Of String, MCUPreferencesMap)
            VMBoardOptionsCurrentMenuItemsKeyValueMap = New Dictionary(Of String, MCUPreferencesMap)

            If oBoard Is Nothing Then Return

            Dim bcustomMenus As Dictionary(Of String, String) = Nothing
            If oBoard.TargetPlatform IsNot Nothing AndAlso oBoard.TargetPlatform.CustomMenus IsNot Nothing Then
                bcustomMenus = oBoard.TargetPlatform.CustomMenus.getValues()
            End If

            If bcustomMenus Is Nothing Then Return

            Dim bcustomBoardOptions As MCUPreferencesMap = oBoard.TargetPlatform.CustomBoardOptions(oBoard)

            For Each kvp In bcustomMenus
                Dim k As String = kvp.Key
                Dim v As String = kvp.Value

                ' Menus that already have a control in BoardOptionsBarControlsList are left out,
                ' as are menus with no options in the board's option tree.
                If Not BoardOptionsBarControlsList.ContainsKey(k) Then
                    Try
                        If oBoard.TargetPlatform.CustomBoardOptions(oBoard).createSubTree(k).Count = 0 Then
                            Continue For
                        End If
                    Catch e As Exception
                    End Try
                    Dim setValuesMRU = New List(Of String)

                    ' kxii maps option key to label. kxiiMap is its inverse, so a key "16MHz" with
                    ' label "16 MHz" gives kxiiMap("16 MHz") = "16MHz", which lets a label picked
                    ' in the UI be turned back into a key.
                    Dim kxii As MCUPreferencesMap = bcustomBoardOptions.createSubTree(k).GetSingleLevelMap
                    Dim kxiiMap = New MCUPreferencesMap
                    For Each libs In kxii
                        kxiiMap.put(libs.Value, libs.Key)
                    Next

                    ' Add throws on a key that is already present. The maps are rebuilt empty at
                    ' the start of each call, and the keys come from a dictionary, so each menu
                    ' key is added at most once.
                    VMBoardOptionsCurrentMenuItemsKeyValueMap.Add(k, kxiiMap)
                    VMBoardOptionsCurrentMenuItems.Add(k, kxii)
                End If
            Next kvp

        Catch oEX As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors OnQueryUICurrentBoardChanged for debug menus. When GDB debugging is disabled, it
    ''' returns before resetting the maps, so their previous contents stay in place.
    ''' </summary>
    Public Sub OnQueryUICurrentBoardDebugOptionsChanged(ByVal oBoard As Board)
        Try
            If Not AppSettings.DebuggerGdbEnabled Then Return
            VMBoardDebugOptionsCurrentMenuItems = New Dictionary(Of String, MCUPreferencesMap)
            VMBoardDebugOptionsCurrentMenuItemsKeyValueMap = New Dictionary(Of String, MCUPreferencesMap)

            If oBoard Is Nothing Then Return
            ' The debug menus are loaded onto the board first, because CustomDebugMenus and
            ' CustomBoardDebugOptions are read right after.
            oBoard.CustomDebugMenuLoad()

            Dim bcustomMenus As Dictionary(Of String, String) = Nothing
            If oBoard.CustomDebugMenus IsNot Nothing Then
                bcustomMenus = oBoard.CustomDebugMenus.getValues()
            End If
            If bcustomMenus Is Nothing Then Return

            Dim bcustomBoardOptions As MCUPreferencesMap = oBoard.CustomBoardDebugOptions()

            For Each kvp In bcustomMenus
                Dim k As String = kvp.Key
                Dim v As String = kvp.Value

                ' Uses the same BoardOptionsBarControlsList as the board options, so a debug menu
                ' that shares a key with a board menu control is skipped.
                If Not BoardOptionsBarControlsList.ContainsKey(k) Then
                    Try
                        If oBoard.CustomBoardDebugOptions().createSubTree(k).Count = 0 Then
                            Continue For
                        End If
                    Catch e As Exception
                    End Try
                    Dim setValuesMRU = New List(Of String)

                    Dim kxii As MCUPreferencesMap = bcustomBoardOptions.createSubTree(k).GetSingleLevelMap
                    Dim kxiiMap = New MCUPreferencesMap
                    For Each libs In kxii
                        kxiiMap.put(libs.Value, libs.Key)
                    Next

                    VMBoardDebugOptionsCurrentMenuItemsKeyValueMap.Add(k, kxiiMap)
                    VMBoardDebugOptionsCurrentMenuItems.Add(k, kxii)
                End If
            Next kvp

        Catch oEX As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the platform explorer control has not been created, because a VB function
    ''' without a Return yields the default value.
    ''' </summary>
    Private Function RefreshMicroPlatformExplorerIfOpen() As Boolean
        If _PlatformExplorerUserControl IsNot Nothing Then
            Return Me._PlatformExplorerUserControl.RequestRefreshPlatform()
        End If
    End Function

    ''' <summary>
    ''' Replaces dashes and dots with marker words, so "uno-r3.x" becomes "uno_DASH_r3_DOT_x".
    ''' </summary>
    Shared Function MakeMacroFriendlyBoardName(bname As String) As String
        Return bname.Replace("-", "_DASH_").Replace(".", "_DOT_")
    End Function
    ''' <summary>
    ''' Undoes MakeMacroFriendlyBoardName. A name that already contained "_DASH_" or "_DOT_" does
    ''' not survive the round trip unchanged.
    ''' </summary>
    Shared Function RevertMacroFriendlyBoardName(bname As String) As String
        Return bname.Replace("_DASH_", "-").Replace("_DOT_", ".")
    End Function


    Friend Sub SetupMenuBarDebug()


    End Sub

    Public Function AddToolBarButton(oContainer As CommandBar, Buttonname As String, bCaption As String, bHint As String, bIcon As Integer, Optional Position As Integer = -1, Optional oPic As Object = Nothing, Optional cmdStyle As vsCommandStyle = Nothing, Optional keyBinding As String = "") As CommandBarButton
        Dim ocmdbbutton As CommandBarButton = Nothing
        Return ocmdbbutton
    End Function
    Private ctlInvokable As System.Windows.Forms.TextBox = New System.Windows.Forms.TextBox()

    ''' <summary>
    ''' Refreshes the port lists the UI shows. When network discovery is available and allowed, the
    ''' method always returns after processing discovered ports, so the local serial port search
    ''' below runs only when discovery is unavailable or turned off. Exceptions are swallowed.
    ''' </summary>
    Sub AddSerialPortsList()
        Try
            If Not _UIIsSet Then Return
            If IsShuttingDown Then Return
            ' Throttles the work: a call less than two seconds after the last check does nothing.
            If (Date.Now - lastBoardPortCheck).TotalSeconds < 2 Then Return
            lastBoardPortCheck = Date.Now

            Dim portList As Dictionary(Of String, BoardPort) = Nothing
            Dim curPorts = New List(Of String)
            Dim NMP_Enabled As Boolean = False
            Dim nPortCount As Integer = -1

            If SketchBase.discoveryManagerAvailable Then
                If AppSettings.AllowNetworkDiscovery Then
                    Try
                        portList = SketchBase.discoveryManager.discovery()
                        SketchBase.discoveredPorts = portList

                        If portList IsNot Nothing Then
                            curPorts = New List(Of String)(portList.Keys.ToArray())
                        End If

                        Dim s1 = String.Join(vbNewLine, lastBoardPortNames)
                        Dim s2 = String.Join(vbNewLine, curPorts)
                        ' The port sets are compared as newline-joined strings, in order. Only a
                        ' change in the discovered names triggers menu refresh, auto-selection and
                        ' the update of lastBoardPortNames.
                        If s1 <> s2 Then
                            NMP_Enabled = True

                            Dim virtualPortEnumerate As Boolean = False
                            ' Auto-switching is considered only when exactly one port appeared.
                            ' For example, going from 2 to 3 ports qualifies, but going from 2 to
                            ' 4, or from 3 to 2, does not.
                            If lastBoardPortNames.Count + 1 = curPorts.Count Then
                                virtualPortEnumerate = True
                            End If
                            'we only auto change port if a new port appears
                            If virtualPortEnumerate And AppSettings.AutoSwitchBoardPort And Not SketchBase.IsUploading Then
                                Dim sel As String = Nothing
                                If portList.Count > 0 Then
                                    ' The candidate defaults to the last discovered key and is
                                    ' replaced by the first key missing from the previous list,
                                    ' which is the new port.
                                    sel = portList.Keys(portList.Count - 1)
                                    If lastBoardPortNames IsNot Nothing Then
                                        For Each oport In portList.Keys
                                            If lastBoardPortNames.IndexOf(oport) = -1 Then
                                                sel = oport
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' A port known as a bootloader port is never auto-selected,
                                    ' because it typically appears only briefly during upload.
                                    If Not SketchBase.mcuApplications.BootloaderPortExists(sel) Then
                                        If Not String.IsNullOrEmpty(sel) Then
                                            Dim nportx As BoardPort = portList.Item(sel)
                                            Dim newPortSelected As Boolean = False
                                            If Not String.IsNullOrEmpty(sel) Then
                                                If lastBoardPortNames Is Nothing Then
                                                    newPortSelected = True
                                                ElseIf Not lastBoardPortNames.Contains(sel) And lastBoardPortNames.Count < portList.Count Then
                                                    newPortSelected = True
                                                End If

                                                If newPortSelected Then
                                                    If Me.defaultPort <> sel Then
                                                        Me.ExecCmdSerialPortSelected("SerialPort_" & sel)
                                                    End If

                                                    Dim curTargetBoard As Board = Nothing
                                                    If SketchEditor IsNot Nothing Then curTargetBoard = SketchEditor.SelectedBoard
                                                    ' Finds a board by the USB vendor and product id of
                                                    ' the new port, so plugging in a device can also
                                                    ' switch the target board.
                                                    Dim newTargetBoard As Board = SketchBase.CurrentMCUApplication.resolveBoardByDeviceyVendorIdProductId(nportx.getPrefs().Item("vid_pid"))

                                                    If newTargetBoard IsNot Nothing Then
                                                        Dim switchBoard As Boolean = True
                                                        ' The switch is skipped when the board is already
                                                        ' current, or when its platform is flagged as having
                                                        ' unreliable vid/pid data.
                                                        If newTargetBoard Is curTargetBoard Then
                                                            switchBoard = False
                                                        ElseIf newTargetBoard.TargetPlatform.HasInvalidVIDPIDs Then
                                                            switchBoard = False
                                                        ElseIf curTargetBoard IsNot Nothing AndAlso String.IsNullOrEmpty(curTargetBoard.get("vm.vid." & 0)) AndAlso curTargetBoard.TargetPlatform Is newTargetBoard.TargetPlatform Then
                                                            ' if the current selected board failed to initialize the default vid/pids ignore the change to another board
                                                            switchBoard = False
                                                            ' Sets the platform flag, so later port arrivals are
                                                            ' rejected at the HasInvalidVIDPIDs check without
                                                            ' repeating this test.
                                                            newTargetBoard.TargetPlatform.HasInvalidVIDPIDs = True
                                                        End If

                                                        If switchBoard Then
                                                            ' Switches the active MCU application before
                                                            ' selecting the board, so the board selection runs
                                                            ' against the application that owns the board.
                                                            If newTargetBoard.Mcuapp IsNot SketchBase.CurrentMCUApplication Then
                                                                SketchBase.setCurrentMcuApp(newTargetBoard.Mcuapp.Name)
                                                            End If

                                                            Try
                                                                'ensure current sel has been selected
                                                                Me.ExecCmdBoardSelected("VMBoard__" + newTargetBoard.BoardDesc, False, "")
                                                            Catch e As Exception
                                                            End Try

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            lastBoardPortNames = curPorts
                            lastBoardPortLabels = New List(Of String)(lastBoardPortNames)

                        End If
                    Catch eas As Exception
                        ' Only the first discovery error is traced to the Status output, but every
                        ' error is stored in settings with newlines turned into commas.
                        ' NMP_Enabled is set and the cached serial list is cleared, so the network
                        ' port labels are rebuilt next.
                        Dim s As String = eas.Message
                        If eas.InnerException IsNot Nothing Then
                            s &= vbNewLine & eas.InnerException.Message
                        End If
                        If Not Me.HasNotifiedUserPortDiscoveryError Then
                            HasNotifiedUserPortDiscoveryError = True
                            TraceWrite("Status", s, False)
                        End If
                        AppSettings.ComDiscoveryLastError = s.Replace(vbNewLine, ",")
                        NMP_Enabled = True
                        Me._SerialPortsList = Nothing
                    End Try

                End If


                If AppSettings.AllowNetworkDiscovery Then
                    If NMP_Enabled Then
                        Try
                            If portList IsNot Nothing Then
                                Dim portl = New List(Of String)
                                For Each pk In portList
                                    If IsShuttingDown Then Return
                                    Dim portKey As String = pk.Key
                                    ' Each port's label is fetched separately. One failing port is
                                    ' skipped and reported only when add-in tracing is enabled, so
                                    ' it does not stop the remaining ports.
                                    nPortCount += 1

                                    Try
                                        Dim pname = pk.Value.getLabel()
                                        portl.Add(pname)
                                    Catch e As Exception
                                        If AppSettings.AddInTrace Then
                                            MsgBox("Error adding network port menu item " + pk.Key, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                                        End If
                                    End Try
                                Next
                                ' The labels replace the copy of port names set earlier, so
                                ' lastBoardPortLabels ends up holding display labels for the
                                ' discovered ports.
                                lastBoardPortLabels = portl
                            End If

                        Catch ex As Exception
                        End Try
                    End If
                    Return
                End If
            End If

            Dim vmBaseSerialPortList As String()
            ' internal serial ports search
            vmBaseSerialPortList = AddInSerial.SerialPorts()

            Dim changed As Boolean = False
            ' changed becomes True when the cached list equals the freshly found ports, which
            ' makes the method return early when nothing differs. A network change forces it back
            ' to False.
            If Not Me._SerialPortsList Is Nothing And Not vmBaseSerialPortList Is Nothing AndAlso Me._SerialPortsList = String.Join(vbNewLine, vmBaseSerialPortList) Then
                changed = True
            End If
            If NMP_Enabled Then
                changed = False
            End If

            If changed Then Return

            ' With no local ports found, the caches are cleared. The method returns here when
            ' discovery also found nothing.
            If vmBaseSerialPortList Is Nothing Then
                Me._SerialPortsList = Nothing
                Me._SerialPortsFriendlyList = New List(Of String)
                If curPorts.Count = 0 Then Return
            End If

            Try
                Dim SerialPortsListV As String = String.Join(vbNewLine, vmBaseSerialPortList)
                Dim SerialPortsFriendlyListV As New List(Of String)(vmBaseSerialPortList)


                Me._SerialPortsList = SerialPortsListV
                Me._SerialPortsFriendlyList = SerialPortsFriendlyListV
            Catch ss As Exception
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Set by AddSerialPortsList on the first discovery failure so that later failures are not
    ''' traced again.
    ''' </summary>
    Public HasNotifiedUserPortDiscoveryError As Boolean = False

    Friend UIBusy_IgnoreAllEvents As Boolean = False

    Private toolWindowCreated As Boolean = False
    ''' <summary>
    ''' Only captures the DTE objects, event sources, paths and settings. Extender registration is
    ''' left to InitVS. Event source objects are kept in fields because DTE event handlers stop
    ''' firing once their source object is garbage-collected.
    ''' </summary>
    Public Sub New(ByVal appObj As EnvDTE.DTE, ByVal addInst As EnvDTE.AddIn)

        _applicationObject = appObj
        _addInInstance = addInst
        SketchBase.UseBuildFolderRootDirs = True

        DebugerStarterDelegate = AddressOf DebugerStarterHandler

        instPath = My.Application.Info.DirectoryPath
        instAppPath = My.Application.Info.DirectoryPath

        Try
            Dim aa = New FileInfo(My.Application.Info.DirectoryPath & ".visualmicro.trace.startup.txt")
            If aa.Exists Then
                aa.Delete()
            End If
        Catch e As Exception
        End Try

        events2 = CType(AppObject.Events, Events2)
        _SolutionSelectionEvents = events2.SelectionEvents
        _AppEvents = events2.SolutionEvents


        ' Passing Nothing as the filter subscribes to events of all documents.
        ' CommandEvents(Nothing, 0) and the window events below likewise cover all commands and
        ' windows.
        _DocEvents = events2.DocumentEvents(Nothing)

        _ProjectItemsEvents = events2.GetObject("ProjectItemsEvents")

        _CmdEvents = events2.CommandEvents(Nothing, 0)
        _WindowEvents = events2.WindowEvents(Nothing)
        _WindowVisibilityEvents = events2.WindowVisibilityEvents(Nothing)

        ' Settings must exist before CompilerIncludeLibraryLocations is copied to SketchBase and
        ' before the Cygwin directory is traced.
        AppSettings = New AddInToolsOptions(Me)
        SketchBase.CompilerIncludeLibraryLocations = AppSettings.CompilerIncludeLibraryLocations

        If AppSettings.CygwinDirectory <> "" Then
            Me.TraceWrite("Configuration", "Cygwin: " & AppSettings.CygwinDirectory, False)
        End If

        Me.Commands = Me._applicationObject.Commands
    End Sub

    ''' <summary>
    ''' Registers the project and C++ file property extenders and keeps their cookies, which
    ''' ExtendersDispose needs to unregister them. A registration failure only shows a message box.
    ''' </summary>
    Private Sub ExtendersInitialize(ByVal _VmApp As AddInApp)
        Try
            CPPProjPropertiesExtenderProvider = New AddInProjectPropertiesExtenderProvider(_VmApp)
            CPPProjPropertiesExtenderProviderCookie = _applicationObject.ObjectExtenders.RegisterExtenderProvider(AddInProjectPropertiesExtenderProvider.ProjectPropertiesCATID, AddInProjectPropertiesExtenderProvider.DynamicExtenderName, CPPProjPropertiesExtenderProvider, "")
            CPPFileNodePropertiesExtenderProvider = New AddInCppFileNodePropertiesExtenderProvider(_VmApp)
            CPPFileNodePropertiesExtenderProviderCookie = _applicationObject.ObjectExtenders.RegisterExtenderProvider(AddInCppFileNodePropertiesExtenderProvider.ProjectPropertiesCATID, AddInCppFileNodePropertiesExtenderProvider.DynamicExtenderName, CPPFileNodePropertiesExtenderProvider, "")
        Catch ex As Exception
            MsgBox("Unable to load a project properties extender provider", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
        End Try
    End Sub

    ''' <summary>
    ''' Unregisters each provider only when it exists and holds a nonzero cookie, so providers that
    ''' never registered are skipped. Errors are ignored.
    ''' </summary>
    Private Sub ExtendersDispose()
        Try
            If CPPProjPropertiesExtenderProvider IsNot Nothing AndAlso CPPProjPropertiesExtenderProviderCookie <> 0 Then
                _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPProjPropertiesExtenderProviderCookie)
            End If
            If CPPFolderNodePropertiesExtenderProvider IsNot Nothing AndAlso CPPFolderNodePropertiesExtenderProviderCookie <> 0 Then
                _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPFolderNodePropertiesExtenderProviderCookie)
            End If
            If CPPFileNodePropertiesExtenderProvider IsNot Nothing AndAlso CPPFileNodePropertiesExtenderProviderCookie <> 0 Then
                _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPFileNodePropertiesExtenderProviderCookie)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub InitVS()
        ExtendersInitialize(Me)
    End Sub

    Private SilentFileOpen As Boolean = False
    Dim DebugerStarterDelegate As DebugerStarter = Nothing
    Public Delegate Sub DebugerStarter()

    Private PSUploaded As ProgramSettings = Nothing
    ''' <summary>
    ''' Menu keys present here are skipped by both OnQueryUI handlers when they rebuild their item
    ''' maps.
    ''' </summary>
    Public BoardOptionsBarControlsList As New Dictionary(Of String, CommandBarControl)()
    Friend StartUpUIError As Boolean = False

    ''' <summary>
    ''' AddSerialPortsList checks this both on entry and between ports, so a shutdown stops port
    ''' enumeration partway through.
    ''' </summary>
    Friend IsShuttingDown As Boolean = False

    Public CONTEXTS_PROJECTACTIVE = New Object() {"{F1536EF8-92EC-443C-9ED7-FDADF150DA82}", "{ADFC4E66-0397-11D1-9F4E-00A0C911004F}", "{93694FA0-0397-11D1-9F4E-00A0C911004F}"}
    Public CONTEXTS_SOLUTIONOPEN = New Object() {"{F1536EF8-92EC-443C-9ED7-FDADF150DA82}"} '  solution open
    Dim CONTEXTS_NONE As Object = Nothing

    Public TORVEZA_ProjectSysFilesSubFolderName As String = "__vm" 'this must match the name used in the sys path

    Public ProjectHasChanged As Boolean = False

    ''' <summary>
    ''' Until the UI is set, AddSerialPortsList returns without doing anything.
    ''' </summary>
    Friend _UIIsSet As Boolean = False

    Private _SerialPortsFriendlyList As New List(Of String)
    Private _SketchToAutoOpen As String = ""


    Friend StatusProgressState As Boolean = False

    Dim _SelectedPort As String = ""

    Protected CommandsCreated As Hashtable = New Hashtable()
    Protected ControlsCreated As Hashtable = New Hashtable()

    Friend ProjectIntelliRefreshRequired As Boolean = False

    Protected SelectedAppKey As String = ""
    Protected SelectedAppPlatformKey As String = ""

    Dim DoneOneBpTutorialMessage As Boolean = False

    Private buildWrapperProject As EnvDTE.Project = Nothing

    Dim boardInstallRequiredNotified As Date = DateTime.Now
    Friend SourceShortCutLevelMax As Integer = 4
    Friend SourceShortCutLevel As Integer = 0
    Dim BtnDebugActiveState As Boolean? = Nothing
    Dim RequireInvalidateUI As Boolean = False

    Dim nIpTimerLoops As Integer = 0

    Friend IsExpired As Boolean = False
    Friend optionsDone As Boolean = False
    Private _lastConfigurationName As String = ""
    Dim AppHasLaunched As Boolean = False
    Dim _NetworkDiscoveryInErrorMissingBonjour As Boolean = False

    Friend sketchProjectUIEnabled As Boolean = True
    Friend CmdRequestTerminateMIDebug As Boolean = False
    Dim miCmdsToRun As Integer = -1
    Dim miCmdNextToRun As Integer = -1
    Friend LastKnowConfigName As String = ""
    Friend PreviousCmdName As String = ""
    Dim ToolWindow_Vs2019_has_Issues_Guid As String = "{CCAE31F0-C8D0-46AE-B6FD-EED2186D3121}"
End Class
