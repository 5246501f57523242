' Connects the framework's cache jobs to a distributed cache client from Microsoft.Data.Caching. A
' DataCacheFactory is built on first use from the configured hosts and yields one DataCache, which
' every operation reaches through VelocityCache; Stop drops both so the next access builds them
' again. Get, Put and the region and callback methods branch on the job's region name, tags,
' timeout and concurrency mode. Get stores the version or lock handle it receives per key
' (SetItemVersion, GetItemVersion, RemoveItemVersion), and a later Put presents it to the server.
' Each caught DataCacheException goes through ProcessDataCacheException, and most operations then
' return Nothing, False or an empty list.
Imports Pelviza.DNN.Diagnostics
Imports Microsoft.Data.Caching
Imports Pelviza.Collections
Imports System.Web.Caching
Imports Pelviza.DNN.Caching.Analysis
Imports Pelviza.Collections.Generic

Namespace Client.Velocity


    ''' <summary>
    ''' The two generic arguments type the entries of ClusterSettings.Hosts and the
    ''' SpecificClusterSettings values (timeouts, cache name, lock timeout, region creation) read
    ''' throughout this class.
    ''' </summary>
    Public Class VelocityClientProvider

        Inherits CachingClientProvider(Of VelocityHostInfo, VelocityClusterSettings)

        ''' <summary>
        ''' Built on the first read of CacheFactory and reused afterwards; Stop sets it back to
        ''' Nothing so the next read builds a new one.
        ''' </summary>
        Private _CacheFactory As DataCacheFactory

        ''' <summary>
        ''' The single cache handle behind every operation in this class; it stays Nothing until a
        ''' VelocityCache read succeeds and is cleared again by Stop.
        ''' </summary>
        Private _DistributedCachingCache As DataCache

        ''' <summary>
        ''' Declared Shared, so it serializes cache creation across all instances of this provider,
        ''' not just within one.
        ''' </summary>
        Private Shared _CacheLock As New Object()

        ''' <summary>
        ''' Holds no lock of its own; in this class it is read only from VelocityCache, inside its
        ''' SyncLock, so two threads cannot build two factories.
        ''' </summary>
        Private ReadOnly Property CacheFactory As DataCacheFactory
            Get
                If _CacheFactory Is Nothing Then
                    ' An empty host list is a configuration error; it gets an ApplicationException
                    ' rather than a factory that points at no server.
                    If ClusterSettings.Hosts.Count > 0 Then
                        ' The list is sized to the host count up front, because there is exactly
                        ' one endpoint per configured host.
                        Dim cacheServers As New List(Of DataCacheServerEndpoint)(ClusterSettings.Hosts.Count)


                        For Each objHost As VelocityHostInfo In ClusterSettings.Hosts
                            ' Each endpoint is built from the host's name, its cache port and its
                            ' cache host name, in that order.
                            Dim cacheServer As New Microsoft.Data.Caching.DataCacheServerEndpoint(objHost.Name, objHost.CachePort, objHost.CacheHostName)
                            cacheServers.Add(cacheServer)
                        Next

                        ' Statistics are written only when the stats collector is enabled; the
                        ' step records the endpoint count, so three configured hosts are logged as
                        ' "3".
                        If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                            Dim stepProp As New KeyValuePair(Of String, String)(CacheStepProperty.NbEndPoints, cacheServers.Count.ToString)
                            DistributedCachingBusinessController.LogCachingOperation(CacheTimings.[Shared], "Config prepared", _
                                                WorkingPhase.InProgress, False, "", True, stepProp)
                        End If

                        ' Both Nullable settings must have a value, because reading .Value on an
                        ' empty Nullable throws. ClientTimeout is passed in milliseconds and
                        ' PollingInterval in whole seconds, so 30 seconds and 5 minutes become
                        ' 30000 and 300. Convert.ToInt32 rounds any fractional part to the nearest
                        ' integer.
                        _CacheFactory = New DataCacheFactory(cacheServers.ToArray, True, False, DataCacheLocalCacheSyncPolicy.TimeoutBased, _
                            Convert.ToInt32(SpecificClusterSettings.ClientTimeout.Value.TotalMilliseconds), _
                            Convert.ToInt32(SpecificClusterSettings.PollingInterval.Value.TotalSeconds))

                        If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                            DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Init, "Factory created", _
                                                WorkingPhase.InProgress, False, "", True)
                        End If
                    Else
                        ' This is not a DataCacheException, so the catch in VelocityCache lets it
                        ' through to the caller unprocessed.
                        Throw New ApplicationException("DistributedCaching Engine was enabled with no DistributedCaching Host Configured, please review configuration")
                    End If
                End If
                Return _CacheFactory
            End Get
        End Property

        ''' <summary>
        ''' The outer test skips the lock once the cache exists. The inner test stops a thread that
        ''' waited on the lock from building the cache a second time. On a DataCacheException the
        ''' provider is disabled for a while, the error is classified against DefaultJob because no
        ''' job is in hand, and the exception is thrown again, so the caller handles it as its own
        ''' failure. Other exceptions, such as the missing-host ApplicationException, propagate.
        ''' </summary>
        Public ReadOnly Property VelocityCache() As DataCache
            Get
                If _DistributedCachingCache Is Nothing Then
                    SyncLock _CacheLock
                        If _DistributedCachingCache Is Nothing Then

                            Try

                                If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                                    DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Init, "Init Start", _
                                                    WorkingPhase.Started, False, "", False)
                                End If

                                ' An empty or Nothing CacheName selects the cluster's default
                                ' cache; any other value opens the named cache.
                                If String.IsNullOrEmpty(SpecificClusterSettings.CacheName) Then
                                    _DistributedCachingCache = CacheFactory.GetDefaultCache()
                                Else
                                    _DistributedCachingCache = CacheFactory.GetCache(SpecificClusterSettings.CacheName)
                                End If


                                ' The status becomes Started only after a cache handle has been
                                ' obtained, so a failed GetCache leaves the status as it was.
                                SetCurrentStatus(DistributedCachingStatus.Started)

                                If DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector Then
                                    DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Init, "Cache created", _
                                                    WorkingPhase.Started, True, "", True)
                                End If


                            Catch errDC As DataCacheException
                                DisableTemporary()
                                ProcessDataCacheException(errDC, DistributedCachingProviderBase.Settings.CloudSettings.DefaultJob)
                                Throw
                            End Try
                        End If
                    End SyncLock
                End If
                Return _DistributedCachingCache
            End Get
        End Property

        ''' <summary>
        ''' The result is whatever the cache holds, cast to WrappedCacheObject. A stored object of
        ''' another type raises InvalidCastException, which the catch below does not handle. A
        ''' missing key, or a DataCacheException, gives Nothing. The concurrency mode decides what
        ''' is remembered for the key so that the next Put can use it.
        ''' </summary>
        Public Overrides Function [Get](objCacheJob As CacheJob) As WrappedCacheObject
            Try
                Dim returnValue As WrappedCacheObject = Nothing

                Select Case objCacheJob.Strategy.ConcurrencyMode
                    Case ConcurrencyMode.NoConcurrency
                        ' VB compares Nothing equal to "", so a region name that is Nothing also
                        ' means the item lives outside any region; every branch in this class uses
                        ' the same test.
                        If objCacheJob.Strategy.RegionName = "" Then
                            ' No version is tracked in this mode, so a later Put simply
                            ' overwrites.
                            returnValue = CType(VelocityCache.[Get](objCacheJob.Key), WrappedCacheObject)
                        Else
                            returnValue = CType(VelocityCache.[Get](objCacheJob.Key, objCacheJob.Strategy.RegionName), WrappedCacheObject)
                        End If
                    Case ConcurrencyMode.Optimistic, ConcurrencyMode.PessimisticPut
                        Dim itemVersion As DataCacheItemVersion = Nothing
                        If objCacheJob.Strategy.RegionName = "" Then
                            ' itemVersion is filled in by the call, and that value is what a later
                            ' optimistic or pessimistic-put write presents to the server.
                            returnValue = CType(VelocityCache.[Get](objCacheJob.Key, itemVersion), WrappedCacheObject)
                        Else
                            returnValue = CType(VelocityCache.[Get](objCacheJob.Key, itemVersion, objCacheJob.Strategy.RegionName), WrappedCacheObject)
                        End If
                        If returnValue IsNot Nothing Then
                            ' The version is kept per key. For example, reading an item at version
                            ' v1 stores v1, and the next Put for that key sends v1.
                            SetItemVersion(objCacheJob.Key, itemVersion)
                        Else
                            ' On a miss, any version left from an earlier read is dropped, so a
                            ' later Put takes the add path instead of presenting a stale version.
                            RemoveItemVersion(objCacheJob.Key)
                        End If
                    Case ConcurrencyMode.PessimisticGet
                        ' In this mode the per-key slot holds a lock handle rather than a version,
                        ' and it was put there by an earlier Get of the same key.
                        Dim objLockHandle As DataCacheLockHandle = CType(GetItemVersion(objCacheJob.Key), DataCacheLockHandle)

                        ' A lock still held from this client's previous read is released first, so
                        ' that lock does not block the GetAndLock below.
                        If objLockHandle IsNot Nothing Then
                            If objCacheJob.Strategy.RegionName = "" Then
                                VelocityCache.Unlock(objCacheJob.Key, objLockHandle)
                            Else
                                VelocityCache.Unlock(objCacheJob.Key, objLockHandle, objCacheJob.Strategy.RegionName)
                            End If
                        End If

                        If objCacheJob.Strategy.RegionName = "" Then
                            ' GetAndLock returns the value and locks the item for
                            ' PessimisticLockTimeout; objLockHandle is overwritten with the new
                            ' handle.
                            returnValue = CType(VelocityCache.GetAndLock(objCacheJob.Key, SpecificClusterSettings.PessimisticLockTimeout.Value, objLockHandle), WrappedCacheObject)
                        Else
                            returnValue = CType(VelocityCache.GetAndLock(objCacheJob.Key, SpecificClusterSettings.PessimisticLockTimeout.Value, objLockHandle, objCacheJob.Strategy.RegionName), WrappedCacheObject)
                        End If

                        If objLockHandle IsNot Nothing Then
                            ' The stored handle lets PutWithPessimisticGetConcurrency write the
                            ' item and release the lock in one call.
                            SetItemVersion(objCacheJob.Key, objLockHandle)
                        End If
                End Select

                Return returnValue

            Catch errDC As DataCacheException
                ' A failed read leaves the stored version or handle unreliable, so it is dropped
                ' and the next Put starts from the add path.
                If objCacheJob.Strategy.ConcurrencyMode <> ConcurrencyMode.NoConcurrency Then
                    RemoveItemVersion(objCacheJob.Key)
                End If
                ProcessDataCacheException(errDC, objCacheJob)
            End Try
            ' Reached only after a DataCacheException has been processed.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every item in the job's region that carries any one of the job's get tags. Each
        ''' raw key/object pair is converted to a key/WrappedCacheObject pair through
        ''' ConvertObjectToWrappedPair. After a DataCacheException the result is an empty list,
        ''' never Nothing.
        ''' </summary>
        Public Overrides Function MultipleGet(objCacheJob As CacheJob) As IEnumerable(Of KeyValuePair(Of String, WrappedCacheObject))

            Try

                Dim objResults As IEnumerable(Of KeyValuePair(Of String, Object)) = VelocityCache.GetObjectsByAnyTag(GetGetTags(objCacheJob), objCacheJob.Strategy.RegionName)

                Return New ConvertedEnumerable(Of KeyValuePair(Of String, Object), _
                                                KeyValuePair(Of String, WrappedCacheObject))(objResults, AddressOf ConvertObjectToWrappedPair)
            Catch errDC As DataCacheException
                ProcessDataCacheException(errDC, objCacheJob)
            End Try
            Return New List(Of KeyValuePair(Of String, WrappedCacheObject))
        End Function


        ''' <summary>
        ''' Returns True only when the server returned a version for the write. A skipped write (a
        ''' version conflict, an existing key on the add path, a missing item) and a
        ''' DataCacheException both yield False.
        ''' </summary>
        Public Overrides Function Put(objCacheJob As CachePutJob) As Boolean
            Dim objVersion As DataCacheItemVersion = Nothing

            Try

                Dim timeOut As TimeSpan = objCacheJob.GetTimeOut()
                Select Case objCacheJob.Job.Strategy.ConcurrencyMode
                    Case ConcurrencyMode.NoConcurrency
                        ' addItem False selects the overwriting Put overloads, so this mode
                        ' replaces whatever is stored.
                        objVersion = PutNoConcurrency(objCacheJob, timeOut, False)

                    Case ConcurrencyMode.Optimistic, ConcurrencyMode.PessimisticGet, _
                    ConcurrencyMode.PessimisticPut

                        Select Case objCacheJob.Job.Strategy.ConcurrencyMode
                            Case ConcurrencyMode.Optimistic
                                objVersion = PutWithOptimisticConcurrency(objCacheJob, timeOut)
                            Case ConcurrencyMode.PessimisticPut
                                objVersion = PutWithPessimisticPutConcurrency(objCacheJob, timeOut)
                            Case ConcurrencyMode.PessimisticGet
                                objVersion = PutWithPessimisticGetConcurrency(objCacheJob, timeOut)
                        End Select

                        ' In the pessimistic-get mode the lock handle is spent once PutAndUnlock
                        ' or Unlock has run, so it is always discarded. The other modes keep the
                        ' new version, so consecutive writes chain: a write with v1 returns v2,
                        ' and the next write sends v2.
                        If objCacheJob.Job.Strategy.ConcurrencyMode = ConcurrencyMode.PessimisticGet Then
                            RemoveItemVersion(objCacheJob.Job.Key)
                        Else
                            If objVersion IsNot Nothing Then
                                SetItemVersion(objCacheJob.Job.Key, objVersion)
                            Else
                                RemoveItemVersion(objCacheJob.Job.Key)
                            End If
                        End If
                End Select

            Catch errDC As DataCacheException
                ' On failure the version is dropped for the optimistic and pessimistic-put modes.
                ' A pessimistic-get lock handle is kept, so the next Get can still unlock the item
                ' before locking it again.
                If objCacheJob.Job.Strategy.ConcurrencyMode <> ConcurrencyMode.NoConcurrency _
                    AndAlso objCacheJob.Job.Strategy.ConcurrencyMode <> ConcurrencyMode.PessimisticGet Then
                    RemoveItemVersion(objCacheJob.Job.Key)
                End If
                ProcessDataCacheException(errDC, objCacheJob.Job)
            End Try
            ' objVersion is still Nothing if the write threw before the cache returned a version.
            Return objVersion IsNot Nothing
        End Function

        ''' <summary>
        ''' The adapter wraps a System.Web CacheItemRemovedCallback in a method that has the
        ''' DataCacheNotificationCallback signature, so existing removal handlers can listen to the
        ''' distributed cache.
        ''' </summary>
        Public Overrides Function AddCallBack(objCacheJob As CacheJob, itemRemovedCallback As CacheItemRemovedCallback) As Boolean
            Dim callBackAdapter As New VelocityCallBackAdapter(itemRemovedCallback)
            Return InternalAddCallBack(objCacheJob, AddressOf callBackAdapter.OnCacheNotificationCallBack)
        End Function

        ''' <summary>
        ''' Removes the key from the root of the cache or from the job's region; a
        ''' DataCacheException is processed and not rethrown.
        ''' </summary>
        Public Overrides Sub Remove(objJob As CacheJob)
            Try
                If objJob.Strategy.RegionName = "" Then
                    VelocityCache.Remove(objJob.Key)
                Else
                    VelocityCache.Remove(objJob.Key, objJob.Strategy.RegionName)
                End If
            Catch errDC As DataCacheException
                ProcessDataCacheException(errDC, objJob)
            End Try
        End Sub

        ''' <summary>
        ''' The expiry is reset only when Value's exact runtime type is WrappedCacheObject (GetType
        ''' Is does not match subclasses). The new expiry is the job's timeout counted from now, and
        ''' the stored value is not rewritten.
        ''' </summary>
        Public Overrides Sub ResetTimeOut(objCacheJob As CachePutJob)
            If objCacheJob.Value IsNot Nothing AndAlso objCacheJob.Value.GetType() Is GetType(WrappedCacheObject) Then
                Try
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        VelocityCache.ResetObjectTimeout(objCacheJob.Job.Key, objCacheJob.GetTimeOut())
                    Else
                        VelocityCache.ResetObjectTimeout(objCacheJob.Job.Key, objCacheJob.GetTimeOut(), objCacheJob.Job.Strategy.RegionName)
                    End If
                Catch errDC As DataCacheException
                    ProcessDataCacheException(errDC, objCacheJob.Job)
                End Try

            End If
        End Sub

        ''' <summary>
        ''' The base class stops first, then both handles are cleared without taking _CacheLock; the
        ''' next VelocityCache read connects again from the current settings.
        ''' </summary>
        Public Overrides Sub [Stop]()
            MyBase.Stop()
            _CacheFactory = Nothing
            _DistributedCachingCache = Nothing
        End Sub

        ''' <summary>
        ''' EvictionsOn decides whether the cache may evict items from the new region.
        ''' ProcessDataCacheException also calls this method when a region is missing and
        ''' AutoCreateRegions is set.
        ''' </summary>
        Public Overrides Sub CreateRegion(objJob As CacheJob)
            Try
                VelocityCache.CreateRegion(objJob.Strategy.RegionName, objJob.Strategy.EvictionsOn)
            Catch errDC As DataCacheException
                ProcessDataCacheException(errDC, objJob)
            End Try
        End Sub

        Public Overrides Sub ClearRegion(objJob As Pelviza.DNN.Caching.CacheJob)
            Try
                ' ClearRegion removes the region's items but keeps the region itself, while
                ' DeleteRegion below removes both.
                VelocityCache.ClearRegion(objJob.Strategy.RegionName)
            Catch errDC As DataCacheException
                ProcessDataCacheException(errDC, objJob)
            End Try
        End Sub

        Public Overrides Sub DeleteRegion(objJob As Pelviza.DNN.Caching.CacheJob)
            Try
                VelocityCache.RemoveRegion(objJob.Strategy.RegionName)
            Catch errDC As DataCacheException
                ProcessDataCacheException(errDC, objJob)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a new tag list on each call; an empty PutTagsList gives an empty list. Callers
        ''' test the PutTags string first and use the tagged overloads only when it is non-empty.
        ''' </summary>
        Private Function GetPutTags(objCacheJob As CacheJob) As List(Of DataCacheTag)
            Dim objPutTags As New List(Of DataCacheTag)
            For Each putTag As String In objCacheJob.Strategy.PutTagsList
                objPutTags.Add(New DataCacheTag(putTag))
            Next
            Return objPutTags
        End Function

        ''' <summary>
        ''' Produces the tags that MultipleGet matches with "any tag" semantics.
        ''' </summary>
        Private Function GetGetTags(objCacheJob As CacheJob) As List(Of DataCacheTag)
            Dim objGetTags As New List(Of DataCacheTag)
            For Each getTag As String In objCacheJob.Strategy.GetTagsList
                objGetTags.Add(New DataCacheTag(getTag))
            Next
            Return objGetTags
        End Function

        ''' <summary>
        ''' Completes the read-lock-write cycle started by a pessimistic-get Get, which stored the
        ''' lock handle. With a handle, PutAndUnlock writes the value and releases the lock in one
        ''' call. Without one, the item is added only if it does not exist yet.
        ''' </summary>
        Private Function PutWithPessimisticGetConcurrency(objCacheJob As CachePutJob, timeOut As TimeSpan) As DataCacheItemVersion
            Dim objVersion As DataCacheItemVersion = Nothing
            Dim objLock As Object = GetItemVersion(objCacheJob.Job.Key)
            If objLock IsNot Nothing Then
                ' The object is locked by the current client cache
                Dim objLockHandle As DataCacheLockHandle = CType(objLock, DataCacheLockHandle)

                ' Cache.NoSlidingExpiration is TimeSpan.Zero. A zero timeout selects the overloads
                ' without a timeout argument; any other value, such as 10 minutes, is passed as
                ' the item's time to live.
                If timeOut <> Cache.NoSlidingExpiration Then
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        ' The tagged overload is used only for a non-empty PutTags string, so
                        ' untagged items carry no empty tag list.
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, _
                                    objLockHandle, timeOut, GetPutTags(objCacheJob.Job))
                        Else
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, _
                                    objLockHandle, timeOut)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, _
                                    objLockHandle, timeOut, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, _
                                    objLockHandle, timeOut, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                Else
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, _
                                    objLockHandle, GetPutTags(objCacheJob.Job))
                        Else
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, _
                                    objLockHandle, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, _
                                    objLockHandle, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                End If
            Else
                ' The object is not locked, so this is an add
                If [Get](objCacheJob.Job) Is Nothing Then
                    ' Here Get locks the item whenever it exists, so reaching this line means the
                    ' key was absent. Add is used rather than Put, so a writer who created the key
                    ' in the meantime makes Add throw a key-exists DataCacheException instead of
                    ' being silently overwritten.
                    objVersion = PutNoConcurrency(objCacheJob, timeOut, True)
                ElseIf objCacheJob.Job.Strategy.RegionName = "" Then
                    ' The check locked the existing item, which is released as nothing is written.
                    VelocityCache.Unlock(objCacheJob.Job.Key, GetItemVersion(objCacheJob.Job.Key))
                Else
                    VelocityCache.Unlock(objCacheJob.Job.Key, GetItemVersion(objCacheJob.Job.Key), objCacheJob.Job.Strategy.RegionName)
                End If
            End If
            Return objVersion
        End Function

        ''' <summary>
        ''' Requires the version stored by an earlier Get in this mode. The current item is locked,
        ''' then checked for changes since that read. If it is unchanged, the new value is written
        ''' and unlocked; otherwise it is unlocked without a write and Nothing is returned. A
        ''' missing item is neither locked nor written.
        ''' </summary>
        Private Function PutWithPessimisticPutConcurrency(objCacheJob As CachePutJob, timeOut As TimeSpan) As DataCacheItemVersion
            Dim objVersion As DataCacheItemVersion = Nothing
            Dim objItemVersion As Object = GetItemVersion(objCacheJob.Job.Key)
            If objItemVersion IsNot Nothing Then
                Dim objLockHandle As DataCacheLockHandle = Nothing
                Dim wrappedObject As Object = Nothing
                Dim objLatestVersion As DataCacheItemVersion = Nothing

                If objCacheJob.Job.Strategy.RegionName = "" Then
                    ' The lock lasts at most PessimisticLockTimeout, so a lock that is never
                    ' released expires on the server.
                    wrappedObject = VelocityCache.GetAndLock(objCacheJob.Job.Key, SpecificClusterSettings.PessimisticLockTimeout.Value, objLockHandle)
                Else
                    wrappedObject = VelocityCache.GetAndLock(objCacheJob.Job.Key, SpecificClusterSettings.PessimisticLockTimeout.Value, objLockHandle, objCacheJob.Job.Strategy.RegionName)
                End If
                If wrappedObject IsNot Nothing Then
                    Try
                        objLatestVersion = CType(objItemVersion, DataCacheItemVersion)
                        Dim wrappedObjectByVersion As Object
                        If objCacheJob.Job.Strategy.RegionName = "" Then
                            ' GetIfNewer returns Nothing when the server's version still equals
                            ' the stored one, and otherwise returns the newer object.
                            wrappedObjectByVersion = VelocityCache.GetIfNewer(objCacheJob.Job.Key, objLatestVersion)
                        Else
                            wrappedObjectByVersion = VelocityCache.GetIfNewer(objCacheJob.Job.Key, objLatestVersion, objCacheJob.Job.Strategy.RegionName)
                        End If
                        ' For example, this client read v3 and another client has since written
                        ' v4; GetIfNewer(v3) returns the v4 object, so the write is skipped and
                        ' Put reports False.
                        If wrappedObjectByVersion Is Nothing Then
                            If timeOut <> Cache.NoSlidingExpiration Then
                                If objCacheJob.Job.Strategy.RegionName = "" Then
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle, timeOut, GetPutTags(objCacheJob.Job))
                                    Else
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle, timeOut)
                                    End If
                                Else
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle, timeOut, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                                    Else
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle, timeOut, objCacheJob.Job.Strategy.RegionName)
                                    End If
                                End If
                            Else
                                If objCacheJob.Job.Strategy.RegionName = "" Then
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle, GetPutTags(objCacheJob.Job))
                                    Else
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle)
                                    End If
                                Else
                                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle, GetPutTags(objCacheJob.Job), objCacheJob.Job.Strategy.RegionName)
                                    Else
                                        objVersion = VelocityCache.PutAndUnlock(objCacheJob.Job.Key, objCacheJob.Value, objLockHandle, objCacheJob.Job.Strategy.RegionName)
                                    End If
                                End If
                            End If
                        Else
                            ' Another client wrote after this client's read, so the lock is
                            ' released without writing and the other client's value stays.
                            If objCacheJob.Job.Strategy.RegionName = "" Then
                                VelocityCache.Unlock(objCacheJob.Job.Key, objLockHandle)
                            Else
                                VelocityCache.Unlock(objCacheJob.Job.Key, objLockHandle, objCacheJob.Job.Strategy.RegionName)
                            End If
                        End If
                    Catch ex As Exception
                        If objCacheJob.Job.Strategy.RegionName = "" Then
                            VelocityCache.Unlock(objCacheJob.Job.Key, objLockHandle)
                        Else
                            VelocityCache.Unlock(objCacheJob.Job.Key, objLockHandle, objCacheJob.Job.Strategy.RegionName)
                        End If
                        Throw ex
                    End Try
                End If
            Else
                ' The object is not locked, so this is an add
                If [Get](objCacheJob.Job) Is Nothing Then
                    ' Only an absent key is added; if Get finds an existing item, nothing is
                    ' written and Nothing is returned.
                    objVersion = PutNoConcurrency(objCacheJob, timeOut, True)
                End If
            End If
            Return objVersion
        End Function

        ''' <summary>
        ''' Writes with the version stored by the last Get or Put of this key. The server accepts it
        ''' only if the item is still at that version; otherwise the cache throws a
        ''' DataCacheException, which ProcessDataCacheException labels VERSION_MISMATCH. Without a
        ''' stored version the item is only added when absent.
        ''' </summary>
        Private Function PutWithOptimisticConcurrency(objCacheJob As CachePutJob, timeOut As TimeSpan) As DataCacheItemVersion
            Dim objVersion As DataCacheItemVersion = Nothing
            Dim objCacheItemVersion As DataCacheItemVersion = Nothing

            Dim objItemVersion As Object = GetItemVersion(objCacheJob.Job.Key)
            If objItemVersion IsNot Nothing Then
                ' The slot is filled only by Get and Put in the versioned modes, so in this mode
                ' it holds a DataCacheItemVersion.
                objCacheItemVersion = CType(objItemVersion, DataCacheItemVersion)

                If timeOut <> Cache.NoSlidingExpiration Then
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                            objCacheItemVersion, timeOut, GetPutTags(objCacheJob.Job))
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                           objCacheItemVersion, timeOut)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                            objCacheItemVersion, timeOut, GetPutTags(objCacheJob.Job), _
                                            objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                           objCacheItemVersion, timeOut, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                Else
                    If objCacheJob.Job.Strategy.RegionName = "" Then
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                           objCacheItemVersion, GetPutTags(objCacheJob.Job))
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                           objCacheItemVersion)
                        End If
                    Else
                        If objCacheJob.Job.Strategy.PutTags <> "" Then
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                           objCacheItemVersion, GetPutTags(objCacheJob.Job), _
                                           objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, _
                                           objCacheItemVersion, objCacheJob.Job.Strategy.RegionName)
                        End If
                    End If
                End If
            Else
                ' The object is not locked, so this is an add
                If [Get](objCacheJob.Job) Is Nothing Then
                    ' Add fails on an existing key, so a concurrent first write by another client
                    ' surfaces as an exception instead of being lost.
                    objVersion = PutNoConcurrency(objCacheJob, timeOut, True)
                End If
            End If
            Return objVersion
        End Function

        ''' <summary>
        ''' Chooses one of sixteen overloads from four independent choices: expiry (a non-zero
        ''' timeout or none), root or region, tags or none, and Add or Put. Add throws if the key
        ''' already exists; Put replaces any existing value. Returns the version the server assigned
        ''' to the stored item.
        ''' </summary>
        Private Function PutNoConcurrency(objCacheJob As CachePutJob, timeOut As TimeSpan, addItem As Boolean) As DataCacheItemVersion
            Dim objVersion As DataCacheItemVersion
            If timeOut <> Cache.NoSlidingExpiration Then
                If objCacheJob.Job.Strategy.RegionName = "" Then
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job))
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job))
                        End If
                    Else
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value, timeOut)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, timeOut)
                        End If
                    End If
                Else
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job), _
                                    objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, timeOut, GetPutTags(objCacheJob.Job), _
                                    objCacheJob.Job.Strategy.RegionName)
                        End If
                    Else
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value, timeOut, _
                                     objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, timeOut, _
                                     objCacheJob.Job.Strategy.RegionName)

                        End If
                    End If
                End If
            Else
                If objCacheJob.Job.Strategy.RegionName = "" Then
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value, GetPutTags(objCacheJob.Job))
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, GetPutTags(objCacheJob.Job))
                        End If
                    Else
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value)
                        End If
                    End If
                Else
                    If objCacheJob.Job.Strategy.PutTags <> "" Then
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value, GetPutTags(objCacheJob.Job), _
                                    objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value, GetPutTags(objCacheJob.Job), _
                                    objCacheJob.Job.Strategy.RegionName)
                        End If
                    Else
                        If addItem Then
                            objVersion = VelocityCache.Add(objCacheJob.Job.Key, objCacheJob.Value,
                                                           objCacheJob.Job.Strategy.RegionName)
                        Else
                            objVersion = VelocityCache.Put(objCacheJob.Job.Key, objCacheJob.Value,
                                                           objCacheJob.Job.Strategy.RegionName)
                        End If


                    End If
                End If
            End If
            Return objVersion
        End Function

        ''' <summary>
        ''' Registers the callback on this one key for RemoveItem notifications only, so other
        ''' operations on the key do not raise it. Returns True once registered, or False after a
        ''' DataCacheException.
        ''' </summary>
        Private Function InternalAddCallBack(objJob As CacheJob, clientCallBack As DataCacheNotificationCallback) As Boolean
            Try
                If objJob.Strategy.RegionName = "" Then
                    VelocityCache.AddItemLevelCallback(objJob.Key, _
                                                                                   DataCacheOperation.RemoveItem, clientCallBack)
                Else
                    VelocityCache.AddItemLevelCallback(objJob.Key, _
                                                                                   DataCacheOperation.RemoveItem, clientCallBack, objJob.Strategy.RegionName)
                End If
                Return True
            Catch errDC As DataCacheException
                ProcessDataCacheException(errDC, objJob)

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Maps the library error code to the status label written in each Case; a code not listed
        ''' keeps the UNKNOWN label. Codes labelled as internal, out-of-memory and server-dead
        ''' failures also disable the provider temporarily. A missing region may be created. Every
        ''' call records the label and message through AddError, whatever the code.
        ''' </summary>
        Private Sub ProcessDataCacheException(dcex As DataCacheException, objJob As CacheJob)
            Dim errStatus As String = "ErrStatus.UNKNOWN"

            Select Case dcex.ErrorCode
                Case 22
                    errStatus = "ErrStatus.INTERNAL_ERROR, ErrStatus.NO_WRITE_QUORUM, ErrStatus.CHANNEL_CLOSED, ErrStatus.REPLICATION_FAILED, ErrStatus.REGIONID_NOT_FOUND, ErrStatus.SLOT_LATCHED, ErrStatus.NOT_PRIMARY"
                    'SLOT_LATCHED is thrown when a slot is latched due to some active primary changing or replica not responding for a read request.
                    'NOT_PRIMARY is thrown when a primary changes when a read is in progress.
                    ' In either case, operation should be retried for good cache host.
                    Me.DisableTemporary()
                Case 5
                    errStatus = "ErrStatus.INVALID_REGION, ErrStatus.INVALID_CACHE"
                    'Will be thrown when named cache is removed when the clients are connected.
                Case 9
                    errStatus = "ErrStatus.REGION_ALREADY_EXISTS"
                Case 23
                    errStatus = "ErrStatus.TIMEOUT"
                    'Timeout is thrown when cache host has started throttling or when there is a network issue or timeout has been set to low.
                Case 7
                    errStatus = "ErrStatus.REGION_DOES_NOT_EXIST"
                    If Me.SpecificClusterSettings.AutoCreateRegions Then
                        ' Only the region is created here; the failed operation is not retried, so
                        ' the next job for that region finds it in place.
                        CreateRegion(objJob)
                    End If
                Case 1
                    errStatus = "ErrStatus.VERSION_MISMATCH"
                Case 10
                    errStatus = "ErrStatus.KEY_ALREADY_EXISTS"
                Case 8
                    errStatus = "ErrStatus.KEY_DOES_NOT_EXIST"
                Case 11
                    errStatus = "ErrStatus.NAMED_CACHE_DOES_NOT_EXIST"
                    'Misconfiguration in app.config will lead to this error. can happen when named cache get removed on server
                Case 12
                    errStatus = "ErrStatus.MAX_NAMED_CACHE_COUNT_EXCEEDED"
                Case 13
                    errStatus = "ErrStatus.OBJECT_LOCKED"
                Case 14
                    errStatus = "ErrStatus.OBJECT_NOT_LOCKED"
                Case 15
                    errStatus = "ErrStatus.INVALID_LOCK"
                    ' Thrown when locked is removed from server and object is explicitly unlocked.
                Case 16
                    errStatus = "ErrStatus.INVALID_ENUMERATOR"
                Case 4
                    errStatus = "ErrStatus.OUT_OF_MEMORY"
                    Me.DisableTemporary()
                Case 19
                    errStatus = "ErrStatus.SERVER_DEAD"
                    Me.DisableTemporary()
                Case 24
                    errStatus = "ErrStatus.CLIENT_SERVER_VERSION_MISMATCH"
            End Select

            Me.AddError(New KeyValuePair(Of String, String)(errStatus, dcex.Message))
            If DistributedCachingProviderBase.Settings.LoggingSettings.EnableDebugLogging Then
                ' With debug logging on, the exception is queued with the job's key and region.
                ' When it comes from VelocityCache, these are the values of the configured
                ' DefaultJob.
                Dim vEx As New VelocityCachingException(errStatus, dcex, objJob.Key, objJob.Strategy.RegionName)
                AsyncLogger.Instance.AddException(vEx)
            End If
        End Sub

    End Class

End Namespace
