' Small models built on the Revit stand-in, shared by the tests.
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing

Public Module Models
    ''' <summary>A wall along X (box x 0..20, y -0.25..0.25, z 0..10) and a duct crossing it.</summary>
    Public Function DuctThroughWall(ByRef wall As Wall, ByRef duct As Duct) As Document
        Dim doc As New Document()
        wall = doc.Add(New Wall("Basic Wall", New XYZ(0, 0, 0), New XYZ(20, 0, 0), 0.5, 10))
        duct = doc.Add(New Duct("Supply Duct", New XYZ(5, -5, 5), New XYZ(5, 5, 5), 1, New MEPSystem("Supply Air")))
        Return doc
    End Function

    Public Function AddPipe(doc As Document, x As Double) As Pipe
        Return doc.Add(New Pipe("Pipe", New XYZ(x, -5, 5), New XYZ(x, 5, 5), 0.2, New MEPSystem("Domestic Water")))
    End Function

    ''' <summary>The overlap in mm that a box intersection of the given volume (ft³) gives.</summary>
    Public Function OverlapMm(volume As Double) As Double
        Return volume ^ (1.0 / 3.0) * 304.8
    End Function
End Module
