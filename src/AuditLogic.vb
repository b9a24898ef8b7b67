' Scans a Revit document for model-health problems and gathers them into an AuditReport with a
' score from 0 to 100. RunFullAudit calls each finder once, and ClashLogic supplies the duplicate
' elements. Each finder walks a FilteredElementCollector, or the document's warning list, and
' returns the matches. The finders share no state and can be called on their own. Only the score
' needs all of them to have run first.
Imports Autodesk.Revit.DB

Public Class AuditLogic
    ''' <summary>
    ''' Every list property is created empty, so a report that is filled only in part holds empty
    ''' lists, not Nothing.
    ''' </summary>
    Public Class AuditReport
        Public Property Score As Integer
        Public Property UnusedViews As New List(Of View)
        Public Property NoTemplateViews As New List(Of View)
        Public Property NamingViolations As New List(Of View)
        Public Property ImportedCAD As New List(Of ImportInstance)
        Public Property InPlaceFamilies As New List(Of Family)
        Public Property Warnings As New List(Of WarningItem)
        Public Property FakeDimensions As New List(Of Dimension)
        Public Property Duplicates As New List(Of Element)
    End Class

    Public Class WarningItem
        Public Property Description As String
        ''' <summary>
        ''' Holds the first failing element of the warning, or InvalidElementId when the warning
        ''' names none.
        ''' </summary>
        Public Property FailingId As ElementId
    End Class

    Public Shared Function RunFullAudit(doc As Document) As AuditReport
        Dim report As New AuditReport()
        
        report.UnusedViews = GetUnusedViews(doc)
        report.NoTemplateViews = GetViewsNoTemplate(doc)
        report.NamingViolations = GetNamingViolations(doc)
        report.ImportedCAD = GetImportedCAD(doc)
        report.InPlaceFamilies = GetInPlaceFamilies(doc)
        report.Warnings = GetWarnings(doc)
        report.FakeDimensions = GetFakeDimensions(doc)
        report.Duplicates = ClashLogic.GetDuplicateElements(doc)

        ' Each category costs a fixed amount per item up to its own cap. The caps add up to 95, so
        ' the lowest possible score is 5. For example, 37 warnings cost 3.7 and 2 CAD imports cost
        ' 10, giving 86.3, which CInt rounds to 86.
        Dim score As Double = 100.0
        ' Dividing by 10.0 keeps the division in Double, so even a few warnings take off a
        ' fraction of a point.
        score -= Math.Min(15.0, report.Warnings.Count / 10.0)
        score -= Math.Min(25.0, report.ImportedCAD.Count * 5.0)
        score -= Math.Min(15.0, report.InPlaceFamilies.Count * 2.0)
        score -= Math.Min(20.0, report.FakeDimensions.Count * 2.0)
        score -= Math.Min(10.0, report.UnusedViews.Count * 0.25)
        score -= Math.Min(10.0, report.Duplicates.Count * 2.0)
        
        report.Score = CInt(Math.Max(0.0, score))
        
        Return report
    End Function
    Public Shared Function GetUnusedViews(doc As Document) As List(Of View)
        Dim views As New List(Of View)()
        Dim collector As New FilteredElementCollector(doc)
        collector.OfClass(GetType(View))
        For Each ele As Element In collector
            Dim v As View = DirectCast(ele, View)
            ' Templates, views that cannot be printed, legends and sheets are never reported as
            ' unused.
            If v.IsTemplate Then Continue For
            If Not v.CanBePrinted Then Continue For
            If v.ViewType = ViewType.Legend OrElse v.ViewType = ViewType.DrawingSheet Then Continue For
            ' onSheet records only whether the view has a sheet number. A missing or "---" value,
            ' or any error while reading the parameter, leaves it Nothing, so the view counts as
            ' unused.
            Dim onSheet As ElementId = Nothing
            Try
                Dim sp As Parameter = v.get_Parameter(BuiltInParameter.VIEWER_SHEET_NUMBER)
                If sp IsNot Nothing AndAlso sp.AsString() <> "---" AndAlso Not String.IsNullOrEmpty(sp.AsString()) Then
                    ' Any valid id works here, because the check below only tests whether onSheet
                    ' is Nothing or invalid.
                    onSheet = New ElementId(123)
                End If
            Catch
            End Try

            If onSheet Is Nothing OrElse onSheet = ElementId.InvalidElementId Then
                views.Add(v)
            End If
        Next
        Return views
    End Function

    Public Shared Function GetViewsNoTemplate(doc As Document) As List(Of View)
        Dim views As New List(Of View)()
        Dim collector As New FilteredElementCollector(doc)
        collector.OfClass(GetType(View))
        For Each ele As Element In collector
            Dim v As View = DirectCast(ele, View)
            If v.IsTemplate Then Continue For
            If Not v.CanBePrinted Then Continue For
            ' A view counts when its template id is absent or invalid, meaning no view template is
            ' assigned.
            If v.ViewTemplateId Is Nothing OrElse v.ViewTemplateId = ElementId.InvalidElementId Then
                views.Add(v)
            End If
        Next
        Return views
    End Function

    Public Shared Function GetNamingViolations(doc As Document) As List(Of View)
        Dim views As New List(Of View)()
        Dim collector As New FilteredElementCollector(doc)
        collector.OfClass(GetType(View))
        For Each ele As Element In collector
            Dim v As View = DirectCast(ele, View)
            If v.IsTemplate Then Continue For
            If Not v.CanBePrinted Then Continue For
            ' The check is case-sensitive. "LEVEL 1" passes, while "Level 1" (lowercase letters)
            ' and "PLAN Copy" are flagged. Digits and spaces never trigger a flag.
            If v.Name.Contains("Copy") OrElse v.Name.Any(Function(c) Char.IsLower(c)) Then
                views.Add(v)
            End If
        Next
        Return views
    End Function

    Public Shared Function GetImportedCAD(doc As Document) As List(Of ImportInstance)
        Dim list As New List(Of ImportInstance)()
        Dim collector As New FilteredElementCollector(doc)
        collector.OfClass(GetType(ImportInstance))
        For Each ele As Element In collector
            Dim import As ImportInstance = DirectCast(ele, ImportInstance)
            ' Linked imports are skipped, so only CAD that is imported into the model is counted
            ' and penalised.
            If Not import.IsLinked Then
                list.Add(import)
            End If
        Next
        Return list
    End Function

    Public Shared Function GetInPlaceFamilies(doc As Document) As List(Of Family)
        Dim list As New List(Of Family)()
        Dim collector As New FilteredElementCollector(doc)
        collector.OfClass(GetType(Family))
        For Each ele As Element In collector
            Dim family As Family = DirectCast(ele, Family)
            ' Only families modelled in place are kept. Loadable families pass through.
            If family.IsInPlace Then
                list.Add(family)
            End If
        Next
        Return list
    End Function

    Public Shared Function GetWarnings(doc As Document) As List(Of WarningItem)
        Dim list As New List(Of WarningItem)()
        Dim warns As IList(Of FailureMessage) = doc.GetWarnings()
        For Each w As FailureMessage In warns
            Dim ids As ICollection(Of ElementId) = w.GetFailingElements()
            ' ElementAtOrDefault(0) takes the first id from the unordered collection. A warning
            ' with no failing elements still produces an item, with InvalidElementId.
            Dim failingId As ElementId = If(ids.Count > 0, ids.ElementAtOrDefault(0), ElementId.InvalidElementId)
            Dim item As New WarningItem()
            item.Description = w.GetDescriptionText()
            item.FailingId = failingId
            list.Add(item)
        Next
        Return list
    End Function

    Public Shared Function GetFakeDimensions(doc As Document) As List(Of Dimension)
        Dim list As New List(Of Dimension)()
        Dim collector As New FilteredElementCollector(doc)
        collector.OfClass(GetType(Dimension))
        For Each ele As Element In collector
            Dim d As Dimension = DirectCast(ele, Dimension)
            ' A dimension whose displayed text has been overridden is counted, even when the
            ' override matches the measured value.
            If Not String.IsNullOrEmpty(d.ValueOverride) Then
                list.Add(d)
            End If
        Next
        Return list
    End Function
End Class
