' Gives typed access to a cache keyed by string and region. Extension methods on any value forward
' to MemCache(Of T), whose shared members forward in turn to the non-generic MemCache.Get, Put and
' CacheClearRegion with T as type argument. Each get and put has a CacheRegion overload, which
' passes region.ToString() as the name, and a String overload that takes the name directly.
' Serialization defaults to NetDataContractSerializer, and compression is off unless asked for.
' DeepCopy clones serializable values with a BinaryFormatter round trip.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Namespace FenbeLia
    <System.Runtime.CompilerServices.Extension()> _
    Public Module MemCacheExtension

#Region "Extension functions"
        ''' <summary>
        ''' Performs a Single object cache get
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function CacheGet(Of T)(ByVal value As T, ByVal key As String, ByVal region As CacheRegion, Optional ByVal decompress As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer) As T
            ' The receiver is never read and only fixes T. So x.CacheGet(key, region) works while
            ' x is still Nothing, and it returns the cached item for the caller to assign.
            Return MemCache(Of T).CacheGet(key, region, decompress, cacheSerializer)
        End Function

        ''' <summary>
        ''' Performs a Single object cache get
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function CacheGet(Of T)(ByVal value As T, ByVal key As String, ByVal region As String, Optional ByVal decompress As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer) As T
            ' Same lookup with the region given by name; the receiver again only fixes T.
            Return MemCache(Of T).CacheGet(key, region, decompress, cacheSerializer)
        End Function

        ''' <summary>
        ''' Performs a Single object cache put
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()> _
        Public Sub CachePut(Of T)(ByVal value As T, ByVal key As String, ByVal region As CacheRegion, Optional ByVal timeout As System.TimeSpan? = Nothing, Optional ByVal compress As Boolean = False, Optional ByVal synchronous As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer)
            ' Here the receiver is what gets stored under key. The optional settings pass to
            ' MemCache.Put as given.
            MemCache(Of T).CachePut(key, value, region, timeout, compress, synchronous, cacheSerializer)
        End Sub

        ''' <summary>
        ''' Performs a Single object cache put
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()> _
        Public Sub CachePut(Of T)(ByVal value As T, ByVal key As String, ByVal region As String, Optional ByVal timeout As System.TimeSpan? = Nothing, Optional ByVal compress As Boolean = False, Optional ByVal synchronous As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer)
            MemCache(Of T).CachePut(key, value, region, timeout, compress, synchronous, cacheSerializer)
        End Sub

        ''' <summary>
        ''' Clears a whole region by name, always with publish True. The receiver only fixes T.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()> _
        Public Sub CacheRemoveRegion(Of T)(ByVal value As T, ByVal region As String)
            MemCache(Of T).CacheRemoveRegion(region, True)
        End Sub

        <System.Runtime.CompilerServices.Extension()> _
        Public Function DeepCopy(Of T)(ByVal value As T) As T
            ' A type not marked serializable comes back as the same reference, not a copy. This
            ' check runs before the null check.
            If Not GetType(T).IsSerializable Then
                Return value
            End If

            If Object.ReferenceEquals(value, Nothing) Then
                Return Nothing
            End If

            ' Serializes into memory, rewinds to the start, then deserializes a new object graph
            ' that shares no references with value.
            Dim formatter As New BinaryFormatter()
            Using stream As New MemoryStream()
                formatter.Serialize(stream, value)
                stream.Seek(0, SeekOrigin.Begin)
                Return DirectCast(formatter.Deserialize(stream), T)
            End Using
        End Function
#End Region

    End Module

    ''' <summary>
    ''' The private constructor stops instances. T only selects the typed calls on the non-generic
    ''' MemCache.
    ''' </summary>
    Public NotInheritable Class MemCache(Of T)
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Bulk reads take an optional key prefix and return key/value pairs typed as T.
        ''' </summary>
        Public Shared Function CacheBulkGet(ByVal keys As IEnumerable(Of String), ByVal region As CacheRegion, Optional ByVal decompress As Boolean = False, Optional ByVal prefix As String = "", Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer) As IEnumerable(Of KeyValuePair(Of String, T))
            Return MemCache.Get(Of T)(keys, region.ToString(), decompress, prefix, cacheSerializer)
        End Function

        Public Shared Function CacheBulkGet(ByVal keys As IEnumerable(Of String), ByVal region As String, Optional ByVal decompress As Boolean = False, Optional ByVal prefix As String = "", Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer) As IEnumerable(Of KeyValuePair(Of String, T))
            Return MemCache.Get(Of T)(keys, region, decompress, prefix, cacheSerializer)
        End Function

        ''' <summary>
        ''' Bulk writes take a prefix but, unlike CachePut, no synchronous flag.
        ''' </summary>
        Public Shared Sub CacheBulkPut(ByVal keyValuePairs As IEnumerable(Of KeyValuePair(Of String, T)), ByVal region As CacheRegion, Optional ByVal timeout As TimeSpan? = Nothing, Optional ByVal compress As Boolean = False, Optional ByVal prefix As String = "", Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer)
            MemCache.Put(Of T)(keyValuePairs, region.ToString(), timeout, compress, prefix, cacheSerializer)
        End Sub

        Public Shared Sub CacheBulkPut(ByVal keyValuePairs As IEnumerable(Of KeyValuePair(Of String, T)), ByVal region As String, Optional ByVal timeout As TimeSpan? = Nothing, Optional ByVal compress As Boolean = False, Optional ByVal prefix As String = "", Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer)
            MemCache.Put(Of T)(keyValuePairs, region, timeout, compress, prefix, cacheSerializer)
        End Sub

        Public Shared Function CacheGet(ByVal key As String, ByVal region As CacheRegion, Optional ByVal decompress As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer) As T
            Return MemCache.Get(Of T)(key, region.ToString(), decompress, cacheSerializer)
        End Function

        Public Shared Function CacheGet(ByVal key As String, ByVal region As String, Optional ByVal decompress As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer) As T
            Return MemCache.Get(Of T)(key, region, decompress, cacheSerializer)
        End Function

        Public Shared Sub CachePut(ByVal key As String, ByVal value As T, ByVal region As CacheRegion, Optional ByVal timeout As TimeSpan? = Nothing, Optional ByVal compress As Boolean = False, Optional ByVal synchronous As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer)
            MemCache.Put(Of T)(key, value, region.ToString(), timeout, compress, synchronous, cacheSerializer)
        End Sub

        Public Shared Sub CachePut(ByVal key As String, ByVal value As T, ByVal region As String, Optional ByVal timeout As TimeSpan? = Nothing, Optional ByVal compress As Boolean = False, Optional ByVal synchronous As Boolean = False, Optional ByVal cacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer)
            MemCache.Put(Of T)(key, value, region, timeout, compress, synchronous, cacheSerializer)
        End Sub

        ''' <summary>
        ''' publish defaults to True, matching the extension method CacheRemoveRegion.
        ''' </summary>
        Public Shared Sub CacheRemoveRegion(ByVal region As String, Optional ByVal publish As Boolean = True)
            MemCache.CacheClearRegion(region, publish)
        End Sub

    End Class

End Namespace
