Imports DotNetNuke.Services.Cache

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Settings built and applied as an administrator would, and the other servers' views of a cluster.</summary>
Public Module TestHelpers

    Public ReadOnly Dnn As CachingProvider = New DistributedCachingProvider5
    Private Const Ns As String = "Pelviza.DNN.Caching.Client."

    Public Function Key() As String
        Return "k" & Guid.NewGuid().ToString("N")
    End Function

    Public ReadOnly Property Cloud As CloudSettings
        Get
            Return DistributedCachingProviderBase.Settings.CloudSettings
        End Get
    End Property

    Public Function Info(name As String, type As String, full As Boolean) As CachingClientProviderInfo
        Return New CachingClientProviderInfo With {.Name = name, .TypeName = Ns & type & ", PelvizaDNNCaching", .SupportsNotifications = full,
            .SupportsRegions = full, .SupportsTags = full, .SupportsTimeOutResets = full, .SupportsSlidingExpiration = Not full,
            .SupportsOptimisticConcurrency = True, .SupportsPessimisticConcurrency = full}
    End Function

    Private Function WithHost(Of T As CachingClusterSettings)(c As T, provider As String, host As CachingPortBasedHostInfo) As T
        c.ProviderName = provider
        host.Name = "127.0.0.1"
        host.CachePort = 11211
        c.Hosts.Add(host)
        Return c
    End Function

    Public Function Mem(Optional name As String = "M") As MemcachedClusterSettings
        Return WithHost(New MemcachedClusterSettings With {.ClusterName = name}, "Memcached", New CachingPortBasedHostInfo)
    End Function

    ''' <summary>Each Velocity or AppFabric cluster gets a cache (an in-process store) of its own.</summary>
    Public Function Vel(Optional name As String = "V") As VelocityClusterSettings
        Return WithHost(New VelocityClusterSettings With {.ClusterName = name, .CacheName = Key()}, "Velocity", New VelocityHostInfo)
    End Function

    Public Function Fab(Optional name As String = "F") As AppFabricClusterSettings
        Return WithHost(New AppFabricClusterSettings With {.ClusterName = name, .CacheName = Key()}, "AppFabric", New CachingPortBasedHostInfo)
    End Function

    ''' <summary>Distribution on, every key Serialized to the first cluster unless a strategy says otherwise.</summary>
    Public Function Make(ParamArray clusters As CachingClusterSettings()) As DistributedCachingProviderSettings
        Dim s As New DistributedCachingProviderSettings With {.Enabled = True}
        s.ClientSettings.ClientProviders.AddRange({Info("Memcached", "Memcached.MemcachedClientProvider", False),
            Info("Velocity", "Velocity.VelocityClientProvider", True), Info("AppFabric", "Velocity.AppFabricClientProvider", True)})
        s.ClientSettings.Clusters.AddRange(clusters)
        s.CloudSettings.EnableDistributedCache = True
        s.CloudSettings.DefaultKeyConfig.DistributionType = CacheDistributionType.Serialized
        Return s
    End Function

    ''' <summary>Saved as the settings editor does; the engine reloads them on its next call.</summary>
    Public Sub Apply(s As DistributedCachingProviderSettings)
        s.Save(s.GetModuleName(), LocationSettings.Application, False)
        CacheHelper.ClearCache()
    End Sub

    ''' <summary>A job as another server's provider sees the key: no strategy of its own.</summary>
    Public Function Raw(k As String, Optional region As String = "") As CacheJob
        Return New CacheJob(StrategyType.Key, New CacheStrategy With {.RegionName = region}, k)
    End Function

    Public Function Wrap(v As Object) As CachePutJob
        Return New CachePutJob(Raw(""), New WrappedDistributedCacheObject(v, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration))
    End Function

    ''' <summary>The value another server's provider (the cluster object's own) finds, or Nothing.</summary>
    Public Function Seen(c As CachingClusterSettings, job As CacheJob) As Object
        Dim w As WrappedCacheObject = c.ClientProvider.Get(job)
        Return If(w Is Nothing, Nothing, w.Value)
    End Function

    Public Sub Put(c As CachingClusterSettings, job As CacheJob, v As Object)
        c.ClientProvider.Put(New CachePutJob(job, Wrap(v).Value))
    End Sub

End Module
