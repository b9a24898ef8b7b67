' Keeps one shared login session for the whole process and stores it as DPAPI-encrypted JSON under
' the user's roaming application data folder. Login builds the session and calls SaveSession,
' which serializes it and encrypts it through Protect. LoadSession reads it back through
' Unprotect, and CurrentUser, IsAuthenticated and TryAutoLogin all call LoadSession first. An
' older unencrypted JSON file is moved once into the encrypted file and then deleted. TryAutoLogin
' reuses the stored email and password to log in again through ApiClient and refresh the saved
' session.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class AuthManager
    ' Session file path: ApplicationData\RenraLia\auth_v2.bin
    Private Shared _authFilePath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RenraLia", "auth_v2.bin")
    
    ' High entropy for DPAPI
    Private Shared _entropy As Byte() = Encoding.UTF8.GetBytes("RenraLia_Secure_Entropy_2024_V2")
    ''' <summary>
    ''' Used only while moving the legacy JSON file; a password stored there must be unprotected
    ''' with this value, because Unprotect uses _entropy and would reject it.
    ''' </summary>
    Private Shared _entropyLegacy As Byte() = Encoding.UTF8.GetBytes("RenraLia_Secure_Entropy_2024")
    ''' <summary>
    ''' Set by the first GetHardwareID call, on success or in the catch, so later calls return it
    ''' without running the management queries again.
    ''' </summary>
    Private Shared _hardwareId As String = Nothing ' Cache to prevent UI block
    
    ''' <summary>
    ''' Nothing means no session in memory; LoadSession, Login and Logout are the only code that
    ''' assigns it.
    ''' </summary>
    Private Shared _currentUser As UserSession
    Public Shared ReadOnly Property CurrentUser As UserSession
        Get
            ' Lazy load: the first read pulls the session from disk, and after a Logout the next
            ' read looks at the disk again.
            If _currentUser Is Nothing Then LoadSession()
            Return _currentUser
        End Get
    End Property

    ''' <summary>
    ''' Builds a machine fingerprint from the first processor's ProcessorId and the first
    ''' baseboard's SerialNumber, hashed and shortened to 20 characters.
    ''' </summary>
    Public Shared Function GetHardwareID() As String
        If Not String.IsNullOrEmpty(_hardwareId) Then Return _hardwareId
        Try
            Dim cpuID As String = ""
            Dim boardSerial As String = ""
            
            Using mc As New System.Management.ManagementClass("Win32_Processor")
                Using moc As System.Management.ManagementObjectCollection = mc.GetInstances()
                    For Each mo As System.Management.ManagementObject In moc
                        ' Only the first instance is read; a property whose Value is Nothing
                        ' throws here and sends control to the catch fallback.
                        cpuID = mo.Properties("ProcessorId").Value.ToString()
                        Exit For
                    Next
                End Using
            End Using
            
            Using mc As New System.Management.ManagementClass("Win32_BaseBoard")
                Using moc As System.Management.ManagementObjectCollection = mc.GetInstances()
                    For Each mo As System.Management.ManagementObject In moc
                        boardSerial = mo.Properties("SerialNumber").Value.ToString()
                        Exit For
                    Next
                End Using
            End Using
            
            ' With no processor row the machine name is used instead, while the board serial may
            ' stay empty, giving for example "PC01-".
            If String.IsNullOrEmpty(cpuID) Then cpuID = Environment.MachineName
            Dim combined As String = cpuID & "-" & boardSerial
            
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Dim combinedBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(combined)
                Dim hashBytes As Byte() = sha.ComputeHash(combinedBytes)
                
                ' SHA-256 gives 32 bytes, which is 44 Base64 characters with one '=' pad; after
                ' '=', '/' and '+' are removed, Substring keeps the first 20, and if fewer are
                ' left it throws into the catch.
                _hardwareId = Convert.ToBase64String(hashBytes).Replace("=", "").Replace("/", "").Replace("+", "").Substring(0, 20)
            End Using
        Catch ex As Exception
            ' This fallback is not hashed, so its form differs from the normal 20-character id and
            ' it changes if the machine is renamed.
            _hardwareId = "ERR-HWID-" & Environment.MachineName
        End Try
        Return _hardwareId
    End Function

    ''' <summary>
    ''' Rereads the file first, which replaces the in-memory session when the encrypted file exists.
    ''' </summary>
    Public Shared Function IsAuthenticated() As Boolean
        LoadSession()
        If _currentUser Is Nothing Then Return False
        If Not _currentUser.IsLoggedIn Then Return False

        ' A non-positive id or a past expiry counts as invalid and deletes the saved file, not
        ' only the copy in memory.
        If _currentUser.UserId <= 0 Then
            Logout()
            Return False
        End If

        If Date.Now > _currentUser.Expiry Then
            Logout()
            Return False
        End If
        
        Return True
    End Function

    Public Shared Sub Login(email As String, token As String, userId As Integer, role As String, name As String, rememberMe As Boolean, Optional plan As String = "free", Optional status As String = "active", Optional apiExpiry As DateTime? = Nothing, Optional password As String = "", Optional planConfig As String = "{}", Optional startDate As DateTime? = Nothing)
        Dim expiry As DateTime
        
        ' The server's expiry takes priority; without it, remember-me gives 30 days and a normal
        ' login gives 12 hours, so a 09:00 login without remember-me expires at 21:00.
        If apiExpiry.HasValue Then
            expiry = apiExpiry.Value
        Else
            expiry = If(rememberMe, Date.Now.AddDays(30), Date.Now.AddHours(12))
        End If

        ' TryAutoLogin passes the cached start date here, so repeated automatic logins keep the
        ' first start date.
        Dim start As DateTime = If(startDate.HasValue, startDate.Value, Date.Now)
        
        ' Encrypt password if rememberMe is true
        Dim encryptedPass As String = Nothing
        If rememberMe AndAlso Not String.IsNullOrEmpty(password) Then
            encryptedPass = Protect(password)
        End If

        _currentUser = New UserSession() With {
            .Email = email,
            .AuthToken = token,
            .UserId = userId,
            .UserRole = role,
            .UserName = name,
            .Expiry = expiry,
            .StartDate = start,
            .IsLoggedIn = True,
            .CurrentPlan = plan,
            .UserStatus = status,
            .PlanConfig = planConfig,
            .EncryptedPassword = If(rememberMe, password, Nothing)
        }
        
        If Not String.IsNullOrEmpty(token) Then
            Dim cloudClient As New ApiClient()
            cloudClient.AuthToken = token
            cloudClient.UserId = userId
            cloudClient.UserRole = role
        End If
        
        ' If Protect fails, SaveSession only logs the failure, and the session then exists in
        ' memory but not on disk.
        SaveSession()
    End Sub

    Public Shared Sub Logout()
        ' Deleting the file is what ends the session across restarts; clearing the field alone
        ' would let LoadSession bring it back.
        If File.Exists(_authFilePath) Then File.Delete(_authFilePath)
        _currentUser = Nothing
    End Sub

    Public Shared Sub SaveSession()
        Try
            Dim dir = Path.GetDirectoryName(_authFilePath)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            
            ' The whole session, cached projects included, is stored as one encrypted blob, and
            ' when Protect returns Nothing any existing file is left as it was.
            Dim json As String = JsonConvert.SerializeObject(_currentUser)
            Dim encrypted As String = Protect(json)
            
            If Not String.IsNullOrEmpty(encrypted) Then
                System.IO.File.WriteAllText(_authFilePath, encrypted)
                Logger.Log("Session saved securely to BIN file.")
            Else
                Logger.Log("FAILED to encrypt session. Saving aborted.")
            End If
        Catch ex As Exception
            Logger.Log("SaveSession Exception: " & ex.Message)
        End Try
    End Sub


    Public Shared Sub OpenLegalPage()
        Try
            System.Diagnostics.Process.Start("https://portal.example/legal")
        Catch ex As Exception
            Logger.Log("OpenLegalPage browser launch failed: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub LoadSession()
        ' Older plain JSON location, checked only when the encrypted file is absent.
        Dim jsonPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RenraLia", "auth_v2.json")
        
        Try
            If File.Exists(_authFilePath) Then
                Logger.Log("Loading session from BIN file...")
                Dim encrypted As String = File.ReadAllText(_authFilePath)
                Dim decrypted As String = Unprotect(encrypted)
                ' Ciphertext that cannot be read, for example from another Windows account or with
                ' bad Base64, makes Unprotect return Nothing, and Logout then deletes the file.
                If Not String.IsNullOrEmpty(decrypted) Then
                    _currentUser = JsonConvert.DeserializeObject(Of UserSession)(decrypted)
                    Logger.Log("Session decrypted successfully.")
                Else
                    _currentUser = Nothing
                    Logger.Log("Decryption failed for BIN file.")
                End If
                If _currentUser Is Nothing Then
                    Logger.Log("Invalid session data, clearing...")
                    Logout()
                End If
            ElseIf File.Exists(jsonPath) Then
                ' Legacy Migration
                Logger.Log("Legacy JSON found. Starting migration...")
                Try
                    Dim json As String = File.ReadAllText(jsonPath)
                    _currentUser = JsonConvert.DeserializeObject(Of UserSession)(json)
                    
                    If _currentUser IsNot Nothing Then
                        ' VERY IMPORTANT: Decrypt the password if it was encrypted with the legacy entropy
                        If Not String.IsNullOrEmpty(_currentUser.EncryptedPassword) Then
                            Try
                                Dim raw = Convert.FromBase64String(_currentUser.EncryptedPassword)
                                ' The legacy file kept the password protected with the old
                                ' entropy, and the unprotected text is stored back into the same
                                ' property before saving.
                                Dim decrypted = ProtectedData.Unprotect(raw, _entropyLegacy, DataProtectionScope.CurrentUser)
                                _currentUser.EncryptedPassword = Encoding.UTF8.GetString(decrypted)
                                Logger.Log("Legacy password migrated.")
                            Catch ex As Exception
                                Logger.Log("Failed to decrypt legacy password: " & ex.Message)
                                _currentUser.EncryptedPassword = Nothing
                            End Try
                        End If

                        ' SaveSession encrypts with the current entropy and swallows its own
                        ' errors, so the JSON file is deleted even when that save only logged a
                        ' failure.
                        SaveSession() ' Save in new format
                        Logger.Log("Migration to BIN completed.")
                        File.Delete(jsonPath) ' IMPORTANT: Clean up insecure JSON
                    End If
                Catch migEx As Exception
                    Logger.Log("Migration Error: " & migEx.Message)
                End Try
            End If

            ' Sync credentials with ApiClient if session exists
            If _currentUser IsNot Nothing AndAlso _currentUser.IsLoggedIn AndAlso Not String.IsNullOrEmpty(_currentUser.AuthToken) Then
                Dim apiClient = New ApiClient()
                apiClient.AuthToken = _currentUser.AuthToken
                apiClient.UserId = _currentUser.UserId
            End If
        Catch ex As Exception
            Logger.Log("LoadSession CRITICAL Error: " & ex.Message)
            ' Any error not handled above, such as malformed JSON inside the decrypted content,
            ' deletes the session file; a malformed legacy file is caught by the inner handler
            ' instead and is kept.
            Logout() ' Clear potentially corrupted session
        End Try
    End Sub

    ''' <summary>
    ''' CurrentUser scope ties the ciphertext to the current Windows account, and Nothing marks
    ''' either empty input or failure, which SaveSession treats as failure.
    ''' </summary>
    Private Shared Function Protect(clearText As String) As String
        Try
            If String.IsNullOrEmpty(clearText) Then Return Nothing
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(clearText)
            Dim encrypted As Byte() = ProtectedData.Protect(bytes, _entropy, DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(encrypted)
        Catch ex As Exception
            Logger.Log("DPAPI Protect error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Protect with the same entropy, and returns Nothing for empty input, bad Base64 or a
    ''' DPAPI failure instead of throwing.
    ''' </summary>
    Private Shared Function Unprotect(encryptedText As String) As String
        Try
            If String.IsNullOrEmpty(encryptedText) Then Return Nothing
            Dim bytes As Byte() = Convert.FromBase64String(encryptedText)
            Dim decrypted As Byte() = ProtectedData.Unprotect(bytes, _entropy, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(decrypted)
        Catch ex As Exception
            Logger.Log("DPAPI Unprotect error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Json.NET serializes every public property, so each property added here is also written into
    ''' the encrypted file.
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
        Public Property CurrentPlan As String = "free"
        Public Property UserStatus As String
        Public Property PlanConfig As String
        Public Property EncryptedPassword As String
        ''' <summary>
        ''' Starts as an empty list, so a new session serializes it as an empty array rather than
        ''' null.
        ''' </summary>
        Public Property CachedProjects As List(Of ProjectCacheItem) = New List(Of ProjectCacheItem)
    End Class

    Public Class ProjectCacheItem
        Public Property Name As String
        Public Property Id As String
        Public Property Code As String
        Public Property Secret As String
    End Class

    ''' <summary>
    ''' Logs in again with the stored credentials and, on success, replaces the session with the
    ''' server's fresh token, plan and expiry.
    ''' </summary>
    Public Shared Async Function TryAutoLogin() As Task(Of Boolean)
        ' Load current session which contains stored credentials if rememberMe was true
        LoadSession()
        
        ' Only a session saved with remember-me has a password here, so only those sessions can
        ' log in automatically.
        If _currentUser Is Nothing OrElse String.IsNullOrEmpty(_currentUser.EncryptedPassword) Then Return False
        
        Try
            Dim password = _currentUser.EncryptedPassword
            If String.IsNullOrEmpty(password) Then Return False

            Dim hwid = GetHardwareID()
            Dim api = New ApiClient()
            ' The hardware fingerprint goes with the credentials, so the server sees the same
            ' machine id on every automatic login.
            Dim success As Boolean = Await api.Login(_currentUser.Email, password, hwid, False)
            If success Then
                ' On success, sync everything
                Dim pConfig As String = If(api.PlanConfig IsNot Nothing, api.PlanConfig.ToString(), "{}")
                ' Preserve the original StartDate from the cached session
                Login(_currentUser.Email, api.AuthToken, api.UserId, api.UserRole, api.UserName, True, api.UserPlan, api.UserStatus, api.UserExpiry, password, pConfig, _currentUser.StartDate)
                ' Login saves the refreshed session with rememberMe True, so the password stays
                ' stored for the next start.
                Return True
            End If
        Catch ex As Exception
        End Try
        ' A failed login or any exception, which is swallowed without logging, ends here with
        ' False and leaves the loaded session unchanged.
        Return False
    End Function
End Class
