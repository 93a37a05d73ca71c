' Provides shared helpers for the Arduino add-in inside Visual Studio. It makes the VC++ project
' settings recognise .pde and .ino files and finds command bar controls by tag, switching to the
' main thread when asked. It stores user options under HKCU Software\Visual Micro\Options, where
' Set and Get agree on how colours are encoded. It also holds UI and naming constants and searches
' a project item tree depth first.
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Versioning
Imports System.Windows.Forms.AxHost

Imports Microsoft.Win32
Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.VisualStudio.VCProjectEngine
Imports Microsoft.VisualStudio.Shell
Imports EnvDTE
Imports EnvDTE80

Imports Visual.Micro.Utils
Imports Visual.Micro.Visual.Studio.Arduino.Resources.Commands
Imports Microsoft.VisualStudio.TextTemplating.VSHost
Imports Visual.Micro.Utils.Logger
Imports Microsoft.VisualStudio.Shell.Interop

Public Class AddInShared

    <System.Diagnostics.DebuggerStepThrough()> Public Shared Sub InstallDTE(DTE As DTE2)
        Try
            Dim prop As EnvDTE.Property = DTE.Properties("Projects", "VCGeneral").Item("ExtensionsToInclude")
            Dim value As String = prop.Value.ToString
            Dim original As String = value
            ' The checks use the lower-cased text, so matching is case-insensitive. If .ino is
            ' already listed, nothing is written.
            If value.ToLower.IndexOf(".ino") <> -1 Then
                Return  'system simply recognises ino
            End If
            If value.ToLower.IndexOf(".pde") = -1 Then
                value = value & ";.pde"
            End If
            ' Because of the early return above, this branch always runs, so "cpp;.h" becomes
            ' "cpp;.h;.pde;.ino".
            If value.ToLower.IndexOf(".ino") = -1 Then
                value = value & ";.ino"
            End If

            ' The property is written only when the text changed, and any failure, including a
            ' missing property, is swallowed by the Catch.
            If value <> original Then prop.Value = value

        Catch ex As Exception
            ' Failed to add ino extention support
        End Try
    End Sub


    Public Shared Function TagOfCmdName(cmdName As String) As String
        ' Strips the same prefix as Constants.ExecCmdPrefix, so for example
        ' "Visual.Micro.Visual.Studio.Arduino.Helper.Upload" yields the tag "Upload".
        Return cmdName.Replace("Visual.Micro.Visual.Studio.Arduino.Helper.", "")
    End Function


    Public Shared Function FindMenuControlByTagThreadSafe(menu As CommandBarPopup, tagName As String) As CommandBarControl
        ' Run blocks the caller until the lookup finishes. The lookup itself runs after switching
        ' to the main thread, where the command bar objects are accessed.
        Return ThreadHelper.JoinableTaskFactory.Run(Async Function()
                                                        Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync()
                                                        Return FindMenuControlByTag(menu, tagName)
                                                    End Function)
    End Function

    ''' <summary>
    ''' Scans only the direct children of the popup and returns the first control whose tag matches
    ''' exactly. It returns Nothing when no control matches, without searching nested popups.
    ''' </summary>
    Public Shared Function FindMenuControlByTag(oMenu As CommandBarPopup, tagName As String) As CommandBarControl
        For Each oControl As CommandBarControl In oMenu.Controls
            If oControl.Tag = tagName Then Return oControl
        Next
        Return Nothing
    End Function


    Public Class FontsAndColors
        Public Sub GetTextEditorFontAndColorsItems(ByVal dte As EnvDTE.DTE)
            Dim props As Properties = dte.Properties("FontsAndColors", "TextEditor")
            Dim fontName As String = props.Item("FontFamily").Value.ToString
            Dim fontSize As Single = props.Item("FontSize").Value
            Dim fontsAndColorsItems As FontsAndColorsItems = TryCast(props.Item("FontsAndColorsItems").Object, FontsAndColorsItems)
            ShowFontAndColorInformation(fontsAndColorsItems, "Plain Text")
            ShowFontAndColorInformation(fontsAndColorsItems, "Keyword")
            ShowFontAndColorInformation(fontsAndColorsItems, "String")
            ShowFontAndColorInformation(fontsAndColorsItems, "Comment")
        End Sub

        Public Sub ShowFontAndColorInformation(ByVal fontsAndColorsItems As FontsAndColorsItems, ByVal displayItem As String)
            Dim item As ColorableItems = fontsAndColorsItems.Item(displayItem)
            ' The colorable item values are OLE colours, which FromOle turns into Color values.
            Dim rgb As Integer = Convert.ToInt32(item.Background)
            Dim backgroundColor As Color = ColorTranslator.FromOle(rgb)
            rgb = Convert.ToInt32(item.Foreground)
            Dim foregroundColor As Color = ColorTranslator.FromOle(rgb)
            Dim isBoldFont As Boolean = item.Bold
            Dim message As String = displayItem & vbCrLf
            message += "BackGround Color: " & backgroundColor.ToString() & vbCrLf
            message += "ForeGround Color: " & foregroundColor.ToString() & vbCrLf
            message += "Bold Font: " & isBoldFont.ToString() & vbCrLf
        End Sub


    End Class

    Public Class UserConfigSettings
        Private Const kOptions As String = "Software\Visual Micro\Options"

        Friend Shared Function [Get](sName As String, oDefault As Object) As Object
            Return [Get]("", sName, oDefault)
        End Function

        ''' <summary>
        ''' An empty section reads from the Options key itself, and any other section reads from a
        ''' subkey below it. Because CreateSubKey is used, even a read creates the key if it is
        ''' missing.
        ''' </summary>
        Friend Shared Function [Get](sSection As String, sName As String, oDefault As Object) As Object
            If sSection <> "" Then sSection = "\" & sSection
            Dim sPath As String = kOptions & sSection
            Dim oReg As RegistryKey = Registry.CurrentUser.CreateSubKey(sPath)
            Dim oValue As Object = oReg.GetValue(sName, oDefault)
            oReg.Close()
            ' The default's type decides how a value is decoded, so a caller wanting a Color must
            ' pass a Color default. A numeric value is read as ARGB and a text value as a colour
            ' name, matching the two forms Set writes. An empty name falls back to the default.
            If oValue IsNot Nothing AndAlso oDefault.GetType().ToString() = GetType(Color).ToString Then
                If IsNumeric(oValue) Then
                    Return Color.FromArgb(CInt(oValue))
                Else
                    If oValue.ToString = "" Then Return oDefault
                    Return Color.FromName(oValue.ToString())
                End If
            End If

            Return oValue
        End Function

        Friend Shared Sub [Set](sName As String, Value As Object)
            [Set]("", sName, Value)
        End Sub

        Friend Shared Sub [Set](sSection As String, sName As String, Value As Object)
            If sSection <> "" Then sSection = "\" & sSection
            Dim sPath As String = kOptions & sSection
            Dim oReg As RegistryKey
            Dim RemoveKey As Boolean = False

            ' Nothing, an empty Color or an empty String all delete the registry value instead of
            ' storing it, and Get then returns the caller's default.
            If Value Is Nothing Then
                RemoveKey = True
            Else
                ' Types are compared by their full name strings. Other types are passed straight
                ' to SetValue.
                Select Case Value.GetType().ToString()
                    Case GetType(Color).ToString
                        If CType(Value, Color).IsEmpty Then
                            RemoveKey = True
                        Else
                            ' For example, Color.Red is stored as the text "Red", while
                            ' Color.FromArgb(255, 0, 0) is not a named colour and is stored as the
                            ' integer -65536.
                            If CType(Value, Color).IsNamedColor Then
                                Value = (CType(Value, Color).Name)
                            Else
                                Value = (CType(Value, Color).ToArgb)
                            End If
                        End If

                    Case GetType(String).ToString
                        If Value.ToString() = "" Then RemoveKey = True
                End Select
            End If

            If (RemoveKey) Then
                oReg = Registry.CurrentUser.CreateSubKey(sPath)
                If Not oReg Is Nothing Then
                    Try
                        ' Deleting a value that does not exist throws, and the error is ignored.
                        ' The key is closed in every case.
                        oReg.DeleteValue(sName)
                    Catch ex As Exception
                    Finally
                        oReg.Close()
                    End Try
                End If
            Else
                oReg = Registry.CurrentUser.CreateSubKey(sPath)
                If Not oReg Is Nothing Then
                    Try
                        oReg.SetValue(sName, Value)
                    Catch ex As Exception
                    Finally
                        oReg.Close()
                    End Try
                End If
            End If
        End Sub
    End Class

    Public Class Constants
        Public Const SketchCoreLibsRootFolderName As String = "src"
        Public Const SketchCoreLibsReadOnlyFolderName As String = "_micro-api-readonly"
        Public Const SketchCoreLibsFolderName As String = "_micro-api"

        ''' <summary>
        ''' An empty suffix gives just "Visual Micro", and for example the suffix "Build" gives
        ''' "Visual Micro: Build".
        ''' </summary>
        Public Shared ReadOnly Property AppName(Optional sSuffix As String = "") As String
            Get
                Dim sName As String = "Visual Micro"
                If sSuffix <> "" Then Return sName & ": " & sSuffix
                Return sName
            End Get
        End Property

        Public Class FaceName
            Public Shared Board As String = "MenuSelected"
            Public Shared BoardSelected As String = "MenuSelected"
            Public Shared SerialPort As String = "MenuSelected"
            Public Shared SerialPortSelected As String = "MenuSelected"
            Public Shared LibSelected As String = "MenuSelected"
        End Class

        Public Class FaceId
            ''' <summary>
            ''' Board and SerialPort have no initialiser and so are 0.
            ''' </summary>
            Public Shared Board As Integer
            Public Shared BoardSelected As Integer = 55
            Public Shared SerialPort As Integer
            Public Shared SerialPortSelected As Integer = 55
            Public Shared LibSelected As Integer = 30
        End Class

        Public Const MainBarName As String = "ToolBarMain"

        Public Class WindowPaneGUID
            Public Const Trace As String = "{FC076020-078A-11D1-A7DF-00A0C9110051}"
        End Class


        Public Const ExecCmdPrefix As String = "Visual.Micro.Visual.Studio.Arduino.Helper."
    End Class

    Public Class VSProjectHelper
        ''' <summary>
        ''' First tries a direct lookup of the name among this item's children. A failed lookup is
        ''' caught, and the search then recurses depth first into each child, returning the first
        ''' match found or Nothing.
        ''' </summary>
        Friend Shared Function FindProjectItemOfItem(oProjectItem As EnvDTE.ProjectItem, sItemFullName As String) As EnvDTE.ProjectItem
            Try
                Dim oFoundItem As EnvDTE.ProjectItem = oProjectItem.ProjectItems.Item(sItemFullName)
                If Not oFoundItem Is Nothing Then Return oFoundItem
            Catch ex As Exception
            End Try

            For Each oItem As EnvDTE.ProjectItem In oProjectItem.ProjectItems
                Dim oFoundItem As EnvDTE.ProjectItem = VSProjectHelper.FindProjectItemOfItem(oItem, sItemFullName)
                If Not oFoundItem Is Nothing Then Return oFoundItem
            Next

            Return Nothing
        End Function
    End Class


    Public Class CodeHelper
    End Class
End Class
