''' <summary>
''' Declares an empty public class with no members, so it holds no state and has no behaviour.
''' </summary>
Public Class AddInUI


End Class
