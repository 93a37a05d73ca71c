''' <summary>
''' An empty public class with no fields, methods or state.
''' </summary>
Public Class AddinLicenseHelper
End Class
