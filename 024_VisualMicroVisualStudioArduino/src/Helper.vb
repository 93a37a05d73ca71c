' Acts as the Visual Studio add-in entry point. The host calls OnConnection, OnStartupComplete and
' OnBeginShutdown through IDTExtensibility2, and QueryStatus and Exec through IDTCommandTarget for
' the add-in's commands. OnConnection creates one shared AddInApp that every later call reads, so
' those handlers return early while it is Nothing or its UI is not yet set. QueryStatus only
' derives the visible, enabled and latched state from command names. Exec either feeds the toolbar
' combo boxes through varIn and varOut or passes the command to AddInApp.ExecCmd.
' SysAppSettingsLoader separately decrypts a licence file and exposes attributes of its root
' element.
Imports EnvDTE
Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports Visual.Micro.RSAKey
Imports Visual.Micro.Xml

Partial Public Class Helper
    Implements Extensibility.IDTExtensibility2
    Implements EnvDTE.IDTCommandTarget
    ''' <summary>
    ''' Sentinel entry placed last in the application combo list. Choosing it in Exec opens the
    ''' configuration dialog instead of switching application.
    ''' </summary>
    Const CONFIG_MANAGER_LIST_TEXT = "<Configuration Manager>"
    Private _applicationObject As EnvDTE80.DTE2
    Private _addInInstance As EnvDTE.AddIn

    Private commandEvents As CommandEvents
    Dim IsSetup As Boolean = False
    ''' <summary>
    ''' Shared, so the first OnConnection creates it once and every later callback reuses it.
    ''' QueryStatus and Exec return without acting while it is Nothing.
    ''' </summary>
    Friend Shared AddInApp As AddInApp
    ''' <summary>
    ''' Together with rNagged, this is state for RandomCanDo: rNag supplies the random draw and
    ''' rNagged records whether the previous call returned True.
    ''' </summary>
    Shared rNag As New Random()
    Shared rNagged As Boolean = False
    ''' <summary>
    ''' Cached board names for the boards combo. Exec fills it on first use from
    ''' SketchBase.BoardNames and clears it after an application switch, so the next list request
    ''' rebuilds it. Its order must match Boards.BoardsList, because a chosen name is turned into a
    ''' board by its index.
    ''' </summary>
    Friend Shared BoardNamesComboListData() As String = Nothing
    ''' <summary>
    ''' Cached application captions, built on the first list request with the configuration sentinel
    ''' appended last. The shown code never clears it, so later changes to the installed
    ''' applications do not appear.
    ''' </summary>
    Friend Shared AppNamesComboListData As List(Of String) = Nothing
    Public Shared McuApiLoaded As Boolean = False
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Set in OnConnection from the process working directory, so it holds whatever directory was
    ''' current when the add-in connected.
    ''' </summary>
    Public Shared VSStartUpPath As String = ""
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    ''' <summary>
    ''' AddInApp is created and initialised only while the shared field is still Nothing, so a
    ''' second connection reuses the existing instance. Each UI setup step swallows its own failure,
    ''' so one failing step does not prevent the next.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        _addInInstance = CType(addInInst, AddIn)

        'our command object will need this to solve the path
        VSStartUpPath = System.IO.Directory.GetCurrentDirectory()

        ' The DTE is taken from the add-in instance rather than the application argument and cast
        ' to DTE2.
        _applicationObject = CType(_addInInstance.DTE, EnvDTE80.DTE2)
        Try

            If (AddInApp Is Nothing) Then
                AddInApp = New AddInApp(_applicationObject, _addInInstance)

                ' A failure to give SketchBase its parent window is ignored, so InitVS still runs.
                Try
                    'pass this from core to module
                    processing.app.SketchBase.ParentWin32window = AddInApp
                Catch ex As Exception
                End Try

                If Not (AddInApp Is Nothing) Then
                    AddInApp.InitVS()
                End If
            End If

            ' UI setup mode is when permanent command bar items are created and the DTE is
            ' installed into AddInShared.
            If connectMode = Extensibility.ext_ConnectMode.ext_cm_UISetup Then
                Try
                    AddInApp.CreateCommandBarItemsPerm()
                Catch
                End Try
                Try
                    AddInShared.InstallDTE(_applicationObject)
                Catch
                End Try
            End If

            ' When loaded after the IDE has started, the kick-off runs here directly.
            If connectMode = Extensibility.ext_ConnectMode.ext_cm_AfterStartup Then
                AddinKickOff()
            End If
        Catch ex As Exception
            ' Any failure during creation, initialisation or kick-off is shown to the user with
            ' the exception message instead of being passed back to the host.
            MsgBox("There was an error loading the Arduino addin. Please report this to http://www.addin-support.example" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Normal start path: the kick-off runs once the host has finished starting, and any error is
    ''' discarded.
    ''' </summary>
    Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        Try
            AddinKickOff()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' IsShuttingDown is set first so QueryStatus stops evaluating commands. AddInApp then shuts
    ''' down, pending UI work is pumped, and the thread waits 500 ms before returning to the host.
    ''' </summary>
    Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        Try
            AddInApp.IsShuttingDown = True
            AddInApp.OnBeginShutdown()
            AddInApp.UIYield()
            System.Threading.Thread.Sleep(500)
        Catch
        End Try
    End Sub

    'this is the magic routine that decides if a menu item should be enabled or not
    Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As EnvDTE.vsCommandStatusTextWanted, ByRef status As EnvDTE.vsCommandStatus, ByRef commandText As Object) Implements EnvDTE.IDTCommandTarget.QueryStatus
        ' Status queries can arrive before AddInApp exists, before its UI is built, or during
        ' shutdown. Returning here leaves status exactly as the host passed it.
        If (AddInApp Is Nothing) Then Return
        If Not (AddInApp.UIIsSet) Then Return
        If (AddInApp.IsShuttingDown) Then Return

        Try

            ' Only the plain status request is answered. Requests for command name or description
            ' text mark the command unsupported.
            If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
                ' Add-in commands start with ApplicationRootClass. Names without that prefix leave
                ' status untouched.
                If commandName.IndexOf(AddInApp.ApplicationRootClass) = 0 Then
                    Dim notSelectedSketchCommand As Boolean = False
                    'oh what a hack: how much debuging can we allow...?
                    If commandName.IndexOf("MicroAppsComboBox") = -1 Then
                        If AddInApp.VMConfigIsNotValid Then
                            status = vsCommandStatus.vsCommandStatusInvisible
                            Return
                        End If
                    End If
                    ' The prefix is removed, then the base name is cut at the first underscore.
                    ' For example, the prefixed name SerialPort_COM3 gives origionalcn
                    ' SerialPort_COM3 and cn SerialPort, which matches the list below.
                    Dim origionalcn = commandName.Replace(AddInApp.ApplicationRootClass, "")
                    Dim cn = origionalcn
                    If cn.IndexOf("_") > -1 Then cn = cn.Substring(0, cn.IndexOf("_"))
                    Dim notSelectedCommand As Boolean = False
                    ' Base names that are supported and enabled whether or not a sketch is
                    ' selected. The checks that follow then adjust individual entries.
                    Dim A As String() = {"RecentArduinoProjectsMRU", "ArduinoSerialPortsComboBox", "ArduinoBoardsComboBox", "SerialPort", "LibFolder", "LibFolderUser", "OtherSerialPort", "Board", "ToolsProgrammer", "ToolsSetUploadUsingProgrammer", "ToolsSerialMonitor", "ToolsSerialMonitor2", "ToolsBurnBootloader", "ToolsPlatformExplorer", "SerialMonitor", "PlatformExplorer", "ToolsResetUI", "ToolsReloadCurrentCore", "SolutionNewArduinoSketch", "SolutionOpenArduinoSketch", "SolutionAddExistingArduinoSketch", "FileAddNewArduinoSketch", "FileAddExistingArduinoSketch", "StandardNewArduinoSketch", "MicroAppsComboBox", "ToolsBUYUpgrade"}
                    If Array.IndexOf(A, cn) >= 0 Then
                        status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled

                        If origionalcn = "MicroAppsComboBox" Then
                            If AddInApp.DebugToolEnabled Then
                            End If
                        End If

                        ' The serial monitor commands stay supported but lose Enabled when no port
                        ' is selected.
                        If origionalcn = "ToolsSerialMonitor" Or origionalcn = "ToolsSerialMonitor2" Then
                            If AddInApp.SelectedPort = "" Then
                                status = vsCommandStatus.vsCommandStatusSupported
                            End If
                        End If
                        ' Latched shows the item as checked. Adding it to Supported plus Enabled
                        ' sets one more distinct flag bit, so the sum equals a bitwise Or here.
                        If origionalcn = "ToolsSetUploadUsingProgrammer" Then
                            If AddInApp.AppSettings.ProgrammerUploadUsing Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If
                        ' Of the programmer entries, only the one for the selected programmer is
                        ' latched.
                        If origionalcn.IndexOf("ToolsProgrammer_") = 0 Then
                            If origionalcn = "ToolsProgrammer_" & AddInApp.SelectedProgrammerName Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        ' The selected port has its dots replaced with underscores, matching how
                        ' SerialPort_ command names carry the port, before being compared.
                        If origionalcn.IndexOf("SerialPort_") = 0 Then
                            If origionalcn = "SerialPort_" & AddInApp.SelectedPort.Replace(".", "_") Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If
                        ' Latches the entry whose board name matches the default board.
                        If origionalcn.IndexOf("Board_") = 0 Then
                            If origionalcn = "Board_" & AddInApp.DefaultBoard.BoardName Then
                                status = status + vsCommandStatus.vsCommandStatusLatched
                            End If
                        End If

                        ' Library folder entries containing _VMP_ are hidden unless their
                        ' lower-cased name ends with the selected board's platform name. An empty
                        ' platform name shows all of them, and any exception leaves status as
                        ' already set.
                        If origionalcn.IndexOf("LibFolder_") = 0 Or origionalcn.IndexOf("LibFolderUser_") = 0 Then
                            Try
                                If origionalcn.IndexOf("_VMP_") > 0 Then
                                    Dim toolName As String = AddInApp.SketchEditor.SelectedBoard.get("vm.platformname.name")
                                    If toolName <> "" Then
                                        If Not origionalcn.ToLower.EndsWith(toolName) Then
                                            status = status + vsCommandStatus.vsCommandStatusInvisible
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        ' Listed commands never reach the sketch-dependent checks below.
                        Return
                    End If

                    'now doing solution item queries and setting the appropriate toolbar buttons on the standard toolbar
                    Dim IsaSketch As Boolean = False
                    ' The remaining commands depend on whether the current project is a sketch.
                    IsaSketch = AddInApp.IsSketchProject
                    notSelectedSketchCommand = Not IsaSketch

                    ' The debug tool is enabled only when a sketch is selected, its board defines
                    ' a non-empty debug.tool, and the debug tool is enabled. Otherwise it is
                    ' supported but invisible.
                    If commandName = AddInApp.ApplicationRootClass & "SketchLaunchDebugTool" Then
                        Dim canDebug As Boolean = False
                        If notSelectedSketchCommand = False Then
                            If Not String.IsNullOrEmpty(AddInApp.SketchEditor.SelectedBoard.get("debug.tool")) Then
                                canDebug = True
                            End If
                        End If
                        If canDebug And AddInApp.DebugToolEnabled Then
                            status = vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported
                        Else
                            status = vsCommandStatus.vsCommandStatusInvisible Or vsCommandStatus.vsCommandStatusSupported
                        End If
                        Return
                    ElseIf commandName = AddInApp.ApplicationRootClass & "SketchUploadWwwFiles" Then
                        If notSelectedSketchCommand = False Then
                            Try
                                If AddInApp.DefaultBoard.get("upload.via_ssh").Equals("true") Then
                                    status = vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported
                                Else
                                    status = vsCommandStatus.vsCommandStatusInvisible Or vsCommandStatus.vsCommandStatusSupported
                                End If
                                Return
                            Catch ex As Exception
                                status = vsCommandStatus.vsCommandStatusInvisible Or vsCommandStatus.vsCommandStatusSupported
                                Return
                            End Try
                        Else
                            status = vsCommandStatus.vsCommandStatusInvisible Or vsCommandStatus.vsCommandStatusSupported
                            Return
                        End If
                    ElseIf commandName = AddInApp.ApplicationRootClass & "SketchUploadLastBuild" Then
                        If notSelectedSketchCommand = False Then
                            status = vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported
                        Else
                            status = vsCommandStatus.vsCommandStatusInvisible Or vsCommandStatus.vsCommandStatusSupported
                        End If
                        Return
                    ElseIf commandName.IndexOf(AddInApp.ApplicationRootClass & "StandardAddItem") = 0 Then
                        If notSelectedSketchCommand = False Then
                            Dim uihitem As UIHierarchyItem = AddInApp.GetSelectedSolutionExplorerItem
                            Dim theProject As Microsoft.VisualStudio.VCProjectEngine.VCProject = Nothing
                            Dim theVCprojectitem As Microsoft.VisualStudio.VCProjectEngine.VCProjectItem = Nothing
                            Try
                                theProject = CType(uihitem.Object.Object, Microsoft.VisualStudio.VCProjectEngine.VCProject)
                            Catch
                            End Try
                            Try
                                theVCprojectitem = CType(uihitem.Object.Object, Microsoft.VisualStudio.VCProjectEngine.VCProjectItem)
                            Catch
                            End Try
                            If theProject Is Nothing And theVCprojectitem Is Nothing Then notSelectedSketchCommand = True
                        End If
                        If notSelectedSketchCommand = False Then
                            status = vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported
                        Else
                            status = vsCommandStatus.vsCommandStatusInvisible Or vsCommandStatus.vsCommandStatusSupported
                        End If
                        Return
                    Else
                        ' Other prefixed commands are enabled only for sketch projects. Otherwise
                        ' status keeps the value the host supplied.
                        If IsaSketch Then
                            status = vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported
                        End If
                    End If

                End If
            Else
                status = vsCommandStatus.vsCommandStatusUnsupported
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True on roughly a quarter of calls, but never twice in a row. Example: a draw of 0.1
    ''' sets rNagged and returns True, and the next call resets it and returns False without
    ''' drawing. A True StopTryingToSellMeStuff setting always returns False; if the settings cannot
    ''' be read, the random path runs anyway.
    ''' </summary>
    Public Shared Function RandomCanDo() As Boolean
        Try
            If AddInApp.AppSettings.StopTryingToSellMeStuff Then Return False
        Catch ex As Exception
        End Try
        If rNagged Then
            rNagged = False
            Return rNagged
        End If

        If rNag.NextDouble < 0.25 Then
            rNagged = True
        End If
        Return rNagged
    End Function

    ''' <summary>
    ''' Combo commands whose name contains _1 get their item list written to varOut. The base combo
    ''' command either receives the chosen text in varIn or, with both arguments Nothing, is asked
    ''' for the current text in varOut. Any other command is executed.
    ''' </summary>
    Public Sub Exec(ByVal commandName As String, ByVal executeOption As EnvDTE.vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements EnvDTE.IDTCommandTarget.Exec
        ' Starts False so that execute options other than DoDefault are reported as not handled.
        handled = False
        Try
            If (executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault) Then
                ' Set before the AddInApp checks, so an early return still reports the command as
                ' handled.
                handled = True
                If AddInApp Is Nothing Then Return
                If Not AddInApp.UIIsSet Then Return
                If commandName.IndexOf(AddInApp.ApplicationRootClass) = 0 Then
                    ' The recent-projects list request gets a fixed three-path array. A chosen
                    ' entry is only shown in a message box.
                    If commandName.IndexOf("RecentArduinoProjectsMRU") > -1 Then
                        Dim NoAdds As String() = {"c:\file1.txt", "c:\file2.txt", "c:\file3.txt"}
                        If commandName.IndexOf("_1") > -1 Then
                            varOut = NoAdds
                        Else
                            If varIn IsNot Nothing Then
                                Dim myValue As String = CType(varIn, String)
                                MsgBox(myValue)
                            End If
                        End If
                        Return
                    ElseIf commandName.IndexOf("MicroAppsComboBox") > -1 Then
                        'hackery
                        If processing.app.SketchBase.HasMcuApps Then
                            If commandName.IndexOf("_1") > -1 Then
                                ' With an invalid configuration the list holds only the sentinel,
                                ' so the dialog is the only choice offered.
                                If AddInApp.VMConfigIsNotValid Then
                                    Dim ls As New List(Of String)
                                    ls.Add(CONFIG_MANAGER_LIST_TEXT)
                                    varOut = ls.ToArray
                                Else
                                    If AppNamesComboListData Is Nothing Then
                                        AppNamesComboListData = New List(Of String)
                                        For Each plat As processing.app.MCUApplication In processing.app.SketchBase.mcuApplications.InstalledApps.Values
                                            AppNamesComboListData.Add(plat.getCaption)
                                        Next
                                        AppNamesComboListData.Add(CONFIG_MANAGER_LIST_TEXT)
                                    End If
                                    varOut = AppNamesComboListData.ToArray
                                End If
                            Else
                                If varIn IsNot Nothing Then
                                    Try
                                        ' Choosing the sentinel opens the configuration dialog. A
                                        ' changed configuration flags AddInApp and raises a
                                        ' properties-changed call, and the combo text is reset to
                                        ' the current application's caption.
                                        If varIn = CONFIG_MANAGER_LIST_TEXT Then
                                            Dim dlgs As New AddinDialogs()
                                            dlgs.ConfigurePluginDialog()
                                            If dlgs.AppConfigHasChanged Then
                                                AddInApp.McuAppConfigChanged = True
                                                AddInApp.OnAddInPropertiesChanged(New AddInToolsOptions)
                                            End If
                                            If processing.app.SketchBase.CurrentMCUApplication IsNot Nothing Then
                                                varOut = processing.app.SketchBase.CurrentMCUApplication.getCaption
                                            End If
                                        Else
                                            ' Switching application turns the caption back into a
                                            ' name, stores it as the last application, clears the
                                            ' cached board names so the next list matches the new
                                            ' application, and selects its first board.
                                            processing.app.SketchBase.setCurrentMcuApp(processing.app.SketchBase.getAppNameFromCaption(CStr(varIn)))
                                            AddInApp.AppSettings.LastApplicationName = processing.app.SketchBase.CurrentMCUApplication.getName
                                            varOut = processing.app.SketchBase.CurrentMCUApplication.getCaption
                                            BoardNamesComboListData = Nothing
                                            'changing apps set the first board
                                            Dim b As processing.app.Board
                                            ' Index 0 assumes the new application has at least one
                                            ' board. Otherwise the exception is swallowed and the
                                            ' selection and platform-changed flag are skipped.
                                            b = processing.app.SketchBase.Boards.BoardsList(0)
                                            AddInApp.ExecCmdBoardSelected("Board_" & b.BoardName, False)
                                            AddInApp.SelectedPlatformChanged = True
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                                ' When both arguments are Nothing, the current application's
                                ' caption is returned. The invalid-configuration text is used only
                                ' when there is no current application.
                                If varIn Is Nothing And varOut Is Nothing Then
                                    If processing.app.SketchBase.CurrentMCUApplication IsNot Nothing Then
                                        varOut = processing.app.SketchBase.CurrentMCUApplication.getCaption
                                    ElseIf AddInApp.VMConfigIsNotValid Then
                                        varOut = "Fabrikam ?"
                                    End If
                                End If
                            End If
                        End If
                        Return
                    ElseIf commandName.IndexOf("ArduinoBoardsComboBox") > -1 Then
                        'hackery
                        If processing.app.SketchBase.Boards.BoardsList.Count = 0 Then Return
                        ' Reached only with at least one board, since an empty board list returns
                        ' early with handled already True.
                        If BoardNamesComboListData Is Nothing Then
                            BoardNamesComboListData = processing.app.SketchBase.BoardNames.ToArray
                        End If
                        If commandName.IndexOf("_1") > -1 Then
                            varOut = BoardNamesComboListData
                        Else
                            If varIn IsNot Nothing Then
                                Dim boardname As String = CType(varIn, String)
                                ' The chosen description is turned into a board by its position in
                                ' the cached names, which relies on both lists sharing the same
                                ' order.
                                Dim value As processing.app.Board = processing.app.SketchBase.Boards.BoardsList(Array.IndexOf(BoardNamesComboListData, boardname))
                                If value IsNot Nothing Then
                                    AddInApp.ExecCmdBoardSelected("Board_" & value.BoardName, False)
                                End If
                            End If
                        End If
                        ' The current text prefers AddInApp's default board over SketchBase's. It
                        ' is also copied into the combo tooltip so the full description is
                        ' visible.
                        If varIn Is Nothing And varOut Is Nothing Then
                            If AddInApp.DefaultBoard IsNot Nothing Then
                                varOut = AddInApp.DefaultBoard.BoardDesc
                            Else
                                varOut = processing.app.SketchBase.DefaultBoard.BoardDesc
                            End If

                            Try
                                'set the tooltip text
                                If AddInApp.VMicroToolBarBoardsCombo IsNot Nothing Then
                                    CType(AddInApp.VMicroToolBarBoardsCombo, Microsoft.VisualStudio.CommandBars._CommandBarComboBox).TooltipText = CType(varOut, String)
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        Return
                    ElseIf commandName.IndexOf("ArduinoSerialPortsComboBox") > -1 Then
                        ' The port list comes from discovery labels when a discovery manager is
                        ' available, from friendly names when that setting is on, and from raw
                        ' port names otherwise. An exception leaves varOut unset.
                        If commandName.IndexOf("_1") > -1 Then
                            Dim BoardIndex As Integer = -1
                            Try
                                If processing.app.SketchBase.discoveryManagerAvailable Then
                                    varOut = AddInApp.lastBoardPortLabels.ToArray
                                Else
                                    If AddInApp.AppSettings.ComFriendlyPortNames Then
                                        varOut = AddInSerial.PortListFriendlyNames.ToArray
                                    Else
                                        varOut = AddInSerial.SerialPorts
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            handled = True
                            Return
                        ElseIf varIn IsNot Nothing Then
                            Dim myValue As String = CType(varIn, String)

                            ' A chosen label or friendly name is turned back into its port name
                            ' through parallel lists at the same index. An unknown entry selects
                            ' nothing.
                            If processing.app.SketchBase.discoveryManagerAvailable Then
                                Dim BoardIndex As Integer = AddInApp.lastBoardPortLabels.IndexOf(CType(myValue, String))
                                If BoardIndex > -1 Then
                                    myValue = AddInApp.lastBoardPortNames(BoardIndex)
                                Else
                                    handled = True
                                    Return
                                End If
                            Else
                                If AddInApp.AppSettings.ComFriendlyPortNames Then
                                    Dim x As Integer = AddInSerial.PortListFriendlyNames.IndexOf(CType(myValue, String))
                                    If x > -1 Then
                                        myValue = AddInSerial.SerialPorts(x)
                                    Else
                                        handled = True
                                        Return
                                    End If
                                End If
                            End If
                            ' Dots become underscores, forming the same SerialPort_ name that
                            ' QueryStatus compares for the latch.
                            AddInApp.ExecCmdSerialPortSelected("SerialPort_" & myValue.Replace(".", "_"))
                        End If
                        ' For the current text, the tooltip is replaced only while it still reads
                        ' Serial Ports. It uses the discovery label of the selected port when that
                        ' port is in the last name list, and the port itself otherwise.
                        If varIn Is Nothing And varOut Is Nothing Then
                            If AddInApp.SelectedPort IsNot Nothing Then
                                varOut = AddInApp.SelectedPort
                                Try
                                    If AddInApp.VMicroToolBarPortsCombo IsNot Nothing AndAlso _
                                                        CType(AddInApp.VMicroToolBarPortsCombo, Microsoft.VisualStudio.CommandBars._CommandBarComboBox).TooltipText = ("Serial Ports") Then
                                        Dim lastIndex As Integer = Array.IndexOf(AddInApp.lastBoardPortNames, AddInApp.SelectedPort)
                                        If lastIndex > -1 Then
                                            CType(AddInApp.VMicroToolBarPortsCombo, Microsoft.VisualStudio.CommandBars._CommandBarComboBox).TooltipText = AddInApp.lastBoardPortLabels(lastIndex)
                                        Else
                                            CType(AddInApp.VMicroToolBarPortsCombo, Microsoft.VisualStudio.CommandBars._CommandBarComboBox).TooltipText = CType(varOut, String)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        handled = True
                        Return
                    End If
                    ' All other add-in commands go to AddInApp.ExecCmd. A result of -1 is reported
                    ' to the host as not handled.
                    AddInApp.traceMessage("ExecCommand: " & commandName)
                    Dim i As Integer = AddInApp.ExecCmd(commandName)
                    If i = -1 Then
                        handled = False
                    Else
                        handled = True
                    End If
                    Return
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>
''' Decrypts a licence file in the application directory using an RSA key from the key container
''' named by appProgName, and parses the result as XML. The XML's root attributes supply MachineName
''' and SerialNumber. HasValidLicence becomes True only when the stored machine name equals the
''' current computer's name. A missing file leaves both flags False, and any read, decrypt or parse
''' error sets InValidLicence with a message.
''' </summary>
Friend Class SysAppSettingsLoader

    Private licenceConfigFileName As String

    ''' <summary>
    ''' These debugging fields keep their initial values, since the constructor never assigns them.
    ''' </summary>
    Friend CanDebug As Boolean = False
    Friend DebugIsTrial As Boolean = True
    Friend DebugTrialEnd As Date

    Friend Sub New(ByVal _vmApp As AddInApp, ByVal appProgName As String)
        licenceConfigFileName = My.Application.Info.DirectoryPath & "\" & "Visual.Micro.Visual.Studio.Licx"
        Dim s As Security.Cryptography.RSACryptoServiceProvider
        Dim _boxKeysFile As System.IO.FileInfo
        Dim encryptedData As String
        Dim _key As String
        s = KeyStorage.GetKeyFromContainer(appProgName, True)
        _boxKeysFile = New System.IO.FileInfo(Me.licenceConfigFileName)
        If _boxKeysFile.Exists Then
            Try
                encryptedData = System.IO.File.ReadAllText(licenceConfigFileName)
                ' The container key's full XML, including its private parameters, is passed to
                ' KeyCryption as the decryption key.
                _key = KeyCryption.DecryptString(s.ToXmlString(True), encryptedData)
                _XmlDoc = New System.Xml.XmlDocument()
                ' With no resolver, LoadXml does not fetch external DTDs or entities referenced in
                ' the decrypted text.
                _XmlDoc.XmlResolver = Nothing
                _XmlDoc.LoadXml(_key)
                ' MachineName reads a root attribute of the document just loaded. A mismatch
                ' leaves both flags False, which is different from the decrypt-failure state.
                If MachineName = System.Environment.MachineName Then
                    HasValidLicence = True
                    InValidLicence = False
                End If
            Catch ex As Exception
                LoaderErrMsg = "Fabrikam: Please re-register this product"
                InValidLicence = True
            End Try
        End If

    End Sub

    Private _XmlDoc As XmlDocument
    Friend LoaderErrMsg As String = ""
    Friend HasValidLicence As Boolean = False
    Friend InValidLicence As Boolean = False

    ''' <summary>
    ''' The whole decrypted document as text, or empty if nothing was loaded.
    ''' </summary>
    Private ReadOnly Property SysXml() As String
        Get
            Return If(_XmlDoc IsNot Nothing, _XmlDoc.OuterXml, "")
        End Get
    End Property

    ''' <summary>
    ''' Reads or writes an attribute on the root element. With no document, reads return empty and
    ''' writes do nothing, and the setter changes only the in-memory document.
    ''' </summary>
    Private Property SysProperty(ByVal propName As String) As String
        Get
            Return If(_XmlDoc IsNot Nothing, XmlHelper.GetAttribute(_XmlDoc.DocumentElement, propName), "")
        End Get
        Set(ByVal value As String)
            If _XmlDoc IsNot Nothing Then
                XmlHelper.SetAttribute(_XmlDoc.DocumentElement, propName, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared without As, so this property, like SerialNumber, returns Object holding the
    ''' attribute string.
    ''' </summary>
    Friend ReadOnly Property MachineName
        Get
            Return SysProperty("MachineName")
        End Get
    End Property
    Friend ReadOnly Property SerialNumber
        Get
            Return SysProperty("SerialNumber")
        End Get
    End Property
End Class
