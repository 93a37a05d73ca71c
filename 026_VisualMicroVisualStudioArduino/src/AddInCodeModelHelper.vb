' Adds a debugger breakpoint on each function of the class that contains the caret in the active
' document, using the DTE code model.
Imports EnvDTE
Imports EnvDTE80

Public Class AddInCodeModelHelper
    Public Sub AddBreakpointInAllClassMembers(ByVal DTE As DTE2)


        Dim elem As CodeElement
        Dim dbg As EnvDTE.Debugger
        Dim oEditPoint As EditPoint
        Dim sel As TextSelection

        dbg = DTE.Debugger

        sel = DTE.ActiveDocument.Selection
        oEditPoint = sel.ActivePoint.CreateEditPoint

        ' Get the class...
        elem = oEditPoint.CodeElement(vsCMElement.vsCMElementClass)

        ' If the caret is not inside a class, CodeElement returns Nothing and no breakpoints are
        ' added.
        If Not (elem Is Nothing) Then
            ' And set breakpoints on all its members..
            For Each elem In elem.Children
                ' Only function children are used, and each breakpoint is set by the function's
                ' full name.
                If elem.Kind = EnvDTE.vsCMElement.vsCMElementFunction Then
                    ' Add a breakpoint...

                    dbg.Breakpoints.Add(elem.FullName)

                End If
            Next
        End If
    End Sub

End Class
