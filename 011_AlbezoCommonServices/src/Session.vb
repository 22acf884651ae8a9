Imports System.Text
Imports System.Web
Imports Dapper
Imports Albezo.CommonServices.CPCache


''' <summary>
''' Session lifecycle and login policy checks, all driven by SQL against the Sessions,
''' SessionHistory, LockSettings, ServerSettings, PasswordSettings and PrevPassword tables. Each
''' method opens its own DBAccess or connection inside a Using block and keeps no state between
''' calls. CreateSessionKey makes or reuses a Sessions row. ValidateSession and IsExpiredSession
''' read that row, UpdateSession refreshes its KeepAlive, and LogOut moves it to SessionHistory. The
''' enhanced token from EncryptSnoString is only accepted by ValidateSnoString while the same
''' Sessions row, and so the same LoginDate, exists.
''' </summary>
Public Class Session

    ''' <summary>
    ''' Returns True when a Sessions row matches all four keys. For applications other than "P" and
    ''' "M", and only while IsEnhancedSessionManagement reports True, the row alone is not enough:
    ''' eSSessionId must also decrypt back to the session id. Arguments are checked in the order
    ''' session, user, application, login type, and a whitespace-only value counts as missing. A
    ''' Nothing argument fails at Trim before any check can name it, and so does a Nothing
    ''' eSSessionId once the enhanced branch is reached.
    ''' </summary>
    Public Function ValidateSession(ByVal sApplication As String, ByVal sUserId As String, ByVal sLoginType As String, ByVal sSessionId As String, ByVal eSSessionId As String) As Boolean
        If sSessionId.Trim.Length = 0 Then
            Throw New ArgumentNullException("sSessionId", "Value cannot be null")
        Else
            If sUserId.Trim.Length = 0 Then
                Throw New ArgumentNullException("sUserId", "Value cannot be null")
            Else
                If sApplication.Trim.Length = 0 Then
                    Throw New ArgumentNullException("sApplication", "Value cannot be null")
                Else
                    If sLoginType.Trim.Length = 0 Then
                        Throw New ArgumentNullException("sLoginType", "Value cannot be null")
                    End If
                End If
            End If
        End If

        Dim arrParams As New ArrayList
        ' Despite its name, this holds the LoginDate of the matching row. LoginDate becomes the
        ' encryption key input in the enhanced check below.
        Dim vUserName As Object = Nothing
        Dim bIsValid As Boolean = False
        Dim sSQL As New System.Text.StringBuilder(176)
        sSQL.Append(" SELECT	LoginDate ")
        sSQL.Append(" FROM	[Sessions]  WITH (NOLOCK) ")
        sSQL.Append(" WHERE	SessionId = @SessionId ")
        sSQL.Append(" 		AND LoginId = @LoginId ")
        sSQL.Append(" 		AND LoginType = @LoginType ")
        sSQL.Append("     	AND [Application] = @Application ")

        Try
            Using DBA As New DataAccess.DBAccess
                ' New Guid accepts the usual textual GUID forms, with or without braces, in either
                ' case. A malformed id raises a FormatException here, which the Catch below wraps.
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType.Trim))
                arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, sApplication.Trim))

                vUserName = DBA.ExecuteScalar(sSQL.ToString, arrParams, CommandType.Text, Nothing)
                ' The code treats a Nothing scalar as "no matching session", so bIsValid stays
                ' False without any further checks.
                If Not vUserName Is Nothing Then
                    ' Applications "P" and "M" skip the token check entirely, and so does every
                    ' other application when enhanced management is off. In those cases the
                    ' existence of the row alone makes the session valid.
                    If sApplication.Trim.Equals("P") = False AndAlso sApplication.Trim.Equals("M") = False AndAlso _
                        IsEnhancedSessionManagement() Then
                        If (eSSessionId.Trim.Length > 0) Then
                            ' The LoginDate from this same row is the key source. A token
                            ' therefore only validates against the session row it was issued for;
                            ' a fresh login creates a new row with a new LoginDate, and the old
                            ' token stops matching.
                            bIsValid = ValidateSnoString(CDate(vUserName), sSessionId.Trim, eSSessionId)
                        Else
                            bIsValid = False
                        End If
                    Else
                        bIsValid = True
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Any failure, including a bad GUID format, reaches the caller as a plain Exception
            ' whose InnerException is the original. Callers that catch a specific exception type
            ' will not see that type at this level.
            Throw New Exception(ex.Message, ex)
        End Try
        Return bIsValid

    End Function

    ' This function will be called to validate the session id given as a parameter with encoded value. Instead of plain string, we will have session id in an encoded form
    Public Function ValidateSession(ByVal sApplication As String, ByVal sUserId As String, ByVal sLoginType As String, ByVal sSessionId As String) As Boolean
        ' This overload only tests whether a matching row exists; it never looks at an enhanced
        ' token or at the HighSecurity setting. The same order of argument checks applies, and the
        ' argument checks run outside the Try, so an ArgumentNullException reaches the caller
        ' unwrapped.
        If sSessionId.Trim.Length = 0 Then
            Throw New ArgumentNullException("sSessionId", "Value cannot be null")
        Else
            If sUserId.Trim.Length = 0 Then
                Throw New ArgumentNullException("sUserId", "Value cannot be null")
            Else
                If sApplication.Trim.Length = 0 Then
                    Throw New ArgumentNullException("sApplication", "Value cannot be null")
                Else
                    If sLoginType.Trim.Length = 0 Then
                        Throw New ArgumentNullException("sLoginType", "Value cannot be null")
                    End If
                End If
            End If
        End If

        Dim arrParams As New ArrayList
        Dim vUserName As Object
        Dim bIsValid As Boolean = False
        Dim sSQL As New System.Text.StringBuilder(176)
        sSQL.Append(" SELECT	LoginDate ")
        sSQL.Append(" FROM	[Sessions]  WITH (NOLOCK) ")
        sSQL.Append(" WHERE	SessionId = @SessionId ")
        sSQL.Append(" 		AND LoginId = @LoginId ")
        sSQL.Append(" 		AND LoginType = @LoginType ")
        sSQL.Append("     	AND [Application] = @Application ")
        Try
            Using DBA As New DataAccess.DBAccess
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType.Trim))
                arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, sApplication.Trim))
                vUserName = DBA.ExecuteScalar(sSQL.ToString, arrParams, CommandType.Text, Nothing)
                ' Any non-Nothing LoginDate means the session row exists, so the session counts as
                ' valid.
                If Not (vUserName Is Nothing) Then
                    bIsValid = True
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
        Return bIsValid
    End Function

    ''' <summary>
    ''' Builds the enhanced session token that ValidateSession and ValidateSessionAsync later check.
    ''' It encrypts the session id with a key derived from the row's LoginDate and returns the
    ''' result through eSno. The Boolean result is True only when a matching row was found and the
    ''' encryption ran; with no row, eSno stays empty and the result is False. These argument checks
    ''' sit inside the Try, so an empty argument surfaces as a wrapped Exception, not as an
    ''' ArgumentNullException.
    ''' </summary>
    Public Function EncryptSnoString(ByVal sApplication As String, ByVal sUserId As String, ByVal sLoginType As String, ByVal sSessionId As String, ByRef eSno As String) As Boolean
        Dim arrParams As New ArrayList
        Dim vTimeStamp As Object = Nothing
        Dim bEncyptSuccessful As Boolean = False
        Dim sSQL As New System.Text.StringBuilder(176)
        sSQL.Append(" SELECT	LoginDate ")
        sSQL.Append(" FROM	[Sessions]  WITH (NOLOCK) ")
        sSQL.Append(" WHERE	SessionId = @SessionId ")
        sSQL.Append(" 		AND LoginId = @LoginId ")
        sSQL.Append(" 		AND LoginType = @LoginType ")
        sSQL.Append("     	AND [Application] = @Application ")

        Try
            ' Clearing eSno first means a caller never gets back a stale token, whether the lookup
            ' fails or an exception is thrown.
            eSno = String.Empty
            'validate arguement null
            If sApplication.Trim.Length = 0 Then
                Throw New ArgumentNullException("sApplicationId", "Value cannot be null")
            Else
                If sUserId.Trim.Length = 0 Then
                    Throw New ArgumentNullException("sUserId", "Value cannot be null")
                Else
                    If sLoginType.Trim.Length = 0 Then
                        Throw New ArgumentNullException("sLoginType", "Value cannot be null")
                    Else
                        If sSessionId.Trim.Length = 0 Then
                            Throw New ArgumentNullException("sSessionId", "Value cannot be null")
                        End If
                    End If
                End If
            End If

            Using DBA As New DataAccess.DBAccess
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                ' Unlike ValidateSession, login type and application are sent untrimmed here, so
                ' they must match the stored column values as given.
                arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType))
                arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, sApplication))
                vTimeStamp = DBA.ExecuteScalar(sSQL.ToString, arrParams, CommandType.Text, Nothing)

                arrParams.Clear()
            End Using
            If Not vTimeStamp Is Nothing Then
                Using objCrypto As New Crypto
                    ' The key depends only on LoginDate, so the same session row always yields the
                    ' same key. ValidateSnoString rebuilds it the same way through
                    ' DatetimeToCryptoKey.
                    objCrypto.GenerateKey(DatetimeToCryptoKey(CDate(vTimeStamp)))
                    ' The session id is encrypted exactly as passed, braces and case included.
                    ' ValidateSnoString compares the results as Guid values, so "{abc…}" and
                    ' "ABC…" still match after decryption.
                    eSno = objCrypto.Encrypt(sSessionId)
                    bEncyptSuccessful = True
                End Using
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
        Return bEncyptSuccessful
    End Function

    ''' <summary>
    ''' Reads the HighSecurity switch, using the shared cache when it holds the value. On a cache
    ''' miss it queries the first ServerSettings row and treats a missing row as False. It then
    ''' stores the result, False included, so later calls in the same cache scope skip the query.
    ''' IsEnhancedSessionManagementAsync uses the same cache key and region, so both methods see
    ''' whichever value was cached first.
    ''' </summary>
    Public Function IsEnhancedSessionManagement() As Boolean
        Dim blnHighSecurity As Boolean?
        Try
            blnHighSecurity = blnHighSecurity.CacheGet(CPCache.CacheKeys.EnhancedSessionManagement, CPCache.CacheRegion.ServerSettings, False, CPCache.CacheSerializer.Default)
            If Not blnHighSecurity.HasValue Then
                blnHighSecurity = False

                Using dba As New Albezo.CommonServices.DataAccess.DBAccess
                    Using dataReader As IDataReader = dba.ExecuteReader("SELECT HighSecurity FROM ServerSettings  WITH (NOLOCK)", Nothing, CommandType.Text, CommandBehavior.CloseConnection)
                        ' A NULL HighSecurity value makes CBool throw an InvalidCastException. The
                        ' Catch below passes that on as a wrapped Exception, and nothing is cached
                        ' in that case.
                        If dataReader.Read AndAlso CBool(dataReader.GetValue(0)) Then
                            blnHighSecurity = True
                        End If
                    End Using
                End Using
                blnHighSecurity.CachePut(CPCache.CacheKeys.EnhancedSessionManagement, CPCache.CacheRegion.ServerSettings, Nothing, False, False, CPCache.CacheSerializer.Default)

            End If
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
        ' Value cannot be empty here: either the cache supplied it, or the miss branch set it to
        ' False or True before caching.
        Return blnHighSecurity.Value
    End Function

    ''' <summary>
    ''' Turns a timestamp into the key text as its decimal tick count, in 100-nanosecond units. For
    ''' example, a DateTime one second after DateTime.MinValue has 10,000,000 ticks and gives the
    ''' key "10000000". Any change to LoginDate, even by one tick, gives a different key.
    ''' </summary>
    Private Function DatetimeToCryptoKey(ByVal timeStamp As Date) As String
        Return timeStamp.Ticks.ToString
    End Function

    ''' <summary>
    ''' Checks an enhanced token by decrypting it with the LoginDate-derived key and comparing the
    ''' result to sessionId as GUIDs. Every failure returns False instead of throwing, and the
    ''' failure is written to the event log. This covers a token that will not decrypt, decrypted
    ''' text that is not a GUID, and a sessionId that is not a GUID.
    ''' </summary>
    Private Function ValidateSnoString(ByVal loginDate As DateTime, ByVal sessionId As String, ByVal sno As String) As Boolean
        Dim bIsValid As Boolean = False
        Try
            Using objCrypto As New Crypto
                objCrypto.GenerateKey(DatetimeToCryptoKey(loginDate))
                ' Comparing Guid values rather than strings makes brace and case differences
                ' irrelevant. For example, a token made from "{0A1B…}" still validates against
                ' "0a1b…".
                If New Guid(objCrypto.Decrypt(sno)) = New Guid(sessionId) Then bIsValid = True
            End Using
        Catch expDecrypt As Exception
            bIsValid = False
            Utility.RaiseErrorToEventLog(Utility.CPEventSource.Albezo, EventLogEntryType.Error, expDecrypt)
        End Try

        Return bIsValid

    End Function


    ''' <summary>
    ''' Sets LockWarningSent for the one session identified by session and login id.
    ''' IsLockWarningSent reads this flag so that the early lock warning is reported only once per
    ''' session.
    ''' </summary>
    Private Sub UpdateLockWarningSent(ByVal sUserId As String, ByVal sSessionId As String)
        Dim arrParams As New ArrayList
        Dim sSQL As String
        sSQL = "UPDATE Sessions SET LockWarningSent = 0x1 WHERE SessionId = @SessionId and LoginId = @LoginId"
        Try
            Using DBA As New DataAccess.DBAccess
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                DBA.ExecuteNonQuery(sSQL, arrParams, CommandType.Text, Nothing)
                arrParams.Clear()
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the LockWarningSent flag for the session. A missing row gives False, which counts as
    ''' "not yet warned" for a caller.
    ''' </summary>
    Private Function IsLockWarningSent(ByVal sUserId As String, ByVal sSessionId As String) As Boolean
        Dim arrParams As New ArrayList
        Dim sSQL As String
        Dim bScalarOut As Boolean = False

        sSQL = "SELECT LockWarningSent FROM Sessions WITH (NOLOCK) WHERE SessionId = @SessionId and LoginId = @LoginId"

        Try
            Using DBA As New DataAccess.DBAccess
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                Using oReader As IDataReader = DBA.ExecuteReader(sSQL, arrParams, CommandType.Text, CommandBehavior.CloseConnection)
                    ' Clearing the list after the reader is open does not affect the running
                    ' command, because the parameters have already been sent.
                    arrParams.Clear()
                    If oReader.Read Then
                        bScalarOut = oReader.GetBoolean(0)
                    End If
                End Using

            End Using
        Catch sqlexp As Exception
            Throw New Exception(sqlexp.Message, sqlexp.InnerException)
        End Try

        Return bScalarOut

    End Function

    ''' <summary>
    ''' Returns the whole minutes from the database server's current time to the LockDate in the
    ''' first LockSettings row, as text. For example, a server time of 10:00 and a LockDate of 10:45
    ''' give "45". The result is negative once the lock time has passed, and it is an empty string
    ''' when LockSettings has no row. Only SqlException is wrapped by the Catch; other exceptions
    ''' pass through unchanged.
    ''' </summary>
    Public Function TimeRemainingBeforeLock() As String
        Dim sDiff As String = String.Empty
        ' Reading GetDate() in the same query keeps both times on the database clock, so the web
        ' server's clock plays no part in the difference.
        Dim sql As String = "SELECT GetDate() 'ServerDate', LockDate FROM LockSettings WITH (NOLOCK) "

        Try
            Using dba As New Albezo.CommonServices.DataAccess.DBAccess
                Using oReader As IDataReader = dba.ExecuteReader(sql, Nothing, CommandType.Text, CommandBehavior.CloseConnection)
                    If oReader.Read Then
                        sDiff = DateDiff(DateInterval.Minute, oReader.GetDateTime(0), oReader.GetDateTime(1))
                    End If
                End Using
            End Using
        Catch sex As SqlClient.SqlException
            Throw New Exception(sex.Message, sex)
        End Try

        Return sDiff

    End Function

    ''' <summary>
    ''' Returns True when a lock warning should be raised for this session. That needs the lock
    ''' enabled and not immediate, the server time still before LockDate, warnings enabled, and the
    ''' server time past LockDate minus WarningThreshold minutes. Example with LockDate 12:00 and
    ''' threshold 30: at 11:20 the result is False. At 11:40 the first call returns True and sets
    ''' the flag, so later calls return False. From 11:55 onward every call returns True again.
    ''' </summary>
    Public Function IsAlbezoLocked(ByVal sUserId As String, ByVal sSessionId As String) As Boolean
        Dim bIsLocked As Boolean = False
        Dim dtLock, dtNow As DateTime
        Dim iWarnTimeThresHold As Integer
        Dim sql As String = "SELECT LockCP, LockImmediately, EnableWarnings, GetDate() 'ServerDate', LockDate, WarningThreshold FROM LockSettings WITH (NOLOCK) "
        Try
            Using dba As New DataAccess.DBAccess
                Using oReader As IDataReader = dba.ExecuteReader(sql, Nothing, CommandType.Text, CommandBehavior.CloseConnection)
                    If oReader.Read Then
                        ' A NULL LockDate leaves dtLock at DateTime's default minimum value. Then
                        ' dtNow < dtLock is False, so no warning is ever raised.
                        If IsDate(oReader.GetValue(4)) Then
                            dtLock = oReader.GetDateTime(4)
                        End If
                        dtNow = oReader.GetDateTime(3)
                        ' The threshold is negated so that DateAdd moves backwards from LockDate
                        ' to the start of the warning window.
                        iWarnTimeThresHold = CInt(oReader.GetValue(5)) * -1
                        If oReader.GetBoolean(0) Then 'Lock CP is turn ON
                            If (oReader.GetBoolean(1) = False And dtNow < dtLock) AndAlso (oReader.GetBoolean(2) And DateAdd(DateInterval.Minute, iWarnTimeThresHold, dtLock) < dtNow) Then
                                ' In the final five minutes before the lock, the once-per-session
                                ' rule is set aside and every call warns. The flag is still set,
                                ' so the state stays consistent if the lock time is moved later.
                                If (DateAdd(DateInterval.Minute, -5, dtLock) < dtNow) Then
                                    UpdateLockWarningSent(sUserId, sSessionId)
                                    bIsLocked = True
                                Else
                                    ' Before the last five minutes, only the first call in a
                                    ' session warns, and it sets the flag so that later calls
                                    ' return False.
                                    If IsLockWarningSent(sUserId, sSessionId) = False Then
                                        UpdateLockWarningSent(sUserId, sSessionId)
                                        bIsLocked = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End Using
            End Using
        Catch sex As SqlClient.SqlException
            Throw New Exception(sex.Message, sex)
        End Try
        Return bIsLocked
    End Function

    ''' <summary>
    ''' Refreshes KeepAlive to the database time for the matching session and returns True only if a
    ''' row changed. Thus False means no such session. The argument checks sit inside the Try, but
    ''' only SqlException is caught, so ArgumentNullException reaches the caller as is. Values go to
    ''' the query untrimmed.
    ''' </summary>
    Public Function UpdateSession(ByVal sApplication As String, ByVal sUserId As String, ByVal sLoginType As String, ByVal sSessionId As String) As Boolean
        Dim arrParams As New ArrayList
        Dim Success As Boolean = False
        Dim sSQL As New System.Text.StringBuilder(173)
        sSQL.Append(" UPDATE	[Sessions] ")
        sSQL.Append(" SET		KeepAlive = GetDate() ")
        sSQL.Append(" WHERE	SessionId = @SessionId ")
        sSQL.Append("		    AND LoginType = @LoginType ")
        sSQL.Append("		    AND LoginId = @LoginId  ")
        sSQL.Append("		    AND [Application] = @Application ")

        Try
            If sSessionId.Trim.Length = 0 Then
                Throw New ArgumentNullException("sSessionId", "Value cannot be null")
            Else
                If sUserId.Trim.Length = 0 Then
                    Throw New ArgumentNullException("sUserId", "Value cannot be null")
                Else
                    If sApplication.Trim.Length = 0 Then
                        Throw New ArgumentNullException("sApplication", "Value cannot be null")
                    Else
                        If sLoginType.Trim.Length = 0 Then
                            Throw New ArgumentNullException("sLoginType", "Value cannot be null")
                        End If
                    End If
                End If
            End If
            Using DBA As New DataAccess.DBAccess
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, sApplication))

                If DBA.ExecuteNonQuery(sSQL.ToString, arrParams, CommandType.Text, Nothing) > 0 Then
                    Success = True
                End If
                arrParams.Clear()
            End Using

        Catch sqlex As SqlClient.SqlException
            Throw New Exception(sqlex.Message, sqlex)
        End Try
        Return Success
    End Function

    ''' <summary>
    ''' Returns True when the session's KeepAlive is more than 300 seconds old, and also when no
    ''' matching row exists, because bIsValid starts as True. For example, KeepAlive at 10:00:00
    ''' checked at 10:05:01 gives 301 seconds, so the session is expired. Checked at 10:05:00 it
    ''' gives exactly 300, so it is not. UpdateSession and UpdateSessionAsync are the calls that
    ''' push KeepAlive forward.
    ''' </summary>
    Public Function IsExpiredSession(ByVal sApplication As String, ByVal sUserId As String, ByVal sLoginType As String, ByVal sSessionId As String) As Boolean
        'validate arguement null
        If sSessionId.Trim.Length = 0 Then
            Throw New ArgumentNullException("sSessionId", "Value cannot be null")
        Else
            If sUserId.Trim.Length = 0 Then
                Throw New ArgumentNullException("sUserId", "Value cannot be null")
            Else
                If sApplication.Trim.Length = 0 Then
                    Throw New ArgumentNullException("sApplication", "Value cannot be null")
                Else
                    If sLoginType.Trim.Length = 0 Then
                        Throw New ArgumentNullException("sLoginType", "Value cannot be null")
                    End If
                End If
            End If
        End If

        Dim arrParams As New ArrayList
        Dim bIsValid As Boolean = True
        Dim sSQL As New System.Text.StringBuilder(182)
        sSQL.Append(" SELECT	KeepAlive ")
        sSQL.Append(" FROM	[Sessions]  WITH (NOLOCK) ")
        sSQL.Append(" WHERE	SessionId = @SessionId ")
        sSQL.Append(" 		AND LoginId = @LoginId ")
        sSQL.Append(" 		AND LoginType = @LoginType ")
        sSQL.Append(" 		AND [Application] = @Application ")

        Try
            Using DBA As New DataAccess.DBAccess
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                ' The login type is trimmed and upper-cased before the lookup, matching the
                ' upper-cased value that CreateSessionKey writes when it inserts a row.
                arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, UCase(Trim(sLoginType))))
                arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, Trim(sApplication)))
                Using dtTime As IDataReader = DBA.ExecuteReader(sSQL.ToString, arrParams, CommandType.Text, CommandBehavior.CloseConnection)
                    If dtTime.Read() Then
                        ' KeepAlive is written by the database's GETDATE(), but it is compared
                        ' here against this machine's Now, so the two clocks are mixed in this
                        ' check.
                        bIsValid = (DateDiff(DateInterval.Second, dtTime.GetDateTime(0), Now) > 300)

                    End If
                End Using

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
        Return bIsValid
    End Function

    ''' <summary>
    ''' Gives the caller a session id for the user, login type and application, returned through
    ''' sSessionId. If any matching row exists, its id is reused and the method returns True.
    ''' Otherwise a new GUID is inserted with LoginDate and KeepAlive set to the database time, and
    ''' the method returns False. The lookup sends the arguments untrimmed, while the insert trims
    ''' them and upper-cases the login type and user id.
    ''' </summary>
    Public Function CreateSessionKey(ByVal browserCapabilities As HttpBrowserCapabilities, ByVal sApplication As String, ByVal sUserId As String, ByVal sLoginType As String, ByRef sSessionId As String, Optional UserAgent As String = "") As Boolean
        Dim arrParams As New ArrayList
        Dim vSessionId As Object = Nothing
        Dim bIsSessionFound As Boolean = False
        'this is the select statement
        Dim sSQL As New System.Text.StringBuilder(200)
        Dim sSQLInsert As New System.Text.StringBuilder(208)
        sSQL.Append(" SELECT	SessionId ")
        sSQL.Append(" FROM	    [Sessions] WITH (NOLOCK) ")
        sSQL.Append(" WHERE    LoginId = @LoginId ")
        sSQL.Append("		    AND LoginType = @LoginType ")
        sSQL.Append("		    AND [Application] = @Application")

        sSQLInsert.AppendLine("DECLARE @TokenExpiration DATETIME2")
        sSQLInsert.AppendLine("DECLARE @AccessTokenTTL INT")
        ' The TTL is read inside the same batch as the insert, so the expiry is based on the
        ' setting as it stands when the row is written.
        sSQLInsert.AppendLine("SELECT @AccessTokenTTL = AccessTokenTTL FROM ServerSettings WITH (NOLOCK)")

        ' Only application "M" gets a token expiry, AccessTokenTTL seconds after the current UTC
        ' time; for example, a TTL of 3600 means one hour after the insert. For every other
        ' application @TokenExpiration is never set and stays NULL, so the row is stored with a
        ' NULL TokenExpiration.
        If (sApplication = "M") Then
            sSQLInsert.AppendLine("SET @TokenExpiration = DATEADD(second,@AccessTokenTTL,GETUTCDATE()) ")
        End If
        sSQLInsert.Append("INSERT INTO [Sessions] (")
        sSQLInsert.Append("	SessionId ")
        sSQLInsert.Append("	, LoginId ")
        sSQLInsert.Append("	, LoginType ")
        sSQLInsert.Append("	, LoginDate ")
        sSQLInsert.Append("	, KeepAlive ")
        sSQLInsert.Append("	, [Application] ")
        sSQLInsert.Append("	, TokenExpiration ")
        sSQLInsert.Append(" ) ")
        sSQLInsert.Append(" VALUES ( ")
        sSQLInsert.Append("	@SessionId ")
        sSQLInsert.Append("	, @LoginId ")
        sSQLInsert.Append("	, @LoginType ")
        sSQLInsert.Append("	, GETDATE() ")
        sSQLInsert.Append("	, GETDATE() ")
        sSQLInsert.Append("	, @Application ")
        sSQLInsert.Append("	, @TokenExpiration ")
        sSQLInsert.Append(" ) ")

        Try
            'validate arguement null 
            If sApplication.Trim.Length = 0 Then
                Throw New ArgumentNullException("sApplicationId", "Value cannot be null")
            Else
                If sUserId.Trim.Length = 0 Then
                    Throw New ArgumentNullException("sUserId", "Value cannot be null")
                Else
                    If sLoginType.Trim.Length = 0 Then
                        Throw New ArgumentNullException("sLoginType", "Value cannot be null")
                    End If
                End If
            End If

            Using DBA As New DataAccess.DBAccess
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType))
                arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, sApplication))

                ' ExecuteScalar returns the first column of the first row, so if several sessions
                ' match, only one of them is reused.
                vSessionId = DBA.ExecuteScalar(sSQL.ToString, arrParams, CommandType.Text, Nothing)

                arrParams.Clear()
                If Not (vSessionId Is Nothing) Then
                    ' A reused id is returned in brace format in upper case, for example
                    ' "{0A1B2C3D-…}", whatever format the database gave.
                    sSessionId = Guid.Parse(vSessionId.ToString).ToString("B").ToUpper
                    bIsSessionFound = True
                Else
                    sSessionId = Utility.FormatGuid(Guid.NewGuid.ToString.ToUpper, False)
                    arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                    arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId.Trim.ToUpper)))
                    arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType.Trim.ToUpper))
                    arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, sApplication.Trim))
                    DBA.ExecuteNonQuery(sSQLInsert.ToString, arrParams, CommandType.Text, Nothing)

                    'update the session info with browser and tablet
                    If sApplication.Trim().ToUpperInvariant() <> "Q" AndAlso browserCapabilities IsNot Nothing Then
                        Dim oBrowserSupport As New BrowserSupport(browserCapabilities, UserAgent)
                        oBrowserSupport.UpdateBrowserLevel(sSessionId.ToUpper())
                    End If
                End If

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
        Return bIsSessionFound
    End Function
    ''' <summary>
    ''' Loads one session row by id and returns Nothing when none exists; Guid.Empty is rejected
    ''' before any query runs. Only TokenExpiration is checked for NULL. The other columns are read
    ''' directly, and LoginType, Application and BrowserCode keep only their first character, so an
    ''' empty string in any of them makes Chars(0) throw, which is then wrapped.
    ''' </summary>
    Public Function GetSessionInfo(ByVal sessionId As Guid) As SessionInfo
        If sessionId = Guid.Empty Then Throw New ArgumentOutOfRangeException("sessionId")

        Dim oSessionInfo As SessionInfo = Nothing
        Try
            Dim sSQL As String = "SELECT SessionId, LoginId, TokenExpiration, LoginDate, LoginType, [Application], BrowserCode, Browser, Tablet " & _
                                 "FROM Sessions WITH (NOLOCK) " & _
                                 "WHERE SessionId = @SessionId"
            Using dba As New DataAccess.DBAccess
                Dim arrParams As New ArrayList
                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, sessionId))

                Using dr As IDataReader = dba.ExecuteReader(sSQL, arrParams, CommandType.Text, CommandBehavior.CloseConnection)
                    If dr.Read Then
                        oSessionInfo = New SessionInfo() With {
                            .SessionId = dr.GetGuid(0),
                            .ResourceId = dr.GetGuid(1),
                            .TokenExpiration = If(dr.IsDBNull(2), New DateTime?(), dr.GetDateTime(2)),
                            .LoginDate = dr.GetDateTime(3),
                            .LoginType = dr.GetString(4).Chars(0),
                            .ApplicationType = dr.GetString(5).Chars(0),
                            .BrowserCode = dr.GetString(6).Chars(0),
                            .Browser = dr.GetString(7),
                            .Tablet = dr.GetBoolean(8)
                        }
                    End If
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

        Return oSessionInfo
    End Function

    Public Function LogOut(ByVal sSessionId As String, ByVal sApplication As String, ByVal sLoginType As String, ByVal sUserId As String) As Boolean

        Using DBAcess As New DataAccess.DBAccess()

            Try
                ' DATEDIFF(minute, …) counts minute boundaries crossed. For example, a LoginDate
                ' of 09:00 with logout at 10:30 stores 90, and 09:00:59 to 09:01:00 already counts
                ' as 1. SET NOCOUNT ON suppresses the row-count messages from the inner
                ' statements.
                Dim sUpdateSQL As String = "SET NOCOUNT ON;" & vbCrLf &
                                           "DECLARE @LoginDate DATETIME;" & vbCrLf &
                                           "DECLARE @BrowserCode CHAR;" & vbCrLf &
                                           "DECLARE @Browser VARCHAR(70);" & vbCrLf & vbCrLf &
                                           "SELECT @LoginDate = LoginDate," & vbCrLf &
                                           "       @BrowserCOde = BrowserCode," & vbCrLf &
                                           "       @Browser = Browser" & vbCrLf &
                                           "FROM [Sessions] WITH(NOLOCK)" & vbCrLf &
                                           "WHERE SessionId = @SessionId" & vbCrLf &
                                           "      AND LoginId = @LoginId" & vbCrLf &
                                           "      AND LoginType = @LoginType" & vbCrLf &
                                           "      AND [Application] = @Application;" & vbCrLf & vbCrLf &
                                           "IF @LoginDate IS NOT NULL" & vbCrLf &
                                           "    BEGIN" & vbCrLf &
                                           "        DELETE FROM [Sessions]" & vbCrLf &
                                           "        WHERE SessionId = @SessionId" & vbCrLf &
                                           "              AND LoginId = @LoginId" & vbCrLf &
                                           "              AND LoginType = @LoginType" & vbCrLf &
                                           "              AND [Application] = @Application;" & vbCrLf &
                                           "        INSERT INTO SessionHistory" & vbCrLf &
                                           "        (LoginId," & vbCrLf &
                                           "         LoginType," & vbCrLf &
                                           "         LoginDate," & vbCrLf &
                                           "         Duration," & vbCrLf &
                                           "         [Application]," & vbCrLf &
                                           "         SessionHistoryId," & vbCrLf &
                                           "         BrowserCode," & vbCrLf &
                                           "         Browser" & vbCrLf &
                                           "        )" & vbCrLf &
                                           "        VALUES" & vbCrLf &
                                           "        (@LoginId," & vbCrLf &
                                           "         @LoginType," & vbCrLf &
                                           "         @LoginDate," & vbCrLf &
                                           "         DATEDIFF(minute, @LoginDate, GETDATE())," & vbCrLf &
                                           "         @Application," & vbCrLf &
                                           "         NEWID()," & vbCrLf &
                                           "         @BrowserCode," & vbCrLf &
                                           "         @Browser" & vbCrLf &
                                           "        );" & vbCrLf &
                                           "END;" & vbCrLf & vbCrLf &
                                           "SET NOCOUNT OFF;"

                Dim arrParams As ArrayList = New ArrayList()

                arrParams.Add(New DataAccess.CPDBParameter("@SessionId", DbType.Guid, New Guid(sSessionId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.Guid, New Guid(sUserId)))
                arrParams.Add(New DataAccess.CPDBParameter("@LoginType", DbType.String, sLoginType))
                arrParams.Add(New DataAccess.CPDBParameter("@Application", DbType.String, sApplication))

                DBAcess.ExecuteNonQuery(sUpdateSQL, arrParams, CommandType.Text, Nothing)

                Return True

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Checks a password against the policy row for the user. It gathers localized messages,
    ''' separated by CRLF, in sReturnMessage and sets iReturn to 40 when any rule fails, leaving it
    ''' at 0 otherwise. Both return paths give False, so callers read the outcome from iReturn and
    ''' sReturnMessage. Rules are checked one after another and every failing rule adds its message,
    ''' so one call can report several problems.
    ''' </summary>
    Public Function checkPasswordVerificationAtLogin(ByVal sLoginType As String, ByVal UserId As String, ByVal LoginPassword As String, ByRef iReturn As Integer, ByRef sReturnMessage As String, Optional ByVal sLangId As String = "", Optional ByVal sCodeId As String = "") As Boolean

        Dim sSQL, sSQL2 As String
        Dim sTempMessage As String
        Dim rdr As IDataReader = Nothing

        Dim Params As ArrayList = New ArrayList
        Dim DBA As DataAccess.DBAccess = Nothing

        DBA = New DataAccess.DBAccess
        iReturn = 0
        sSQL = ""
        sSQL2 = ""
        sTempMessage = ""
        rdr = Nothing
        Dim chnewline As String = vbCrLf

        Dim sMsg As String = ""
        Dim i As Integer

        Dim dParams(0) As Object

        If LoginPassword = "ZzZzZzZzZzZzZzZz" Then
            sReturnMessage = sTempMessage
            Return False
        Else

            sMsg = String.Empty
            Dim iAttempt As Integer = 0
            Dim iPassword As Integer = 0
            Dim iPassword2 As Integer = 0
            Dim iPwdLen As Integer = 0
            Dim iPrevPass As Integer = 0
            Dim iPwdExpiry As Integer = 0
            Dim nMinTimeBtwPwd As Integer = 0
            Dim iPasswordMinLen As Integer = 0
            Dim iMaxCharRow As Integer = 0
            Dim iMaxCharComPrev As Integer = 0
            Dim nMinNonAlpha As Integer = 0
            Dim nMinAlpha As Integer = 0
            Dim nMinSpChar As Integer = 0
            Dim nMinUCase As Integer = 0

            Dim ibResetPwd As Boolean = False
            Dim ibNonNumericFirst As Boolean = False
            Dim ibNonNumericLast As Boolean = False
            Dim iPossPwdFirstLastName As Boolean = True
            Dim ibForcePasswordChange As Boolean = False
            Dim sFirstName As String = String.Empty
            Dim sLastName As String = String.Empty
            Dim dtPwdDateSet As DateTime
            Dim iLoginAtemptAllowed As Integer = 0
            Dim sLegacyPwdTemplate As String = String.Empty

            ' Column positions matter: the reads below use ordinals 0 to 20 in this select order.
            ' Ordinals 9 and 10 are read out of sequence, but each still goes to the field
            ' matching its column.
            sSQL = "SELECT LoginAttemptsAllowed,PasswordExpiry,PwdLength,PasswordMin,PreviousPwds,MinTimeBetweenPasswords, MaxCharRow,MaxCharComparedPrev,MinUCase,MinAlpha,MinNonAlpha,NonNumreicFirst, NonNumreicLast,PossPwdFirstLastName,ForcePwdChange,r.firstname,r.lastname,r.passwordSet,MinSpChar,isnull(r.webpassword,''),r.ResetPwd "
            sSQL += " From passwordSettings WITH (NOLOCK) inner join Resources R on r.ResourceId = ?"
            Params.Add(New DataAccess.CPDBParameter("@UserId", DbType.Guid, New Guid(UserId)))

            rdr = DBA.ExecuteReader(sSQL, Params, CommandType.Text, CommandBehavior.CloseConnection)

            ' With no policy row, every limit stays 0 or False. The name check stays enabled, but
            ' the names are empty, so it cannot fire. Most rules are then skipped, and only the
            ' 50-character cap and the space or pipe check still apply.
            If rdr.Read() Then

                iLoginAtemptAllowed = CInt(rdr.GetValue(0))
                iPwdExpiry = CInt(rdr.GetValue(1))
                iPwdLen = CInt(rdr.GetValue(2))
                iPasswordMinLen = CInt(rdr.GetValue(3))
                iPrevPass = CInt(rdr.GetValue(4))
                nMinTimeBtwPwd = CInt(rdr.GetValue(5))
                iMaxCharRow = CInt(rdr.GetValue(6))
                iMaxCharComPrev = CInt(rdr.GetValue(7))
                nMinUCase = CInt(rdr.GetValue(8))
                nMinNonAlpha = CInt(rdr.GetValue(10))
                nMinAlpha = CInt(rdr.GetValue(9))
                ibNonNumericFirst = CBool(rdr.GetValue(11))
                ibNonNumericLast = CBool(rdr.GetValue(12))
                iPossPwdFirstLastName = CBool(rdr.GetValue(13))
                ibForcePasswordChange = CBool(rdr.GetValue(14))
                sFirstName = CStr(rdr.GetValue(15))
                sLastName = CStr(rdr.GetValue(16))
                dtPwdDateSet = CDate(CStr(rdr.GetValue(17)))
                nMinSpChar = CInt(rdr.GetValue(18))
                sLegacyPwdTemplate = CStr(rdr.GetValue(19))
                ibResetPwd = CBool(rdr.GetValue(20))
                Dim objCrypto As Crypto = New Crypto
                objCrypto.GenerateKey(UserId)

            End If
            If iPasswordMinLen > 0 Then
                If LoginPassword.Length() < iPasswordMinLen Then
                    sTempMessage = (GetDString(sLangId, sCodeId, "43392", New String() {CStr(iPasswordMinLen - 1)})) + chnewline
                    iReturn = 40
                End If
            End If
            If iPwdLen > 0 Then
                If LoginPassword.Length() > iPwdLen Then
                    sTempMessage += GetDString(sLangId, sCodeId, "43393", New String() {CStr(iPwdLen)}) + chnewline
                    iReturn = 40
                End If
            End If
            ' A hard cap of 50 characters applies whatever the policy says. It reuses the
            ' maximum-length message with "50" as its value.
            If LoginPassword.Length > 50 Then
                sTempMessage += GetDString(sLangId, sCodeId, "43393", New String() {"50"}) + chnewline
                iReturn = 40
            End If

            Dim iNumericCount As Integer = 0
            Dim iUppercaseCount As Integer = 0
            Dim i3 As Integer = 0
            Dim iLowercaseCount As Integer = 0
            Dim iSpecialCharCount As Integer = 0
            ' Characters in this list count as special characters. A few characters appear twice,
            ' which does not change any count, because InStr only tests whether the character is
            ' present.
            Dim sSpecialChars As String = "`~!@#$%^&*()_-+=\}]{[;:'?/>.<,/*-+"
            Dim dChar As Char = Nothing
            Dim dInt As Double
            ' One pass counts four groups. Example: "Abc12!" gives 1 special, 2 digits, 1
            ' upper-case and 2 lower-case characters. Digits are only ASCII 48 to 57, while upper
            ' and lower case follow Char's Unicode categories.
            For i3 = 0 To LoginPassword.Length - 1
                If InStr(1, sSpecialChars, LoginPassword.Substring(i3, 1), CompareMethod.Binary) > 0 Then
                    iSpecialCharCount += 1
                End If
                dChar = LoginPassword.Substring(i3, 1)
                Dim value As Integer
                value = Asc(LoginPassword.Substring(i3, 1))
                If (value >= 48 AndAlso value <= 57) Then
                    iNumericCount += 1
                End If
                If Char.IsUpper(dChar) Then
                    iUppercaseCount += 1
                End If
                If Char.IsLower(dChar) Then
                    iLowercaseCount += 1
                End If

            Next i3
            If nMinSpChar > 0 AndAlso iSpecialCharCount < nMinSpChar Then
                sTempMessage += GetDString(sLangId, sCodeId, "43394", New String() {CStr(nMinSpChar)}) + chnewline
                iReturn = 40
            End If
            If nMinUCase > 0 AndAlso nMinUCase > iUppercaseCount Then
                sTempMessage += GetDString(sLangId, sCodeId, "43395", New String() {CStr(nMinUCase)}) + chnewline
                iReturn = 40
            End If
            ' The "non-alpha" minimum is compared with the digit count only, so special characters
            ' do not help meet it.
            If nMinNonAlpha > 0 AndAlso nMinNonAlpha > iNumericCount Then
                sTempMessage += GetDString(sLangId, sCodeId, "43396", New String() {CStr(nMinNonAlpha)}) + chnewline
                iReturn = 40
            End If
            ' The "alpha" minimum is compared with the lower-case count only, so upper-case
            ' letters do not help meet it.
            If nMinAlpha > 0 AndAlso nMinAlpha > iLowercaseCount Then
                sTempMessage += GetDString(sLangId, sCodeId, "43397", New String() {CStr(nMinAlpha)}) + chnewline
                iReturn = 40
            End If
            ' The name check is case-insensitive and ignores blank names. For example, a first
            ' name "Ann" rejects "myANNpass1". The non-short-circuit And and Or still evaluate
            ' every part.
            If iPossPwdFirstLastName AndAlso ((sFirstName.Trim.Length > 0 And LoginPassword.ToUpper().Contains(sFirstName.ToUpper())) Or (sLastName.Trim.Length > 0 And LoginPassword.ToUpper().Contains(sLastName.ToUpper()))) Then
                sTempMessage += GetDString(sLangId, sCodeId, "43242", New String() {""}) + chnewline
                iReturn = 40
            End If
            If nMinTimeBtwPwd > 0 Then
                ' Enforces a minimum number of days between password changes, counted from
                ' PasswordSet. For example, with a one-day minimum, a password set at 14:00 cannot
                ' be changed again until 14:00 the next day.
                If dtPwdDateSet.AddDays(nMinTimeBtwPwd) > Now Then
                    sTempMessage += GetDString(sLangId, sCodeId, "43398", New String() {CStr(nMinTimeBtwPwd)}) + chnewline
                    iReturn = 40
                End If
            End If
            If ibNonNumericFirst Then
                ' Double.TryParse on a single character succeeds only for a digit, so "1abc" fails
                ' this rule and "abc1" passes it. The ibNonNumericLast check below tests the last
                ' character in the same way.
                If LoginPassword.Length > 0 AndAlso Double.TryParse(LoginPassword.Substring(0, 1), dInt) Then
                    sTempMessage += GetDString(sLangId, sCodeId, "43399", New String() {""}) + chnewline
                    iReturn = 40
                End If
            End If

            If ibNonNumericLast Then
                If LoginPassword.Length > 0 AndAlso Double.TryParse(LoginPassword.Substring(LoginPassword.Length - 1, 1), dInt) Then
                    sTempMessage += GetDString(sLangId, sCodeId, "43400", New String() {""}) + chnewline
                    iReturn = 40
                End If
            End If
            Dim sChkStr1 As String = ""
            Dim sChkStr2 As String = ""
            Dim i4 As Integer = 0
            ' Rejects runs of more than iMaxCharRow identical characters. Example with a limit of
            ' 2: for "aaab", the loop builds "aaa" at position 0 and finds it, so the rule fails,
            ' while "aabaa" has no run of three and passes. The guard skips the loop when the
            ' password is shorter than limit+1.
            If iMaxCharRow > 0 And (iMaxCharRow + 1 <= LoginPassword.Length) Then
                For i3 = 0 To LoginPassword.Length - 1
                    sChkStr2 = LoginPassword.Substring(i3, 1)
                    For i4 = 0 To iMaxCharRow
                        sChkStr1 &= sChkStr2
                    Next i4
                    If (iMaxCharRow + 1 <= (LoginPassword.Length - i3)) AndAlso LoginPassword.Substring(i3, (iMaxCharRow + 1)) = sChkStr1 Then
                        sTempMessage += GetDString(sLangId, sCodeId, "43401", New String() {CStr(iMaxCharRow)}) + chnewline
                        iReturn = 40
                        Exit For
                    Else
                        sChkStr1 = ""
                        sChkStr2 = ""
                    End If
                Next i3

            End If
            ' History check: the candidate is encrypted with a key derived from the user id, then
            ' compared with the last N+1 stored passwords, newest first. The lone Read before the
            ' loop skips the newest row, so rows 2 to N+1 are compared. A match sets iReturn only;
            ' no message text is added here.
            If iPrevPass > 0 Then
                Dim crypt As New Crypto
                crypt.GenerateKey(UserId)
                Dim originalpwd As String = crypt.Encrypt(LoginPassword)
                Dim prev As Integer = iPrevPass + 1
                Dim prevCntStr As String
                prevCntStr = CStr(prev)

                sSQL = "SELECT TOP " + prevCntStr + " webpassword FROM PrevPassword"
                sSQL += " WHERE name = ? ORDER BY createdon DESC"
                rdr.Close()

                rdr = DBA.ExecuteReader(sSQL, Params, CommandType.Text, CommandBehavior.CloseConnection)
                rdr.Read()
                While rdr.Read()
                    If CStr(rdr.GetValue(0)) = originalpwd Then
                        iReturn = 40
                    End If
                End While
                rdr.Close()


            End If
            Dim sChkStr3 As String = ""
            Dim sChkStr4 As String = ""
            Dim i5 As Integer = 0
            ' InStr returns positions, and the Or combines them as integers, so any non-zero
            ' result, meaning a space or a pipe anywhere, makes the condition True.
            If InStr(LoginPassword, " ", CompareMethod.Binary) Or InStr(LoginPassword, "|", CompareMethod.Binary) Then
                sTempMessage += GetDString(sLangId, sCodeId, "43402", New String() {""}) + chnewline
                iReturn = 40
            End If

            ' For login types other than "USER", a policy that forces a change combined with a
            ' reset flag on the user fails the check. Only a single space is appended to the
            ' message in this case.
            If Not (sLoginType = "USER") And ibForcePasswordChange And ibResetPwd Then
                sTempMessage += " "
                iReturn = 40


            End If

            ' The reader and DBAccess are disposed by hand here, because this method does not use
            ' Using blocks.
            If rdr IsNot Nothing Then rdr.Dispose()
            If DBA IsNot Nothing Then DBA.Dispose()
            sReturnMessage = sTempMessage
            Return False
        End If

    End Function

    ''' <summary>
    ''' Change-password check: it compares old, new and confirmation values, then applies the same
    ''' policy rules as the login check plus an overlap rule against the old password. The untyped
    ''' return is False when a basic check fails and True once the full rule set has run, so the
    ''' pass or fail outcome is in iReturn, with messages in sMessage. iReturn holds the code of the
    ''' last failing rule.
    ''' </summary>
    Public Function checkPasswordVerification(ByVal sLoginType As Object, ByVal UserId As String, ByVal OldPassword As String, ByVal LoginPassword As String, ByVal LoginPassword2 As String, ByRef iReturn As Integer, Optional ByRef sMessage As String = "", Optional ByVal sLangId As String = "", Optional ByVal sCodeId As String = "")
        Dim sSQL, sSQL2 As String
        Dim sTempMessage As String
        Dim rdr As IDataReader = Nothing

        Dim Params As ArrayList = New ArrayList
        Dim DBA As DataAccess.DBAccess = Nothing
        DBA = New DataAccess.DBAccess

        iReturn = 0
        sSQL = ""
        sSQL2 = ""
        sTempMessage = ""
        rdr = Nothing
        Dim sMsg As String
        Dim chNewline = ""
        sMsg = String.Empty
        Dim iAttempt, iPassword, iPassword2, iPwdLen, iPrevPass, iPwdExpiry As Integer
        Dim iPasswordMinLen As Integer
        Dim iMaxCharRow As Integer
        Dim iMaxCharComPrev As Integer
        Dim nMinNonAlpha As Integer = 0
        Dim nMinAlpha As Integer
        Dim nMinSpChar As Integer = 0
        Dim nMinUCase As Integer
        Dim sCurrentPwd As String = String.Empty

        sSQL = "SELECT LoginAttemptsAllowed,PasswordExpiry,PwdLength,PasswordMin,PreviousPwds,MinTimeBetweenPasswords, MaxCharRow,MaxCharComparedPrev,MinUCase,MinAlpha,MinNonAlpha,NonNumreicFirst, NonNumreicLast,PossPwdFirstLastName,ForcePwdChange,r.firstname,r.lastname,r.passwordSet,MinSpChar,isnull(r.webpassword,'') as webpassword,r.ResetPwd "
        sSQL += "From passwordSettings WITH (NOLOCK) inner join Resources R on r.ResourceId = ?"
        Params.Add(New DataAccess.CPDBParameter("@UserId", DbType.Guid, New Guid(UserId)))
        rdr = DBA.ExecuteReader(sSQL, Params, CommandType.Text, CommandBehavior.CloseConnection)
        Dim nMinTimeBtwPwd As Integer
        Dim ibResetPwd As Boolean
        Dim ibNonNumericFirst As Boolean
        Dim ibNonNumericLast As Boolean
        Dim iPossPwdFirstLastName As Boolean
        Dim ibForcePasswordChange As Boolean
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim dtPwdDateSet As DateTime
        Dim iLoginAtemptAllowed As Integer = 0
        Dim blnLoginAtemptEnalbed As Boolean = False
        Dim sLegacyPwdTemplate As String = String.Empty
        Dim sTmpCurrentPwd As String = String.Empty

        If rdr.Read() Then
            iLoginAtemptAllowed = CInt(rdr.GetValue(0))
            iPwdExpiry = CInt(rdr.GetValue(1))
            iPwdLen = CInt(rdr.GetValue(2))
            iPasswordMinLen = CInt(rdr.GetValue(3))
            iPrevPass = CInt(rdr.GetValue(4))
            nMinTimeBtwPwd = CInt(rdr.GetValue(5))
            iMaxCharRow = CInt(rdr.GetValue(6))
            iMaxCharComPrev = CInt(rdr.GetValue(7))
            nMinUCase = CInt(rdr.GetValue(8))
            nMinNonAlpha = CInt(rdr.GetValue(10))
            nMinAlpha = CInt(rdr.GetValue(9))
            ibNonNumericFirst = CBool(rdr.GetValue(11))
            ibNonNumericLast = CBool(rdr.GetValue(12))
            iPossPwdFirstLastName = CBool(rdr.GetValue(13))
            ibForcePasswordChange = CBool(rdr.GetValue(14))
            sFirstName = CStr(rdr.GetValue(15))
            sLastName = CStr(rdr.GetValue(16))
            dtPwdDateSet = CDate(CStr(rdr.GetValue(17)))
            nMinSpChar = CInt(rdr.GetValue(18))
            sTmpCurrentPwd = CStr(rdr.GetValue(19))
            blnLoginAtemptEnalbed = CBool(rdr.GetValue(20))
            Dim oCrypt As New Crypto
            oCrypt.GenerateKey(UserId)
            ' The typed old password is encrypted with the user-id key and compared with the
            ' stored webpassword below. This relies on encryption giving the same output for the
            ' same text and key.
            sCurrentPwd = oCrypt.Encrypt(OldPassword)
        End If
        rdr.Close()

        ' Basic checks run in this order and stop at the first failure: a missing field, new and
        ' confirmation values that differ, a new password equal to the old one, and an old
        ' password that does not match the stored one. Any of these returns False before the
        ' policy rules are checked.
        If OldPassword.Length = 0 Or LoginPassword.Length = 0 Or LoginPassword2.Length = 0 Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43394", New String() {""})
            iReturn = 40
        ElseIf LoginPassword <> LoginPassword2 Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43389", New String() {""})
            iReturn = 40
        ElseIf OldPassword = LoginPassword And OldPassword = LoginPassword2 Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43390", New String() {""})
            iReturn = 40
        ElseIf sCurrentPwd <> sTmpCurrentPwd Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43391", New String() {""})
            iReturn = 40
        Else
            iReturn = 0
        End If

        If iReturn <> 0 Then
            sMessage = sTempMessage
            DBA.Dispose()
            Return False
        End If

        If iPasswordMinLen > 0 Then
            If LoginPassword.Length() < iPasswordMinLen Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43392", New String() {CStr(iPasswordMinLen - 1)})
                iReturn = 40
            End If
        End If
        If iPwdLen > 0 Then
            If LoginPassword.Length() > iPwdLen Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43393", New String() {CStr(iPwdLen)})
                ' An over-length password sets 21 instead of 40. Because later failures overwrite
                ' iReturn with 40, the caller only sees 21 when length is the last rule that
                ' fails.
                iReturn = 21
            End If
        End If

        Dim iNumericCount As Integer
        Dim iUppercaseCount As Integer
        Dim i3 As Integer
        Dim iLowercaseCount As Integer
        Dim iSpecialCharCount As Integer

        Dim sSpecialChars As String
        sSpecialChars = "`~!@#$%^&*()_-+=\}]{[;:'?/>.<,/*-+"
        Dim dChar As Char = Nothing
        Dim dInt As Double
        For i3 = 0 To LoginPassword.Length - 1
            If InStr(1, sSpecialChars, LoginPassword.Substring(i3, 1), CompareMethod.Binary) > 0 Then
                iSpecialCharCount += 1
            End If
            dChar = LoginPassword.Substring(i3, 1)
            Dim value As Integer
            value = Asc(LoginPassword.Substring(i3, 1))
            If (value >= 48 AndAlso value <= 57) Then
                iNumericCount += 1
            End If
            If Char.IsUpper(dChar) Then
                iUppercaseCount += 1
            End If
            If Char.IsLower(dChar) Then
                iLowercaseCount += 1
            End If

        Next i3

        If nMinSpChar > 0 Then
            If iSpecialCharCount < nMinSpChar Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43394", New String() {CStr(nMinSpChar)})
                iReturn = 40
            End If
        End If
        If nMinUCase > 0 Then
            If nMinUCase > iUppercaseCount Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43395", New String() {CStr(nMinUCase)})
                iReturn = 40
            End If
        End If
        If nMinNonAlpha > 0 Then
            If nMinNonAlpha > iNumericCount Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43396", New String() {CStr(nMinNonAlpha)})
                iReturn = 40
            End If
        End If
        If nMinAlpha > 0 Then
            If nMinAlpha > iLowercaseCount Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43397", New String() {CStr(nMinAlpha)})
                iReturn = 40
            End If
        End If
        If iPossPwdFirstLastName AndAlso ((sFirstName.Trim.Length > 0 AndAlso LoginPassword.ToUpper().Contains(sFirstName.ToUpper())) Or (sLastName.Trim.Length > 0 AndAlso LoginPassword.ToUpper().Contains(sLastName.ToUpper()))) Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43242", New String() {""})
            iReturn = 40
        End If
        If nMinTimeBtwPwd > 0 Then

            If dtPwdDateSet.AddDays(nMinTimeBtwPwd) > Now Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43398", New String() {CStr(nMinTimeBtwPwd)})
                iReturn = 40
            End If

        End If
        If ibNonNumericFirst Then
            Dim dInt1 As Double
            ' Substring(0, 1) is reached only when LoginPassword is non-empty, because an empty
            ' new password returned early above.
            If Double.TryParse(LoginPassword.Substring(0, 1), dInt1) Then
                iReturn = 40
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43399", New String() {""})
            End If
        End If
        If ibNonNumericLast Then
            Dim dInt1 As Double
            If Double.TryParse(LoginPassword.Substring(LoginPassword.Length - 1, 1), dInt1) Then
                sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43400", New String() {""})
                iReturn = 40
            End If
        End If
        Dim sChkStr1 As String = ""
        Dim sChkStr2 As String = ""
        Dim i4 As Integer = 0
        If iMaxCharRow > 0 And (iMaxCharRow + 1 <= LoginPassword.Length) Then
            For i3 = 0 To LoginPassword.Length - 1
                sChkStr2 = LoginPassword.Substring(i3, 1)
                For i4 = 0 To iMaxCharRow
                    sChkStr1 &= sChkStr2
                Next i4
                If (iMaxCharRow + 1 <= (LoginPassword.Length - i3)) AndAlso LoginPassword.Substring(i3, (iMaxCharRow + 1)) = sChkStr1 Then
                    sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43401", New String() {CStr(iMaxCharRow)})
                    iReturn = 40
                    Exit For
                Else
                    sChkStr1 = ""
                    sChkStr2 = ""
                End If
            Next i3

        End If
        If iPrevPass > 0 Then
            Dim cp As New Crypto
            cp.GenerateKey(UserId)
            ' The count is raised to N+1 for the TOP clause and lowered again after the query, so
            ' the message reports the configured number N.
            iPrevPass = iPrevPass + 1
            Dim originalpwd As String = cp.Encrypt(LoginPassword)


            sSQL = "select top " & CStr(iPrevPass) & " webpassword from PrevPassword"


            sSQL += " where name =  ? ORDER BY createdon DESC"


            rdr = DBA.ExecuteReader(sSQL, Params, CommandType.Text, CommandBehavior.CloseConnection)
            iPrevPass = iPrevPass - 1
            rdr.Read()
            'As for the old password we need not chk whether pwds are same
            While rdr.Read()
                If CStr(rdr.GetValue(0)) = originalpwd Then
                    sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43403", New String() {CStr(iPrevPass)})
                    iReturn = 40
                    Exit While
                End If
            End While
            rdr.Close()


        End If
        Dim sChkStr3 As String = ""
        Dim sChkStr4 As String = ""
        Dim i5 As Integer = 0
        ' Rejects a new password that contains any run of iMaxCharComPrev+1 consecutive characters
        ' from the old one. For example, with a limit of 3, old "abcdefg" and new "xxcdefyy" share
        ' "cdef", so the rule fails. The loop tries every window start from 0 up to
        ' OldPassword.Length minus the window size.
        If iMaxCharComPrev > 0 AndAlso (iMaxCharComPrev + 1 <= LoginPassword.Length And (iMaxCharComPrev + 1) <= OldPassword.Length) Then
            For i3 = 0 To OldPassword.Length - iMaxCharComPrev - 1
                sChkStr4 = OldPassword.Substring(i3, (iMaxCharComPrev + 1))

                ' String.IndexOf(String, Int32) compares using the current culture, not ordinally.
                If LoginPassword.IndexOf(sChkStr4, 0) > -1 Then
                    sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43404", New String() {CStr(iMaxCharComPrev)})
                    iReturn = 40
                    Exit For
                Else
                    sChkStr3 = ""
                    sChkStr4 = ""
                End If
            Next i3
        End If

        If InStr(LoginPassword, " ", CompareMethod.Binary) Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43402", New String() {""})
            iReturn = 40
        End If

        If InStr(LoginPassword, "|", CompareMethod.Binary) Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43402", New String() {""})
            iReturn = 40
        End If
        If LoginPassword.Length > 50 Then
            sTempMessage = sTempMessage + ControlChars.NewLine + GetDString(sLangId, sCodeId, "43393", New String() {"50"})
            iReturn = 40
        End If
        Params = Nothing
        sMessage = sTempMessage
        DBA.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Loads localized text from PageContent by language, code and content id, preferring
    ''' ContentITD when it is not NULL, and fills placeholder markers with the values given. If the
    ''' text holds either the sDString1 or the sDString2 marker, DString(0) and DString(1) replace
    ''' them and the remaining arguments go to the sStrToReplace marker; otherwise filling starts
    ''' with DString(0). Any error, including a non-numeric pageContentId failing CInt, returns an
    ''' empty string.
    ''' </summary>
    Private Function GetDString(ByVal LangId As String, ByVal CodeId As String, ByVal pageContentId As String, ByVal ParamArray DString() As String) As String

        Dim sReturn As String = String.Empty
        Try
            Dim i As Integer = 0
            Dim sDString1 As String = String.Empty
            Dim sDString2 As String = String.Empty
            Dim index As Integer = 0
            Dim sSelSQL As String = String.Empty
            Dim sStrToReplace As String = String.Empty

            'Frames the Sql string to fetch the sentence from database
            sSelSQL = "Select PageContentId, ISNULL(ContentITD, ContentShort) AS ContentShort from PageContent  WITH (NOLOCK) where Language = @Language and Code = @Code and PageContentId  = @PageContentId"
            Dim arrParams As New ArrayList
            arrParams.Add(New DataAccess.CPDBParameter("@Language", DbType.String, If(LangId, String.Empty)))
            arrParams.Add(New DataAccess.CPDBParameter("@Code", DbType.String, If(CodeId, String.Empty)))
            arrParams.Add(New DataAccess.CPDBParameter("@PageContentId", DbType.Int32, CInt(pageContentId)))
            Using dba As New Albezo.CommonServices.DataAccess.DBAccess
                Using oReader As IDataReader = dba.ExecuteReader(sSelSQL, arrParams, CommandType.Text, CommandBehavior.CloseConnection)
                    If oReader.Read Then
                        sReturn = CStr(oReader.GetValue(1))
                        sDString1 = "ÿxÿ"
                        sDString2 = "ÿyÿ"

                        If sReturn.IndexOf(sDString1) >= 0 Or sReturn.IndexOf(sDString2) >= 0 Then
                            If DString.Length > 0 Then
                                sReturn = sReturn.Replace(sDString1, DString(0))
                            End If
                            If DString.Length > 1 Then
                                sReturn = sReturn.Replace(sDString2, DString(1))
                            End If
                            index = 2
                        Else
                            index = 0
                        End If

                        ' Replace swaps every occurrence at once, so after the first pass no
                        ' markers remain. Only DString(index) is actually placed; the later
                        ' arguments find nothing to replace.
                        For i = index To DString.Length - 1
                            sStrToReplace = "ÿzÿ"
                            sReturn = sReturn.Replace(sStrToReplace, DString(i))
                        Next i
                    End If
                End Using
            End Using

        Catch ex As Exception
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the configured lock warning text. It gives an empty string when LockSettings has no
    ''' row or the message is NULL, and a fixed English fallback on any error.
    ''' </summary>
    Public Function GetWarningMessage() As String

        Dim sql As String = "SELECT ISNULL(WarningMessage, '') 'WarningMessage' FROM LockSettings  WITH (NOLOCK)"

        Dim sWarnMsg As String = String.Empty

        Try
            Using dba As New DataAccess.DBAccess
                Using oReader As IDataReader = dba.ExecuteReader(sql, Nothing, CommandType.Text, CommandBehavior.CloseConnection)
                    If oReader.Read Then
                        sWarnMsg = oReader.GetString(0)
                    End If
                End Using
            End Using
        Catch ex As Exception
            sWarnMsg = "Lock Albezo fails."
        End Try

        Return sWarnMsg

    End Function

    ''' <summary>
    ''' Decides whether a login may go ahead under the lock settings, returning a code. -1 means
    ''' LockSettings has no row, 1 means the login is blocked, 2 means a warning should be shown,
    ''' and 0 means no restriction applies. For example, with LockDate 18:00 and threshold 15, a
    ''' non-immediate lock gives 2 from 17:45 until 18:00 and then blocks users without the feature
    ''' from after 18:00. At exactly LockDate neither comparison holds, so the result is 0.
    ''' </summary>
    Public Function ValidateCPLock(ByRef sRid As String, Optional ByVal fromMobile As Boolean = False) As Integer

        ' A NULL LockDate becomes the database's current time, so a non-immediate lock with no
        ' date takes effect as soon as the database time is reached.
        Dim sql As String = "SELECT LockCP, LockImmediately, ISNULL(LockDate, GETDATE()) 'LockDate', EnableAdminAccess, EnableWarnings, WarningThreshold FROM LockSettings  WITH (NOLOCK)"
        Dim bHasPermission As Boolean = False

        Try
            bHasPermission = CPFeatures.CheckFeature(sRid, "SMA")

            Using dba As New DataAccess.DBAccess
                Using oReader As IDataReader = dba.ExecuteReader(sql, Nothing, CommandType.Text, CommandBehavior.CloseConnection)
                    If oReader.Read Then
                        'Logic to block from login becomes
                        'bLockCP = TRUE AND 
                        '{bLockImmediately is TRUE OR bLockImmediately is False but current datetime > lock datetime}
                        'AND {if user is not admin}
                        'Then show error 
                        'Admin Logic
                        '{if user is admin then bEnableAdmin is TRUE OR bEnableAdmin is FALSE but current datetime < lock datetime}
                        'Admin can Login, If warning is enable AND current date is greater than warning date or current date is lower than warning date but is within the warning threshold then show warning 
                        Dim bLock As Boolean = oReader.GetBoolean(0)
                        Dim bLockImmediately As Boolean = oReader.GetBoolean(1)
                        Dim dtLock As DateTime = oReader.GetDateTime(2)
                        Dim bEnableAdminAccess As Boolean = oReader.GetBoolean(3)
                        Dim bEnableWarnings As Boolean = oReader.GetBoolean(4)
                        Dim iWarnTimeThresHold As Short = CShort(oReader.GetValue(5)) * -1

                        If bLock Then 'Lock CP is turn ON
                            ' Not binds tighter than And, and And tighter than Or, so this reads
                            ' as: immediate lock, or (not immediate and past LockDate).
                            If (bLockImmediately Or Not bLockImmediately And Now > dtLock) Then
                                If fromMobile Then
                                    ' From mobile, a user passes only when admin access is enabled
                                    ' and the user has the feature. From other clients, the
                                    ' feature alone lets the user through.
                                    If Not bEnableAdminAccess Or Not bHasPermission Then
                                        'if not admin user
                                        Return 1
                                    End If
                                Else
                                    If Not bHasPermission Then Return 1
                                End If
                            ElseIf Not bLockImmediately And Now < dtLock Then
                                If (bEnableWarnings And DateAdd(DateInterval.Minute, iWarnTimeThresHold, dtLock) < Now) Then
                                    Return 2
                                ElseIf bEnableWarnings And Now >= dtLock Then
                                    Return 3
                                End If
                            End If
                        End If
                    Else
                        Return -1
                    End If
                End Using
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Returns the EnableForceLogOff setting and defaults to True when LockSettings has no row.
    ''' </summary>
    Public Function EnableForceLogOff() As Boolean
        Dim bEnableForceLogOff As Boolean = True
        Try
            Dim sql As String = "SELECT EnableForceLogOff FROM LockSettings WITH (NOLOCK)"

            Using dba As New Albezo.CommonServices.DataAccess.DBAccess
                Using rdr As IDataReader = dba.ExecuteReader(sql, Nothing, CommandType.Text, CommandBehavior.CloseConnection)
                    If rdr.Read Then
                        bEnableForceLogOff = rdr.GetBoolean(0)
                    End If
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

        Return bEnableForceLogOff
    End Function

    ''' <summary>
    ''' Async form of the enhanced ValidateSession, with the same P/M exemption and token rule,
    ''' using Dapper on a connection from DBAccess.GetConnection. The ids arrive as Guid values, so
    ''' there is no parsing step. Exceptions are not wrapped, and no user-id or session-id check is
    ''' made beyond their types.
    ''' </summary>
    Public Async Function ValidateSessionAsync _
        (application As String, userId As Guid, loginType As String, sessionId As Guid, enhancedSessionId As String) _
        As Task(Of Boolean)

        If application.Trim.Length = 0 Then
            Throw New ArgumentNullException(NameOf(application), "Value cannot be null")
        End If

        If loginType.Trim.Length = 0 Then
            Throw New ArgumentNullException(NameOf(loginType), "Value cannot be null")
        End If

        Dim result As Boolean = False

        Dim sql As String = "SELECT LoginDate" & Environment.NewLine &
                            "FROM [Sessions] WITH (NOLOCK)" & Environment.NewLine &
                            "WHERE SessionId = @SessionId" & Environment.NewLine &
                            "      AND LoginId = @LoginId" & Environment.NewLine &
                            "      AND LoginType = @LoginType" & Environment.NewLine &
                            "      AND [Application] = @Application;"

        Using dbConnection As IDbConnection = DataAccess.DBAccess.GetConnection()
            ' Dapper maps these property names onto the @SessionId, @LoginId, @LoginType and
            ' @Application placeholders in the query.
            Dim o = New With {
                Key sessionId,
                Key .LoginId = userId,
                Key .LoginType = loginType.Trim,
                Key .Application = application.Trim
            }

            Dim rulesProcessor = Await dbConnection.ExecuteScalarAsync(sql, o)

            ' The scalar is the row's LoginDate; it is both the proof that the row exists and the
            ' key source for ValidateSnoString.
            If rulesProcessor IsNot Nothing Then
                If Not application.Trim.Equals("P") AndAlso
               Not application.Trim.Equals("M") AndAlso
               Await IsEnhancedSessionManagementAsync() Then
                    If (enhancedSessionId.Trim.Length > 0) Then
                        result = ValidateSnoString(CDate(rulesProcessor), sessionId.ToString(), enhancedSessionId)
                    Else
                        result = False
                    End If
                Else
                    result = True
                End If
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Async refresh of KeepAlive. It rejects blank strings and Guid.Empty with ArgumentException
    ''' before any database call, and unlike UpdateSession it does not report whether a row was
    ''' changed.
    ''' </summary>
    Public Async Function UpdateSessionAsync _
        (application As String, userId As Guid, loginType As String, sessionId As Guid) _
        As Task

        If String.IsNullOrWhiteSpace(application) Then
            Throw New ArgumentException(NameOf(application))
        End If
        If userId = Guid.Empty Then
            Throw New ArgumentException(NameOf(userId))
        End If
        If String.IsNullOrWhiteSpace(loginType) Then
            Throw New ArgumentException(NameOf(loginType))
        End If
        If sessionId = Guid.Empty Then
            Throw New ArgumentException(NameOf(sessionId))
        End If

        Dim sql = "UPDATE [Sessions]" & vbCrLf &
                  "  SET " & vbCrLf &
                  "      KeepAlive = GETDATE()" & vbCrLf &
                  "WHERE SessionId = @SessionId" & vbCrLf &
                  "      AND LoginType = @LoginType" & vbCrLf &
                  "      AND LoginId = @LoginId" & vbCrLf &
                  "      AND [Application] = @Application;"

        Using dbConnection As IDbConnection = DataAccess.DBAccess.GetConnection()
            Dim p = New With {
                Key sessionId,
                Key .LoginId = userId,
                Key .LoginType = loginType.Trim,
                Key .Application = application.Trim
            }

            Await dbConnection.ExecuteAsync(sql, p)
        End Using
    End Function

    ''' <summary>
    ''' Shared, existence-only async check that matches the four-argument ValidateSession: it
    ''' returns True when a matching row exists and never checks a token.
    ''' </summary>
    Public Shared Async Function ValidateSessionAsync _
(application As String, userId As Guid, loginType As String, sessionId As Guid) _
As Task(Of Boolean)

        If application.Trim.Length = 0 Then
            Throw New ArgumentNullException(NameOf(application), "Value cannot be null")
        End If

        If loginType.Trim.Length = 0 Then
            Throw New ArgumentNullException(NameOf(loginType), "Value cannot be null")
        End If

        Dim result As Boolean = False

        Dim sql As String = "SELECT LoginDate" & Environment.NewLine &
                            "FROM [Sessions] WITH (NOLOCK)" & Environment.NewLine &
                            "WHERE SessionId = @SessionId" & Environment.NewLine &
                            "      AND LoginId = @LoginId" & Environment.NewLine &
                            "      AND LoginType = @LoginType" & Environment.NewLine &
                            "      AND [Application] = @Application;"

        Using dbConnection As IDbConnection = DataAccess.DBAccess.GetConnection()
            Dim o = New With {
                Key sessionId,
                Key .LoginId = userId,
                Key .LoginType = loginType.Trim,
                Key .Application = application.Trim
            }

            Dim loginDate = Await dbConnection.ExecuteScalarAsync(sql, o)

            result = (loginDate IsNot Nothing)
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Async form of IsEnhancedSessionManagement that shares its cache entry. On a miss it queries
    ''' HighSecurity through Dapper and caches the result even when it is False, so later calls use
    ''' the cached value.
    ''' </summary>
    Public Async Function IsEnhancedSessionManagementAsync() As Task(Of Boolean)
        Dim isEnabled As Boolean? = isEnabled.CacheGet(CPCache.CacheKeys.EnhancedSessionManagement, CPCache.CacheRegion.ServerSettings, False, CPCache.CacheSerializer.Default)

        If Not isEnabled.HasValue Then
            Using dbConnection As IDbConnection = DataAccess.DBAccess.GetConnection()
                Dim sql As String = "SELECT HighSecurity FROM ServerSettings  WITH (NOLOCK)"
                isEnabled = Await dbConnection.ExecuteScalarAsync(Of Boolean)(sql)
            End Using

            isEnabled.CachePut(CPCache.CacheKeys.EnhancedSessionManagement, CPCache.CacheRegion.ServerSettings, Nothing, False, False, CPCache.CacheSerializer.Default)
        End If

        Return isEnabled.Value
    End Function

End Class
