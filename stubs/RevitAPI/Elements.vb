' Stand-in for Revit's element classes (RevitAPI.dll). Elements are built in code: each constructor
' takes what the model needs, and the geometry is a list of box solids.
Namespace Autodesk.Revit.DB

    Public Class Element
        Public Property Id As ElementId = ElementId.InvalidElementId
        Public Property Name As String = ""
        Public Property Category As Category
        Public Property Document As Document
        Public Property LevelId As ElementId = ElementId.InvalidElementId
        Public Property Location As Location
        Public ReadOnly Property GeometryObjects As New List(Of GeometryObject)
        Public ReadOnly Property Parameters As New List(Of Parameter)

        Public Sub New()
        End Sub

        Public Sub New(name As String, category As BuiltInCategory, ParamArray boxes As Solid())
            Me.Name = name
            If category <> BuiltInCategory.INVALID Then Me.Category = DB.Category.GetCategory(category)
            GeometryObjects.AddRange(boxes)
        End Sub

        Public Function Geometry(options As Options) As GeometryElement
            ' The options are ignored here, while Revit's result depends on the detail level, the
            ' view and the other options.
            If GeometryObjects.Count = 0 Then Return Nothing
            Return New GeometryElement(GeometryObjects)
        End Function

        Public Function get_Geometry(options As Options) As GeometryElement
            Return Geometry(options)
        End Function

        ''' <summary>The box around all solids of the element; Nothing when it has none.</summary>
        Public Function BoundingBox(view As View) As BoundingBoxXYZ
            ' The view is ignored, whereas in Revit a view gives the element's box in that view.
            Dim solids = New GeometryElement(GeometryObjects).AllSolids().ToList()
            If solids.Count = 0 Then Return Nothing
            Return New BoundingBoxXYZ With {
                .Min = New XYZ(solids.Min(Function(s) s.Min.X), solids.Min(Function(s) s.Min.Y), solids.Min(Function(s) s.Min.Z)),
                .Max = New XYZ(solids.Max(Function(s) s.Max.X), solids.Max(Function(s) s.Max.Y), solids.Max(Function(s) s.Max.Z))}
        End Function

        Public Function get_BoundingBox(view As View) As BoundingBoxXYZ
            Return BoundingBox(view)
        End Function

        Public Function get_Parameter(p As BuiltInParameter) As Parameter
            Return Parameters.FirstOrDefault(Function(x) x.BuiltIn = p)
        End Function

        Public Function GetParameters(name As String) As IList(Of Parameter)
            Return Parameters.Where(Function(x) x.Name = name).ToList()
        End Function

        Public Shared Function GetChangeTypeGeometry() As ChangeType
            Return New ChangeType("Geometry")
        End Function

        Public Shared Function GetChangeTypeElementAddition() As ChangeType
            Return New ChangeType("ElementAddition")
        End Function

        Public Shared Function GetChangeTypeAny() As ChangeType
            Return New ChangeType("Any")
        End Function

        ''' <summary>Copies of the state a transaction restores on roll back.</summary>
        Friend Overridable Function SaveState() As Object
            Return Nothing
        End Function

        Friend Overridable Sub RestoreState(state As Object)
        End Sub

        ''' <summary>A box of the given width around a segment in plan, from its Z up by height.</summary>
        Protected Shared Function SweptBox(p0 As XYZ, p1 As XYZ, width As Double, bottom As Double, top As Double) As Solid
            ' The result is always axis-aligned, so a run not parallel to X or Y gets a box wider
            ' than Revit's real solid, and p1.Z is ignored.
            Dim d = p1 - p0
            Dim len = Math.Sqrt(d.X * d.X + d.Y * d.Y)
            Dim n = New XYZ(-d.Y / len, d.X / len, 0) * (width / 2)
            Dim corners = {p0 + n, p0 - n, p1 + n, p1 - n}
            Return New Solid(New XYZ(corners.Min(Function(c) c.X), corners.Min(Function(c) c.Y), bottom),
                             New XYZ(corners.Max(Function(c) c.X), corners.Max(Function(c) c.Y), top))
        End Function
    End Class

    ''' <summary>Types, such as view family types, which WhereElementIsNotElementType leaves out.</summary>
    Public Class ElementType
        Inherits Element
    End Class

    Public Class ViewFamilyType
        Inherits ElementType
        Public Property ViewFamily As ViewFamily
    End Class

    Public Class Level
        Inherits Element

        Public Sub New(name As String)
            MyBase.New(name, BuiltInCategory.OST_Levels)
        End Sub
    End Class

    Public Class ProjectInfo
        Inherits Element
        ''' <summary>
        ''' Revit's ProjectInfo names this value Number.
        ''' </summary>
        Public Property ProjectNumber As String = ""
    End Class

    Public Class Wall
        Inherits Element

        Public Sub New(name As String, p0 As XYZ, p1 As XYZ, thickness As Double, height As Double)
            MyBase.New(name, BuiltInCategory.OST_Walls, SweptBox(p0, p1, thickness, p0.Z, p0.Z + height))
            Location = New LocationCurve(Line.CreateBound(p0, p1))
        End Sub
    End Class

    Public Class Floor
        Inherits Element

        Public Sub New(name As String, min As XYZ, max As XYZ)
            MyBase.New(name, BuiltInCategory.OST_Floors, New Solid(min, max))
        End Sub
    End Class

    Public Class MEPSystem
        Inherits Element

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A duct, pipe or conduit run: a square section of the given size around its line.</summary>
    Public Class MEPCurve
        Inherits Element
        Public Property MEPSystem As MEPSystem

        Public Sub New(name As String, category As BuiltInCategory, p0 As XYZ, p1 As XYZ, size As Double, system As MEPSystem)
            MyBase.New(name, category, SweptBox(p0, p1, size, p0.Z - size / 2, p0.Z + size / 2))
            Location = New LocationCurve(Line.CreateBound(p0, p1))
            MEPSystem = system
        End Sub
    End Class

    ''' <summary>A placed family: beams, columns, equipment. Its box is centred on its point.</summary>
    Public Class FamilyInstance
        Inherits Element
        Public Property Host As Element

        Public Sub New(name As String, category As BuiltInCategory, point As XYZ, size As XYZ, Optional host As Element = Nothing)
            MyBase.New(name, category, New Solid(point - size * 0.5, point + size * 0.5))
            Location = New LocationPoint(point)
            Me.Host = host
        End Sub
    End Class

    Public Class ImportInstance
        Inherits Element
        Public Property IsLinked As Boolean
    End Class

    Public Class Family
        Inherits Element
        Public Property IsInPlace As Boolean
    End Class

    Public Class Dimension
        Inherits Element
        Public Property ValueOverride As String
    End Class

    Public Class RevitLinkInstance
        Inherits Element
        Private ReadOnly _linkDoc As Document
        Private ReadOnly _transform As Transform

        Public Sub New(name As String, linkDocument As Document, placement As Transform)
            Me.Name = name
            _linkDoc = linkDocument
            _transform = placement
        End Sub

        Public Function GetLinkDocument() As Document
            Return _linkDoc
        End Function

        Public Function GetTotalTransform() As Transform
            Return _transform
        End Function
    End Class

    Public Class View
        Inherits Element
        Public Property ViewType As ViewType = ViewType.FloorPlan
        Public Property IsTemplate As Boolean
        Public Property CanBePrinted As Boolean = True
        Public Property ViewTemplateId As ElementId = ElementId.InvalidElementId
        Public Property IsAssemblyView As Boolean
        Public Property DetailLevel As ViewDetailLevel = ViewDetailLevel.Coarse
        Private _isolated As List(Of ElementId)
        Private _overrides As New Dictionary(Of ElementId, OverrideGraphicSettings)

        Public Sub New(name As String)
            MyBase.New(name, BuiltInCategory.OST_Views)
        End Sub

        Public Function IsTemporaryHideIsolateActive() As Boolean
            Return _isolated IsNot Nothing
        End Function

        Public Sub DisableTemporaryViewMode(mode As TemporaryViewMode)
            _isolated = Nothing
        End Sub

        Public Sub IsolateElementsTemporary(ids As ICollection(Of ElementId))
            _isolated = ids.ToList()
        End Sub

        ''' <summary>The ids isolated in this view; empty when nothing is.</summary>
        Public Function GetIsolatedElementIds() As IList(Of ElementId)
            Return If(_isolated, New List(Of ElementId))
        End Function

        Public Sub SetElementOverrides(id As ElementId, settings As OverrideGraphicSettings)
            ' Revit allows this only inside an open transaction, but this stub sets it at any
            ' time.
            _overrides(id) = settings
        End Sub

        Public Function GetElementOverrides(id As ElementId) As OverrideGraphicSettings
            Return If(_overrides.ContainsKey(id), _overrides(id), New OverrideGraphicSettings())
        End Function

        Friend Overrides Function SaveState() As Object
            Return {_isolated, New Dictionary(Of ElementId, OverrideGraphicSettings)(_overrides), DetailLevel, Name}
        End Function

        Friend Overrides Sub RestoreState(state As Object)
            Dim s = DirectCast(state, Object())
            _isolated = s(0) : _overrides = s(1) : DetailLevel = s(2) : Name = s(3)
        End Sub
    End Class

    Public Class View3D
        Inherits View
        Public Property IsSectionBoxActive As Boolean
        Private _sectionBox As BoundingBoxXYZ

        Public Sub New(name As String)
            MyBase.New(name)
            ViewType = ViewType.ThreeD
        End Sub

        Public Sub SetSectionBox(box As BoundingBoxXYZ)
            _sectionBox = box
        End Sub

        Public Function GetSectionBox() As BoundingBoxXYZ
            Return _sectionBox
        End Function

        Public Shared Function CreateIsometric(doc As Document, viewFamilyTypeId As ElementId) As View3D
            ' Revit requires an open transaction and a 3D view family type id; this stub ignores
            ' the id and names the view from a count of the existing 3D views.
            Return doc.Add(New View3D("3D View " & (doc.AllElements().OfType(Of View3D)().Count() + 1)))
        End Function

        Friend Overrides Function SaveState() As Object
            Return {MyBase.SaveState(), IsSectionBoxActive, _sectionBox}
        End Function

        Friend Overrides Sub RestoreState(state As Object)
            Dim s = DirectCast(state, Object())
            MyBase.RestoreState(s(0)) : IsSectionBoxActive = s(1) : _sectionBox = s(2)
        End Sub
    End Class
End Namespace
