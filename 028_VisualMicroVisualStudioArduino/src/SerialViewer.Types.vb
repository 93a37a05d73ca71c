' Declares the serial viewer's nested types: an enum for the received data format, an enum for the
' debug session state, the delegate signatures used to pass callbacks, and a color table for the
' tool strip. The color table maps separator, grip, border and overflow-button colors onto the
' current Visual Studio theme.
#Region "Imports"

Imports System
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.PlatformUI

#End Region

Partial Public Class SerialViewer
	Inherits System.Windows.Forms.UserControl

#Region "Types"

	''' <summary>
	''' Data format received. Can be binary, text, or text2.
	''' </summary>
	Public Enum SerialDataFormats
		''' <summary>
		''' Explicit values keep each member's number fixed, whatever the declaration order.
		''' </summary>
		Text = 0
		Binary = 1
		Text2 = 2
	End Enum

	Public Enum DebugStates
		Off = 0
		''' <summary>
		''' The brackets let the keyword On be used as a member name; code refers to it as
		''' DebugStates.On.
		''' </summary>
		[On] = 1
		Paused = 2
	End Enum

	''' <summary>
	''' The text is passed ByRef, so the method bound to this delegate can replace the caller's
	''' string variable.
	''' </summary>
	Public Delegate Sub AppendTextToSerialDataTextBoxConsumer(ByRef text As String)
	Public Delegate Sub ClearUploaderMethodConsumer()
	Private Delegate Sub CloseSerialConsumer()
	Public Delegate Sub ControlButtonEnabledConsumer(control As System.Windows.Forms.Button, bState As Boolean)
	Public Delegate Sub ControlCheckStateConsumer(control As System.Windows.Forms.ToolStripButton, bState As Boolean)
	Public Delegate Sub ControlListItemTextConsumer(control As System.Windows.Forms.Control, text As String)
	Public Delegate Sub ControlStringConsumer(control As System.Windows.Forms.Control, text As String)
	Public Delegate Sub InitUIConsumer()
	Public Delegate Sub LoadAndStartMonitorToolWindowConsumer(sPortName As String, sPortSpeed As String)
	Public Delegate Sub ParentWindowActivateConsumer()
	Public Delegate Sub ParentWindowSetVisibilityConsumer(Visibility As Boolean)
	''' <summary>
	''' The project is typed as EnvDTE.Project, the Visual Studio automation model's project object.
	''' </summary>
	Public Delegate Sub ReStartDebugSessionConsumer(oProject As EnvDTE.Project)
	Public Delegate Sub SerialMsgBytesReceived(b As Byte())
	Public Delegate Sub SerialMsgBytesRequestWrite(o As Object)
	Public Delegate Sub SerialMsgReceived(s As String)
	Public Delegate Sub SerialMsgRequestWrite(o As Object)
	Public Delegate Sub SerialMsgReset()
	Public Delegate Sub UITimerTickConsumer()

#End Region

	Partial Public Class WinFormProfessionalRenderer
		Inherits ToolStripProfessionalRenderer

#Region "Methods"

		Partial Public Class VisualMicroVSThemeColorTable
			Inherits ProfessionalColorTable

#Region "Properties"

			''' <summary>
			''' Separator, grip and border colors all return the same tool window border color, so
			''' these parts draw in one flat themed color. Each getter queries the theme on every
			''' read rather than caching it, so it gives the current theme's color when painting.
			''' </summary>
			Public Overrides ReadOnly Property SeparatorDark As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBorderColorKey)
				End Get
			End Property

			Public Overrides ReadOnly Property SeparatorLight As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBorderColorKey)
				End Get
			End Property

			Public Overrides ReadOnly Property GripDark As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBorderColorKey)
				End Get
			End Property

			Public Overrides ReadOnly Property GripLight As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBorderColorKey)
				End Get
			End Property

			Public Overrides ReadOnly Property ToolStripBorder As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.ToolWindowBorderColorKey)
				End Get
			End Property

			''' <summary>
			''' All three gradient stops return the same drop-down background color, so the overflow
			''' button paints as a solid fill with no visible gradient.
			''' </summary>
			Public Overrides ReadOnly Property OverflowButtonGradientBegin As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.DropDownBackgroundColorKey)
				End Get
			End Property

			Public Overrides ReadOnly Property OverflowButtonGradientMiddle As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.DropDownBackgroundColorKey)
				End Get
			End Property

			Public Overrides ReadOnly Property OverflowButtonGradientEnd As System.Drawing.Color
				Get
					Return VSColorTheme.GetThemedColor(EnvironmentColors.DropDownBackgroundColorKey)
				End Get
			End Property

#End Region

		End Class

#End Region

	End Class

End Class
