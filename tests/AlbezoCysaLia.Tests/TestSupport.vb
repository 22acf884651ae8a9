Imports System.Configuration
Imports System.IO
Imports Albezo.Base.UIBase
Imports Xunit

' The tests share the API's static message catalog, CSLA's global context and one log folder: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests' App.config holds, and helpers around it.
''' </summary>
Friend Module TestSupport

    ''' <summary>The seed ApiConnection encrypts and decrypts connection strings with (a placeholder, as in the code).</summary>
    Friend Const ApiConnectionSeed As String = "<CRYPTO_KEY_SEED>"

    ''' <summary>
    ''' The same unreachable server encrypted with the seed of 011's data access (CPProviderFactory), which
    ''' ApiConnection's own queries go through. The placeholder seeds of the parts differ in this build,
    ''' so one SQLSettings value cannot serve both.
    ''' </summary>
    Friend Const DataAccessSettings As String = "YpOybK5WB+7VUjISxCFvaelXXvT6I2lVf8RSdou/TMx09rEXuGN8gyMnElxFzqaFV0u5OTPew35imU/ayfRO4nUyLUQZHYBff/0kPE/mi2G+OG5YsIoFJSKCn10BQnRp"

    ''' <summary>The folder App.config's LogFilePath names.</summary>
    Friend ReadOnly Property LogFolder As String
        Get
            Return ConfigurationManager.AppSettings("LogFilePath")
        End Get
    End Property

    Friend ReadOnly Property SQLSettings As String
        Get
            Return ConfigurationManager.AppSettings("SQLSettings")
        End Get
    End Property

    Friend Function Decrypt(ByVal seed As String, ByVal cipherText As String) As String
        Using oCrypto As New Albezo.CommonServices.Crypto
            oCrypto.GenerateKey(seed)
            Return oCrypto.Decrypt(cipherText)
        End Using
    End Function

    ''' <summary>
    ''' A connection as the web service makes one: the production-interface type reads SQLSettings from
    ''' the configuration, and ConnectFromWS takes the user the service has already checked.
    ''' </summary>
    Friend Function ConnectedAsWebService() As ApiConnection
        StartHost()
        Dim con As New ApiConnection(CPAppType.ProductionInterface)
        Dim user As New ApiUser()
        user.UserId = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"
        user.LoginId = "pm@albezo.test"
        user.LoginPassword = "secret"
        con.ConnectFromWS(user)
        Return con
    End Function

    Private _hostStarted As Boolean

    ''' <summary>
    ''' Once, as the web service does at start: the logging and exception policies the business
    ''' objects hand their failures to, from the configuration.
    ''' </summary>
    Friend Sub StartHost()
        If _hostStarted Then Exit Sub
        Directory.CreateDirectory(LogFolder)
        Albezo.CommonServices.EnterpriseLibrary.Initialize()
        _hostStarted = True
    End Sub

    ''' <summary>
    ''' The server settings the running service holds in its cache, so the API objects fetch none from SQL Server.
    ''' </summary>
    Friend Sub CacheServerSettings()
        Albezo.CommonServices.CPCache.MemCacheExtension.CachePut(New Albezo.CommonServices.Shared.ServerSettingsInfoDTO With {.AlternateNameSeparator = ", ", .LoginServicesPath = "login", .SwaggerUIPath = "swagger/ui", .SwaggerPath = "swagger"},
                                   Albezo.CommonServices.CPCache.CacheKeys.ServerSettingsInfo, Albezo.CommonServices.CPCache.CacheRegion.EternalWithEvictionHigh, Nothing, False, True, Albezo.CommonServices.CPCache.CacheSerializer.Xml)
    End Sub

    ''' <summary>Today's API log file (the web service writes "ws" + yyMMdd + ".log").</summary>
    Friend Function TodaysLogFile() As String
        Return Path.Combine(LogFolder, "ws" & Format(Today, "yyMMdd") & ".log")
    End Function

End Module
