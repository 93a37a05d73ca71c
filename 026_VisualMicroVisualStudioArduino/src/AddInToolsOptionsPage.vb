' Shows an AddInToolsOptions settings object in a property grid on a Visual Studio Tools Options
' page, and saves it when the user presses OK. The host must call OnAfterCreated before OnOK,
' because that call stores the DTE object and creates the settings object that OnOK saves. Cancel,
' help and GetProperties do nothing.
Option Strict On
Option Explicit On
Option Infer Off

Public Class AddInToolsOptionsPage
    Implements EnvDTE.IDTToolsOptionsPage


    Dim _appObject As EnvDTE.DTE
    Dim _ToolPropertiesObject As AddInToolsOptions

    ''' <summary>
    ''' Walks the DTE's loaded add-ins and returns the Object of the one whose SatelliteDllPath
    ''' equals this assembly's file location, cast to Helper. Returns Nothing when no add-in
    ''' matches.
    ''' </summary>
    Private Function findAddIn() As Helper
        For Each objAddIns As EnvDTE.AddIn In _appObject.AddIns
            If objAddIns.SatelliteDllPath = System.Reflection.Assembly.GetExecutingAssembly.Location Then
                Return CType(objAddIns.Object, Helper)
            End If
        Next

        Return Nothing
    End Function

    Public Sub OnAfterCreated(ByVal DTEObject As EnvDTE.DTE) Implements EnvDTE.IDTToolsOptionsPage.OnAfterCreated
        Me._appObject = DTEObject                                   ' application object
        ' A new settings object is built each time the page is created. The grid edits this
        ' instance directly.
        Me._ToolPropertiesObject = New AddInToolsOptions            ' settings class with persistence
        Me.PropertyGrid1.SelectedObject = Me._ToolPropertiesObject ' set the  page to edit the settings
    End Sub

    Public Sub OnOK() Implements EnvDTE.IDTToolsOptionsPage.OnOK
        ' Throws a NullReferenceException if OnAfterCreated has not run, since the settings object
        ' is only created there.
        Me._ToolPropertiesObject.SaveAll()                          ' Ok Button ( Save)
    End Sub

    Public Sub OnCancel() Implements EnvDTE.IDTToolsOptionsPage.OnCancel
        ' not implemented
    End Sub

    Public Sub OnHelp() Implements EnvDTE.IDTToolsOptionsPage.OnHelp
        ' Not Implemented
    End Sub

    Public Sub GetProperties(ByRef PropertiesObject As Object) Implements EnvDTE.IDTToolsOptionsPage.GetProperties
        ' Not Implemented
    End Sub

    Private Sub AddInToolsOptionsPage_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ClientSizeChanged
    End Sub

    Private Sub AddInToolsOptionsPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub PropertyGrid1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub AddInToolsOptionsPage_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged

    End Sub
End Class
