Imports System.Web.Caching

Partial Public Class CloudSettings

    ''' <summary>
    ''' Each system job is built on first read from its key and strategy, and kept.
    ''' </summary>
    Private Function GetSystemJob(ByRef job As CacheJob, ByVal type As StrategyType, ByVal key As String, ByVal strategy As CacheStrategy) As CacheJob
        ' ByRef lets the built job be written back into the caller's backing field, so later reads
        ' skip the build. A job whose Strategy is still Nothing is taken as not yet built.
        If job.Strategy Is Nothing Then
            job = New CacheJob(type, strategy, key)
        End If
        Return job
    End Function

    Public ReadOnly Property DefaultJob As CacheJob
        Get
            ' This is the only system job built with StrategyType.Default and an empty key. Each
            ' job below is a key job on a fixed key or prefix.
            Return GetSystemJob(_DefaultJob, StrategyType.Default, "", _DefaultKeyConfig)
        End Get
    End Property

    Public ReadOnly Property GlobalDependencyJob As CacheJob
        Get
            Return GetSystemJob(_GlobalDependencyJob, StrategyType.Key, _GlobalDependencyKey, _GlobalDependencyConfig)
        End Get
    End Property

    Public ReadOnly Property CatalogJob As CacheJob
        Get
            Return GetSystemJob(_CatalogJob, StrategyType.Key, _CatalogKey, _CatalogKeyConfig)
        End Get
    End Property

    Public ReadOnly Property TagsCatalogJob As CacheJob
        Get
            Return GetSystemJob(_TagsCatalogJob, StrategyType.Key, _TagsCatalogKey, _TagsCatalogKeyConfig)
        End Get
    End Property

    Public ReadOnly Property DependencyKeysJob As CacheJob
        Get
            ' The key given here is the dependency keys' prefix, not a full key.
            Return GetSystemJob(_DependencyKeysJob, StrategyType.Key, _DependencyKeysPrefix, _DependencyKeysConfig)
        End Get
    End Property

    Public ReadOnly Property BundleJob As CacheJob
        Get
            Return GetSystemJob(_BundleJob, StrategyType.Key, _BundlePrefix, _BundleStrategy)
        End Get
    End Property

    Public ReadOnly Property BroadcastJob As CacheJob
        Get
            Return GetSystemJob(_BroadcastJob, StrategyType.Key, _BroadCastKey, _BroadCastStrategy)
        End Get
    End Property

    ''' <summary>
    ''' The marker put under a dependency key: it holds True and never expires.
    ''' </summary>
    Public ReadOnly Property DependencyKeysPutJob As CachePutJob
        Get
            ' This is the same not-yet-built test as GetSystemJob, applied to the job held inside
            ' the put job. The marker is then built once and reused on later reads.
            If _DependencyKeysPutJob.Job.Strategy Is Nothing Then
                ' Reading DependencyKeysJob builds that job first when needed. The put therefore
                ' starts out on the prefix job, and the key-taking constructor below moves it onto
                ' each dependency key.
                _DependencyKeysPutJob = New CachePutJob(Me.DependencyKeysJob, New WrappedDistributedCacheObject(True, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration))
            End If
            Return _DependencyKeysPutJob
        End Get
    End Property

End Class

Partial Public Structure CachePutJob

    Public Sub New(ByVal job As CacheJob, ByVal value As WrappedCacheObject)
        Me.Job = job
        Me.Value = value
    End Sub

    ''' <summary>
    ''' The same put under another key, as for a dependency key.
    ''' </summary>
    Public Sub New(ByVal key As String, ByVal putJob As CachePutJob)
        ' The wrapped value is kept, so the value and expirations are the same under every key.
        ' Only the job changes, built by CacheJob from the new key and the old job.
        Me.New(New CacheJob(key, putJob.Job), putJob.Value)
    End Sub

End Structure
