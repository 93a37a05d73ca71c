' Holds helpers shared across the add-in. They add the sketch extensions to the VC++
' extensions-to-include list, map command names to menu tags, store per-user options in the
' registry, hold naming constants and search project items. UserConfigSettings writes a Color as
' its name or ARGB integer and turns it back into a Color on read, choosing the conversion from
' the type of the default passed in. Setting Nothing, an empty color or an empty string deletes
' the stored value, so a later Get returns the caller's default. VSProjectHelper tries a direct
' lookup by name first, then searches depth first.
Imports EnvDTE
Imports EnvDTE80
Imports Atmel.Studio.Services.Interfaces

Imports System.Drawing
Imports System.Windows.Forms
Imports Extensibility

Imports Microsoft.VisualStudio
Imports Microsoft.VisualStudio.CommandBars
Imports System.Runtime.InteropServices

Public Class AddInShared

    ''' <summary>
    ''' Writes the property only when an extension was actually appended; any exception is swallowed
    ''' and leaves the setting as it was.
    ''' </summary>
    Public Shared Sub InstallDTE(DTE As DTE2)
        Try
            Dim sVal As String = DTE.Properties("Projects", "VCGeneral").Item("ExtensionsToInclude").Value.ToString
            ' This is a case-insensitive substring test, so any entry containing ".pde" counts as
            ' present. For example, "*.cpp;*.h" becomes "*.cpp;*.h;.pde;.ino".
            If sVal.ToLower.IndexOf(".pde") = -1 Then
                sVal &= ";.pde"
            End If
            If sVal.ToLower.IndexOf(".ino") = -1 Then
                sVal &= ";.ino"
            End If
            If sVal <> DTE.Properties("Projects", "VCGeneral").Item("ExtensionsToInclude").Value.ToString Then
                DTE.Properties("Projects", "VCGeneral").Item("ExtensionsToInclude").Value = sVal
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes the prefix wherever it occurs. For example,
    ''' "Visual.Micro.Visual.Studio.Arduino.Helper.Upload" gives "Upload".
    ''' </summary>
    Public Shared Function TagOfCmdName(cmdName As String) As String
        Return cmdName.Replace(Constants.ExecCmdPrefix, "")
    End Function

    ''' <summary>
    ''' Scans only the popup's direct controls and returns the first one whose Tag matches exactly,
    ''' or Nothing.
    ''' </summary>
    Public Shared Function FindMenuControlByTag(ByVal oMenu As CommandBarPopup, ByVal tagName As String) As Microsoft.VisualStudio.CommandBars.CommandBarControl
        Dim oControl As Microsoft.VisualStudio.CommandBars.CommandBarControl
        For Each oControl In oMenu.Controls
            If oControl.Tag = tagName Then
                Return oControl
            End If
        Next
        Return Nothing
    End Function

    Public Class UserConfigSettings
        Private Const kOptions As String = "Software\Visual Micro\Options"

        ''' <summary>
        ''' Reads from the root options key, with no section.
        ''' </summary>
        Friend Shared Function [Get](ByVal sName As String, ByVal oDefault As Object) As Object
            Return [Get]("", sName, oDefault)
        End Function

        ''' <summary>
        ''' CreateSubKey opens the key, creating it first if it is missing, so the read does not
        ''' fail on an absent key. When no value exists under the name, oDefault is returned.
        ''' </summary>
        Friend Shared Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object

            If sSection <> "" Then
                sSection = "\" & sSection
            End If

            Dim regKey As Microsoft.Win32.RegistryKey
            Dim sKey As String = kOptions & sSection
            regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)

            Dim oValue As Object = regKey.GetValue(sName, oDefault)
            regKey.Close()

            If Not (oValue Is Nothing) Then
                ' The conversion depends on the default's type, so a caller must pass a Color
                ' default to get a Color back.
                Dim sType As String = oDefault.GetType.ToString
                If sType = GetType(System.Drawing.Color).ToString Then
                    ' A numeric value is treated as the ToArgb integer that Set writes for a color
                    ' with no name.
                    If IsNumeric(oValue) Then
                        Dim color As Color = Drawing.Color.FromArgb(CInt(oValue))
                        Return color
                    Else
                        ' An empty stored string falls back to the default instead of producing a
                        ' Color from an empty name.
                        If oValue.ToString = "" Then
                            Return oDefault
                        Else
                            ' Any other text is read as a color name, which matches Set storing a
                            ' named color's Name.
                            Dim color As Color = color.FromName(oValue.ToString)
                            Return color
                        End If
                    End If
                End If
            End If
            ' A value that is not a color is returned as the registry holds it, and its type may
            ' differ from the default's.
            Return oValue
        End Function

        Friend Shared Sub [Set](ByVal sName As String, ByVal Value As Object)
            [Set]("", sName, Value)
        End Sub

        ''' <summary>
        ''' The section, if given, becomes a subkey under the options key. Deleting instead of
        ''' writing lets Get fall back to its default later.
        ''' </summary>
        Friend Shared Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
            If sSection <> "" Then
                sSection = "\" & sSection
            End If

            Dim regKey As Microsoft.Win32.RegistryKey
            Dim sKey As String = kOptions & sSection
            Dim bDelete As Boolean = False

            If Value Is Nothing Then
                bDelete = True
            Else
                Dim sType As String = Value.GetType.ToString
                If sType = GetType(System.Drawing.Color).ToString Then

                    If CType(Value, System.Drawing.Color).IsEmpty Then
                        ' Null/empty color: remove entry from registry
                        bDelete = True
                    Else
                        Dim color = CType(Value, System.Drawing.Color)
                        ' A named color is stored by name and any other color as an ARGB integer;
                        ' Get reverses both forms.
                        If color.IsNamedColor Then
                            Value = CType(Value, System.Drawing.Color).Name
                        Else
                            Value = CType(Value, System.Drawing.Color).ToArgb
                        End If
                    End If
                ElseIf sType = GetType(String).ToString Then
                    If Value.ToString = "" Then
                        ' Null/empty string: remove entry from registry
                        bDelete = True
                    End If
                End If
            End If

            If bDelete Then

                regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
                If Not (regKey Is Nothing) Then
                    Try
                        ' DeleteValue throws when the name does not exist; that exception is
                        ' swallowed, so deleting a value that is already absent does nothing.
                        regKey.DeleteValue(sName)
                    Catch ex As Exception
                    Finally
                        regKey.Close()
                    End Try
                End If

            Else
                regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
                If Not (regKey Is Nothing) Then
                    Try
                        ' A failed write is swallowed, so the setting is silently not saved.
                        regKey.SetValue(sName, Value)
                    Catch ex As Exception
                    Finally
                        regKey.Close()
                    End Try
                End If
            End If

        End Sub

    End Class

    Public Class Constants

        Public Const SketchCoreLibsReadOnlyFolderName As String = "sketch-api-readonly"
        Public Const SketchCoreLibsFolderName As String = "sketch-api"
        Public Const MainBarName As String = "ToolBarMain"
        ''' <summary>
        ''' TagOfCmdName strips this prefix to turn a command name into a menu tag.
        ''' </summary>
        Public Const ExecCmdPrefix As String = "Visual.Micro.Visual.Studio.Arduino.Helper."

        ''' <summary>
        ''' For example, AppName("Upload") gives "Visual Micro: Upload", and no suffix gives "Visual
        ''' Micro".
        ''' </summary>
        Public Shared ReadOnly Property AppName(Optional sSuffix As String = "") As String
            Get
                Dim sName As String = "Visual Micro"
                If sSuffix <> "" Then
                    Return sName & ": " & sSuffix
                Else
                    Return sName
                End If
            End Get
        End Property

        ''' <summary>
        ''' These are shared mutable fields, not constants, so any code can change them at runtime.
        ''' </summary>
        Public Class FaceName
            Public Shared Board As String = "MenuSelected"
            Public Shared BoardSelected As String = "MenuSelected"
            Public Shared SerialPort As String = "MenuSelected"
            Public Shared SerialPortSelected As String = "MenuSelected"
            Public Shared LibSelected As String = "MenuSelected"
        End Class

        ''' <summary>
        ''' These are also mutable shared fields; every member of FaceName holds the same face name.
        ''' </summary>
        Public Class FaceId
            Public Shared Board As Integer = 0
            Public Shared BoardSelected As Integer = 55
            Public Shared SerialPort As Integer = 0
            Public Shared SerialPortSelected As Integer = 55
            Public Shared LibSelected As Integer = 30
        End Class

        Public Class WindowPaneGUID
            Public Const Trace = "{FC076020-078A-11D1-A7DF-00A0C9110051}"
        End Class

    End Class
    '' class


    Public Class VSProjectHelper

        ''' <summary>
        ''' Tries a direct child lookup by name first. Any exception from that lookup is swallowed,
        ''' and the method then recurses depth first into each child. It returns the first match
        ''' found, or Nothing.
        ''' </summary>
        Friend Shared Function FindProjectItemOfItem(oProjectItem As EnvDTE.ProjectItem, sItemFullName As String) As EnvDTE.ProjectItem
            Try
                Dim oItem As EnvDTE.ProjectItem
                oItem = oProjectItem.ProjectItems.Item(sItemFullName)
                If Not (oItem Is Nothing) Then
                    Return oItem
                End If
            Catch ex As Exception
            End Try

            For Each ProjectItem0 As EnvDTE.ProjectItem In oProjectItem.ProjectItems
                Dim oItem As EnvDTE.ProjectItem = FindProjectItemOfItem(ProjectItem0, sItemFullName)
                If Not (oItem Is Nothing) Then
                    Return oItem
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Applies the same direct lookup at the project root, then hands each top-level item to
        ''' FindProjectItemOfItem for the depth-first search.
        ''' </summary>
        Friend Shared Function FindProjectItemByName(oProject As EnvDTE.Project, sItemFullName As String) As EnvDTE.ProjectItem
            Try
                Dim oItem As EnvDTE.ProjectItem
                oItem = oProject.ProjectItems.Item(sItemFullName)
                If Not (oItem Is Nothing) Then
                    Return oItem
                End If
            Catch ex As Exception
            End Try

            For Each ProjectItem0 As EnvDTE.ProjectItem In oProject.ProjectItems
                Dim oItem As EnvDTE.ProjectItem = FindProjectItemOfItem(ProjectItem0, sItemFullName)
                If Not (oItem Is Nothing) Then
                    Return oItem
                End If
            Next

            Return Nothing
        End Function

    End Class
    '' class vsprojecthelper

    Public Class CodeHelper

    End Class
End Class
