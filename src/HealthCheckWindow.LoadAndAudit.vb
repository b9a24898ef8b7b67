Imports System.Windows
Imports System.Windows.Media.Effects
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.UI
Imports Microsoft.Win32
Imports RenraLia.ClashDetective


' ─── Partial class: HealthCheckWindow ─────────────────────────────────────────
' Handles: Window.Loaded and BtnRun_Click.


Partial Public Class HealthCheckWindow

    ' ─── Audit Grid Rows ──────────────────────────────────────────────────────
    Public Class AuditGridItem
        Public Property Id As String
        Public Property Name As String
        Public Property Context As String
        Public Property RefId As ElementId
    End Class


    ' ─── Window Load ──────────────────────────────────────────────────────────
    ''' <summary>
    ''' Initializes the Smart Logic engine and any pre-load state.
    ''' </summary>
    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            _smartLogic = New SmartClashLogic(_doc)

            ' Initialize UI States
            If ChkRealTime IsNot Nothing Then
                ' Mirrors the shared updater flag, so the toggle shows the state left by an
                ' earlier window.
                ChkRealTime.IsChecked = ClashAvoidanceUpdater.IsEnabled
            End If

            LogToUi("Dashboard Loaded " & DateTime.Now.ToString(), False)
        Dim logAccessStatus As String = Logger.TestAccess()
        LogToUi(logAccessStatus, False)

        ' Load the backend projects the user can reach.
        Await PopulateProjectsApi()
        ' Runs only once the project list has loaded. An exception there skips this step and every
        ' step below.
        PopulateManualCategories() ' Hydrate Smart Scan Filters
        PopulateSeats() ' Populate Seats in Config Tab

        ' Hydrate Popup Promo
        LaunchPromo()

        ' Check for Updates
        SyncWithUpdateServer()
    End Sub

    ' ─── BtnRun_Click ─────────────────────────────────────────────────────────
    ''' <summary>
    ''' Runs the Full Audit of the model once the role and usage gate allows it.
    ''' </summary>
    Private Async Sub BtnRun_Click(sender As Object, e As RoutedEventArgs)
        ' The gate runs before any UI change, so a refused run leaves the button label and tabs as
        ' they were.
        If Not Await IsAllowed("audit") Then Exit Sub

        ' The label is reset on success or set to "RETRY" on failure, never left as
        ' "ANALYZING...".
        BtnRun.Content = "ANALYZING..."

        Try
            _auditReport = AuditLogic.RunFullAudit(_doc)
            UpdateDashboard()
            ' The detail tab and summary export unlock only after a report exists. A failed audit
            ' leaves them in their earlier state.
            TabAudit.IsEnabled = True
            BtnExportSummary.IsEnabled = True
            ' Must follow the assignment of _auditReport above, since the filters come from the
            ' new report.
            PopulateDetailedFilters()
            BtnRun.Content = "RUN FULL AUDIT"

            ' Audit Logging
            Logger.LogAudit("full_audit", $"Score={_auditReport.Score}, Warnings={_auditReport.Warnings.Count}, CAD={_auditReport.ImportedCAD.Count}")

            ' Dashboard Summary Ping
            Task.Run(Async Function()
                         ' Get add-in version (major.minor)
                         Dim softVer As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(2)

                         ' Get Firm (Project Code)
                         Dim firm As String = "Guest"
                         If _doc IsNot Nothing AndAlso _doc.ProjectInformation IsNot Nothing Then
                             Dim info = _doc.ProjectInformation
                             Dim code As String = info.ProjectNumber
                             Dim name As String = info.Name
                             ' secretCode is the current project's secret code for workshared models and
                             ' the "Client_Id" parameter otherwise. It is Nothing when that
                             ' parameter is absent.
                             Dim secretCode As String = If(_doc.IsWorkshared, _currentProjectSecretCode, info.GetParameters("Client_Id").FirstOrDefault()?.AsString())
                             ' Workshared models look the project up by secret code in
                             ' AuthService.ProjectIdsBySecretCode, falling back to "" when there is no
                             ' entry. Other models build the id from number and name with spaces
                             ' turned into underscores, e.g. code "P12" and name "Main Hall" give
                             ' "P12_Main_Hall".
                             Dim targetId As String = If(_doc.IsWorkshared, If(AuthService.ProjectIdsBySecretCode IsNot Nothing AndAlso AuthService.ProjectIdsBySecretCode.ContainsKey(secretCode), AuthService.ProjectIdsBySecretCode(secretCode), ""), $"{code}_{name}".Replace(" ", "_"))

                             ' For workshared models a project matches on code plus either id or
                             ' secret code. For other models it matches on code and id.
                             Dim matchedProject = AuthService.ProjectsApi?.FirstOrDefault(Function(x) x.Code = code AndAlso (x.Id = targetId OrElse If(_doc.IsWorkshared, x.SecretCode = secretCode, False)))
                             If matchedProject Is Nothing Then
                                 ' Fallback that matches on project code alone and takes the first
                                 ' such project.
                                 matchedProject = AuthService.ProjectsApi?.FirstOrDefault(Function(x) x.Code = code)
                             End If

                             ' The firm stays "Guest" when no project matches or the matched name
                             ' is empty.
                             If matchedProject IsNot Nothing AndAlso Not String.IsNullOrEmpty(matchedProject.Name) Then
                                 firm = matchedProject.Name
                             End If
                         End If

                         ' This task is not awaited, so the handler finishes before the summary is
                         ' sent, and the Catch below never sees errors raised here.
                         Await AuthService.SendQcSummary(
                        _auditReport.Score,
                        _auditReport.Warnings.Count,
                        _auditReport.NamingViolations.Count,
                        _auditReport.ImportedCAD.Count,
                        _auditReport.InPlaceFamilies.Count,
                        _auditReport.UnusedViews.Count,
                            firm,
                        ,
                        softVer
                )
                     End Function)
        Catch ex As Exception
            ' Full details go to the log, while the user sees only the AUD-001 code.
            Logger.LogError("AUD-001", "Full Audit Engine failed: " & ex.Message, ex.StackTrace)
            ShowNotification("Audit Error", "Audit failed. See errors.log (Code: AUD-001).", "error")
            BtnRun.Content = "RETRY"
        End Try
    End Sub

End Class
