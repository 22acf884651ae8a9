Imports System.Data.SqlClient
Imports Albezo.CommonServices.CPCache
Imports Xunit

' The tests share cache regions and the thread culture: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests' App.config holds, and helpers around it.
''' </summary>
Friend Module TestSupport

    ''' <summary>
    ''' The connection string App.config's SQLSettings holds encrypted: a SQL Server that does not
    ''' answer, so a database call gets as far as opening it and fails there.
    ''' </summary>
    Friend Const UnreachableServer As String = "Data Source=127.0.0.1,1;Initial Catalog=Albezo;User ID=albezo;Password=albezo;Connect Timeout=1"

    Friend ReadOnly ResourceId As String = "{30000003-0000-0000-0000-000000000031}"
    Friend ReadOnly SessionId As String = "{30000003-0000-0000-0000-000000000032}"

    Private _serverMessage As String

    ''' <summary>
    ''' The message SqlClient gives when the configured server cannot be opened, without the
    ''' provider's error details (which vary with how the connection failed).
    ''' </summary>
    Friend ReadOnly Property ServerMessage As String
        Get
            If _serverMessage Is Nothing Then
                Try
                    Using conn As New SqlConnection(UnreachableServer)
                        conn.Open()
                    End Using
                Catch ex As SqlException
                    _serverMessage = ex.Message.Split({" (provider:"}, StringSplitOptions.None)(0)
                End Try
            End If
            Return _serverMessage
        End Get
    End Property

    ''' <summary>
    ''' True when the action failed opening the configured SQL Server: a SqlException in the chain,
    ''' or its message passed on by code that wraps errors in a plain Exception.
    ''' </summary>
    Friend Function ReachesServer(ByVal action As Action) As Boolean
        Try
            action()
        Catch ex As Exception
            Dim e As Exception = ex
            While e IsNot Nothing
                If TypeOf e Is SqlException OrElse e.Message.Contains(ServerMessage) Then Return True
                e = e.InnerException
            End While
            Throw
        End Try
        Return False
    End Function

    Friend Function Token() As Core.SecurityToken
        Return New Core.SecurityToken(ResourceId, SessionId, Core.SecurityToken.SecurityTokenType.Enterprise)
    End Function

    ''' <summary>
    ''' The feature codes of the token's resource as the feature cache holds them (what
    ''' FindAllFeaturesByResource gave): each code with the browsers it holds for.
    ''' </summary>
    Friend Sub GrantFeatures(ParamArray codes As String())
        Dim features As New Dictionary(Of String, String)
        For Each code As String In codes
            features(code) = "ECF"
        Next
        MemCache(Of Dictionary(Of String, String)).CachePut(New Guid(ResourceId).ToString().ToUpper(), features, CacheRegion.ResourceFeature, Nothing, False, True, CacheSerializer.Json)
    End Sub

    ''' <summary>The unilingual setting a site reads from its version table, as the cache keeps it.</summary>
    Friend Sub MultilingualSite()
        MemCacheExtension.CachePut("All", CacheKeys.Unilingual, CacheRegion.Strings, Nothing, False, True, CacheSerializer.None)
    End Sub

End Module
