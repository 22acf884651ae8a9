Imports System.Web
Imports System.Web.Caching
Imports System.ServiceModel

Imports Albezo.CysaLia
Imports Albezo.CysaLia.COMUtility
Imports Albezo.CysaLia.ApiConnection
Imports Albezo.CysaLia.ApiException
Imports Albezo.CysaLia.SystemToken
Imports Albezo.CysaLia.ApiUser
Imports Albezo.CommonServices.MemCache
Imports System.Data.SqlClient
Imports System.Collections
Imports Albezo.CommonServices.DataAccess
Imports System.Configuration
Imports System.Security.Cryptography
Imports Microsoft.Web.Services2
Imports System.Web.Mail


''' <summary>
''' Authenticates each web-service call and returns a connected ApiConnection. Connect chooses
''' between the SOAP path (getWebUser) and the WCF path (getWebUserWCF). Depending on _UseCache,
''' both paths either read the user from the shared HTTP runtime cache or log it in against the
''' database.
''' </summary>
Public Class WSConnection
    ''configuration parameters
    Dim _WSVersion As String = "13.00"
    ''' <summary>
    ''' When True, getWebUser lets calls that carry neither a SOAP request context nor a WCF
    ''' operation context fall back to _DefaultLoginId.
    ''' </summary>
    Dim _AllowNonSoap As Boolean
    ''' <summary>
    ''' Prefix at the start of every generated token. Token checks compare the first Len(_PublicKey)
    ''' characters of a decrypted token with it, and checkTimeStamp reads the timestamp from the
    ''' character after it.
    ''' </summary>
    Dim _PublicKey As String
    ''' <summary>
    ''' Token lifetime in seconds, clamped to 0..2678400 (31 days). A value of 0 leaves the
    ''' timestamp out of generateToken and makes checkTimeStamp accept any token.
    ''' </summary>
    Dim _TokenExpiry As Double
    ''' <summary>
    ''' Sliding expiration in seconds for cached users, applied by InsertCache.
    ''' </summary>
    Dim _CacheExpiry As Double
    Dim _DefaultLoginId As String
    ''' <summary>
    ''' Chooses between keeping logged-in ApiUser objects in wsCache and rebuilding them from the
    ''' database on each call. It also decides how getWebUser checks tokens.
    ''' </summary>
    Dim _UseCache As Boolean

    ''' <summary>
    ''' Collects logs and errors for the whole instance. Each method sets its source with SetSource
    ''' and calls WriteLogs(False) when it finishes.
    ''' </summary>
    Friend mEx As New ApiException(Base.UIBase.CPAppType.CollaborativeProjectingCmdCenter)


    Friend ReadOnly Property WSVersion() As String
        Get
            ' After the constructor has run initial, this holds the executing assembly version,
            ' not the literal the field is declared with.
            Return _WSVersion
        End Get
    End Property

    ''' <summary>
    ''' Sets the defaults that readConfig may override, so New must call it first.
    ''' </summary>
    Private Sub initial()

        _AllowNonSoap = True
        _PublicKey = "webuser"
        _TokenExpiry = 0
        _CacheExpiry = 300
        _DefaultLoginId = String.Empty
        _UseCache = True
        _MaxSearchResult = 5000
        _CommandTimeOut = 90
        _WSVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection initial", "")
        mEx.WriteLogs(False)
    End Sub

    ''' <summary>
    ''' Reads app settings over the defaults, and an empty or missing key keeps the default.
    ''' DefaultUser and PublicKey are the exceptions: they are assigned whatever the setting holds.
    ''' If a CBool, CDbl or CShort conversion fails, the catch records the error and every setting
    ''' read after it keeps its default.
    ''' </summary>
    Private Sub readConfig()
        Try
            _DefaultLoginId = ConfigurationManager.AppSettings("DefaultUser")
            If ConfigurationManager.AppSettings("AllowNonSoapRequest") <> "" Then
                _AllowNonSoap = CBool(ConfigurationManager.AppSettings("AllowNonSoapRequest"))
            End If
            _PublicKey = ConfigurationManager.AppSettings("PublicKey")
            If ConfigurationManager.AppSettings("TokenExpiry") <> "" Then
                _TokenExpiry = CDbl(ConfigurationManager.AppSettings("TokenExpiry"))
            End If
            ''token expiry should be >=0 and <=31 days
            If _TokenExpiry < 0 Then _TokenExpiry = 0
            ' 2678400 seconds is 31 days. For example, a configured 5000000 becomes 2678400, and
            ' -10 becomes 0.
            If _TokenExpiry > 2678400 Then _TokenExpiry = 2678400

            If ConfigurationManager.AppSettings("UseCache") <> "" Then
                _UseCache = CBool(ConfigurationManager.AppSettings("UseCache"))
            End If
            ' Cache expiry is only read and clamped when caching is on. Otherwise it stays at 300
            ' and InsertCache never adds anything.
            If _UseCache Then
                ''if _UseCache, set and check _CacheExpiry
                If ConfigurationManager.AppSettings("CacheExpiry") <> "" Then
                    _CacheExpiry = CDbl(ConfigurationManager.AppSettings("CacheExpiry"))
                End If
                ''cache expiry should be >=0 and <=31 days
                If _CacheExpiry < 0 Then _CacheExpiry = 0
                If _CacheExpiry > 2678400 Then _CacheExpiry = 2678400
            End If

            If ConfigurationManager.AppSettings("MaxSearchResult") <> "" Then
                ' CShort limits both values to Int16, so a setting above 32767 overflows and is
                ' handled by the catch.
                _MaxSearchResult = CShort(ConfigurationManager.AppSettings("MaxSearchResult"))
            End If

            If ConfigurationManager.AppSettings("CommandTimeOut") <> "" Then
                _CommandTimeOut = CShort(ConfigurationManager.AppSettings("CommandTimeOut"))
            End If
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection readConfig", "")
        Catch exp As Exception
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection readConfig Exception", "")
            mEx.CopyError(exp, True)
        Finally
            mEx.WriteLogs(False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by all instances and set to HttpRuntime.Cache by initialCache in each constructor.
    ''' The Shared cache helpers below read it, so an instance must have been constructed before
    ''' they are called.
    ''' </summary>
    Friend Shared wsCache As Web.Caching.Cache

    ''' <summary>
    ''' Search result cap, default 5000, overridden by the MaxSearchResult setting.
    ''' </summary>
    Friend _MaxSearchResult As Int16
    ''' <summary>
    ''' Command timeout value, default 90, overridden by the CommandTimeOut setting.
    ''' </summary>
    Friend _CommandTimeOut As Int16

    Private Sub initialCache()
        Try
            wsCache = HttpRuntime.Cache

            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection initialCache", "")
        Catch exp As Exception
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection initialCache Exception", "")
            mEx.CopyError(exp, True)
        Finally
            mEx.WriteLogs(False)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the caller for non-WCF calls in one of three ways. With no context at all it uses
    ''' the default login; with a SOAP request context it uses the UsernameToken; with a WCF
    ''' operation context it uses the identity name. Any exception makes it return Nothing, which
    ''' Connect treats as a failed login.
    ''' </summary>
    Private Function getWebUser() As ApiUser
        mEx.SetSource(New System.Diagnostics.StackFrame)
        Dim apiUser1 As New ApiUser
        Try
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser Start", "")
            Dim sUid As String = String.Empty
            Dim mApiCon As New ApiConnection(Base.UIBase.CPAppType.CollaborativeProjectingCmdCenter)

            Dim requestContext As SoapContext = RequestSoapContext.Current()
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "getWebUser after set requestContext variable", "")
            Dim oContext As OperationContext = OperationContext.Current()
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "getWebUser after set operationContext variable", "")
            If requestContext Is Nothing AndAlso oContext Is Nothing Then
                ' With AllowNonSoapRequest set to false, error -1100 is recorded with its raise
                ' flag set before the default login is attempted.
                If Not _AllowNonSoap Then
                    mEx.SetError(-1100, "", True, "") 'you are not authorized to use this request
                End If
                sUid = _DefaultLoginId

                mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser no requestContext and no OperationContext", "")
                apiUser1 = mApiCon.ValidateLoginUser(sUid)
            ElseIf Not requestContext Is Nothing Then
                Dim sPwd As String = ""
                ' Only the first UsernameToken is used. Its username is the user id, and its
                ' password carries the access token that Login issued.
                For Each objToken As Microsoft.Web.Services2.Security.Tokens.SecurityToken In requestContext.Security.Tokens
                    If TypeOf objToken Is Microsoft.Web.Services2.Security.Tokens.UsernameToken Then
                        sUid = CType(objToken, Microsoft.Web.Services2.Security.Tokens.UsernameToken).Username
                        mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, sUid, "SOAP User:")
                        sPwd = CType(objToken, Microsoft.Web.Services2.Security.Tokens.UsernameToken).Password
                        If Len(sPwd) = 0 Then
                            sPwd = ""
                            mEx.SetWarnings(-2003, "")
                        End If
                        Exit For
                    End If
                Next

                ''check value from soap header userId, it should be valid resourceId
                If Not IsValidId(sUid, False) Then
                    sUid = ""
                    mEx.SetError(-2001, "Can not find login user ID.", True, "")
                End If

                mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser has requestContext", "")
                ' With caching, the user comes from the entry Login stored under the bare user id.
                ' Without caching, the user is reloaded and given the supplied password as its
                ' AccessToken, so the timestamp check below reads that same token.
                If _UseCache Then
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser requestContext _UseCache", "")
                    apiUser1 = CType(RetrieveCache(sUid), ApiUser)
                Else
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser requestContext not _UseCache", "")
                    apiUser1 = mApiCon.getAPIUserById(sUid)
                    If apiUser1 IsNot Nothing AndAlso Len(apiUser1.UserId) > 0 Then
                        apiUser1.AccessToken = sPwd
                    End If
                End If

                ''check password against the issued token
                If apiUser1 IsNot Nothing Then
                    ' An empty password fails at once. With caching, the token must equal the
                    ' cached one exactly. Without caching, it must decrypt with the user id as
                    ' seed and begin with _PublicKey. For example, "webuser" followed by a
                    ' timestamp passes, while a value that fails to decrypt yields "" and fails.
                    Dim tokenOk As Boolean = Len(sPwd) > 0
                    If tokenOk AndAlso _UseCache Then
                        tokenOk = String.Equals(apiUser1.AccessToken, sPwd)
                    ElseIf tokenOk Then
                        Dim sSource As String = EnDecryptConnection(sPwd, False, apiUser1.UserId)
                        tokenOk = Len(sSource) > 0 AndAlso Left(sSource, Len(_PublicKey)) = _PublicKey
                    End If
                    If Not tokenOk Then
                        apiUser1 = Nothing
                        mEx.SetError(-2002, "", True, "")
                    End If
                End If

                ''check timestamp if password is valid
                If apiUser1 IsNot Nothing Then
                    ' Runs only when a lifetime is set. Because checkTimeStamp decodes the issue
                    ' time inside the token, a token older than _TokenExpiry seconds is rejected
                    ' here even if it matched above.
                    If _TokenExpiry > 0 AndAlso Not checkTimeStamp(apiUser1.UserId, apiUser1.AccessToken) Then
                        mEx.SetError(-2002, "", True, "")
                    End If
                End If
            ElseIf Not oContext Is Nothing Then
                ' WCF users are cached under "WCF:" plus the login id, which keeps them apart from
                ' SOAP entries keyed by the bare user id.
                sUid = Utility.GetLoginId(oContext.ServiceSecurityContext.PrimaryIdentity.Name)
                If _UseCache Then
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser operationContext _UseCache", "")
                    apiUser1 = CType(RetrieveCache(String.Format("WCF:{0}", sUid)), ApiUser)
                Else
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser operationContext not _UseCache call LoginForWCF", "")
                    apiUser1 = LoginForWCF(sUid)
                End If
            End If
        Catch ex As Exception
            mEx.CopyError(ex, False)
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser Exception", "")
            apiUser1 = Nothing
        Finally
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUser Finally", "")
            mEx.WriteLogs(False)
        End Try
        Return apiUser1
    End Function

    ''' <summary>
    ''' Resolves a WCF caller from the binding name, matched by suffix and ignoring case, then reads
    ''' the user from the cache under "WCF:"+id or logs it in. Returns Nothing when there is no
    ''' operation context, the binding is not recognised, no id was found, or an exception occurs.
    ''' </summary>
    Private Function getWebUserWCF() As ApiUser
        mEx.SetSource(New System.Diagnostics.StackFrame)
        Dim apiUser1 As ApiUser = Nothing
        Try
            Dim sUid As String = String.Empty
            Dim mApiCon As New ApiConnection(Base.UIBase.CPAppType.CollaborativeProjectingCmdCenter)

            Dim oContext As OperationContext = OperationContext.Current
            If (oContext IsNot Nothing) Then
                Dim strBinding = oContext.EndpointDispatcher.ChannelDispatcher.BindingName
                mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, String.Format("Binding: {0}", strBinding), "")

                ' Without SSO, the wsHttpBinding identity name is reduced to an e-mail by
                ' Utility.GetEmail. With SSO, or on the federation binding, the id comes from the
                ' SSO credential instead.
                If strBinding.EndsWith("wsHttpBinding", StringComparison.InvariantCultureIgnoreCase) AndAlso CommonServices.SSO.SSOUtility.IsSSO = False Then
                    sUid = Utility.GetEmail(oContext.ServiceSecurityContext.PrimaryIdentity.Name)

                ElseIf strBinding.EndsWith("wsHttpBinding", StringComparison.InvariantCultureIgnoreCase) AndAlso CommonServices.SSO.SSOUtility.IsSSO Then
                    ' SSO   
                    sUid = CommonServices.SSO.SSOUtility.SSOCredential()

                ElseIf strBinding.EndsWith("ws2007FederationHttpBinding", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Passive Client Federation (SSO)
                    sUid = CommonServices.SSO.SSOUtility.SSOCredential()

                ElseIf strBinding.EndsWith("basicHttpBinding", StringComparison.InvariantCultureIgnoreCase) Then
                    ' basicHttpBinding only identifies the three upload/download contracts, and
                    ' only when caching is on. The login id comes from a "UserName" message header
                    ' in the contract namespace, and any other contract leaves sUid empty.
                    Dim endPointDispatcher = oContext.EndpointDispatcher
                    If _UseCache Then
                        If endPointDispatcher.ContractName = "IRequestUploadDownload" _
                            OrElse endPointDispatcher.ContractName = "IKnowledgeManagementUploadDownload" _
                                OrElse endPointDispatcher.ContractName = "IKMVersionUploadDownload" Then

                            sUid = Utility.GetLoginId(oContext.IncomingMessageHeaders.GetHeader(Of String)("UserName", endPointDispatcher.ContractNamespace))
                        End If
                    Else
                        mEx.SetLogs(Base.UIBase.CPLogLevelType.Warning, String.Format("Caching is required for the {0} endpoint", endPointDispatcher.ContractName), "")
                    End If
                Else
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Warning, String.Format("Binding not supported: {0}", strBinding), "")
                End If

                ' An empty id only logs a warning and returns Nothing, so no login is attempted
                ' with a blank user.
                If (String.IsNullOrEmpty(sUid)) Then
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Warning, "Login user not found - check configuration", "")
                ElseIf (_UseCache) Then
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, String.Format("Retrieve user from cache - {0}", sUid), "")
                    apiUser1 = CType(RetrieveCache(String.Format("WCF:{0}", sUid)), ApiUser)
                Else
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, String.Format("Retrieve user from database - {0}", sUid), "")
                    apiUser1 = LoginForWCF(sUid)
                End If
            Else
                mEx.SetLogs(Base.UIBase.CPLogLevelType.Warning, "OperationContext not set", "")
            End If
        Catch ex As Exception
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.getWebUserWCF Exception", "")
            mEx.CopyError(ex, False)
            apiUser1 = Nothing
        End Try
        Return apiUser1
    End Function

    ''' <summary>
    ''' Encrypts _PublicKey, plus the current time when _TokenExpiry &gt; 0, using the user id as
    ''' seed. For example, with "webuser" and an expiry of 3600 the plaintext is "webuser" followed
    ''' by Now.ToString, which checkTimeStamp later parses back. An empty user id gives Nothing.
    ''' </summary>
    Private Function generateToken(ByVal userId As String) As String
        generateToken = Nothing
        If userId.Length > 0 Then
            Dim tokenSource As String = _PublicKey
            If _TokenExpiry > 0 Then
                ' Now.ToString follows the current culture, the same culture CDate uses when
                ' checkTimeStamp parses the time back on this server.
                tokenSource &= Now.ToString
            End If
            generateToken = EnDecryptConnection(tokenSource, True, userId)
        End If
    End Function

    ''' <summary>
    ''' The order matters: initial sets defaults, readConfig overrides them, and initialCache points
    ''' the shared wsCache at HttpRuntime.Cache.
    ''' </summary>
    Public Sub New()
        initial()
        readConfig()
        initialCache()
    End Sub

    ''' <summary>
    ''' Decrypts the stored web password for the login id and logs in with it. The returned user
    ''' gets a fresh token and expiry and is cached under its UserId, the key that getWebUser and
    ''' getToken look up. Returns Nothing when no password is stored, the login fails, or an
    ''' exception occurs.
    ''' </summary>
    Friend Function Login(ByVal userLoginId As String) As ApiUser
        Dim mApiCon As New ApiConnection(Base.UIBase.CPAppType.CollaborativeProjectingCmdCenter)
        Dim defaultCacheUser As ApiUser
        Dim trackingId As String

        Dim stack As New System.Diagnostics.StackFrame
        mEx.SetSource(stack)
        stack = Nothing

        Login = Nothing
        mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Login(userLoginId) Start", "")
        Try
            Dim sPwd As String = getWebPassword(userLoginId)
            If Len(sPwd) > 0 Then
                '''Try to LogUser Out to next LogUser In 
                RemoveCache(userLoginId)
                mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Login(userLoginId) call Login(userLoginId,Pwd)", "")
                defaultCacheUser = mApiCon.Login(userLoginId, sPwd)
                If Not defaultCacheUser Is Nothing AndAlso defaultCacheUser.LoginStatus Then
                    trackingId = generateToken(defaultCacheUser.UserId)
                    defaultCacheUser.AccessToken = trackingId
                    defaultCacheUser.TokenExpiry = CInt(_TokenExpiry)
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, CStr(_TokenExpiry), "TokenExpiry:")
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, CStr(_UseCache), "UseCache:")
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, CStr(_CacheExpiry), "CacheExpiry:")
                    If _TokenExpiry > 0 Then
                        ' For example, _TokenExpiry 3600 with a LoginTime of 09:00 gives a
                        ' TokenExpiryTime of 10:00.
                        defaultCacheUser.TokenExpiryTime = defaultCacheUser.LoginTime.AddSeconds(_TokenExpiry)
                        mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, defaultCacheUser.TokenExpiryTime.ToString, "Token will be expired on:")
                    End If

                    InsertCache(defaultCacheUser.UserId, defaultCacheUser)
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Login(userLoginId) after InsertCache()", "")
                    Login = defaultCacheUser
                End If
            End If
        Catch exp As Exception
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Login(userLoginId) Exception", "")
            mEx.CopyError(exp, False)
        Finally
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Login(userLoginId) Finally", "")
            mApiCon = Nothing
            defaultCacheUser = Nothing
            mEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Logs in a WCF caller. With SSO, the passed id is replaced by the SSO credential and the
    ''' password argument is a fixed string. Otherwise the stored web password is used together with
    ''' Utility.UsingSharedSecret. On success, and when caching is on, the user replaces any earlier
    ''' entry under "WCF:"+id.
    ''' </summary>
    Friend Function LoginForWCF(ByVal userLoginId As String) As ApiUser
        Dim mApiCon As New ApiConnection(Base.UIBase.CPAppType.CollaborativeProjectingCmdCenter)
        Dim defaultCacheUser As ApiUser

        Dim stack As New System.Diagnostics.StackFrame
        mEx.SetSource(stack)
        stack = Nothing

        LoginForWCF = Nothing
        Try
            If CommonServices.SSO.SSOUtility.IsSSO Then
                userLoginId = CommonServices.SSO.SSOUtility.SSOCredential()

                mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, $"SSO Credential: {userLoginId}", "")
                If _UseCache Then
                    RemoveCache(String.Format("WCF:{0}", userLoginId))
                End If

                mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "Before API LOGIN", "")
                defaultCacheUser = mApiCon.Login(userLoginId, "***NOT USED***")

                If Not defaultCacheUser Is Nothing AndAlso defaultCacheUser.LoginStatus Then
                    If _UseCache Then
                        InsertCache(String.Format("WCF:{0}", userLoginId), defaultCacheUser)
                    End If
                    LoginForWCF = defaultCacheUser
                End If
            Else
                Dim sPwd As String = getWebPassword(userLoginId)

                mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, Len(sPwd).ToString, "Len(sPwd):")
                If Len(sPwd) > 0 Then
                    If _UseCache Then
                        RemoveCache(String.Format("WCF:{0}", userLoginId))
                    End If
                    mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "Before API LOGIN", "")
                    defaultCacheUser = mApiCon.Login(userLoginId, sPwd, Utility.UsingSharedSecret)

                    If Not defaultCacheUser Is Nothing AndAlso defaultCacheUser.LoginStatus Then
                        If _UseCache Then
                            InsertCache(String.Format("WCF:{0}", userLoginId), defaultCacheUser)
                        End If
                        LoginForWCF = defaultCacheUser
                    End If
                End If
            End If
        Catch exp As Exception
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "LoginForWCF EXCEPTION", "LoginForWCF EXCEPTION:")
            mEx.CopyError(exp, False)
        Finally
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "LoginForWCF Finally", "LoginForWCF Finally:")
            mApiCon = Nothing
            defaultCacheUser = Nothing
            mEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Entry point for service methods: it resolves the user, then opens an ApiConnection for it
    ''' with ConnectFromWS, where 0 means success. On any failure it returns Nothing, with the error
    ''' copied into mEx.
    ''' </summary>
    Friend Function Connect() As ApiConnection
        Dim objUser As ApiUser
        Dim stack As New System.Diagnostics.StackFrame
        mEx.SetSource(stack)
        stack = Nothing
        Connect = Nothing
        Try
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Connect Start", "")
            Dim requestContext As OperationContext = OperationContext.Current()
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Connect after setting operationcontext variable", "")

            ' A current OperationContext means a WCF call. Without one, the SOAP or context-free
            ' path in getWebUser is taken.
            If requestContext Is Nothing Then
                objUser = getWebUser()
            Else
                objUser = getWebUserWCF()
            End If

            If objUser Is Nothing Then
                mEx.SetLogs(Base.UIBase.CPLogLevelType.Warning, "Connect to Web Service failed, please login again.", "")
            Else
                Dim mApiCon As New ApiConnection(Base.UIBase.CPAppType.CollaborativeProjectingCmdCenter)
                If mApiCon.ConnectFromWS(objUser) = 0 Then
                    Connect = mApiCon
                Else
                    mEx.CopyError(mApiCon.CPException, False)
                End If
            End If
        Catch exp As Exception
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Connect Exception", "")
            mEx.CopyError(exp, False)
        Finally
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, "WSConnection.Connect Finally", "")
            objUser = Nothing
            mEx.WriteLogs(False)
        End Try
    End Function

    ''' <summary>
    ''' Runs API_ValidateUser with webLoginId as the e-mail address, reads only the first row, and
    ''' decrypts its WebPassword using the row's ResourceId as seed. Returns "" when there is no
    ''' row, no stored password, or any error, and callers treat "" as unable to log in.
    ''' </summary>
    Friend Function getWebPassword(ByVal webLoginId As String) As String
        Dim apiCon As New ApiConnection(Base.UIBase.CPAppType.CollaborativeProjectingCmdCenter)
        Dim stack As New System.Diagnostics.StackFrame
        mEx.SetSource(stack)
        stack = Nothing
        Dim dbParams As ArrayList
        Dim dbAccess As DBAccess
        Dim ds As DataSet
        Dim sPwd As String = ""
        Try
            mEx.SetLogs(Base.UIBase.CPLogLevelType.Info, webLoginId, "WebLoginId")

            dbParams = New ArrayList
            dbParams.Add(New CPDBParameter("@EmailAddress", DbType.String, webLoginId))
            dbAccess = New DBAccess(apiCon.ConnectionString, "SqlClient")

            ds = dbAccess.ExecuteDataSet("API_ValidateUser", dbParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)

            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim apiSysUser As New ApiUser
                ' The Guid ResourceId becomes the string user id that is then used as the
                ' decryption seed.
                apiSysUser.UserId = COMUtility.Guid2String(CType(ds.Tables(0).Rows(0).Item("ResourceId"), Guid))
                sPwd = ds.Tables(0).Rows(0).Item("WebPassword").ToString
                ds.Dispose()
                Dim uid As String = apiSysUser.UserId
                If uid.Length > 0 And sPwd.Length > 0 Then
                    sPwd = EnDecryptConnection(sPwd, False, uid)
                End If
            End If
        Catch exp As Exception
            mEx.CopyError(exp, False)
            sPwd = ""
        Finally
            dbParams = Nothing
            ds = Nothing
            getWebPassword = sPwd
        End Try
    End Function

    ''' <summary>
    ''' With caching, returns the token issued at Login and records error -2001 when no user or
    ''' token is cached. Without caching, it generates a new token, which carries the current time
    ''' when a token expiry is set.
    ''' </summary>
    Friend Function getToken(ByVal resourceId As String) As String
        Dim stack As New System.Diagnostics.StackFrame
        mEx.SetSource(stack)
        stack = Nothing
        getToken = ""
        Try
            If _UseCache Then
                Dim objUser As ApiUser = CType(RetrieveCache(resourceId), ApiUser)
                If objUser Is Nothing OrElse objUser.AccessToken.Length = 0 Then
                    mEx.SetError(-2001, "Token invalid for user [" & resourceId & "].", True, "")
                Else
                    getToken = objUser.AccessToken
                End If
            Else
                getToken = generateToken(resourceId)
            End If

        Catch exp As Exception
            mEx.CopyError(exp, True)
            getToken = ""
        End Try
    End Function

    ''' <summary>
    ''' Decrypts the token with uid as seed and treats everything after the _PublicKey prefix as the
    ''' issue time; the token is valid until that time plus _TokenExpiry seconds has passed. For
    ''' example, with prefix "webuser", expiry 3600 and issue at 09:00, it is accepted up to 10:00
    ''' and rejected after. Text that is not a date throws into the catch, which returns False.
    ''' </summary>
    Friend Function checkTimeStamp(ByVal uid As String, ByVal pwd As String) As Boolean
        ''pwd=encrypt(PublicKey & timestamp, uid)
        Try
            If _TokenExpiry = 0 Then Return True
            If Len(pwd) > 0 Then
                pwd = EnDecryptConnection(pwd, False, uid)
                If Len(pwd) > Len(_PublicKey) Then
                    If CDate(Mid(pwd, Len(_PublicKey) + 1)).AddSeconds(_TokenExpiry) >= Now Then
                        Return True
                    End If
                End If
            End If

            mEx.SetError(-2002, "", False, "")

        Catch exp As Exception
            mEx.CopyError(exp, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' All three cache helpers lowercase the key, so "WCF:Bob" and "wcf:bob" reach the same entry.
    ''' Any existing entry is removed first, because Cache.Add leaves an existing key unchanged.
    ''' </summary>
    Friend Function InsertCache(ByVal key As String, ByVal value As Object) As Integer
        key = key.ToLower()
        If wsCache.Item(key) IsNot Nothing Then
            wsCache.Remove(key)
        End If
        If _UseCache Then
            Dim sec As Double = 300
            ' After readConfig's clamp the value is already within this range, so the 300-second
            ' default applies only to values outside it.
            If _CacheExpiry >= 0 And _CacheExpiry <= 31536000 Then
                sec = _CacheExpiry
            End If
            ' With sliding expiration, each read of the item renews its lifetime, so an active
            ' user stays cached. NotRemovable keeps entries from being evicted under memory
            ' pressure, but they still expire.
            wsCache.Add(key, value, Nothing, Cache.NoAbsoluteExpiration,
                        TimeSpan.FromSeconds(sec), CacheItemPriority.NotRemovable, Nothing)
        End If

    End Function

    ''' <summary>
    ''' Returns the object cached under the lowercased key, or Nothing when it is absent or has
    ''' expired.
    ''' </summary>
    Friend Shared Function RetrieveCache(ByVal key As String) As Object
        key = key.ToLower()
        If wsCache.Item(key) Is Nothing Then
            Return Nothing
        Else
            Return wsCache.Item(key)
        End If
    End Function

    ''' <summary>
    ''' Returns the removed object, or Nothing when the key was not present.
    ''' </summary>
    Friend Shared Function RemoveCache(ByVal key As String) As Object
        key = key.ToLower()
        Return wsCache.Remove(key)
    End Function

    ''' <summary>
    ''' Encrypts or decrypts using a key generated from sSeed, with a fixed default seed when none
    ''' is given. Callers pass a user id, so each user's tokens and passwords use that user's own
    ''' key. Any failure returns String.Empty, which callers read as an invalid value.
    ''' </summary>
    Friend Shared Function EnDecryptConnection(ByVal connectionString As String, ByVal bEncrypt As Boolean, Optional ByVal sSeed As String = "") As String
        Dim crypto As New CommonServices.Crypto
        Dim strValue As String
        Try
            If sSeed.Length = 0 Then
                sSeed = "{YOUR-DEFAULT-SEED}"
            End If
            crypto.GenerateKey(sSeed)

            If bEncrypt Then
                strValue = crypto.Encrypt(connectionString)
            Else
                strValue = crypto.Decrypt(connectionString)
            End If

            crypto = Nothing
            EnDecryptConnection = strValue
        Catch
            EnDecryptConnection = String.Empty
        End Try
    End Function

End Class
