Imports System.Collections
Imports System.Guid
Imports Albezo.CommonServices.DataAccess
Imports System.Configuration
Imports Albezo.CommonServices.SSO
Imports Albezo.Base.UIBase

'//////***ClassId and InterfaceId for APIConnection Class***\\\\\\\
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.Guid("9ABE29E1-2B32-11D4-8752-0050DAD31ACC")> _
Public Class ApiConnection
    Implements IAPIConnection


    ''' <summary>
    ''' Must match the Guid attribute on the class, which holds the same value, so that COM clients
    ''' see one identity.
    ''' </summary>
    Friend Const ClassId As String = "9ABE29E1-2B32-11D4-8752-0050DAD31ACC"
    Friend Const InterfaceId As String = "57FA08CD-9C4D-48FD-B540-6D97A8524422"
    Const _mVersion As String = "15.00"
    ''' <summary>
    ''' Starts as the constant but is replaced in initial by the executing assembly's version, so
    ''' ApiVersion and mVersion can report different values.
    ''' </summary>
    Dim _ApiVersion As String = _mVersion
    ''' <summary>
    ''' Cleared at the start of every Login overload and ConnectFromWS call, and set to True only on
    ''' a successful path, so a failed attempt leaves the connection reported as not connected.
    ''' </summary>
    Dim _Connected As Boolean

    ''' <summary>
    ''' Holds the credentials before login and is replaced by the user row read from the database
    ''' once login succeeds; ValidateConnection also writes the database language into it.
    ''' </summary>
    Dim _LoginUser As ApiUser
    Dim _ReservedWord As String
    ''' <summary>
    ''' Holds the stored connection string, which getADOConString decrypts with the default seed, so
    ''' it is kept in encrypted form; it also receives the server, database, timeout and encrypted
    ''' ADO string derived from it.
    ''' </summary>
    Public ServerSettings As Albezo.CommonServices.DataTypes.CPServerSettings
    ''' <summary>
    ''' The long-lived error and log collector; helper methods work on clones and copy their errors
    ''' back here, so callers read the outcome through CPException.
    ''' </summary>
    Dim _cpException As ApiException
    ''' <summary>
    ''' Reflects only the last login or ConnectFromWS attempt; it is not checked against the
    ''' database on read.
    ''' </summary>
    ReadOnly Property Connected As Boolean Implements IAPIConnection.Connected
        Get

            Return _Connected

        End Get
    End Property
    Property LoginUser As ApiUser Implements IAPIConnection.LoginUser
        Get
            Return _LoginUser
        End Get
        Set(Value As ApiUser)
            _LoginUser = Value
        End Set
    End Property
    'Add myversion information
    ReadOnly Property mVersion As String Implements IAPIConnection.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' Read by initial to decide whether configuration is loaded, and by ConnectFromWS, which
    ''' records an error unless this is ProductionInterface.
    ''' </summary>
    Private _AppType As Albezo.Base.UIBase.CPAppType = 0 ' default is BUI

    ''' <summary>
    ''' Created only in validatePassword, when the legacy password verification runs.
    ''' </summary>
    Dim _oResource As Albezo.LegacyInterface.Resource.Resource
    ''' <summary>
    ''' Stored exactly as set; no range is checked in this class.
    ''' </summary>
    Private _MaxSearchResult As Int16
    ''' <summary>
    ''' The maximum of record returned by GetList method which will return data set.
    ''' </summary>
    ''' <value>Database return records should bigger than 0 and smaller than 32767.</value>
    ''' <remarks>Defaulted to 1000 records for the maximum of record.</remarks>
    Public Property MaxSearchResult As Int16 Implements IAPIConnection.MaxSearchResult
        Set(value As Int16)
            _MaxSearchResult = value
        End Set
        Get
            Return _MaxSearchResult
        End Get
    End Property
    ''' <summary>
    ''' Set only by the three-argument Login overload and never reset, so later logins through the
    ''' other overloads keep the last value.
    ''' </summary>
    Private _UsingSharedSecret As Boolean = False

    ''' <summary>
    ''' Uses the default application type, so configuration file settings are not loaded here.
    ''' </summary>
    Public Sub New()
        Call initial()
    End Sub

    ''' <summary>
    ''' _AppType must be assigned before initial, because initial passes it to the exception object
    ''' and uses it to decide whether to read the configuration file.
    ''' </summary>
    Public Sub New(ByVal appType As CPAppType)
        'Call base class initiation
        _AppType = appType
        Call initial()

    End Sub
    '*******************************************************************************
    'Purpose:   login user in and validate connection as well as login in password
    'Inputs:    none
    'Ouputs:    none
    'Change:    if already validate connection re-set conntection to invalid
    '*******************************************************************************
    Public Function Login() As ApiUser Implements IAPIConnection.Login
        ' A new StackFrame describes this method, and SetSource tags later log and error entries
        ' with it.
        Dim oSource As New StackFrame
        _cpException.SetSource(oSource)
        oSource = Nothing

        ' Logs the login id, connection string, runtime version and API version before any
        ' validation, so they are recorded even when login fails.
        _cpException.SetLogs(CPLogLevelType.MethodLabel, Me._LoginUser.LoginId, "Login with user:")
        'Adding  Server and db name information to log file
        _cpException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.ConnectionString, "Login with connection string:")
        _cpException.SetLogs(CPLogLevelType.DebugInformation, Environment.Version.ToString(), "Server Runtime version:")
        _cpException.SetLogs(CPLogLevelType.DebugInformation, Me._ApiVersion, "Albezo API version:")

        ' Stays Nothing unless a password or SSO check succeeds, so callers can test the return
        ' value for success.
        Dim ret As ApiUser = Nothing
        Dim errNum As Integer
        Try
            'Validate connection string 
            Me._Connected = False
            ' Placeholder code, replaced by each later check; it reaches SetWarnings only if a
            ' branch leaves it unchanged.
            errNum = -101 ' undefined error
            ' Each early Exit Try skips SetWarnings below but still runs the Finally block that
            ' writes the logs.
            If Len(Me.ServerSettings.ConnectionString) = 0 Then
                errNum = -8 ' invalid sql
                _cpException.SetError(errNum, "", False, "")
                Exit Try
            End If
            'verify login user info
            If Len(Me._LoginUser.LoginId) = 0 Then
                ' The same code serves both a missing id and a missing password; the second
                ' argument names which field was empty.
                errNum = -7
                _cpException.SetError(errNum, "[LoginId]", False, "")
                Exit Try
            End If
            ' Reads the raw _LoginPassword field of the current user, which the overloads fill
            ' through the LoginPassword property before calling this method.
            If Len(Me._LoginUser._LoginPassword) = 0 Then
                errNum = -7
                _cpException.SetError(errNum, "[LoginPassword]", False, "")
                Exit Try
            End If
            ' Returns 0 only when the Version table can be read and the ADO connection string is
            ' built; on success it also fills DBVersion, CompanyProfile and the user's language.
            errNum = ValidateConnection()
            ' ValidateLoginUser throws its exception object on any failure, which lands in the
            ' Catch below and leaves the result Nothing.
            If errNum = 0 Then
                'get dbUser object
                Dim dbUser As ApiUser = ValidateLoginUser("")
                'check the password
                If SSOUtility.IsSSO Then
                    ' In SSO mode the user is accepted as soon as ValidateLoginUser finds the SSO
                    ' login id; no password is compared.
                    dbUser._LoginStatus = True
                    dbUser._LoginTime = Now
                    Me._LoginUser = dbUser
                    Me._Connected = True
                    ret = Me._LoginUser
                    _cpException.SetLogs(CPLogLevelType.Information, "SSO Login success with user " & Me._LoginUser.Name & ".", "")
                    _cpException.SetLogs(CPLogLevelType.DebugInformation, Me._LoginUser.LoginTime.ToString, "Login time:")
                    _cpException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.ServerName, "Login to Server:")
                    _cpException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.DatabaseName, "Login to Database:")
                    _cpException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.ADOConnectionString, "ADOConnectionString:")
                Else
                    ' Compares the password given by the caller with the decrypted database
                    ' password, then runs the legacy verification unless a shared secret is in
                    ' use.
                    errNum = Me.validatePassword(dbUser)
                    If errNum = 0 Then
                        'return success
                        dbUser._LoginStatus = True
                        dbUser._LoginTime = Now
                        Me._LoginUser = dbUser
                        Me._Connected = True
                        ret = Me._LoginUser
                        _cpException.SetLogs(CPLogLevelType.Information, "Login success with user " & Me._LoginUser.Name & ".", "")
                        _cpException.SetLogs(CPLogLevelType.DebugInformation, Me._LoginUser.LoginTime.ToString, "Login time:")
                        _cpException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.ServerName, "Login to Server:")
                        _cpException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.DatabaseName, "Login to Database:")
                        _cpException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.ADOConnectionString, "ADOConnectionString:")
                    Else
                        ' The message names a bad password, yet errNum here can also be the code
                        ' returned by the legacy verification.
                        _cpException.SetError(errNum, "Password is incorrect", True, "")
                    End If
                End If

            End If
            ' Reached only when no early exit happened, so it sees the final errNum of the
            ' validation path.
            _cpException.SetWarnings(errNum, "")
        Catch ex As Exception
            ' Any unexpected exception, including the one thrown by ValidateLoginUser, resets the
            ' state to not connected.
            _cpException.CopyError(ex, False)
            Me._Connected = False
            ret = Nothing
        Finally
            ' Logs are written on every path, success or failure.
            _cpException.WriteLogs(False)
        End Try
        ' Nothing means failure; the reason is left in CPException.
        Return ret
    End Function
    'Login with login id and password
    Public Function Login(ByVal cpLoginId As String, ByVal cpLoginPassword As String) As ApiUser Implements IAPIConnection.Login
        ' Each overload records its own source frame before delegating, so its parameter logs
        ' carry its own frame.
        Dim oSource As New StackFrame
        _cpException.SetSource(oSource)
        oSource = Nothing
        Dim ret As ApiUser = Nothing
        Dim errNum As Integer
        Try
            _Connected = False
            _cpException.SetLogs(CPLogLevelType.MethodLabel, cpLoginId, "LoginId:")
            ' Unlike the parameterless overload, empty input here gives -23 rather than -7; a
            ' Nothing argument throws and is caught below.
            If (cpLoginId.Length = 0) Or (cpLoginPassword.Length = 0) Then
                errNum = -23
                _cpException.SetError(errNum, "", False, "")
                Exit Try
            End If
            ' Overwrites the credentials held by the current login user object, so a failed
            ' attempt still leaves these values in place.
            _LoginUser.LoginId = cpLoginId
            _LoginUser.LoginPassword = cpLoginPassword
            ' Both the parameterless Login call and this overload write logs in their Finally
            ' blocks, so logs are written twice for one attempt.
            ret = Me.Login()
        Catch ex As Exception
            _cpException.CopyError(ex, False)
            _Connected = False
            ret = Nothing
        Finally
            _cpException.WriteLogs(False)
        End Try
        Return ret
    End Function
    'Login with login id and password
    Public Function Login(ByVal cpLoginId As String, ByVal cpLoginPassword As String, ByVal usingSharedSecret As Boolean) As ApiUser Implements IAPIConnection.Login
        Dim oSource As New StackFrame
        _cpException.SetSource(oSource)
        oSource = Nothing
        Dim ret As ApiUser = Nothing
        Dim errNum As Integer
        Try
            _Connected = False
            _cpException.SetLogs(CPLogLevelType.MethodLabel, cpLoginId, "LoginId:")
            If (cpLoginId.Length = 0) Or (cpLoginPassword.Length = 0) Then
                errNum = -23
                _cpException.SetError(errNum, "", False, "")
                Exit Try
            End If
            _LoginUser.LoginId = cpLoginId
            _LoginUser.LoginPassword = cpLoginPassword
            ' Setting this makes validatePassword skip the legacy verification once the stored
            ' password matches.
            Me._UsingSharedSecret = usingSharedSecret
            ' The shared-secret flag must be set before this call, because validatePassword reads
            ' it during login.
            ret = Me.Login()
        Catch ex As Exception
            _cpException.CopyError(ex, False)
            _Connected = False
            ret = Nothing
        Finally
            _cpException.WriteLogs(False)
        End Try
        Return ret
    End Function
    'Login with login id and password and db info
    Public Function Login(ByVal dbServerName As String, ByVal dbName As String, ByVal dbUserName As String, ByVal dbUserPassword As String, ByVal cpLoginId As String, ByVal cpLoginPassword As String) As ApiUser Implements IAPIConnection.Login
        Dim oSource As New StackFrame
        _cpException.SetSource(oSource)
        oSource = Nothing

        Dim ret As ApiUser = Nothing
        Dim errNum As Integer
        Try
            Me._Connected = False
            _cpException.SetLogs(CPLogLevelType.MethodLabel, dbServerName, "dbServerName:")
            _cpException.SetLogs(CPLogLevelType.MethodLabel, dbName, "dbName:")
            _cpException.SetLogs(CPLogLevelType.MethodLabel, dbUserName, "dbUserName:")
            _cpException.SetLogs(CPLogLevelType.MethodLabel, cpLoginId, "LoginId:")
            ' The database password is the one field that may be empty here; it is still passed
            ' into the generated string.
            If (dbServerName.Length = 0) Or (dbName.Length = 0) Or (dbUserName.Length = 0) Or (cpLoginId.Length = 0) Or (cpLoginPassword.Length = 0) Then
                errNum = -23
                _cpException.SetError(errNum, "", False, "")
                Exit Try
            End If
            ' Produces an encrypted string, or an empty one if encryption throws, which the next
            ' check turns into -8.
            Dim sConn As String = Me.GenerateConnectionStr(dbServerName, dbName, dbUserName, dbUserPassword)
            ' Example: ("srv", "db", "u", "p") builds
            ' "server=srv;database=db;uid=u;pwd=p;Trusted_Connection=No" before encryption.
            If sConn.Length = 0 Then
                errNum = -8
                _cpException.SetError(errNum, "", False, "")
                Exit Try
            End If
            ' Replaces any connection string loaded from configuration for this object, so later
            ' calls use the new database.
            Me.ServerSettings.ConnectionString = sConn
            Me._LoginUser.LoginId = cpLoginId
            Me._LoginUser.LoginPassword = cpLoginPassword
            ' The parameterless Login then validates this new connection and the credentials just
            ' stored.
            ret = Me.Login()
        Catch ex As Exception
            _cpException.CopyError(ex, False)
            Me._Connected = False
            ret = Nothing
        Finally
            _cpException.WriteLogs(False)
        End Try
        Return ret
    End Function

    'Set login user object
    Public Function ConnectFromWS(ByVal loginUser As ApiUser) As Integer
        ' -9 is returned when no user is given, or when the user lacks an id or password outside
        ' SSO.
        Dim retErr As Integer = -9
        Try
            Me._Connected = False
            ' The user object is adopted directly, and no password is checked against the database
            ' here.
            If Not loginUser Is Nothing Then

                ' A wrong application type only records an error; execution continues and the
                ' connection can still succeed.
                If _AppType <> CPAppType.ProductionInterface Then
                    _cpException.SetError(-9, "Application is wrong", True, "")
                End If
                ' Under SSO the user is accepted without checking UserId or password.
                If SSOUtility.IsSSO Then

                    loginUser._LoginStatus = True
                    loginUser._LoginTime = Now
                    Me._LoginUser = loginUser
                    Me._Connected = True
                    retErr = getADOConString()
                ElseIf loginUser.UserId.Length > 0 And loginUser._LoginPassword.Length > 0 Then
                    loginUser._LoginStatus = True
                    loginUser._LoginTime = Now
                    Me._LoginUser = loginUser
                    Me._Connected = True
                    retErr = getADOConString()
                End If
            End If

        Catch ex As Exception
            ' Any exception gives -1 and leaves the state not connected.
            Me._Connected = False
            _cpException.CopyError(ex, False)
            retErr = -1
        End Try
        Return retErr
    End Function
    'Set login user object
    Public Function ConnectFromWS(ByVal cpUserId As String) As Integer
        ' -9 is returned when the id is empty or the looked-up user has no id or no stored
        ' password.
        Dim retErr As Integer = -9
        Try
            Me._Connected = False
            ' The user is looked up by resource id, and no password from the caller is compared.
            If Len(cpUserId) > 0 Then
                '1. get login user id
                Me.LoginUser = Me.getAPIUserById(cpUserId)
                '2. set ConnectionString
                If Me.LoginUser.UserId.Length > 0 And Me.LoginUser._LoginPassword.Length > 0 Then
                    ' The stored web password read from the database is enough; the user is marked
                    ' logged in with the current time.
                    Me.LoginUser._LoginStatus = True
                    Me.LoginUser._LoginTime = Now
                    Me._LoginUser = LoginUser
                    Me._Connected = True
                    retErr = getADOConString()
                End If
            End If

        Catch ex As Exception
            Me._Connected = False
            _cpException.CopyError(ex, False)
            retErr = -1
        End Try
        Return retErr
    End Function
    'get login user id
    Public Function getAPIUserById(ByVal cpUserId As String) As ApiUser
        ' Works on a clone, so lookup errors are logged here and not copied into the shared
        ' exception object.
        Dim oException As ApiException = _cpException.Clone
        Dim oSource As New StackFrame
        oException.SetSource(oSource)
        oSource = Nothing
        ' Returned even on failure, so an invalid id, missing row or database error gives an empty
        ' user object rather than Nothing.
        Dim ret As New ApiUser

        Try
            'validate cpUserId
            If Len(cpUserId) > 0 Then
                ' Ids that fail COMUtility.IsValidId skip the query entirely.
                If (COMUtility.IsValidId(cpUserId, False)) Then
                    ' The join keeps only non-historical workgroup memberships, and ISNULL turns a
                    ' missing web password into an empty string; the first row decides when there
                    ' are several.
                    Dim selectSql As String = "SELECT r.ResourceId, r.Name, isnull(r.WebPassword,'') as WebPassword, w.WorkgroupId, w.GlobalWorkgroupId From Resources r WITH (NOLOCK) INNER JOIN WorkgroupMember w WITH (NOLOCK) ON r.ResourceId = w.ResourceId and w.Historical = 0 WHERE r.ResourceId = ?"

                    Dim params As New ArrayList
                    ' The id is converted to a Guid parameter to match the ResourceId column.
                    params.Add(New CPDBParameter("@ResourceId", DbType.Guid, COMUtility.String2Guid(cpUserId, False)))
                    ' Uses the stored connection string as given.
                    Dim appDataSet As DataSet = (New DBAccess(Me.ServerSettings.ConnectionString, "SqlClient")).ExecuteDataSet(selectSql, params, CommandType.Text, MissingSchemaAction.Add, 0)

                    ' Both the table and a row must exist; otherwise ret keeps its empty fields.
                    If ((Not appDataSet.Tables.Count = 0) AndAlso (Not appDataSet.Tables(0).Rows.Count = 0)) Then
                        'set login user
                        ret.UserId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("ResourceId"))
                        ret.Name = appDataSet.Tables(0).Rows(0).Item("Name").ToString()
                        ret.WorkgroupId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("WorkgroupId"))
                        ret.GlobalWorkgroupId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("GlobalWorkgroupId"))
                        ' The password is copied as stored and is not decrypted here, unlike
                        ' ValidateLoginUser.
                        ret._LoginPassword = appDataSet.Tables(0).Rows(0).Item("WebPassword").ToString()
                        appDataSet.Dispose()
                    End If
                    params = Nothing
                    appDataSet = Nothing
                End If
            End If
        Catch ex As Exception
            ' Exceptions are absorbed; the caller sees only the empty user.
            oException.CopyError(ex, False)
        End Try
        oException.WriteLogs(False)
        oException.Dispose()
        Return ret
    End Function

    '//////***Validate Connection String***\\\\\\
    Public Function ValidateConnection() As Integer Implements IAPIConnection.ValidateConnection
        ' Errors stay in the clone and are copied into the shared exception only when HasError is
        ' set in Finally.
        Dim oException As ApiException = _cpException.Clone
        Dim oSource As New StackFrame
        oException.SetSource(oSource)
        oSource = Nothing
        ' Remains -8 when the connection string is empty or the Version table returns no row.
        Dim ret As Integer = -8
        Try
            'log connection string
            oException.SetLogs(CPLogLevelType.DebugInformation, Me.ServerSettings.ConnectionString, "Connection String:")
            ' A Nothing connection string throws here and yields -1 from the Catch.
            If (Me.ServerSettings.ConnectionString.Length > 0) Then
                ' CloseConnection makes disposing the reader also close its database connection.
                Dim dbReader As IDataReader = (New DBAccess(Me.ServerSettings.ConnectionString, "SqlClient")).ExecuteReader("SELECT CurrentVersion, dbLanguage, ITDFlag FROM Version WITH (NOLOCK)", Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
                Try
                    ' Only the first row is read; the three columns must be a string, a string and
                    ' a boolean, or GetString and GetBoolean throw.
                    If (dbReader.Read) Then
                        Me.ServerSettings.DBVersion = dbReader.GetString(0)
                        Me._LoginUser.Language = dbReader.GetString(1)
                        ' A true flag selects the ITD profile and false selects PSO; this replaces
                        ' any profile set from configuration.
                        Me.ServerSettings.CompanyProfile = IIf(dbReader.GetBoolean(2), CPProfileType.ITD, CPProfileType.PSO)
                        ret = 0
                        oException.SetLogs(CPLogLevelType.Information, "Connection is valid.", "")
                        'generate ADO connection string
                        ret = Me.getADOConString()
                    End If
                Finally
                    ' Disposed in an inner Finally so the connection is closed even if reading a
                    ' column throws.
                    dbReader.Dispose()
                End Try
                dbReader = Nothing
            Else
                oException.SetError(-8, "", False, "")
            End If

        Catch ex As Exception
            ' Any exception, including a failed connection, gives -1.
            ret = -1 ' if wrong ,it will be return
            oException.CopyError(ex, False)
        Finally
            ' Logs are written only on error, so a valid connection adds nothing to the log here.
            If oException.HasError Then
                oException.SetLogs(CPLogLevelType.Information, "Connection is not valid.", "")
                Me._cpException.CopyError(oException, False)
                oException.WriteLogs(False)
            End If
            oException.Dispose()
        End Try
        Return ret
    End Function

    'Return DB version information
    Public Function GetDBVersionInfo() As DataSet
        ' Errors are copied into the shared exception only when the clone reports one.
        Dim oException As ApiException = _cpException.Clone
        Dim oSource As New StackFrame
        oException.SetSource(oSource)
        oSource = Nothing
        ' An empty DataSet is returned if no query runs.
        Dim ret As New DataSet
        Try
            oException.SetLogs(CPLogLevelType.DebugInformation, "GetVersionInfo", "GetVersionInfo:")
            ' A Nothing connection string throws and is caught below.
            If Not (Me.ServerSettings.ConnectionString.Length = 0) Then
                ret = (New DBAccess(Me.ServerSettings.ConnectionString, "SqlClient")).ExecuteDataSet("SELECT * FROM Version", Nothing, CommandType.Text, MissingSchemaAction.Add, 0)
                ' An empty Version table is treated as error -1, but the empty result is still
                ' returned.
                If ((ret.Tables.Count <= 0) OrElse (ret.Tables(0).Rows.Count <= 0)) Then
                    oException.SetError(-1, "", True, "")
                End If
            Else
                oException.SetError(-8, "", True, "")
            End If
        Catch ex As Exception
            oException.CopyError(ex, False)
        Finally
            If oException.HasError Then
                oException.SetLogs(CPLogLevelType.Information, "Error retrieving Version Info.", "")
                Me._cpException.CopyError(oException, False)
                oException.WriteLogs(False)
            End If
            ' Assigned in Finally, so the function returns ret even after an exception.
            GetDBVersionInfo = ret
            oException.Dispose()
        End Try
    End Function

    'get db user object
    Public Function ValidateLoginUser(Optional ByVal loginId As String = "") As ApiUser Implements IAPIConnection.ValidateLoginUser
        ' Unlike the other helpers, this one throws its clone on error instead of returning a
        ' code.
        Dim oException As ApiException = _cpException.Clone
        Dim oSource As New StackFrame
        oException.SetSource(oSource)
        oSource = Nothing
        ' Filled from the first matching row; on any error it is never returned because of the
        ' throw in Finally.
        Dim ret As New ApiUser
        Dim dba As DBAccess
        Dim params As ArrayList
        Try

            ' An empty argument falls back to the current login user's id, which is how Login
            ' calls it.
            If loginId.Length = 0 Then
                loginId = Me._LoginUser.LoginId
            End If
            oException.SetLogs(CPLogLevelType.DebugInformation, loginId, "LoginId:")
            ' Sets the error but does not stop; the query still runs and the throw happens in
            ' Finally.
            If loginId.Length = 0 Then
                oException.SetError(-7, "[loginId]", True, "")
            End If


            ' Without a connection string the error is -8 and the Finally block throws.
            If Not (Me.ServerSettings.ConnectionString.Length = 0) Then
                'get appUser
                Dim appDataSet As DataSet
                ' The mode is read from SSOUtility on each call, so the same object can switch
                ' between procedures.
                If (Not SSOUtility.IsSSO) Then
                    'BUI
                    params = New ArrayList
                    params.Add(New CPDBParameter("@EmailAddress", DbType.String, loginId))
                    dba = New DBAccess(Me.ServerSettings.ConnectionString, "SqlClient")
                    ' API_ValidateUser is called with the login id in the @EmailAddress parameter
                    ' and returns the user plus the LoginAttempts and AllowAttempts columns.
                    appDataSet = dba.ExecuteDataSet("API_ValidateUser", params, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
                    If (Not appDataSet.Tables.Count = 0) AndAlso (Not appDataSet.Tables(0).Rows.Count = 0) Then
                        'convert dataset to object
                        ret.UserId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("ResourceId"))
                        ret.Name = appDataSet.Tables(0).Rows(0).Item("Name").ToString()
                        ret.WorkgroupId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("WorkgroupId"))
                        ret.GlobalWorkgroupId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("GlobalWorkgroupId"))
                        Dim sPwd As String = appDataSet.Tables(0).Rows(0).Item("WebPassword").ToString()
                        ' Kept on the user even when the attempt limit is exceeded.
                        ret._LoginAttempts = appDataSet.Tables(0).Rows(0).Item("LoginAttempts")
                        Dim bAllowAttempts As Boolean = appDataSet.Tables(0).Rows(0).Item("AllowAttempts")
                        appDataSet.Dispose()
                        ' The password is decrypted only while attempts are allowed.
                        If (bAllowAttempts) Then
                            ' The stored password is decrypted with the user's id as seed, so it
                            ' only decrypts to a usable value when stored under that same id.
                            ret._LoginPassword = EnDecryptConnection(sPwd, False, ret.UserId)
                            oException.SetLogs(CPLogLevelType.DebugInformation, "Login user is valid.", "")
                        Else
                            oException.SetLogs(CPLogLevelType.DebugInformation, ret._LoginAttempts, "Login attempts exceed the maximum limit:")
                            ' A new parameter list is built because the first one was already
                            ' passed to the previous call.
                            params = New ArrayList
                            params.Add(New CPDBParameter("@EmailAddress", DbType.String, loginId))
                            params.Add(New CPDBParameter("@CheckAttempts", DbType.Byte, 1))
                            ' The second call adds @CheckAttempts=1, and its result is discarded;
                            ' the login then fails with -23.
                            appDataSet = dba.ExecuteDataSet("API_ValidateUser", params, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
                            appDataSet.Dispose()
                            oException.SetError(-23, "", True, "")
                        End If
                    Else
                        oException.SetError(-23, "", True, "")
                    End If
                    appDataSet = Nothing
                Else
                    'SSO
                    params = New ArrayList
                    params.Add(New CPDBParameter("@SSOLoginId", DbType.String, loginId))
                    dba = New DBAccess(Me.ServerSettings.ConnectionString, "SqlClient")
                    ' SSO users are found by @SSOLoginId, and no password is read.
                    appDataSet = dba.ExecuteDataSet("API_ValidateSSOUser", params, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
                    If (Not appDataSet.Tables.Count = 0) AndAlso (Not appDataSet.Tables(0).Rows.Count = 0) Then
                        'convert dataset to object
                        ret.UserId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("ResourceId"))
                        ret.Name = appDataSet.Tables(0).Rows(0).Item("Name").ToString()
                        ret.WorkgroupId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("WorkgroupId"))
                        ret.GlobalWorkgroupId = COMUtility.Guid2String(appDataSet.Tables(0).Rows(0).Item("GlobalWorkgroupId"))
                        appDataSet.Dispose()
                    Else
                        ' No matching SSO user gives -23, the same code as an unknown user outside
                        ' SSO.
                        oException.SetError(-23, "", True, "")
                    End If
                    appDataSet = Nothing
                End If
            Else
                ' The lack of a connection string is also raised through the throw in Finally.
                oException.SetError(-8, "", True, "")
            End If

        Catch ex As Exception
            ' The exception is folded into the clone, which is then thrown, so callers never see
            ' the original exception object.
            oException.CopyError(ex, True)
        Finally
            dba = Nothing
            params = Nothing
            ' Every error path ends here: logs are written and the clone is thrown, so the lines
            ' below run only on success.
            If oException.HasError Then
                oException.WriteLogs(False)
                ' Throwing from Finally replaces the normal return; Login catches it and copies it
                ' into the shared exception.
                Throw oException
            End If
            ' On success the result is assigned before the clone is disposed.
            ValidateLoginUser = ret
            oException.Dispose()
        End Try
    End Function

    '//////***Encrypt or Decrypt***\\\\\\
    Protected Friend Shared Function EnDecryptConnection(ByVal connectionString As String, ByVal bEncrypt As Boolean, Optional ByVal sSeed As String = "") As String
        ' A new Crypto instance is keyed per call, so the seed decides which key is used.
        Dim oCryptoSSO As New Albezo.CommonServices.Crypto
        Dim ret As String
        Try
            ' An empty seed uses the built-in default, so strings encrypted with "" can be
            ' decrypted by any caller that also passes "".
            If (sSeed.Length = 0) Then sSeed = "<CRYPTO_KEY_SEED>" ' use default seed and key

            ' The key must be generated before Encrypt or Decrypt is called.
            oCryptoSSO.GenerateKey(sSeed)

            If (bEncrypt) Then
                ret = oCryptoSSO.Encrypt(connectionString)
            Else
                ret = oCryptoSSO.Decrypt(connectionString)
            End If
            oCryptoSSO = Nothing
        Catch ex As Exception
            ' Any failure, such as a wrong seed or malformed input, gives an empty string, which
            ' callers treat as invalid.
            ret = String.Empty
        End Try
        Return ret
    End Function

    '//////***Generate Connection String from DB info***\\\\\\
    Public Shared Function GenerateConnectionStr(ByVal dbServerName As String, ByVal dbName As String, ByVal dbUserName As String, ByVal dbUserPassword As String) As String
        ' Each part is trimmed, and the SQL connection string is encrypted with the default seed
        ' so getADOConString can decrypt it later.
        Return EnDecryptConnection("server=" & Trim(dbServerName) & ";database=" & Trim(dbName) & ";uid=" & Trim(dbUserName) & ";pwd=" & Trim(dbUserPassword) & ";Trusted_Connection=No", True, "")
    End Function

    '//////***Validate Login Password ***\\\\\\
    Private Function validatePassword(ByVal dbUser As ApiUser) As Integer
        ' Logs are written in Finally on every path, unlike ValidateConnection, which writes only
        ' on error.
        Dim oException As ApiException = _cpException.Clone
        Dim oSource As New StackFrame
        ' Passed to the legacy verification call as its action argument.
        Dim action As String = "R"
        Dim errCode As Integer = 0
        oException.SetSource(oSource)
        oSource = Nothing
        ' Stays -1 when the given password, the database user id or the stored password is empty,
        ' and no error is recorded in that case.
        Dim ret As Integer = -1
        Try
            'compare login password with db user object
            If ((Me._LoginUser._LoginPassword.Length > 0) And (dbUser.UserId.Length > 0) And (dbUser._LoginPassword.Length > 0)) Then
                'compare password
                If (String.Compare(Me._LoginUser._LoginPassword, dbUser._LoginPassword, False) = 0) Then
                    'check the token
                    If Not _UsingSharedSecret Then
                        ' The legacy check receives the encrypted ADO connection string built by
                        ' getADOConString, so that must have run first.
                        _oResource = New Albezo.LegacyInterface.Resource.Resource
                        ' Afterwards ret takes errCode, so the result of this call decides whether
                        ' login succeeds.
                        _oResource.checkPasswordVerificationAtLogin(Me.ADOConnectionString, action, dbUser.UserId, Me._LoginUser._LoginPassword, errCode)
                        ret = errCode
                    Else
                        ret = 0
                    End If
                    ' Any non-zero result from the legacy check fails the login with that code.
                    If ret <> 0 Then
                        oException.SetError(errCode, "Unable to Validate Password:,validatePassword", True, "")
                    End If

                Else
                    ' The passwords are compared case-sensitively; a mismatch gives -23.
                    ret = -23
                    oException.SetError(ret, "Password is incorrect", True, "")
                End If
            End If
        Catch ex As Exception
            oException.CopyError(ex, False)
        Finally
            ' Runs even on exceptions; an exception leaves ret at -1 or at the code already set.
            oException.WriteLogs(False)
            oException = Nothing
        End Try
        Return ret
    End Function


    '//////***Initial connection object***\\\\\\
    Private Sub initial()
        ' The user and exception objects are created before configuration is read, because
        ' getConfigureInfo reports its errors through _cpException.
        Me._LoginUser = New ApiUser
        Me._cpException = New ApiException(_AppType)
        ' The configuration file is read only for ProductionInterface, so other types must set the
        ' connection string through the properties or a Login overload.
        If _AppType = CPAppType.ProductionInterface Then
            Me.getConfigureInfo()
        End If
        Dim oSource As New StackFrame
        Me._cpException.SetSource(oSource)
        oSource = Nothing
        ' Replaces the constant default with the assembly version; mVersion still returns the
        ' constant.
        Me._ApiVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    End Sub


    '//////***Get configure file info***\\\\\\
    Private Sub getConfigureInfo()
        Try
            ' Used as given, and getADOConString decrypts it later, so the setting must hold a
            ' string encrypted with the default seed.
            If ConfigurationManager.AppSettings.Item("SQLSettings") <> "" Then

                Me.ServerSettings.ConnectionString = ConfigurationManager.AppSettings.Item("SQLSettings")
            End If
            ' The provider is set to SQL whether or not the other settings exist.
            Me.ServerSettings.Provider = CPDBProviderType.SQL
            ' Only the exact value "ITD" selects ITD; any other value, or a missing one, gives
            ' PSO.
            If ConfigurationManager.AppSettings.Item("CompanyProfile") <> "" Then
                Me.ServerSettings.CompanyProfile = IIf(ConfigurationManager.AppSettings.Item("CompanyProfile") = "ITD", CPProfileType.ITD, CPProfileType.PSO)
            Else
                Me.ServerSettings.CompanyProfile = CPProfileType.PSO
            End If
        Catch ex As Exception
            Me._cpException.CopyError(ex, False)
        End Try
    End Sub


    '//////***Generate ADOConnection string***\\\\\\
    Private Function getADOConString() As Integer
        Dim ret As Integer
        Try
            ' -26 is kept when the connection string is empty or cannot be decrypted.
            ret = -26
            If (Len(Me.ServerSettings.ConnectionString) > 0) Then
                ' get the plain connection string
                Dim connString As String = EnDecryptConnection(Me.ServerSettings.ConnectionString, False, "")
                ' An empty result means decryption failed, because EnDecryptConnection returns ""
                ' on error.
                If (Len(connString) > 0) Then
                    ' breakoutString returns "" for a missing key, so existing settings are kept
                    ' unless a value is found; a non-numeric timeout is ignored.
                    Dim s As String = breakoutString(connString, "timeout")
                    If (Len(s) > 0) AndAlso (IsNumeric(s)) Then
                        Me.ServerSettings.CommandTimeOut = CInt(s)
                    End If
                    s = breakoutString(connString, "server")
                    If (Len(s) > 0) Then
                        Me.ServerSettings.ServerName = s
                    End If
                    s = breakoutString(connString, "database")
                    If (Len(s) > 0) Then
                        Me.ServerSettings.DatabaseName = s
                    End If
                    ' The ADO form is the plain SQL string with an OLE DB provider appended, and
                    ' it is stored encrypted with the default seed like the source string.
                    connString = connString & ";provider=MSOLEDBSQL"
                    ' If encryption fails this stores "", yet ret is still set to 0.
                    Me.ServerSettings.ADOConnectionString = EnDecryptConnection(connString, True, "")
                    ret = 0
                End If
            End If
        Catch ex As Exception
            ' On an exception the ADO string is cleared, so validatePassword cannot use a stale
            ' one.
            ret = -26
            Me.ServerSettings.ADOConnectionString = ""
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Returns the value after the first "=" that follows the first case-insensitive match of
    ''' sLookup, up to the next ";" or the end; "" if either is missing.
    ''' </summary>
    Private Function breakoutString(ByVal sConn As String, ByVal sLookup As String) As String
        Dim i As Int32
        Dim j As Int32
        Dim ret As String
        ret = ""
        ' InStr is 1-based and CompareMethod.Text ignores case, so "server=abc;database=db" with
        ' "server" gives 1.
        i = InStr(sConn.ToUpper, sLookup, CompareMethod.Text)
        If (i > 0) Then
            Dim s As String
            ' Substring is 0-based, so starting at the InStr result skips the first letter of the
            ' key: "erver=abc;database=db".
            s = sConn.Substring(i)
            ' In that example "=" is at 5; a match with no "=" after it returns "".
            i = s.IndexOf("=")

            If (i > 0) Then
                j = s.IndexOf(";")

                ' The first ";" after the key ends the value; with none, the rest of the string is
                ' the value.
                If (j > -1) Then
                    If (j > i) Then
                        ' In the example j is 9, so Substring(6, 3) gives "abc"; if ";" comes
                        ' before "=", the result is "".
                        ret = s.Substring((i + 1), (j - i - 1))
                    End If
                Else
                    ' The last pair in a string without a trailing ";" runs to the end.
                    ret = s.Substring(i + 1)
                End If
            End If
        End If
        Return ret
    End Function


    '//////***Validate Token***\\\\\\
    Private Function validateToken() As Boolean
        Dim ret As Boolean
        Try
            ' All three values must be non-empty; a Nothing value throws and is caught, giving
            ' False.
            If Me._LoginUser.AccessToken.Length > 0 And Me._LoginUser.LoginId.Length > 0 And Me._ReservedWord.Length > 0 Then
                ' The token is decrypted with the login id as seed and compared case-insensitively
                ' with _ReservedWord.
                If StrComp(ApiConnection.EnDecryptConnection(Me._LoginUser.AccessToken, False, Me._LoginUser.LoginId), Me._ReservedWord, CompareMethod.Text) = 0 Then
                    ret = True
                End If
            End If
        Catch ex As Exception
            Me._cpException.CopyError(ex, False)
            ret = False
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Stored in ServerSettings in the same encrypted form that GenerateConnectionStr produces and
    ''' getADOConString decrypts.
    ''' </summary>
    Public Property ConnectionString() As String Implements IAPIConnection.ConnectionString
        Set(ByVal value As String)
            Me.ServerSettings.ConnectionString = value
        End Set
        Get
            Return Me.ServerSettings.ConnectionString
        End Get
    End Property
    ''' <summary>
    ''' Returns the encrypted ADO string; it stays empty until getADOConString succeeds.
    ''' </summary>
    Public ReadOnly Property ADOConnectionString() As String Implements IAPIConnection.ADOConnectionString
        Get
            Return Me.ServerSettings.ADOConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Passes through to the current login user, which a successful Login replaces with the
    ''' database user.
    ''' </summary>
    Public Property LoginId() As String Implements IAPIConnection.LoginId
        Get
            Return Me._LoginUser.LoginId
        End Get
        Set(ByVal value As String)
            Me._LoginUser.LoginId = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only; the value lands on the current login user and is read by Login through
    ''' _LoginPassword.
    ''' </summary>
    Public WriteOnly Property LoginPassword() As String Implements IAPIConnection.LoginPassword
        Set(ByVal value As String)
            Me._LoginUser.LoginPassword = value
        End Set
    End Property

    Public ReadOnly Property AlbezoUserId() As String Implements IAPIConnection.AlbezoUserId
        Get
            Return _LoginUser.UserId
        End Get
    End Property

    ''' <summary>
    ''' Passes through to the shared exception object, which writes the logs for Login.
    ''' </summary>
    Public Property LogLevel() As Byte Implements IAPIConnection.LogLevel
        Get
            Return _cpException.LogLevel
        End Get
        Set(ByVal Value As Byte)
            _cpException.LogLevel = Value
        End Set
    End Property
    Public Property LogPath() As String Implements IAPIConnection.LogPath
        Get
            Return _cpException.LogPath
        End Get
        Set(ByVal Value As String)
            _cpException.LogPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the outcome of the last Login, ConnectFromWS or validation call, including errors
    ''' copied from helper clones.
    ''' </summary>
    Public ReadOnly Property CPException() As ApiException Implements IAPIConnection.CPException
        Get
            Return _cpException
        End Get
    End Property

    ''' <summary>
    ''' Returns the assembly version set in initial, not the constant default.
    ''' </summary>
    Public ReadOnly Property ApiVersion() As String Implements IAPIConnection.ApiVersion
        Get
            Return _ApiVersion
        End Get
    End Property

End Class 'ApiConnection
