Namespace Autodesk.Revit.DB
Public Class Element
End Class
End Namespace
