Imports Autodesk.Revit.DB

Namespace ClashDetective
    ''' <summary>
    ''' The constructor always creates both selections, so SelectionA and SelectionB are never
    ''' Nothing after New.
    ''' </summary>
    Public Class ClashTest
        Public Property Name As String
        Public Property Type As ClashType = ClashType.Hard

        ' Tolerance is usually distance for Hard clash (0 = touching)
        Public Property Tolerance As Double = 0.0

        Public Property SelectionA As ClashSelection
        Public Property SelectionB As ClashSelection

        ' Options
        Public Property IgnoreSameFile As Boolean = True
        Public Property IgnoreLinkedFiles As Boolean = False
        Public Property IgnoreInSameSystem As Boolean = False

        ''' <summary>
        ''' This starts as an empty list, so callers can add results without a null check.
        ''' </summary>
        Public Property Results As New List(Of ClashResult)

        Public Sub New(testName As String)
            Me.Name = testName
            Me.SelectionA = New ClashSelection()
            Me.SelectionB = New ClashSelection()
        End Sub
    End Class

    Public Class ClashSelection
        Public Property CategoryIds As New List(Of ElementId)
        Public Property UseCurrentSelection As Boolean = False
        Public Property FromLinkedModel As Boolean = False
        Public Property LinkInstanceId As ElementId = ElementId.InvalidElementId ' If testing against a specific link

        ' For manual picking
        Public Property SpecificElementIds As New List(Of ElementId)

        ''' <summary>
        ''' Only the picking state is reset here. FromLinkedModel and LinkInstanceId keep their
        ''' values, so a cleared selection still points at the same link.
        ''' </summary>
        Public Sub Clear()
            CategoryIds.Clear()
            SpecificElementIds.Clear()
            UseCurrentSelection = False
        End Sub
    End Class

    Public Class ClashGroup
        Public Property Name As String
        Public Property Clashes As New List(Of ClashResult)
        Public Property Status As ClashStatus = ClashStatus.NewClash

        ''' <summary>
        ''' This is computed from Clashes on each read, so it always matches the list's current
        ''' size.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Clashes.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The HTML exporter reads Name, Distance and the two element ids. A result whose ids no longer
    ''' resolve in the document gets no card.
    ''' </summary>
    Public Class ClashResult
        Public Property ResultId As String ' Unique ID for this clash instance
        Public Property ElementA_Id As ElementId
        Public Property ElementB_Id As ElementId
        Public Property IntersectionPoint As XYZ ' Centroid or approximate midpoint
        Public Property Status As ClashStatus = ClashStatus.NewClash

        ' Workflow
        Public Property AssignedTo As String
        Public Property Comments As String
        Public Property SuggestedFix As String

        ' Rich Report Data
        Public Property SuggestedFixVector As XYZ ' Vector to move Element A to resolve clash
        Public Property GroupName As String

        ' Results
        Public Property Name As String ' "Clash1"
        ''' <summary>
        ''' The exporter labels this value in millimetres. It shows it to one decimal in the badge
        ''' and average, and to a whole number in the suggested action.
        ''' </summary>
        Public Property Distance As Double
        ''' <summary>
        ''' The HTML exporter does not read this path. It finds images by the clash_N.png naming
        ''' beside the report.
        ''' </summary>
        Public Property ScreenshotPath As String ' Path to the saved PNG
        Public Property ViewpointName As String ' Created 3D view name
    End Class
End Namespace
