' Stand-in for Revit's Document, collectors, filters, transactions and updaters (RevitAPI.dll).
' A document is an in-memory model that tests and the example fill with Add.
Imports System.IO

Namespace Autodesk.Revit.DB

    Public Class Document
        Private ReadOnly _elements As New List(Of Element)
        Private _nextId As Integer = 1000
        Friend ReadOnly Joins As New List(Of Tuple(Of ElementId, ElementId))
        Public ReadOnly Property Warnings As New List(Of FailureMessage)
        Public ReadOnly Property Settings As New Settings()
        Public ReadOnly Property ProjectInformation As ProjectInfo
        Public Property Title As String = "Project1"
        Public Property IsWorkshared As Boolean
        Public Property ActiveView As View
        ''' <summary>The ids selected in the user interface, held here so every UIDocument sees them.</summary>
        Public Property SelectedIds As New List(Of ElementId)
        Friend OpenTransactions As Integer

        Public Sub New()
            ProjectInformation = Add(New ProjectInfo())
        End Sub

        ''' <summary>Puts an element into the model with a new id and returns it.</summary>
        Public Function Add(Of T As Element)(el As T) As T
            ' Revit's Document has no such method, and its elements are made by their own Create
            ' methods inside a transaction; this one needs no transaction.
            el.Id = New ElementId(_nextId)
            _nextId += 1
            el.Document = Me
            _elements.Add(el)
            Return el
        End Function

        Public Sub Delete(id As ElementId)
            ' Revit deletes only inside a transaction, also removes dependent elements and returns
            ' the ids it deleted; this stub does none of that and removes only elements with a
            ' matching id.
            _elements.RemoveAll(Function(e) e.Id = id)
        End Sub

        Friend Function AllElements() As List(Of Element)
            Return _elements
        End Function

        Public Function GetElement(id As ElementId) As Element
            Return _elements.FirstOrDefault(Function(e) e.Id = id)
        End Function

        Public Function GetWarnings() As IList(Of FailureMessage)
            Return Warnings
        End Function

        ''' <summary>As in Revit, regenerating outside an open transaction is refused.</summary>
        Public Sub Regenerate()
            ' Inside a transaction this does nothing, where Revit would update the model's
            ' geometry.
            If OpenTransactions = 0 Then Throw New InvalidOperationException("The document cannot be modified outside a transaction.")
        End Sub

        ''' <summary>Writes a placeholder FBX file named after the views; the renderer is not rebuilt.</summary>
        Public Function Export(folder As String, name As String, views As ViewSet, options As FBXExportOptions) As Boolean
            File.WriteAllText(Path.Combine(folder, name & ".fbx"), "FBX placeholder: " & String.Join(", ", views.Select(Function(v) v.Name)))
            Return True
        End Function

        ''' <summary>Writes a placeholder PNG at FilePath plus ".png"; the renderer is not rebuilt.</summary>
        Public Sub ExportImage(options As ImageExportOptions)
            ' Every option but FilePath is ignored, whereas Revit uses the resolution, size, range
            ' and zoom settings.
            Dim target = options.FilePath & ".png"
            File.WriteAllBytes(target, {&H89, &H50, &H4E, &H47, &HD, &HA, &H1A, &HA})
        End Sub

        Friend Function Snapshot() As Object
            ' Only the element list and each element's SaveState are kept. Joins, Warnings,
            ' SelectedIds and changes to elements other than views therefore survive a roll back,
            ' unlike in Revit, which undoes all of them.
            Return Tuple.Create(_elements.ToList(), _elements.ToDictionary(Function(e) e, Function(e) e.SaveState()))
        End Function

        Friend Sub Restore(snap As Object)
            Dim s = DirectCast(snap, Tuple(Of List(Of Element), Dictionary(Of Element, Object)))
            _elements.Clear()
            _elements.AddRange(s.Item1)
            For Each kv In s.Item2
                kv.Key.RestoreState(kv.Value)
            Next
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly _doc As Document
        Private _snapshot As Object
        Public ReadOnly Property Name As String

        Public Sub New(doc As Document, name As String)
            _doc = doc
            Me.Name = name
        End Sub

        Public Sub Start()
            _snapshot = _doc.Snapshot()
            ' Revit refuses to start a second transaction while one is open in the document, but
            ' this counter lets them nest.
            _doc.OpenTransactions += 1
        End Sub

        Public Sub Commit()
            ' Revit throws when Commit is called on a transaction that was not started, while here
            ' it does nothing. No updaters run either, unlike Revit, which runs triggered updaters
            ' when a transaction is committed.
            If _snapshot IsNot Nothing Then _doc.OpenTransactions -= 1
            _snapshot = Nothing
        End Sub

        ''' <summary>Puts back the elements and view settings as they were at Start.</summary>
        Public Sub RollBack()
            If _snapshot IsNot Nothing Then
                _doc.Restore(_snapshot)
                _doc.OpenTransactions -= 1
            End If
            _snapshot = Nothing
        End Sub

        ''' <summary>A transaction left open is rolled back, as Revit does.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            RollBack()
        End Sub
    End Class

    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)
        Private _items As IEnumerable(Of Element)

        Public Sub New(doc As Document)
            ' Revit throws when a collector with no filter applied is enumerated, while this stub
            ' returns every element.
            _items = doc.AllElements().ToList()
        End Sub

        ''' <summary>As in Revit, an empty id collection is refused.</summary>
        Public Sub New(doc As Document, ids As ICollection(Of ElementId))
            If ids.Count = 0 Then Throw New ArgumentException("The input element id collection is empty.", NameOf(ids))
            _items = doc.AllElements().Where(Function(e) ids.Contains(e.Id)).ToList()
        End Sub

        Public Function OfClass(t As Type) As FilteredElementCollector
            _items = _items.Where(Function(e) t.IsInstanceOfType(e)).ToList()
            Return Me
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            _items = _items.Where(Function(e) Not TypeOf e Is ElementType).ToList()
            Return Me
        End Function

        Public Function Excluding(ids As ICollection(Of ElementId)) As FilteredElementCollector
            _items = _items.Where(Function(e) Not ids.Contains(e.Id)).ToList()
            Return Me
        End Function

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            _items = _items.Where(AddressOf filter.PassesElement).ToList()
            Return Me
        End Function

        Public Function ToElements() As IList(Of Element)
            Return _items.ToList()
        End Function

        Public Function ToElementIds() As ICollection(Of ElementId)
            Return _items.Select(Function(e) e.Id).ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class ElementFilter
        Public MustOverride Function PassesElement(e As Element) As Boolean
    End Class

    Public Class ElementMulticategoryFilter
        Inherits ElementFilter
        Private ReadOnly _ids As List(Of ElementId)

        Public Sub New(categoryIds As ICollection(Of ElementId))
            _ids = categoryIds.ToList()
        End Sub

        Public Sub New(categories As ICollection(Of BuiltInCategory))
            _ids = categories.Select(Function(c) New ElementId(c)).ToList()
        End Sub

        Public Overrides Function PassesElement(e As Element) As Boolean
            Return e.Category IsNot Nothing AndAlso _ids.Contains(e.Category.Id)
        End Function
    End Class

    Public Class BoundingBoxIntersectsFilter
        Inherits ElementFilter
        Private ReadOnly _outline As Outline
        Private ReadOnly _inverted As Boolean

        Public Sub New(outline As Outline, Optional inverted As Boolean = False)
            _outline = outline
            _inverted = inverted
        End Sub

        Public Overrides Function PassesElement(e As Element) As Boolean
            Dim bb = e.BoundingBox(Nothing)
            If bb Is Nothing Then Return False
            Return _outline.Intersects(bb.Min, bb.Max) <> _inverted
        End Function
    End Class

    Public Class ElementIntersectsSolidFilter
        Inherits ElementFilter
        Private ReadOnly _solid As Solid

        Public Sub New(s As Solid)
            _solid = s
        End Sub

        Public Overrides Function PassesElement(e As Element) As Boolean
            Dim g = e.Geometry(Nothing)
            Return g IsNot Nothing AndAlso BooleanOperationsUtils.Overlaps({_solid}, g.AllSolids())
        End Function
    End Class

    Public Class ElementIntersectsElementFilter
        Inherits ElementFilter
        Private ReadOnly _element As Element

        Public Sub New(el As Element)
            _element = el
        End Sub

        Public Overrides Function PassesElement(e As Element) As Boolean
            Dim mine = _element.Geometry(Nothing)
            Dim theirs = e.Geometry(Nothing)
            Return mine IsNot Nothing AndAlso theirs IsNot Nothing AndAlso BooleanOperationsUtils.Overlaps(mine.AllSolids(), theirs.AllSolids())
        End Function
    End Class

    Public Class JoinGeometryUtils
        Public Shared Sub JoinGeometry(doc As Document, a As Element, b As Element)
            ' Revit checks that the elements are not already joined and can be joined, and
            ' requires an open transaction; this stub records any pair, duplicates included.
            doc.Joins.Add(Tuple.Create(a.Id, b.Id))
        End Sub

        Public Shared Function AreElementsJoined(doc As Document, a As Element, b As Element) As Boolean
            Return doc.Joins.Any(Function(j) (j.Item1 = a.Id AndAlso j.Item2 = b.Id) OrElse (j.Item1 = b.Id AndAlso j.Item2 = a.Id))
        End Function
    End Class

    Public Class AddInId
        Public ReadOnly Property Guid As Guid

        Public Sub New(id As Guid)
            Guid = id
        End Sub
    End Class

    Public Class UpdaterId
        Public ReadOnly Property AddInId As AddInId
        Private ReadOnly _guid As Guid

        Public Sub New(addInId As AddInId, id As Guid)
            Me.AddInId = addInId
            _guid = id
        End Sub

        Public Function GetGUID() As Guid
            Return _guid
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, UpdaterId)
            Return o IsNot Nothing AndAlso o._guid = _guid AndAlso o.AddInId.Guid = AddInId.Guid
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _guid.GetHashCode()
        End Function
    End Class

    Public Class ChangeType
        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Interface IUpdater
        Sub Execute(data As UpdaterData)
        Function GetUpdaterId() As UpdaterId
        Function GetChangePriority() As ChangePriority
        Function GetUpdaterName() As String
        Function GetAdditionalInformation() As String
    End Interface

    Public Class UpdaterData
        Private ReadOnly _doc As Document
        Private ReadOnly _added As ICollection(Of ElementId)
        Private ReadOnly _modified As ICollection(Of ElementId)

        Public Sub New(doc As Document, added As ICollection(Of ElementId), modified As ICollection(Of ElementId))
            _doc = doc : _added = added : _modified = modified
        End Sub

        Public Function GetDocument() As Document
            Return _doc
        End Function

        Public Function GetAddedElementIds() As ICollection(Of ElementId)
            Return _added
        End Function

        Public Function GetModifiedElementIds() As ICollection(Of ElementId)
            Return _modified
        End Function
    End Class

    ''' <summary>The session's registered updaters and the triggers attached to each.</summary>
    Public Class UpdaterRegistry
        Private Shared ReadOnly _updaters As New Dictionary(Of UpdaterId, IUpdater)
        Private Shared ReadOnly _triggers As New Dictionary(Of UpdaterId, List(Of Tuple(Of ElementFilter, ChangeType)))

        Public Shared Sub RegisterUpdater(updater As IUpdater)
            Dim id = updater.GetUpdaterId()
            If _updaters.ContainsKey(id) Then Throw New InvalidOperationException("Updater already registered.")
            _updaters(id) = updater
            _triggers(id) = New List(Of Tuple(Of ElementFilter, ChangeType))
        End Sub

        Public Shared Sub AddTrigger(id As UpdaterId, filter As ElementFilter, change As ChangeType)
            If Not _updaters.ContainsKey(id) Then Throw New InvalidOperationException("Updater not registered.")
            _triggers(id).Add(Tuple.Create(filter, change))
        End Sub

        Public Shared Sub UnregisterUpdater(id As UpdaterId)
            _updaters.Remove(id)
            _triggers.Remove(id)
        End Sub

        Public Shared Function IsUpdaterRegistered(id As UpdaterId) As Boolean
            Return _updaters.ContainsKey(id)
        End Function

        Public Shared Function GetRegisteredUpdaters() As IList(Of IUpdater)
            Return _updaters.Values.ToList()
        End Function

        Public Shared Function GetTriggers(id As UpdaterId) As IList(Of Tuple(Of ElementFilter, ChangeType))
            Return If(_triggers.ContainsKey(id), _triggers(id), New List(Of Tuple(Of ElementFilter, ChangeType)))
        End Function
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Mechanical
    Public Class Duct
        Inherits MEPCurve

        Public Sub New(name As String, p0 As XYZ, p1 As XYZ, size As Double, system As MEPSystem)
            MyBase.New(name, BuiltInCategory.OST_DuctCurves, p0, p1, size, system)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Plumbing
    Public Class Pipe
        Inherits MEPCurve

        Public Sub New(name As String, p0 As XYZ, p1 As XYZ, size As Double, system As MEPSystem)
            MyBase.New(name, BuiltInCategory.OST_PipeCurves, p0, p1, size, system)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Electrical
    Public Class Conduit
        Inherits MEPCurve

        Public Sub New(name As String, p0 As XYZ, p1 As XYZ, size As Double)
            MyBase.New(name, BuiltInCategory.OST_Conduit, p0, p1, size, Nothing)
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Architecture
    Public Class Railing
        Inherits Element
    End Class
End Namespace

Namespace Autodesk.Revit.ApplicationServices
    ''' <summary>The Revit session; the stand-in knows only its version.</summary>
    Public Class Application
        ''' <summary>
        ''' This is fixed here, while Revit reports the version actually running.
        ''' </summary>
        Public Property VersionNumber As String = "2024"
    End Class
End Namespace

Namespace Autodesk.Revit.Attributes
    Public Enum TransactionMode
        Manual
        [ReadOnly]
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public ReadOnly Property Mode As TransactionMode

        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
    End Class
End Namespace
