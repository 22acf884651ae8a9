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

End Module
