' Install helper for eAS62 whose add-in target is Documents\Visual Studio 2010\Addins, the same
' folder that AS61Helper and Vs2010Helper return.
Imports System.IO
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.Install.Helper.VsHelperImp

Namespace Visual.Micro.Install.Helper

Public Class AS62Helper
    Inherits VsInstallHelper

    Sub New()
        MyBase.New(VsHelperImp.VSVersion.eAS62)
    End Sub

    Public Overrides Function GetAddinTargetPath() As String
        Dim AddinPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Visual Studio 2010\Addins")
        Dim Addin As DirectoryInfo = New DirectoryInfo(AddinPath)
        ' The existence check leaves an existing folder and its contents untouched.
        If (Not Addin.Exists) Then
            Addin.Create()
        End If
        Return AddinPath
    End Function

End Class
End Namespace
