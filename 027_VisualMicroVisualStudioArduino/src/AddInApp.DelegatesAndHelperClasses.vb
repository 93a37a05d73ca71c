' Groups helpers for the add-in. After a project is created, a routine reads the C++ compiler's
' preprocessor defines to decide whether intellisense listening should stay enabled on close.
' AddInSerial keeps shared caches of the serial port list: SerialPorts refreshes and sorts them,
' and PortListFriendlyNames only has entries once SerialPorts has run. AddInShared registers
' sketch file extensions with the IDE, stores user options in the current user's registry,
' searches project items recursively and looks up menu controls by tag.
Imports System.IO.Ports
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.Shell
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.Utils

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements IdeMessageConsumer, IWin32Window

    Partial Friend NotInheritable Class r

        ''' <summary>
        ''' Switches to the UI thread before touching the project automation objects. Folder-only
        ''' projects are skipped. Any exception is swallowed, such as when no configuration matches
        ''' the platform name, so the flag keeps its previous value.
        ''' </summary>
        Friend Async Function ReEnabledListeningForIntellisenseForNewlyCreatedProject() As Task
            Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()

            Try
                Dim sPlatform As String = Owner.App.GetProjectPlatform(Project)

                If Project.IsFolderOnly = False Then
                    Dim oConfig As Object = Owner.DteProject.Object
                    If oConfig IsNot Nothing Then

                        ' The members of Object are resolved at run time by late binding.
                        ' Item(sPlatform) picks the configuration whose name matches the project
                        ' platform, then the compiler tool within it.
                        Dim oVCCLCompilerTool As Object = oConfig.Configurations.Item(sPlatform).Tools.Item("VCCLCompilerTool")

                        If oVCCLCompilerTool IsNot Nothing Then

                            Dim sDefines As String = oVCCLCompilerTool.PreprocessorDefinitions
                            ' Any one of the three markers is enough. For example, defines of
                            ' "WIN32;_WIN_IOT" clear the flag, while "WIN32;_DEBUG" leave it
                            ' untouched.
                            If sDefines IsNot Nothing AndAlso (sDefines.Contains("_WINRT_DLL") Or sDefines.Contains("_WIN_IOT") Or sDefines.Contains("_TORVEZA_DISABLE")) Then
                                reEnableIntellisenseListeningOnClose = False
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

        End Function

    End Class

    Public Delegate Sub DebugerStarter()

    Public Enum DirectUploadReason As Integer
        LastBuild = 0
        WwwwUpload = 1
    End Enum

    Public Delegate Sub _OnWindowVisibilityEvents_IVSFrameWindowHidingConsumer(ByVal s As Object)
    Public Delegate Sub emptyParamActionConsumer()
    Public Delegate Sub fileOrFolderMessageConsumer(ByVal s As String, ByVal pnorfn As String)
    Public Delegate Sub outputMessageConsumer(ByVal s As String)
    Public Delegate Sub runnerExceptionMessageConsumer(ByVal s As String, ByVal re As RunnerException)

End Class

#Region "AddInCommandButtonEvent"

Public Class AddInCommandButtonEvent

End Class

#End Region


#Region "AddInSerial"


Public Class AddInSerial
    ''' <summary>
    ''' These three shared fields form one cache keyed on the raw port list. The friendly names are
    ''' rebuilt lazily whenever the list changes.
    ''' </summary>
    Private Shared lastPortFriendlyNamesList As New List(Of String)
    Private Shared lastPortsListRaw As String
    Private Shared lastPortsListSorted As String()
    Public Shared ReadOnly Property PortListFriendlyNames() As List(Of String)
        Get
            ' Until SerialPorts has produced a sorted list, this returns the cached list as it
            ' stands, which is empty after a reset.
            If lastPortsListSorted Is Nothing Then
                Return lastPortFriendlyNamesList
            End If
            ' Names are built once per distinct port list, because SerialPorts clears this list
            ' whenever the ports change. Callers get the same List instance, so a later clear or
            ' rebuild shows through to them.
            If lastPortFriendlyNamesList.Count = 0 Then
                For Each s As String In lastPortsListSorted
                    lastPortFriendlyNamesList.Add(SerialPortHelper.GetNiceName(s))
                Next
            End If

            Return lastPortFriendlyNamesList
        End Get
    End Property
    Public Shared ReadOnly Property SerialPorts() As String()
        Get
            Dim lPorts As String() = SerialPort.GetPortNames()

            ' With no ports, every cache is reset and Nothing is returned rather than an empty
            ' array.
            If lPorts.Length = 0 Then
                lastPortsListRaw = ""
                lastPortsListSorted = Nothing
                lastPortFriendlyNamesList.Clear()
                Return Nothing
            End If

            ' The joined string is the change-detection key. The same ports reported in a
            ' different order count as a change and trigger a new sort.
            Dim tmp As String = Join(lPorts, "|")
            If tmp = lastPortsListRaw Then
                Return lastPortsListSorted
            End If
            lastPortFriendlyNamesList.Clear()
            lastPortsListRaw = tmp

            Dim ints As New List(Of Integer)
            Dim auto As Integer = 0

            For Each pt As String In lPorts

                Dim nb As Integer
                ' "COM10" gives key 10 and "COM3" gives 3, so COM3 sorts before COM10 instead of
                ' in string order. A name that doesn't parse takes its position in the list as its
                ' key, which may equal a real port number.
                If Not Integer.TryParse(pt.Replace("COM", ""), nb) Then
                    nb = auto
                End If
                ints.Add(nb)

                auto = auto + 1
            Next
            ' Sorts lPorts in place using the integer keys; the temporary key array is then
            ' discarded.
            Array.Sort(Of Integer, String)(ints.ToArray(), lPorts)

            ' The cached array is the same instance that is returned, so a caller that changes its
            ' elements also changes the cache.
            lastPortsListSorted = lPorts
            Return lPorts
        End Get

    End Property
End Class

#End Region

Public Class AddInShared

#Region "Win AddInShared Methods"

    ''' <summary>
    ''' Add specific extensions to handle other than cpp files...
    ''' </summary>
    <DebuggerStepThrough()>
    Public Shared Sub InstallDTE(ByVal DTE As EnvDTE80.DTE2)
        Try
            ' The value is a semicolon-separated list of the file extensions the C++ project
            ' system includes.
            Dim prop As Object = DTE.Properties("Projects", "VCGeneral").Item("ExtensionsToInclude")

            Dim s As String = prop.Value.ToString
            Dim initial As Object = s


            'security against downgrading previously installed versions
            If (s.ToLower().IndexOf(".ino") <> -1) Then
                ' Once .ino is present nothing is written, so .pde is only ever added in the same
                ' pass that adds .ino.
                Return
            End If

            ' Matching is case-insensitive and by substring. For example, "cpp;.h" becomes
            ' "cpp;.h;.pde;.ino".
            If (s.ToLower().IndexOf(".pde") = -1) Then
                s = s & ";.pde"
            End If

            If (s.ToLower().IndexOf(".ino") = -1) Then
                s = s & ";.ino" 'the dot before ino must stay there to reflet the pattern of pde
            End If

            ' The property is only written when the text actually changed. Failures anywhere in
            ' this method are silently ignored.
            If (s <> initial) Then
                prop.Value = s
            End If
        Catch ex As Exception
        End Try

    End Sub

#End Region

    Public Class UserConfigSettings

        Const kOptions As String = "Software\Visual Micro\Options"

        ''' <summary>
        ''' An empty section means the value is read directly under kOptions.
        ''' </summary>
        Friend Shared Function [Get](ByVal sName As String, ByVal oDefault As Object) As Object
            Return [Get]("", sName, oDefault)
        End Function
        Friend Shared Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object

            If (sSection <> "") Then
                sSection = "\" & sSection
            End If

            Dim sKey As String = kOptions & sSection
            ' CreateSubKey opens the key or creates it, so even a read leaves the key in place. A
            ' missing value yields oDefault.
            Dim objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
            Dim oValue As Object = objKey.GetValue(sName, oDefault)
            objKey.Close()
            If Not oValue Is Nothing Then
                ' Colors are decoded to mirror Set. A number becomes an ARGB color, a name goes
                ' through FromName, and an empty string falls back to the default. Every other
                ' type is returned as the raw registry value.
                If oDefault.GetType.ToString() = GetType([Color]).ToString Then

                    If IsNumeric(oValue) Then
                        Return System.Drawing.Color.FromArgb(CInt(oValue))
                    Else
                        If oValue.ToString = "" Then
                            Return oDefault
                        Else
                            Return System.Drawing.Color.FromName(oValue.ToString)
                        End If

                    End If
                End If
            End If

            'string
            Return oValue

        End Function

        Friend Shared Sub [Set](ByVal sName As String, ByVal Value As Object)
            [Set]("", sName, Value)
        End Sub

        ''' <summary>
        ''' Nothing, an empty Color and an empty string each delete the value instead of storing it.
        ''' A named color is stored as its name, and any other color as its ARGB integer; for
        ''' example, 0xFF010203 is stored as -16711165.
        ''' </summary>
        Friend Shared Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
            If (sSection <> "") Then
                sSection = "\" & sSection
            End If

            Dim sKey As String = kOptions & sSection
            Dim remove As Boolean = False

            If Value Is Nothing Then
                remove = True
            Else

                Dim sType As String = Value.GetType.ToString

                If sType = GetType([Color]).ToString Then
                    If DirectCast(Value, System.Drawing.Color).IsEmpty Then
                        remove = True

                    ElseIf DirectCast(Value, System.Drawing.Color).IsNamedColor Then
                        Value = DirectCast(Value, Color).Name

                    Else
                        Value = DirectCast(Value, Color).ToArgb()
                    End If
                ElseIf sType = GetType(String).ToString Then

                    If Value.ToString() = "" Then
                        remove = True
                    End If

                End If
            End If
            If (remove) Then
                Dim objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
                If (Not objKey Is Nothing) Then
                    Try
                        ' DeleteValue throws when the value is absent; catching that makes
                        ' removing a missing value a no-op.
                        objKey.DeleteValue(sName)
                    Catch ex As Exception
                    Finally
                        objKey.Close()
                    End Try
                End If

            Else
                Dim objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
                If (Not objKey Is Nothing) Then
                    Try
                        ' SetValue picks the registry value kind from the .NET type, so strings
                        ' and the integers from colors are stored differently.
                        objKey.SetValue(sName, Value)
                    Catch ex As Exception
                    Finally
                        objKey.Close()
                    End Try
                End If
            End If

        End Sub
    End Class

    Public Class Constants

        Public Const SketchCoreLibsRootFolderName As String = "src"
        Public Const SketchCoreLibsReadOnlyFolderName As String = "_micro-api-readonly"
        Public Const SketchCoreLibsFolderName As String = "_micro-api"
        Public Const MainBarName As String = "ToolBarMain"
        Public Const ExecCmdPrefix As String = "Visual.Micro.Visual.Studio.Arduino.Helper."

        ''' <summary>
        ''' With a suffix the result is the base name, a colon, a space and the suffix; without one
        ''' it is the base name alone.
        ''' </summary>
        Public Shared ReadOnly Property AppName(Optional ByVal sSuffix As String = "") As String
            Get
                Dim sResult As String = "Visual Micro"

                If sSuffix <> "" Then
                    Return sResult & ": " & sSuffix
                End If
                Return sResult

            End Get
        End Property

        ''' <summary>
        ''' These are shared fields rather than constants, so any caller can reassign them at run
        ''' time.
        ''' </summary>
        Public Class FaceName
            Public Shared Board As String = "MenuSelected"
            Public Shared BoardSelected As String = "MenuSelected"
            Public Shared SerialPort As String = "MenuSelected"
            Public Shared SerialPortSelected As String = "MenuSelected"
            Public Shared LibSelected As String = "MenuSelected"
        End Class
        Public Class FaceId
            Public Shared Board As Integer = 0
            Public Shared BoardSelected As Integer = 55 '66 or 67
            Public Shared SerialPort As Integer = 0
            Public Shared SerialPortSelected As Integer = 55 ' 66 or 67 ?
            Public Shared LibSelected As Integer = 30
        End Class

        Public Class WindowPaneGUID
            Public Const Trace As String = "{FC076020-078A-11D1-A7DF-00A0C9110051}"
        End Class
    End Class

    Public Class VSProjectHelper
        ''' <summary>
        ''' Asks the direct children by name first, then searches depth-first through every child.
        ''' It returns the first match, or Nothing when the whole subtree has none.
        ''' </summary>
        Friend Shared Function FindProjectItemOfItem(ByVal oProjectItem As EnvDTE.ProjectItem, ByVal sItemFullName As String) As EnvDTE.ProjectItem
            Try
                Dim o As EnvDTE.ProjectItem = oProjectItem.ProjectItems.Item(sItemFullName)
                If o IsNot Nothing Then Return o
            Catch ex As Exception
                'probably collection has been disposed. not really interested in a exception
            End Try
            ' Reached both when the direct lookup returned Nothing and when it threw.
            For Each oSubProjectItem As EnvDTE.ProjectItem In oProjectItem.ProjectItems
                Dim o As EnvDTE.ProjectItem = FindProjectItemOfItem(oSubProjectItem, sItemFullName)
                If o IsNot Nothing Then Return o
            Next
            Return Nothing
        End Function
    End Class


    Public Class CodeHelper
    End Class

#Region "Menu Misc Helper"

    ''' <summary>Gets the menu control (searches for tag).</summary>
    ''' <param name="oMenu">The menu to search</param>
    ''' <param name="tagName">Name of the tag.</param>
    ''' <returns>Microsoft.VisualStudio.CommandBars.CommandBarControl.</returns>
    Public Shared Function FindMenuControlByTag(ByVal oMenu As CommandBarPopup, ByVal tagName As String) As CommandBarControl

        ' Scans only the top-level controls of the popup, not nested submenus, and returns the
        ' first control whose tag matches exactly.
        For Each oCtrl As CommandBarControl In oMenu.Controls
            If oCtrl.Tag = tagName Then Return oCtrl
        Next
        Return Nothing

    End Function

    Public Shared Function TagOfCmdName(ByVal cmdName As String) As String
        ' The stripped text equals Constants.ExecCmdPrefix, so the tag is the command name without
        ' its prefix; "<prefix>Upload" gives "Upload". Replace removes every occurrence, not just
        ' a leading one.
        Return cmdName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")
    End Function

#End Region


End Class


Public Class AddInSketchSolution

End Class
