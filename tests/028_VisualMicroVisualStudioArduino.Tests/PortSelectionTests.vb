Imports VisualStudio.StandIn
Imports Visual.Micro.Visual.Studio.Arduino

''' <summary>
''' The ports combo on the toolbar: a pick reaches Helper.Exec as the menu click does and selects
''' the port for the add-in.
''' </summary>
Public Class PortSelectionTests
    Inherits OptionsTestBase

    Private Const ComboCommand As String = "Visual.Micro.Visual.Studio.Arduino.Helper.ArduinoSerialPortsComboBox"

    ''' <summary>The add-in as the package creates it, on a Visual Studio stand-in with no commands.</summary>
    Friend Shared Function StartedAddIn(Optional ByRef dte As Dte = Nothing) As AddInApp
        Dim vsct = IO.Path.GetTempFileName()
        IO.File.WriteAllText(vsct, "<CommandTable xmlns=""http://schemas.microsoft.com/VisualStudio/2005-10-18/CommandTable""/>")
        dte = New Dte(Shell.Start(), New CommandTable(vsct))
        IO.File.Delete(vsct)
        Dim app As New AddInApp(CType(dte.Object, EnvDTE.DTE), Nothing)
        app.AppSettings.AddInInstalled = True
        app.SetupUI()
        Helper.AddInApp = app
        Return app
    End Function

    <Fact>
    Public Sub A_Port_Picked_In_The_Combo_Is_Selected_And_Remembered()
        Dim app = StartedAddIn()
        ' Friendly port names come from WMI, which Mono lacks: once the machine's ports (such as
        ' /dev/ttyS0) have been listed, the lookup throws. The plain port list is used here.
        app.AppSettings.ComFriendlyPortNames = False
        Dim picked As Object = "esp32.local"
        Dim handled As Boolean

        Call New Helper().Exec(ComboCommand, EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault, picked, Nothing, handled)

        Assert.True(handled)
        Assert.Equal("esp32.local", app.SelectedPort)
        Assert.Equal("esp32.local", New AddInToolsOptions().ComLastPort)
    End Sub

End Class
