' Maps a VSVersion to a registry version string and root path, and reports a version as installed
' when its FontAndColors key exists under HKEY_CURRENT_USER. GetVersionString feeds both
' m_VsRegPath, which picks the Atmel or Microsoft root, and GetExternalToolPath, which joins the
' two into the key that IsInstalled opens.
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports EnvDTE
Imports EnvDTE80
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualStudio.CommandBars
Imports Extensibility

Namespace Visual.Micro.Install.Helper

Public Class VsHelperImp

    Enum VSVersion
        eV2005
        eV2008
        eV2010
        eV2012
        eAS61
        eV2013
        eAS62
        eAS70
    End Enum

    Private m_eVersion As VSVersion

    Sub New(ByVal eVersion As VSVersion)
        Me.m_eVersion = eVersion
    End Sub

    ''' <summary>
    ''' The key is opened for writing, and any exception while opening it, such as denied access, is
    ''' swallowed and yields False.
    ''' </summary>
    Public Function IsInstalled() As Boolean
        Dim externalToolPath As String = GetExternalToolPath()

        Try
            Using hk As RegistryKey = Registry.CurrentUser
                Using sk As RegistryKey = hk.OpenSubKey(externalToolPath, True)
                    If sk IsNot Nothing Then
                        Return True
                    End If
                End Using
            End Using
        Catch ex As Exception
        End Try

        Return False
    End Function

    Public ReadOnly Property m_VsRegPath As String
        Get
            ' Only version strings that begin with 6, such as "6.1" and "6.2", select the Atmel
            ' root; "10.0" has no 6 at index 0, so it stays with Microsoft.
            If (GetVersionString.IndexOf("6") = 0) Then
                Return "Software\Atmel\AtmelStudio"
            Else
                Return "Software\Microsoft\VisualStudio"
            End If
        End Get
    End Property

    Private Function GetExternalToolPath() As String
        Dim strExternalToolPath As String

        Dim versionString As String = GetVersionString()
        ' For eAS62 this gives Software\Atmel\AtmelStudio\6.2\FontAndColors.
        strExternalToolPath = m_VsRegPath & Convert.ToString("\") & versionString & "\FontAndColors"

        Return strExternalToolPath
    End Function

    Public Function GetVersionString() As String
        ' Versions without a case, such as eAS70, keep this default and resolve as "9.0".
        Dim strVersion As String = "9.0"
        Select Case (m_eVersion)
            Case VSVersion.eV2005
                strVersion = "8.0"
            Case VSVersion.eV2008
                strVersion = "9.0"
            Case VSVersion.eV2010
                strVersion = "10.0"
            Case VSVersion.eV2012
                strVersion = "11.0"
            Case VSVersion.eV2013
                strVersion = "12.0"
            Case VSVersion.eAS61
                strVersion = "6.1"
            Case VSVersion.eAS62
                strVersion = "6.2"
        End Select

        Return strVersion
    End Function

End Class
End Namespace
