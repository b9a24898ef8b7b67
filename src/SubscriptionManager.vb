Public Module SubscriptionManager

    Public Enum PlanType
        Free = 0
        Monthly = 1
        Yearly = 2
    End Enum

    ''' <summary>
    ''' Returns the PlanType inferred from AuthManager.CurrentUser.CurrentPlan.
    ''' </summary>
    Public ReadOnly Property CurrentPlan As PlanType
        Get
            If AuthManager.CurrentUser Is Nothing Then Return PlanType.Free

            ' Matching ignores case. Any other value, including an empty one, maps to Free.
            Select Case AuthManager.CurrentUser.CurrentPlan.ToLower()
                Case "monthly" : Return PlanType.Monthly
                Case "yearly" : Return PlanType.Yearly
                Case Else : Return PlanType.Free
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Sets a new plan for the current user.
    ''' </summary>
    Public Sub SetPlan(newPlan As PlanType)
        If AuthManager.CurrentUser Is Nothing Then Return

        Select Case newPlan
            ' These lowercase strings are the ones CurrentPlan recognises, so a plan set here
            ' reads back unchanged.
            Case PlanType.Monthly : AuthManager.CurrentUser.CurrentPlan = "monthly"
            Case PlanType.Yearly : AuthManager.CurrentUser.CurrentPlan = "yearly"
            Case Else : AuthManager.CurrentUser.CurrentPlan = "free"
        End Select

        ' Persist the change
        AuthManager.SaveSession()
    End Sub

    ''' <summary>Live Monitor requires a paid plan</summary>
    Public ReadOnly Property CanUseLiveMonitor As Boolean
        Get
            ' Recomputed from the current user on every read, so a plan change or sign-out applies
            ' at once. No user means Free.
            Return CurrentPlan <> PlanType.Free
        End Get
    End Property

    ''' <summary>Cloud sync requires a paid plan</summary>
    Public ReadOnly Property CanSyncCloud As Boolean
        Get
            Return CurrentPlan <> PlanType.Free
        End Get
    End Property

    ''' <summary>Maximum clashes the free plan will display</summary>
    Public ReadOnly Property MaxVisibleClashes As Integer
        Get
            If CurrentPlan = PlanType.Free Then Return 10
            ' Integer.MaxValue stands for no limit on paid plans.
            Return Integer.MaxValue
        End Get
    End Property

    ''' <summary>Number of days currently remaining on the license</summary>
    Public ReadOnly Property DaysRemaining As Integer
        Get
            ' Nothing compares against the default DateTime, which means no expiry is set.
            If AuthManager.CurrentUser Is Nothing OrElse AuthManager.CurrentUser.Expiry = Nothing Then Return 0

            Dim diff = AuthManager.CurrentUser.Expiry - DateTime.Now
            ' Partial days round up: 36 hours left gives 1.5 and returns 2. An expiry in the past
            ' returns 0, never a negative number.
            Return If(diff.TotalDays > 0, CInt(Math.Ceiling(diff.TotalDays)), 0)
        End Get
    End Property

    ''' <summary>Returns the formatted start date of the license</summary>
    Public ReadOnly Property LicenseStartDate As String
        Get
            If AuthManager.CurrentUser Is Nothing OrElse AuthManager.CurrentUser.StartDate = Nothing Then Return "N/A"
            ' Display format: e.g. 08 Apr 2026
            Return AuthManager.CurrentUser.StartDate.ToString("dd MMM yyyy")
        End Get
    End Property

    ''' <summary>Returns the formatted expiry date of the license</summary>
    Public ReadOnly Property LicenseExpiryDate As String
        Get
            If AuthManager.CurrentUser Is Nothing OrElse AuthManager.CurrentUser.Expiry = Nothing Then Return "N/A"
            Return AuthManager.CurrentUser.Expiry.ToString("dd MMM yyyy")
        End Get
    End Property

    ''' <summary>Export (report generation) requires a paid plan</summary>
    Public ReadOnly Property CanExport As Boolean
        Get
            Return CurrentPlan <> PlanType.Free
        End Get
    End Property

End Module
