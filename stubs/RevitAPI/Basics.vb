' Stand-in for Revit's API (RevitAPI.dll): ids, categories, points, boxes and enums.
' Revit can't be had here; this holds only what src/ calls, over an in-memory model.
Namespace Autodesk.Revit.DB

    Public Enum BuiltInCategory
        ''' <summary>
        ''' These numbers are not Revit's own category ids, so raw integers stored from a real model
        ''' will not map onto these names.
        ''' </summary>
        INVALID = -1
        OST_Walls = -101
        OST_Floors = -102
        OST_Roofs = -103
        OST_Doors = -104
        OST_Windows = -105
        OST_Columns = -106
        OST_Furniture = -107
        OST_GenericModel = -108
        OST_SpecialityEquipment = -109
        OST_MechanicalEquipment = -110
        OST_PlumbingFixtures = -111
        OST_LightingFixtures = -112
        OST_DuctCurves = -113
        OST_PipeCurves = -114
        OST_Conduit = -115
        OST_CableTray = -116
        OST_StructuralFraming = -117
        OST_StructuralColumns = -118
        OST_StructuralFoundation = -119
        OST_Views = -120
        OST_Levels = -121
        OST_Dimensions = -122
    End Enum

    ''' <summary>Parameters read by id. The stand-in knows only the sheet a view is placed on.</summary>
    Public Enum BuiltInParameter
        INVALID = -1
        VIEWER_SHEET_NUMBER = -1006601
    End Enum

    Public Enum ViewType
        FloorPlan
        ThreeD
        Legend
        DrawingSheet
        Schedule
    End Enum

    Public Enum ViewFamily
        FloorPlan
        ThreeDimensional
    End Enum

    Public Enum ViewDetailLevel
        Coarse
        Medium
        Fine
    End Enum

    Public Enum TemporaryViewMode
        TemporaryHideIsolate
    End Enum

    Public Enum CategoryType
        Model
        Annotation
    End Enum

    Public Enum SetComparisonResult
        Disjoint
        Overlap
        Subset
        Superset
        Equal
    End Enum

    Public Enum BooleanOperationsType
        Intersect
    End Enum

    Public Enum ChangePriority
        [Structure]
    End Enum

    Public Enum ImageResolution
        DPI_150
    End Enum

    Public Enum ExportRange
        CurrentView
    End Enum

    Public Enum ZoomFitType
        FitToPage
    End Enum

    Public Enum ImageFileType
        PNG
    End Enum

    Public Class ElementId
        Public ReadOnly Property IntegerValue As Integer
        Public Shared ReadOnly InvalidElementId As New ElementId(-1)

        Public Sub New(id As Integer)
            IntegerValue = id
        End Sub

        Public Sub New(category As BuiltInCategory)
            IntegerValue = CInt(category)
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ElementId)
            Return other IsNot Nothing AndAlso other.IntegerValue = IntegerValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return IntegerValue
        End Function

        Public Overrides Function ToString() As String
            Return IntegerValue.ToString()
        End Function

        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.IntegerValue = b.IntegerValue
        End Operator

        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator
    End Class

    Public Class Category
        Private Shared ReadOnly _all As New Dictionary(Of BuiltInCategory, Category)
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Name As String
        Public ReadOnly Property CategoryType As CategoryType
        Public ReadOnly Property AllowsBoundParameters As Boolean

        Private Sub New(bic As BuiltInCategory)
            ' Revit's category names come from the installed language, and several differ from
            ' what this gives; its duct and pipe categories, for instance, are named Ducts and
            ' Pipes.
            Id = New ElementId(bic)
            ' The display name is the enum name without its prefix, with spaces before capitals:
            ' OST_StructuralFraming gives "Structural Framing", OST_DuctCurves gives "Duct Curves".
            Name = Text.RegularExpressions.Regex.Replace(bic.ToString().Substring(4), "(?<=[a-z])(?=[A-Z])", " ")
            Dim annotation = bic = BuiltInCategory.OST_Views OrElse bic = BuiltInCategory.OST_Levels OrElse bic = BuiltInCategory.OST_Dimensions
            CategoryType = If(annotation, CategoryType.Annotation, CategoryType.Model)
            AllowsBoundParameters = Not annotation
        End Sub

        ''' <summary>The one category object for a built-in category.</summary>
        Public Shared Function GetCategory(bic As BuiltInCategory) As Category
            ' Revit's GetCategory also takes the document, whereas here one object per category is
            ' shared by every document.
            SyncLock _all
                If Not _all.ContainsKey(bic) Then _all(bic) = New Category(bic)
                Return _all(bic)
            End SyncLock
        End Function

        Friend Shared Function AllCategories() As List(Of Category)
            Return [Enum].GetValues(GetType(BuiltInCategory)).Cast(Of BuiltInCategory)().
                Where(Function(b) b <> BuiltInCategory.INVALID).Select(AddressOf GetCategory).ToList()
        End Function
    End Class

    Public Class Categories
        Implements IEnumerable(Of Category)

        Public Function GetEnumerator() As IEnumerator(Of Category) Implements IEnumerable(Of Category).GetEnumerator
            Return Category.AllCategories().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Settings
        Public ReadOnly Property Categories As New Categories()
    End Class

    Public Class XYZ
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Shared ReadOnly Zero As New XYZ(0, 0, 0)

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function DistanceTo(p As XYZ) As Double
            Return Math.Sqrt((X - p.X) ^ 2 + (Y - p.Y) ^ 2 + (Z - p.Z) ^ 2)
        End Function

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return New XYZ(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As XYZ, f As Double) As XYZ
            Return New XYZ(a.X * f, a.Y * f, a.Z * f)
        End Operator

        Public Overrides Function ToString() As String
            Return $"({X}, {Y}, {Z})"
        End Function
    End Class

    Public Class BoundingBoxXYZ
        Public Property Min As XYZ
        Public Property Max As XYZ
    End Class

    Public Class Outline
        Public ReadOnly Property MinimumPoint As XYZ
        Public ReadOnly Property MaximumPoint As XYZ

        Public Sub New(min As XYZ, max As XYZ)
            MinimumPoint = min
            MaximumPoint = max
        End Sub

        ''' <summary>True when the box touches or overlaps this outline on every axis.</summary>
        Friend Function Intersects(min As XYZ, max As XYZ) As Boolean
            Return min.X <= MaximumPoint.X AndAlso max.X >= MinimumPoint.X AndAlso
                   min.Y <= MaximumPoint.Y AndAlso max.Y >= MinimumPoint.Y AndAlso
                   min.Z <= MaximumPoint.Z AndAlso max.Z >= MinimumPoint.Z
        End Function
    End Class

    Public Class Color
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte

        Public Sub New(red As Byte, green As Byte, blue As Byte)
            Me.Red = red : Me.Green = green : Me.Blue = blue
        End Sub
    End Class

    Public Class OverrideGraphicSettings
        ''' <summary>
        ''' An unset colour reads as Nothing here, while Revit returns a Color whose IsValid is
        ''' false.
        ''' </summary>
        Public Property ProjectionLineColor As Color
        Public Property SurfaceForegroundPatternColor As Color
        Public Property ProjectionLineWeight As Integer = -1
        Public Property Transparency As Integer

        Public Sub SetProjectionLineColor(c As Color)
            ProjectionLineColor = c
        End Sub

        Public Sub SetSurfaceForegroundPatternColor(c As Color)
            SurfaceForegroundPatternColor = c
        End Sub

        Public Sub SetProjectionLineWeight(w As Integer)
            ProjectionLineWeight = w
        End Sub

        Public Sub SetSurfaceTransparency(t As Integer)
            ' Revit refuses values outside 0 to 100, but this stub stores any number.
            Transparency = t
        End Sub
    End Class

    Public Class Parameter
        Public ReadOnly Property Name As String
        Public ReadOnly Property BuiltIn As BuiltInParameter
        Private ReadOnly _value As String

        Public Sub New(name As String, value As String)
            Me.Name = name : BuiltIn = BuiltInParameter.INVALID : _value = value
        End Sub

        Public Sub New(builtIn As BuiltInParameter, value As String)
            Me.Name = builtIn.ToString() : Me.BuiltIn = builtIn : _value = value
        End Sub

        Public Function AsString() As String
            Return _value
        End Function
    End Class

    Public Class FailureMessage
        Private ReadOnly _text As String
        Private ReadOnly _ids As List(Of ElementId)

        Public Sub New(text As String, ParamArray failing As ElementId())
            _text = text
            _ids = failing.ToList()
        End Sub

        Public Function GetDescriptionText() As String
            Return _text
        End Function

        Public Function GetFailingElements() As ICollection(Of ElementId)
            Return _ids
        End Function
    End Class

    Public Class Options
        Public Property ComputeReferences As Boolean
        Public Property DetailLevel As ViewDetailLevel = ViewDetailLevel.Medium
        Public Property IncludeNonVisibleObjects As Boolean
    End Class

    Public Class FBXExportOptions
        Public Property StopOnError As Boolean = True
    End Class

    Public Class ImageExportOptions
        Public Property FilePath As String
        Public Property ImageResolution As ImageResolution
        Public Property ExportRange As ExportRange
        Public Property PixelSize As Integer
        Public Property ZoomType As ZoomFitType
        Public Property HLRandWFViewsFileType As ImageFileType
        Public Property ShadowViewsFileType As ImageFileType
    End Class

    Public Class ViewSet
        Implements IEnumerable(Of View)
        Private ReadOnly _views As New List(Of View)

        Public Sub Insert(v As View)
            _views.Add(v)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of View) Implements IEnumerable(Of View).GetEnumerator
            Return _views.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace
