' Keeps the cached lists of board ports current, and sets up and reloads the add-in and its MCU
' platform configuration. AddSerialPortsList runs at most once every three seconds. When network
' discovery is available and allowed, the discovery dictionary is its only source; it can also
' switch to a newly appeared port and to the board that matches it. Otherwise it falls back to the
' serial port names. The constructor creates AppSettings and the DTE event objects before Init
' reads them, and InitVS registers the property extenders. Init runs once and, in order, activates
' the debugger, loads the platform through OnLoadMCUPlatformSpecificAPI and runs first-use
' configuration; OnAddInPropertiesChanged reloads the core when configuration paths change.
Option Explicit On

Imports EnvDTE
Imports EnvDTE80
Imports Extensibility
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Diagnostics
Imports System.Resources
Imports vm = Visual.Micro.TorneZaAPI
Imports System.IO
Imports Microsoft.VisualStudio.Shell
Imports System.ComponentModel.Design
Imports Microsoft.VisualStudio.Shell.Interop
Imports STDOLE
Imports VB = Microsoft.VisualBasic
Imports VS = Microsoft.VisualStudio
Imports System.Runtime.InteropServices
Imports EnvDTE90

Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Has two exclusive paths. If the discovery manager exists and network discovery is allowed,
    ''' the method updates names and labels from discovery and always returns before the serial
    ''' fallback. Otherwise it compares AddInSerial.SerialPorts with the cached _SerialPortsList.
    ''' Every exception is swallowed, so a failed poll leaves the previous state in place.
    ''' </summary>
    Public Sub AddSerialPortsList()
        Try
            ' Before the UI is set up, or during shutdown, the method does nothing, not even
            ' update the throttle timestamp.
            If Not _UIIsSet Then Exit Sub
            If IsShuttingDown Then Exit Sub
            ' Throttle: with the last check at t=10 s, a call at t=12 s gives 2 < 3 and returns
            ' without moving the timestamp, so the next call at t=13 s proceeds.
            If (Date.Now - lastBoardPortCheck).TotalSeconds < 3 Then
                Exit Sub
            End If
            lastBoardPortCheck = Date.Now

            Dim boardports As Dictionary(Of String, Global.Visual.Micro.Utils.BoardPort) = Nothing
            Dim boardPortNames = New List(Of String)

            Dim changed As Boolean = False

            Dim networkDiscoveryCount As Integer = -1
            Dim portName As String

            If vm.SketchBase.discoveryManagerAvailable Then
                If AppSettings.AllowNetworkDiscovery Then
                    Try
                        ' The result is keyed by port name. If it is Nothing, the whole method
                        ' returns and the cached names, labels and shared discoveredPorts stay as
                        ' they were.
                        boardports = vm.SketchBase.discoveryManager.discovery()
                        If boardports Is Nothing Then
                            Exit Sub
                        End If
                        ' Iterates a list snapshot so entries can be removed from the dictionary
                        ' itself; removing while enumerating the dictionary would throw.
                        Dim ls = boardports.ToList
                        For Each boardbort In ls
                            If boardbort.Value.InvalidPort Then
                                boardports.Remove(boardbort.Key)
                            End If
                        Next
                        ' Publishes the filtered dictionary in shared state, so other code sees
                        ' only ports not marked InvalidPort.
                        vm.SketchBase.discoveredPorts = boardports
                        If Not boardports Is Nothing Then
                            boardPortNames = New List(Of String)(boardports.Keys.ToArray)
                        End If

                        ' Change detection compares newline-joined name lists, so the same ports
                        ' in a different order also count as a change.
                        If String.Join(vbNewLine, lastBoardPortNames) <> String.Join(vbNewLine, boardPortNames) Then
                            changed = True
                            Dim onePortAdded As Boolean = False
                            ' Counts as a single arrival when there is exactly one more name than
                            ' last time, e.g. 2 previous names and 3 now.
                            If (lastBoardPortNames.Count + 1) = boardPortNames.Count Then
                                onePortAdded = True
                            End If
                            ' Auto-switching also requires the AutoSwitchBoardPort setting and
                            ' that no upload is running, so the port is not changed under an
                            ' active upload.
                            If onePortAdded And AppSettings.AutoSwitchBoardPort And Not vm.SketchBase.IsUploading Then
                                If boardports.Count > 0 Then
                                    ' Starts with the last key, then takes the first key absent
                                    ' from the previous list; e.g. previous {COM3} and now {COM3,
                                    ' COM7} picks COM7.
                                    portName = boardports.Keys(boardports.Count - 1)
                                    If Not lastBoardPortNames Is Nothing Then
                                        For Each key In boardports.Keys
                                            If lastBoardPortNames.IndexOf(key) = -1 Then
                                                portName = key
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' A port that the MCU applications report as an existing
                                    ' bootloader port is never auto-selected.
                                    If Not vm.SketchBase.mcuApplications.BootloaderPortExists(portName) Then
                                        If Not String.IsNullOrEmpty(portName) Then
                                            Dim port As Global.Visual.Micro.Utils.BoardPort = boardports.Item(portName)
                                            Dim select_lastActiveNetworkPort As Boolean = False
                                            If Not String.IsNullOrEmpty(portName) Then

                                                If lastBoardPortNames Is Nothing Then
                                                    select_lastActiveNetworkPort = True
                                                Else
                                                    ' Selects only a name that was not known before,
                                                    ' while the list grew relative to the previous one.
                                                    If Not lastBoardPortNames.Contains(portName) And lastBoardPortNames.Count < boardports.Count Then
                                                        select_lastActiveNetworkPort = True
                                                    End If

                                                End If
                                                If select_lastActiveNetworkPort Then
                                                    ' Runs the port-selected command only when the port
                                                    ' differs from defaultPort, so an already selected
                                                    ' port is not selected again.
                                                    If defaultPort <> portName Then
                                                        ExecCmdSerialPortSelected("SerialPort_" & portName)
                                                    End If
                                                    Dim boardInAppFamily As vm.Board = Nothing
                                                    Dim boardInMcuApp As vm.Board = Nothing
                                                    If Not SketchEditor Is Nothing Then
                                                        boardInAppFamily = SketchEditor.SelectedBoard
                                                    End If
                                                    ' Finds a board from the port's "vid_pid"
                                                    ' preference. The result may belong to a different
                                                    ' MCU application than the current one.
                                                    boardInMcuApp = vm.SketchBase.CurrentMCUApplication.resolveBoardByDeviceyVendorIdProductId(CType(port.getPrefs(), Dictionary(Of String, String))("vid_pid"))
                                                    If Not boardInMcuApp Is Nothing Then
                                                        Dim doSelectBoard As Boolean = True
                                                        ' Board is left alone if it is already the selected
                                                        ' one, or if its platform is flagged as having
                                                        ' invalid VID/PIDs.
                                                        If boardInMcuApp Is boardInAppFamily Then
                                                            doSelectBoard = False
                                                        ElseIf boardInMcuApp.TargetPlatform.HasInvalidVIDPIDs Then
                                                            doSelectBoard = False
                                                        ElseIf boardInAppFamily IsNot Nothing AndAlso String.IsNullOrEmpty(boardInAppFamily.get("vm.vid." & CStr(0))) AndAlso boardInAppFamily.TargetPlatform Is boardInMcuApp.TargetPlatform Then
                                                            doSelectBoard = False
                                                            boardInMcuApp.TargetPlatform.HasInvalidVIDPIDs = True
                                                        End If
                                                        If doSelectBoard Then
                                                            ' Makes the board's MCU application current first,
                                                            ' so the board command resolves the name within that
                                                            ' application.
                                                            If boardInMcuApp.Mcuapp IsNot vm.SketchBase.CurrentMCUApplication Then
                                                                vm.SketchBase.setCurrentMcuApp(boardInMcuApp.Mcuapp.getName())
                                                            End If
                                                            ' A failure in board selection is ignored; the port
                                                            ' switch already made stays in effect.
                                                            Try
                                                                ExecCmdBoardSelected("VMBoard__" & boardInMcuApp.BoardDesc, False, "")
                                                            Catch ex As Exception

                                                            End Try
                                                        End If
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Names are cached only when they changed. Labels are seeded with the
                            ' names here, then replaced with real labels below.
                            lastBoardPortNames = boardPortNames
                            lastBoardPortLabels = New List(Of String)(lastBoardPortNames)
                        End If
                    Catch e1 As Exception
                        ' Combines the outer and inner messages. The trace is written once per
                        ' instance, but the last error is stored every time, with newlines turned
                        ' into commas so it fits on one line.
                        Dim msg = e1.Message
                        If e1.InnerException IsNot Nothing Then
                            msg += vbNewLine & e1.InnerException.Message
                        End If
                        If HasNotifiedUserPortDiscoveryError = False Then
                            HasNotifiedUserPortDiscoveryError = True
                            TraceWrite("Status", msg, False)
                        End If
                        AppSettings.ComDiscoveryLastError = msg.Replace(vbNewLine, ",")
                        changed = True
                        ' Sets changed and clears the serial list cache, so a later fallback
                        ' comparison cannot report "no change".
                        _SerialPortsList = Nothing
                    End Try
                End If
                If AppSettings.AllowNetworkDiscovery Then
                    If changed Then

                        ' update labels for notwork port list
                        Try
                            ' Labels follow dictionary order. A port whose getLabel throws is
                            ' skipped, so the label list can be shorter than the name list.
                            If Not boardports Is Nothing Then
                                Dim boardLabels As List(Of String) = New List(Of String)
                                For Each item In boardports
                                    ' Shutting down mid-loop returns at once and leaves the
                                    ' previous labels in place.
                                    If IsShuttingDown Then
                                        Exit Sub
                                    End If
                                    Dim portitem As KeyValuePair(Of String, Global.Visual.Micro.Utils.BoardPort) = item
                                    Dim networkDevicePortName = portitem.Key
                                    networkDiscoveryCount += 1
                                    Try
                                        Dim boardLabel As String = portitem.Value.getLabel()
                                        boardLabels.Add(boardLabel)
                                    Catch ex As Exception
                                        If AppSettings.AddInTrace Then
                                            MsgBox("Error adding network port menu item " & portitem.Key, , VMICRO_AppShortTitle)
                                        End If
                                    End Try
                                Next
                                lastBoardPortLabels = boardLabels
                            End If
                        Catch e2 As Exception
                            Dim ex As Exception = e2

                        End Try
                    End If
                    ' Reached on every network-discovery call that did not return earlier; the
                    ' serial fallback below is never consulted on this path.
                    Exit Sub
                End If
            End If

            ' Fallback path, used when the discovery manager is unavailable or network discovery
            ' is disabled.
            Dim portnames() As String = AddInSerial.SerialPorts

            Dim noChange As Boolean = False
            ' The list counts as unchanged when the cache equals the newline-joined current names,
            ' e.g. "COM3" & vbNewLine & "COM4" against {COM3, COM4}.
            If Not _SerialPortsList Is Nothing And Not portnames Is Nothing Then
                If _SerialPortsList = String.Join(vbNewLine, portnames) Then
                    noChange = True
                End If
            End If
            If changed = True Then
                noChange = False
            End If
            If noChange Then
                Exit Sub
            End If
            ' With no serial names, both caches are emptied, and the method returns when no board
            ' port names are known either.
            If portnames Is Nothing Then
                _SerialPortsList = Nothing
                _SerialPortsFriendlyList = New List(Of String)
                If boardPortNames.Count = 0 Then
                    Exit Sub
                End If
            End If

            ' Builds both values into temporaries and assigns the two fields together, only after
            ' the join and the list copy succeed.
            Try
                Dim tmpSerialPortsList = String.Join(vbNewLine, portnames)
                Dim tmpSerialPortsFriendlyList = New List(Of String)(portnames)

                _SerialPortsList = tmpSerialPortsList
                _SerialPortsFriendlyList = tmpSerialPortsFriendlyList

            Catch ex1 As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Evaluated on every read: "10003" when VSVersionAsInt reports 18 for VS_VER, otherwise
    ''' "10002".
    ''' </summary>
    Friend Shared ReadOnly Property PRODUCTID_BASIC_DEBUGGER As String
        Get
            If vm.SketchBase.VSVersionAsInt(vm.SketchBase.VS_VER) = 18 Then
                Return "10003"
            Else
                Return "10002"
            End If
        End Get
    End Property

    Friend toolWindowCreated As Boolean = False


    ''' <summary>
    ''' Order matters. The DTE2 reference and the event objects must exist before AppSettings is
    ''' created, and AppSettings must exist before Init and the other members read it.
    ''' </summary>
    Public Sub New(ByVal appObj As DTE, ByVal addInst As AddIn)
        MyBase.New()
        _applicationObject = CType(appObj, EnvDTE80.DTE2)

        vm.SketchBase.UseBuildFolderRootDirs = True

        DebugerStarterDelegate = New AddInApp.DebugerStarter(AddressOf Me.DebugerStarterHandler)
        instPath = My.Application.Info.DirectoryPath
        instAppPath = My.Application.Info.DirectoryPath
        Try
            ' The name is appended directly to the directory path, e.g. D:\App gives
            ' D:\App.visualmicro.trace.startup.txt. Failure to delete is ignored.
            Dim fii As New IO.FileInfo(My.Application.Info.DirectoryPath & ".visualmicro.trace.startup.txt")
            If fii.Exists Then
                fii.Delete()
            End If
        Catch fex As Exception
        End Try
        ' The event objects are kept in fields so the event sources stay referenced; passing
        ' Nothing for documents and windows subscribes to all of them.
        events2 = CType(AppObject.Events, Events2)
        _SolutionSelectionEvents = events2.SelectionEvents
        _AppEvents = events2.SolutionEvents
        _DocEvents = events2.DocumentEvents(Nothing)
        _ProjectItemsEvents = CType(events2.GetObject("ProjectItemsEvents"), ProjectItemsEvents)
        _CmdEvents = events2.CommandEvents()
        _WindowEvents = events2.WindowEvents(Nothing)
        _WindowVisibilityEvents = events2.WindowVisibilityEvents()

        ' Settings load here, and the compiler include locations are copied into shared state
        ' right away; OnAddInPropertiesChanged repeats this copy whenever settings are replaced.
        AppSettings = New AddInToolsOptions(Me)
        vm.SketchBase.CompilerIncludeLibraryLocations = AppSettings.CompilerIncludeLibraryLocations
        If AppSettings.CygwinDirectory <> "" Then
            TraceWrite("Configuration", "Cygwin: " & AppSettings.CygwinDirectory, False)
        End If
        Commands = CType(_applicationObject.Commands, EnvDTE80.Commands2)

    End Sub


    ''' <summary>
    ''' Registers the project and C++ file node providers under their CATIDs and keeps the cookies
    ''' that ExtendersDispose needs. If the second registration fails, the first one stays
    ''' registered and one message box is shown.
    ''' </summary>
    Private Sub ExtendersInitialize(ByVal _VmApp As AddInApp)
        Try
            Dim ID As String
            ID = AddInProjectPropertiesExtenderProvider.DynamicExtenderName
            CPPProjPropertiesExtenderProvider = New AddInProjectPropertiesExtenderProvider(_VmApp)
            CPPProjPropertiesExtenderProviderCookie = _applicationObject.ObjectExtenders.RegisterExtenderProvider(AddInProjectPropertiesExtenderProvider.ProjectPropertiesCATID, ID, CType(CPPProjPropertiesExtenderProvider, EnvDTE.IExtenderProvider), "")

            ID = AddInCppFileNodePropertiesExtenderProvider.DynamicExtenderName
            CPPFileNodePropertiesExtenderProvider = New AddInCppFileNodePropertiesExtenderProvider(_VmApp)
            CPPFileNodePropertiesExtenderProviderCookie = _applicationObject.ObjectExtenders.RegisterExtenderProvider(AddInCppFileNodePropertiesExtenderProvider.ProjectPropertiesCATID, ID, CType(CPPFileNodePropertiesExtenderProvider, EnvDTE.IExtenderProvider), "")


        Catch ex As Exception
            MsgBox("Unable to load a project properties extender provider", , VMICRO_AppShortTitle)
        End Try

    End Sub

    ''' <summary>
    ''' Unregisters only providers that exist and have a non-zero cookie, with 0 meaning not
    ''' registered. An exception silently stops the remaining unregistrations.
    ''' </summary>
    Private Sub ExtendersDispose()
        Try
            If Not CPPProjPropertiesExtenderProvider Is Nothing Then
                If CPPProjPropertiesExtenderProviderCookie <> 0 Then

                    _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPProjPropertiesExtenderProviderCookie)
                End If
            End If

            If Not CPPFolderNodePropertiesExtenderProvider Is Nothing Then
                If CPPFolderNodePropertiesExtenderProviderCookie <> 0 Then
                    _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPFolderNodePropertiesExtenderProviderCookie)
                End If
            End If

            If Not CPPFileNodePropertiesExtenderProvider Is Nothing Then
                If CPPFileNodePropertiesExtenderProviderCookie <> 0 Then
                    _applicationObject.ObjectExtenders.UnregisterExtenderProvider(CPPFileNodePropertiesExtenderProviderCookie)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only registers the property extenders; platform loading is left to Init.
    ''' </summary>
    Public Sub InitVS()
        ExtendersInitialize(Me)
    End Sub

    ''' <summary>
    ''' The McuApiLoaded flag is set before any work, so Init runs its body once per process even if
    ''' a later step fails.
    ''' </summary>
    Public Sub Init()
        If Not Helper.McuApiLoaded Then
            Helper.McuApiLoaded = True
            Try
                LibShared.RuntimeOwner.SerialNumber = AppSettings.SerialNumber
                LibShared.RuntimeOwner.VmVersion = AppSettings.AppVersion
                LibShared.RuntimeOwner.VmVersionMinor = AppSettings.AppMinorVersion
                LibShared.RuntimeOwner.HardwareId = AppSettings.HardwareId
                LibShared.RuntimeOwner.IdeVersion = AppObject.Version
            Catch ex As Exception
            End Try
            vm.SketchBase.AutoUpdateManagerContributionIndexes = AppSettings.AutoUpdateManagerContributionIndexes
            vm.SketchBase.AllowDuplicateBoards = AppSettings.AllowDuplicateBoards
            Try
                ' Setup mode applies only on first use, and the Finally below always resets it
                ' after the platform load attempt.
                If Not AppSettings.HasRunOnce Then
                    vm.SketchBase.InSetupMode = True
                End If
                Dim hasRunBefore As Boolean = False
                If AppSettings.HasRunOnce Then
                    hasRunBefore = True
                End If
                ' Debugger activation is told whether the add-in has run before; its failure is
                ' only traced, and start-up continues.
                TryActivateDebugger(hasRunBefore)
            Catch ex As Exception
                TraceWrite("Init", "Activate debug failed" & ex.Message, False)
            End Try
            If Not IsShuttingDown Then
                Try
                    OnLoadMCUPlatformSpecificAPI(AppSettings.LastApplicationName)
                Catch ex As Exception
                    TraceWrite("Init", "OnLoad McuPlatformAPI failed" & ex.Message, False)
                Finally
                    vm.SketchBase.InSetupMode = False
                End Try
                If Not IsShuttingDown Then
                    Try
                        ' On first use, either the configuration dialog opens, or, with automatic
                        ' rollout, the platform is loaded again for the last application name.
                        If Not AppSettings.HasRunOnce Then
                            If Not ProductManager.AutoRollout Then
                                Helper.VSPackage.FirstTimeProductConfigDialog()
                            Else
                                Try
                                    OnLoadMCUPlatformSpecificAPI(AppSettings.LastApplicationName)
                                Catch exLoad As Exception
                                    TraceWrite("Init", "OnLoad platform load after auto-roll out" & exLoad.Message, False)
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks HasRunOnce before showing the dialog, so a cancelled or failed dialog is not offered
    ''' again at the next start. The core reloads only when the dialog reports success.
    ''' </summary>
    Public Sub FirstTimeProductConfigDialog()
        AppSettings.HasRunOnce = True
        Dim configured As Boolean = AddinDialogs.RunConfigurePluginDialog()
        Try
            If configured Then
                ReloadMcuApiCore()
            End If
        Catch ex As Exception
            TraceWrite("Init", "Installed app reload core failed" & ex.ToString(), False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the platform: reloads global properties, sets the contributions path, creates a new
    ''' PApplet and reinitialises the MCU applications. It then opens a new editor and reapplies the
    ''' remembered default board.
    ''' </summary>
    Private Sub OnLoadMCUPlatformSpecificAPI(Optional ByVal defaultAppId As String = "")
        If vm.SketchBase.GlobalProperties IsNot Nothing Then
            vm.SketchBase.GlobalProperties.ReloadAll()
        End If
        vm.SketchBase.ContributionsPath = AppSettings.ContributionsFolderName
        SketchApp = New vm.PApplet(Me)
        Dim myConfigPath As String = ""
        ' The personal configuration path comes from the setting, or, when that is empty, the
        ' "Visual Micro" folder under the user's Documents folder. It is used only when
        ' SupportBronze is set; otherwise it stays empty.
        If vm.SketchBase.SupportBronze Then
            myConfigPath = AppSettings.MyVisualMicroConfigPath
            If myConfigPath = "" Then
                Try
                    myConfigPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Visual Micro"
                    TraceWrite("Info", "MyVisualMicro location " & myConfigPath, False)
                Catch ex As Exception
                    TraceWrite("Error", "MyVisualMicro location " & ex.Message, False)
                End Try
            End If
        End If
        Try
            vm.SketchBase.ReInitMCUPlatform(defaultAppId, myConfigPath)
            ' Status messages from the reinitialisation are traced together, one per line.
            If vm.SketchBase.mcuApplications.StatusMessages.Count > 0 Then
                TraceWrite("Status", String.Join(Environment.NewLine, vm.SketchBase.mcuApplications.StatusMessages.ToArray()), True)
            End If
        Catch ex As Exception
            TraceWrite("Error", "Unable to initialize applications and platforms configuations " & ex.Message, False)
        End Try
        If Not IsShuttingDown Then
            Try
                Call String.Join(Environment.NewLine, vm.SketchBase.mcuApplications.StatusMessages.ToArray())
                TraceWrite("Status", "Available application configuations =  " & vm.SketchBase.mcuApplications.Count.ToString(), False)
            Catch ex As Exception
                TraceWrite("Error", "Mcu application configurations are unavailable", False)
            End Try
            ' SketchEditor is replaced on every load, so references to the previous editor are
            ' stale afterwards.
            SketchEditor = SketchApp.EditorOpen(Me)
            Try
                ' Selects the remembered board by name, then stores the editor's selected board
                ' object in its place. Errors leave the previous value.
                If _defaultBoard IsNot Nothing Then
                    SketchEditor.SelectBoardByName(_defaultBoard.BoardName)
                    _defaultBoard = SketchEditor.SelectedBoard
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The previous options are kept only for comparison.
    ''' </summary>
    Friend Sub OnAddInPropertiesChanged(ByVal newOptions As AddInToolsOptions)
        Dim oldOptions As AddInToolsOptions = AppSettings
        AppSettings = newOptions
        vm.SketchBase.CompilerIncludeLibraryLocations = AppSettings.CompilerIncludeLibraryLocations
        ' UI cleanup happens only when the add-in goes from installed to not installed while the
        ' UI is set up.
        If Not AppSettings.AddInInstalled And oldOptions.AddInInstalled AndAlso _UIIsSet Then
            UICleanUp(False)
        End If
        ' A core reload follows a change of the Cygwin directory or the personal configuration
        ' path, or a pending McuAppConfigChanged flag. The flag is cleared first so the reload
        ' consumes it.
        If AppSettings.CygwinDirectory <> oldOptions.CygwinDirectory Or McuAppConfigChanged Or AppSettings.MyVisualMicroConfigPath <> oldOptions.MyVisualMicroConfigPath Then
            McuAppConfigChanged = False
            ' Resets the compiler pane and writes "Ready" followed by three blank lines before the
            ' reload.
            CompilerWindowPaneReset()
            compilerMessage("Ready")
            compilerMessage(" ")
            compilerMessage(" ")
            compilerMessage(" ")
            ReloadMcuApiCore()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the board command bar only when a board is selected. A missing editor raises an
    ''' exception, which is ignored.
    ''' </summary>
    Friend Sub UIMcuTargetPlatformChanged()
        If Not IsShuttingDown Then
            Try
                If SketchEditor.SelectedBoard IsNot Nothing Then
                    RefreshCommandBarBoards()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub UIMcuTargetPlatformChangedOnly()
        If Not IsShuttingDown Then
            Try
                Dim selectedBoard As vm.Board = SketchEditor.SelectedBoard
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows the extender CATID of the item selected in Solution Explorer; any failure is ignored.
    ''' </summary>
    Private Sub ShowSelectedCATID()
        Try
            MsgBox(GetSelectedSolutionExplorerItem().Object.ExtenderCATID)
        Catch ex As Exception
        End Try
    End Sub

    Dim useSharedProjectsForHiddenExternalFiles As Boolean = False
    Dim canDoCppDirOnlyProjects As Boolean = False

    ''' <summary>
    ''' Makes sure a port discovery error is traced only once per instance.
    ''' </summary>
    Dim HasNotifiedUserPortDiscoveryError As Boolean = False

    Dim ctlInvokable As New TextBox

    Dim HasCheckForUpdate As Boolean = False
    Public _DebugToolEnabled As Boolean = False

    Private BuiltinToolsStartupPromptQueued As Boolean = False
    Private BuiltinToolsPromptActive As Boolean = False

    Private DoBuildAnalysis As Boolean = False
    Friend SilentFileOpen As Boolean = False

    Public PSUploaded As Global.Visual.Micro.ProgramConfiguration.ProgramSettings = Nothing
    Public BoardOptionsBarControlsList As New Dictionary(Of String, Microsoft.VisualStudio.CommandBars.CommandBarControl)
    Dim StartUpUIError As Boolean = False

    ''' <summary>
    ''' Read by the port poll, Init and the platform load, which stop work once it is set.
    ''' </summary>
    Friend IsShuttingDown As Boolean = False

    ''' <summary>
    ''' UI context GUID strings held as object arrays; the first GUID is the same in both lists.
    ''' </summary>
    Private ReadOnly CONTEXTS_PROJECTACTIVE As Object = New Object() {"{F1536EF8-92EC-443C-9ED7-FDADF150DA82}", "{ADFC4E66-0397-11D1-9F4E-00A0C911004F}", "{93694FA0-0397-11D1-9F4E-00A0C911004F}"}
    Private ReadOnly CONTEXTS_SOLUTIONOPEN As Object = New Object() {"{F1536EF8-92EC-443C-9ED7-FDADF150DA82}"}


    Dim VMICRO_ProjectSysFilesSubFolderName As String = ("__vm")

    Dim ProjectHasChanged As Boolean = False

    ''' <summary>
    ''' Gates AddSerialPortsList and the UI cleanup in OnAddInPropertiesChanged until the UI is set
    ''' up.
    ''' </summary>
    Dim _UIIsSet As Boolean = False

    ''' <summary>
    ''' Copy of the serial port names from the fallback path; it is emptied when no names are
    ''' available.
    ''' </summary>
    Dim _SerialPortsFriendlyList As New List(Of String)

    Public _SketchToAutoOpen As String = ""

    Public _SketchToAutoCreate As String = ""


    Public StatusProgressState As Boolean = False

    Dim _SelectedPort As String = ""
    Dim CommandsCreated As New Hashtable
    Dim ControlsCreated As New Hashtable

    Friend SelectedAppKey As String = ""
    Friend SelectedAppPlatformKey As String = ""

    Friend LastSelectedMissingBoardName As String = ""
    Dim DoneOneBpTutorialMessage As Boolean = False

    Dim buildWrapperProject As Object = Nothing

    Dim SourceShortCutLevelMax As Integer = 4
    Friend SourceShortCutLevel As Integer = 0 'higher is more optimized lower (0) is the least optimised

    Friend BtnDebugActiveState As CommandBarButton = Nothing

    Friend RequireInvalidateUI As Boolean = False

    Dim nIpTimerLoops As Integer = 0

    Dim IsExpired As Boolean = False

    Dim optionsDone As Boolean = False

    Dim _lastConfigurationName As String = ""
    Public AppHasLaunched As Boolean = False ' used to keep track of the app launch if start page disabled


    Dim _NetworkDiscoveryInErrorMissingBonjour As Boolean = False


    Dim sketchProjectUIEnabled As Boolean = True

    'in debug when cmdrequestTerminate is set then the app will terminate the debug at the next oppertunity
    Dim CmdRequestTerminateMIDebug As Boolean = False

    Dim miCmdsToRun As Integer = -1
    Dim miCmdNextToRun As Integer = -1



    Dim LastKnowConfigName As String = ""
    Dim PreviousCmdName As String = ""


    Dim UIBusy_IgnoreAllEvents As Boolean = False

    Dim ToolWindow_Vs2019_has_Issues_Guid As String = "{CCAE31F0-C8D0-46AE-B6FD-EED2186D3121}"
    ''' <summary>
    ''' Holds factories of asynchronous work; a ConcurrentQueue lets producers on different threads
    ''' enqueue without locking.
    ''' </summary>
    Dim _compileQueue As New ConcurrentQueue(Of Func(Of Task))
    Dim _isProcessingQueue As Boolean = False
    Public Property CancelBuildQueue As Boolean = False

End Class
