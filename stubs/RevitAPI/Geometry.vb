' Stand-in for Revit's geometry API (RevitAPI.dll): solids are axis-aligned boxes and transforms are
' translations, which is all the model of this stand-in needs.
Namespace Autodesk.Revit.DB

    Public MustInherit Class GeometryObject
    End Class

    Public Class Solid
        Inherits GeometryObject
        Public ReadOnly Property Min As XYZ
        Public ReadOnly Property Max As XYZ

        ''' <summary>A box between two corners; an inverted box is empty.</summary>
        Public Sub New(min As XYZ, max As XYZ)
            Me.Min = min
            Me.Max = max
        End Sub

        Private ReadOnly Property Size As XYZ
            Get
                Return New XYZ(Math.Max(0, Max.X - Min.X), Math.Max(0, Max.Y - Min.Y), Math.Max(0, Max.Z - Min.Z))
            End Get
        End Property

        Public ReadOnly Property Volume As Double
            Get
                Return Size.X * Size.Y * Size.Z
            End Get
        End Property

        Public ReadOnly Property SurfaceArea As Double
            Get
                If Volume = 0 Then Return 0
                Dim s = Size
                Return 2 * (s.X * s.Y + s.Y * s.Z + s.Z * s.X)
            End Get
        End Property
    End Class

    Public Class GeometryElement
        Inherits GeometryObject
        Implements IEnumerable(Of GeometryObject)
        Private ReadOnly _objects As List(Of GeometryObject)

        Public Sub New(objects As IEnumerable(Of GeometryObject))
            _objects = objects.ToList()
        End Sub

        ''' <summary>Every solid, with those of nested instances placed by their transforms.</summary>
        Friend Function AllSolids() As IEnumerable(Of Solid)
            Return _objects.SelectMany(Function(o) As IEnumerable(Of Solid)
                                           If TypeOf o Is Solid Then Return {DirectCast(o, Solid)}
                                           If TypeOf o Is GeometryInstance Then Return DirectCast(o, GeometryInstance).GetInstanceGeometry().AllSolids()
                                           If TypeOf o Is GeometryElement Then Return DirectCast(o, GeometryElement).AllSolids()
                                           Return {}
                                       End Function)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of GeometryObject) Implements IEnumerable(Of GeometryObject).GetEnumerator
            Return _objects.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Geometry defined once and placed by a transform, as a family's symbol is.</summary>
    Public Class GeometryInstance
        Inherits GeometryObject
        Private ReadOnly _symbol As GeometryElement
        Public ReadOnly Property Transform As Transform

        Public Sub New(symbolGeometry As GeometryElement, placement As Transform)
            _symbol = symbolGeometry
            Transform = placement
        End Sub

        Public Function GetInstanceGeometry() As GeometryElement
            ' Only solids come through here, with nested instances and elements flattened into one
            ' list. Revit's instance geometry also keeps the symbol's curves, points and other
            ' objects.
            Return New GeometryElement(_symbol.AllSolids().Select(Function(s) SolidUtils.CreateTransformed(s, Transform)))
        End Function
    End Class

    Public Class Transform
        Public ReadOnly Property Origin As XYZ

        Private Sub New(origin As XYZ)
            Me.Origin = origin
        End Sub

        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform(XYZ.Zero)
            End Get
        End Property

        Public Shared Function CreateTranslation(v As XYZ) As Transform
            Return New Transform(v)
        End Function

        Public ReadOnly Property Inverse As Transform
            Get
                Return New Transform(XYZ.Zero - Origin)
            End Get
        End Property

        Public Function Multiply(right As Transform) As Transform
            Return New Transform(Origin + right.Origin)
        End Function

        Public Function OfPoint(p As XYZ) As XYZ
            Return p + Origin
        End Function
    End Class

    Public Class SolidUtils
        Public Shared Function CreateTransformed(s As Solid, t As Transform) As Solid
            Return New Solid(t.OfPoint(s.Min), t.OfPoint(s.Max))
        End Function
    End Class

    Public Class BooleanOperationsUtils
        ''' <summary>The overlap of two boxes; an empty solid when they do not overlap.</summary>
        Public Shared Function ExecuteBooleanOperation(a As Solid, b As Solid, op As BooleanOperationsType) As Solid
            ' The op argument is ignored and the overlap box is always returned, unlike Revit,
            ' which also performs Union and Difference.
            Return New Solid(New XYZ(Math.Max(a.Min.X, b.Min.X), Math.Max(a.Min.Y, b.Min.Y), Math.Max(a.Min.Z, b.Min.Z)),
                             New XYZ(Math.Min(a.Max.X, b.Max.X), Math.Min(a.Max.Y, b.Max.Y), Math.Min(a.Max.Z, b.Max.Z)))
        End Function

        Friend Shared Function Overlaps(a As IEnumerable(Of Solid), b As IEnumerable(Of Solid)) As Boolean
            Return a.Any(Function(x) b.Any(Function(y) ExecuteBooleanOperation(x, y, BooleanOperationsType.Intersect).Volume > 0))
        End Function
    End Class

    Public MustInherit Class Curve
        Public MustOverride Function GetEndPoint(index As Integer) As XYZ
        Public MustOverride Function Intersect(other As Curve, ByRef results As IntersectionResultArray) As SetComparisonResult
    End Class

    Public Class Line
        Inherits Curve
        Private ReadOnly _p0 As XYZ
        Private ReadOnly _p1 As XYZ

        Private Sub New(p0 As XYZ, p1 As XYZ)
            _p0 = p0 : _p1 = p1
        End Sub

        ''' <summary>
        ''' Any two points are accepted here, even equal ones, whereas Revit's Line.CreateBound
        ''' throws when the points are too close to make a line.
        ''' </summary>
        Public Shared Function CreateBound(p0 As XYZ, p1 As XYZ) As Line
            Return New Line(p0, p1)
        End Function

        Public Overrides Function GetEndPoint(index As Integer) As XYZ
            ' Any index other than 0 gives the second end point here; Revit throws for an index
            ' other than 0 or 1.
            Return If(index = 0, _p0, _p1)
        End Function

        ''' <summary>
        ''' Intersects two segments in plan. Crossing segments give Overlap with the point; collinear
        ''' ones give Equal, Subset (this lies within the other), Superset or Overlap; others Disjoint.
        ''' </summary>
        Public Overrides Function Intersect(other As Curve, ByRef results As IntersectionResultArray) As SetComparisonResult
            Const eps = 0.000000001
            Dim q0 = other.GetEndPoint(0), q1 = other.GetEndPoint(1)
            Dim d = _p1 - _p0, e = q1 - q0, w = q0 - _p0
            Dim cross = d.X * e.Y - d.Y * e.X
            If Math.Abs(cross) > eps Then
                Dim t = (w.X * e.Y - w.Y * e.X) / cross
                Dim u = (w.X * d.Y - w.Y * d.X) / cross
                If t < -eps OrElse t > 1 + eps OrElse u < -eps OrElse u > 1 + eps Then Return SetComparisonResult.Disjoint
                results = New IntersectionResultArray()
                results.Append(New IntersectionResult(_p0 + d * t))
                Return SetComparisonResult.Overlap
            End If
            If Math.Abs(w.X * d.Y - w.Y * d.X) > eps Then Return SetComparisonResult.Disjoint
            ' Collinear: compare the parameter ranges of both segments along this one.
            Dim len2 = d.X * d.X + d.Y * d.Y
            Dim a0 = ((q0 - _p0).X * d.X + (q0 - _p0).Y * d.Y) / len2
            Dim a1 = ((q1 - _p0).X * d.X + (q1 - _p0).Y * d.Y) / len2
            Dim lo = Math.Min(a0, a1), hi = Math.Max(a0, a1)
            If hi < -eps OrElse lo > 1 + eps Then Return SetComparisonResult.Disjoint
            If Math.Abs(lo) < eps AndAlso Math.Abs(hi - 1) < eps Then Return SetComparisonResult.Equal
            If lo <= eps AndAlso hi >= 1 - eps Then Return SetComparisonResult.Subset
            If lo >= -eps AndAlso hi <= 1 + eps Then Return SetComparisonResult.Superset
            Return SetComparisonResult.Overlap
        End Function
    End Class

    Public Class IntersectionResult
        Public ReadOnly Property XYZPoint As XYZ

        Public Sub New(p As XYZ)
            XYZPoint = p
        End Sub
    End Class

    Public Class IntersectionResultArray
        Private ReadOnly _items As New List(Of IntersectionResult)

        Public ReadOnly Property Size As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As IntersectionResult
            Get
                Return _items(index)
            End Get
        End Property

        Public Sub Append(r As IntersectionResult)
            _items.Add(r)
        End Sub
    End Class

    Public MustInherit Class Location
    End Class

    Public Class LocationPoint
        Inherits Location
        Public ReadOnly Property Point As XYZ

        Public Sub New(p As XYZ)
            Point = p
        End Sub
    End Class

    Public Class LocationCurve
        Inherits Location
        Public ReadOnly Property Curve As Curve

        Public Sub New(c As Curve)
            Curve = c
        End Sub
    End Class
End Namespace
