' Plugs a cache into the DotNetNuke CachingProvider extension point by overriding each member and
' handing the call, with its arguments unchanged, to the object held in
' DistributedCachingProviderBase.Instance. This class keeps no state of its own. Every read,
' write, removal and purge goes through that one shared member, so expiry, dependencies and
' persistence are decided there, and callers get back whatever that object returns.
#Region " Usings "

Imports Microsoft.VisualBasic
Imports Pelviza.Services
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Services.Exceptions
Imports System.Web.UI

#End Region

''' <summary>
''' Because it inherits CachingProvider, the framework can use this class wherever a caching
''' provider is expected, while the cache logic itself stays behind the shared instance.
''' </summary>
Public Class DistributedCachingProvider4
    Inherits CachingProvider

#Region "Public Methods"

    ''' <summary>
    ''' The returned object comes from the delegated Add, not from anything computed here;
    ''' dependencies, expirations, priority and the removal callback pass through untouched.
    ''' </summary>
    Public Overrides Function Add(ByVal key As String, ByVal value As Object, ByVal dependencies As System.Web.Caching.CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As System.Web.Caching.CacheItemPriority, ByVal onRemoveCallback As System.Web.Caching.CacheItemRemovedCallback) As Object
        Return DistributedCachingProviderBase.Instance.Add(key, value, dependencies, absoluteExpiration, slidingExpiration, priority, onRemoveCallback)
    End Function

    ''' <summary>
    ''' Enumeration walks whatever the shared instance exposes, not a collection owned by this
    ''' class.
    ''' </summary>
    Public Overrides Function GetEnumerator() As System.Collections.IDictionaryEnumerator
        Return DistributedCachingProviderBase.Instance.GetEnumerator
    End Function

    Public Overrides Function GetItem(ByVal cacheKey As String) As Object
        Return DistributedCachingProviderBase.Instance.GetItem(cacheKey)
    End Function

    Public Overrides Function GetPersistentCacheItem(ByVal cacheKey As String, ByVal objType As Type) As Object
        Return DistributedCachingProviderBase.Instance.GetPersistentCacheItem(cacheKey, objType)
    End Function

    ''' <summary>
    ''' The four Insert overloads differ only in how many cache options they carry, and each maps
    ''' one-to-one onto the Insert with the same parameters on the shared instance.
    ''' </summary>
    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, persistAppRestart)
    End Sub

    Public Overloads Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal objDependency As System.Web.Caching.CacheDependency, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, objDependency, persistAppRestart)
    End Sub

    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal objDependency As System.Web.Caching.CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, objDependency, absoluteExpiration, slidingExpiration, persistAppRestart)
    End Sub

    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal objDependency As System.Web.Caching.CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As System.Web.Caching.CacheItemPriority, ByVal onRemoveCallback As System.Web.Caching.CacheItemRemovedCallback, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, objDependency, absoluteExpiration, slidingExpiration, priority, onRemoveCallback, persistAppRestart)
    End Sub

    ''' <summary>
    ''' The returned string comes straight from the delegated purge.
    ''' </summary>
    Public Overrides Function PurgeCache() As String
        Return DistributedCachingProviderBase.Instance.PurgeCache()
    End Function

    Public Overrides Sub Remove(ByVal cachekey As String)
        DistributedCachingProviderBase.Instance.Remove(cachekey)
    End Sub

    ''' <summary>
    ''' Persistent items are removed through the same shared instance that GetPersistentCacheItem
    ''' reads from.
    ''' </summary>
    Public Overrides Sub RemovePersistentCacheItem(ByVal cacheKey As String)
        DistributedCachingProviderBase.Instance.RemovePersistentCacheItem(cacheKey)
    End Sub

#End Region

End Class
