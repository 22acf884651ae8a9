Imports System.Configuration
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Web
Imports Xunit

' The tests change the thread culture and share the cache: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests' App.config holds, and helpers around it.
''' </summary>
Friend Module TestSettings

    ''' <summary>The key COMUtils.DecryptString opens connection strings with (a placeholder, as in the code).</summary>
    Friend Const ConnectionKey As String = "{CONNECTION-STRING-KEY-PLACEHOLDER}"

    ''' <summary>
    ''' The connection string App.config's DSN holds encrypted: a SQL Server that does not answer,
    ''' so a database call gets as far as opening it and fails there at once.
    ''' </summary>
    Friend Const UnreachableServer As String = "Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=Albezo;User ID=albezo;Password=albezo;Connect Timeout=1"

    Friend Function Encrypt(ByVal key As String, ByVal plainText As String) As String
        Using oCrypto As New Albezo.CommonServices.Crypto
            oCrypto.GenerateKey(key)
            Return oCrypto.Encrypt(plainText)
        End Using
    End Function

    ''' <summary>
    ''' Starts System.Web's runtime, as a call that reaches HttpRuntime.Cache does. On Mono, the
    ''' runtime puts its web configuration system in the place of the client one when it starts, and
    ''' outside a web host that one has no appSettings: the client system, which reads this
    ''' assembly's config, is put back.
    ''' </summary>
    Friend Sub StartWebRuntime()
        Dim field As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim clientSystem As Object = field?.GetValue(Nothing)
        RuntimeHelpers.RunClassConstructor(GetType(HttpRuntime).TypeHandle)
        If clientSystem IsNot Nothing Then field.SetValue(Nothing, clientSystem)
    End Sub

End Module
