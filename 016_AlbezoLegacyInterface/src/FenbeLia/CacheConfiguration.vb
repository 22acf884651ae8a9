' Holds cache settings: Redis connection options, a cache index, disabled regions and whether
' cache misses are logged.
Imports StackExchange.Redis
Namespace FenbeLia
Public Class CacheConfiguration
    ''' <summary>
    ''' Starts with empty options and an empty region list rather than Nothing.
    ''' </summary>
    Public Sub New()
        RedisConfigurationOptions = New ConfigurationOptions()
        DisabledRegions = New List(Of String)()
    End Sub

    Public Property RedisConfigurationOptions As ConfigurationOptions
    Public Property CacheIndex As Integer
    Public Property DisabledRegions As IEnumerable(Of String)
    Public Property LogCacheMisses As Boolean
End Class
End Namespace
