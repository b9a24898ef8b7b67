' Builds an HTML clash report from a list of ClashResult values and writes it to one file.
' ExportToHtml emits inline CSS, a header with the document title and local time, and three
' summary cards. It then adds one card per clash whose two elements both resolve in the given
' Revit document. For each card it looks beside the output file for a screenshot named by list
' position, and asks GenerateDiagnosisText for a note chosen by substring tests on category names.
' GetDiscipline maps a category name to a discipline label with the same kind of substring tests.
' Any failure while building or writing shows up only as a False result.
Imports Autodesk.Revit.DB
Imports System.IO
Imports System.Text

Namespace ClashDetective
    ''' <summary>
    ''' Exports clash detection results to a high-fidelity HTML report.
    ''' Implements "Smart Diagnosis" logic for context-aware clash interpretation.
    ''' </summary>
    Public Class ClashReportExporter
        ''' <summary>
        ''' Generates a formatted HTML report with "Smart Diagnosis" capabilities.
        ''' </summary>
        Public Shared Function ExportToHtml(clashes As List(Of ClashResult), doc As Document, outputPath As String) As Boolean
            ' Any exception, whether from Revit lookups, LINQ or file I/O, is caught below and
            ' turned into False, so the caller learns nothing about the cause.
            Try
                Dim html As New StringBuilder()
                html.AppendLine("<!DOCTYPE html>")
                html.AppendLine("<html lang='en'>")
                html.AppendLine("<head>")
                html.AppendLine("<meta charset='UTF-8'>")
                html.AppendLine("<meta name='viewport' content='width=device-width, initial-scale=1.0'>")
                html.AppendLine("<title>Clash Detective Report</title>")
                html.AppendLine("<link href='https://fonts.googleapis.com/css2?family=Inter:wght@400;500;600;700&display=swap' rel='stylesheet'>")
                html.AppendLine("<style>")
                html.AppendLine(":root { --primary: #2563eb; --bg: #f8fafc; --card: #ffffff; --text: #0f172a; --text-light: #64748b; --border: #e2e8f0; --accent: #3b82f6; --success: #22c55e; --error: #ef4444; }")
                ' print-color-adjust exact keeps the card and badge backgrounds when the page is
                ' printed or saved as PDF, since browsers drop backgrounds by default.
                html.AppendLine("body { font-family: 'Inter', sans-serif; background-color: var(--bg); color: var(--text); padding: 40px 20px; line-height: 1.6; margin: 0; -webkit-print-color-adjust: exact; print-color-adjust: exact; }")
                html.AppendLine(".container { max-width: 1200px; margin: 0 auto; }")
                html.AppendLine("header { display: flex; justify-content: space-between; align-items: center; margin-bottom: 40px; padding-bottom: 20px; border-bottom: 1px solid var(--border); }")
                html.AppendLine("h1 { font-size: 2.25rem; font-weight: 800; color: var(--text); margin: 0; letter-spacing: -0.025em; }")
                html.AppendLine(".report-meta { text-align: right; color: var(--text-light); font-size: 0.9rem; }")
                html.AppendLine(".report-meta strong { color: var(--text); display: block; margin-bottom: 4px; }")
                html.AppendLine(".summary-cards { display: grid; grid-template-columns: repeat(auto-fit, minmax(200px, 1fr)); gap: 20px; margin-bottom: 40px; page-break-inside: avoid; }")
                html.AppendLine(".stat-card { background: var(--card); padding: 20px; border-radius: 12px; box-shadow: 0 1px 3px rgba(0,0,0,0.1); border: 1px solid var(--border); }")
                html.AppendLine(".stat-label { color: var(--text-light); font-size: 0.875rem; font-weight: 500; text-transform: uppercase; letter-spacing: 0.05em; }")
                html.AppendLine(".stat-value { font-size: 2rem; font-weight: 700; color: var(--primary); margin-top: 8px; }")
                html.AppendLine(".clash-grid { display: grid; grid-template-columns: repeat(auto-fill, minmax(350px, 1fr)); gap: 24px; }")
                ' break-inside and page-break-inside avoid keep a whole card on one printed page
                ' instead of splitting it.
                html.AppendLine(".clash-card { background: var(--card); border-radius: 16px; overflow: hidden; box-shadow: 0 4px 6px -1px rgba(0,0,0,0.1); border: 1px solid var(--border); transition: transform 0.2s, box-shadow 0.2s; display: flex; flex-direction: column; page-break-inside: avoid; break-inside: avoid; }")
                html.AppendLine(".card-header { padding: 16px 20px; background: #f8fafc; border-bottom: 1px solid var(--border); display: flex; justify-content: space-between; align-items: center; }")
                html.AppendLine(".clash-id { font-weight: 700; color: var(--text); font-size: 1.1rem; }")
                html.AppendLine(".clash-badge { background: #fee2e2; color: #991b1b; padding: 4px 10px; border-radius: 9999px; font-size: 0.75rem; font-weight: 700; text-transform: uppercase; }")
                html.AppendLine(".card-image-container { position: relative; width: 100%; height: 240px; background: #e2e8f0; overflow: hidden; }")
                html.AppendLine(".card-image { width: 100%; height: 100%; object-fit: cover; }")
                html.AppendLine(".no-image { display: flex; align-items: center; justify-content: center; height: 100%; color: var(--text-light); }")
                html.AppendLine(".card-body { padding: 20px; flex: 1; display: flex; flex-direction: column; }")
                html.AppendLine(".elements-info { margin-bottom: 20px; }")
                html.AppendLine(".element-row { display: flex; justify-content: space-between; margin-bottom: 8px; font-size: 0.9rem; align-items: baseline; }")
                html.AppendLine(".el-label { color: var(--text-light); font-weight: 500; min-width: 80px; }")
                html.AppendLine(".el-val { color: var(--text); font-weight: 600; text-align: right; }")
                html.AppendLine(".el-sub { display: block; font-size: 0.75rem; color: var(--text-light); text-align: right; margin-top: 2px; }")
                html.AppendLine(".diagnosis-box { background: #eff6ff; border-radius: 8px; padding: 16px; margin-top: auto; border: 1px solid #dbeafe; page-break-inside: avoid; }")
                html.AppendLine(".diagnosis-title { color: #1e40af; font-weight: 700; font-size: 0.85rem; margin-bottom: 8px; display: flex; align-items: center; gap: 6px; text-transform: uppercase; }")
                ' pre-line turns the newlines that GenerateDiagnosisText writes with AppendLine
                ' into visible line breaks, while still collapsing runs of spaces.
                html.AppendLine(".diagnosis-text { font-size: 0.9rem; color: #1e3a8a; line-height: 1.5; white-space: pre-line; }")
                ' Print styles force A4 pages and a fixed two-column grid, overriding the
                ' auto-fill grid used on screen.
                html.AppendLine("@media print {")
                html.AppendLine("  @page { size: A4; margin: 10mm; }")
                html.AppendLine("  body { padding: 0; background: white; width: 100%; }")
                html.AppendLine("  .container { max-width: none; width: 100%; }")
                html.AppendLine("  .clash-card { box-shadow: none; border: 1px solid #ccc; break-inside: avoid; }")
                html.AppendLine("  .clash-grid { grid-template-columns: 1fr 1fr; gap: 15px; }")
                html.AppendLine("  h1 { font-size: 1.8rem; }")
                html.AppendLine("}")
                html.AppendLine("@media (max-width: 768px) { .clash-grid { grid-template-columns: 1fr; } body { padding: 20px; } }")
                html.AppendLine("</style>")
                html.AppendLine("</head>")
                html.AppendLine("<body>")
                html.AppendLine("<div class='container'>")
                ' Header
                html.AppendLine("<header>")
                html.AppendLine("<div>")
                html.AppendLine("<h1>Clash Audit Report</h1>")
                html.AppendLine("<div style='color: var(--text-light); margin-top: 5px;'>Generated by Albevex QC Suite</div>")
                html.AppendLine("</div>")
                html.AppendLine("<div class='report-meta'>")
                ' The title is HTML-encoded so characters such as < or & in a project name cannot
                ' break the markup.
                html.AppendLine($"<div><strong>Project</strong> {System.Net.WebUtility.HtmlEncode(doc.Title)}</div>")
                html.AppendLine($"<div><strong>Date</strong> {DateTime.Now:MMM dd, yyyy • HH:mm}</div>")
                html.AppendLine("</div>")
                html.AppendLine("</header>")

                ' Summary
                html.AppendLine("<div class='summary-cards'>")
                html.AppendLine($"<div class='stat-card'><div class='stat-label'>Total Items</div><div class='stat-value'>{clashes.Count}</div></div>")
                ' The If guard is needed because Average throws on an empty sequence; with no
                ' clashes the card shows 0.0. The average covers every clash in the list,
                ' including ones later skipped for unresolved elements. For example, distances 10
                ' and 15.25 give 12.625, shown as "12.6 mm".
                Dim avgOverlap As Double = If(clashes.Count > 0, clashes.Average(Function(c) c.Distance), 0.0)
                html.AppendLine($"<div class='stat-card'><div class='stat-label'>Avg Overlap</div><div class='stat-value'>{avgOverlap:F1} mm</div></div>")
                ' The Status card is fixed text and is not derived from any clash Status value.
                html.AppendLine("<div class='stat-card'><div class='stat-label'>Status</div><div class='stat-value' style='color:var(--success)'>Active</div></div>")
                html.AppendLine("</div>")

                ' Grid
                html.AppendLine("<div class='clash-grid'>")
                ' The index i is kept, rather than using For Each, because it also names the
                ' screenshot file for this clash.
                For i As Integer = 0 To clashes.Count - 1
                    Dim c = clashes(i)
                    Dim elemA = doc.GetElement(c.ElementA_Id)
                    Dim elemB = doc.GetElement(c.ElementB_Id)
                    ' GetElement yields Nothing for an id that does not resolve in this document,
                    ' so such clashes get no card. They still count in the totals above, and they
                    ' still use up a screenshot number.
                    If elemA Is Nothing OrElse elemB Is Nothing Then Continue For

                    ' A missing category becomes "Unknown". That string feeds the substring tests
                    ' in GenerateDiagnosisText and matches none of them.
                    Dim catA = If(elemA.Category IsNot Nothing, elemA.Category.Name, "Unknown")
                    Dim catB = If(elemB.Category IsNot Nothing, elemB.Category.Name, "Unknown")

                    html.AppendLine("<div class='clash-card'>")
                    html.AppendLine("<div class='card-header'>")
                    html.AppendLine($"<div class='clash-id'>{System.Net.WebUtility.HtmlEncode(c.Name)}</div>")
                    ' Distance is printed with one decimal and a fixed mm label. No unit
                    ' conversion happens here, so the value must already be in millimetres.
                    html.AppendLine($"<div class='clash-badge'>{c.Distance:F1} mm Overlap</div>")
                    html.AppendLine("</div>")

                    ' Image
                    html.AppendLine("<div class='card-image-container'>")
                    ' Screenshots must sit in the same folder as the report and be named by
                    ' 1-based list position. The third clash, for example, looks for clash_3.png.
                    Dim imgName = Path.Combine(Path.GetDirectoryName(outputPath), $"clash_{i + 1}.png")
                    If File.Exists(imgName) Then
                        ' The src is relative, so the report and its PNG files must be moved
                        ' together for the images to keep showing.
                        html.AppendLine($"<img src='clash_{i + 1}.png' class='card-image' alt='Clash Evidence' loading='lazy'/>")
                    Else
                        html.AppendLine("<div class='no-image'>No Visual Evidence</div>")
                    End If
                    html.AppendLine("</div>")

                    ' Body
                    html.AppendLine("<div class='card-body'>")

                    ' Elements Info
                    html.AppendLine("<div class='elements-info'>")
                    html.AppendLine("<div class='element-row'>")
                    html.AppendLine("<div class='el-label'>Element A</div>")
                    html.AppendLine("<div>")
                    ' Element names and categories are HTML-encoded; the ID is written from the
                    ' ElementId's own string form.
                    html.AppendLine($"<div class='el-val'>{System.Net.WebUtility.HtmlEncode(elemA.Name)}</div>")
                    html.AppendLine($"<span class='el-sub'>{System.Net.WebUtility.HtmlEncode(catA)} • ID {elemA.Id}</span>")
                    html.AppendLine("</div>")
                    html.AppendLine("</div>")

                    html.AppendLine("<div class='element-row'>")
                    html.AppendLine("<div class='el-label'>Element B</div>")
                    html.AppendLine("<div>")
                    html.AppendLine($"<div class='el-val'>{System.Net.WebUtility.HtmlEncode(elemB.Name)}</div>")
                    html.AppendLine($"<span class='el-sub'>{System.Net.WebUtility.HtmlEncode(catB)} • ID {elemB.Id}</span>")
                    html.AppendLine("</div>")
                    html.AppendLine("</div>")
                    html.AppendLine("</div>") ' end info

                    ' AI Diagnosis
                    Dim diagnosis = GenerateDiagnosisText(elemA, elemB, catA, catB, c.Distance)
                    html.AppendLine("<div class='diagnosis-box'>")
                    html.AppendLine("<div class='diagnosis-title'>🤖 AI Analysis</div>")
                    ' The diagnosis is inserted without encoding so that its <strong> tags render
                    ' as markup.
                    html.AppendLine($"<div class='diagnosis-text'>{diagnosis}</div>")
                    html.AppendLine("</div>")

                    html.AppendLine("</div>") ' end body
                    html.AppendLine("</div>") ' end card
                Next
                html.AppendLine("</div>") ' end grid
                html.AppendLine("</div>") ' end container
                html.AppendLine("</body></html>")

                ' WriteAllText replaces any existing file at outputPath. It writes UTF-8, which
                ' matches the meta charset and keeps the emoji glyphs intact.
                File.WriteAllText(outputPath, html.ToString())
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The checks are case-sensitive and run in order, so the first match wins. "Walls" gives
        ''' Architectural, "Structural Columns" gives Structural, and "Duct Fittings" gives MEP. A
        ''' name containing both "Wall" and "Structural" is labelled Architectural because that test
        ''' comes first. The category must not be Nothing, since Contains is called on it directly.
        ''' </summary>
        Private Shared Function GetDiscipline(category As String) As String
            If category.Contains("Wall") OrElse category.Contains("Door") OrElse category.Contains("Window") OrElse category.Contains("Floor") OrElse category.Contains("Roof") Then Return "Architectural"
            If category.Contains("Structural") OrElse category.Contains("Column") OrElse category.Contains("Beam") OrElse category.Contains("Foundation") Then Return "Structural"
            If category.Contains("Pipe") OrElse category.Contains("Duct") OrElse category.Contains("Cable") OrElse category.Contains("Conduit") Then Return "MEP"
            Return "General"
        End Function

        ''' <summary>
        ''' Returns an HTML fragment made of a bold heading, a one-line note, a blank line and a
        ''' suggested action, all separated by newlines.
        ''' </summary>
        Private Shared Function GenerateDiagnosisText(elemA As Element, elemB As Element, catA As String, catB As String, distance As Double) As String
            Dim diag As New System.Text.StringBuilder()

            ' Branch order matters because later tests are reached only when earlier ones fail.
            ' "Walls" with "Walls" gives Wall Intersection. "Structural Columns" with "Walls"
            ' gives Structural Conflict. "Pipes" with "Walls" falls through to MEP Clash. "Pipe
            ' Fittings" with "Structural Framing" also gives MEP, because the structural branch
            ' needs a wall on one side.
            If catA.Contains("Wall") AndAlso catB.Contains("Wall") Then
                diag.AppendLine("⚠️ <strong>Wall Intersection</strong>")
                diag.AppendLine("Likely a modeling error. Check wall joins or location lines.")
            ElseIf (catA.Contains("Structural") OrElse catB.Contains("Structural")) AndAlso (catA.Contains("Wall") OrElse catB.Contains("Wall")) Then
                diag.AppendLine("🏗️ <strong>Structural Conflict</strong>")
                diag.AppendLine("Architecture wall colliding with Structure. Verify if opening/recess is needed.")
            ElseIf catA.Contains("Pipe") OrElse catB.Contains("Pipe") Then
                diag.AppendLine("🔧 <strong>MEP Clash</strong>")
                diag.AppendLine("Pipe interference. Requires rerouting or offset adjustment.")
            Else
                diag.AppendLine("📍 <strong>General Interference</strong>")
                diag.AppendLine("Direct geometry overlap detected. Verify coordination model references.")
            End If

            diag.AppendLine()
            ' F0 rounds to a whole number, so a distance of 12.6 suggests moving by "13mm". It is
            ' the same stored value that the card badge shows with one decimal.
            diag.AppendLine("Suggested Action: Isolate elements in 3D and adjust position by " & distance.ToString("F0") & "mm.")

            Return diag.ToString()
        End Function
    End Class
End Namespace
