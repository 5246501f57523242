' Wraps the Enyim memcached client behind the caching provider base class, turning cache jobs into
' memcached gets, stores, check-and-set writes and removes. The client is built lazily on first
' access from the cluster settings and is dropped by Stop, so the next access builds a fresh one.
' When a job's strategy asks for concurrency, Get and MultipleGet record each item's memcached
' version through SetItemVersion, and Put later writes only through CheckAndSet against that
' recorded version. Notifications, timeout resets and regions are not offered and throw
' NotImplementedException.
Imports System.Net
Imports System.Web
Imports Pelviza.DNN.Caching.Config
Imports Pelviza.Collections
Imports System.Web.Caching

Imports Enyim.Caching
Imports Enyim.Caching.Configuration
Imports Enyim.Caching.Memcached
Namespace Client.Memcached

	Public Class MemcachedClientProvider
		Inherits CachingClientProvider(Of CachingPortBasedHostInfo, MemcachedClusterSettings)


		''' <summary>
		''' Holds the lazily created client; Nothing means it has not been built yet or Stop has
		''' cleared it.
		''' </summary>
		Private _MemcachedClient As MemcachedClient

		Private ReadOnly Property MemcachedClient As MemcachedClient
			Get
				' The whole configuration is read only here, so settings changed later take effect
				' only after Stop clears the field.
				If _MemcachedClient Is Nothing Then
					Dim config As New MemcachedClientConfiguration

                    ' No Case Else, so a locator value outside these two cases leaves the
                    ' configuration's own default locator in place.
                    Select Case SpecificClusterSettings.NodeLocator
                        Case Client.NodeLocator.DefaultLocator
                            config.NodeLocator = GetType(Enyim.Caching.Memcached.DefaultNodeLocator)

                        Case Client.NodeLocator.SingleNode
                            config.NodeLocator = GetType(Enyim.Caching.Memcached.SingleNodeLocator)

                    End Select

                    ' As with the locator, a value matching none of these cases keeps the
                    ' configuration's default key transformer.
                    Select Case SpecificClusterSettings.KeyTransformer
                        Case Client.KeyTransformer.DefaultKeyTransformer
                            config.KeyTransformer = GetType(Enyim.Caching.Memcached.DefaultKeyTransformer)
                        Case Client.KeyTransformer.Base64
                            config.KeyTransformer = GetType(Enyim.Caching.Memcached.Base64KeyTransformer)
                        Case Client.KeyTransformer.Sha1
                            config.KeyTransformer = GetType(Enyim.Caching.Memcached.SHA1KeyTransformer)
                        Case Client.KeyTransformer.TigerHash
                            config.KeyTransformer = GetType(Enyim.Caching.Memcached.TigerHashKeyTransformer)
                    End Select
                    config.Transcoder = GetType(Enyim.Caching.Memcached.DefaultTranscoder)

                    config.SocketPool.MinPoolSize = SpecificClusterSettings.MinPoolSize
                    config.SocketPool.MaxPoolSize = SpecificClusterSettings.MaxPoolSize
                    ' The timeouts are STimeSpan settings whose Value is handed to the socket
                    ' pool.
                    config.SocketPool.ConnectionTimeout = SpecificClusterSettings.ClientTimeout.Value

                    config.SocketPool.DeadTimeout = SpecificClusterSettings.DeadTimeOut.Value
                    config.SocketPool.ReceiveTimeout = SpecificClusterSettings.ReceiveTimeOut.Value

                    Dim addresses() As IPAddress
                    For Each objHost As CachingPortBasedHostInfo In SpecificClusterSettings.Hosts
						' Only the first resolved address of each host is used, and a host that
						' resolves to zero addresses is skipped rather than added to the server
						' list.
						addresses = Dns.GetHostAddresses(objHost.Name)
						If addresses.Length > 0 Then
							config.Servers.Add(New IPEndPoint(addresses(0), objHost.CachePort))
						End If
					Next

					_MemcachedClient = New MemcachedClient(config)
					' The status is set to Started only once, when the client is first built.
					SetCurrentStatus(DistributedCachingStatus.Started)
				End If
				Return _MemcachedClient
			End Get
		End Property

        Public Overrides Function [Get](objCacheJob As CacheJob) As WrappedCacheObject

            Dim objResult As WrappedCacheObject = Nothing

            ' Without concurrency a plain get suffices; otherwise the multi-key overload is used
            ' because it also returns each key's version.
            If objCacheJob.Strategy.ConcurrencyMode = ConcurrencyMode.NoConcurrency Then
                objResult = MemcachedClient.Get(Of WrappedCacheObject)(objCacheJob.FormattedKey)
            Else
                Dim arrKeys() As String = {objCacheJob.FormattedKey}
                Dim objValues As IDictionary(Of String, UInt64) = Nothing
                Dim objResults As IDictionary(Of String, Object) = MemcachedClient.Get(arrKeys, objValues)
                ' Exactly one entry means the key was found, so its version is recorded for a
                ' later Put, for example key "k" with version 42 lets Put issue CheckAndSet("k",
                ' value, 42); a miss clears any stale version so Put falls back to Add.
                If objResults IsNot Nothing AndAlso objResults.Count = 1 Then
                    SetItemVersion(objCacheJob.FormattedKey, objValues(objCacheJob.FormattedKey))
                    objResult = CType(objResults(objCacheJob.FormattedKey), WrappedCacheObject)
                Else
                    RemoveItemVersion(objCacheJob.FormattedKey)
                End If
            End If
            Return objResult
        End Function

        Public Overrides Function MultipleGet(objCacheJob As CacheJob) As IEnumerable(Of KeyValuePair(Of String, WrappedCacheObject))
            ' The keys come from GetTagKeys, so one job can fetch several cached items in a single
            ' round trip.
            Dim arrKeys As IEnumerable(Of String) = GetTagKeys(objCacheJob)
            Dim dicCacheObjects As IDictionary(Of String, Object)
            If objCacheJob.Strategy.ConcurrencyMode = ConcurrencyMode.NoConcurrency Then
                dicCacheObjects = MemcachedClient.Get(arrKeys)
            Else
                Dim dicVersions As IDictionary(Of String, ULong) = Nothing
                dicCacheObjects = MemcachedClient.Get(arrKeys, dicVersions)
                ' Versions are recorded for every key returned, so a following Put on any of them
                ' can use check-and-set.
                For Each kvp As KeyValuePair(Of String, ULong) In dicVersions
                    SetItemVersion(kvp.Key, kvp.Value)
                Next
            End If
            ' The conversion is applied through ConvertedEnumerable with
            ' ConvertObjectToWrappedPair as each pair is enumerated, not copied up front.
            Return New ConvertedEnumerable(Of KeyValuePair(Of String, Object), KeyValuePair(Of String, WrappedCacheObject))(dicCacheObjects, AddressOf ConvertObjectToWrappedPair)
        End Function

        Public Overrides Function Put(objCacheJob As CachePutJob) As Boolean
            Dim objResult As Boolean
            If objCacheJob.Job.Strategy.ConcurrencyMode = ConcurrencyMode.NoConcurrency Then
                ' Absolute expiration wins over sliding; with neither set the item is stored with
                ' no expiry. The sliding span is passed as a relative lifetime.
                If objCacheJob.Value.AbsoluteExpiration <> Cache.NoAbsoluteExpiration Then
                    objResult = MemcachedClient.Store(StoreMode.Set, objCacheJob.Job.FormattedKey, objCacheJob.Value, objCacheJob.Value.AbsoluteExpiration)
                ElseIf objCacheJob.Value.SlidingExpriration <> Cache.NoSlidingExpiration Then
                    objResult = MemcachedClient.Store(StoreMode.Set, objCacheJob.Job.FormattedKey, objCacheJob.Value, objCacheJob.Value.SlidingExpriration)
                Else
                    objResult = MemcachedClient.Store(StoreMode.Set, objCacheJob.Job.FormattedKey, objCacheJob.Value)
                End If
            Else
                ' A recorded version means this key was read earlier, so the write succeeds only
                ' if memcached still holds that same version.
                Dim version As Object = GetItemVersion(objCacheJob.Job.FormattedKey)
                If version IsNot Nothing Then
                    If objCacheJob.Value.AbsoluteExpiration <> Cache.NoAbsoluteExpiration Then
                        objResult = MemcachedClient.CheckAndSet(objCacheJob.Job.FormattedKey, objCacheJob.Value, CType(version, UInt64), objCacheJob.Value.AbsoluteExpiration)
                    ElseIf objCacheJob.Value.SlidingExpriration <> Cache.NoSlidingExpiration Then
                        objResult = MemcachedClient.CheckAndSet(objCacheJob.Job.FormattedKey, objCacheJob.Value, CType(version, UInt64), objCacheJob.Value.SlidingExpriration)
                    Else
                        objResult = MemcachedClient.CheckAndSet(objCacheJob.Job.FormattedKey, objCacheJob.Value, CType(version, UInt64))
                    End If
                Else
                    ' With no recorded version the key is read first; if it is absent, Add creates
                    ' it only when no other writer has stored it meanwhile. If it is present,
                    ' nothing is stored and False is returned, but that Get has now recorded the
                    ' version, so a second Put will go through CheckAndSet.
                    If [Get](objCacheJob.Job) Is Nothing Then
                        If objCacheJob.Value.AbsoluteExpiration <> Cache.NoAbsoluteExpiration Then
                            objResult = MemcachedClient.Store(StoreMode.Add, objCacheJob.Job.FormattedKey, objCacheJob.Value, objCacheJob.Value.AbsoluteExpiration)
                        ElseIf objCacheJob.Value.SlidingExpriration <> Cache.NoSlidingExpiration Then
                            objResult = MemcachedClient.Store(StoreMode.Add, objCacheJob.Job.FormattedKey, objCacheJob.Value, objCacheJob.Value.SlidingExpriration)
                        Else
                            objResult = MemcachedClient.Store(StoreMode.Add, objCacheJob.Job.FormattedKey, objCacheJob.Value)
                        End If
                    End If
                End If
            End If

            Return objResult
        End Function

        Public Overrides Function AddCallBack(objCacheJob As CacheJob, itemRemovedCallback As CacheItemRemovedCallback) As Boolean
            Throw New NotImplementedException("Memcached dot not support notifications")
        End Function

        Public Overrides Sub Remove(objJob As CacheJob)
            MemcachedClient.Remove(objJob.FormattedKey)
        End Sub

        Public Overrides Sub ResetTimeOut(objCacheJob As CachePutJob)
            Throw New NotImplementedException("Memcached directly supports sliding expiration")
        End Sub

        Public Overrides Sub [Stop]()
            MyBase.Stop()
            ' Clearing the field makes the next client access rebuild the client from the current
            ' settings.
            _MemcachedClient = Nothing
        End Sub

        Public Overrides Sub CreateRegion(objJob As CacheJob)
            Throw New NotImplementedException("Memcached does not support regions")
        End Sub

        Public Overrides Sub ClearRegion(objJob As CacheJob)
            Throw New NotImplementedException("Memcached does not support regions")
        End Sub

        Public Overrides Sub DeleteRegion(objJob As CacheJob)
            Throw New NotImplementedException("Memcached does not support regions")
        End Sub

	End Class

End Namespace
