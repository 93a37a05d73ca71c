Imports Microsoft.Win32
Imports VisualStudio.StandIn
Imports Visual.Micro.Visual.Studio.Arduino

''' <summary>
''' The options page (AddInToolsOptions, the add-in's AppSettings) keeps its values in the user
''' registry (Mono's registry here); each test starts and ends with that key removed, on the
''' Visual Studio stand-in.
''' </summary>
Public MustInherit Class OptionsTestBase
    Implements IDisposable

    Friend Const OptionsKey As String = "Software\Visual Micro\Options"

    ' Mono's registry writes a changed key out 3 s later, on a timer; timers still pending when the
    ' test domain unloads can hang the unload, so it waits for them.
    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(s, e) Threading.Thread.Sleep(3500)
    End Sub

    Protected Sub New()
        Shell.Start()
        Registry.CurrentUser.DeleteSubKeyTree(OptionsKey, False)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Helper.AddInApp = Nothing
        Registry.CurrentUser.DeleteSubKeyTree(OptionsKey, False)
    End Sub
End Class

Public Class SettingsTests
    Inherits OptionsTestBase

    <Fact>
    Public Sub A_Setting_Written_On_The_Options_Page_Is_Read_Back_By_A_New_Page()
        Dim page As New AddInToolsOptions()
        Assert.False(page.CompilerVerbose)
        page.CompilerVerbose = True
        page.LastBoardName = "Arduino Uno"

        Dim reread As New AddInToolsOptions()
        Assert.True(reread.CompilerVerbose)
        Assert.Equal("Arduino Uno", reread.LastBoardName)
    End Sub

    <Fact>
    Public Sub Cached_Settings_Reach_Storage_On_SaveAll_And_ReloadAll_Drops_Unsaved_Edits()
        Dim page As New AddInToolsOptions()
        page.DebuggerAutoCreateTracePointMessage = "hit {i}"
        Assert.Equal("", New AddInToolsOptions().DebuggerAutoCreateTracePointMessage)

        page.SaveAll()
        Assert.Equal("hit {i}", New AddInToolsOptions().DebuggerAutoCreateTracePointMessage)

        page.DebuggerAutoCreateTracePointMessage = "unsaved"
        page.ReloadAll()
        Assert.Equal("hit {i}", page.DebuggerAutoCreateTracePointMessage)
    End Sub

    <Fact>
    Public Sub An_Emptied_Text_Setting_Reads_As_Its_Default_And_Is_Removed_On_Save()
        Dim page As New AddInToolsOptions()
        page.DebuggerAutoCreateTracePointMessage = "x"
        page.SaveAll()
        page.DebuggerAutoCreateTracePointMessage = ""
        Assert.Equal("", page.DebuggerAutoCreateTracePointMessage)
        page.SaveAll()

        Using key = Registry.CurrentUser.OpenSubKey(OptionsKey & "\Debug Auto Breakpoints")
            Assert.Null(key.GetValue("loop(): Message Text"))
        End Using
    End Sub

End Class
