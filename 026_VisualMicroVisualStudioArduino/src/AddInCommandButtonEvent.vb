''' <summary>
''' Declares an empty class that has no members.
''' </summary>
Public Class AddInCommandButtonEvent
End Class
