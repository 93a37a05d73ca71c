' Generates an IntelliSense header for a sketch and keeps it registered in the Visual Studio
' project. It also provides helpers that store project settings and find the active or startup
' project. RefreshIntellisenseOfSketch reuses or builds a SketchBuilder and gathers preprocessor
' defines from the selected board, the per-configuration settings and the stored project settings.
' It writes those defines, plus prototypes and includes, into a dot-prefixed header in a project
' subfolder, then adds that header to the project if it is not already there. Project settings are
' child elements of one XML string held in the project's "VisualMicroSettings" property.
#Region " Imports "

Imports System.Environment
Imports Atmel.Studio.Services
Imports EnvDTE
Imports EnvDTE80
Imports System.Reflection
Imports Visual.Micro.TorneZaAPI.debug
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports Visual.Micro.Resources
Imports Visual.Micro.MCUCore
Imports Visual.Micro.ProgramConfiguration
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TaskDialog
Imports Visual.Micro.Visual.Studio.Arduino.Tools
Imports System.Windows.Forms
Imports extensibility
Imports System.Configuration
Imports Microsoft.VisualStudio.CommandBars.Wrapper
Imports System.Linq
Imports Microsoft.Win32
Imports System.Reflection.Emit
#End Region

Partial Public Class AddInApp
	Inherits IdeMessageConsumer
	Implements IWin32Window

#Region " Fields "


#End Region

#Region " Intellisense "

	''' <summary>
	''' Regenerates the sketch's IntelliSense header. A caller-supplied builder is used as is;
	''' otherwise a new one is created and built first. Any Return inside the outer Try skips
	''' NotifyVA at the end, so NotifyVA runs only when the method reaches its end or an exception
	''' is caught.
	''' </summary>
	Private Sub RefreshIntellisenseOfSketch(ByVal oProject As Project, Optional ByVal sk As SketchBuilder = Nothing)

		' Cleared first, so the pending refresh counts as handled even when one of the early exits
		' below is taken.
		ProjectIntelliRefreshRequired = False


		Dim specifiedSketch As Boolean = False
		If (sk IsNot Nothing) Then
			specifiedSketch = True
		End If

		Try

			Dim sketch As String = GetSketchFullName(oProject)
			If sketch = "" Then Return

			Dim selBoard As Board = SelectedBoard(oProject)

			If (sk Is Nothing) Then
				sk = getNewSketchBuilder(oProject)
				Try
					' A false result stops the refresh. An exception from build is only reported,
					' and generation then continues with the unbuilt builder.
					If (Not sk.build(True)) Then
						builderMessage("Intellisense build failed")
						Return
					End If
				Catch ex As Exception
					builderMessage("Intellisense build error: " & ex.Message)
				End Try
			End If
			' Without board preferences no defines or core paths can be produced, so the user is
			' told and nothing is written.
			If (SketchEditor.getBoardPreferences() Is Nothing) Then
				CompilerOutputWindowPane.OutputString(
					"Visual Micro found a missing or redundant board selection" & Environment.NewLine())
				CompilerOutputWindowPane.OutputString(
					"Please ensure a valid micro-controller application and board are selected" & Environment.NewLine())
				Return
			End If
			' The active builder and include paths are set before any header content is produced.
			SketchEditor.ActiveBuilder = sk
			SKB_SetProjectIncludePaths(oProject, sk)
			' Only builders with a pde preprocessor (ino/pde sketches) get generated prototypes
			' written into the header further down.
			Dim IsIno As Boolean = sk.pdePreProcessor IsNot Nothing
			If (IsIno) Then
				Dim isNewSketch As Boolean = (AppSettings.CompilerVerbose And Not specifiedSketch)

			End If

			Dim oFile As New FileInfo(sketch)
			Dim oPrj As New FileInfo(oProject.FullName)
			Dim HeaderPath As String
			' For a sketch in folder "Blink" the header becomes "<project
			' dir>\<VMICRO_AppShortTitle>\.Blink.vsarduino.h".
			Dim HeaderName As String = "." & oFile.Directory.Name & ".vsarduino"
			Dim ArduinoFolder As New System.IO.DirectoryInfo(oPrj.Directory.FullName & "\" & VMICRO_AppShortTitle)
			If Not ArduinoFolder.Exists Then
				Try
					ArduinoFolder.Create()
				Catch ex As Exception
					MsgBox("Unable to create folder: " & ArduinoFolder.FullName)
					Return
				End Try
			End If


			' The header is built in memory so it can be compared with the existing file before
			' anything is written.
			Dim sIntellisense As New StringWriter
			sIntellisense.WriteLine("/* ")
			sIntellisense.WriteLine("	Editor: http://www.sketch-editor.example")
			sIntellisense.WriteLine(
				"	        visual micro and the arduino ide ignore this code during compilation. this code is automatically maintained by visualmicro, manual changes to this file will be overwritten")
			sIntellisense.WriteLine(
				"	        the contents of the Visual Micro sketch sub folder can be deleted prior to publishing a project")
			sIntellisense.WriteLine(
				"	        all non-arduino files created by visual micro and all visual studio project or solution files can be freely deleted and are not required to compile a sketch (do not delete your own code!).")
			sIntellisense.WriteLine(
				"	        note: debugger breakpoints are stored in '.sln' or '.asln' files, knowledge of last uploaded breakpoints is stored in the upload.vmps.xml file. Both files are required to continue a previous debug session without needing to compile and upload again")
			sIntellisense.WriteLine("	")
			sIntellisense.WriteLine(
				"	Hardware: " & selBoard.BoardDesc & ", Platform=" & selBoard.TargetPlatform.Name & ", Package=" &
				selBoard.TargetPackage.getName())
			sIntellisense.WriteLine("*/")

			sIntellisense.WriteLine()

			Dim boardProcessors As New List(Of String)

			If (selBoard.PropertyValue("build.mcu").IndexOf("-") = -1 AndAlso
				selBoard.PropertyValue("build.mcu").IndexOf("-") = -1) Then

				Dim sArch As String
				' An architecture name containing a hyphen cannot appear in a macro, so build.arch
				' is used instead.
				If selBoard.ArchitectureName.IndexOf("-") > - 1 Then
					sArch = selBoard.get("build.arch")
				Else
					sArch = selBoard.ArchitectureName
				End If
				If sArch.IndexOf("-") = -1 Then

					Try
						Dim MCU As String = ""
						' Example: build.mcu "atmega328p" with arch "avr" gives T1
						' "__AVR_ATmega328p__" and T2 "__AVR_ATmega328P__"; they differ, so both
						' are added. A build.mcu shorter than two characters throws here, the
						' exception is swallowed, and no processor defines are added.
						MCU = (selBoard.PropertyValue("build.mcu").Substring(0, 2).ToUpper &
							   selBoard.PropertyValue("build.mcu").Substring(2))
						' Spaces, brackets, dots, colons and slashes would produce an invalid
						' macro name, so such architectures are skipped.
						If sArch.IndexOf(" ") = -1 And sArch.IndexOf("(") = -1 And sArch.IndexOf(" ") = -1 And
							sArch.IndexOf(".") = -1 And sArch.IndexOf(":") = -1 And sArch.IndexOf("\") = -1 And
							sArch.IndexOf("/") = -1 Then
							Dim T1 As String = "__" & sArch.ToUpper & "_" & MCU & "__"
							boardProcessors.Add(T1)

							Dim T2 As String = "__" & sArch.ToUpper & "_" &
											   selBoard.PropertyValue("build.mcu").ToUpper.Replace("MEGA", "mega") & "__"
							If T1 <> T2 Then boardProcessors.Add(T2)

						End If

					Catch ex As Exception

					End Try
				End If
			End If

			Dim boardSpeed As String = selBoard.PropertyValue("build.f_cpu")

			Dim PlatformPreProcessor As String = ""

			Try


				Dim arch As String = GetProjectPlatform(oProject)

				' Settings are read for the current solution platform's configuration. Any failure
				' in this block leaves PlatformPreProcessor empty and adds no debug defines.
				Dim mcuPlatformInfo As New ProgramSettings(sketch, "Configuration." & GetSolutionPlatform)

				PlatformPreProcessor = mcuPlatformInfo.GetCompileProperty("ConfigurationAdditionalPreProcessor")


				Dim VMDebugLevel As String = mcuPlatformInfo.GetCompileProperty("ConfigurationDefineDebugConstant")
				Dim _debugLevel As Integer = 0
				' A non-numeric or missing level leaves 0, so _DEBUG is defined only for positive
				' levels.
				Integer.TryParse(VMDebugLevel, _debugLevel)


				If (_debugLevel > 0) Then
					boardProcessors.Add("_DEBUG=" & _debugLevel.ToString())
				End If


				If (mcuPlatformInfo.GetDebugProperty("DebugEnabled") = "1") Then
					boardProcessors.Add("_VMDEBUG=1")
				End If

			Catch ex As Exception

			End Try

			boardProcessors.Add("ARDUINO=" & SketchBase.CurrentMCUApplication.getIdeVersion().ToString)
			boardProcessors.Add("ARDUINO_MAIN")

			If boardSpeed <> "" Then
				boardProcessors.Add("F_CPU=" & boardSpeed)
			End If
			' The platform name defaults to "avr" when the property is absent; only non-avr
			' platforms get printf mapped to iprintf.
			If SketchEditor.getBoardPreferences().get("vm.platformname.name", "avr") <> "avr" Then
				boardProcessors.Add("printf=iprintf")
			End If
			' For example, platform "sam" adds "__SAM__".
			boardProcessors.Add(
				"__" & SketchEditor.getBoardPreferences().get("vm.platformname.name", "avr").ToUpper() & "__")
			' The stored project defines and the configuration defines are joined with ";". For
			' example, "A=1" and "B" become "A=1;B".
			Dim String1 As String = GetProjectStringProperty("VM_ADDITIONAL_PREPROC", oProject)

			If ((String1 <> "") And (PlatformPreProcessor <> "")) Then
				String1 = String1 & ";"
			End If
			String1 = String1 & PlatformPreProcessor

			Try
				' A compiler-property define is appended only if its name occurs nowhere in
				' String1. This is a substring test, so an existing "FOO_BAR=1" also blocks a
				' define named "FOO".
				Dim defines As List(Of String) = SketchEditor.getBoardPreferences().GetDefinesFromCompilerProperty()
				For Each define As String In defines
					Dim dd() As String = define.Split("="c)
					If String1.IndexOf(dd(0)) = -1 Then
						If Not String.IsNullOrEmpty(String1) Then
							String1 += ";"
						End If
						String1 += define
					End If
				Next
			Catch ex As Exception
			End Try

			If (String1 <> "") Then
				' Entries are trimmed, and empty ones from stray or trailing semicolons are
				' dropped.
				Dim adps() As String = String1.Split(";"c)
				For Each s As String In adps
					If s.Trim() <> "" Then
						boardProcessors.Add(s.Trim())
					End If
				Next
			End If

			' Sets the SKETCH variable for this process to the builder's sketch name.
			Environment.SetEnvironmentVariable("SKETCH", sk.getName)

			' The list is handed to the board, which may add its own entries before they are
			' written.
			selBoard.getPreProcessorsForCodeSense(boardProcessors)
			Dim MissingDefines As New List(Of String)

			' Except returns distinct elements, so MissingDefines becomes a duplicate-free copy of
			' the collected defines; it is later written into the project's compiler settings.
			MissingDefines = boardProcessors.Except(MissingDefines).ToList()

			For Each sKey As String In boardProcessors
				' "F_CPU=16000000L" becomes "#define F_CPU 16000000L". Every "=" becomes a space
				' and any "/D" text is removed.
				sIntellisense.WriteLine("#define " & sKey.Replace("=", " ").Replace("/D", ""))
			Next

			' Gives the parser a body for the C++ pure-virtual handler.
			sIntellisense.WriteLine("extern ""C"" void __cxa_pure_virtual() {;}")

			Dim code As New SketchCompilerArduino(sk)

			If (IsIno) Then sIntellisense.WriteLine(sk.pdePreProcessor.getPrototypesAsSource())

			If (SketchEditor.getBoardPreferences() IsNot Nothing) Then
				If (SketchEditor.getBoardPreferences().HasVariant) Then
					Try
						' include variant header if exists
						Dim voa As New DirectoryInfo(SketchEditor.getBoardPreferences().boardVariantFullPath)
						' Variant headers are included by full path; files whose names start with
						' a dot are skipped.
						For Each f As FileInfo In voa.GetFiles("*.h")
							If f.Name.IndexOf(".") <> 0 Then
								sIntellisense.WriteLine("#include """ & f.FullName & """ ")
							End If
						Next
						For Each f As FileInfo In voa.GetFiles("*.hh")
							If f.Name.IndexOf(".") <> 0 Then
								sIntellisense.WriteLine("#include """ & f.FullName & """ ")
							End If
						Next
					Catch ex As Exception
						MsgBox(
							"Error reading variants path" & vbNewLine & SketchEditor.getBoardPreferences().boardVariantFullPath,
							MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
					End Try
				End If
				' The core header is included unless the board sets build.nocore to "true".
				If SketchEditor.getBoardPreferences().get("build.nocore") <> "true" Then
					sIntellisense.WriteLine(
						"#include """ & sk.corePath & "\" & SketchEditor.getBoardPreferences().includeCoreHeaderName & """")
				End If

			End If

			' now enumerate and add all files to intellisence including non ino/pde files
			AppendIntellisenseFileIncludeSource(sIntellisense, sk)


			HeaderPath = ArduinoFolder.FullName & "\" & HeaderName & ".h"
			Dim IntellisenseFile As New FileInfo(HeaderPath)

			' If the file already holds identical content and the project already lists it under
			' the subfolder, the method returns. That skips the status update, the write and the
			' project changes.
			If IntellisenseFile.Exists Then
				Dim reContent As String = File.ReadAllText(HeaderPath)
				Dim sameContent As Boolean = (reContent = sIntellisense.ToString())
				If (sameContent) Then
					Try
						Dim prjItem As ProjectItem = oProject.ProjectItems.Item(VMICRO_AppShortTitle)
						prjItem = prjItem.ProjectItems.Item(IntellisenseFile.Name)
						If (prjItem IsNot Nothing) Then
							Return
						End If
					Catch ex As Exception
					End Try
				End If
			End If

			Dim buildSubTitle As String = "Sketch '" & oProject.Name & "' on board '" & selBoard.BoardDesc & "'"
			App.StatusBar.Text = buildSubTitle

			Try
				' The header file and the project's preprocessor definitions are updated together;
				' a failure in either shows a message and ends the refresh.
				System.IO.File.WriteAllText(IntellisenseFile.FullName, sIntellisense.ToString())

				' rewrite vcproj file to include defines
				SetProjectVCCLCompilerPreProcessorDefs(oProject, MissingDefines, IntellisenseFile.FullName)
			Catch ex As Exception
				MsgBox("Unable to write intellisense of sketch" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
				Return
			End Try

			Dim isVM_VASProject As Boolean = False
			Dim intellisenseAlreadyInProject As Boolean = True
			Dim oRefreshItem As ProjectItem


			If (Not isVM_VASProject) Then
				oRefreshItem = FindProjectItem(oProject, IntellisenseFile.FullName)

				' With AlwaysReAddHeader set, any existing project item is removed so it is added
				' again below.
				Dim alwaysReAddHeaderToProject As Boolean = AppSettings.AlwaysReAddHeader
				If (alwaysReAddHeaderToProject) Then
					If (oRefreshItem IsNot Nothing) Then
						oRefreshItem.Remove()
						oRefreshItem = Nothing
					End If
				End If


				Try


					If (oRefreshItem Is Nothing) Then

						Dim arduinoProjectItem As ProjectItem = Nothing

						Try
							' Either call may fail on its own. The lookup by folder name runs even
							' if the add threw, so an already existing folder is still found.
							arduinoProjectItem = oProject.ProjectItems.AddFolder(IntellisenseFile.DirectoryName,
																				 "{6BB5F8EF-4483-11D3-8BCF-00C04F8EC28C}")
						Catch ex As Exception
						End Try
						Try
							arduinoProjectItem = oProject.ProjectItems.Item(IntellisenseFile.Directory.Name)
						Catch ex As Exception
						End Try
						Try
							If (arduinoProjectItem IsNot Nothing) Then
								' Add headerfile to project
								oRefreshItem = arduinoProjectItem.ProjectItems.AddFromFile(IntellisenseFile.FullName)
								Try
									If (arduinoProjectItem IsNot Nothing) Then
										' The subfolder node is collapsed after the header is
										' added.
										CollapseProjectItemNode(arduinoProjectItem)
									End If
								Catch ex As Exception
								End Try
							End If
						Catch ex As Exception
						End Try
					End If
				Catch ex As Exception
					MsgBox("Unable to add intellisense of sketch to the current project" & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, VMICRO_AppShortTitle)
					Return
				End Try

				' This branch opens the header in an editor and replaces its whole text with the
				' generated content, then closes and saves it.
				If (oRefreshItem IsNot Nothing And intellisenseAlreadyInProject = False) Then
					If (oRefreshItem.IsOpen(EnvDTE.Constants.vsViewKindAny) = False) Then
						oRefreshItem.Open(EnvDTE.Constants.vsViewKindCode)
					End If
					Dim doc As Document = oRefreshItem.Document
					Dim objTxtDoc As TextDocument = doc.Object("")
					Dim objTxtSel As TextSelection = objTxtDoc.Selection

					objTxtSel.GotoLine(1, True)
					objTxtSel.SelectAll()
					Try
						If (Not objTxtSel.IsEmpty) Then
							'the string writer always seems to add a phantom character for cr or nl when there should be none
							objTxtSel.Text.Remove(1)
						End If
						objTxtSel.Insert(sIntellisense.ToString(), vsInsertFlags.vsInsertFlagsCollapseToEnd)
						objTxtSel.GotoLine(1, True)
					Catch ex As Exception
						MsgBox("Intellisense is unable to alter the code of item " & oRefreshItem.Name, MsgBoxStyle.OkOnly, Nothing)
						Return
					End Try
					'make sure the document close does not prompt to save
					oRefreshItem.Document.Close(vsSaveChanges.vsSaveChangesYes)
					Try
						oRefreshItem.Save("")
					Catch ex As Exception
					End Try
				End If
			End If

		Catch ex As Exception
			' Details go to the status output only in verbose mode, but every exception is traced.
			If (AppSettings.CompilerVerbose) Then
				statusMessage(ex.Message & Environment.NewLine & ex.ToString())
			End If
			TraceWrite("*RefreshIntellisense", ex.ToString(), False)
		End Try
		NotifyVA()
	End Sub


	''' <summary>
	''' Has an empty body, so calls to it do nothing.
	''' </summary>
	Public Sub NotifyVA()
	End Sub

	''' <summary>
	''' Writes one angle-bracket include per file, using only the file name, so resolution depends
	''' on the project include paths.
	''' </summary>
	Private Sub AppendIntellisenseFileIncludeSource(ByVal sWriter As IO.StringWriter, ByVal fl As List(Of FileInfo))
		For Each f As FileInfo In fl
			sWriter.WriteLine("#include <" & f.Name & ">")
		Next

	End Sub


	''' <summary>
	''' Each code file known to the builder is included by bare file name, in the order of the
	''' builder's code dictionary values.
	''' </summary>
	Private Sub AppendIntellisenseFileIncludeSource(ByVal sWriter As IO.StringWriter, ByVal sk As SketchBuilder)
		'enumerate sketch code, findout the sketch file name and then add to the intellisence file
		Dim sc As SketchCode
		For Each sc In sk.getCode().Values
			sWriter.WriteLine("#include <" & sc.getFile().Name() & ">")
		Next
	End Sub

	''' <summary>
	''' Open editor windows are closed without saving before removal, so unsaved edits to that file
	''' are discarded.
	''' </summary>
	Friend Sub ForceCloseAndRemoveFileFromProject(ByVal oProject As Project, ByVal fn As String)

		Dim pi As ProjectItem = ProjectContainsItem(oProject, fn)
		If (pi IsNot Nothing) Then
			If (pi.IsOpen(EnvDTE.Constants.vsViewKindAny)) Then
				For Each neww As Window In pi.Document.Windows
					neww.Close(vsSaveChanges.vsSaveChangesNo)
				Next
			End If
			pi.Remove()
		End If
	End Sub

	''' <summary>
	''' Returns the existing item when present, so repeated calls never add the same file twice.
	''' </summary>
	Friend Function AddFileToProject(ByVal oProject As Project, ByVal fileName As String) As ProjectItem
		Dim item As ProjectItem = ProjectContainsItem(oProject, fileName)
		If (item Is Nothing) Then
			' Add headerfile to project
			item = oProject.ProjectItems.AddFromFile(fileName)
		End If
		Return item
	End Function

	''' <summary>
	''' Only ArgumentException from the lookup is turned into Nothing; other exceptions reach the
	''' caller.
	''' </summary>
	Public Function ProjectContainsItem(ByVal p As Project, ByVal fileName As String) As ProjectItem
		Try
			Dim item As ProjectItem = FindProjectItem(p, fileName)
			Return item
		Catch ex As ArgumentException
			Return Nothing
		End Try
	End Function


	''' <summary>
	''' Stores one named value as an element in the project's settings XML. A null project is
	''' ignored and a null value is stored as empty. A missing element is created, an unchanged
	''' value skips the write, and the write applies to all configurations. Any failure is silently
	''' ignored.
	''' </summary>
	Public Sub AddPersistedProjectProperty(ByVal sName As String, ByVal sValue As String, ByVal oProject As Project)
		If (oProject Is Nothing) Then
			Return
		End If
		If sValue Is Nothing Then
			sValue = ""
		End If
		Dim prj As IProjectHandle = oProject.Object
		Try
			Dim vamSettings As String = prj.GetProperty("VisualMicroSettings")
			If vamSettings = "" Then
				vamSettings = "<VisualMicroSettings></VisualMicroSettings>"
			End If
			' Namespace attributes are stripped so SelectSingleNode can match the bare element
			' name without a namespace manager.
			vamSettings = vamSettings.Replace("xmlns=""http://schemas.microsoft.com/developer/msbuild/2003""", "")
			vamSettings = vamSettings.Replace("xmlns=""""", "")
			Dim doc As New Xml.XmlDocument
			' No resolver is set, so external references in the XML are not fetched.
			doc.XmlResolver = Nothing
			doc.LoadXml(vamSettings)
			Dim root As XmlNode = doc.DocumentElement()
			Dim prop As XmlNode = root.SelectSingleNode(sName)
			If prop Is Nothing Then
				prop = doc.CreateElement(sName)
				root.AppendChild(prop)
			End If
			If prop.InnerText = sValue Then
				Return
			End If
			If prop.InnerText = sValue Then
				Return
			End If
			prop.InnerText = sValue
			prj.SetPropertyForAllConfiguration("VisualMicroSettings", doc.InnerXml)

		Catch ex As Exception
		End Try
	End Sub

	Public Sub SetProjectStringProperty(ByVal sName As String, ByVal oProject As Project, ByVal sValue As String)
		AddPersistedProjectProperty(sName, sValue, oProject)
	End Sub

	''' <summary>
	''' Returns "" for a null project, a missing element, or XML that fails to parse. sName is used
	''' as an XPath expression, so it must be a plain element name.
	''' </summary>
	Public Function GetProjectStringProperty(ByVal sName As String, ByVal oProject As Project) As String
		If (oProject Is Nothing) Then
			Return ""
		End If
		Dim prj As IProjectHandle = oProject.Object
		Try
			Dim vamSettings As String = prj.GetProperty("VisualMicroSettings")
			If vamSettings = "" Then
				vamSettings = "<VisualMicroSettings></VisualMicroSettings>"
			End If
			vamSettings = vamSettings.Replace("xmlns=""http://schemas.microsoft.com/developer/msbuild/2003""", "")
			vamSettings = vamSettings.Replace("xmlns=""""", "")
			Dim doc As New Xml.XmlDocument
			doc.XmlResolver = Nothing
			doc.LoadXml(vamSettings)
			Dim root As XmlNode = doc.DocumentElement()
			Dim prop As XmlNode = root.SelectSingleNode(sName)
			If prop IsNot Nothing Then
				Return prop.InnerText
			End If
			Return ""
		Catch ex As Exception
		End Try
		Return ""
	End Function

	''' <summary>
	''' Read-only wrapper over GetProjectStringProperty with the arguments in the opposite order.
	''' </summary>
	Public ReadOnly Property PersistedProjectProperty(ByVal oProject As Project, ByVal sName As String) As String
		Get
			If (oProject Is Nothing) Then
				Return ""
			End If
			Return GetProjectStringProperty(sName, oProject)
		End Get
	End Property


#End Region


#Region " Properties "
	''' <summary>
	''' Gets the application object.
	''' </summary>
	Public ReadOnly Property AppObject() As DTE
		Get
			Return Me._applicationObject
		End Get
	End Property

	''' <summary>
	''' Gets the add-in instance.
	''' </summary>
	Public ReadOnly Property AddInInstance() As AddIn
		Get
			Return Me._addInInstance
		End Get
	End Property

	Public ReadOnly Property AddInConfigPath() As String
		Get
			Return _VSAddInConfigPath
		End Get
	End Property

	''' <summary>
	''' Uses the first startup project. No open solution or no startup project makes the lookup
	''' throw, which is caught and yields Nothing.
	''' </summary>
	Private ReadOnly Property StartupProject() As Project
		Get
			Try
				' get start-up project
				Dim SB As SolutionBuild = App.Solution.SolutionBuild
				Return App.Solution.Projects.Item(SB.StartupProjects(0))

			Catch ex As Exception
			End Try
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Prefers the active project and falls back to the startup project; StartupOrActiveProject
	''' below uses the opposite order.
	''' </summary>
	Public ReadOnly Property ActiveOrStartUpProject() As Project
		Get
			Dim ap As Project = ActiveProject
			If (ap Is Nothing) Then
				ap = StartupProject
			End If
			Return ap
		End Get
	End Property

	Public ReadOnly Property StartupOrActiveProject() As Project
		Get
			Dim ap As Project = StartupProject
			If (ap Is Nothing) Then
				ap = ActiveProject
			End If
			Return ap
		End Get
	End Property

	''' <summary>
	''' The first selected solution project is returned without any sketch check. The active
	''' document's project is returned only if it is a sketch project. Any failure yields Nothing.
	''' </summary>
	Public ReadOnly Property ActiveProject() As Project
		Get
			Try

				Dim proj As Project = Nothing
				If (AppObject.ActiveSolutionProjects) IsNot Nothing AndAlso AppObject.ActiveSolutionProjects.Length() > 0 Then
					proj = CType(AppObject.ActiveSolutionProjects.GetValue(0), Project)
					Return proj
				End If
				Try
					proj = CType(AppObject.ActiveDocument.ProjectItem.ContainingProject, Project)
					If (proj IsNot Nothing) Then
						If (IsSketchProject(proj)) Then
							Return proj
						End If
					End If
				Catch ex As Exception
				End Try
			Catch ex As Exception
			End Try
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Returns the same objects as AppObject and AddInInstance.
	''' </summary>
	Public ReadOnly Property thisApplication() As DTE
		Get
			Return Me._applicationObject
		End Get
	End Property

	Public ReadOnly Property thisAddInInstance() As AddIn
		Get
			Return Me._addInInstance
		End Get
	End Property

	Public ReadOnly Property CommandBars() As Global.Microsoft.VisualStudio.CommandBars.CommandBars
		Get
			Return Me._CommandBars
		End Get
	End Property

#End Region

#Region " Methods "

	''' <summary>
	''' Pumps pending window messages so the UI stays responsive during long work. Other event
	''' handlers can run during the call, and any exception is swallowed.
	''' </summary>
	Public Sub UIYield()
		Try
			System.Windows.Forms.Application.DoEvents()
		Catch ex As Exception

		End Try
	End Sub


#End Region

End Class
