' Adapts AppFabric (Velocity) distributed caching to the provider base, built only when the NET40
' symbol is defined. The first access to AppFabricCache builds a DataCacheFactory from the
' configured hosts and opens one DataCache, which every operation then shares; Stop clears both so
' the next access builds them again. Reads and writes follow the job's concurrency mode, and an
' item-version registry links each Get to the Put that follows it: Get records a version or lock
' handle, and Put consumes it. Every DataCacheException goes to ProcessDataCacheException, which
' records it and may auto-create a region or disable the provider.
#If NET40 Then
Imports Pelviza.Collections
Imports Pelviza.DNN.Caching.Client
Imports Pelviza.DNN.Caching.Analysis
Imports Pelviza.DNN.Settings
Imports Microsoft.ApplicationServer.Caching
Imports System.Web.Caching

Namespace Client.Velocity
    Partial Public Class AppFabricClientProvider
        Inherits CachingClientProvider(Of CachingPortBasedHostInfo, AppFabricClusterSettings)

        ''' <summary>
        ''' Built lazily by CacheFactory; it is only reached from AppFabricCache while _CacheLock is
        ''' held.
        ''' </summary>
        Private _CacheFactory As DataCacheFactory = Nothing

        ''' <summary>
        ''' The single DataCache all operations use; Nothing until the first access to
        ''' AppFabricCache and again after Stop.
        ''' </summary>
        Private _DistributedCachingCache As DataCache = Nothing

        ''' <summary>
        ''' Reset to Nothing by Stop together with the factory and cache.
        ''' </summary>
        Private _CallbackAdapter As AppFabricCallBackAdapter


        ''' <summary>
        ''' Shared, so it serializes cache creation across every instance of the provider, not only
        ''' within one instance.
        ''' </summary>
        Private Shared _CacheLock As New Object

        ''' <summary>
        ''' Turns ClusterSettings.Hosts into server endpoints and SpecificClusterSettings into a
        ''' factory configuration, then keeps the factory so it is built only once. An empty host
        ''' list throws instead of building a factory.
        ''' </summary>
        Private ReadOnly Property CacheFactory() As DataCacheFactory
            Get
                If _CacheFactory Is Nothing Then

                    'Command to assign all the servers in the "Hosts"
                    If Me.ClusterSettings.Hosts.Count > 0 Then
                        ' One endpoint per host, with the name and cache port taken as they are;
                        ' two hosts give a list of two endpoints, and the stats entry below then
                        ' logs NbEndPoints as "2".
                        Dim cacheHosts As New List(Of DataCacheServerEndpoint)(Me.ClusterSettings.Hosts.Count)
                        For Each cachingHost As CachingPortBasedHostInfo In Me.ClusterSettings.Hosts
                            Dim endPoint As New DataCacheServerEndpoint(cachingHost.Name, cachingHost.CachePort)
                            cacheHosts.Add(endPoint)
                        Next

                        ' Stats entries are written only when the stats collector is enabled, so
                        ' with collection off the factory setup has no logging cost.
                        If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                            Dim param As New KeyValuePair(Of String, String)(CacheStepProperty.NbEndPoints, cacheHosts.Count.ToString)
                            DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Init, "Config prepared", Pelviza.DNN.Diagnostics.WorkingPhase.Initialize, False, "", True, param)
                        End If

                        Dim factoryConfiguration As New DataCacheFactoryConfiguration
                        factoryConfiguration.Servers = cacheHosts
                        factoryConfiguration.ChannelOpenTimeout = Me.SpecificClusterSettings.ChannelOpenTimeout
                        factoryConfiguration.RequestTimeout = SpecificClusterSettings.ClientTimeout
                        factoryConfiguration.DataCacheServiceAccountType = Me.SpecificClusterSettings.DataCacheServiceAccountType
                        factoryConfiguration.IsCompressionEnabled = Me.SpecificClusterSettings.IsCompressionEnabled
                        factoryConfiguration.MaxConnectionsToServer = Me.SpecificClusterSettings.MaxConnectionsToServer
                        ' The first argument is the notification queue length, fixed at 1000; the
                        ' polling interval comes from settings and sets how often the client polls
                        ' for the notifications that InternalAddCallBack registers.
                        factoryConfiguration.NotificationProperties = New DataCacheNotificationProperties(1000, Me.SpecificClusterSettings.PollingInterval)
                        factoryConfiguration.SecurityProperties = New DataCacheSecurity(Me.SpecificClusterSettings.SecurityProperties.SecurityMode, Me.SpecificClusterSettings.SecurityProperties.ProtectionLevel)
                        ' The factory object is created here, before GetCache or GetDefaultCache
                        ' runs, so a configuration problem can still surface later at cache
                        ' creation inside AppFabricCache.
                        _CacheFactory = New Microsoft.ApplicationServer.Caching.DataCacheFactory(factoryConfiguration)

                        If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                            DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Init, "Factory created", Pelviza.DNN.Diagnostics.WorkingPhase.Initialize, False, "", True)
                        End If


                    Else
                        ' Reached only when Hosts is empty; the exception propagates out of
                        ' AppFabricCache, whose Catch disables the provider temporarily before
                        ' rethrowing.
                        Throw New ApplicationException("DistributedCaching Engine was enabled with no DistributedCaching Host Configured, please review configuration")
                    End If
                End If
                Return _CacheFactory
            End Get
        End Property


        ''' <summary>
        ''' Uses double-checked locking: the outer Nothing test skips the lock once the cache
        ''' exists, and the inner test stops a second thread that waited on the lock from creating
        ''' another cache.
        ''' </summary>
        Public ReadOnly Property AppFabricCache() As DataCache
            Get
                If _DistributedCachingCache Is Nothing Then
                    SyncLock _CacheLock
                        If _DistributedCachingCache Is Nothing Then
                            ' After a failed creation has disabled the provider, later accesses
                            ' throw here at once instead of trying the cluster again.
                            If Me.Disabled Then
                                Throw New ApplicationException("Attempt to create AppFabric cache from a previously disabled provider")
                            End If

                            If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                                DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Init, "Init Start", Pelviza.DNN.Diagnostics.WorkingPhase.BeforeInitialize, False, "", False)
                            End If

                            Dim oCache As DataCache


                            Try
                                ' A blank CacheName selects the cluster's default cache; otherwise
                                ' the named cache is opened, and a missing name makes the call
                                ' throw, which leads to the disabling Catch below.
                                If String.IsNullOrEmpty(SpecificClusterSettings.CacheName) Then
                                    oCache = CacheFactory.GetDefaultCache()
                                Else
                                    oCache = CacheFactory.GetCache(SpecificClusterSettings.CacheName)
                                End If
                            Catch ex As Exception
                                'set it not to retry
                                Me.DisableTemporary()
                                Throw ex
                            End Try

                            ' The field is assigned only after the cache has been obtained, so a
                            ' failure leaves it Nothing and the outer test lets a later call try
                            ' again.
                            _DistributedCachingCache = oCache

                            ' The status becomes Started only once a cache exists, so it reflects
                            ' a usable connection rather than a configured one.
                            Me.SetCurrentStatus(DistributedCachingStatus.Started)
                            If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                                DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Init, "Cache created", Pelviza.DNN.Diagnostics.WorkingPhase.BeforeInitialize, True, "", True)
                            End If

                        End If
                    End SyncLock
                End If
                Return _DistributedCachingCache
            End Get
        End Property

#Region "Public Members"

        ''' <summary>
        ''' Reads one item in the way its concurrency mode needs and leaves registry state for the
        ''' Put that follows. A region name of Nothing also compares equal to "" in Visual Basic, so
        ''' both select the overloads without a region.
        ''' </summary>
        Public Overrides Function [Get](objCacheJob As CacheJob) As WrappedCacheObject
            Try

                Dim oValue As WrappedCacheObject = Nothing
                Select Case objCacheJob.Strategy.ConcurrencyMode
                    Case ConcurrencyMode.NoConcurrency
                        ' NoConcurrency only reads; it touches no registry entry.
                        If objCacheJob.Strategy.RegionName = "" Then
                            oValue = AppFabricCache.Get(objCacheJob.FormattedKey)
                        Else
                            oValue = AppFabricCache.Get(objCacheJob.FormattedKey, objCacheJob.Strategy.RegionName)
                        End If
                    ' Both modes read the item's current version so a later Put can compare it
                    ' against the item in cache. A hit stores the version under the formatted key,
                    ' and a miss removes any old entry, so Put falls back to adding the item.
                    Case ConcurrencyMode.Optimistic, ConcurrencyMode.PessimisticPut
                        Dim version As DataCacheItemVersion = Nothing
                        If objCacheJob.Strategy.RegionName = "" Then
                            oValue = AppFabricCache.Get(objCacheJob.FormattedKey, version)
                        Else
                            oValue = AppFabricCache.Get(objCacheJob.FormattedKey, version, objCacheJob.Strategy.RegionName)
                        End If
                        If Not oValue Is Nothing Then
                            SetItemVersion(objCacheJob.FormattedKey, version)
                        Else
                            RemoveItemVersion(objCacheJob.FormattedKey)
                        End If

                    ' Under PessimisticGet the registry holds a lock handle rather than a version,
                    ' and this Get takes the lock that the next Put releases.
                    Case ConcurrencyMode.PessimisticGet
                        ' If an earlier Get on this key left a lock that no Put released, that
                        ' lock is freed first so this client does not hold two locks on the same
                        ' item.
                        Dim lockhandle As DataCacheLockHandle = GetItemVersion(objCacheJob.FormattedKey)
                        If Not lockhandle Is Nothing Then
                            If objCacheJob.Strategy.RegionName = "" Then
                                AppFabricCache.Unlock(objCacheJob.FormattedKey, lockhandle)
                            Else
                                AppFabricCache.Unlock(objCacheJob.FormattedKey, lockhandle, objCacheJob.Strategy.RegionName)
                            End If
                        End If
                        If objCacheJob.Strategy.RegionName = "" Then
                            ' PessimisticLockTimeout must hold a value, because reading Value of
                            ' an empty Nullable throws. GetAndLock fills lockhandle through its
                            ' ByRef argument.
                            oValue = AppFabricCache.GetAndLock(objCacheJob.FormattedKey, Me.SpecificClusterSettings.PessimisticLockTimeout.Value, lockhandle)
                        Else
                            oValue = AppFabricCache.GetAndLock(objCacheJob.FormattedKey, Me.SpecificClusterSettings.PessimisticLockTimeout.Value, lockhandle, objCacheJob.Strategy.RegionName)
                        End If
                        ' A handle is stored only when one was returned; otherwise the entry
                        ' removed by the unlock step above is not replaced.
                        If Not lockhandle Is Nothing Then
                            SetItemVersion(objCacheJob.FormattedKey, lockhandle)
                        End If
                End Select
                Return oValue
            Catch dcex As DataCacheException
                ' On a failed read, any registry entry for the key is dropped so the next Put does
                ' not act on a stale version or lock handle.
                If objCacheJob.Strategy.ConcurrencyMode <> ConcurrencyMode.NoConcurrency Then
                    RemoveItemVersion(objCacheJob.FormattedKey)
                End If
                ProcessDataCacheException(dcex, objCacheJob)
            End Try
            ' Reached only after a DataCacheException has been handled, so a failed read looks
            ' like a cache miss to callers; other exception types are not caught and propagate.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every item in the job's region that carries at least one of the job's get tags,
        ''' using GetObjectsByAnyTag, which in this library always works within a named region.
        ''' </summary>
        Public Overrides Function MultipleGet(ByVal objCacheJob As CacheJob) As IEnumerable(Of KeyValuePair(Of String, WrappedCacheObject))
            Try
                Dim dictValues As IEnumerable(Of KeyValuePair(Of String, Object)) = AppFabricCache.GetObjectsByAnyTag(GetGetTags(objCacheJob), objCacheJob.Strategy.RegionName)
                ' Each key and raw object pair is passed through ConvertObjectToWrappedPair as the
                ' results are enumerated, so callers receive wrapped values.
                Return New ConvertedEnumerable(Of KeyValuePair(Of String, Object), KeyValuePair(Of String, WrappedCacheObject))(dictValues, AddressOf ConvertObjectToWrappedPair)
            Catch dcex As DataCacheException
                ProcessDataCacheException(dcex, objCacheJob)
            End Try

            ' On a cache error, callers get an empty sequence instead of Nothing and can enumerate
            ' it without a null check.
            Return New List(Of KeyValuePair(Of String, WrappedCacheObject))

        End Function


        ''' <summary>
        ''' Writes the item by the job's concurrency mode and returns True only when the cache
        ''' returned a new item version. For the versioned modes it then updates the item-version
        ''' registry so the next Get and Put pair starts from the right state.
        ''' </summary>
        Public Overrides Function Put(objCacheJob As CachePutJob) As Boolean
            Dim result As DataCacheItemVersion = Nothing
            Try

                ' A timeout equal to Cache.NoSlidingExpiration (a zero TimeSpan) makes the helpers
                ' use the overloads with no timeout, so the cache's default expiry applies; for
                ' example, 00:05:00 uses the timed overloads instead.
                Dim timeOut As TimeSpan = objCacheJob.GetTimeOut()
                Select Case objCacheJob.Job.Strategy.ConcurrencyMode
                    Case ConcurrencyMode.NoConcurrency
                        'No concurrency control
                        result = Me.PutNoConcurrency(objCacheJob, timeOut, False)
                    Case ConcurrencyMode.Optimistic, ConcurrencyMode.PessimisticPut, ConcurrencyMode.PessimisticGet
                        'We check version
                        Select Case objCacheJob.Job.Strategy.ConcurrencyMode
                            Case ConcurrencyMode.Optimistic
                                'Optimistic concurrency Control
                                result = PutWithOptimisticConcurrency(objCacheJob, timeOut)
                            Case ConcurrencyMode.PessimisticPut
                                'PessimisticPut Concurrency control
                                result = PutWithPessimisticPutConcurrency(objCacheJob, timeOut)
                            Case ConcurrencyMode.PessimisticGet
                                'PessimisticGet Concurrency Control
                                result = PutWithPessimisticGetConcurrency(objCacheJob, timeOut)
                        End Select
                        ' A PessimisticGet put consumes the stored lock handle through
                        ' PutAndUnlock or Unlock, so the entry is always removed, even when a
                        ' write succeeded.
                        If objCacheJob.Job.Strategy.ConcurrencyMode = ConcurrencyMode.PessimisticGet Then
                            RemoveItemVersion(objCacheJob.Job.FormattedKey)
                        ElseIf Not result Is Nothing Then
                            ' For Optimistic and PessimisticPut, the returned version becomes the
                            ' new expected version, so this client can write again without another
                            ' Get.
                            SetItemVersion(objCacheJob.Job.FormattedKey, result)
                        Else
                            ' A Nothing result means nothing was written (a version mismatch was
                            ' avoided or the item already existed), so the entry is removed and
                            ' the next Put goes through the add path.
                            RemoveItemVersion(objCacheJob.Job.FormattedKey)
                        End If


                End Select


            Catch dcex As DataCacheException
                ' PessimisticGet is left out, so its lock handle stays in the registry after a
                ' failure and the next Get on the key unlocks it first.
                If objCacheJob.Job.Strategy.ConcurrencyMode <> ConcurrencyMode.NoConcurrency AndAlso objCacheJob.Job.Strategy.ConcurrencyMode <> ConcurrencyMode.PessimisticGet Then
                    RemoveItemVersion(objCacheJob.Job.FormattedKey)
                End If
                ProcessDataCacheException(dcex, objCacheJob.Job)
            End Try
            ' False covers both a write that was skipped on purpose and a failure that
            ' ProcessDataCacheException handled.
            Return Not result Is Nothing
        End Function

        ''' <summary>
        ''' Deletes one item by formatted key, from the job's region if one is named; cache errors
        ''' are routed to ProcessDataCacheException.
        ''' </summary>
        Public Overrides Sub Remove(ByVal objJob As CacheJob)
            Try
                If objJob.Strategy.RegionName = "" Then
                    AppFabricCache.Remove(objJob.FormattedKey)
                Else
                    AppFabricCache.Remove(objJob.FormattedKey, objJob.Strategy.RegionName)
                End If
            Catch dcex As DataCacheException
                ProcessDataCacheException(dcex, objJob)
            End Try
        End Sub


        ''' <summary>
        ''' Renews an item's expiry with the job's timeout without writing the item again.
        ''' </summary>
        Public Overrides Sub ResetTimeOut(ByVal objCacheJob As CachePutJob)
            ' The comparison uses the exact runtime type, so only a value whose type is
            ' WrappedCacheObject itself qualifies, not a subclass; a Nothing value skips the
            ' reset.
            If Not objCacheJob.Value Is Nothing _
                AndAlso objCacheJob.Value.GetType Is GetType(WrappedCacheObject) Then
                Try
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        AppFabricCache.ResetObjectTimeout(objCacheJob.Job.FormattedKey, objCacheJob.GetTimeOut)
                    Else
                        AppFabricCache.ResetObjectTimeout(objCacheJob.Job.FormattedKey, objCacheJob.GetTimeOut, objCacheJob.Job.Strategy.RegionName)
                    End If
                Catch dcex As DataCacheException
                    ProcessDataCacheException(dcex, objCacheJob.Job)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Clears the factory, cache and callback adapter after the base shutdown. The next access
        ''' to AppFabricCache then builds new ones, unless the provider is Disabled, in which case
        ''' that access throws.
        ''' </summary>
        Public Overrides Sub [Stop]()

            MyBase.Stop()
            Me._CacheFactory = Nothing
            Me._DistributedCachingCache = Nothing
            Me._CallbackAdapter = Nothing


        End Sub

        ''' <summary>
        ''' Creates the job's named region; with AutoCreateRegions on, ProcessDataCacheException
        ''' also calls this when a region is missing (error 5).
        ''' </summary>
        Public Overrides Sub CreateRegion(objJob As CacheJob)
            Try
                AppFabricCache.CreateRegion(objJob.Strategy.RegionName)
            Catch dcex As DataCacheException
                ProcessDataCacheException(dcex, objJob)
            End Try
        End Sub

        ''' <summary>
        ''' Deletes every item in the job's region but keeps the region itself.
        ''' </summary>
        Public Overrides Sub ClearRegion(objJob As CacheJob)
            Try
                AppFabricCache.ClearRegion(objJob.Strategy.RegionName)
            Catch dcex As DataCacheException
                ProcessDataCacheException(dcex, objJob)
            End Try
        End Sub

        ''' <summary>
        ''' Removes the region and everything in it; later operations on it raise error 5 until it
        ''' is created again.
        ''' </summary>
        Public Overrides Sub DeleteRegion(objJob As CacheJob)
            Try
                AppFabricCache.RemoveRegion(objJob.Strategy.RegionName)
            Catch dcex As DataCacheException
                ProcessDataCacheException(dcex, objJob)
            End Try
        End Sub

        ''' <summary>
        ''' Wraps each string of PutTagsList in a DataCacheTag; a list of "a" and "b" gives two
        ''' tags. The put helpers call it only when PutTags is not empty.
        ''' </summary>
        Private Function GetPutTags(objCacheJob As CacheJob) As List(Of DataCacheTag)
            Dim res As New List(Of DataCacheTag)
            For Each tag As String In objCacheJob.Strategy.PutTagsList
                res.Add(New DataCacheTag(tag))
            Next
            Return res
        End Function

        ''' <summary>
        ''' Same conversion for GetTagsList; MultipleGet uses it to match items that carry any of
        ''' these tags.
        ''' </summary>
        Private Function GetGetTags(objCacheJob As CacheJob) As List(Of DataCacheTag)
            Dim res As New List(Of DataCacheTag)
            For Each tag As String In objCacheJob.Strategy.GetTagsList
                res.Add(New DataCacheTag(tag))
            Next
            Return res
        End Function

        ''' <summary>
        ''' PessimisticGet write. With a lock handle recorded by an earlier Get, it writes the value
        ''' and releases the lock in one PutAndUnlock call. Without one, it takes the add path
        ''' described below.
        ''' </summary>
        Private Function PutWithPessimisticGetConcurrency(ByVal objCacheJob As CachePutJob, timeOut As TimeSpan) As DataCacheItemVersion
            Dim oValue As Object
            Dim result As DataCacheItemVersion = Nothing
            'We get a version from the client registry
            oValue = GetItemVersion(objCacheJob.Job.FormattedKey)
            ' The registry value is a DataCacheLockHandle here, not a version, because Get in
            ' PessimisticGet mode stores the handle from GetAndLock.
            If Not oValue Is Nothing Then
                Dim lockHandle As DataCacheLockHandle = oValue

                'If not there or time elapsed, we put the object in cache
                If timeOut <> Cache.NoSlidingExpiration Then
                    ' The four PutAndUnlock forms below cover the combinations of timed or
                    ' untimed, with or without a region, and with or without tags; each one needs
                    ' the lock handle to match the lock the server currently holds.
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut, GetPutTags(objCacheJob.Job))
                        Else
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                Else
                    ' Same four combinations without a timeout, leaving expiry to the cache's
                    ' default.
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, GetPutTags(objCacheJob.Job))
                        Else
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                End If
            Else
                ' Get runs here in PessimisticGet mode, so an existing item is locked through
                ' GetAndLock, nothing is written, and the lock is released again. Only a missing
                ' item is added. Add refuses a key that another client created in the meantime
                ' (code 6).
                If Me.Get(objCacheJob.Job) Is Nothing Then
                    result = Me.PutNoConcurrency(objCacheJob, timeOut, True)
                ElseIf objCacheJob.Job.Strategy.RegionName = "" Then
                    ' The handle for this unlock comes from the registry entry that the Get above
                    ' has just filled; result stays Nothing, so Put reports False.
                    AppFabricCache.Unlock(objCacheJob.Job.FormattedKey, GetItemVersion(objCacheJob.Job.FormattedKey))
                Else
                    AppFabricCache.Unlock(objCacheJob.Job.FormattedKey, GetItemVersion(objCacheJob.Job.FormattedKey), objCacheJob.Job.Strategy.RegionName)
                End If
            End If


            ' Nothing here means no write took place: the item already existed and was only
            ' unlocked.
            Return result
        End Function

        ''' <summary>
        ''' PessimisticPut write. Using the version recorded by an earlier Get, it locks the item,
        ''' writes only if the item has not changed since that version, and always releases the
        ''' lock. If no version is recorded, it adds the item only when it is absent.
        ''' </summary>
        Private Function PutWithPessimisticPutConcurrency(ByVal objCacheJob As CachePutJob, timeOut As TimeSpan) As DataCacheItemVersion
            Dim oValue As Object
            Dim result As DataCacheItemVersion = Nothing
            'We get a version from the client registry
            oValue = GetItemVersion(objCacheJob.Job.FormattedKey)
            If Not oValue Is Nothing Then
                Dim lockedValue As Object
                Dim oldVersion As DataCacheItemVersion = Nothing
                Dim lockHandle As DataCacheLockHandle = Nothing
                If objCacheJob.Job.Strategy.RegionName = "" Then
                    ' The lock is taken at write time, not at read time, and lockHandle is filled
                    ' through the ByRef argument; PessimisticLockTimeout must hold a value, as in
                    ' Get.
                    lockedValue = AppFabricCache.GetAndLock(objCacheJob.Job.FormattedKey, Me.SpecificClusterSettings.PessimisticLockTimeout.Value, lockHandle)
                Else
                    lockedValue = AppFabricCache.GetAndLock(objCacheJob.Job.FormattedKey, Me.SpecificClusterSettings.PessimisticLockTimeout.Value, lockHandle, objCacheJob.Job.Strategy.RegionName)
                End If
                ' A missing item gives Nothing and takes no lock, so nothing is written and result
                ' stays Nothing.
                If Not lockedValue Is Nothing Then
                    Try
                        ' The registry value is a DataCacheItemVersion in this mode, set by Get in
                        ' PessimisticPut mode.
                        oldVersion = oValue
                        'We check if the object is still in cached
                        Dim newerValue As Object
                        If objCacheJob.Job.Strategy.RegionName = "" Then
                            ' GetIfNewer returns Nothing when the stored item still has
                            ' oldVersion, which is the signal that this client's copy is current
                            ' and may be written.
                            newerValue = AppFabricCache.GetIfNewer(objCacheJob.Job.FormattedKey, oldVersion)
                        Else
                            newerValue = AppFabricCache.GetIfNewer(objCacheJob.Job.FormattedKey, oldVersion, objCacheJob.Job.Strategy.RegionName)
                        End If

                        'If not there or time elapsed, we put the object in cache
                        If newerValue Is Nothing Then
                            ' Each PutAndUnlock here writes the value and releases the lock taken
                            ' above in one call; the variants differ only in timeout, tags and
                            ' region.
                            If timeOut <> Cache.NoSlidingExpiration Then
                                If objCacheJob.Job.Strategy.RegionName = "" Then
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut, GetPutTags(objCacheJob.Job))
                                    Else
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut)
                                    End If
                                Else
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                                    Else
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, timeOut, objCacheJob.Job.Strategy.RegionName)
                                    End If
                                End If
                            Else
                                If objCacheJob.Job.Strategy.RegionName = "" Then
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, GetPutTags(objCacheJob.Job))
                                    Else
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle)
                                    End If
                                Else
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                                    Else
                                        result = AppFabricCache.PutAndUnlock(objCacheJob.Job.FormattedKey, objCacheJob.Value, lockHandle, objCacheJob.Job.Strategy.RegionName)
                                    End If
                                End If
                            End If

                        Else
                            ' Another client changed the item after our Get, so the lock is
                            ' released without writing and Put reports False.
                            If objCacheJob.Job.Strategy.RegionName = "" Then
                                AppFabricCache.Unlock(objCacheJob.Job.FormattedKey, lockHandle)
                            Else
                                AppFabricCache.Unlock(objCacheJob.Job.FormattedKey, lockHandle, objCacheJob.Job.Strategy.RegionName)
                            End If
                        End If
                    Catch ex As Exception
                        ' Any failure between locking and writing releases the lock first, so the
                        ' item does not stay locked until the lock timeout ends, and the exception
                        ' is then passed on.
                        If objCacheJob.Job.Strategy.RegionName = "" Then
                            AppFabricCache.Unlock(objCacheJob.Job.FormattedKey, lockHandle)
                        Else
                            AppFabricCache.Unlock(objCacheJob.Job.FormattedKey, lockHandle, objCacheJob.Job.Strategy.RegionName)
                        End If
                        Throw ex
                    End Try
                End If
            Else
                'If not there, then
                If Me.Get(objCacheJob.Job) Is Nothing Then
                    ' Add rather than Put, so an item created by another client since the Get
                    ' makes the add fail (error 6) instead of overwriting that item.
                    result = PutNoConcurrency(objCacheJob, timeOut, True)
                End If
            End If

            ' Nothing means the write was skipped: the item was missing, newer, or already present
            ' on the add path.
            Return result
        End Function

        ''' <summary>
        ''' Optimistic write. It uses the version recorded by Get, and the cache refuses the Put
        ''' when the item's current version differs. With no recorded version, it adds the item only
        ''' if Get finds none.
        ''' </summary>
        Private Function PutWithOptimisticConcurrency(objCacheJob As CachePutJob, timeOut As TimeSpan) As DataCacheItemVersion
            Dim version As DataCacheItemVersion = Nothing
            Dim oValue As Object
            Dim result As DataCacheItemVersion = Nothing

            'We get a version from the client registry
            oValue = GetItemVersion(objCacheJob.Job.FormattedKey)
            ' A version mismatch makes the versioned Put raise a DataCacheException; Put's Catch
            ' then clears the registry entry and returns False.
            If Not oValue Is Nothing Then
                version = oValue
                'If there is a version in cache, we check if the object still holds this version

                If timeOut <> Cache.NoSlidingExpiration Then
                    ' The four versioned Put variants cover timed or untimed, region or none, and
                    ' tags or none; every one of them passes the recorded version.
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version, timeOut, GetPutTags(objCacheJob.Job))
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version, timeOut)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version, timeOut, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version, timeOut, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                Else
                    ' Same combinations without a timeout, leaving expiry to the cache's default.
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version, GetPutTags(objCacheJob.Job))
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, version, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                End If

            Else

                'If there is no version in client cache for the key
                If Me.Get(objCacheJob.Job) Is Nothing Then
                    ' The Get just above also records a version when the item exists, but then
                    ' result stays Nothing, and Put removes that registry entry again.
                    result = Me.PutNoConcurrency(objCacheJob, timeOut, True)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Central write that the other put helpers and Put use. addItem True uses Add, which fails
        ''' if the key already exists; False uses Put, which replaces the item. The method picks one
        ''' of sixteen overloads by timeout, region, tags and that flag.
        ''' </summary>
        Private Function PutNoConcurrency(objCacheJob As CachePutJob, timeOut As TimeSpan, addItem As Boolean) As DataCacheItemVersion
            Dim result As DataCacheItemVersion
            'No concurrency control
            If timeOut <> Cache.NoSlidingExpiration Then
                ' An empty region name puts the item in the cache's default area, and an empty
                ' PutTags string writes the item without tags.
                If objCacheJob.Job.Strategy.RegionName = "" Then
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        ' The Add branches here and below are used only by the concurrency paths,
                        ' after Get found no item; NoConcurrency passes False.
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job))
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job))
                        End If
                    Else
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut)
                        End If
                    End If
                Else
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        End If
                    Else
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut, objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, timeOut, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                End If
            Else
                ' No timeout was given (NoSlidingExpiration), so these eight calls omit it and the
                ' cache's default expiry applies.
                If objCacheJob.Job.Strategy.RegionName = "" Then
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value, GetPutTags(objCacheJob.Job))
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, GetPutTags(objCacheJob.Job))
                        End If
                    Else
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value)
                        End If
                    End If
                Else
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        End If
                    Else
                        If addItem Then
                            result = AppFabricCache.Add(objCacheJob.Job.FormattedKey, objCacheJob.Value, objCacheJob.Job.Strategy.RegionName)
                        Else
                            result = AppFabricCache.Put(objCacheJob.Job.FormattedKey, objCacheJob.Value, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                End If
            End If
            Return result
        End Function


        ''' <summary>
        ''' Subscribes clientCallBack to item-removal notifications for the whole cache, or for the
        ''' job's region only when one is named. Delivery depends on the polling interval set in the
        ''' factory configuration.
        ''' </summary>
        Private Function InternalAddCallBack(
            objJob As CacheJob, clientCallBack As DataCacheNotificationCallback) As Boolean
            Try
                If objJob.Strategy.RegionName = "" Then
                    AppFabricCache.AddCacheLevelCallback(DataCacheOperations.RemoveItem, clientCallBack)
                Else
                    AppFabricCache.AddRegionLevelCallback(objJob.Strategy.RegionName, DataCacheOperations.RemoveItem, clientCallBack)
                End If
                ' True only when registration succeeded; either Catch falls through to the end,
                ' where the function's default value False is returned.
                Return True
            Catch dcex As DataCacheException
                ProcessDataCacheException(dcex, objJob)
            Catch ex As Exception
                ' Errors other than DataCacheException, such as notifications not being available,
                ' go to the general handler under a label for callback errors.
                ProcessException(ex, "AppFabric.CallbackError", True)
            End Try
        End Function


        ''' <summary>
        ''' Classifies a cache error by its ErrorCode into one of three outcomes, records it with
        ''' AddError, and rethrows a wrapped exception only when debug logging is on. Every caller
        ''' then continues as if the operation returned nothing.
        ''' </summary>
        Private Sub ProcessDataCacheException(dcex As DataCacheException, objJob As CacheJob)
            Dim errLabel As String = "ErrStatus.UNKNOWN"
            Try
                Select Case dcex.ErrorCode
                    ' These codes are treated as passing conditions (timeouts, conflicts, locks,
                    ' throttling, lost connections), so they are only recorded and the provider
                    ' stays enabled.
                    Case 1, 3, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 18, 20
                        '1 The request timed out.
                        '3 The request was canceled, most likely by the server.
                        '6 Concurrency violation occured during Add operation.
                        '7 A general security error occured. Check inner exception for details.
                        '8 Concurrency violation occured during replace operation.
                        '9 Concurrency violation occured during remove operation.
                        '10 Item being accessed is locked.
                        '11 Region access error.
                        '12 Object not allowed in cache.
                        '13 Connection was terminated, the request will be redirected.
                        '14 The requested item was not found in partition and the overflow was triggered but failed to find the item. The original request returned no data either.
                        '15 The server is too busy, the request was throttled.
                        '16 Trace channel buffer is full, trace event dropped.
                        '18 Connection to the cache cluster could not be opened, or the cache is down.
                        '20 Concurrency violation due to data being updated by another operation.
                        errLabel = "ErrStatus.NonBlockingError"
                    ' A missing region can be repaired on the spot; the current operation still
                    ' fails, but a retry can find the region.
                    Case 5
                        '5 The requested region is not currently available in the cache.
                        errLabel = "ErrStatus.RegionDoesNotExist"
                        ' CreateRegion uses the failing job's region name, so only that region is
                        ' created.
                        If Me.SpecificClusterSettings.AutoCreateRegions Then
                            Me.CreateRegion(objJob)
                        End If
                    ' Any code not listed above disables the provider temporarily, so later calls
                    ' fail fast instead of reaching the cluster again.
                    Case Else
                        errLabel = "ErrStatus.DisablingError"
                        Me.DisableTemporary()
                End Select
                ' The error is recorded under its label before any rethrow, so it is kept even
                ' when debug logging is off.
                Me.AddError(New KeyValuePair(Of String, String)(errLabel, dcex.Message))
                ' The wrapped exception thrown here is caught by the surrounding Catch and passed,
                ' with the same label, to ProcessException, so it does not leave this method
                ' directly.
                If DistributedCachingProviderBase.Settings.LoggingSettings.EnableDebugLogging Then
                    Throw New AppFabricCachingException(errLabel, dcex, objJob.FormattedKey, objJob.Strategy.RegionName)
                End If
            Catch ex As Exception
                ' Also receives any failure from CreateRegion or DisableTemporary during
                ' classification, labeled with whatever errLabel had been set when the failure
                ' happened.
                ProcessException(ex, errLabel, False)
            End Try
        End Sub

#End Region


    End Class


End Namespace
#End If
