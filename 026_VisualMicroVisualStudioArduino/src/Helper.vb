' Connects a sketch-building add-in to Visual Studio through the DTE add-in and command-target
' interfaces, and passes its menu, toolbar and combo-box commands to one shared AddInApp object.
' OnConnection creates that object once per process, and both it and OnStartupComplete can start
' the add-in through AddinKickOff. QueryStatus decides whether each command is shown, enabled or
' checked, based on settings, the selected board, port and programmer, and the active project.
' Exec fills the board, port, board-option and application combo boxes, applies the user's picks,
' and hands every other command to AddInApp.ExecCmd. The shared list caches and the IsShuttingDown
' flag link these calls: changing the application clears the board list cache, and shutdown stops
' QueryStatus from doing any more work.
Imports System
Imports Microsoft.VisualStudio.CommandBars
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Extensibility
Imports EnvDTE
Imports EnvDTE80
Imports processing.app
Imports System.IO

Partial Public Class Helper
   Implements IDTExtensibility2
   Implements IDTCommandTarget

   ''' <summary>
   ''' Shared, so every Helper instance in the process sees the same value.
   ''' </summary>
   Public Shared VSPackage As Object
   ''' <summary>
   ''' Extra last entry in the application combo box. Picking it opens the configuration dialog
   ''' instead of switching applications. It is also the only entry listed while the configuration
   ''' is not valid.
   ''' </summary>
   Private Const CONFIG_MANAGER_LIST_TEXT As String = "<Configuration Manager>"
   Private _applicationObject As DTE2
   Private _addInInstance As AddIn
   Private commandEvents As EnvDTE.CommandEvents

   ''' <summary>
   ''' Shared across instances, so a second OnConnection in the same process reuses the object that
   ''' already exists instead of creating a new one.
   ''' </summary>
   Public Shared AddInApp As AddInApp
   Private IsSetup As Boolean = False


   Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

   End Sub

   ''' <summary>
   ''' Sets up the shared AddInApp and then does the mode-specific work. The UISetup mode creates
   ''' the permanent command bar items, and the AfterStartup mode starts the add-in straight away.
   ''' Any error that escapes the inner handlers is shown to the user in a message box rather than
   ''' passed back to Visual Studio.
   ''' </summary>
   Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
      _addInInstance = DirectCast(addInInst, AddIn)
      _applicationObject = DirectCast(_addInInstance.DTE, DTE2)
      ' Sets the variable for this process, so child tool processes inherit it and do not print
      ' DOS-path warnings.
      Environment.SetEnvironmentVariable("CYGWIN", "nodosfilewarning")
      ' Records the working directory from the first connection only; later connections keep the
      ' first value.
      If VSStartUpPath = "" Then VSStartUpPath = System.IO.Directory.GetCurrentDirectory()

      Try
         ' Creation happens once per process. If the constructor throws, the user is told and the
         ' method returns before any mode-specific step runs, so no command bar items are created.
         If AddInApp Is Nothing Then
            Try
               AddInApp = New AddInApp(_applicationObject, _addInInstance)
            Catch ex As Exception
               MsgBox("There was an error create an instance of the Arduino addin. Please report this to http://www.sketchaddin.example" & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly)
               Return
            End Try

            If AddInApp IsNot Nothing Then
               ' The parent window is set before InitVS, so that dialogs opened during start-up
               ' have AddInApp as their owner.
               processing.app.SketchBase.ParentWin32window = AddInApp
               AddInApp.TraceWrite("Application", "Begin", False)
               AddInApp.InitVS()
               AddInApp.TraceWrite("Status", "Application - Extenders Created", False)
               Try
                  ' Registers Visual Studio's default editors for the two sketch file extensions.
                  ' A failure here is only traced and does not stop the connection.
                  LibShared.LazyInstaller.AddDefaultEditorsVS(_applicationObject.Version, "ino")
                  LibShared.LazyInstaller.AddDefaultEditorsVS(_applicationObject.Version, "pde")
               Catch ex As Exception
                  AddInApp.TraceWrite("Status", "Application - VS Config Helpers Complete", False)
               End Try
            End If
         End If

         If connectMode = Extensibility.ext_ConnectMode.ext_cm_UISetup Then
            Try : AddInApp.TraceWrite("Mode", "UISetup", False) : Catch ex As Exception : End Try
            ' Each UISetup step has its own handler, so a failure creating the command bar items
            ' still lets InstallDTE run.
            Try : AddInApp.CreateCommandBarItemsPerm() : Catch ex As Exception : AddInApp.TraceWrite("Error", "CreateCommandBarItemsPerm " & ex.ToString, False) : End Try
            Try : AddInShared.InstallDTE(_applicationObject) : Catch ex As Exception : AddInApp.TraceWrite("Error", "InstallDTE - Failed " & ex.ToString, False) : End Try
         End If
         ' When the add-in is loaded after Visual Studio has already started, OnStartupComplete is
         ' not raised, so the add-in is started from here instead.
         If connectMode = Extensibility.ext_ConnectMode.ext_cm_AfterStartup Then
            Try : AddInApp.TraceWrite("Mode", "AfterStartup", False) : Catch ex As Exception : End Try
            Try : AddinKickOff() : Catch ex As Exception : AddInApp.TraceWrite("Error", "KickOff - Failed " & ex.ToString, False) : End Try
         End If
      Catch ex As Exception
         MsgBox("There was an error loading the Arduino addin. Please report this to http://www.sketchaddin.example" & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly)
      End Try
   End Sub

   Public Shared McuApiLoaded As Boolean = False

   ''' <summary>
   ''' Starts the add-in when it was loaded together with Visual Studio. Errors are traced only if
   ''' AddInApp was created.
   ''' </summary>
   Public Sub OnStartupComplete(ByRef custom As Array) Implements IDTExtensibility2.OnStartupComplete
      Try
         AddinKickOff()
      Catch ex As Exception
         If AddInApp IsNot Nothing Then AddInApp.TraceWrite("Error", "KickOff - Failed " & ex.ToString, False)
      End Try
   End Sub

   Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
      If AddInApp Is Nothing Then Return
      ' Set first, so that QueryStatus calls arriving during shutdown return at once without
      ' touching add-in state.
      AddInApp.IsShuttingDown = True
      Try
         AddInApp.OnBeginShutdown()
         ' Yields to the UI and then waits half a second so pending work can finish. Any error
         ' during shutdown is ignored.
         AddInApp.UIYield()
         System.Threading.Thread.Sleep(500)
      Catch ex As Exception
      End Try
   End Sub
   Private Shared rNag As New Random
   Private Shared rNagged As Boolean = False
   ''' <summary>
   ''' Never returns true twice in a row. After a true result, the next call resets the flag and
   ''' returns false. Otherwise each call returns true with a 0.35 chance. For example, the draws
   ''' 0.2, 0.1 and 0.5 give true, then false (the flag is reset and the draw is skipped), then
   ''' false.
   ''' </summary>
   Public Shared Function RandomCanDo() As Boolean
      If rNagged Then
         rNagged = False
         Return rNagged
      End If

      If rNag.NextDouble < 0.35F Then
         rNagged = True
      End If
      Return rNagged
   End Function

   ''' <summary>
   ''' Reports each command's state to Visual Studio as bit flags. Supported plus Enabled (1+2)
   ''' shows an active item, Supported alone shows it greyed out, adding Latched (4) shows it
   ''' checked, and Invisible (16) hides it. Every early return that happens before status is
   ''' assigned leaves the value Visual Studio passed in unchanged. Exceptions are swallowed, so a
   ''' failing lookup also leaves that value unchanged.
   ''' </summary>
   Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As EnvDTE.vsCommandStatusTextWanted, ByRef status As EnvDTE.vsCommandStatus, ByRef commandText As Object) Implements EnvDTE.IDTCommandTarget.QueryStatus
      Try
         ' Removes the add-in's command prefix, so the checks below compare short names such as
         ' SerialPort_COM3.
         Dim command As String = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")
         If AddInApp Is Nothing Then Return
         If AddInApp.IsShuttingDown Then Return

         ' These commands stay usable even while the UI is not set up yet or the configuration is
         ' invalid, so the user can always reach setup, help and reset.
         Dim alwayEnabledCommands As New List(Of String)(New String() _
            {
               "ToolsConfigurationManager",
               "PlatformExplorer", "ToolsPlatformExplorer", "ToolsResetUI",
               "ToolsVisualMicroHome", "ToolsVisualMicroHelp", "VisualMicroHome", "VisualMicroHelp"
            }
         )
         If alwayEnabledCommands.IndexOf(command) > -1 Then
            status = vsCommandStatus.vsCommandStatusEnabled + vsCommandStatus.vsCommandStatusSupported
            Return
         End If

         ' The upgrade item is hidden once the debug tool is enabled and shown otherwise. This
         ' check runs before the UIIsSet check, so it works during start-up too.
         If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.ToolsBUYUpgrade" Then
            If AddInApp.DebugToolEnabled Then
               status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
            Else
               status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
            End If
            Return
         End If

         If AddInApp.UIIsSet = False Then
            Return
         End If

         ' Visual Studio is only given state flags here. Any request that wants name or status
         ' text marks the command Unsupported.
         If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
            If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") = 0 Then
               ' While the configuration is invalid, every prefixed command except the application
               ' combo box is hidden. That combo box stays visible because it offers the
               ' configuration manager entry.
               If commandName.IndexOf("MicroAppsComboBox") = -1 Then
                  If AddInApp.VMConfigIsNotValid Then
                     status = vsCommandStatus.vsCommandStatusInvisible
                     Return
                  End If
               End If

               Dim BaseCommand As String = command
               ' Keeps only the text before the first underscore, so dynamic items map to their
               ' family name: Board_uno becomes Board, and ArduinoSerialPortsComboBox_1 becomes
               ' ArduinoSerialPortsComboBox.
               If BaseCommand.IndexOf("_") > -1 Then BaseCommand = BaseCommand.Substring(0, BaseCommand.IndexOf("_"))

               Dim WorksOnAllProjects As Boolean = False

               ' The array holds 39 names, so the range 0 To 38 matches every listed family and
               ' only an unlisted name (index -1) reaches Case Else. Members of the range start as
               ' Supported plus Enabled, and the checks below then narrow that.
               Select Case Array.IndexOf(New String() _
                  {"BoardOption", "ToolsVerboseMessages", "ToolsCompilerWarnings", "ToolsTutorialMode", "ToolsDefaultDebugBreakPause",
                     "RecentArduinoProjectsMRU", "ArduinoSerialPortsComboBox", "ArduinoBoardsComboBox", "SerialPort", "LibFolder",
                     "LibFolderUser", "OtherSerialPort", "Board", "ToolsProgrammer", "ToolsSetUploadUsingProgrammer", "ToolsSerialMonitor",
                     "ToolsSerialMonitor2", "ToolsBurnBootloader", "ToolsPlatformExplorer", "SerialMonitor", "PlatformExplorer", "ToolsResetUI",
                     "ToolsReloadCurrentCore", "SolutionNewArduinoSketch", "SolutionOpenArduinoSketch", "SolutionAddExistingArduinoSketch",
                     "FileAddNewArduinoSketch", "FileAddExistingArduinoSketch", "StandardNewArduinoSketch", "MicroAppsComboBox",
                     "ToolsBUYUpgrade", "ToolsConfigurationManager", "ToolsAlwaysUseDebugger", "ToolsActiveDebugState", "ToolsAutHideBoardsBarUI",
                     "ToolsAutHideSerialBarUI", "StandardAddItemLibsMenu", "StandardAddItemLibsMenuArduino", "StandardAddItemLibsMenuUser"},
                  BaseCommand)

                  Case 0 To 38
                     status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                     If command = "MicroAppsComboBox" Then
                        Dim DebugToolInstalled As Boolean = AddInApp.DebugToolEnabled
                     End If

                     ' The library menus are hidden while no project is selected in the solution.
                     ' This branch always returns, so none of the later checks apply to them.
                     If command = "StandardAddItemLibsMenu" Or command = "StandardAddItemLibsMenuArduino" Or command = "StandardAddItemLibsMenuUser" Then
                        Try
                           If _applicationObject.ActiveSolutionProjects.Length = 0 Then
                              status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                           Else
                              status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                           End If
                        Catch ex As Exception
                        End Try
                        Return
                     End If

                     ' With no port selected, the serial monitor stays visible but is greyed out
                     ' (status 1).
                     If command = "ToolsSerialMonitor" Or command = "ToolsSerialMonitor2" Then
                        If AddInApp.SelectedPort = "" Then
                           status = vsCommandStatus.vsCommandStatusSupported
                        End If
                     End If

                     If command = "ToolsSetUploadUsingProgrammer" Then
                        If AddInApp.AppSettings.ProgrammerUploadUsing Then
                           status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                     End If
                     If command = "ToolsAutHideBoardsBarUI" Then
                        If AddInApp.AppSettings.AutoHideBoardsBar Then status = status + vsCommandStatus.vsCommandStatusLatched
                        ' This assignment runs after the latch is added, so without the debug tool
                        ' the item is greyed out and unchecked no matter what the setting is.
                        If Not AddInApp.DebugToolEnabled Then status = vsCommandStatus.vsCommandStatusSupported
                     End If
                     If command = "ToolsAutHideSerialBarUI" Then
                        If AddInApp.AppSettings.AutoHideSerialBar Then status = status + vsCommandStatus.vsCommandStatusLatched
                        If Not AddInApp.DebugToolEnabled Then status = vsCommandStatus.vsCommandStatusSupported
                     End If

                     ' Checks the programmer item whose suffix equals the selected programmer
                     ' name, so exactly that one entry shows a tick.
                     If command.IndexOf("ToolsProgrammer_") = 0 Then
                        If command = "ToolsProgrammer_" & AddInApp.SelectedProgrammerName Then
                           status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                     End If


                     If command = "ToolsAlwaysUseDebugger" Then
                        If AddInApp.DebugToolEnabled Then
                           If AddInApp.AppSettings.DebuggerAutoEnable Then status = status + vsCommandStatus.vsCommandStatusLatched
                        Else
                           status = vsCommandStatus.vsCommandStatusSupported
                        End If
                     End If
                     If command = "ToolsDefaultDebugBreakPause" Then
                        If AddInApp.DebugToolEnabled Then
                           ' Latched shows the inverse of the setting: the item is checked when
                           ' MicroDebugDefaultBreakPause is false.
                           If AddInApp.AppSettings.MicroDebugDefaultBreakPause = False Then status = status + vsCommandStatus.vsCommandStatusLatched
                        Else
                           status = vsCommandStatus.vsCommandStatusSupported
                        End If
                     End If
                     If (command = "ToolsVerboseMessages") Then
                        If AddInApp.AppSettings.CompilerVerbose Then status = status + vsCommandStatus.vsCommandStatusLatched
                     End If
                     If (command = "ToolsCompilerWarnings") Then
                        If AddInApp.AppSettings.CompilerVerboseWarnings Then status = status + vsCommandStatus.vsCommandStatusLatched
                        If Not AddInApp.DebugToolEnabled Then status = vsCommandStatus.vsCommandStatusSupported
                     End If

                     ' Shown and enabled while either the add-in's debug listener reports debug
                     ' mode or the Visual Studio debugger is outside design mode, and hidden
                     ' otherwise. The toolbar button is also enabled directly at that point. This
                     ' branch always returns, so the checks after it are skipped.
                     If (command = "ToolsActiveDebugState") Then
                        If AddInApp.ActiveDebugListener IsNot Nothing Then
                           Try
                              If AddInApp.ActiveDebugListener.InDebugMode Or _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                                 status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                                 If AddInApp.BtnDebugActiveState IsNot Nothing Then
                                    Try : AddInApp.BtnDebugActiveState.Enabled = True : Catch ex As Exception : End Try
                                 End If
                              Else
                                 status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                              End If
                              Return
                           Catch ex As Exception
                              status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                              Return
                           End Try
                        Else
                           If _applicationObject.Debugger.CurrentMode <> EnvDTE.dbgDebugMode.dbgDesignMode Then
                              status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                              If AddInApp.BtnDebugActiveState IsNot Nothing Then
                                 Try : AddInApp.BtnDebugActiveState.Enabled = True : Catch ex As Exception : End Try
                              End If
                           Else
                              status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                           End If
                           Return
                        End If
                        Return
                     End If
                     If (command = "ToolsTutorialMode") Then
                        If AddInApp.AppSettings.MicroTutorialMode Then status = status + vsCommandStatus.vsCommandStatusLatched
                     End If
                     ' Port names are compared with dots turned into underscores. This is the same
                     ' form Exec builds for SerialPort_ commands. For example, port.local matches
                     ' SerialPort_port_local.
                     If command.IndexOf("SerialPort_") = 0 Then
                        If command = "SerialPort_" & AddInApp.SelectedPort.Replace(".", "_") Then
                           status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                     End If

                     ' The board item is checked when its suffix equals the macro-friendly form of
                     ' the default board's name.
                     If command.IndexOf("Board_") = 0 Then
                        If command = "Board_" & AddInApp.MakeMacroFriendlyBoardName(AddInApp.DefaultBoard.BoardName) Then
                           status = status + vsCommandStatus.vsCommandStatusLatched
                        End If
                     End If

                     ' Turns the option suffix back into the original menu name. It marks the item
                     ' Unsupported when the selected board's platform custom menus have no such
                     ' key. If the board has no platform or no custom menus, the item keeps
                     ' Supported plus Enabled.
                     If command.IndexOf("BoardOption_") = 0 Then
                        Dim ValueList As Dictionary(Of String, String) = Nothing
                        Dim dbg As Object = command.Replace("BoardOption_", "")
                        Dim _board As Board = AddInApp.SketchEditor.SelectedBoard
                        If _board.TargetPlatform IsNot Nothing AndAlso _board.TargetPlatform.CustomMenus IsNot Nothing Then
                           ValueList = _board.TargetPlatform.CustomMenus.getValues()
                           Dim xm As String = AddInApp.RevertMacroFriendlyBoardName(dbg)
                           If Not ValueList.ContainsKey(xm) Then
                              status = vsCommandStatus.vsCommandStatusUnsupported
                              Return
                           End If
                        End If
                        Return
                     End If

                     If command.IndexOf("LibFolder_") = 0 Or command.IndexOf("LibFolderUser_") = 0 Then
                        Try
                           If _applicationObject.ActiveSolutionProjects.Length = 0 Then
                              ' Adding 16 hides the library folder items while no project is
                              ' selected. The platform check below can still run after that.
                              status = status + vsCommandStatus.vsCommandStatusInvisible
                           End If

                           ' Names containing _VMP_ belong to one platform. They are hidden unless
                           ' the lower-cased command name ends with the selected board's
                           ' vm.platformname.name value, or with the default board's value when
                           ' there is no sketch editor. An empty value leaves them visible.
                           If command.IndexOf("_VMP_") > 0 Then
                              Dim nextguid As String = ""
                              If AddInApp.SketchEditor IsNot Nothing Then
                                 nextguid = AddInApp.SketchEditor.SelectedBoard.[get]("vm.platformname.name")
                              Else
                                 nextguid = AddInApp.DefaultBoard.[get]("vm.platformname.name")
                              End If
                              If nextguid <> "" Then
                                 If Not command.ToLower.EndsWith(nextguid) Then
                                    status = status Or vsCommandStatus.vsCommandStatusInvisible
                                 End If
                              End If
                           End If
                           Return
                        Catch ex As Exception
                        End Try
                     End If
                     Return

                  ' Commands not in the family list. Most of them depend on whether the active or
                  ' startup project is a sketch project. If that test throws, the project is
                  ' treated as not a sketch.
                  Case Else ' not matched
                     Dim IsSketch As Boolean = False
                     Dim SketchProject As EnvDTE.Project
                     Try
                        SketchProject = AddInApp.ActiveOrStartUpProject
                        IsSketch = AddInApp.IsSketchProject(AddInApp.ActiveOrStartUpProject)
                     Catch ex As Exception
                     End Try
                     Dim IsSketchProject = IsSketch


                     ' The debug tool launcher is shown only for a sketch project whose selected
                     ' board defines debug.tool, and only while the debug tool is enabled.
                     If (commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchLaunchDebugTool") Then
                        Dim hasTool As Boolean = False
                        If IsSketchProject Then
                           If Not String.IsNullOrEmpty(AddInApp.SketchEditor.SelectedBoard.[get]("debug.tool")) Then
                              hasTool = True
                           End If
                        End If

                        If hasTool And AddInApp.DebugToolEnabled Then
                           status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                        Else
                           status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Return
                     End If

                     ' Uploading web files is offered only when the default board's upload.via_ssh
                     ' property equals "true". A missing property makes the Equals call throw, and
                     ' the item is then hidden.
                     If (commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadWwwFiles") Then
                        If IsSketchProject Then
                           Try
                              If AddInApp.DefaultBoard.[get]("upload.via_ssh").Equals("true") Then
                                 status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                                 If Not AddInApp.DebugToolEnabled Then status = vsCommandStatus.vsCommandStatusSupported
                              Else
                                 status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                              End If
                              Return
                           Catch ex As Exception
                              status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                              Return
                           End Try
                        Else
                           status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                           Return
                        End If
                     End If


                     If (commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.SketchUploadLastBuild") Then
                        If IsSketchProject Then
                           status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                           If Not AddInApp.DebugToolEnabled Then status = vsCommandStatus.vsCommandStatusSupported
                        Else
                           status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Return
                     End If

                     Try
                        ' Show-all-files and import-all-files are offered whenever a project is
                        ' selected, even if it is not a sketch, but they are greyed out without
                        ' the debug tool.
                        If _applicationObject.ActiveSolutionProjects.Length > 0 Then
                           If commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemShowAllFiles" Or commandName = "Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItemImportAllFiles" Then
                              status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                              If Not AddInApp.DebugToolEnabled Then status = vsCommandStatus.vsCommandStatusSupported
                              Return
                           End If
                        End If
                     Catch ex As Exception
                     End Try
                     ' Any other StandardAddItem command needs a sketch project and a Solution
                     ' Explorer selection whose object is a VC project or project item. The
                     ' library menu commands also start with this prefix, but they are in the list
                     ' above and never get here.
                     If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.StandardAddItem") = 0 Then
                        If IsSketchProject Then
                           Dim sver As UIHierarchyItem = AddInApp.GetSelectedSolutionExplorerItem
                           Dim vcproj As Microsoft.VisualStudio.VCProjectEngine.VCProject = Nothing
                           Dim prjItem As Microsoft.VisualStudio.VCProjectEngine.VCProjectItem = Nothing
                           Try : vcproj = CType(sver.Object.Object, Microsoft.VisualStudio.VCProjectEngine.VCProject)
                           Catch
                           End Try
                           Try : prjItem = CType(sver.Object.Object, Microsoft.VisualStudio.VCProjectEngine.VCProjectItem)
                           Catch
                           End Try
                           If vcproj Is Nothing And prjItem Is Nothing Then IsSketchProject = False

                        End If
                        If IsSketchProject Then
                           status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                        Else
                           status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusInvisible
                        End If
                        Return
                     End If


                     ' Any remaining command is enabled for sketch projects. For other projects
                     ' its status is left as Visual Studio passed it.
                     If IsSketch Then
                        status = vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusEnabled
                     End If

               End Select

            End If
         Else
            status = vsCommandStatus.vsCommandStatusUnsupported
         End If
         Return
      Catch ex As Exception
      End Try

   End Sub
   ''' <summary>
   ''' Runs a command. Combo boxes use a companion command ending in _1 that supplies the item list
   ''' through varOut. The main command receives the picked text in varIn, and a call with both
   ''' varIn and varOut empty asks for the text to display. Only DoDefault executions are processed.
   ''' Errors are swallowed, and the handled flag keeps whatever value it had at that point.
   ''' </summary>
   Public Sub Exec(ByVal commandName As String, ByVal executeOption As EnvDTE.vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements EnvDTE.IDTCommandTarget.Exec
      handled = False

      Try
         If (executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault) Then
            ' Set before the null and UI checks, so a call that returns early is still reported as
            ' handled.
            handled = True
            If AddInApp Is Nothing Then Return
            If AddInApp.UIIsSet = False Then Return

            If commandName.IndexOf("Visual.Micro.Visual.Studio.Arduino.Helper.") = 0 Then
               Dim uc As String = commandName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")

               ' The list request returns three fixed file paths. A pick only shows the chosen
               ' text in a message box.
               If commandName.IndexOf("RecentArduinoProjectsMRU") > -1 Then
                  Dim ele(2) As String
                  ele(0) = "c:\file1.txt"
                  ele(1) = "c:\file2.txt"
                  ele(2) = "c:\file3.txt"
                  If commandName.IndexOf("_1") > -1 Then
                     varOut = ele
                  Else
                     If Not varIn Is Nothing Then
                        Dim str As String = CType(varIn, String)
                        MsgBox(str)
                     End If
                  End If
                  Return
               End If

               ' The application combo box only responds while applications are available.
               ' Otherwise the call returns with nothing set in varOut.
               If commandName.IndexOf("MicroAppsComboBox") > -1 Then
                  If SketchBase.HasMcuApps Then
                     If commandName.IndexOf("_1") > -1 Then
                        ' return the list of current app names
                        If AddInApp.VMConfigIsNotValid Then
                           Dim apps As New List(Of String)
                           apps.Add(CONFIG_MANAGER_LIST_TEXT)
                           varOut = apps.ToArray
                        Else
                           ' The caption list is built once and cached in the shared field, with
                           ' the configuration entry last. It is rebuilt only after something sets
                           ' the field back to Nothing.
                           If AppNamesComboListData Is Nothing Then
                              AppNamesComboListData = New List(Of String)
                              For Each app As processing.app.MCUApplication In SketchBase.mcuApplications.InstalledApps.Values
                                 AppNamesComboListData.Add(app.getCaption)
                              Next
                              AppNamesComboListData.Add(CONFIG_MANAGER_LIST_TEXT)
                           End If
                           varOut = AppNamesComboListData.ToArray
                        End If
                     Else
                        ' load the selected option
                        If Not varIn Is Nothing Then
                           Try
                              ' Picking the configuration entry opens the dialog. Only a changed
                              ' configuration marks the apps as changed and reapplies the add-in
                              ' properties. The combo box then shows the current application again
                              ' instead of the configuration entry.
                              If varIn = CONFIG_MANAGER_LIST_TEXT Then
                                 Dim config As New AddinDialogs
                                 config.ConfigurePluginDialog()
                                 If config.AppConfigHasChanged Then
                                    AddInApp.McuAppConfigChanged = True
                                    AddInApp.OnAddInPropertiesChanged(New AddInToolsOptions())
                                 End If
                                 If SketchBase.CurrentMCUApplication IsNot Nothing Then
                                    varOut = SketchBase.CurrentMCUApplication.getCaption
                                 End If
                              Else
                                 ' Saves the current board before switching applications, so the
                                 ' same board can be selected again under the new application.
                                 Dim BoardName As String = ""
                                 Dim BoardDesc As String = ""
                                 Try
                                    BoardName = AddInApp.SketchEditor.SelectedBoard.BoardName
                                    BoardDesc = AddInApp.SketchEditor.SelectedBoard.BoardDesc
                                 Catch ex As Exception
                                 End Try

                                 SketchBase.setCurrentMcuApp(SketchBase.getAppNameFromCaption(CType(varIn, String)))
                                 AddInApp.AppSettings.LastApplicationName = SketchBase.CurrentMCUApplication.getName
                                 varOut = SketchBase.CurrentMCUApplication.getCaption
                                 ' Clears the board list cache so that the next board combo
                                 ' request rebuilds it from the new application's boards.
                                 BoardNamesComboListData = Nothing
                                 Try
                                    If Not String.IsNullOrEmpty(BoardName) Then
                                       AddInApp.ExecCmdBoardSelected("Board_" & BoardName, False, BoardDesc)
                                    End If
                                 Catch ex As Exception
                                    ' If selecting the previous board fails, the first board of
                                    ' the new list is selected so that some board is always
                                    ' active.
                                    AddInApp.ExecCmdBoardSelected("Board_" & SketchBase.Boards.BoardsList(0).BoardName, False, "") ' always have a valid board selected
                                 End Try
                                 AddInApp.SelectedPlatformChanged = True
                              End If
                           Catch ex As Exception
                           End Try
                        End If
                        ' Answers the display-text request. It shows the current application's
                        ' caption, and when there is none, a setup prompt that depends on whether
                        ' the configuration is valid.
                        If varIn Is Nothing And varOut Is Nothing Then
                           If SketchBase.CurrentMCUApplication IsNot Nothing Then
                              varOut = SketchBase.CurrentMCUApplication.getCaption
                           Else
                              If AddInApp.VMConfigIsNotValid Then
                                 varOut = "Ide Setup"
                              Else
                                 varOut = "Setup Required"
                              End If

                           End If
                        End If

                     End If
                  End If
                  Return
               End If

               ' Each board custom menu has its own combo box named BoardOption_<menu>. The
               ' dictionary for the menu maps stored keys to display texts.
               If uc.IndexOf("BoardOption_") = 0 Then
                  Dim uk As Dictionary(Of String, String) = Nothing
                  Dim dbg As Object = uc.Replace("BoardOption_", "")

                  ' A list request strips the trailing _1 and returns the display texts. For
                  ' example, BoardOption_cpu_1 gives the menu cpu and returns its values.
                  If dbg.EndsWith("_1") Then
                     dbg = dbg.Substring(0, dbg.LastIndexOf("_1"))
                     varOut = CType(AddInApp.VMBoardOptionsCurrentMenuItems(dbg), Dictionary(Of String, String)).Values.ToArray()
                     Return
                  End If
                  If varIn Is Nothing And varOut Is Nothing Then
                     Dim defaultstring As String = CType(AddInApp.VMBoardOptionsCurrentMenuItems(dbg), Dictionary(Of String, String)).Values.First
                     If AddInApp.DefaultBoard IsNot Nothing Then
                        ' Looks up the stored key for this board and menu, passing the menu's
                        ' first key, and then maps that key to its display text.
                        Dim Version As String = AddInApp.AppSettings.BoardCustomMenuOptionGetValue(AddInApp.DefaultBoard, dbg, CType(AddInApp.VMBoardOptionsCurrentMenuItems(dbg), Dictionary(Of String, String)).Keys.First)
                        Version = AddInApp.VMBoardOptionsCurrentMenuItems(dbg).[get](Version)
                        varOut = Version
                     Else
                        varOut = CType(AddInApp.VMBoardOptionsCurrentMenuItems(dbg), Dictionary(Of String, String)).Values.First
                     End If
                  Else
                     If Not varIn Is Nothing Then
                        ' Maps the picked display text back to its key through the reverse map and
                        ' saves it for the default board. It also flags that IntelliSense for the
                        ' project must be refreshed.
                        Dim BoristName As String = AddInApp.VMBoardOptionsCurrentMenuItemsKeyValueMap(dbg).[get](CType(varIn, String))
                        AddInApp.AppSettings.BoardCustomMenuOptionSaveValue(AddInApp.DefaultBoard, dbg, BoristName)
                        AddInApp.ProjectIntelliRefreshRequired = True
                     End If
                  End If
                  Return
               End If


               If commandName.IndexOf("ArduinoBoardsComboBox") > -1 Then
                  ' With no boards loaded, only the display-text request gets an answer: a setup
                  ' hint, which is also copied into the toolbar tooltip.
                  If SketchBase.Boards.BoardsList.Count = 0 Then
                     If varIn Is Nothing And varOut Is Nothing Then
                        varOut = "0 boards. Please configure a valid ide location. See http://www.sketchaddin.example/page/User-Guide.aspx"
                        If AddInApp.TorveZaToolBarBoardsCombo.TooltipText <> varOut Then
                           AddInApp.TorveZaToolBarBoardsCombo.TooltipText = CType(varOut, String)
                        End If
                     End If
                     Return
                  End If
                  If BoardNamesComboListData Is Nothing Then
                     BoardNamesComboListData = SketchBase.BoardNames.ToArray()
                  End If

                  If commandName.IndexOf("_1") > -1 Then
                     ' return the list of current board names
                     varOut = BoardNamesComboListData
                  Else
                     ' load the selected option
                     If Not varIn Is Nothing Then
                        Dim portName As String = CType(varIn, String)
                        ' Uses the picked description's position in the cached name array as an
                        ' index into BoardsList. This relies on BoardNames and BoardsList being in
                        ' the same order.
                        Dim _board = SketchBase.Boards.BoardsList.Item(Array.IndexOf(BoardNamesComboListData, portName))
                        If _board IsNot Nothing Then
                           AddInApp.ExecCmdBoardSelected("Board_" & _board.BoardName, False, "")
                        End If
                     End If
                  End If

                  ' The display text is the add-in's default board description, or SketchBase's
                  ' default board when AddInApp has none. The tooltip follows that text.
                  If varIn Is Nothing And varOut Is Nothing Then
                     If AddInApp.DefaultBoard IsNot Nothing Then
                        varOut = AddInApp.DefaultBoard.BoardDesc
                     Else
                        varOut = SketchBase.DefaultBoard.BoardDesc
                     End If
                     Try
                        If AddInApp.TorveZaToolBarBoardsCombo IsNot Nothing Then AddInApp.TorveZaToolBarBoardsCombo.TooltipText = CType(varOut, String)
                     Catch ex As Exception
                     End Try
                  End If
                  Return
               End If
               If commandName.IndexOf("ArduinoSerialPortsComboBox") > -1 Then

                  If commandName.IndexOf("_1") > -1 Then
                     ' return the list of current port names
                     Dim lastSerialPort As Integer = -1

                     Try
                        ' When network discovery is available and allowed, the list holds
                        ' discovery labels. Otherwise it holds friendly COM names or raw port
                        ' names, depending on the settings.
                        If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                           varOut = AddInApp.lastBoardPortLabels.ToArray()
                        Else
                           If AddInApp.AppSettings.ComFriendlyPortNames Then
                              varOut = AddInSerial.PortListFriendlyNames.ToArray
                           Else
                              varOut = AddInSerial.SerialPorts
                           End If
                        End If
                     Catch ex As Exception
                     End Try
                  Else
                     ' load the selected port
                     If Not varIn Is Nothing Then
                        Dim portName As String = CType(varIn, String)
                        ' Labels and friendly names are turned back into real port names by their
                        ' position in the parallel list. A text that is not in the list is ignored
                        ' and the call returns as handled.
                        If SketchBase.discoveryManagerAvailable And AddInApp.AppSettings.AllowNetworkDiscovery Then
                           Dim idx = AddInApp.lastBoardPortLabels.IndexOf(portName)
                           If idx > -1 Then
                              portName = AddInApp.lastBoardPortNames(idx)
                           Else
                              ' possible string error
                              handled = True
                              Return
                           End If
                        Else
                           If AddInApp.AppSettings.ComFriendlyPortNames Then
                              Dim idx = AddInSerial.PortListFriendlyNames.IndexOf(portName)
                              If idx > -1 Then
                                 portName = AddInSerial.SerialPorts(idx)
                              Else
                                 ' possible string error
                                 handled = True
                                 Return
                              End If
                           End If
                        End If
                        ' Dots become underscores, the same form QueryStatus compares against for
                        ' SerialPort_ items.
                        AddInApp.ExecCmdSerialPortSelected("SerialPort_" & portName.Replace(".", "_"))
                     End If

                     If varIn Is Nothing And varOut Is Nothing Then
                        If AddInApp.SelectedPort IsNot Nothing Then
                           varOut = AddInApp.SelectedPort
                           Try
                              Try
                                 ' The tooltip is replaced only while it still reads "Serial
                                 ' Ports". It becomes the discovery label for the selected port if
                                 ' one exists, and otherwise the port name itself.
                                 If AddInApp.TorveZaToolBarPortsCombo IsNot Nothing AndAlso AddInApp.TorveZaToolBarPortsCombo.TooltipText = "Serial Ports" Then
                                    Dim idx = Array.IndexOf(AddInApp.lastBoardPortNames, AddInApp.SelectedPort)
                                    If idx > -1 Then
                                       AddInApp.TorveZaToolBarPortsCombo.TooltipText = AddInApp.lastBoardPortLabels(idx)
                                    Else
                                       AddInApp.TorveZaToolBarPortsCombo.TooltipText = CType(varOut, String)
                                    End If
                                 End If
                              Catch ex As Exception
                              End Try
                           Catch ex As Exception
                           End Try
                        End If
                     End If
                  End If
                  handled = True
                  Return
               End If
               ' Every other prefixed command goes to ExecCmd. A return value of -1 reports the
               ' command as not handled, so Visual Studio can pass it on.
               AddInApp.traceMessage("ExecCommand: " & commandName)
               Dim retVal As Integer = AddInApp.ExecCmd(commandName)
               If retVal = -1 Then handled = False Else handled = True

               Return

            End If

         End If
      Catch ex As Exception
      End Try
   End Sub

   ''' <summary>
   ''' Cached board descriptions for the board combo box. Exec clears the cache when the application
   ''' changes, and it is rebuilt on the next board combo request.
   ''' </summary>
   Friend Shared BoardNamesComboListData As String() = Nothing
   ''' <summary>
   ''' Cached application captions for the application combo box, with the configuration entry last.
   ''' </summary>
   Friend Shared AppNamesComboListData As List(Of String) = Nothing

   ''' <summary>
   ''' Filled from the process working directory on the first connection when it is still empty.
   ''' </summary>
   Public Shared VSStartUpPath As String = ""

   Public Sub New()
   End Sub

End Class
