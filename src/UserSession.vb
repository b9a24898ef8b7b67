''' <summary>
''' Holds a user's identity, auth token, time fields, plan details and cached projects as plain
''' settable properties, with no logic of its own.
''' </summary>
Public Class UserSession
    Public Property Email As String
    Public Property UserId As Integer
    Public Property UserRole As String
    Public Property UserName As String
    Public Property AuthToken As String
    Public Property Expiry As DateTime
    Public Property StartDate As DateTime
    Public Property IsLoggedIn As Boolean

    ''' <summary>
    ''' A new instance reports its plan as "free" until something assigns another value.
    ''' </summary>
    Public Property CurrentPlan As String = "free"
    Public Property UserStatus As String
    Public Property PlanConfig As String

    Public Property EncryptedPassword As String
    ''' <summary>
    ''' Each instance starts with its own empty list, so callers can add items without checking for
    ''' Nothing first.
    ''' </summary>
    Public Property CachedProjects As New List(Of AuthManager.ProjectCacheItem)()
End Class
