Imports System.Runtime.Serialization
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports System.IO
Imports System.Text
Imports Ionic.Zip
Imports System.EnterpriseServices
Imports StackExchange.Redis
Imports System.Web.HttpContext
Imports System.Configuration

Namespace FenbeLia

    Public Module MemCache

        Private Enum AlbezoEventSource
            Albezo
            ReportDesigner
            SystemManager
            LegacyInterface
            CPSQLDependency
            AlbezoMail
            CPGuestLicenses
            AldaNo
            CPExportPublishing
            CPControls
        End Enum

        Friend Const DefaultCacheSerializer As CacheSerializer = CacheSerializer.NetDataContractSerializer

#Region "Private Constants"
        ' Error messages when using CacheServers config value for Redis.
        Private Const CacheIndexConfigError As String = "cache.Index: Index cannot be a negative number."
        Private Const CacheServerConfigError As String = "cache.Servers: Must contain both server name and port number. I.e. redisProd1:6379."
        ' Name of channel used to clear regions.
        Private Const ClearRegionChannel As String = "CacheClearRegion"
        Private Const ExternalRegions As String = "ExternalRegions"
        ' Make explicit that we intend read operations to prefer replicas (falling back to the master is allowed).
        Private Const ReadFlags As CommandFlags = CommandFlags.PreferSlave
        ' Name of channel used to remove item from in-process caches.
        Private Const RemoveCacheItemChannel As String = "CacheRemoveItem"
        ' Make explicit that we intend operations run against the master
        Private Const WriteFlags As CommandFlags = CommandFlags.DemandMaster
#End Region

#Region "Private Shared Fields"
        ' Read and store the cache enabled value statically so we don't have to parse it on every cache access.
        Private ReadOnly CacheEnabled As Boolean = False
        ' In-process memory cache of values.
        Private ReadOnly InprocessCache As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, Object))
        ' Lazy-intantiate connection muliplexer which initializes once and only as-needed.
        Private ReadOnly LazyConnectionMutiplexer As New Lazy(Of ConnectionMultiplexer)(AddressOf InitializeCacheClient)
        Private ReadOnly LazySubscriptionHandlers As New Lazy(Of Object)(AddressOf InitializeSubscriptionHandlers)
        Private ReadOnly LocalCacheRegions As ICollection(Of String) = New HashSet(Of String)
        ' Unique process identifier used to filter out cache change events raised by this process.
        Private ReadOnly ProcessId As Guid = Guid.NewGuid
        Private ReadOnly SerializerSettingsJson As New JsonSerializerSettings() With {.ConstructorHandling = ConstructorHandling.AllowNonPublicDefaultConstructor}
#End Region

#Region "Private Shared Properties"
        Private _configurationOptions As CacheConfiguration
#End Region

        ' Reads whether the cache is enabled.
        Sub New()
            Boolean.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.Enabled"), CacheEnabled)
        End Sub

#Region "Public Functions"

        Public Function GetInProcessRegions() As IEnumerable(Of String)
            Return LocalCacheRegions
        End Function

        Public Function GetObjectCount(region As String) As Long
            If String.IsNullOrEmpty(region) Then
                Throw New ArgumentNullException(NameOf(region))
            End If

            Dim db As IDatabase = GetDatabase()

            If db Is Nothing Then
                Return 0
            Else
                Return db.HashLength(region)
            End If
        End Function

        ''' <summary> Gets all regions for which at least one item is cached and stored as out-of-process
        ''' cache objects </summary>
        ''' <returns>
        ''' An <see cref="IEnumerable(Of String)"/> containing out-of-proces region names
        '''     , or an empty <see cref="IEnumerable(Of String)"/> if none are retrieved
        ''' </returns>
        Public Function GetOutOfProcessRegions() As IEnumerable(Of String)
            Dim db As IDatabase = GetDatabase()

            If db Is Nothing Then
                Return New List(Of String)
            Else
                Return From value As RedisValue
                       In db.SetMembers(ExternalRegions)
                       Select member = value.ToString
            End If
        End Function

        ''' <summary>
        ''' Removes all items in the region
        ''' </summary>
        ''' <param name="region">
        ''' type=CacheRegion
        ''' the region to clear
        ''' </param>
        ''' <param name="publish">
        ''' type=System.Boolean
        ''' see overview
        ''' default = true
        ''' </param>
        Public Sub CacheClearRegion(region As CacheRegion, Optional publish As Boolean = True)
            CacheClearRegion(region.ToString, publish)
        End Sub

        ''' <summary>
        ''' Removes all items in the region
        ''' </summary>
        ''' <param name="region">
        ''' type=System.String
        ''' the region to clear
        ''' </param>
        ''' <param name="publish">
        ''' type=System.Boolean
        ''' see overview
        ''' default = true
        ''' </param>
        ''' <remarks>
        ''' Only inprocess regions can be published remotely, out of process regions
        ''' are accessable by all servers, so clearing them will update all servers 
        ''' automatically.
        ''' </remarks>
        Public Sub CacheClearRegion(region As String, Optional publish As Boolean = True)
            If String.IsNullOrEmpty(region) Then
                Throw New ArgumentNullException(NameOf(region))
            End If

            Try
                ' Try to get the database.
                Dim db As IDatabase = GetDatabase()

                Dim isInProcess As Boolean = LocalCacheRegions.Contains(region)

                If publish AndAlso isInProcess Then
                    PublishClearRegion(region)
                End If

                If isInProcess Then
                    Dim regionDictionary As ConcurrentDictionary(Of String, Object) = Nothing

                    If InprocessCache.TryGetValue(region, regionDictionary) Then
                        regionDictionary.Clear()
                    End If
                End If

                ' If we do not have cache running then we are done.  Exit.
                If db Is Nothing Then
                    Return
                End If

                db.KeyDeleteAsync(region)

                ' Remove region from external regions list.
                ' Kept so we can know what regions exist for clearing all regions and clearing individual regions locally.
                ' Do not do in-process handle removing the region or else it would result in a deadlock
                If Not isInProcess Then
                    db.SetRemoveAsync(ExternalRegions, region)
                End If


            Catch ex As Exception
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Removes an item off the cache
        ''' </summary>
        ''' <param name="key">
        ''' type="System.String"
        ''' The key of the item to remove
        ''' </param>
        ''' <param name="region">
        ''' type=CacheRegion
        ''' The cache region to use
        ''' </param>
        ''' <remarks>
        ''' </remarks>
        Public Sub CacheRemove(key As String, region As CacheRegion, Optional publish As Boolean = True)
            RemoveCacheItem(key, region.ToString, publish)
        End Sub

        ''' <summary>
        ''' Removes an item off the cache
        ''' </summary>
        ''' <param name="key">
        ''' type="System.String"
        ''' The key of the item to remove
        ''' </param>
        ''' <param name="region">
        ''' type=System.String
        ''' The cache region to use
        ''' </param>
        ''' <remarks>
        ''' </remarks>
        Public Sub CacheRemove(key As String, region As String, Optional publish As Boolean = True)
            RemoveCacheItem(key, region, publish)
        End Sub

        ''' <summary>
        ''' Removes items off the cache
        ''' </summary>
        ''' <param name="keys">
        ''' type="System.String"
        ''' The keys of the item to remove
        ''' </param>
        ''' <param name="region">
        ''' type=CacheRegion
        ''' The cache region to use
        ''' </param>
        ''' <remarks>
        ''' </remarks>
        Public Sub CacheRemove(keys As IEnumerable(Of String), region As CacheRegion, Optional publish As Boolean = True)
            For Each key As String In keys
                RemoveCacheItem(key, region.ToString, publish)
            Next
        End Sub

#End Region

#Region "Friend Functions"
        Friend Sub Put(Of T)(key As String, value As T, region As String, Optional timeout As TimeSpan? = Nothing, Optional compress As Boolean = False, Optional synchronous As Boolean = False, Optional cacheSerializer As CacheSerializer = DefaultCacheSerializer)
            If String.IsNullOrEmpty(key) Then
                Throw New ArgumentNullException(NameOf(key))
            End If

            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            If String.IsNullOrEmpty(region) Then
                Throw New ArgumentNullException(NameOf(region))
            End If

            Try
                Dim db As IDatabase = GetDatabase()

                ' If we do not have cache running then we are done.  Exit.
                If db Is Nothing Then
                    Return
                End If

                Dim item = GetCacheItem(value, timeout)

                ' Add value to the local cache if the region allows it.
                If LocalCacheRegions.Contains(region) Then
                    AddUpdateInprocessCachedItem(region, key, item)

                    PublishRemoveCacheItem(key, region)
                Else
                    ' Add value to the external caches list for after a logoff.
                    db.SetAddAsync(ExternalRegions, region, WriteFlags)
                End If

                Dim serializer As Func(Of Tuple(Of T, Long), Boolean, String) = GetSerializer(Of T)(cacheSerializer)

                ' Add value to the remote cache.
                Dim operation As System.Threading.Tasks.Task = db.HashSetAsync(
                        region,
                        New HashEntry() {
                            New KeyValuePair(Of RedisValue, RedisValue)(key, serializer(item, compress))
                        },
                        WriteFlags
                    )

                If synchronous Then
                    operation.Wait()
                End If
            Catch ex As Exception
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex)
            End Try
        End Sub

        ''' <summary> Inserts multiple cache items </summary>
        ''' <typeparam name="T"> The type of the items to cache </typeparam>
        ''' <param name="values"> The values to cache </param>
        ''' <param name="region"> The cache region to use </param>
        ''' <param name="timeout"> A 'TimeSpan' specifying when the value expires </param>
        ''' <param name="compress"> Set to '<c>True</c> to compress the value being cached
        ''' , otherwise set to '<c>False</c> </param>
        ''' <param name="prefix"> A 'String' specifying a character prefix to add to each key being cached </param>
        ''' <param name="cacheSerializer"> The type of serialization to use or Nothing to use the default serializer </param>
        Friend Sub Put(Of T)(values As IEnumerable(Of KeyValuePair(Of String, T)), region As String, Optional timeout As TimeSpan? = Nothing, Optional compress As Boolean = False, Optional prefix As String = "", Optional cacheSerializer As CacheSerializer = DefaultCacheSerializer)
            If values Is Nothing Then
                Throw New ArgumentNullException(NameOf(values))
            End If

            If String.IsNullOrEmpty(region) Then
                Throw New ArgumentNullException(NameOf(region))
            End If

            If prefix Is Nothing Then
                Throw New ArgumentNullException(NameOf(prefix))
            End If

            Try
                Dim db As IDatabase = GetDatabase()

                ' If we do not have cache running then we are done.  Exit.
                If db Is Nothing Then
                    Return
                End If

                ' Start with the Distinct collection because duplicate keys without a "fast match" method (e.g. a dictionary etc.)
                ' can slow this down significantly - just getting the list of unique entries is far faster then looping repeatedly
                ' to check for values already added
                Dim valueItems = values.Distinct().Select(
                        Function(x) New KeyValuePair(Of String, Tuple(Of T, Long))(x.Key, GetCacheItem(x.Value, timeout))
                    ).ToList()

                If Not valueItems.Any Then
                    Return
                End If

                ' Add value to the local cache if the region allows it.
                If LocalCacheRegions.Contains(region) Then
                    For Each item In valueItems
                        AddUpdateInprocessCachedItem(region, item.Key, item.Value)

                        PublishRemoveCacheItem(item.Key, region)
                    Next
                Else
                    ' Add value to the external caches list for after a logoff.
                    db.SetAddAsync(ExternalRegions, region, WriteFlags)
                End If

                Dim serializer As Func(Of Tuple(Of T, Long), Boolean, String) = GetSerializer(Of T)(cacheSerializer)

                Dim dictionary As HashEntry() = (From item In valueItems
                                                Select New HashEntry(item.Key, serializer(item.Value, compress))).ToArray()

                ' Add values to the remote cache.
                db.HashSetAsync(
                        region,
                        dictionary,
                        WriteFlags
                    )
            Catch ex As Exception
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex)
            End Try
        End Sub

        Friend Function [Get](Of T)(key As String, region As String, Optional decompress As Boolean = False, Optional cacheSerializer As CacheSerializer = DefaultCacheSerializer) As T
            If String.IsNullOrEmpty(key) Then
                Throw New ArgumentNullException(NameOf(key))
            End If

            If String.IsNullOrEmpty(region) Then
                Throw New ArgumentNullException(NameOf(region))
            End If

            Try
                Dim IsLocalRegion As Boolean = LocalCacheRegions.Contains(region)
                Dim cacheItem As Object = Nothing
                Dim item As Tuple(Of T, Long)

                If IsLocalRegion AndAlso TryGetInprocessCachedItem(region, key, cacheItem) Then
                    item = cacheItem

                    If IsExpired(item) Then
                        RemoveCacheItem(key, region, True)

                        Return Nothing
                    End If

                    Return item.Item1
                End If

                Dim db As IDatabase = GetDatabase()

                If db Is Nothing Then
                    Return Nothing
                Else
                    Dim value As RedisValue = db.HashGet(
                        region,
                        key,
                        ReadFlags
                    )

                    If Not value.HasValue Then
                        Return Nothing
                    End If

                    Dim deserializer As Func(Of String, Boolean, Tuple(Of T, Long)) = GetDeserializer(Of T)(cacheSerializer)

                    item = deserializer(value, decompress)

                    If IsExpired(item) Then
                        RemoveCacheItem(key, region, True)

                        Return Nothing
                    End If

                    If IsLocalRegion Then
                        AddUpdateInprocessCachedItem(region, key, item)
                    End If

                    Return item.Item1
                End If
            Catch ex As Exception
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex)
                Return Nothing
            End Try
        End Function

        Friend Function [Get](Of T)(keys As IEnumerable(Of String), region As String, Optional decompress As Boolean = False, Optional prefix As String = "", Optional cacheSerializer As CacheSerializer = DefaultCacheSerializer) As IDictionary(Of String, T)
            If keys Is Nothing Then
                Throw New ArgumentNullException(NameOf(keys))
            End If

            If String.IsNullOrEmpty(region) Then
                Throw New ArgumentNullException(NameOf(region))
            End If

            If prefix Is Nothing Then
                Throw New ArgumentNullException(NameOf(prefix))
            End If

            Try
                Dim lcKeys As List(Of String) = keys.Distinct(StringComparer.OrdinalIgnoreCase).ToList

                If Not lcKeys.Any Then
                    Return Nothing
                End If

                Dim IsLocalRegion As Boolean = LocalCacheRegions.Contains(region)
                Dim cachedItems = lcKeys.ToDictionary(Of String, Tuple(Of T, Long))(Function(x) x, Function(x) Nothing)
                Dim foundKeys As New List(Of String)

                If IsLocalRegion Then
                    For Each key In lcKeys
                        Dim cacheItem As Object = Nothing

                        If TryGetInprocessCachedItem(region, key, cacheItem) Then
                            Dim value As Tuple(Of T, Long) = cacheItem

                            If IsExpired(value) Then
                                RemoveCacheItem(key, region, True)
                            Else
                                cachedItems(key) = value
                                foundKeys.Add(key)
                            End If
                        End If
                    Next
                End If

                Dim db As IDatabase = GetDatabase()

                If db Is Nothing Then
                    Return cachedItems.ToDictionary(Of String, T)(Function(x) x.Key, Function(x) If(x.Value IsNot Nothing AndAlso Not IsExpired(x.Value), x.Value.Item1, Nothing))
                End If

                lcKeys = lcKeys.Except(foundKeys, StringComparer.OrdinalIgnoreCase).ToList

                If lcKeys.Any Then
                    Dim values As RedisValue() = db.HashGet(
                        region,
                        lcKeys.Select(Function(x) CType(x, RedisValue)).ToArray,
                        ReadFlags
                    )

                    Dim deserializer As Func(Of String, Boolean, Tuple(Of T, Long)) = GetDeserializer(Of T)(cacheSerializer)

                    For i As Integer = 0 To lcKeys.Count - 1
                        If values(i).HasValue Then
                            Dim item = deserializer(values(i), decompress)

                            If IsExpired(item) Then
                                RemoveCacheItem(lcKeys(i), region, True)
                            Else
                                cachedItems(lcKeys(i)) = item

                                If IsLocalRegion Then
                                    AddUpdateInprocessCachedItem(region, lcKeys(i), item)
                                End If
                            End If
                        End If
                    Next
                End If

                Return cachedItems.ToDictionary(Of String, T)(Function(x) x.Key, Function(x) If(x.Value IsNot Nothing AndAlso Not IsExpired(x.Value), x.Value.Item1, Nothing))
            Catch ex As Exception
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Removes an item off the cache
        ''' </summary>
        ''' <param name="key">
        ''' type="System.String"
        ''' The keys of the item to remove
        ''' </param>
        ''' <param name="region">
        ''' type="System.String"
        ''' The cache region to use
        ''' </param>
        ''' <param name="publish">
        ''' type="System.Boolean"
        ''' When True allows messages to be published with this action
        ''' </param>
        ''' <remarks></remarks>
        Friend Function RemoveCacheItem(key As String, region As String, publish As Boolean) As Boolean
            If String.IsNullOrEmpty(key) Then
                Throw New ArgumentNullException
            End If

            If String.IsNullOrEmpty(region) Then
                Throw New ArgumentNullException
            End If

            Try
                Dim isInProcess As Boolean = LocalCacheRegions.Contains(region)

                If publish AndAlso isInProcess Then
                    PublishRemoveCacheItem(key, region)
                End If

                If isInProcess Then
                    Dim regionDictionary As ConcurrentDictionary(Of String, Object) = Nothing

                    If InprocessCache.TryGetValue(region, regionDictionary) Then
                        Dim removedValue As Object = Nothing
                        Dim removeValue As Boolean = regionDictionary.TryRemove(key, removedValue)

                        ' When not publishing, we want to stop here after removing from in-process
                        If Not publish Then
                            Return removeValue
                        End If
                    End If
                End If

                Dim db As IDatabase = GetDatabase()

                ' If we do not have cache running then we are done.  Exit.
                Return db IsNot Nothing AndAlso db.HashDelete(region, key)
            Catch ex As Exception
                RaiseErrorToEventLog(AlbezoEventSource.Albezo, EventLogEntryType.Error, ex)

                Return False
            End Try
        End Function
#End Region

#Region "Private Functions"
        Private Sub AddUpdateInprocessCachedItem(Of T)(region As String, key As String, value As T)
            Dim regionDictionary As ConcurrentDictionary(Of String, Object) = Nothing

            If InprocessCache.TryGetValue(region, regionDictionary) Then
                regionDictionary(key) = value
            End If
        End Sub

        Private Sub ClearRegionSubscriptionHandler(channel As RedisChannel, item As RedisValue)
            If Not String.IsNullOrEmpty(item) Then
                Dim regionParts As String() = item.ToString.Split("|"c)

                If regionParts.Length = 2 AndAlso
                    Not String.IsNullOrEmpty(regionParts(0)) AndAlso
                    Not String.IsNullOrEmpty(regionParts(1)) Then
                    Dim testProcessId As Guid

                    If Not Guid.TryParse(regionParts(1), testProcessId) OrElse Not ProcessId = testProcessId Then
                        CacheClearRegion(regionParts(0), False)
                    End If
                End If
            End If
        End Sub

        Private Function GetCacheItem(Of T)(value As T, timeout As TimeSpan?) As Tuple(Of T, Long)
            Dim timeoutTicks As Double = If(timeout.HasValue, ((DateTime.UtcNow.Ticks / 10000000) + (timeout.Value.Ticks / 10000000)), 0)

            Return New Tuple(Of T, Long)(value, timeoutTicks)
        End Function

        Private Function GetConnectionMultiplexer() As ConnectionMultiplexer
            ' Return nothing if cache is not enabled.
            If Not CacheEnabled Then
                Return Nothing
            End If

            Dim multiplexer As ConnectionMultiplexer = LazyConnectionMutiplexer.Value

            ' Initialize the cache subscription handlers.
            ' Only reference handlers property if connection is successful.
            If multiplexer.IsConnected Then
                If Not LazySubscriptionHandlers.IsValueCreated Then
                    Dim subscriptionHandlers As Object = LazySubscriptionHandlers.Value
                End If

                Return multiplexer
            End If

            ' Raise event log error.
            RaiseMessageToEventLog(
                    AlbezoEventSource.Albezo,
                    EventLogEntryType.Warning,
                    $"Unable to connect to configured cache server(s): {CStr(ApplicationSettings.GetNamedProperty("Application")("cache.Servers"))}"
                )

            Return Nothing
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Makes a cache configuration from the application settings.
        ''' </summary>
        ''' <returns>The CacheConfiguration</returns>
        ''' <exception cref="System.Configuration.ConfigurationErrorsException">
        ''' The CacheIndex value is negative.
        ''' Or a value in the CacheServers string has an invalid format.
        ''' </exception>
        ''' -----------------------------------------------------------------------------
        Private Function GetConfiguration() As CacheConfiguration
            Dim connectRetry As Integer
            Dim connectTimeout As Integer
            Dim redisConfigurationOptions As New ConfigurationOptions
            Dim abortOnConnectFail As Boolean
            Dim cacheIndex As Integer
            Dim keepAlive As Integer
            Dim syncTimeout As Integer
            Dim logCacheMisses As Boolean
            Dim writeBuffer As Integer

            If Not Boolean.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.AbortOnConnectFail"), abortOnConnectFail) Then
                abortOnConnectFail = False
            End If

            If Not Integer.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.Index"), cacheIndex) Then
                cacheIndex = Nothing
            End If

            If Not Integer.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.KeepAlive"), keepAlive) Then
                keepAlive = redisConfigurationOptions.KeepAlive
            End If

            If Not Integer.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.SyncTimeout"), syncTimeout) Then
                syncTimeout = redisConfigurationOptions.SyncTimeout
            End If

            If Not Boolean.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.LogCacheMisses"), logCacheMisses) Then
                logCacheMisses = False
            End If

            If Not Integer.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.ConnectRetry"), connectRetry) Then
                connectRetry = redisConfigurationOptions.ConnectRetry
            End If

            If Not Integer.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.ConnectTimeout"), connectTimeout) Then
                connectTimeout = redisConfigurationOptions.ConnectTimeout
            End If

            If Not Integer.TryParse(ApplicationSettings.GetNamedProperty("Application")("cache.WriteBuffer"), writeBuffer) Then
                writeBuffer = redisConfigurationOptions.WriteBuffer
            End If

            If cacheIndex < 0 Then
                Throw New ConfigurationErrorsException(CacheIndexConfigError)
            End If

            Dim cacheServers As String = ApplicationSettings.GetNamedProperty("Application")("cache.Servers")

            Dim cacheServiceName As String = If(ApplicationSettings.GetNamedProperty("Application")("cache.ServiceName"), String.Empty)

            Dim cachePassword As String = ApplicationSettings.GetNamedProperty("Application")("cache.Password")

            Dim configuration As CacheConfiguration

            configuration = New CacheConfiguration With {
                                    .RedisConfigurationOptions = New ConfigurationOptions With {
                                        .AbortOnConnectFail = abortOnConnectFail,
                                        .ChannelPrefix = CStr(If(ApplicationSettings.GetNamedProperty("Application")("cache.ChannelPrefix"),
                                            "Albezo")),
                                        .ConnectRetry = connectRetry,
                                        .ConnectTimeout = connectTimeout,
                                        .KeepAlive = keepAlive,
                                        .ServiceName = cacheServiceName,
                                        .SyncTimeout = syncTimeout,
                                        .Password = cachePassword,
                                        .WriteBuffer = writeBuffer
                                    },
                                    .CacheIndex = cacheIndex,
                                    .LogCacheMisses = logCacheMisses
                                }

            ' Parse the value.  Throw error if there is a problem.
            If String.IsNullOrEmpty(cacheServers) Then
                Throw New ConfigurationErrorsException(CacheServerConfigError)
            End If

            For Each parts In cacheServers.Split(","c, ";"c).Select(Function(cacheServer) cacheServer.Split(":"c))
                ' Each entry comma or semicolon delimited entry should have 2 parts
                ' First part is IP address or its resolvable DNS name.
                ' Second part is the port number of the server.
                Dim port As Integer

                If parts.Length <> 2 OrElse Not Integer.TryParse(parts(1), port) Then
                    Throw New ConfigurationErrorsException(CacheServerConfigError)
                End If

                ' The name or IP address graciously lives in parts(0)
                configuration.RedisConfigurationOptions.EndPoints.Add(parts(0), port)
            Next

            ' Load disabled region settings.
            Dim disabledRegions As String = ApplicationSettings.GetNamedProperty("Application")("cache.ExternalRegions.Disabled")

            If Not String.IsNullOrWhiteSpace(disabledRegions) Then
                configuration.DisabledRegions = disabledRegions.Split("|"c).ToList
            End If

            Return configuration
        End Function

        Private Function GetDatabase() As IDatabase
            Dim multiplexer As ConnectionMultiplexer = GetConnectionMultiplexer()

            If multiplexer IsNot Nothing Then
                Return multiplexer.GetDatabase(_configurationOptions.CacheIndex)
            End If

            Return Nothing
        End Function

        Private Function GetDeserializer(Of T)(serializer As CacheSerializer) As Func(Of String, Boolean, Tuple(Of T, Long))
            Select Case serializer
                Case CacheSerializer.NetDataContractSerializer
                    Return AddressOf NetDataContractDeserializer(Of Tuple(Of T, Long))
                Case CacheSerializer.NewtonSoft
                    Return AddressOf JsonDeserializer(Of Tuple(Of T, Long))
                Case Else
                    Return AddressOf NetDataContractDeserializer(Of Tuple(Of T, Long))
            End Select
        End Function

        Private Function GetSerializer(Of T)(serializer As CacheSerializer) As Func(Of Tuple(Of T, Long), Boolean, String)
            Select Case serializer
                Case CacheSerializer.NetDataContractSerializer
                    Return AddressOf NetDataContractSerializer(Of Tuple(Of T, Long))
                Case CacheSerializer.NewtonSoft
                    Return AddressOf JsonSerializer(Of Tuple(Of T, Long))
                Case Else
                    Return AddressOf NetDataContractSerializer(Of Tuple(Of T, Long))
            End Select
        End Function

        Private Function GetSubscriber() As ISubscriber
            Dim multiplexer As ConnectionMultiplexer = GetConnectionMultiplexer()

            Return multiplexer?.GetSubscriber()
        End Function

        Private Function InitializeCacheClient() As ConnectionMultiplexer
            If Not CacheEnabled Then
                Return Nothing
            End If

            ' Initialize the configurations.
            _configurationOptions = GetConfiguration()

            ' Initialize the in-process caches.
            For Each region As String In [Enum].GetNames(GetType(CacheRegion)).Where(
                    Function(x)
                        Dim cacheRegionInfoAttribute As CacheRegionInfoAttribute = GetType(CacheRegion).GetField(x).GetCustomAttributes(False).OfType(Of CacheRegionInfoAttribute).SingleOrDefault()

                        Return cacheRegionInfoAttribute IsNot Nothing AndAlso
                            cacheRegionInfoAttribute.InProcess AndAlso
                            Not _configurationOptions.DisabledRegions.Contains(x)
                    End Function
                )
                LocalCacheRegions.Add(region)
                InprocessCache(region) = New ConcurrentDictionary(Of String, Object)
            Next

            Return ConnectionMultiplexer.Connect(_configurationOptions.RedisConfigurationOptions)
        End Function

        Private Function InitializeSubscriptionHandlers() As Object
            Dim subscriber = LazyConnectionMutiplexer.Value.GetSubscriber()

            subscriber.Subscribe(
                    ClearRegionChannel,
                    AddressOf ClearRegionSubscriptionHandler
                )

            subscriber.Subscribe(
                    RemoveCacheItemChannel,
                    AddressOf RemoveCacheItemSubscriptionHandler
                )

            Return Nothing
        End Function

        Private Function IsExpired(Of T)(item As Tuple(Of T, Long)) As Boolean
            Return item IsNot Nothing AndAlso item.Item2 <> 0 AndAlso item.Item2 <= (DateTime.UtcNow.Ticks / 10000000)
        End Function

#Region "Serialization Functions"

        Private Function JsonDeserializer(Of T)(value As String, Optional decompress As Boolean = False) As T
            Dim getBytes As Func(Of String, Byte()) = If(decompress, New Func(Of String, Byte())(AddressOf Convert.FromBase64String), New Func(Of String, Byte())(AddressOf Encoding.UTF8.GetBytes))

            Using json As New MemoryStream(getBytes(value))

                Dim serializer = Newtonsoft.Json.JsonSerializer.Create(SerializerSettingsJson)

                If decompress Then
                    Using gzip As New Ionic.Zlib.GZipStream(json, Ionic.Zlib.CompressionMode.Decompress)
                        Using streamReader As New StreamReader(gzip)
                            Using jsonTextReader As New JsonTextReader(streamReader)

                                Return serializer.Deserialize(Of T)(jsonTextReader)
                            End Using
                        End Using
                    End Using
                Else
                    Using streamReader As New StreamReader(json)
                        Using jsonTextReader As New JsonTextReader(streamReader)
                            Return serializer.Deserialize(Of T)(jsonTextReader)
                        End Using
                    End Using
                End If
            End Using
        End Function

        Private Function JsonSerializer(Of T)(value As T, Optional compress As Boolean = False) As String
            Dim getCharacters As Func(Of Byte(), String) = If(compress, New Func(Of Byte(), String)(AddressOf Convert.ToBase64String), New Func(Of Byte(), String)(AddressOf Encoding.UTF8.GetString))

            Using json As New MemoryStream()
                Dim serializer = Newtonsoft.Json.JsonSerializer.Create(SerializerSettingsJson)

                If compress Then
                    Using gzip As New Ionic.Zlib.GZipStream(json, Ionic.Zlib.CompressionMode.Compress)
                        Using streamWriter As New StreamWriter(gzip)
                            Using jsonTextWriter As New JsonTextWriter(streamWriter)
                                serializer.Serialize(jsonTextWriter, value)
                            End Using
                        End Using
                    End Using
                Else
                    Using streamWriter As New StreamWriter(json)
                        Using jsonTextWriter As New JsonTextWriter(streamWriter)
                            serializer.Serialize(jsonTextWriter, value)
                        End Using
                    End Using
                End If

                Return getCharacters(json.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' Deserializes something that was serialized by the NetDataContractSerializer
        ''' </summary>
        ''' <typeparam name="T">The type to deserialize the value into</typeparam>
        ''' <param name="value">The value to deserialize</param>
        ''' <param name="decompress">Whether the value is zipped or not</param>
        ''' <returns>T</returns>
        ''' <remarks>
        '''  This function is generic, but requires the source item to have the serializable attribute, and the 
        '''  type to be serializable.
        ''' </remarks>
        Private Function NetDataContractDeserializer(Of T)(value As String, Optional decompress As Boolean = False) As T
            Dim getBytes As Func(Of String, Byte()) = If(decompress, New Func(Of String, Byte())(AddressOf Convert.FromBase64String), New Func(Of String, Byte())(AddressOf Encoding.UTF8.GetBytes))

            Using stream As MemoryStream = New MemoryStream(getBytes(value))
                Dim bf As System.Runtime.Serialization.NetDataContractSerializer = New System.Runtime.Serialization.NetDataContractSerializer()

                If decompress Then
                    Using zipStream As New Ionic.Zlib.GZipStream(stream, Ionic.Zlib.CompressionMode.Decompress)
                        Return CType(bf.Deserialize(zipStream), T)
                    End Using
                End If

                Return CType(bf.Deserialize(stream), T)
            End Using
        End Function

        ''' <summary>
        ''' Serializes a value using the NetDataContractSerializer
        ''' </summary>
        ''' <typeparam name="T">The type of the value to serialize</typeparam>
        ''' <param name="value">The value to serialize</param>
        ''' <returns>String</returns>
        ''' <remarks>
        '''  This function is generic, but requires the source type to be serializable.
        ''' </remarks>
        Private Function NetDataContractSerializer(Of T)(value As T, Optional compress As Boolean = False) As String
            Dim getCharacters As Func(Of Byte(), String) = If(compress, New Func(Of Byte(), String)(AddressOf Convert.ToBase64String), New Func(Of Byte(), String)(AddressOf Encoding.UTF8.GetString))

            Using stream As MemoryStream = New MemoryStream()
                Dim bf As System.Runtime.Serialization.NetDataContractSerializer = New System.Runtime.Serialization.NetDataContractSerializer()

                If compress Then
                    Using zipStream As New Ionic.Zlib.GZipStream(stream, Ionic.Zlib.CompressionMode.Compress, False)
                        bf.Serialize(zipStream, value)
                    End Using
                Else
                    bf.Serialize(stream, value)
                End If

                Return getCharacters(stream.ToArray())
            End Using
        End Function

#End Region
        Private Sub PublishClearRegion(region As String)
            GetSubscriber()?.PublishAsync(
                    ClearRegionChannel,
                    $"{region}|{ProcessId}"
                )
        End Sub

        Friend Sub PublishRemoveCacheItem(key As String, region As String)
            GetSubscriber()?.PublishAsync(
                    RemoveCacheItemChannel,
                    $"{key}|{region}|{ProcessId}"
                )
        End Sub

        Private Sub RaiseErrorToEventLog(source As AlbezoEventSource, entryType As EventLogEntryType, exception As Exception)
            Dim sErMessage As New StringBuilder(4000) '  Initial capacity of the error message
            Dim strSource As String

            '  Set the selected Event Log
            Select Case source
                Case Is = AlbezoEventSource.Albezo
                    strSource = "Albezo"
                Case Is = AlbezoEventSource.ReportDesigner
                    strSource = "Report Designer"
                Case Is = AlbezoEventSource.SystemManager
                    strSource = "System Manager"
                Case Is = AlbezoEventSource.LegacyInterface
                    strSource = "Legacy Interface"
                Case Is = AlbezoEventSource.CPSQLDependency
                    strSource = "CPSQLDepenency"
                Case Is = AlbezoEventSource.AlbezoMail
                    strSource = "CP Mail"
                Case Is = AlbezoEventSource.CPGuestLicenses
                    strSource = "CPGuestLicenses"
                Case Is = AlbezoEventSource.AldaNo
                    strSource = "AldaNo"
                Case Is = AlbezoEventSource.CPExportPublishing
                    strSource = "CPExportPublishing"
                Case Is = AlbezoEventSource.CPControls
                    strSource = "CPControls"
                Case Else
                    strSource = "Albezo"
            End Select

            '  Format the error message to have the Source, Description, and Stack Trace
            Try
                sErMessage.AppendLine($"Source: {exception.Source}")
                sErMessage.AppendLine($"Description: {exception.Message}")
                sErMessage.AppendLine($"StackTrace: {exception.StackTrace}")
                If exception.InnerException IsNot Nothing Then
                    sErMessage.AppendLine($"Inner Exception: {exception.InnerException}")
                End If

                '  Either get the source or create the source for event logging
                If Not EventLog.SourceExists(strSource) Then
                    EventLog.CreateEventSource(strSource, "Albezo")
                End If

                '  Write the entry to the log
                EventLog.WriteEntry(strSource, sErMessage.ToString, entryType)
            Catch ex As Exception
                'just be quiet
            End Try
        End Sub

        Private Sub RaiseMessageToEventLog(iSource As AlbezoEventSource, iEventLogEntryType As EventLogEntryType, sMessage As String)
            '  The variables for Error Handling
            Dim strSource As String

            '  Set the selected Event Log
            Select Case iSource
                Case Is = AlbezoEventSource.Albezo
                    strSource = "Albezo"
                Case Is = AlbezoEventSource.ReportDesigner
                    strSource = "Report Designer"
                Case Is = AlbezoEventSource.SystemManager
                    strSource = "System Manager"
                Case Is = AlbezoEventSource.LegacyInterface
                    strSource = "Legacy Interface"
                Case Is = AlbezoEventSource.CPSQLDependency
                    strSource = "CPSQLDepenency"
                Case Is = AlbezoEventSource.AlbezoMail
                    strSource = "CP Mail"
                Case Is = AlbezoEventSource.CPGuestLicenses
                    strSource = "CPGuestLicenses"
                Case Is = AlbezoEventSource.AldaNo
                    strSource = "AldaNo"
                Case Is = AlbezoEventSource.CPExportPublishing
                    strSource = "CPExportPublishing"
                Case Is = AlbezoEventSource.CPControls
                    strSource = "CPControls"
                Case Else
                    strSource = "Albezo"
            End Select

            Try
                '  Either get the source or create the source for event logging
                If Not EventLog.SourceExists(strSource) Then
                    EventLog.CreateEventSource(strSource, "Albezo")
                End If

                '  Write the entry to the log
                EventLog.WriteEntry(strSource, sMessage, iEventLogEntryType)
            Catch ex As Exception
                'just be quiet
            End Try
        End Sub

        Private Sub RemoveCacheItemSubscriptionHandler(channel As RedisChannel, item As RedisValue)
            'determine if we have a message
            If Not String.IsNullOrEmpty(item) Then
                Dim keyArray As String() = item.ToString.Split("|"c)

                ' Only allow messages with 3 parts (key, region, and processId) to be processed.
                ' Ensure that key and region values are not empty.
                ' Ensure it is part of an in-process region (no need to process messages for out-of-process values as these are sourced in real-time and not cached in-process).
                If keyArray.Length = 3 AndAlso
                    Not String.IsNullOrEmpty(keyArray(0)) AndAlso
                    Not String.IsNullOrEmpty(keyArray(1)) AndAlso
                    Not String.IsNullOrEmpty(keyArray(2)) AndAlso
                    LocalCacheRegions.Contains(keyArray(1)) Then
                    ' Whenever the process ID specified in the message is not able to be parsed or is not equal to the
                    '     current process' process ID, process the message.
                    Dim testProcessId As Guid

                    If Not Guid.TryParse(keyArray(2), testProcessId) OrElse Not ProcessId = testProcessId Then
                        RemoveCacheItem(keyArray(0), keyArray(1), False)
                    End If
                End If
            End If
        End Sub

        Private Function TryGetInprocessCachedItem(region As String, key As String, ByRef value As Object) As Boolean
            Dim retVal As Boolean

            value = Nothing

            If Not LocalCacheRegions.Contains(region) Then
                retVal = False
            Else
                Dim cacheDictionary As ConcurrentDictionary(Of String, Object) = Nothing

                retVal = InprocessCache.TryGetValue(region, cacheDictionary) AndAlso
                    cacheDictionary.TryGetValue(key, value)
            End If

            Return retVal
        End Function

#End Region

    End Module
End Namespace
