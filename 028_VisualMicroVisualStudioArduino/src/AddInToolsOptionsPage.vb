Imports System
Imports EnvDTE

''' <summary>
''' Tools->Options Page
''' </summary>
Public Class AddInToolsOptionsPage
    Implements EnvDTE.IDTToolsOptionsPage


    Dim _appObject As DTE


    Dim _ToolPropertiesObject As AddInToolsOptions

    Private Function findAddIn() As Helper
        For Each candidate As AddIn In _appObject.AddIns
            ' Picks the add-in whose satellite DLL path equals this assembly's file location.
            If (candidate.SatelliteDllPath = System.Reflection.Assembly.GetExecutingAssembly().Location) Then
                ' CType throws InvalidCastException if the matched add-in's Object is not a
                ' Helper.
                Return CType(candidate.Object, Helper)
            End If
        Next candidate
        ' Nothing when no loaded add-in matches.
        Return Nothing
    End Function

    ''' <summary>
    ''' Called after Create, when the page is first shown.
    ''' </summary>
    ''' <param name="DTEObject">The current DTE.</param>
    Public Sub OnAfterCreated(ByVal DTEObject As EnvDTE.DTE) Implements EnvDTE.IDTToolsOptionsPage.OnAfterCreated

        ' findAddIn walks this DTE's AddIns, so it must be set first.
        _appObject = DTEObject
        ' Each call makes a fresh options object, so grid edits go only to this instance and stay
        ' unsaved until OnOK calls SaveAll.
        _ToolPropertiesObject = New AddInToolsOptions()
        PropertyGrid1.SelectedObject = _ToolPropertiesObject

    End Sub

    ''' <summary>
    ''' Called when the user clicks the OK button on the Options dialog box.
    ''' </summary>
    Public Sub OnOK() Implements EnvDTE.IDTToolsOptionsPage.OnOK
        ' Needs OnAfterCreated to have run first; before that, _ToolPropertiesObject is Nothing.
        _ToolPropertiesObject.SaveAll()
    End Sub

    ''' <summary>
    ''' Called when the user Cancels the dialog box or any 
    ''' page loses focus.  
    ''' </summary>
    Public Sub OnCancel() Implements EnvDTE.IDTToolsOptionsPage.OnCancel

    End Sub

    ''' <summary>
    ''' Called when the user presses F1 or clicks the Help button.
    ''' </summary>
    Public Sub OnHelp() Implements EnvDTE.IDTToolsOptionsPage.OnHelp

    End Sub

    ''' <summary>
    ''' Used to get the automation object that is bound to your page.
    ''' </summary>
    ''' <param name="PropertiesObject"></param>
    Public Sub GetProperties(ByRef PropertiesObject As Object) Implements EnvDTE.IDTToolsOptionsPage.GetProperties

    End Sub

    Private Sub AddInToolsOptionsPage_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ClientSizeChanged

    End Sub
  
    Public Sub New()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub AddInToolsOptionsPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub PropertyGrid1_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub AddInToolsOptionsPage_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged

    End Sub
End Class
