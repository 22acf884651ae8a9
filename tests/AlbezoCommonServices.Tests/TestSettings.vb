Imports System.Configuration
Imports Xunit

' The tests change the thread culture and cache regions: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests' App.config holds, and helpers around it.
''' </summary>
Friend Module TestSettings

    ''' <summary>The seed CPProviderFactory decrypts SQLSettings with (a placeholder, as in the code).</summary>
    Friend Const ConnectionSeed As String = "{CONNECTION-STRING-KEY-SEED}"

    ''' <summary>
    ''' The connection string that App.config's SQLSettings holds encrypted: a SQL Server that does
    ''' not answer, so a database call gets as far as opening it and fails there at once.
    ''' </summary>
    Friend Const UnreachableServer As String = "Data Source=127.0.0.1,1;Initial Catalog=Albezo;User ID=albezo;Password=albezo;Connect Timeout=1"

    Friend ReadOnly Property SQLSettings As String
        Get
            Return ConfigurationManager.AppSettings("SQLSettings")
        End Get
    End Property

    Friend Function Encrypt(ByVal seed As String, ByVal plainText As String) As String
        Using oCrypto As New Crypto
            oCrypto.GenerateKey(seed)
            Return oCrypto.Encrypt(plainText)
        End Using
    End Function

End Module
