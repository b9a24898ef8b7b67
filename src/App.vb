' Registers the add-in with Revit at startup. It first seeds the shared AppState with full-access
' values and starts a background loop that runs a security check, tries one automatic login, and
' then repeats the security check every 15 minutes. It then registers a dockable pane and builds a
' ribbon tab and panel. The panel gets two push buttons that point back into this assembly's
' command classes, and LoadBitmapFromStream supplies their embedded PNG icons. Finally it
' registers the clash-avoidance updater. Each stage has its own Try block, so a failure is logged
' under its own code and later stages still run.
Imports Autodesk.Revit.UI
Imports System.Reflection
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Windows.Media

Public Class App
    Implements IExternalApplication

    Public Function OnStartup(application As UIControlledApplication) As Result Implements IExternalApplication.OnStartup
        Try
            ' Initialize: Pro trial state
            AppState.IsPro = True
            ' Integer.MaxValue makes the per-run clash cap effectively unlimited, matching the Pro
            ' value documented on AppState; the free default is 50.
            AppState.ClashLimit = Integer.MaxValue
            AppState.ExportsRemaining = 100

            ' Start the Security Heartbeat Background Task
            Task.Run(Async Function()
                         ' The security check runs before login, and its failure is only logged,
                         ' so the login attempt still happens.
                         Try
                             SecurityTracker.PerformSecurityCheck()
                         Catch ex As Exception
                             Logger.LogError("APP-001", "Background security check failed on startup: " & ex.Message, ex.StackTrace)
                         End Try

                         ' 1. Perform Initial Login (Only once)
                         Try
                             ' Awaited, so the heartbeat loop starts only after the single login
                             ' attempt has finished, whether it succeeded or threw.
                             Await AuthManager.TryAutoLogin()
                         Catch ex As Exception
                             Logger.LogError("APP-001", "Auto-login failed on startup: " & ex.Message, ex.StackTrace)
                         End Try

                         ' The loop has no exit and lives on the thread pool for the life of the
                         ' process. The delay is 15 * 60 * 1000 = 900000 ms, i.e. 15 minutes
                         ' between checks. Each check's exception is caught and logged, so one
                         ' failure cannot end the heartbeat.
                         While True
                             ' Wait 15 minutes before the heartbeat check
                             Await Task.Delay(15 * 60 * 1000)
                             Try
                                 ' Perform Security Verification
                                 SecurityTracker.PerformSecurityCheck()
                             Catch ex As Exception
                                 Logger.LogError("APP-001", "Heartbeat security check failed: " & ex.Message, ex.StackTrace)
                             End Try
                         End While
                     End Function)
        Catch ex As Exception
            ' This catch only sees errors raised while scheduling the task, because exceptions
            ' inside the delegate are handled by its own Try blocks. Reset returns the Pro values
            ' set above to the free defaults.
            Logger.LogError("APP-001", "Background task initialisation failure: " & ex.Message, ex.StackTrace)
            ' Fallback to minimal state
            AppState.Reset()
        End Try

        ' Register Dockable Panel
        Try
            ' A fixed Guid gives the pane the same identity on every startup; any code that shows
            ' this pane must use the same value.
            Dim panelId As New Autodesk.Revit.UI.DockablePaneId(New Guid("D7D5D1D3-1D2D-4D5D-8D7D-9D0D1D2D3D4D"))
            Dim qcPanelPage As New QCPanelPage()
            application.RegisterDockablePane(panelId, "Albevex QC Panel", qcPanelPage)
        Catch ex As Exception
            Logger.LogError("APP-002", "Dockable pane registration failure: " & ex.Message, ex.StackTrace)
        End Try


        Dim tabName As String = "Albevex QC"
        Try
            ' CreateRibbonTab throws when a tab with this name already exists. That case is logged
            ' as information rather than as an error, and panel creation proceeds into the
            ' existing tab.
            application.CreateRibbonTab(tabName)
        Catch ex As Exception
            ' Tab already exists or cannot be created
            Logger.Log("Ribbon tab already exists or creation error: " & ex.Message)
        End Try

        ' -- Clash Detection Panel --
        Dim cdPanel As Autodesk.Revit.UI.RibbonPanel = Nothing

        Try
            cdPanel = application.CreateRibbonPanel(tabName, "Clash Detection")
        Catch ex As Exception
            Logger.LogError("APP-003", "Ribbon panel creation failure: " & ex.Message, ex.StackTrace)
            ' Without a panel the buttons below have nowhere to go, so this stage ends startup
            ' with Result.Failed.
            Return Result.Failed
        End Try

        ' Both buttons pass this path so Revit loads their command classes from this same DLL; the
        ' class names given below must match types compiled into it.
        Dim thisAssemblyPath As String = Assembly.GetExecutingAssembly().Location

        ' Health Audit Button
        Dim btnAuditData As New PushButtonData(
            "cmdAlbevexAudit",
            "QC" & ChrW(13) & ChrW(10) & "Suite",
            thisAssemblyPath,
            "RenraLia.Command"
        )
        btnAuditData.ToolTip = "Perform a deep-tissue model health scan. Detects overlaps, standard deviations, and hygiene risks instantly."
        btnAuditData.LongDescription = "Albevex Health Audit analyzes your Revit model against 12+ coordination metrics including CAD imports, fake dimensions, and naming standards. Integrated with the Clash Detective engine for 1-click interdisciplinary coordination."
        Dim helpUrl As String = "https://qcsuite.example/?page=instructions"
        btnAuditData.SetContextualHelp(New Autodesk.Revit.UI.ContextualHelp(Autodesk.Revit.UI.ContextualHelpType.Url, helpUrl))

        ' TryCast leaves btnAudit as Nothing if AddItem returns some other item type; the icon
        ' step checks for that before assigning an image.
        Dim btnAudit As PushButton = TryCast(cdPanel.AddItem(btnAuditData), PushButton)


        ' Live Panel Button
        Dim btnShowPanelData As New PushButtonData(
            "cmdAlbevexPanel",
            "Side" & ChrW(13) & ChrW(10) & "Panel",
            thisAssemblyPath,
            "RenraLia.ShowPanelCommand"
        )
        btnShowPanelData.ToolTip = "Open the Albevex Live Fix Panel to resolve coordination issues one-by-one."
        btnShowPanelData.LongDescription = "The Side Panel provides a real-time list of all detected clashes and health risks with AI fix suggestions. Fix your model geometry without leaving your current view."
        btnShowPanelData.SetContextualHelp(New Autodesk.Revit.UI.ContextualHelp(Autodesk.Revit.UI.ContextualHelpType.Url, helpUrl))

        Dim btnShowPanel As PushButton = TryCast(cdPanel.AddItem(btnShowPanelData), PushButton)


        ' Assign Icons (in try-catch in case resources are missing during dev)
        Try
            ' Using Resource Stream to load Icons
            Dim asm As Assembly = Assembly.GetExecutingAssembly()

            ' Attempt to load Clash icon (Try Folder first, then Root)
            Dim clashIconInfo As BitmapImage = LoadBitmapFromStream(asm, "RenraLia.Resources.clash-96.png")
            ' The Resources-folder resource name is tried first and the root-level name second. If
            ' both return Nothing, the button simply has no large image.
            If clashIconInfo Is Nothing Then clashIconInfo = LoadBitmapFromStream(asm, "RenraLia.clash-96.png")

            If btnAudit IsNot Nothing AndAlso clashIconInfo IsNot Nothing Then
                btnAudit.LargeImage = clashIconInfo
            End If

            ' Attempt to load Panel icon (Try Folder first, then Root)
            Dim panelIconInfo As BitmapImage = LoadBitmapFromStream(asm, "RenraLia.Resources.panel-96.png")
            If panelIconInfo Is Nothing Then panelIconInfo = LoadBitmapFromStream(asm, "RenraLia.panel-96.png")

            If btnShowPanel IsNot Nothing AndAlso panelIconInfo IsNot Nothing Then
                btnShowPanel.LargeImage = panelIconInfo
            End If

            ' This is logged even when icons were not found, because a missing resource makes
            ' LoadBitmapFromStream return Nothing rather than throw.
            Logger.Log("Ribbon icons loaded successfully.")
        Catch ex As Exception
            Logger.LogError("APP-004", "Ribbon icon loading failure: " & ex.Message, ex.StackTrace)
        End Try

        ' Register ClashAvoidanceUpdater with isolated error surface
        Try
            ' Kept in its own Try so a registration failure still leaves the ribbon and pane
            ' usable and startup returns Succeeded.
            ClashDetective.ClashAvoidanceUpdater.Register(application)
        Catch ex As Exception
            Logger.LogError("APP-005", "ClashAvoidanceUpdater registration failure: " & ex.Message, ex.StackTrace)
        End Try

        Logger.Log("Albevex QC Suite started successfully.")
        Return Result.Succeeded
    End Function

    Public Function OnShutdown(application As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown
        Logger.Log("Albevex QC Suite shutdown.")
        Return Result.Succeeded
    End Function

    ''' <summary>
    ''' Returns a frozen 32x32 bitmap, or Nothing when the resource is absent or cannot be decoded;
    ''' callers treat Nothing as a cue to try the next name.
    ''' </summary>
    Private Function LoadBitmapFromStream(asm As Assembly, resourceName As String) As BitmapImage
        Try
            Using stream As Stream = asm.GetManifestResourceStream(resourceName)
                If stream Is Nothing Then
                    Logger.Log("Stream NULL for resource: " & resourceName)
                    Return Nothing
                End If

                Dim bitmap As New BitmapImage()
                bitmap.BeginInit()
                bitmap.StreamSource = stream
                ' OnLoad decodes the whole image during EndInit, which is needed because the Using
                ' block disposes the stream as soon as the function returns.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                ' Setting both width and height forces a 32x32 decode, even from the 96-named
                ' source image.
                bitmap.DecodePixelWidth = 32
                bitmap.DecodePixelHeight = 32
                bitmap.EndInit()
                ' Freezing makes the bitmap immutable and usable from any thread once it is handed
                ' to the button.
                bitmap.Freeze()
                Return bitmap
            End Using
        Catch ex As Exception
            Logger.Log("LoadBitmapFromStream error for '" & resourceName & "': " & ex.Message)
            Return Nothing
        End Try
    End Function

End Class
