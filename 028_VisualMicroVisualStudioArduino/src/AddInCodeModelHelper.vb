''' <summary>
''' Sets a breakpoint on each function among the direct children of the class containing the active
''' document's caret, adding each by its full name at column 1 with a when-true condition type, and
''' does nothing when no enclosing class is found.
''' </summary>
Public Class AddInCodeModelHelper
    Public Sub AddBreakpointInAllClassMembers(DTE As EnvDTE80.DTE2)
        Dim debugger = DTE.Debugger
        Dim cls As EnvDTE.CodeElement = CType(DTE.ActiveDocument.Selection, EnvDTE.TextSelection).ActivePoint.CreateEditPoint.CodeElement(EnvDTE.vsCMElement.vsCMElementClass)

        If Not cls Is Nothing Then

            For Each el As EnvDTE.CodeElement In cls.Children
                If el.Kind = EnvDTE.vsCMElement.vsCMElementFunction Then

                    Dim b As EnvDTE.Breakpoint
                    b = debugger.Breakpoints.Add(el.FullName, , , 1, , EnvDTE.dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue)

                End If
            Next
        End If
    End Sub
End Class
