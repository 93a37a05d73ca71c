' Declares the AddInSketchSolution class, which has no members.
Imports EnvDTE80
Imports Visual.Micro.IO.IOHelper

Public Class AddInSketchSolution

End Class
