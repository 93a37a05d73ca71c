' Install helper for eV2005 whose add-in folder is Documents\Visual Studio 2005\Addins, created if
' missing so that callers receive a path that exists.
Imports System.IO
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.Install.Helper.VsHelperImp

Namespace Visual.Micro.Install.Helper

Public Class Vs2005Helper
    Inherits VsInstallHelper

    Sub New()
        MyBase.New(VsHelperImp.VSVersion.eV2005)
    End Sub

    Public Overrides Function GetAddinTargetPath() As String
        Dim AddinPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Visual Studio 2005\Addins")
        Dim Addin As DirectoryInfo = New DirectoryInfo(AddinPath)
        ' Create throws if the folder cannot be made, and nothing here catches it.
        If (Not Addin.Exists) Then
            Addin.Create()
        End If
        Return AddinPath
    End Function

End Class
End Namespace
