' Implements the DotNetNuke caching provider by forwarding each cache operation to the shared
' DistributedCachingProviderBase.Instance. Because of this, cache contents and behaviour live in
' that single object, and this class holds no state of its own. Most members pass their arguments
' through unchanged. The overload taking a DNNCacheDependency first unwraps it into a System.Web
' dependency. The conditional compilation constant Version decides which import set applies: at
' 070000 or above only the Cache namespace is imported, otherwise several DotNetNuke namespaces
' are.
#If Version >= 070000 Then
Imports DotNetNuke.Services.Cache
#Else
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Cache.CachingProvider

#End If

Imports System.Web.Caching
Imports System.Collections


Public Class DistributedCachingProvider5
    Inherits DotNetNuke.Services.Cache.CachingProvider


    ''' <summary>
    ''' Returns whatever object the shared instance's Add returns, so any replaced or existing item
    ''' comes from there.
    ''' </summary>
    Public Overrides Function Add(ByVal key As String, ByVal value As Object, ByVal dependencies As System.Web.Caching.CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As System.Web.Caching.CacheItemPriority, ByVal onRemoveCallback As System.Web.Caching.CacheItemRemovedCallback) As Object
        Return DistributedCachingProviderBase.Instance.Add(key, value, dependencies, absoluteExpiration, slidingExpiration, priority, onRemoveCallback)
    End Function

    ''' <summary>
    ''' Enumerates the shared instance's entries, so callers see the same contents as every other
    ''' provider call.
    ''' </summary>
    Public Overrides Function GetEnumerator() As System.Collections.IDictionaryEnumerator
        Return DistributedCachingProviderBase.Instance.GetEnumerator()
    End Function

    Public Overrides Function GetItem(ByVal cacheKey As String) As Object
        Return DistributedCachingProviderBase.Instance.GetItem(cacheKey)
    End Function

    Public Overrides Function GetPersistentCacheItem(ByVal cacheKey As String, ByVal objType As Type) As Object
        Return DistributedCachingProviderBase.Instance.GetPersistentCacheItem(cacheKey, objType)
    End Function

    ''' <summary>
    ''' The Insert overloads below hand persistAppRestart to the shared instance as given, so
    ''' persistence is decided there.
    ''' </summary>
    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, persistAppRestart)
    End Sub


    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal objDependency As System.Web.Caching.CacheDependency, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, objDependency, persistAppRestart)
    End Sub

    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal objDependency As System.Web.Caching.CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, objDependency, absoluteExpiration, slidingExpiration, persistAppRestart)
    End Sub

    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal objDependency As System.Web.Caching.CacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As System.Web.Caching.CacheItemPriority, ByVal onRemoveCallback As System.Web.Caching.CacheItemRemovedCallback, ByVal persistAppRestart As Boolean)
        DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, objDependency, absoluteExpiration, slidingExpiration, priority, onRemoveCallback, persistAppRestart)
    End Sub

    ''' <summary>
    ''' The returned string comes entirely from the shared instance's PurgeCache.
    ''' </summary>
    Public Overrides Function PurgeCache() As String
        Return DistributedCachingProviderBase.Instance.PurgeCache()
    End Function

    Public Overrides Sub Remove(ByVal cachekey As String)
        DistributedCachingProviderBase.Instance.Remove(cachekey)
    End Sub

    Public Overrides Sub RemovePersistentCacheItem(ByVal cacheKey As String)
        DistributedCachingProviderBase.Instance.RemovePersistentCacheItem(cacheKey)
    End Sub


    ''' <summary>
    ''' This overload has no persistAppRestart parameter, so it always passes False to the shared
    ''' instance's eight-argument Insert.
    ''' </summary>
    Public Overrides Sub Insert(ByVal cacheKey As String, ByVal objObject As Object, ByVal objDependency As DotNetNuke.Services.Cache.DNNCacheDependency, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan, ByVal priority As System.Web.Caching.CacheItemPriority, ByVal onRemoveCallback As System.Web.Caching.CacheItemRemovedCallback)
        ' Reading SystemCacheDependency on Nothing would throw a NullReferenceException, so a
        ' missing dependency is handled separately.
        If objDependency Is Nothing Then
            ' Casting Nothing to CacheDependency fixes the argument's type, so the overload taking
            ' a System.Web dependency is the one chosen.
            DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, CType(Nothing, System.Web.Caching.CacheDependency), absoluteExpiration, slidingExpiration, priority, onRemoveCallback, False)
        Else
            ' The shared instance only receives the System.Web CacheDependency wrapped by the
            ' DNNCacheDependency.
            DistributedCachingProviderBase.Instance.Insert(cacheKey, objObject, objDependency.SystemCacheDependency, absoluteExpiration, slidingExpiration, priority, onRemoveCallback, False)
        End If
    End Sub

End Class
