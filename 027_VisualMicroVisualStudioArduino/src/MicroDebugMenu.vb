' Keeps the board's "vm.debug.menu" preference subtree and replaces it each time RefreshMenuPrefs
' is called.
Option Explicit On
Option Strict On

Imports Visual.Micro.TorneZaAPI
Imports Microsoft.VisualStudio.Shell
Imports Visual.Micro.Utils


Public Class MicroDebugMenu


    Public Sub New()
    End Sub

    Private MenuPreferences As MCUPreferencesMap

    Public Sub RefreshMenuPrefs(ByVal brd As Board)
        MenuPreferences = brd.createSubTree("vm.debug.menu")
    End Sub


End Class
