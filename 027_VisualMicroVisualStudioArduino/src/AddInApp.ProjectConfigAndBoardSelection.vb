' Links a Visual Studio project to the selected board. It keeps virtual library folders in the
' project tree, reads and writes VC++ configuration values for the project's current platform, and
' handles board and programmer commands. Selecting a board resolves it by name or description,
' updates the editor's selected board, pushes board properties to the sketch project and flags an
' intellisense refresh. Preprocessor definitions are written on the VS main thread by a wrapper
' that calls the underscored worker. Option Strict Off lets the late-bound calls on Object-typed
' project and tool objects compile.
Option Strict Off
Imports System.IO
Imports EnvDTE
Imports EnvDTE80
Imports System.Windows.Forms
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug

Partial Public Class AddInApp
	Inherits SketchAddInAppBase
	Implements IdeMessageConsumer, IWin32Window

#Region "Vars"

#End Region

#Region "Vs Project Methods"


#Region "VS6 Project Method"


#End Region

#Region "VS2005 Project Method"

#Region "VS2005 C++ Project Method"
	''' <summary>
	''' Returns the virtual folder GroupName under "_libraries". If "_libraries" is absent it is
	''' created with Core, Board, User and Parent subfolders. GroupName is then looked up and
	''' created if still missing, so any group name yields a folder.
	''' </summary>
	Private Function GetLibGroupProjectItem(ByVal GroupName As String, Optional ByVal oProject As Project = Nothing) As ProjectItem
		If oProject Is Nothing Then oProject = Me.ActiveProject

		If oProject Is Nothing Then
			Return Nothing
		End If

		Dim oLibs As ProjectItem = Nothing
		' A failed lookup is swallowed and treated as absent, which leads to the folder being
		' created below.
		Try
			oLibs = oProject.ProjectItems.Item("_libraries")
		Catch ex As Exception

		End Try

		Dim oSubLibs As ProjectItem = Nothing
		If oLibs Is Nothing Then
			oLibs = oProject.ProjectItems.AddFolder("_libraries", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
			oLibs.ProjectItems.AddFolder("Core", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
			oLibs.ProjectItems.AddFolder("Board", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
			oLibs.ProjectItems.AddFolder("User", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
			oLibs.ProjectItems.AddFolder("Parent", EnvDTE.Constants.vsProjectItemKindVirtualFolder)
		End If

		If oLibs Is Nothing Then Return Nothing

		Try
			oSubLibs = oLibs.ProjectItems.Item(GroupName)
		Catch ex As Exception

		End Try
		If oSubLibs Is Nothing Then oSubLibs = oLibs.ProjectItems.AddFolder(GroupName, EnvDTE.Constants.vsProjectItemKindVirtualFolder)

		Return oSubLibs

	End Function

	Friend Sub SetProjectVCCLCompilerIncludes(oProject As Object, libPaths As String)
	End Sub


	''' <summary>
	''' Returns False whenever the gdb debugger setting is off; otherwise the decision is left to
	''' IsGdbProjectSupported.
	''' </summary>
	Friend Function IsGdbProject(oProject As Object, prefs As Board) As Boolean
		Return If(AppSettings.DebuggerGdbEnabled, IsGdbProjectSupported(oProject, prefs), False)
	End Function
	Friend Function IsGdbProjectSupported(oProject As Object, Optional prefs As Board = Nothing) As Boolean
		Try
			Try
				' If prefs stays Nothing, the prefs.Get call below throws and the outer Catch
				' returns False.
				If prefs Is Nothing Then prefs = SketchEditor.getBoardPreferences()
			Catch ex As Exception

			End Try
			' An empty, "auto" or "no_debug" debug tool means the board has no usable debugger.
			Select Case prefs.[Get]("debug.tool")
				Case "", "auto", "no_debug"
					Return False
			End Select
			GetSolutionPlatform()
			If prefs Is Nothing Then Return False

			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' Unchecks the build and deploy checkboxes of the project's solution configurations for the current platform
	''' </summary>
	''' <param name="oProject">A reference to the active project or the project to work on</param>
	''' <param name="boardPreferences">The properties collection for the debugger tool</param>
	Friend Sub SetVCLocalDebuggerProps(oProject As Object, boardPreferences As Board)

		' The platform is compared below as "Configuration|Platform", for example "Release|Win32".
		Dim platform As String = GetProjectPlatform(oProject)
		Dim oConfiguration = oProject.Object

		Try
			' Walks every solution configuration and context, matching the project by UniqueName
			' and the combined name by platform; only matching contexts lose their build and
			' deploy flags. Failures are ignored.
			For Each sConfiguration As SolutionConfiguration In _applicationObject.Solution.SolutionBuild.SolutionConfigurations
				For Each solutionContext As SolutionContext In sConfiguration.SolutionContexts
					If solutionContext.ProjectName = oProject.UniqueName Then
						If sConfiguration.Name & "|" & solutionContext.PlatformName = platform Then
							If solutionContext.ShouldBuild Then
								solutionContext.ShouldBuild = False
							End If
							If solutionContext.ShouldDeploy Then
								solutionContext.ShouldDeploy = False
							End If
						End If
					End If
				Next
			Next
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Returns "" whenever reading the property throws.
	''' </summary>
	Private Function VCRuleGetSafeValueString(cfgRule As Object, pName As String) As String
		Dim vres As String = ""
		Try
			vres = cfgRule.GetPropertyValue(pName)
		Catch ex As Exception
		End Try
		Return vres
	End Function

	''' <summary>
	''' Writes only when the value differs from the current one; a failed write is reported through
	''' builderMessage rather than thrown.
	''' </summary>
	Private Sub VCRuleSetSafeValueString(cfgRule As Object, pName As String, pValue As String)
		Dim vStr As String = ""
		vStr = VCRuleGetSafeValueString(cfgRule, pName)
		If pValue <> vStr Then
			Try
				cfgRule.SetPropertyValue(pName, pValue)
			Catch ex As Exception
				builderMessage(String.Format("Unable to set VCNMake property '{0}' to '{1}'", pName, pValue))
			End Try
		End If
	End Sub

	Friend Sub SetProjectVCCLCompilerPreProcessorDefs(oProject As Object, procDefList As List(Of String), ForcedIncludes As String)
		' Runs the worker synchronously on the VS main thread, blocking the caller until it
		' finishes.
		Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.Run(
			Async Function()
				Await Microsoft.VisualStudio.Shell.ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
				_SetProjectVCCLCompilerPreProcessorDefs(oProject, procDefList, ForcedIncludes)
			End Function)
	End Sub

	Friend Sub _SetProjectVCCLCompilerPreProcessorDefs(oProject As Object, procDefList As List(Of String), ForcedIncludes As String)

		Dim oProj As TorveZaProject = TorveZaProject.VMProject(oProject)
		Try
			Dim toErase As New List(Of String)
			' Keeps only definitions without a comma. Because toErase is a new list, the Add below
			' does not change the caller's list.
			For Each def As String In procDefList
				If def.IndexOf(",") = -1 Then
					toErase.Add(def)
				End If
			Next
			procDefList = toErase

			'add the intellisense procDef to the list of defs so that the ino/fnogide can change its actions
			procDefList.Add("_TORVEZA_INTELLISENSE")


			' For example, ["F_CPU=16000000L", "ARDUINO"] becomes
			' "F_CPU=16000000L;ARDUINO;_TORVEZA_INTELLISENSE".
			Dim sProcDefs As String = String.Join(";", procDefList.ToArray())
			Dim toolC As Object = Nothing
			Dim selectedSlnPlatform As String = GetProjectPlatform(oProj)

			' Folder-only projects use the VSCodeHelper object in place of the VC configuration's
			' compiler tool.
			If Not oProj.IsFolderOnly Then
				Dim cfg As Object = oProject.Object.Configurations.Item(selectedSlnPlatform)
				toolC = cfg.Tools.Item("VCCLCompilerTool")
			Else
				toolC = oProj.VSCodeHelper
			End If

			' Without a compiler tool nothing is changed; the user is told that compile and upload
			' still work.
			If toolC Is Nothing Then
				builderMessage(oProject.Name + ":  The wrong compiler is associated with this project. Please ensure this is a standard c++ project and not a make file or other type of project (see the VS project properties)" + vbCrLf + vbCrLf + "Intellisense and source files will not be discovered but compile and upload will still work.")
				Return
			End If

			' Each setting is compared before writing, so unchanged properties are left untouched.
			If toolC.ForcedIncludeFiles <> ForcedIncludes Then toolC.ForcedIncludeFiles = ForcedIncludes

			If Not oProj.IsFolderOnly Then
				' Preprocessed-file generation is set to 0 only for real VC projects.
				If toolC.GeneratePreprocessedFile <> 0 Then toolC.GeneratePreprocessedFile = 0
			End If

			Dim currentDefs As String = ""
			' If reading fails, currentDefs stays empty, so the new definitions are always
			' written.
			Try
				currentDefs = toolC.PreprocessorDefinitions
			Catch ex As Exception
			End Try


			' Turns off VC build logging if it is on. Any failure, such as an object without a
			' VCProjectEngine, is ignored.
			Try
				Dim VCProject As Object = toolC.VCProjectEngine
				Dim prjPlatforms = VCProject.Platforms
				Dim buildLogging = VCProject.BuildLogging

				If (buildLogging.Logging = True) Then buildLogging.Logging = False
			Catch ex As Exception
			End Try

			Dim _set As String
			_set = sProcDefs

			' The comparison ignores surrounding whitespace; a change is traced with old and new
			' values before writing.
			If (_set.Trim() <> currentDefs.Trim()) Then

				traceMessage("Compiler Defs have changed: Prev:=" + currentDefs + vbCrLf & "New:=" + _set)
				toolC.PreprocessorDefinitions = sProcDefs
			End If

		Catch ex As Exception
			traceMessage(String.Format("Unable to set C++ project settings{0}{1}", vbCrLf, ex.ToString()))
		End Try

	End Sub


	''' <summary>
	''' Reads a property of the active configuration as text, returning "" on any failure, including
	''' a missing property.
	''' </summary>
	Public Function GetVSProjectProperty(oProject As Object, propertyName As String) As String
		Dim vstring As String = ""
		Try
			Dim vvar As Object
			Dim vcfg As Configuration = oProject.ConfigurationManager.ActiveConfiguration
			vvar = vcfg.Properties.Item(propertyName)
			vstring = vcfg.Properties.Item(propertyName).Value.ToString()
		Catch
		End Try
		Return vstring
	End Function

	''' <summary>
	''' Evaluates a property string against the project's configuration for the current platform
	''' </summary>
	''' <param name="oProject">A reference to the active project or the project to work on</param>
	''' <param name="sIn"></param>
	''' <returns>The evaluated string</returns>
	Public Function GetVSEvaluatedPropertyString(oProject As Object, sIn As String) As String
		' Evaluate expands macros against the configuration for the project's platform. There is
		' no error handling, so a missing configuration throws to the caller.
		Dim oProjectConfigs = oProject.Object.Configurations
		Dim selectedSlnPlatform As String = GetProjectPlatform(oProject)
		Dim cfg As Object = oProjectConfigs.Item(selectedSlnPlatform)
		Return cfg.Evaluate(sIn)
	End Function


	''' <summary>
	''' Returns the directory path formed by the templated output directory
	''' </summary>
	''' <param name="oProject">A reference to the active project or the project to work on</param>
	''' <param name="sName"></param>
	''' <returns>The evaluated path or an empty string</returns>
	Public Function GetVSProjectOutputDirectory(oProject As Object, Optional sName As String = "") As String
		' Returns "" when neither output setting is enabled, Nothing for folder-only projects, and
		' "" on any error.
		Dim sRes As String

		Try
			If Not (AppSettings.CompilerCopyOutputToProject Or AppSettings.CompilerBuildInProjectBuildFolder) Then
				Return ""
			End If

			Dim vmProject As TorveZaProject = GetTorveZaProjectFromCacheOrNew(oProject)
			If vmProject.IsFolderOnly Then
				Return Nothing
			End If

			Dim oProjectConfigs = oProject.Object.Configurations

			Dim selectedSlnPlatform = GetProjectPlatform(oProject)
			Dim cfg As Object
			cfg = oProjectConfigs.Item(selectedSlnPlatform)
			Dim Res As String
			' "OutputDirectory" selects the output directory; any other name, including the
			' default "", selects the intermediate directory.
			Select Case sName
				Case "OutputDirectory"
					Res = cfg.OutputDirectory
				Case Else
					Res = cfg.IntermediateDirectory
			End Select
			If String.IsNullOrEmpty(Res) Then Return ""
			Res = cfg.Evaluate(Res)

			Dim FullDirStr As String = ""
			Dim pDirStr As String = ""
			' A UNC path (two leading separators) or a drive path (second char is the volume
			' separator, as in "C:\out") is used as is.
			If Res.StartsWith(Path.DirectorySeparatorChar & Path.DirectorySeparatorChar) Then
				FullDirStr = Res
			ElseIf Res.Length >= 2 AndAlso Res.Chars(1) = Path.VolumeSeparatorChar Then
				FullDirStr = Res
			Else
				' Each leading "..\" is removed and climbs one level from the project folder. For
				' a project at C:\a\b\p.vcxproj, "..\out" gives C:\a\b, then C:\a, and finally
				' C:\a\out.
				If Res.IndexOf("..\") <> -1 Then
					pDirStr = Path.GetDirectoryName(oProject.FullName)
					While (Res.StartsWith("..\"))
						Res = Res.Substring(3)
						pDirStr = Path.GetDirectoryName(pDirStr)
					End While
					FullDirStr = Path.Combine(pDirStr, Res)
				Else
					pDirStr = Path.GetDirectoryName(oProject.FullName)
					FullDirStr = Path.Combine(pDirStr, Res)
				End If
			End If

			sRes = FullDirStr
		Catch ex As Exception
			' After reporting, control jumps to ErrHandler, which returns "".
			builderMessage("Unable to get output directory for this project. Does this project contain a definition for the current solution configuration and platform?" + vbCrLf + ex.Message)
			GoTo ErrHandler

		End Try


		Return sRes

ErrHandler:
		Return ""
	End Function

#End Region
#End Region

#End Region


	Public Sub ExecCmdProgrammerSelected(commandName As String)
		' Removes the "ToolsProgrammer_" prefix, so "ToolsProgrammer_usbasp" gives "usbasp".
		Dim smth As String = commandName.Replace("ToolsProgrammer_", "")
		Me.SelectedProgrammerName = smth
	End Sub

	Public Sub ExecCmdIdeAndBoardSelected(ByVal oBoard As Board)
		' Switches the current MCU application when the board belongs to another one, then selects
		' the board by name with force set.
		If oBoard.Mcuapp IsNot SketchBase.mcuApplicationCurrent Then SketchBase.setCurrentMcuApp(oBoard.Mcuapp.getName())
		ExecCmdBoardSelected(oBoard.BoardName, True, "")
	End Sub

	Public Sub ExecCmdBoardSelected(commandName As String, Optional force As Boolean = False, Optional brdDesc As String = "")
		' Does nothing when there is no current application or it has no boards.
		If (SketchBase.CurrentMCUApplication Is Nothing OrElse Not SketchBase.CurrentMCUApplication.HasBoards) Then Exit Sub

		Dim brdName As String = commandName.Replace("VMBoard__", "")
		brdName = RevertMacroFriendlyBoardName(brdName)

		Dim mCurrentMenu = SketchBase.Boards.IndexOf(brdName)
		' The description is used only when the name is not found.
		If mCurrentMenu = -1 And Not String.IsNullOrEmpty(brdDesc) Then
			mCurrentMenu = SketchBase.CurrentMCUApplication.resolveBoardByDescription(brdDesc)
		End If

		' The index stays -1 and is passed to the editor as is; the status text reports that the
		' first board was chosen.
		If mCurrentMenu = -1 Then
			Helper.VSPackage.StatusBarText = "The first available board has been selected."
		End If

		'//do the choose board by command name
		SketchEditor.SelectedBoardIndex = mCurrentMenu
		Dim oBoard As Board = SketchEditor.SelectedBoard
		DefaultBoard = oBoard
		Me.BuilderWrapper = Nothing

		' UI notification failures are ignored so the project update below still runs.
		Try
			OnQueryUICurrentBoardChanged(oBoard)
			OnQueryUICurrentBoardDebugOptionsChanged(oBoard)
		Catch
		End Try

		Try
			Dim oProject As Project = Nothing

			' Prefers the active project, then the startup-or-active project; each is used only if
			' it is a sketch project, and otherwise nothing is updated.
			If IsSketchProject(ActiveProject) Then
				oProject = ActiveProject
			ElseIf IsSketchProject(StartupOrActiveProject) Then
				oProject = DirectCast(StartupOrActiveProject, Project)
			End If

			If oProject Is Nothing Then Exit Sub

			Me.SetProjectBoardProperties(oProject, oBoard)
			If IsShowingLinkedFiles(oProject) Then ShowAllExtraFiles(oProject)
			Me.ProjectIntelliRefreshRequired = True
		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' Mirrors the folders under arduinoFolder into virtual folders under pi and adds .cpp, .c, .h,
	''' .hh and .hpp files. When link is True, the original files are added and .c files are
	''' skipped. Otherwise local directories are created and file paths are rebased from di to
	''' dirPath. SourceShortCutLevel is a shared depth counter: the top call resets it, each call
	''' adds one and removes one on exit, and subfolder calls stop at IDEMaxCoreShortCutLevels. With
	''' a maximum of 2, the top call handles depth-1 folders and the child call handles depth-2
	''' folders. Deeper calls exit.
	''' </summary>
	Public Sub AddSourcesRecurring(ByVal pi As ProjectItem, ByVal arduinoFolder As DirectoryInfo, ByVal link As Boolean, ByVal localFolderPath As String, Optional ByVal isSubFolder As Boolean = False)

		If Not isSubFolder Then
			SourceShortCutLevel = 0
		Else
			If SourceShortCutLevel >= AppSettings.IDEMaxCoreShortCutLevels Then
				SetStatusbarMessage("The max source folder level was reached. Some sources will not be shown (see 'tools>options>visual micro>ide>show/hide core max levels' for more info)", False, False, 0, 0, 0)
				Application.DoEvents()
				System.Threading.Tasks.Task.Yield()
				' This exit happens before the increment, so the counter stays balanced.
				Exit Sub
			End If
		End If

		SourceShortCutLevel += 1

		Try
			For Each di As DirectoryInfo In arduinoFolder.GetDirectories
				Dim dirPath As String
				' Directories whose names contain a dot, such as ".git", are skipped.
				If di.Name.IndexOf(".") = -1 Then
					dirPath = Path.Combine(localFolderPath, di.Name)
					If Not link Then
						Try
							If Not Directory.Exists(dirPath) Then Directory.CreateDirectory(dirPath)
						Catch ex As Exception
						End Try
					End If

					Dim newPi As ProjectItem = Nothing
					Try
						newPi = pi.ProjectItems.Item(di.Name)
					Catch ex As Exception
					End Try
					If newPi Is Nothing Then
						newPi = pi.ProjectItems.AddFolder(di.Name, EnvDTE.Constants.vsProjectItemKindVirtualFolder)
						Application.DoEvents()
					End If
					For Each Fi As FileInfo In di.GetFiles("*.*")
						' Matches ";ext;" against the delimited list. A file without an extension
						' produces ";;", which never matches.
						If ";.cpp;.c;.h;.hh;.hpp;".IndexOf(";" + Fi.Extension.ToLower() + ";") <> -1 Then

							' A file is added only if no file of that name exists under the folder
							' item's first file name.
							Dim name As String = Path.Combine(newPi.FileNames(0), Fi.Name)

							If Not File.Exists(name) Then
								SetStatusbarMessage("Adding temporary link : " & Fi.FullName, False, False, 0, 0, 0)

								If link Then
									If Fi.Extension.ToLower() = ".c" Then Continue For
									newPi.ProjectItems.AddFromFile(Fi.FullName)
								Else
									newPi.ProjectItems.AddFromFile(Fi.FullName.Replace(di.FullName, dirPath))
								End If
								Application.DoEvents()
								System.Threading.Tasks.Task.Yield()
							End If

						End If
					Next
					AddSourcesRecurring(newPi, New DirectoryInfo(di.FullName), link, dirPath, True)
				End If
			Next

		Catch ex As Exception

		End Try
		' Errors are caught above, so this decrement always pairs with the increment.
		SourceShortCutLevel -= 1
	End Sub
End Class
