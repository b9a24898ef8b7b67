' Exports the clash results in the list to an indented JSON file, looking up each element's name
' and category in the open document. At startup it also adjusts the window to the signed-in user's
' role, and it fills a seat list from the user's plan configuration JSON. Export checks the
' subscription first and then that the list is not empty, before any dialog opens. Role handling
' disables controls, changes labels and logs the access level.
Imports Autodesk.Revit.DB
Imports System.IO
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Autodesk.Revit.DB.Electrical
Imports Newtonsoft.Json
Imports System.Windows.Controls.Primitives
Imports RenraLia.ClashDetective

Partial Public Class HealthCheckWindow


#Region "Export Functionality"
    Private Sub BtnExportJson_Click(sender As Object, e As RoutedEventArgs)
        ' The subscription check runs before the emptiness check, so a user without export rights
        ' gets the upgrade prompt even when there are no results.
        If Not SubscriptionManager.CanExport Then ShowUpgradePrompt("JSON Exports are available in Pro Plans.") : Return
        If ListResults.Items.Count = 0 Then ShowNotification("No Data", "No results to export.", "warning") : Return

        Dim sfd As New Forms.SaveFileDialog With {.Filter = "JSON File (*.json)|*.json", .FileName = $"ClashResults_{DateTime.Now:yyyyMMdd_HHmm}.json"}
        If sfd.ShowDialog() = Forms.DialogResult.OK Then
            Try
                Dim exportData = New List(Of Object)()

                For Each item As Object In ListResults.Items
                    ' DirectCast throws on any item that is not a ClashResult, and the outer Try
                    ' then ends the whole export with an error notification.
                    Dim res = DirectCast(item, ClashResult)
                    Dim nameA = "Unknown" : Dim nameB = "Unknown"
                    Dim catA = "" : Dim catB = ""

                    ' Any failure here keeps the defaults for whatever was not yet assigned. An
                    ' element whose Category is Nothing keeps an empty category.
                    Try
                        Dim elA = _doc.GetElement(res.ElementA_Id)
                        If elA IsNot Nothing Then
                            nameA = elA.Name : catA = elA.Category?.Name
                        End If

                        Dim elB = _doc.GetElement(res.ElementB_Id)
                        If elB IsNot Nothing Then
                            nameB = elB.Name : catB = elB.Category?.Name
                        End If
                    Catch
                    End Try

                    ' Json.NET writes these anonymous property names as keys, so renaming one
                    ' changes the file format. For example, categories Walls and Ducts give
                    ' ClashType "Walls vs Ducts", while two failed lookups give " vs ".
                    exportData.Add(New With {
                    .IdA = res.ElementA_Id.ToString(),
                    .NameA = nameA,
                    .IdB = res.ElementB_Id.ToString(),
                    .NameB = nameB,
                    .ClashType = $"{catA} vs {catB}"
                })
                Next

                Dim json = JsonConvert.SerializeObject(exportData, Formatting.Indented)
                File.WriteAllText(sfd.FileName, json)
                ShowNotification("Export Success", "JSON saved successfully.", "success")
                ' The file is opened with the shell's default handler for .json. If that fails,
                ' the catch shows an error even though the file was written and success was
                ' already reported.
                Process.Start(sfd.FileName)
            Catch ex As Exception
                ShowNotification("Export Error", ex.Message, "error")
            End Try
        End If
    End Sub
#End Region

    ' =========================================================
    ' STARTUP LOGIC
    ' =========================================================

    Private Sub EnforceRolePermissions()
        If AuthManager.CurrentUser Is Nothing Then Return
        ' Lower-casing makes role matching case-insensitive, so "QC" matches the "qc" case.
        Dim role = AuthManager.CurrentUser.UserRole.ToLower()

        ' Only the engineer and client branches disable controls. Admin, QC and management only
        ' log, and an unrecognised role only logs and shows a warning, with no control changed.
        Select Case role
            Case "admin" : LogToUi("Access Level: ADMINISTRATOR", False)
            Case "qcperson", "qc" : LogToUi("Access Level: QC SPECIALIST", False)
            Case "management"
                LogToUi("Access Level: MANAGEMENT (Full Reporting & Sync)", False)
            Case "engineer"
                BtnSync.IsEnabled = False : BtnExportSummary.IsEnabled = False : BtnExportDetail.IsEnabled = False
                BtnExportCsv.IsEnabled = False : BtnExportJson.IsEnabled = False : BtnExportReport.IsEnabled = False
                ' Compared with the client branch, engineers also lose JSON export and the audit
                ' tab but keep the Run button.
                TabAudit.IsEnabled = False : TabAudit.Header = "AUDIT (ADMIN ONLY)"
                BtnSync.ToolTip = "Reporting and Sync restricted for Engineer role."
                ' The suffix is appended to the current text, so running this again would add it a
                ' second time.
                TxtLoggedInUser.Text &= " (ENGINEER)"
                LogToUi("Access Level: ENGINEER (Clash Solution Only)", False)
            Case "client"
                ' Client cannot Run checks locally, only see Inspection
                BtnRun.IsEnabled = False : BtnSync.IsEnabled = False : BtnExportSummary.IsEnabled = False
                BtnExportDetail.IsEnabled = False : BtnExportCsv.IsEnabled = False : BtnExportReport.IsEnabled = False
                TxtLoggedInUser.Text &= " (CLIENT - READ ONLY)"
                LogToUi("Access Level: CLIENT (Inspection Only)", False)
            Case Else
                LogToUi("Warning: Unknown Role: " & role, False)
                ShowNotification("Role Warning", $"Role '{role}' not recognized. Limited access applied.", "warning")
        End Select
    End Sub

    Private Sub BtnCheckUpdates_Click(sender As Object, e As RoutedEventArgs)
        ' The notification appears only after SyncWithUpdateServer returns.
        SyncWithUpdateServer()
        ShowNotification("Update Check", "Checking for latest versions...", "info")
    End Sub

    Private Sub TxtWebsite_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' If the browser fails to start, the error is swallowed and nothing is shown.
            System.Diagnostics.Process.Start("https://qcvendor.example")
        Catch
        End Try
    End Sub

    Private Sub PopulateSeats()
        Try
            ' With no user or an empty config, nothing is bound and ItemsSeats keeps whatever
            ' source it already had.
            If AuthManager.CurrentUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(AuthManager.CurrentUser.PlanConfig) Then
                Dim obj As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(AuthManager.CurrentUser.PlanConfig)
                Dim seatData As New Dictionary(Of String, String)()
                ' Only keys that are present are added, in this fixed order. JToken.ToString gives
                ' the value's text, so 5 becomes "5". Malformed JSON makes Parse throw, and the
                ' empty Catch then leaves the seats unbound.
                If obj("qc") IsNot Nothing Then seatData.Add("QC SEATS", obj("qc").ToString())
                If obj("eng") IsNot Nothing Then seatData.Add("ENG SEATS", obj("eng").ToString())
                If obj("mgr") IsNot Nothing Then seatData.Add("MGR SEATS", obj("mgr").ToString())
                If obj("client") IsNot Nothing Then seatData.Add("CLIENT SEATS", obj("client").ToString())
                ItemsSeats.ItemsSource = seatData
            End If
        Catch
        End Try
    End Sub

End Class
