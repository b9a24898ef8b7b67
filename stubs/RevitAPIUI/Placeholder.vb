Namespace Autodesk.Revit.UI
Public Class UIApplication
End Class
End Namespace
