Imports System.Collections
Imports System.IO
Imports System.Web
Imports System.Web.Caching
Imports System.Xml.Serialization
Imports Pelviza.DNN.Caching.Analysis
Imports Pelviza.DNN.Caching.Client
Imports Pelviza.DNN.Diagnostics

''' <summary>
''' The engine behind both DNN providers. Items live in the local ASP.NET cache; each key's
''' strategy, resolved through CloudSettings.GetKeyJob, decides what also goes to its cluster,
''' so that a web farm sees the same items and the same removals.
''' </summary>
Public Class DistributedCachingProviderBase

#Region "Shared State"

    Private Shared _Instance As New DistributedCachingProviderBase
    Private Shared _Settings As DistributedCachingProviderSettings
    Private Shared ReadOnly _SettingsLock As New Object

    ''' <summary>
    ''' Providers the engine used since the settings were loaded, with the regions created and
    ''' the keys whose removal notifications were asked for through each.
    ''' </summary>
    Private Shared _Providers As New Dictionary(Of CachingClientProvider, HashSet(Of String))

    ''' <summary>
    ''' Sliding expirations of the items whose cluster copy needs its time-out reset on local hits.
    ''' </summary>
    Private Shared _SlidingItems As New Dictionary(Of String, TimeSpan)

    ''' <summary>
    ''' The DNN key of each key the engine formatted, under its formatted form and under its own
    ''' (Velocity stores, and Redis's custom channel publishes, the unformatted key), so that a key
    ''' coming back from a cluster is taken back to the DNN key.
    ''' </summary>
    Private Shared _SourceKeys As New Dictionary(Of String, String)

    Private Const PersistentFolder As String = "PersistentCache"

    Public Shared Function Instance() As DistributedCachingProviderBase
        Return _Instance
    End Function

    ''' <summary>
    ''' Loaded once from the module's settings file, defaults when there is none.
    ''' </summary>
    Public Shared ReadOnly Property Settings As DistributedCachingProviderSettings
        Get
            If _Settings Is Nothing Then
                SyncLock _SettingsLock
                    If _Settings Is Nothing Then
                        _Settings = DistributedCachingProviderSettings.GetConfig()
                    End If
                End SyncLock
            End If
            Return _Settings
        End Get
    End Property

    ''' <summary>
    ''' Stops the providers in use and drops the settings, so the next read loads them again.
    ''' </summary>
    Public Shared Sub ClearSettings()
        SyncLock _SettingsLock
            SyncLock _Providers
                For Each objProvider As CachingClientProvider In _Providers.Keys
                    objProvider.Stop()
                Next
                _Providers.Clear()
            End SyncLock
            SyncLock _SlidingItems
                _SlidingItems.Clear()
            End SyncLock
            SyncLock _SourceKeys
                _SourceKeys.Clear()
            End SyncLock
            _Settings = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' The keys put to the clusters, kept as a cached item under the catalog key.
    ''' </summary>
    Public Shared ReadOnly Property ClusterCatalog As Dictionary(Of String, Boolean)
        Get
            Dim catalog As Dictionary(Of String, Boolean) = TryCast(Instance.GetItem(Settings.CloudSettings.CatalogKey), Dictionary(Of String, Boolean))
            If catalog Is Nothing Then
                catalog = New Dictionary(Of String, Boolean)
            End If
            Return catalog
        End Get
    End Property

#End Region

#Region "Regions"

    Public Shared Sub ClearRegion(ByVal regionName As String)
        ForEachRegionProvider(regionName, Sub(objProvider, objJob) objProvider.ClearRegion(objJob))
    End Sub

    Public Shared Sub DeleteRegion(ByVal regionName As String)
        ForEachRegionProvider(regionName, Sub(objProvider, objJob)
                                              objProvider.DeleteRegion(objJob)
                                              SyncLock _Providers
                                                  If _Providers.ContainsKey(objProvider) Then
                                                      _Providers(objProvider).Remove(RegionEntry(regionName))
                                                  End If
                                              End SyncLock
                                          End Sub)
    End Sub

    Public Shared Sub ClearRegions()
        For Each regionName As String In GetRegionNames()
            ClearRegion(regionName)
        Next
    End Sub

    Public Shared Sub DeleteRegions()
        For Each regionName As String In GetRegionNames()
            DeleteRegion(regionName)
        Next
    End Sub

    ''' <summary>
    ''' The regions that the strategies in use name.
    ''' </summary>
    Private Shared Function GetRegionNames() As List(Of String)
        Return Settings.CloudSettings.GetDefaultJobs().Select(Function(objJob) objJob.Strategy.RegionName) _
            .Where(Function(regionName) Not String.IsNullOrEmpty(regionName)).Distinct().ToList()
    End Function

    Private Shared Sub ForEachRegionProvider(ByVal regionName As String, ByVal action As Action(Of CachingClientProvider, CacheJob))
        Dim objStrategy As New CacheStrategy()
        objStrategy.RegionName = regionName
        Dim objJob As New CacheJob(StrategyType.Default, objStrategy, "")
        For Each objCluster As CachingClusterSettings In Settings.ClientSettings.AvailableClusters.Values
            Dim objProvider As CachingClientProvider = objCluster.ClientProvider
            If objProvider.ProviderSettings.SupportsRegions Then
                action(objProvider, objJob)
            End If
        Next
    End Sub

    Private Shared Function RegionEntry(ByVal regionName As String) As String
        Return "region:" & regionName
    End Function

#End Region

#Region "Public Methods"

    Public Function Add(ByVal key As String, ByVal value As Object, ByVal dependencies As CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As CacheItemPriority, ByVal onRemoveCallback As CacheItemRemovedCallback) As Object
        Dim existing As Object = Me.GetItem(key)
        If existing IsNot Nothing Then
            Return existing
        End If
        Me.Insert(key, value, dependencies, absoluteExpiration, slidingExpiration, priority, onRemoveCallback, False)
        Return Nothing
    End Function

    Public Function GetEnumerator() As IDictionaryEnumerator
        Return HttpRuntime.Cache.GetEnumerator()
    End Function

    ''' <summary>
    ''' The local cache first; on a miss, the cluster of a distributed strategy.
    ''' </summary>
    Public Function GetItem(ByVal key As String) As Object
        Dim objJob As CacheJob = Settings.CloudSettings.GetKeyJob(key)
        Dim value As Object = HttpRuntime.Cache.Get(key)
        If value IsNot Nothing Then
            Me.ResetSlidingTimeOut(objJob)
            Return value
        End If
        If GetDistributionType(objJob) <> CacheDistributionType.Serialized Then
            Return Nothing
        End If
        Dim objProvider As CachingClientProvider = GetProvider(objJob)
        If objProvider Is Nothing Then
            Return Nothing
        End If
        If Not Settings.CloudSettings.NoCatalog AndAlso Not objJob.Strategy.SkipCatalogCheck AndAlso Not ClusterCatalog.ContainsKey(key) Then
            Return Nothing
        End If
        Dim wrapped As WrappedCacheObject = Nothing
        Try
            KeepSourceKey(objJob)
            If objJob.Strategy.BatchMode = BatchMode.Bundle Then
                Dim bundle As Dictionary(Of String, WrappedCacheObject) = Me.GetBundle(objProvider, objJob)
                For Each objPair As KeyValuePair(Of String, WrappedCacheObject) In bundle
                    ' The key's own item is inserted once, below.
                    If objPair.Key <> key Then
                        Me.InsertFromCluster(objProvider, Settings.CloudSettings.GetKeyJob(objPair.Key), objPair.Key, objPair.Value)
                    End If
                Next
                bundle.TryGetValue(key, wrapped)
            Else
                If objJob.Strategy.GetTags <> "" Then
                    For Each objPair As KeyValuePair(Of String, WrappedCacheObject) In objProvider.MultipleGet(objJob)
                        Dim sourceKey As String = GetSourceKey(objPair.Key)
                        If sourceKey = key Then
                            wrapped = objPair.Value
                        ElseIf sourceKey IsNot Nothing Then
                            Me.InsertFromCluster(objProvider, Settings.CloudSettings.GetKeyJob(sourceKey), sourceKey, objPair.Value)
                        End If
                    Next
                End If
                If wrapped Is Nothing AndAlso Not objProvider.Disabled Then
                    wrapped = objProvider.Get(objJob)
                End If
            End If
        Catch ex As Exception
            objProvider.ProcessException(ex, DistributedCachingStatus.InternalError.ToString(), True)
        End Try
        If wrapped Is Nothing Then
            Return Nothing
        End If
        Me.InsertFromCluster(objProvider, objJob, key, wrapped)
        Me.Log(objJob, "Get from cluster")
        Return wrapped.Value
    End Function

    ''' <summary>
    ''' Reads a persistent item back from the file store when the cache no longer holds it.
    ''' </summary>
    Public Function GetPersistentCacheItem(ByVal key As String, ByVal objType As Type) As Object
        Dim value As Object = Me.GetItem(key)
        Dim path As String = GetPersistentPath(key)
        If value Is Nothing AndAlso File.Exists(path) Then
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read)
                value = New XmlSerializer(objType).Deserialize(stream)
            End Using
            Me.Insert(key, value, False)
        End If
        Return value
    End Function

    Public Sub Insert(ByVal key As String, ByVal value As Object, ByVal persistAppRestart As Boolean)
        Me.Insert(key, value, Nothing, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing, persistAppRestart)
    End Sub

    Public Sub Insert(ByVal key As String, ByVal value As Object, ByVal dependency As CacheDependency, ByVal persistAppRestart As Boolean)
        Me.Insert(key, value, dependency, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing, persistAppRestart)
    End Sub

    Public Sub Insert(ByVal key As String, ByVal value As Object, ByVal dependency As CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal persistAppRestart As Boolean)
        Me.Insert(key, value, dependency, absoluteExpiration, slidingExpiration, CacheItemPriority.Normal, Nothing, persistAppRestart)
    End Sub

    ''' <summary>
    ''' Into the local cache, then to the cluster as the key's strategy says, then, for a
    ''' persistent item, into the file store.
    ''' </summary>
    Public Sub Insert(ByVal key As String, ByVal value As Object, ByVal dependency As CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As CacheItemPriority, ByVal onRemoveCallback As CacheItemRemovedCallback, ByVal persistAppRestart As Boolean)
        Dim objJob As CacheJob = Settings.CloudSettings.GetKeyJob(key)
        Me.InsertLocal(objJob, key, value, dependency, absoluteExpiration, slidingExpiration, priority, onRemoveCallback)
        If persistAppRestart Then
            Directory.CreateDirectory(PersistentFolderPath)
            Using stream As New FileStream(GetPersistentPath(key), FileMode.Create, FileAccess.Write)
                Dim serializer As New XmlSerializer(value.GetType())
                serializer.Serialize(stream, value)
            End Using
        End If
        Dim objProvider As CachingClientProvider = GetProvider(objJob)
        If objProvider IsNot Nothing Then
            Try
                Me.Distribute(objProvider, objJob, key, value, absoluteExpiration, slidingExpiration)
            Catch ex As Exception
                objProvider.ProcessException(ex, DistributedCachingStatus.InternalError.ToString(), True)
            End Try
        End If
        Me.Log(objJob, "Insert")
    End Sub

    ''' <summary>
    ''' Deletes the store's files whose items are no longer cached.
    ''' </summary>
    Public Function PurgeCache() As String
        Dim count As Integer
        If Directory.Exists(PersistentFolderPath) Then
            For Each path As String In Directory.GetFiles(PersistentFolderPath, "*.xml")
                If HttpRuntime.Cache.Get(Uri.UnescapeDataString(IO.Path.GetFileNameWithoutExtension(path))) Is Nothing Then
                    File.Delete(path)
                    count += 1
                End If
            Next
        End If
        Return String.Format("{0} persistent cache item(s) purged", count)
    End Function

    ''' <summary>
    ''' Local first, then the cluster, whose providers notify the other servers.
    ''' </summary>
    Public Sub Remove(ByVal key As String)
        Dim objJob As CacheJob = Settings.CloudSettings.GetKeyJob(key)
        HttpRuntime.Cache.Remove(key)
        SyncLock _SlidingItems
            _SlidingItems.Remove(key)
        End SyncLock
        Dim objProvider As CachingClientProvider = GetProvider(objJob)
        If objProvider IsNot Nothing AndAlso Not objJob.Strategy.DisableClusterRemoval Then
            Try
                Select Case GetDistributionType(objJob)
                    Case CacheDistributionType.Serialized, CacheDistributionType.LOCALMASTER
                        objProvider.Remove(objJob)
                        If objJob.Strategy.BatchMode = BatchMode.Bundle AndAlso Not objProvider.Disabled Then
                            Me.UpdateBundle(objProvider, objJob, key, Nothing)
                        End If
                    Case CacheDistributionType.NotDistributed
                        If objJob.ShouldSynchronize Then
                            objProvider.Remove(Settings.CloudSettings.GetDependencyJob(objJob))
                        End If
                End Select
            Catch ex As Exception
                objProvider.ProcessException(ex, DistributedCachingStatus.InternalError.ToString(), True)
            End Try
        End If
        Me.Log(objJob, "Remove")
    End Sub

    Public Sub RemovePersistentCacheItem(ByVal key As String)
        Me.Remove(key)
        File.Delete(GetPersistentPath(key))
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The file store of persistent items, in the application's folder.
    ''' </summary>
    Private Shared ReadOnly Property PersistentFolderPath As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, PersistentFolder)
        End Get
    End Property

    Private Shared Function GetPersistentPath(ByVal key As String) As String
        Return IO.Path.Combine(PersistentFolderPath, Uri.EscapeDataString(key) & ".xml")
    End Function

    Private Shared Function GetDistributionType(ByVal objJob As CacheJob) As CacheDistributionType
        If objJob.Strategy.DistributionType = CacheDistributionType.Undefined Then
            Return Settings.CloudSettings.DefaultSerializationMode
        End If
        Return objJob.Strategy.DistributionType
    End Function

    ''' <summary>
    ''' The provider of the job's cluster ("" means the first), or Nothing when the job is not to
    ''' be distributed now.
    ''' </summary>
    Private Shared Function GetProvider(ByVal objJob As CacheJob) As CachingClientProvider
        If Not Settings.EffectiveEnabledDistributedCache OrElse Not objJob.Strategy.Enabled Then
            Return Nothing
        End If
        Dim objCluster As CachingClusterSettings = Nothing
        If String.IsNullOrEmpty(objJob.Strategy.ClusterName) Then
            objCluster = Settings.ClientSettings.AvailableClusters.Values.FirstOrDefault()
        ElseIf Not Settings.ClientSettings.AvailableClusters.TryGetValue(objJob.Strategy.ClusterName, objCluster) Then
            Return Nothing
        End If
        Dim objProvider As CachingClientProvider
        Try
            objProvider = objCluster.ClientProvider
        Catch ex As Exception
            AsyncLogger.Instance.AddException(ex)
            Return Nothing
        End Try
        SyncLock _Providers
            If objProvider.Disabled Then
                ' Once it comes back, its regions and callbacks are set up again.
                _Providers.Remove(objProvider)
                Return Nothing
            End If
            If Not _Providers.ContainsKey(objProvider) Then
                _Providers(objProvider) = New HashSet(Of String)
            End If
        End SyncLock
        Return objProvider
    End Function

    Private Shared Sub KeepSourceKey(ByVal objJob As CacheJob)
        SyncLock _SourceKeys
            _SourceKeys(objJob.FormattedKey) = objJob.Key
            _SourceKeys(objJob.Key) = objJob.Key
        End SyncLock
    End Sub

    ''' <summary>
    ''' The DNN key that a key from a cluster stands for. A key the engine never formatted stands
    ''' for itself only where its strategy leaves it unchanged; else it is Nothing.
    ''' </summary>
    Private Shared Function GetSourceKey(ByVal clusterKey As String) As String
        SyncLock _SourceKeys
            If _SourceKeys.ContainsKey(clusterKey) Then
                Return _SourceKeys(clusterKey)
            End If
        End SyncLock
        Return If(Settings.CloudSettings.GetKeyJob(clusterKey).FormattedKey = clusterKey, clusterKey, Nothing)
    End Function

    ''' <summary>
    ''' Runs the action once per provider and entry, such as a region or a notified key, while
    ''' the provider is not disabled.
    ''' </summary>
    Private Shared Sub Once(ByVal objProvider As CachingClientProvider, ByVal entry As String, ByVal action As Func(Of Boolean))
        SyncLock _Providers
            If objProvider.Disabled OrElse _Providers(objProvider).Contains(entry) Then
                Return
            End If
        End SyncLock
        If action() Then
            SyncLock _Providers
                _Providers(objProvider).Add(entry)
            End SyncLock
        End If
    End Sub

    Private Sub EnsureRegion(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob)
        If objProvider.ProviderSettings.SupportsRegions AndAlso Not String.IsNullOrEmpty(objJob.Strategy.RegionName) Then
            Once(objProvider, RegionEntry(objJob.Strategy.RegionName), Function()
                                                                          objProvider.CreateRegion(objJob)
                                                                          Return True
                                                                      End Function)
        End If
    End Sub

    ''' <summary>
    ''' Asks the provider to report the removal of the job's key, or of its dependency key for a
    ''' job that is not distributed.
    ''' </summary>
    Private Sub EnsureCallBack(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob)
        If objJob.ShouldSynchronize AndAlso objProvider.ProviderSettings.SupportsNotifications Then
            If GetDistributionType(objJob) = CacheDistributionType.NotDistributed Then
                objJob = Settings.CloudSettings.GetDependencyJob(objJob)
            End If
            Dim notifiedJob As CacheJob = objJob
            Once(objProvider, objJob.Key, Function()
                                              KeepSourceKey(notifiedJob)
                                              Return objProvider.AddCallBack(notifiedJob, AddressOf Me.OnClusterItemRemoved)
                                          End Function)
        End If
    End Sub

    ''' <summary>
    ''' A removal on another server: the key, or the key of a dependency key, leaves the local
    ''' cache only.
    ''' </summary>
    Private Sub OnClusterItemRemoved(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
        key = GetSourceKey(key)
        If key Is Nothing Then
            Return
        End If
        Dim objJob As CacheJob
        If key.StartsWith(Settings.CloudSettings.DependencyKeysPrefix) Then
            objJob = Settings.CloudSettings.GetJobFromDependency(key)
        Else
            objJob = Settings.CloudSettings.GetKeyJob(key)
        End If
        ' A cache-level subscription (AppFabric) hears every key: only synchronized ones go.
        If objJob.ShouldSynchronize Then
            HttpRuntime.Cache.Remove(objJob.Key)
        End If
    End Sub

    Private Sub InsertLocal(ByVal objJob As CacheJob, ByVal key As String, ByVal value As Object, ByVal dependency As CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As CacheItemPriority, ByVal onRemoveCallback As CacheItemRemovedCallback)
        If objJob.ShouldAddGlobalDep Then
            Dim globalKey As String = Settings.CloudSettings.GlobalDependencyKey
            If HttpRuntime.Cache.Get(globalKey) Is Nothing Then
                Me.Insert(globalKey, Date.Now, False)
            End If
            Dim globalDependency As New CacheDependency(Nothing, New String() {globalKey})
            If dependency Is Nothing Then
                dependency = globalDependency
            Else
                Dim aggregate As New AggregateCacheDependency()
                aggregate.Add(dependency, globalDependency)
                dependency = aggregate
            End If
        End If
        HttpRuntime.Cache.Insert(key, value, dependency, absoluteExpiration, slidingExpiration, priority, onRemoveCallback)
    End Sub

    Private Sub InsertFromCluster(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob, ByVal key As String, ByVal wrapped As WrappedCacheObject)
        If Not objJob.Strategy.NoLocalInsertOnDistributedCachingGet Then
            Me.InsertLocal(objJob, key, wrapped.Value, Nothing, wrapped.AbsoluteExpiration, wrapped.SlidingExpriration, CacheItemPriority.Normal, Nothing)
            Me.TrackSliding(objProvider, objJob, key, wrapped.SlidingExpriration)
            Me.EnsureCallBack(objProvider, objJob)
        End If
    End Sub

    Private Sub Distribute(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob, ByVal key As String, ByVal value As Object, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan)
        KeepSourceKey(objJob)
        Select Case GetDistributionType(objJob)
            Case CacheDistributionType.Serialized
                Me.EnsureRegion(objProvider, objJob)
                Dim wrapped As New WrappedDistributedCacheObject(value, absoluteExpiration, slidingExpiration)
                If objProvider.Put(Settings.CloudSettings.GetPutJob(objJob, wrapped)) Then
                    Me.TrackSliding(objProvider, objJob, key, slidingExpiration)
                    If objJob.Strategy.BatchMode = BatchMode.Bundle Then
                        Me.UpdateBundle(objProvider, objJob, key, wrapped)
                    End If
                    Me.AddTags(objProvider, objJob)
                    If Not Settings.CloudSettings.NoCatalog AndAlso key <> Settings.CloudSettings.CatalogKey Then
                        Dim catalog As Dictionary(Of String, Boolean) = ClusterCatalog
                        If Not catalog.ContainsKey(key) Then
                            catalog(key) = True
                            Me.Insert(Settings.CloudSettings.CatalogKey, catalog, False)
                        End If
                    End If
                End If
            Case CacheDistributionType.NotDistributed
                If objJob.ShouldSynchronize Then
                    ' The marker goes to the dependency keys' region, which has to exist first.
                    Me.EnsureRegion(objProvider, Settings.CloudSettings.GetDependencyJob(objJob))
                    objProvider.Put(Settings.CloudSettings.GetDependencyPutJob(objJob))
                End If
            Case CacheDistributionType.LOCALMASTER
                ' Nothing is put, but the removal notifications are asked for in the region.
                Me.EnsureRegion(objProvider, objJob)
        End Select
        Me.EnsureCallBack(objProvider, objJob)
    End Sub

    ''' <summary>
    ''' Records the key under its put tags where the provider keeps no tags of its own, and
    ''' stores the tags catalog again when it changed.
    ''' </summary>
    Private Sub AddTags(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob)
        If objJob.Strategy.PutTags = "" OrElse objProvider.ProviderSettings.SupportsTags Then
            Return
        End If
        For Each tag As String In objJob.Strategy.PutTagsList
            objProvider.AddTag(objJob.FormattedKey, tag)
        Next
        If objProvider.UpdateTagsCatalog Then
            objProvider.UpdateTagsCatalog = False
            Me.Insert(Settings.CloudSettings.TagsCatalogKey, objProvider.TagsCatalog, False)
        End If
    End Sub

    Private Function GetBundle(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob) As Dictionary(Of String, WrappedCacheObject)
        Dim wrapped As WrappedCacheObject = objProvider.Get(Settings.CloudSettings.GetBundleJob(objJob))
        If wrapped Is Nothing Then
            Return New Dictionary(Of String, WrappedCacheObject)
        End If
        ' An entry whose absolute expiration has passed is left out.
        Return DirectCast(wrapped.Value, Dictionary(Of String, WrappedCacheObject)).Where(Function(objPair) objPair.Value.AbsoluteExpiration > Date.Now) _
            .ToDictionary(Function(objPair) objPair.Key, Function(objPair) objPair.Value)
    End Function

    ''' <summary>
    ''' Sets the key's item in the job's bundle, or takes it out when wrapped is Nothing.
    ''' </summary>
    Private Sub UpdateBundle(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob, ByVal key As String, ByVal wrapped As WrappedCacheObject)
        Dim bundle As Dictionary(Of String, WrappedCacheObject) = Me.GetBundle(objProvider, objJob)
        If objProvider.Disabled Then
            ' A bundle that could not be read is not written over.
            Return
        End If
        If wrapped Is Nothing Then
            bundle.Remove(key)
        Else
            bundle(key) = wrapped
        End If
        Dim bundleJob As CacheJob = Settings.CloudSettings.GetBundleJob(objJob)
        objProvider.Put(Settings.CloudSettings.GetPutJob(bundleJob, New WrappedDistributedCacheObject(bundle, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration)))
    End Sub

    Private Sub TrackSliding(ByVal objProvider As CachingClientProvider, ByVal objJob As CacheJob, ByVal key As String, ByVal slidingExpiration As TimeSpan)
        If slidingExpiration <> Cache.NoSlidingExpiration AndAlso objProvider.ProviderSettings.SupportsTimeOutResets _
            AndAlso Not objProvider.ProviderSettings.SupportsSlidingExpiration AndAlso Not objJob.Strategy.DisableSlidingEmulation Then
            SyncLock _SlidingItems
                _SlidingItems(key) = slidingExpiration
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' On a local hit, keeps the cluster copy of a sliding item alive.
    ''' </summary>
    Private Sub ResetSlidingTimeOut(ByVal objJob As CacheJob)
        Dim slidingExpiration As TimeSpan
        SyncLock _SlidingItems
            If Not _SlidingItems.TryGetValue(objJob.Key, slidingExpiration) Then
                Return
            End If
        End SyncLock
        Dim objProvider As CachingClientProvider = GetProvider(objJob)
        If objProvider IsNot Nothing Then
            Dim wrapped As New WrappedCacheObject(Nothing, Cache.NoAbsoluteExpiration, slidingExpiration)
            Try
                objProvider.ResetTimeOut(Settings.CloudSettings.GetPutJob(objJob, wrapped))
            Catch ex As Exception
                objProvider.ProcessException(ex, DistributedCachingStatus.InternalError.ToString(), True)
            End Try
        End If
    End Sub

    Private Sub Log(ByVal objJob As CacheJob, ByVal stepName As String)
        If objJob.ShouldLog Then
            DistributedCachingBusinessController.LogCachingOperation(CacheTimings.Shared, stepName, WorkingPhase.AfterCall, True, objJob.Key, True)
        End If
    End Sub

#End Region

End Class
