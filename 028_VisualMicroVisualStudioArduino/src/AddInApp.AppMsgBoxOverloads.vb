' Message-box helpers for the add-in that show a dialog owned by the sketch's parent window, plus
' a wrapper that refreshes a project's IntelliSense without letting errors escape.
#Region "Imports"

Imports EnvDTE
Imports System.Windows.Forms
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.vTaskDialog.Forms

#End Region

Partial Public Class AddInApp
	Inherits SketchAddInAppBase
	Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
	Implements IWin32Window

	Private Function AppMsgBox(sMsg As String, mButtons As vmMessageBoxButtons, sTitle As String) As VDialogResult
		Return VDialog.Show(SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
	End Function

	''' <summary>
	''' Shows the same dialog as the overload above; only the parameter order differs.
	''' </summary>
	Private Function AppMsgBox(sMsg As String, sTitle As String, mButtons As vmMessageBoxButtons) As VDialogResult
		Return VDialog.Show(SketchBase.ParentWin32window, sMsg, sTitle, mButtons)
	End Function

	Private Sub RefreshIntellisenseOfSketch(oProject As Project, Optional sk As SketchBuilder = Nothing)
		' Any exception from the refresh is caught and discarded, so callers get no sign that it
		' failed.
		Try
			_RefreshIntellisenseOfSketch(oProject, sk)
		Catch ex As Exception
		End Try
	End Sub

End Class
