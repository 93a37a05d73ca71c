' Configures Visual Studio C++ projects for microcontroller sketches and turns menu commands into
' board, programmer and serial port choices. Compiler and rule settings go through the VC project
' automation objects, and most are written only when they differ from the stored value, so an
' unchanged project is not marked modified. A board command name (prefix "Board_") is turned back
' into a board key and looked up in SketchBase. The result goes to SketchEditor and then to the
' active or startup sketch project, which is flagged for an IntelliSense refresh. Board core and
' variant sources are mirrored into a "_core" project folder by a recursive folder walk, and
' command bar lookups are cached in _FoundBars by name.
#Region " Imports "

Imports System.Runtime.InteropServices
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.VCProjectEngine
Imports System.ComponentModel
Imports VMDNETUtils
Imports Microsoft.Win32
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio
Imports processing.app
Imports processing.app.debug

#End Region

Partial Public Class AddInApp
    Inherits IdeMessageConsumer
    Implements Windows.Forms.IWin32Window

	''' <summary>
	''' Title passed to the message boxes shown by this class.
	''' </summary>
	Friend Const TORVEZA_AppShortTitle As String = "Visual Micro"

#Region "Project Configuration"


	''' <summary>
	''' Late-bound, so it works on the configuration named by GetProjectPlatform without typed VC
	''' interfaces; every failure ends in a message box and nothing is thrown to the caller.
	''' </summary>
	Friend Sub SetProjectVCCLCompilerPreProcessorDefs(ByVal oProject As Project, ByVal procDefList As List(Of String), ByVal ForcedIncludes As String)
		Try
			' Example: {"A", "B=1"} becomes "A;B=1", the form the compiler tool stores.
			Dim PreProcessorDefs As String = String.Join(";", procDefList.ToArray)
			Dim ConfigName As String = GetProjectPlatform(oProject)
			Dim proj2 As Object = oProject.Object
			Dim ProjectConfigurations As Object = proj2.Configurations
			Dim ProjectConfig As Object = ProjectConfigurations.Item(ConfigName)
			Dim ProjectTools As Object = ProjectConfig.Tools
			' A makefile or non-C++ project has no compiler tool here, which the next check
			' reports and then leaves the project untouched.
			Dim VCCLTool As Object = ProjectTools.Item("VCCLCompilerTool")

			If VCCLTool Is Nothing Then
				MsgBox(oProject.Name & " has the wrong compiler associated. Please ensure this is a standard c++ project and not a make file or other type of project" & vbCrLf & vbCrLf & "Intellisense and source files will not be discovered but compile and upload will still work.", , TORVEZA_AppShortTitle)
				Return
			End If
			If VCCLTool.ForcedIncludeFiles <> ForcedIncludes Then
				VCCLTool.ForcedIncludeFiles = ForcedIncludes
			End If

			' Preprocessed output, the compiler's own standard include path and both kinds of
			' optimization are switched off; each is assigned only when it differs, to avoid
			' dirtying the project.
			If VCCLTool.GeneratePreprocessedFile <> preprocessOption.preprocessNo Then VCCLTool.GeneratePreprocessedFile = preprocessOption.preprocessNo
			If VCCLTool.IgnoreStandardIncludePath = False Then VCCLTool.IgnoreStandardIncludePath = True
			If VCCLTool.Optimization <> optimizeOption.optimizeDisabled Then VCCLTool.Optimization = optimizeOption.optimizeDisabled
			If VCCLTool.WholeProgramOptimization = True Then VCCLTool.WholeProgramOptimization = False

			Dim oldValue As String = ""
			' When the definitions can't be read, oldValue stays empty, so any non-empty new list
			' is written below.
			Try
				oldValue = VCCLTool.PreprocessorDefinitions
			Catch ex As Exception
				'it does not exist
			End Try

			' The joined list is compared with the stored one as a whole string, so the same
			' definitions in another order still count as a change and are rewritten.
			Select Case PreProcessorDefs
				Case oldValue
					'ok do nothing it as them the same!

				Case Else
					VCCLTool.PreprocessorDefinitions = PreProcessorDefs
			End Select


		Catch ex As Exception
			MsgBox(String.Format("Unable to set C++ project settings{0}{1}", vbCrLf, ex.ToString), , TORVEZA_AppShortTitle)
		End Try
	End Sub

	''' <summary>
	''' Reads the property from the active solution configuration and returns its text; a missing
	''' property or a Nothing value throws to the caller, which GetVSProjectOutputDirectory catches.
	''' </summary>
	Public Function GetVSProjectProperty(ByVal oProject As EnvDTE.Project, ByVal propertyName As String) As String
		Dim sResult As String = ""

		Dim oConfigManager As ConfigurationManager = oProject.ConfigurationManager
		Dim oConfig As Configuration = oConfigManager.ActiveConfiguration
		sResult = oConfig.Properties.Item(propertyName).Value.ToString()

		Return sResult
	End Function

	''' <summary>
	''' Makes the output directory absolute. A UNC path ("\\host\out") or a drive path ("C:\out",
	''' second char is the volume separator) is kept as is; anything else is resolved against the
	''' project's folder. On error it shows a message and returns "".
	''' </summary>
	Public Function GetVSProjectOutputDirectory(ByVal oProject As EnvDTE.Project, ByVal propertyName As String) As String
		Try
			Dim VSProjectOutputDirectory As String = GetVSProjectProperty(oProject, propertyName)
			Dim OutputDirectory As String = ""
			Dim basePath As String = ""

			If VSProjectOutputDirectory.StartsWith("" & System.IO.Path.DirectorySeparatorChar & System.IO.Path.DirectorySeparatorChar) Then
				OutputDirectory = VSProjectOutputDirectory
			ElseIf (VSProjectOutputDirectory.Length >= 2 AndAlso VSProjectOutputDirectory.Chars(1) = System.IO.Path.VolumeSeparatorChar) Then
				OutputDirectory = VSProjectOutputDirectory
			ElseIf VSProjectOutputDirectory.IndexOf("..\") <> -1 Then
				basePath = System.IO.Path.GetDirectoryName(oProject.FullName)
				' Example: project C:\a\b\p.vcxproj with "..\..\bin": base C:\a\b, then value
				' "..\bin" with base C:\a, then "bin" with base C:\, giving C:\bin.
				While VSProjectOutputDirectory.StartsWith("..\")
					VSProjectOutputDirectory = VSProjectOutputDirectory.Substring(3)
					basePath = System.IO.Path.GetDirectoryName(basePath)
				End While
				OutputDirectory = System.IO.Path.Combine(basePath, VSProjectOutputDirectory)
			Else
				basePath = System.IO.Path.GetDirectoryName(oProject.FullName)
				OutputDirectory = System.IO.Path.Combine(basePath, VSProjectOutputDirectory)
			End If

			Return OutputDirectory
		Catch exp As Exception
			MsgBox("Unable to get output directory for this project" & exp.ToString(), , TORVEZA_AppShortTitle)
		End Try
		Return ""
	End Function

#End Region

	''' <summary>
	''' Sets one property in a named rule section for each configuration, or only for the
	''' configuration named in AppSettings.CompileNormalConfigurationName when that setting is
	''' non-empty. The project is saved after each change and save failures are ignored.
	''' </summary>
	Public Sub SetProjectCPPRuleProperty(ByVal oProject As EnvDTE.Project, ByVal sectionName As String, ByVal propertyName As String, ByVal propertyValue As String)
		Try
			Dim vcProject As VCProject = DirectCast(oProject.Object, VCProject)
			Dim vcConfigurations As IVCCollection = DirectCast(vcProject.Configurations, IVCCollection)

			For Each config As VCConfiguration In vcConfigurations
				If Not AppSettings.CompileNormalConfigurationName = "" And Not config.ConfigurationName = AppSettings.CompileNormalConfigurationName Then
					Continue For
				End If

				Dim vcRulePropStorage As IVCRulePropertyStorage = DirectCast(config.Rules.Item(sectionName), IVCRulePropertyStorage)
				Dim s As String = vcRulePropStorage.GetEvaluatedPropertyValue(propertyName)
				' Values are compared trimmed against the evaluated value, so " x" and "x" count
				' as equal and cause no write or save.
				If s.Trim <> propertyValue.Trim Then
					vcRulePropStorage.SetPropertyValue(propertyName, propertyValue)

					Try
						oProject.Save()
					Catch exp As Exception
						'who cares maybe we dont have the latest file handle, but wait we need to do that!
					End Try
				End If
			Next
		Catch ex As Exception
			MsgBox("Unable to set ProjectCPPRuleProperty" & vbCrLf & ex.Message)
		End Try
	End Sub

#Region "Set Board/Programmer"

	''' <summary>
	''' Toggles the programmer: running the same "ToolsProgrammer_X" command twice turns programmer
	''' upload on with X, then off with no programmer selected; a different name always switches to
	''' it and turns upload on.
	''' </summary>
	Public Sub ExecCmdProgrammerSelected(ByVal commandName As String)
		Dim sel As String = commandName.Replace("ToolsProgrammer_", "")

		If SelectedProgrammerName = sel And AppSettings.ProgrammerUploadUsing = True Then
			SelectedProgrammerName = ""
			AppSettings.ProgrammerUploadUsing = False
		Else
			SelectedProgrammerName = sel
			AppSettings.ProgrammerUploadUsing = True
		End If
	End Sub

#End Region

#Region "Set baud rate"

	Public Sub ExecCmdIdeAndBoardSelected(ByVal oBoard As Board)
		' A board from another MCU application first makes that application current, so the later
		' name lookup searches the right board list.
		If oBoard.Mcuapp IsNot SketchBase.mcuApplicationCurrent Then SketchBase.setCurrentMcuApp(oBoard.Mcuapp.getName)
		ExecCmdBoardSelected(oBoard.BoardName, True)
	End Sub

	''' <summary>
	''' Sets the current board/microcontroller type to work with
	''' </summary>
	Public Sub ExecCmdBoardSelected(ByVal commandName As String, Optional force As Boolean = False, Optional brdDesc As String = "")
		' Board commands are ignored until an application with boards is loaded.
		If SketchBase.CurrentMCUApplication Is Nothing Then Return
		If Not SketchBase.CurrentMCUApplication.HasBoards Then Return

		Dim sBoard As String = commandName.Replace("Board_", "")
		' Menu tags hold the macro-friendly form made by MakeMacroFriendlyBoardName in
		' RefreshCommandBarBoards; reverting it gives the key used by SketchBase.Boards.
		sBoard = RevertMacroFriendlyBoardName(sBoard)
		Dim intBoardIndex As Integer = SketchBase.Boards.IndexOf(sBoard)
		' The description is tried only when the name lookup failed and a description was given.
		If intBoardIndex = -1 And Not String.IsNullOrEmpty(brdDesc) Then intBoardIndex = SketchBase.CurrentMCUApplication.resolveBoardByDescription(brdDesc)
		If intBoardIndex = -1 Then
			_applicationObject.StatusBar.Text = "The microcontroller/board was not found in the list. The first available board has been selected."
		End If

		' An index of -1 is passed on as is; which board SelectedBoard then returns depends on
		' SketchEditor.
		SketchEditor.SelectedBoardIndex = intBoardIndex	  'Set new parameters for Board
		Dim CurrentBoard As Board = SketchEditor.SelectedBoard

		DefaultBoard = CurrentBoard
		' Toolbar and event updates are best effort, and their exceptions are swallowed so the
		' project still gets the new board.
		Try
			OnQueryUICurrentBoardChanged(CurrentBoard)
		Catch exd As Exception
		End Try

		Try
			TorveZaToolBarBoardsCombo.TooltipText = CurrentBoard.BoardDesc
		Catch exd As Exception
		End Try

		Try
			Dim oProject As Project = Nothing

			' The active project is preferred, then the startup-or-active one; if neither is a
			' sketch project, only the UI and DefaultBoard change.
			If IsSketchProject(ActiveProject) Then
				oProject = ActiveProject
			ElseIf IsSketchProject(StartupOrActiveProject) Then
				oProject = StartupOrActiveProject
			End If

			If oProject Is Nothing Then Return

			Me.SetProjectBoardProperties(oProject, CurrentBoard)
			If Me.IsShowingLinkedFiles(oProject) Then
				Me.ShowAllExtraFiles(oProject)
			End If

			' The IntelliSense data is not rebuilt here; the flag only records that a refresh is
			' needed.
			Me.ProjectIntelliRefreshRequired = True
		Catch exd As Exception
		End Try
	End Sub

	''' <summary>
	''' Rebuilds the board menu from SketchBase.Boards. Off the UI thread it stops the UI timer and
	''' re-runs itself through ctlInvokable. IsShuttingDown is checked again after each yield,
	''' because UIYield lets other work run, shutdown included.
	''' </summary>
	Private Sub RefreshCommandBarBoards()
		If IsShuttingDown Then Return

		Try
			If ctlInvokable.InvokeRequired Then
				Me._UITimer.Enabled = False
				ctlInvokable.Invoke(New emptyParamActionConsumer(AddressOf RefreshCommandBarBoards))
				Return
			End If
		Catch ex As Exception
		End Try

		Dim btn As CommandBarButton
		TraceWrite("Adding", "UI Menu-Board-Items", False)


		Try
			Dim i As Integer
			' Command bar controls are 1-based and shift down on delete, so removal runs from last
			' to first.
			For i = ArduinoBoardsMenu.Controls.Count To 1 Step -1
				Dim b As CommandBarControl = ArduinoBoardsMenu.Controls(i)
				b.Delete(False)
			Next
		Catch E As Exception
			TraceWrite("UI Clean Up", "Error removing UI board menu items" & vbCrLf & E.ToString(), False)
		End Try

		If IsShuttingDown Then Return
		If SketchBase.CurrentMCUApplication Is Nothing Then Return

		Try
			For Each brd As processing.app.Board In SketchBase.Boards.BoardsList				'Load Board-option 
				If IsShuttingDown Then Return
				UIYield()
				If IsShuttingDown Then Return
				' Boards with empty names get no menu item; the first named board becomes
				' DefaultBoard when none is set yet.
				If brd.BoardName = "" Then Continue For
				If DefaultBoard Is Nothing Then DefaultBoard = brd

				' The "Board_" tag prefix is the one ExecCmdBoardSelected strips when the item is
				' clicked; a failed item is traced and skipped.
				Try
					'click creates chain here...
					btn = AddCommandBarButton(ArduinoBoardsMenu, "Board_" & MakeMacroFriendlyBoardName(brd.BoardName), brd.BoardDesc, brd.BoardDesc, 0, Nothing, Nothing, 0)

				Catch E As Exception
					TraceWrite("Error creating board menu item", String.Format("Unable to create menu item for board {1}, Name={0}", brd.BoardName, brd.BoardDesc), False)
					Continue For
				End Try
			Next
		Catch E As Exception
			TraceWrite("Error", "Error resetting ui board menu items" & vbCrLf & E.ToString(), False)
		End Try
		' Clears the cached board-name list for the combo so it no longer holds the old board
		' list.
		Helper.BoardNamesComboListData = Nothing
	End Sub

#End Region

	''' <summary>
	''' Mirrors each subfolder of arduinoFolder under pi and adds its source files, recursing down
	''' the tree. With link False each subfolder is also created on disk under pi's URL. The
	''' recursive calls always pass True, so only the top level creates folders. Any error ends the
	''' walk at that level without a message.
	''' </summary>
	Public Sub AddSourcesRecurring(ByVal pi As ProjectItem, ByVal arduinoFolder As System.IO.DirectoryInfo, Optional link As Boolean = True)
		Try
			For Each di As System.IO.DirectoryInfo In arduinoFolder.GetDirectories
				Dim path As String
				If Not link Then
					path = System.IO.Path.Combine(pi.Object.Url, di.Name)
					Try
						If (Not System.IO.Directory.Exists(path)) Then
							System.IO.Directory.CreateDirectory(path)
						End If
					Catch exd As Exception
					End Try
				End If

				Dim f As EnvDTE.ProjectItem = Nothing
				Try
					f = pi.ProjectItems.Item(di.Name)
				Catch exi As Exception
				End Try
				' An existing project folder of the same name is reused; Item throws when it is
				' absent, and the folder is then added.
				If f Is Nothing Then f = pi.ProjectItems.AddFolder(di.Name, Constants.vsProjectItemKindPhysicalFolder)

				For Each fi As System.IO.FileInfo In di.GetFiles("*.*")
					' Semicolons around each extension keep ".c" from matching ".cpp"; ".H" is
					' lowercased to ";.h;" and accepted. A file already in the folder item's path
					' is not added again.
					If ";.cpp;.c;.s;.h;.hh;".IndexOf(";" & fi.Extension.ToLower() & ";") <> -1 AndAlso Not System.IO.File.Exists(System.IO.Path.Combine(CType(f.FileNames(0), String), fi.Name)) Then
						f.ProjectItems.AddFromFile(fi.FullName)
					End If
				Next

				AddSourcesRecurring(f, New System.IO.DirectoryInfo(di.FullName), True)
			Next
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Adds the boards core files to the project
	''' </summary>
	Friend Sub AddBoardCoreToProject(ByVal oProject As EnvDTE.Project, ByVal oBoard As Board, Optional ByVal forceShowExtraFiles As Boolean = False, Optional nickName As String = "sketch-api-readonly", Optional ByVal linkFiles As Boolean = True, Optional ByVal incLibFolder As Boolean = True)
		' Nothing is added unless the project shows all files or forceShowExtraFiles is True.
		If oProject Is Nothing Then Return
		If oBoard Is Nothing Then Return

		Dim sVariant As String = oBoard.CoreFolder
		Dim sCore As String = oBoard.CoreFolder

		Dim showingAllProjects As Boolean = IsShowingAllFiles(oProject)
		If showingAllProjects = True Or forceShowExtraFiles = True Then
			Dim fileInf As IO.FileInfo
			Dim strFullname As String

			strFullname = oProject.FullName
			fileInf = New IO.FileInfo(strFullname)
			Dim strDirectoryName As System.IO.DirectoryInfo = fileInf.Directory

			Dim arduinoFolder As System.IO.DirectoryInfo

			Dim arduinoProject As ProjectItem
			Dim arduinoProjectItem As ProjectItem

			Try
				arduinoProject = oProject.ProjectItems.Item("_core")
			Catch ex As Exception
			End Try
			' Any existing "_core" folder is removed and re-added, so stale files from an earlier
			' board don't remain.
			If arduinoProject IsNot Nothing Then
				arduinoProject.Remove()
				arduinoProject = Nothing
			End If
			If arduinoProject Is Nothing Then
				Try
					arduinoProject = oProject.ProjectItems.AddFolder("_core", Constants.vsProjectItemKindPhysicalFolder)
				Catch E As Exception
					MsgBox("Unable to add a virtual folder to this project. Unsupported in this IDE" & vbCrLf & vbCrLf & E.StackTrace, , TORVEZA_AppShortTitle)
					Return
				End Try
			End If
			arduinoProjectItem = arduinoProject

			arduinoFolder = New System.IO.DirectoryInfo(sCore)
			' Top-level core files are added one by one, and each failure is reported through
			' builderMessage; subfolders are handled by AddSourcesRecurring in link mode.
			For Each fi As System.IO.FileInfo In arduinoFolder.GetFiles("*.*")
				If ";.cpp;.c;.s;.h;.hh;".IndexOf(";" & fi.Extension.ToLower() & ";") <> -1 Then
					Try
						arduinoProjectItem.ProjectItems.AddFromFile(fi.FullName)
					Catch ex As Exception
						builderMessage("Unable to add core file '" & fi.Name & "' to this project" & vbCrLf & ex.Message)
					End Try
				End If
			Next

			AddSourcesRecurring(arduinoProjectItem, New System.IO.DirectoryInfo(sCore))

			Try
				If Not oBoard Is Nothing Then
					' Only *.h files of the variant are added, flat into the same "_core" folder,
					' so a variant header can collide with a core file of the same name.
					If oBoard.HasVariant Then
						Dim arduinoFolderTools As System.IO.DirectoryInfo
						Try
							arduinoFolderTools = New System.IO.DirectoryInfo(oBoard.boardVariantFullPath)
							For Each fi As System.IO.FileInfo In arduinoFolderTools.GetFiles("*.h")
								arduinoProjectItem.ProjectItems.AddFromFile(fi.FullName)
							Next
						Catch exd As Exception
							MsgBox("Visual Micro was unable to add the boards variants sources")
						End Try
					End If
				End If
			Catch ex As Exception
			End Try

			Try
				SolutionCollapse(arduinoProjectItem)
			Catch ex As Exception
			End Try

			Try
				' An "inc" subfolder picked up from the core is removed again; when there is none,
				' the exception is ignored.
				arduinoProjectItem = arduinoProject.ProjectItems.Item("inc")
				If arduinoProjectItem IsNot Nothing Then arduinoProjectItem.Remove()
			Catch ex As Exception
			End Try

			Try
			Catch ex As Exception
			End Try
		End If

	End Sub


#Region "Set Comm Port Stuff" 'ArduinoCommPortMenu 

	''' <summary>
	''' Handles a selected 'oter' serial port sends by user eg a usb serial device
	''' </summary>
	Public Sub ExecCmdOtherSerialPortSelected(ByVal commandName As String)
		' Opens the serial tool window for the port and does not change SelectedPort;
		' "OtherSerialPort_a_b" gives port "a.b". The menu control must already exist, or the user
		' is told to wait.
		If ArduinoOtherSerialPortMenu Is Nothing Then Return
		Dim barSender As CommandBarControl = AddInShared.FindMenuControlByTag(ArduinoOtherSerialPortMenu, commandName)
		If barSender Is Nothing Then
			MsgBox("Still loading application or port not found. Please wait a second or change the port", , TORVEZA_AppShortTitle)
			Return
		End If
		Dim btn As CommandBarButton = DirectCast(barSender, CommandBarButton)
		Dim sPort As String = commandName.Replace("OtherSerialPort_", "").Replace("_", ".")
		ShowSerialToolWindow(sPort, "")
	End Sub

	''' <summary>
	''' Handles a selected known serial port sends by user eg com1
	''' </summary>
	Public Sub ExecCmdSerialPortSelected(ByVal commandName As String)
		' Without the port menu the button bookkeeping is skipped, but the port is still selected.
		If ArduinoSerialPortMenu IsNot Nothing Then
			Dim barSender As CommandBarControl = AddInShared.FindMenuControlByTag(ArduinoSerialPortMenu, commandName)
			If barSender Is Nothing Then
				MsgBox("Still loading. Please wait a second", , TORVEZA_AppShortTitle)
				Return
			End If
			Dim btn As CommandBarButton = DirectCast(barSender, CommandBarButton)
			Dim prev As CommandBarButton = Me.SelectedPortButton

			Me.SelectedPortButton = btn
		End If

		' Example: "SerialPort_COM3" gives "COM3"; underscores become dots so ports with dots fit
		' in a command name.
		Dim sPort As String = commandName.Replace("SerialPort_", "").Replace("_", ".")
		SelectedPort = sPort

		SetProjectPort(sPort, Nothing) 'Example sets in ide
	End Sub

#End Region

#Region "UI CommandBar & Board Logic"

	''' <summary>
	''' Looks in the cache first, then scans _CommandBars from last to first for a matching Name or
	''' localized caption, which defaults to cName. Only a found bar is cached, so a miss is
	''' searched again on the next call.
	''' </summary>
	Private Function GetKnownCommandBar(ByVal cName As String, Optional ByVal Caption As String = "") As CommandBar
		If _FoundBars.ContainsKey(cName) Then Return _FoundBars(cName)
		If Caption = "" Then Caption = cName

		Dim I, iCount As Integer

		iCount = _CommandBars.Count
		For I = iCount To 1 Step -1
			Dim bar As CommandBar = _CommandBars(I)

			If bar.Name = cName Or bar.NameLocal = Caption Then
				_FoundBars.Add(cName, bar)
				Return bar
			End If
		Next

		Return Nothing
	End Function

	''' <summary>
	''' Like GetKnownCommandBar, but it goes through CommandBars in order, so the first match wins.
	''' Both share _FoundBars, so whichever finds a name first decides what both return later.
	''' </summary>
	Private Function GetCommandBar(ByVal cName As String, Optional ByVal Caption As String = "") As CommandBar
		If _FoundBars.ContainsKey(cName) Then Return _FoundBars(cName)
		If Caption = "" Then Caption = cName

		For Each bar As CommandBar In CommandBars
			If bar.Name = cName Or bar.NameLocal = Caption Then
				_FoundBars.Add(cName, bar)
				Return bar
			End If
		Next

		Return Nothing
	End Function

	Friend Function GetCommandBarPopup(ByVal oBar As Object, ByVal cName_EN As String) As CommandBarPopup
		Dim anyHome As CommandBarPopup = Nothing
		Dim rtnCtl As CommandBarPopup = Nothing


		' A control that is not a popup throws on the cast or the CommandBar access and is
		' skipped, so only popups whose sub-bar Name equals cName_EN can match.
		For Each oCtl As CommandBarControl In oBar.Controls
			Try
				anyHome = oCtl
				Dim bar As CommandBar = anyHome.CommandBar

				If bar.Name = cName_EN Then
					rtnCtl = anyHome
					Dim popup As CommandBar = anyHome.CommandBar
					Exit For
				End If
			Catch ex As Exception
			End Try
		Next

		' If no popup matched, Nothing is returned.
		Return rtnCtl
	End Function

#End Region

End Class
