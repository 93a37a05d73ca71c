' Install helper for eAS70; it only passes its version to the base constructor.
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.Install.Helper.VsHelperImp

Namespace Visual.Micro.Install.Helper

Public Class AS70Helper
    Inherits VsInstallHelper

    Sub New()
        MyBase.New(VsHelperImp.VSVersion.eAS70)
    End Sub

End Class
End Namespace
