' Keeps a sketch's Visual Studio C++ project settings in step with the selected board. It finds or
' creates folder items in the project tree, decides from the board's "debug.tool" preference
' whether GDB debugging applies, and turns off build and deploy for the project's solution context
' on its platform. It also writes the compiler tool, IntelliSense and remote Linux compiler
' properties from the sketch build info. Most methods take the project as a late-bound Object and
' call it through automation. Most failures are swallowed, so a missing item or property leaves
' that setting unchanged, and most property writes happen only when the new value differs from the
' current one.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.McuUtils
Imports Visual.Micro.Processing.Sketch
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.listeners
Imports Visual.Micro.TorneZaAPI.attachers
Imports Visual.Micro.TorneZaAPI.editor
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.IntellisenseHelper
Imports Visual.Micro.Debugger.VisualStudio.Data.Extensions
Imports Visual.Micro.torveZaProjectConvertToLinux
Imports Visual.Micro.VisualStudio.Arduino
Imports Visual.Micro.Utils
Imports System.IO
Imports Visual.Micro.Libraries

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IWin32Window, IdeMessageConsumer

#Region " VC++ (Linux GDB) Specific Code"
    ''' <summary>
    ''' Walks src, then kind, then libraries, adding each folder that is missing, where kind is
    ''' "_micro-api-readonly" when linkedFiles is True and "_micro-api" otherwise. A Nothing project
    ''' falls back to ActiveProject, and the result is Nothing when there is no project or src
    ''' cannot be found or created.
    ''' </summary>
    Private Function GetLibSolutionProjectItem(ByVal oProject As EnvDTE.Project, Optional ByVal linkedFiles As Boolean = True) As EnvDTE.ProjectItem
        If oProject Is Nothing Then
            oProject = ActiveProject
        End If
        If oProject Is Nothing Then
            Return Nothing
        End If

        Dim oFolder As EnvDTE.ProjectItem = Nothing
        Dim oLibs As EnvDTE.ProjectItem = Nothing
        Dim kind As String
        ' ProjectItems.Item throws when the name is absent, so the empty Catch leaves oFolder as
        ' Nothing and lets the next step add the folder.
        Try
            oFolder = oProject.ProjectItems.Item("src")
        Catch ex As Exception

        End Try
        If oFolder Is Nothing Then
            Try
                oFolder = oProject.ProjectItems.AddFolder("src")
            Catch ex As Exception

            End Try
        End If
        If oFolder Is Nothing Then
            Return Nothing
        End If

        If linkedFiles = True Then
            kind = "_micro-api-readonly"
        Else
            kind = "_micro-api"
        End If

        Try
            oLibs = oFolder.ProjectItems.Item(kind)
        Catch ex As Exception

        End Try
        If oLibs Is Nothing Then
            oLibs = oFolder.ProjectItems.AddFolder(kind)
        End If
        If oLibs Is Nothing Then
            Return Nothing
        End If

        ' Descends one level so the "libraries" lookup below runs inside the kind folder.
        oFolder = oLibs
        Try
            oLibs = oFolder.ProjectItems.Item("libraries")
        Catch ex As Exception

        End Try
        If oLibs Is Nothing Then
            oLibs = oFolder.ProjectItems.AddFolder("libraries")
        End If
        Return oLibs
    End Function

    ''' <summary>
    ''' Returns _libraries\GroupName, adding the group folder when absent. When _libraries itself is
    ''' first created it is seeded with Core, Board, User and Parent, so those group names are found
    ''' on the later lookup rather than added again.
    ''' </summary>
    Private Function GetLibGroupProjectItem(ByVal GroupName As String, Optional ByVal oProject As EnvDTE.Project = Nothing) As EnvDTE.ProjectItem
        If oProject Is Nothing Then
            oProject = ActiveProject
        End If
        If oProject Is Nothing Then
            Return Nothing
        End If
        Dim oLibs As EnvDTE.ProjectItem = Nothing
        Dim oLib As EnvDTE.ProjectItem = Nothing

        Try
            oLibs = oProject.ProjectItems.Item("_libraries")
        Catch ex As Exception

        End Try

        oLib = Nothing
        If oLibs Is Nothing Then
            Dim oGroup As EnvDTE.ProjectItem
            oLibs = oProject.ProjectItems.AddFolder("_libraries")
            oGroup = oLibs.ProjectItems.AddFolder("Core")
            oGroup = oLibs.ProjectItems.AddFolder("Board")
            oGroup = oLibs.ProjectItems.AddFolder("User")
            oGroup = oLibs.ProjectItems.AddFolder("Parent")
        End If

        If oLibs Is Nothing Then
            Return Nothing
        End If

        Try
            oLib = oLibs.ProjectItems.Item(GroupName)
        Catch ex As Exception

        End Try
        If oLib Is Nothing Then
            oLib = oLibs.ProjectItems.AddFolder(GroupName)
        End If
        Return oLib
    End Function

    Friend Sub SetProjectVCCLCompilerIncludes(ByVal oProject As Object, ByVal libPaths As String)
        Exit Sub
    End Sub

    ''' <summary>
    ''' The global GDB setting is checked before any board lookup, so with it off the board
    ''' preferences are never read.
    ''' </summary>
    Friend Function IsGdbProject(ByVal oProject As Object, ByVal prefs As Board) As Boolean
        If Not AppSettings.DebuggerGdbEnabled Then
            Return False
        Else
            Return IsGdbProjectSupported(oProject, prefs)
        End If
    End Function
    ''' <summary>
    ''' Uses the board passed in or, failing that, the editor's current board. Only a debug.tool
    ''' value outside the excluded set gives True: "auto" or "none" gives False, while any other
    ''' named tool gives True. Any exception also gives False.
    ''' </summary>
    Friend Function IsGdbProjectSupported(ByVal oProject As Object, Optional ByVal prefs As Board = Nothing) As Boolean
        Try
            Dim debug_tool As String
            If prefs Is Nothing Then
                Try
                    prefs = SketchEditor.getBoardPreferences
                Catch ex As Exception
                End Try
            End If
            If prefs Is Nothing Then Return False
            debug_tool = prefs.get("debug.tool")
            ' If get returns Nothing, Visual Basic compares it equal to "", so a board with no
            ' debug.tool entry is treated as unsupported.
            If debug_tool = "" Or debug_tool = "none" Or debug_tool = "universal" Or debug_tool = "auto" Or debug_tool = "no_debug" Then
                Return False
            End If
            Dim solution = GetSolutionPlatform()
            If prefs Is Nothing Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans every solution configuration and each of its project contexts. For the context that
    ''' belongs to this project and matches the project platform, it clears ShouldBuild and
    ''' ShouldDeploy, writing only the flags that are currently set.
    ''' </summary>
    Friend Sub SetVCLocalDebuggerProps(ByVal oProject As Object, boardPreferences As Board)
        Dim sPlatform = GetProjectPlatform(oProject)
        Dim vcprj = oProject.Object
        Try
            For Each sc As EnvDTE.SolutionConfiguration In _applicationObject.Solution.SolutionBuild.SolutionConfigurations
                For Each sctx As EnvDTE.SolutionContext In sc.SolutionContexts
                    If sctx.ProjectName = oProject.UniqueName Then
                        ' The key is built as configuration name, a bar, then platform. For
                        ' example, "Debug" and "x64" give "Debug|x64", which must equal the string
                        ' returned by GetProjectPlatform.
                        If sc.Name & "|" & sctx.PlatformName = sPlatform Then
                            If sctx.ShouldBuild = True Then
                                sctx.ShouldBuild = False
                            End If
                            If sctx.ShouldDeploy = True Then
                                sctx.ShouldDeploy = False
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any failure to read the property yields "", so an unreadable property looks the same as an
    ''' empty one.
    ''' </summary>
    Private Function VCRuleGetSafeValueString(ByVal cfgRule As Object, ByVal pName As String) As String
        Dim pValue As String = ""
        Try
            pValue = cfgRule.GetPropertyValue(pName)
        Catch ex As Exception

        End Try
        Return pValue
    End Function
    ''' <summary>
    ''' Writes only when the value differs from what the read returns, and reports a failed write
    ''' through builderMessage instead of throwing. Writing "" to a property that cannot be read is
    ''' therefore skipped.
    ''' </summary>
    Private Sub VCRuleSetSafeValueString(ByVal cfgRule As Object, ByVal pName As String, ByVal pValue As String)
        Dim cur As String = ""
        cur = VCRuleGetSafeValueString(cfgRule, pName)
        If pValue <> cur Then
            Try
                cfgRule.SetPropertyValue(pName, pValue)
            Catch ex As Exception
                builderMessage(String.Format("Unable to set VCNMake property '{0}' to '{1}'", pName, pValue))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The set-as-startup command acts on the current Solution Explorer selection, so the view is
    ''' opened and the project node selected before that command runs. When no project node is found
    ''' nothing changes, and every failure is ignored.
    ''' </summary>
    Private Sub SetStartupProjectToCurrentlySelected()
        Try
            Dim selectHier As UIHierarchyItem
            selectHier = GetSolutionExplorerItemProjectUINode(False)
            If Not selectHier Is Nothing Then
                Try
                    App.ExecuteCommand("View.SolutionExplorer", "")
                Catch ex As Exception

                End Try
                selectHier.Select(vsUISelectionType.vsUISelectionTypeSelect)
                Try
                    App.ExecuteCommand("Project.SetasStartUpProject", "")
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Wrapper that discards any exception from the worker, so a failed settings update never
    ''' reaches the caller.
    ''' </summary>
    Friend Sub SetProjectVCCLCompilerPreProcessorDefs(oProject As Object, ByVal procDefList As List(Of String), ByVal ForcedIncludes As String, sk As SketchBuilder)
        Try
            _SetProjectVCCLCompilerPreProcessorDefs(oProject, procDefList, ForcedIncludes, sk)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' For a normal project it takes the configuration that matches the project platform and its
    ''' VCCLCompilerTool. A folder-only project has no configuration, so the object written to is
    ''' project.VSCodeHelper and cfgRule stays Nothing.
    ''' </summary>
    Friend Sub _SetProjectVCCLCompilerPreProcessorDefs(oProject As Object, ByVal procDefList As List(Of String), ByVal ForcedIncludes As String, sk As SketchBuilder)
        Dim project = TorveZaProject.VMProject(oProject, AppObject)
        Dim IsLinuxProject As Boolean = oProject.IsLinuxProject
        Try
            Dim cfgRule As Microsoft.VisualStudio.VCProjectEngine.VCConfiguration = Nothing
            Dim vcCLCompilerTool As Object = Nothing
            Dim oProjectPlatform As String = GetProjectPlatform(project)
            If Not project.IsFolderOnly Then
                cfgRule = oProject.Object.Configurations.Item(oProjectPlatform)
                Try
                    vcCLCompilerTool = cfgRule.Tools.Item("VCCLCompilerTool")
                Catch ex As Exception
                End Try
            Else
                vcCLCompilerTool = project.VSCodeHelper
            End If

            'defs is ; separated list
            Dim procDefListColon = New List(Of String)
            ' Definitions containing a comma are dropped. The rest are joined with ';'. Example:
            ' {"F_CPU=16000000L", "A,B"} gives "_TORVEZA_INTELLISENSE;F_CPU=16000000L".
            For Each j In procDefList
                If j.IndexOf(",") = -1 Then
                    procDefListColon.Add(j)
                End If
            Next
            procDefList = procDefListColon
            ' Because this name always goes first, defs is never empty, even when procDefList is
            ' empty or every entry contains a comma.
            procDefList.Insert(0, "_TORVEZA_INTELLISENSE")
            Dim defs As String = String.Join(";", procDefList.ToArray)

            ' Linux projects also get the remote compiler path, the language standards and the
            ' IntelliSense defines and forced includes. The compiler path is rewritten against the
            ' project directory using $(ProjectDir), or ${projectRoot} for a folder-only project.
            If IsLinuxProject Then
                Dim buildInfo = CoreIntellisenseRunner.GetCompilerRawInfoForIntellisense(sk, sk.Editor.boardPreferences, sk.Editor.SketchFullName)
                Dim pDir As String
                If Not project.IsFolderOnly Then
                    pDir = "$(ProjectDir)"
                Else
                    pDir = "${projectRoot}"
                End If
                Dim cc = New List(Of String)
                cc.Add(buildInfo.CppBuildCompilerExe)
                cc = VmPathHelper.MakeRelativePaths(IO.Path.GetDirectoryName(oProject.FullName), cc, pDir)
                ' The list holds a single entry, so cc(0) is the compiler path after conversion,
                ' and the same value is used for the C, C++ and GCC toolchain settings.
                Dim gccToolChain = cc(0)

                Try
                    SetVCRulePropertyValue(cfgRule, "CL", "RemoteCCompileToolExe", gccToolChain)
                    SetVCRulePropertyValue(cfgRule, "CL", "RemoteCppCompileToolExe", gccToolChain)
                    SetVCRulePropertyValue(cfgRule, "CL", "ValidateArchitecture", "false")
                    SetVCRulePropertyValue(cfgRule, "CL", "GccToolChain", gccToolChain)
                    SetVCRulePropertyValue(cfgRule, "CL", "CppLanguageStandard", buildInfo.CppLangStandard)
                    SetVCRulePropertyValue(cfgRule, "CL", "CLanguageStandard", buildInfo.CLangStandard)
                    SetVCRulePropertyValue(cfgRule, "CL", "CAdditionalWarning", "")
                    SetVCRulePropertyValue(cfgRule, "CL", "CppAdditionalWarning", "")
                Catch ex As Exception
                End Try

                Try
                    SetVCRulePropertyValue(cfgRule, "ConfigurationLinuxIntelliSense", "NMakePreProcessorDefinitions", defs)
                    SetVCRulePropertyValue(cfgRule, "ConfigurationLinuxIntelliSense", "NMakeForcedIncludes", ForcedIncludes)
                Catch ex As Exception
                End Try

            End If

            ' Without a compiler tool, any Linux rule values set above are kept and the remaining
            ' steps are skipped.
            If vcCLCompilerTool Is Nothing Then Exit Sub

            ' The stored forced includes may hold either the macro form or the expanded form, so
            ' both are compared before writing. For example, "$(ProjectDir)\a.h" in a project at
            ' C:\p\x.vcxproj also matches "C:\p\a.h".
            Dim FIShort As String = ForcedIncludes.Replace("$(ProjectDir)", IO.Path.GetDirectoryName(oProject.FullName))

            If vcCLCompilerTool.ForcedIncludeFiles <> ForcedIncludes And vcCLCompilerTool.ForcedIncludeFiles <> FIShort Then
                vcCLCompilerTool.ForcedIncludeFiles = ForcedIncludes
            End If

            'debug and assert does not work with oRules for VCCLCompilerTool
            Try
                ' For Linux projects the tool is told to undefine built-in definitions and ignore
                ' the standard include path, so the defines and forced includes written here are
                ' what it relies on.
                If IsLinuxProject Then
                    If vcCLCompilerTool.UndefineAllPreprocessorDefinitions <> True Then
                        vcCLCompilerTool.UndefineAllPreprocessorDefinitions = True
                    End If
                    If vcCLCompilerTool.IgnoreStandardIncludePath <> True Then
                        vcCLCompilerTool.IgnoreStandardIncludePath = True
                    End If
                End If
            Catch ex As Exception
            End Try
            ' Preprocessed-file output is switched off only on a real compiler tool and is never
            ' set on the folder-only helper.
            If Not project.IsFolderOnly Then
                If vcCLCompilerTool.GeneratePreprocessedFile <> 0 Then
                    vcCLCompilerTool.GeneratePreprocessedFile = 0
                End If
            End If

            Dim cPreprocessorDefinitions As String = ""
            Try
                cPreprocessorDefinitions = vcCLCompilerTool.PreprocessorDefinitions
            Catch ex As Exception
            End Try

            Dim ProjectPreprocessorDefinitions As String
            Try
                Dim vcp = vcCLCompilerTool.VCProjectEngine
                Dim pl = vcp.Platforms
                Dim bl = vcp.BuildLogging
                If bl.Logging = True Then
                    bl.Logging = False
                End If
            Catch ex As Exception
            End Try
            ProjectPreprocessorDefinitions = defs
            ' The comparison trims both sides. When a change is found, the old and new lists are
            ' traced before writing. If reading the current value failed, it is still "", so any
            ' defs string is written.
            If ProjectPreprocessorDefinitions.Trim() <> cPreprocessorDefinitions.Trim() Then
                Dim msg = "Compiler Defs have changed: Prev:=" & cPreprocessorDefinitions & vbCrLf & "New:=" & ProjectPreprocessorDefinitions
                traceMessage(msg)
                vcCLCompilerTool.PreprocessorDefinitions = defs
            End If
        Catch ex As Exception
            ' Errors are traced with full detail instead of being rethrown. The public wrapper
            ' would discard them anyway.
            traceMessage(String.Format("Unable to set C++ project settings{0}{1}", vbCrLf, ex.ToString))
        End Try
    End Sub


    ''' <summary>
    ''' Reads a named property of the project's active configuration as text. A missing property, a
    ''' Nothing value or any other failure yields "".
    ''' </summary>
    Function GetVSProjectProperty(ByVal oProject As Object, ByVal propertyName As String) As String
        Dim val = ""
        Try
            Dim x As EnvDTE.Configuration = CType(oProject.ConfigurationManager, EnvDTE.ConfigurationManager).ActiveConfiguration
            Dim y = x.Properties.Item(propertyName)
            val = x.Properties.Item(propertyName).Value.ToString
        Catch ex As Exception
        End Try
        Return val
    End Function

    ''' <summary>
    ''' Expands build macros in sIn using the configuration that matches the project platform. There
    ''' is no exception handling here, so a missing configuration or a failed evaluation propagates
    ''' to the caller.
    ''' </summary>
    Function GetVSEvaluatedPropertyString(ByVal oProject As Object, ByVal sIn As String) As String
        Dim oProps = oProject.Object.Configurations
        Dim sPlatform As String = GetProjectPlatform(oProject)
        Dim oProp = oProps.Item(sPlatform)
        Return oProp.Evaluate(sIn)
    End Function
#End Region

End Class
