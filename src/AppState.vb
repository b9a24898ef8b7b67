''' <summary>
''' Single source of truth for the current user's vault access state.
''' Populated by AuthManager after login.
''' </summary>
Public Class AppState

    ''' <summary>True if the logged-in user has an active Pro/Enterprise license.</summary>
    Public Shared Property IsPro As Boolean = False

    ''' <summary>Display name of the logged-in user (email or full name).</summary>
    Public Shared Property UserName As String = "Unknown"

    ''' <summary>Email used to log in. Used for cache validation.</summary>
    Public Shared Property UserEmail As String = ""

    ''' <summary>License expiry date (UTC). Default = Nothing (not set).</summary>
    Public Shared Property ExpirationDate As Date

    ''' <summary>Max clashes allowed per run. Free = 50, Pro = Integer.MaxValue</summary>
    Public Shared Property ClashLimit As Integer = 50

    ''' <summary>Remaining HTML exports this billing cycle. Default = 0.</summary>
    Public Shared Property ExportsRemaining As Integer = 0

    ''' <summary>Analytics level from vault. Starts at "basic".</summary>
    Public Shared Property AnalyticsLevel As String = "basic"

    ''' <summary>Resets state to unauthenticated defaults. Called on logout/session failure.</summary>
    Public Shared Sub Reset()
        ' Reset restores the declared defaults. UserEmail and ExpirationDate keep their current
        ' values.
        IsPro = False
        UserName = "Unknown"
        ' 50 matches the initial ClashLimit value, so after a reset the limit is the same as
        ' before any sign-in.
        ClashLimit = 50
        ExportsRemaining = 0
        AnalyticsLevel = "basic"
    End Sub

End Class
