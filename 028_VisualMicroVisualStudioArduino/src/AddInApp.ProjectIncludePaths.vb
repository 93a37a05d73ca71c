' Reads and writes the per-project include auto-discovery flags and copies a sketch's computed
' include paths into the matching Visual Studio project settings. Project properties are read and
' written as "1"/"0" strings, and the setters also update a global default.
' _SKB_SetProjectIncludePaths takes the include list from the SketchBuilder and picks one of three
' routes: folder-only projects get ${projectRoot}-relative paths through the VS Code helper; Linux
' IntelliSense projects get $(ProjectDir)-relative paths in their rule properties; other projects
' get their toolset and language standard defaulted and the compiler tool's include directories
' replaced. EnsureSketchFilesInProject holds the shared SkipIntellisenseRefreshEvents flag raised
' while it runs.
#Region "Imports statements"

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO

#If FULL Or VMDEBUG Then

Imports Microsoft.VisualStudio.Threading

Imports EnvDTE
Imports EnvDTE80

Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils

#End If

#End Region

#Region "Main class"

#If FULL Or VMDEBUG Then



Partial Public Class AddInApp
    Inherits Global.Visual.Micro.TorneZaAPI.SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements System.Windows.Forms.IWin32Window


#Region "Public Methods"

    Private _applicationObject As EnvDTE80.DTE2
    ''' <summary>
    ''' Shared across all instances, so raising it in EnsureSketchFilesInProject affects every
    ''' AddInApp until it is lowered again.
    ''' </summary>
    Public Shared SkipIntellisenseRefreshEvents As Boolean

#Region "General"

    ''' <summary>
    ''' An explicit project value wins. When the value is empty, the global default decides: with
    ''' the default off, x becomes "0" and the result is False; with it on, x stays "" and ""
    ''' &lt;&gt; "0" gives True. Only a stored "0" or a missing project gives False otherwise.
    ''' </summary>
    Public Function GetProjectAutoDiscoverIncludesShallow(oProject As Object) As Boolean
        If oProject Is Nothing Then Return False
        Dim x As String = Me(oProject, "arduino.build.auto_discover_includes_shallow")
        If String.IsNullOrEmpty(x) Then
            If Not AppSettings.CompilerDeepSearchIncludesGlobalDefault Then x = "0"
        End If
        If x <> "0" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The global default is updated even when no project is found. With no project passed, the
    ''' active project is used if it is a sketch, else the startup-or-active one if that is a
    ''' sketch; if neither is, nothing is written to a project.
    ''' </summary>
    Public Sub SetProjectAutoDiscoverIncludes(AutoDisc As Boolean, Optional oProject As EnvDTE.Project = Nothing)
        AppSettings.CompilerDeepSearchIncludesGlobalDefault = AutoDisc
        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If
        End If

        If Not oProject Is Nothing Then
            Dim ad As String
            If AutoDisc Then
                ad = "1"
            Else
                ad = "0"
            End If
            AddPersistedProjectProperty("arduino.build.auto_discover_includes", ad, oProject)
        End If
    End Sub

    Public Sub SetProjectAutoDiscoverIncludesScons(AutoDisc As Boolean, Optional oProject As EnvDTE.Project = Nothing)
    End Sub

    ''' <summary>
    ''' Mirrors SetProjectAutoDiscoverIncludes, including writing the same global default, but
    ''' stores the result under the shallow key that GetProjectAutoDiscoverIncludesShallow reads.
    ''' </summary>
    Public Sub SetProjectAutoDiscoverIncludesShallow(AutoDisc As Boolean, Optional oProject As EnvDTE.Project = Nothing)
        AppSettings.CompilerDeepSearchIncludesGlobalDefault = AutoDisc
        If oProject Is Nothing Then
            If IsSketchProject(ActiveProject) Then
                oProject = ActiveProject
            ElseIf IsSketchProject(StartupOrActiveProject) Then
                oProject = StartupOrActiveProject
            End If

        End If
        If Not oProject Is Nothing Then
            Dim ad As String
            If AutoDisc Then
                ad = "1"
            Else
                ad = "0"
            End If
            AddPersistedProjectProperty("arduino.build.auto_discover_includes_shallow", ad, oProject)
        End If
    End Sub

#End Region

#Region "VStudio Project Model"

    ''' <summary>
    ''' Returns True only when a new value was actually written. It returns False when the rule is
    ''' missing, when the new value equals the current unevaluated one, or when any step throws. cfg
    ''' is late-bound, so a wrong configuration type also ends in False.
    ''' </summary>
    Private Function SetVCRulePropertyValue(ByVal cfg As Object, ruleName As String, propertyName As String, value As String) As Boolean
        Try
            If cfg.Rules.Item(ruleName) Is Nothing Then Return False
            Dim b As IVCRulePropertyStorage = cfg.Rules.Item(ruleName)
            Dim prop
            If b Is Nothing Then Return False
            prop = b.GetUnevaluatedPropertyValue(propertyName)
            If prop Is Nothing Then prop = ""
            If value Is Nothing Then value = ""
            ' Nothing on either side is treated as "", so clearing an already-empty property
            ' counts as no change and is not written.
            If (prop.ToString = value.ToString) Then Return False
            Try
                b.SetPropertyValue(propertyName, value.ToString)
            Catch ex As Exception
                Return False
            End Try
            Return True
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the raw unevaluated text, with macros such as $(ProjectDir) unexpanded, or Nothing
    ''' if the rule is absent or the lookup throws.
    ''' </summary>
    Private Function GetVCRulePropertyValue(ByVal cfg As Object, ruleName As String, propertyName As String)
        Try

            Dim b As IVCRulePropertyStorage = cfg.Rules.Item(ruleName)
            If b Is Nothing Then Return Nothing
            Return b.GetUnevaluatedPropertyValue(propertyName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Swallows every exception, so a failed include sync never interrupts the caller's build or
    ''' refresh flow.
    ''' </summary>
    Private Sub SKB_SetProjectIncludePaths(oProject As Object, sk As SketchBuilder)
        Try
            _SKB_SetProjectIncludePaths(oProject, sk)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub _SKB_SetProjectIncludePaths(oProject As Object, sk As SketchBuilder)
        Try
            ' cfg and CTool stay Nothing for folder-only projects, which have no VC configuration
            ' to read.
            Dim p = TorveZaProject.VMProject(oProject, AppObject)
            Dim buf = ""

            Dim cfg = Nothing
            Dim CTool = Nothing

            Dim USerPlatform = GetProjectPlatform(p)

            If Not p.IsFolderOnly Then
                ' The configuration is looked up by the name GetProjectPlatform returns for this
                ' project.
                cfg = p.VSProject.Object.Configurations.Item(USerPlatform)
                CTool = cfg.Tools.Item("VCCLCompilerTool")
            End If

            Dim prjIsLinuxIntelliSense As Boolean = oProject.IsLinuxProject
            ' A single semicolon-separated string; the flag passed in depends on whether the
            ' project is Linux or folder-only.
            Dim IncludePaths As String = sk.AllIncludedPathsString(oProject.IsLinuxOrFolderOnlyProject)

            ' Folder-only projects are finished here: paths are rewritten relative to
            ' ${projectRoot} and handed to the VS Code helper. The early exit matters because
            ' everything below dereferences cfg, which is Nothing for them.
            If p.IsFolderOnly Then
                Dim PropPrjRoot As String = "${projectRoot}"
                Dim paths As New List(Of String)
                Dim copy As New List(Of String)

                paths = IncludePaths.Split(CType(";", Char())).ToList()
                copy = VmPathHelper.MakeRelativePaths(IO.Path.GetDirectoryName(CStr(oProject.FullName)), paths, PropPrjRoot)

                Dim proptxt = String.Join(";", copy)
                With p.VSCodeHelper
                    .SetCppOnlyProps(sk, sk.Editor.boardPreferences)
                    .AdditionalIncludeDirectories = proptxt
                End With
                Exit Sub
            End If


            If prjIsLinuxIntelliSense Then
                Try
                    Dim cfgType As Integer = cfg.ConfigurationType
                    sk.Editor.getBoardPreferences().[get]("vm.intelli.gcc.defines_file_name")


                    Dim PropPrjRoot As String = "$(ProjectDir)"
                    Dim paths As New List(Of String)
                    Dim copy As New List(Of String)
                    paths = IncludePaths.Split(CType(";", Char())).ToList()
                    copy = VmPathHelper.MakeRelativePaths(IO.Path.GetDirectoryName(CStr(oProject.FullName)), paths, PropPrjRoot)

                    Dim proptxt = String.Join(";", copy)

                    ' When ConfigurationType is 1, only ConfigurationDirectories.IncludePath is
                    ' set. Otherwise NMakeIncludeSearchPath gets the same relative list as well.
                    If cfgType <> 1 Then
                        SetVCRulePropertyValue(cfg, "ConfigurationLinuxIntelliSense", "NMakeIncludeSearchPath", proptxt)
                    End If
                    SetVCRulePropertyValue(cfg, "ConfigurationDirectories", "IncludePath", proptxt)
                Catch
                End Try
            End If

            ' Reached for non-folder projects that expose VCCLCompilerTool. The Linux branch above
            ' may already have run, so both routes can apply to one project.
            If Not CTool Is Nothing Then
                If Not prjIsLinuxIntelliSense Then
                    Try
                        Dim rulecfg As IVCRulePropertyStorage = cfg.Rules.Item("ConfigurationGeneral")
                        If Not prjIsLinuxIntelliSense Then
                            Dim PlatformToolset As String = rulecfg.GetUnevaluatedPropertyValue("PlatformToolset")
                            Try
                                ' A PlatformToolset is only filled in when it is empty and the
                                ' Visual Studio major version is 17 or higher. A toolset the user
                                ' chose is never overwritten.
                                If String.IsNullOrEmpty(PlatformToolset) And SketchBase.VSVersionAsInt(_applicationObject.Version) >= 17 Then
                                    rulecfg.SetPropertyValue("PlatformToolset", "v143")
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                        Dim prop = rulecfg.GetUnevaluatedPropertyValue("LanguageStandard")
                        Dim IsDefault As Boolean = False
                        ' The standard counts as default when it is unset or literally "Default".
                        ' Only then may the app setting force C++17, so an explicit user choice is
                        ' kept.
                        If String.IsNullOrEmpty(prop) Then IsDefault = True Else If prop = "Default" Then IsDefault = True

                        If Not prjIsLinuxIntelliSense AndAlso (IsDefault And AppSettings.IntellisenseStandardLangCpp17) Then
                            Try
                                ' The evaluated value is compared before writing, so an inherited
                                ' stdcpp17 does not trigger a redundant write to the project.
                                Dim languageStandard = CObj(rulecfg).GetPropertyValue("LanguageStandard")
                                If (languageStandard <> "stdcpp17") Then
                                    rulecfg.SetPropertyValue("LanguageStandard", "stdcpp17")
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        If Not prjIsLinuxIntelliSense Then
                            prop = rulecfg.GetUnevaluatedPropertyValue("LanguageStandard_C")
                            IsDefault = False
                            If String.IsNullOrEmpty(prop) Then IsDefault = True Else If prop = "Default" Then IsDefault = True
                            ' Same rule for the C standard: an unset or "Default" value becomes
                            ' stdc11 only when the app setting asks for it.
                            If IsDefault And AppSettings.IntellisenseStandardLangC11 Then
                                Try
                                    Dim languageStandard = CObj(rulecfg).GetPropertyValue("LanguageStandard_C")
                                    If (languageStandard <> "stdc11") Then
                                        rulecfg.SetPropertyValue("LanguageStandard_C", "stdc11")
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Catch
                    End Try
                End If
                Try
                    Try
                        ' One pass of Replace collapses pairs of separators, so "a;;b;" becomes
                        ' "a;b;" and then "a;b" after Trim. Any read failure falls back to an
                        ' empty current list.
                        buf = CTool.AdditionalIncludeDirectories.ToString.Replace(";;", ";").Trim(";")
                    Catch ex As Exception
                        buf = ""
                    End Try

                    Dim projectIncludes As New List(Of String)
                    Dim propval = buf.Trim(";").Replace(";;", ";")
                    If Not String.IsNullOrEmpty(propval) Then
                        projectIncludes.AddRange(propval.Split(";"))
                    End If

                    Dim theNewPaths As New List(Of String)
                    propval = IncludePaths.Trim(";").Replace(";;", ";")
                    If Not String.IsNullOrEmpty(propval) Then
                        theNewPaths.AddRange(propval.Split(";"))
                    End If

                    ' Folder-only projects returned earlier, so here the root always resolves to
                    ' $(ProjectDir).
                    Dim PropPrjRoot As String
                    If p.IsFolderOnly Then
                        PropPrjRoot = "${projectRoot}"
                    Else
                        PropPrjRoot = "$(ProjectDir)"

                    End If

                    ' Both lists are converted with the same directory and root, so the comparison
                    ' below is like-for-like rather than absolute against relative.
                    projectIncludes = VmPathHelper.MakeRelativePaths(IO.Path.GetDirectoryName(CStr(oProject.FullName)), projectIncludes, PropPrjRoot)

                    'convert new include paths to the project standard way ...
                    theNewPaths = VmPathHelper.MakeRelativePaths(IO.Path.GetDirectoryName(CStr(oProject.FullName)), theNewPaths, PropPrjRoot)

                    ' Writes only when the joined lists differ. This avoids touching the project
                    ' file, and the change events that come with it, on every refresh.
                    If String.Join("", projectIncludes).Trim() <> String.Join("", theNewPaths).Trim() Then
                        ' The property is replaced wholesale, so existing entries that are not in
                        ' the sketch's list are not kept.
                        CTool.AdditionalIncludeDirectories = String.Join(";", theNewPaths).Trim(";")
                    End If
                Catch
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' The flag is raised before the work and lowered afterwards even if the inner call throws,
    ''' because the exception is caught first. The status bar is also cleared on both paths.
    ''' </summary>
    Public Sub EnsureSketchFilesInProject(oProject As EnvDTE.Project, Optional SkipAlwaysIncludeProjectFolderSources As Boolean = False)
        Try
            SkipIntellisenseRefreshEvents = True
            _EnsureSketchFilesInProject(oProject, SkipAlwaysIncludeProjectFolderSources)
        Catch ex As Exception
        End Try
        SetStatusbarMessage("", False, False, 0, 0, 0)
        SkipIntellisenseRefreshEvents = False
    End Sub

#End Region

End Class

#End If

#End Region
