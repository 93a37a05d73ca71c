' Links an Arduino board's variant sources into a Visual C++ solution and handles port and
' debugger choices. It does this by building a shared items project per package, platform, version
' and variant, and swapping it in as a project reference. It also handles serial-port menu
' commands, reading controls across threads and the debug-state toolbar button. Board debug
' options are merged into the board's preferences, using the project's chosen debugger type. The
' helpers that find and remove references share one suffix-matching rule, so reference names built
' elsewhere must end with the same AppSettings suffixes to be found again.
Imports System.IO.Ports
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Threading
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports Visual.Micro.AddInToolsExtenderNs
Imports Visual.Micro.Debugger
Imports Visual.Micro.Debugger.Data
Imports Visual.Micro.Debugger.UI
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.VisualMicro
Imports Visual.Micro.Processing.Sketch.GCC
Imports Visual.Micro.Utils
Imports Visual.Micro.Visual.Studio.Arduino.AddInUITemplatesNs
Imports Visual.Micro.Visual.Studio.Arduino.RomBlasterNs
Imports Visual.Micro.Visual.Studio.Arduino.SetupHardware
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.MicroProjectAPI
Imports Visual.Micro.Visual.Studio.Arduino.VMLogger.Client

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window

    ''' <summary>
    ''' Read by DoChangeDebugState, which acts only while this listener reports InDebugMode.
    ''' </summary>
    Friend ActiveDebugListener As DebugListener
    Private _SerialViewerUserControl As SerialViewer
    Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"
    ''' <summary>
    ''' Holds the last port button matched in ArduinoSerialPortMenu by ExecCmdSerialPortSelected.
    ''' </summary>
    Private SelectedPortButton As CommandBarButton
    ''' <summary>
    ''' While this menu is Nothing, ExecCmdSerialPortSelected skips the button lookup but still
    ''' applies the port.
    ''' </summary>
    Private ArduinoSerialPortMenu As CommandBarPopup
    ''' <summary>
    ''' While this menu is Nothing, ExecCmdOtherSerialPortSelected does nothing at all.
    ''' </summary>
    Private ArduinoOtherSerialPortMenu As CommandBarPopup


    ''' <summary>
    ''' Creates or reuses the shared variant project, references it from oProject, and then fills a
    ''' "variants" virtual folder inside the shared project. It returns early, without changes, when
    ''' the board has no variant or when an override variant reference already exists.
    ''' </summary>
    Friend Sub AddBoardCoreVariantToProject(ByVal oProject As Object, ByVal oBoard As Board, Optional ByVal forceShowExtraFiles As Boolean = False, Optional ByVal nickName As String = "_micro-api-readonly", Optional ByVal linkFiles As Boolean = True, Optional ByVal incLibFolder As Boolean = True)
        If oBoard Is Nothing OrElse Not oBoard.HasVariant Then Exit Sub
        If oProject Is Nothing Then Exit Sub
        If oBoard Is Nothing Then Exit Sub

        Dim psSourceRootFolder As String = oBoard.CoreFolder
        Dim VariantFolder As String = oBoard.CoreFolder

        Dim VariantName As String = ""

        If Not String.IsNullOrEmpty(oBoard.boardVariantFullPath) Then
            ' VariantName is the last folder name of the variant path and stays empty when no path
            ' is set, giving a name segment of "" in the shared project name.
            VariantName = New DirectoryInfo(oBoard.boardVariantFullPath).Name
        End If

        Dim createReadOnlyProject As Boolean = True
        Dim fiProjectFile As FileInfo = New FileInfo(oProject.FullName)
        Dim dirRootPath As String = fiProjectFile.DirectoryName
        Dim sharedProjectFolderName = AppSettings.ReadonlyPlatformProjectsFolderName & "\" & oBoard.TargetPlatform.Name
        ' The name is package.platform.version.variant followed by the variant suffix, so a board
        ' with a different version or variant gets its own shared project.
        Dim sharedProjectName = oBoard.TargetPackage.Name & "." & oBoard.TargetPlatform.Name & "." & oBoard.[get]("version") & "." & VariantName & AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix
        Dim sharedProject = PlatformProjectHelper.CreateSharedProjectForPlatform(oBoard, sharedProjectFolderName + "\variants", oBoard.boardVariantFullPath, Nothing, True, sharedProjectName)

        ' A reference ending in the override suffix wins over the generated one, so nothing is
        ' replaced.
        If VCProjectReferencesLabelNameAlreadyExists(oProject, AppSettings.OverridePlatformVariantProjectNameSuffix) Then Exit Sub

        Dim sharedDTEProject As EnvDTE.Project = Nothing
        Dim linkException = False
        Try
            ' Adding to the solution folder can throw, for example when the project is already
            ' loaded; the flag lets the reference be rewired before the method stops.
            sharedDTEProject = SolutionFolderHelper.SolutionFolderGetOrCreateAsSolutionFolder(AppSettings.DynamicallyCreatedPlatformProjectsSolutionFolderName & "\" & oBoard.TargetPackage.Name & "\" & oBoard.TargetPlatform.Name).AddFromFile(sharedProject)
        Catch e As Exception
            linkException = True
        End Try

        If sharedDTEProject Is Nothing Then
            ' Fallback lookup of the shared project when AddFromFile returned nothing or threw.
            sharedDTEProject = GetDTEProject(sharedProject)
        End If

        ' The old dynamic variant reference is removed before the new one is added. The new name
        ' ends with the same suffix, so reversing these two calls would remove the reference just
        ' added.
        VCProjectReferencesRemoveDynamicVariant(oProject)
        VCProjectReferencesAddSharedProject(oProject, sharedProject)
        If linkException Then Exit Sub

        ' From here on, every folder and file change applies to the shared project, not the sketch
        ' project.
        oProject = sharedDTEProject

        Dim virtualProjectReadOnlyFolderItem As Object
        Dim existingVariantsFolderItem As ProjectItem = Nothing
        Dim virtualProjectWriteableFolderItem As ProjectItem = Nothing
        Dim projectFullName As String = oProject.FullName
        Dim fiPI As FileInfo = New FileInfo(projectFullName)
        Dim diPI As DirectoryInfo = fiPI.Directory

        ' When not forced, showExtraFiles follows the project's all-files view if linking;
        ' otherwise it is true only when the imported core is not shown.
        Dim showExtraFiles As Boolean = forceShowExtraFiles
        If Not forceShowExtraFiles Then
            If linkFiles Then
                showExtraFiles = Me.IsShowingAllFiles(oProject)
            Else
                If IsShowingImportedCore(oProject) Then showExtraFiles = False Else showExtraFiles = True
            End If
        End If

        Dim virtualCorePath As String = Path.Combine(diPI.FullName, "src\" & nickName & "\core")

        ' createReadOnlyProject is set to True above, so the Else branch makes the shared project
        ' itself the parent of the "variants" folder.
        If Not createReadOnlyProject Then

            Dim virtualRootFolderItem As ProjectItem = oProject.ProjectItems.Item("src")
            If virtualRootFolderItem Is Nothing Then
                Try
                    virtualRootFolderItem = oProject.ProjectItems.AddFolder("src", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
                Catch ex As Exception
                End Try
                If virtualRootFolderItem Is Nothing Then
                    virtualRootFolderItem = oProject.ProjectItems.Item("src")
                End If
            End If

            If virtualRootFolderItem Is Nothing Then
                Exit Sub
            End If

            virtualProjectReadOnlyFolderItem = virtualRootFolderItem.ProjectItems.Item(nickName)

            ' With linkFiles, an existing nickname folder is dropped so that it can be rebuilt
            ' from scratch.
            If Not virtualProjectReadOnlyFolderItem Is Nothing And linkFiles Then
                'can only modify one at a time!
                virtualProjectReadOnlyFolderItem.Remove()
                virtualProjectReadOnlyFolderItem = Nothing
            End If

            Try
                If virtualProjectReadOnlyFolderItem Is Nothing Then
                    virtualProjectReadOnlyFolderItem = virtualRootFolderItem.ProjectItems.AddFolder(nickName, EnvDTE.Constants.vsProjectItemKindVirtualFolder)
                End If
            Catch ex As Exception
                MsgBox("Unable to add and arduino 'virtual folder' to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle)
                Exit Sub
            End Try

            If virtualProjectReadOnlyFolderItem Is Nothing Then
                Exit Sub
            End If
        Else
            virtualProjectReadOnlyFolderItem = oProject
        End If
        If oBoard.HasVariant Then
            ' existingVariantsFolderItem is still Nothing at this point, so a fresh "variants"
            ' virtual folder is added each time.
            virtualProjectWriteableFolderItem = existingVariantsFolderItem
            If virtualProjectWriteableFolderItem Is Nothing Then
                virtualProjectWriteableFolderItem = virtualProjectReadOnlyFolderItem.ProjectItems.AddFolder("variants", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
            End If

            If showExtraFiles Then
                Dim variantPath As String = Path.Combine(diPI.FullName, "src\" & nickName)
                Try
                    If oBoard IsNot Nothing Then
                        Try
                            Dim diVariantSourcesRoot As DirectoryInfo = New DirectoryInfo(oBoard.boardVariantFullPath)
                            ' Only the top level of the variant folder is read; files in
                            ' subfolders are not added.
                            Dim fiFilesToAdd() As FileInfo = diVariantSourcesRoot.GetFiles("*.*")
                            For Each fiFile As FileInfo In fiFilesToAdd
                                ' Wrapping the extension in semicolons forces a whole-entry match.
                                ' For example, ".CPP" becomes ";.cpp;" and is found, while ".cp"
                                ' becomes ";.cp;" and is not, even though ".cp" is a substring of
                                ' ".cpp".
                                If ";.cpp;.c;.s;.h;.hh;.hpp;".IndexOf(";" & fiFile.Extension.ToLower & ";") <> -1 Then
                                    Try
                                        ' Each file is added on its own, so a failing file is
                                        ' skipped and the loop goes on.
                                        If linkFiles Then virtualProjectWriteableFolderItem.ProjectItems.AddFromFile(fiFile.FullName)
                                    Catch
                                        'no matter
                                    End Try
                                End If
                            Next
                        Catch ex As Exception
                            MsgBox("Visual Micro was unable to add the boards variants sources")
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' These wrappers differ only in the suffix passed; the library variant adds libName first, so
    ''' only that one library's reference matches.
    ''' </summary>
    Private Sub VCProjectReferencesRemoveDynamicCore(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix)
    End Sub
    Private Sub VCProjectReferencesRemoveDynamicCoreAndVariant(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix)
    End Sub
    Private Sub VCProjectReferencesRemoveDynamicVariant(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix)
    End Sub
    Private Sub VCProjectReferencesRemoveDynamicLibraries(ByVal oProject As Object)
        VCProjectReferencesRemoveEndingWith(oProject, AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix)
    End Sub
    Private Sub VCProjectReferencesRemoveDynamicLibrary(ByVal oProject As Object, ByVal libName As String)
        VCProjectReferencesRemoveEndingWith(oProject, libName & AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix)
    End Sub

    ''' <summary>
    ''' VB returns False for a Boolean function that ends without a Return, so no match yields
    ''' False.
    ''' </summary>
    Private Function VCProjectReferencesLabelNameAlreadyExists(ByVal oProject As Object, ByVal itemName As String) As Boolean
        If VCProjectReferencesFindEndingWith(oProject, itemName) IsNot Nothing Then Return True
    End Function

    ''' <summary>
    ''' Returns the matching reference with the highest index, or Nothing. A path matches if it ends
    ''' with the text itself or with the text plus ".vcxitems".
    ''' </summary>
    Private Function VCProjectReferencesFindEndingWith(ByVal oProject As Object, ByVal EndingWithText As String) As Object
        Dim vcRefs As Microsoft.VisualStudio.VCProjectEngine.VCReferences = CType(oProject.Object, Microsoft.VisualStudio.VCProjectEngine.VCProject).VCReferences

        ' VCReferences is 1-based; scanning from Count down to 1 covers every item.
        For i As Integer = vcRefs.Count To 1 Step -1
            Dim vcRef As Microsoft.VisualStudio.VCProjectEngine.VCReference = vcRefs.Item(i)
            ' Only the path is lower-cased, so a suffix containing capitals can never match.
            Dim txt As String = vcRef.FullPath.ToLower

            If txt.EndsWith(EndingWithText) Then
                Return vcRef
            ElseIf txt.EndsWith(EndingWithText & ".vcxitems") Then
                Return vcRef
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes every matching reference, not just the first. Walking from the end keeps the indexes
    ''' of unvisited items valid as items are removed.
    ''' </summary>
    Private Sub VCProjectReferencesRemoveEndingWith(ByVal oProject As Object, ByVal EndingWithText As String)
        Dim vcRefs As Microsoft.VisualStudio.VCProjectEngine.VCReferences = CType(oProject.Object, Microsoft.VisualStudio.VCProjectEngine.VCProject).VCReferences
        For i As Integer = vcRefs.Count To 1 Step -1
            Dim vcRef As Microsoft.VisualStudio.VCProjectEngine.VCReference = vcRefs.Item(i)
            Dim txt As String = vcRef.FullPath.ToLower

            If txt.EndsWith(EndingWithText) Then
                vcRef.Remove()
            ElseIf txt.EndsWith(EndingWithText & ".vcxitems") Then
                vcRef.Remove()
            End If
        Next
    End Sub

    Private Sub VCProjectReferencesAddSharedProject(ByVal oProject As Object, ByVal vcxItemsPath As Object)
        Dim b As Boolean
        Try
            ' Late-bound call on the VC project; a failure is reported to the build output with
            ' the shared project path and is not rethrown.
            oProject.Object.VCReferences.AddSharedProjectReference(vcxItemsPath, b)
        Catch ex As Exception
            builderMessage("Unable to add a shared c++ project reference to " + oProject.Name + vbCrLf +
                           "Shared Project: file:///""" + vcxItemsPath + """")
        End Try
    End Sub
    ''' <summary>
    ''' Finds the clicked item by tag and opens a serial window for the decoded port; it does not
    ''' change the project's selected port.
    ''' </summary>
    Public Sub ExecCmdOtherSerialPortSelected(ByVal commandName As String)
        If ArduinoOtherSerialPortMenu Is Nothing Then Exit Sub
        Dim flatCommand As CommandBarControl = AddInShared.FindMenuControlByTag(ArduinoOtherSerialPortMenu, commandName)
        If flatCommand Is Nothing Then MsgBox("Still loading application or port not found. Please wait a second or change the port", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle) : Exit Sub
        Dim buttonCommand As CommandBarButton = CType(flatCommand, CommandBarButton)
        ' Strips the prefix and maps underscores to dots, for example "OtherSerialPort_COM3" gives
        ' "COM3" and "x_y" gives "x.y".
        Dim port As String = commandName.Replace("OtherSerialPort_", "").Replace("_", ".")
        ShowSerialToolWindow(port, "")
    End Sub
    ''' <summary>
    ''' Records the clicked button when the menu exists, then stores the decoded port and applies it
    ''' to the project via SetProjectPort.
    ''' </summary>
    Public Sub ExecCmdSerialPortSelected(ByVal commandName As String)
        If ArduinoSerialPortMenu IsNot Nothing Then
            Dim flatCommand As CommandBarControl = AddInShared.FindMenuControlByTag(ArduinoSerialPortMenu, commandName)
            If flatCommand Is Nothing Then MsgBox("Still loading. Please wait a second", MsgBoxStyle.OkOnly, TORVEZA_AppShortTitle) : Exit Sub
            Dim buttonCommand As CommandBarButton = CType(flatCommand, CommandBarButton)
            If SelectedPortButton Is Nothing Then
            End If
            SelectedPortButton = buttonCommand
        End If
        ' Same decoding as the other-port command but with the "SerialPort_" prefix, for example
        ' "SerialPort_COM4" gives "COM4".
        Dim port As String = commandName.Replace("SerialPort_", "").Replace("_", ".")
        If Me.SelectedPort <> port Then
            Me.SelectedPort = port
        End If
        SetProjectPort(port, Nothing)
    End Sub


    Private Sub RefreshCommandBarBoards()
        ' Clears the cached board combo data unless the add-in is shutting down.
        If IsShuttingDown Then Exit Sub
        Helper.BoardNamesComboListData = Nothing
    End Sub

    ''' <summary>
    ''' Returns the active solution configuration name, a fixed placeholder when no solution exists,
    ''' or "Release" when reading it throws.
    ''' </summary>
    Public Function GetSolutionPlatform() As String
        If AppObject.Solution Is Nothing Then Return "Unknown_Configuration_Name"
        Try
            Return AppObject.Solution.SolutionBuild.ActiveConfiguration.Name
        Catch ex As Exception
            Return "Release"
        End Try
    End Function

    Public Function GetProjectPlatform(ByVal oProject As Object) As String
        Return GetTorveZaProjectFromCacheOrNew(oProject).GetProjectPlatformName()
    End Function

    ''' <summary>
    ''' Writes one line per top-level control (caption, a tab, then the control's runtime type) to
    ''' the status output.
    ''' </summary>
    Private Sub debugPrintControlNames(ByVal o As Object)
        Dim lst As New List(Of String)

        For Each c As CommandBarControl In o.Controls
            lst.Add(c.Caption & vbTab & c.GetType().ToString)
        Next
        statusMessage(Join(lst.ToArray, Environment.NewLine))
    End Sub

    ''' <summary>
    ''' -CInt(True) is -(-1) = 1 = CheckState.Checked and -CInt(False) is 0 = Unchecked. Invoke runs
    ''' the read on the control's UI thread when called from another thread.
    ''' </summary>
    Public Shared Function readCheckboxState(varControl As CheckBox) As CheckState
        If varControl.InvokeRequired Then
            Return varControl.Invoke(New Func(Of CheckState)(Function() CType(-CInt(varControl.Checked), CheckState)))
        Else
            Return CType(-CInt(varControl.Checked), CheckState)
        End If
    End Function

    ''' <summary>
    ''' Reads Text on the UI thread through Invoke when called from a worker thread.
    ''' </summary>
    Public Shared Function readControlText(varControl As Control) As String
        If varControl.InvokeRequired Then
            Return varControl.Invoke(New Func(Of String)(Function() varControl.Text))
        Else
            Return varControl.Text
        End If
    End Function

    ''' <summary>
    ''' While a debug session is live, clears the connect/disconnect checkbox on the serial viewer;
    ''' any exception is swallowed.
    ''' </summary>
    Friend Sub DoChangeDebugState()
        Try
            If Not ActiveDebugListener Is Nothing AndAlso ActiveDebugListener.InDebugMode Then
                ActiveDebugListener.ParentSerialViewer.SetCheckboxState(_SerialViewerUserControl.BtnConnectDisconnect, False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub OnUIDebugStarted()
        DebugShowStopButton()
    End Sub
    Friend Sub OnUIDebugPaused()
    End Sub
    Friend Sub OnUIDebugStopped()
        DebugHideStopButton()
    End Sub
    ''' <summary>
    ''' When the button exists, this only sets RequireInvalidateUI so the toolbar is refreshed
    ''' later.
    ''' </summary>
    Private Sub DebugHideStopButton()
        If BtnDebugActiveState Is Nothing Then
        Else
            RequireInvalidateUI = True
        End If

    End Sub
    ''' <summary>
    ''' Creates the stop-debug button once on the ports toolbar and caches it in
    ''' BtnDebugActiveState; BeginGroup puts a separator before it. Nothing happens until that
    ''' toolbar exists.
    ''' </summary>
    Private Sub DebugShowStopButton()
        Try
            If Me.TorveZaToolBarPorts Is Nothing Then Exit Sub
            TraceWrite("Adding", "Debug status button to toolbar: Ports", False)
            If BtnDebugActiveState Is Nothing Then
                Dim button As CommandBarButton = Me.AddToolBarButton(Me.TorveZaToolBarPorts, "ToolsActiveDebugState", "", "Click to Stop Debugging. The hardware will continue in debug mode until you upload a release (without debugging). Open the serial monitor to resume debugging.", 2998, -1, Nothing, vsCommandStyle.vsCommandStylePict, "Text Editor::Shift+F5")
                BtnDebugActiveState = button
                BtnDebugActiveState.BeginGroup = True
            End If
            Dim b As CommandBarControl = Nothing
            b = BtnDebugActiveState
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Tries a tag search first and then falls back to an exact caption match among top-level
    ''' controls. An empty string skips that step, and if both fail the result is Nothing.
    ''' </summary>
    Private Function FindControlByTagOrCaption(ByVal p As CommandBar, ByVal sTag As String, ByVal sCaption As String) As CommandBarControl
        If p Is Nothing Then Return Nothing
        Dim oControl As CommandBarControl = Nothing
        If sTag <> "" Then
            oControl = p.FindControl(Missing.Value, Missing.Value, sTag, Missing.Value, Missing.Value)
            If Not oControl Is Nothing Then Return oControl
        End If

        If sCaption <> "" Then
            If oControl Is Nothing Then
                For Each cb As CommandBarControl In p.Controls
                    If cb.Caption = sCaption Then Return cb
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Merges the board's debug option values into the board's preferences for the project's active
    ''' debugger type. It stops when the board has no custom debug menus or no debugger type can be
    ''' found, and every exception is swallowed.
    ''' </summary>
    Public Sub CopyUserSelectedDebugOptionsToBoardPrefs(ByVal oBoard As Board, ByVal oProject As Object)
        Try
            Dim props As Dictionary(Of String, String) = Nothing

            If CType(oBoard, MCUPreferencesMap).CustomDebugMenus IsNot Nothing Then
                props = CType(oBoard, MCUPreferencesMap).CustomDebugMenus.getValues()
            End If

            If props Is Nothing Then Exit Sub
            'pass all options to board.txt
            Dim boardsDebugPrefs As MCUPreferencesMap = CType(oBoard, MCUPreferencesMap).CustomBoardDebugOptions()
            Dim activeDebugType As String = GetProjectBoardDebugOptionProperty("debugger_type", oProject, oBoard)

            ' With auto-enable on and no saved type, a configuration name containing "debug" (for
            ' example "Debug") saves "universal" to the project. Any other name uses "none" for
            ' this call only and does not save it.
            If activeDebugType = "" AndAlso AppSettings.DebuggerAutoEnable Then
                Try
                    If GetSolutionPlatform().ToLower.Contains("debug") Then
                        SetProjectBoardDebugOptionProperty("debugger_type", oProject, oBoard, "universal")
                        activeDebugType = "universal"
                    Else
                        activeDebugType = "none"
                    End If
                Catch ex As Exception
                End Try
            End If
            If activeDebugType = "" Then Exit Sub

            For Each kv As KeyValuePair(Of String, String) In props
                Dim k As String = kv.Key
                Dim v As String = kv.Value
                If k = "" Then Continue For

                ' Keeps only keys for the active type plus two general keys. With "universal"
                ' active, "universal.speed" and "debugger_type.universal.x" are kept, while
                ' "hardware.x" is skipped.
                If Not k.StartsWith("debugger_type." & activeDebugType) _
                    And Not k = "debugger_type" And Not k = "vm_disable_optimization" And Not k.StartsWith(activeDebugType) Then Continue For


                If v IsNot Nothing AndAlso v <> "" Then
                    Dim selectedv As String = ""
                    'first see if project safe version sent it
                    selectedv = GetProjectBoardDebugOptionProperty(k, oProject, oBoard)
                    If String.IsNullOrEmpty(selectedv) Then
                        'see if user selected version sent it
                        selectedv = AppSettings.BoardCustomDebugMenuOptionGetValue(oBoard, k, "")
                    End If

                    If String.IsNullOrEmpty(selectedv) Then
                        Try
                            Dim mm As MCUPreferencesMap = boardsDebugPrefs.createSubTree(k)
                            'finally if no setting found to match the menu then select the first option
                            If mm.Count > 0 Then selectedv = mm.First.Key
                        Catch ex As Exception
                        End Try
                    End If

                    If Not String.IsNullOrEmpty(selectedv) Then
                        ' Looks first for a top-level subtree named by the value and, if that is
                        ' empty, for the nested k.value subtree; its entries then overwrite
                        ' matching board preferences through putAll.
                        Dim selectedLevelMap As MCUPreferencesMap = boardsDebugPrefs.createSubTree(selectedv)
                        If CType(selectedLevelMap, IDictionary(Of String, String)).Count = 0 Then
                            selectedLevelMap = boardsDebugPrefs.createSubTree(k).createSubTree(selectedv)
                        End If
                        oBoard.putAll(selectedLevelMap)
                    End If
                End If
            Next

        Catch ex As Exception
        End Try

    End Sub


End Class
