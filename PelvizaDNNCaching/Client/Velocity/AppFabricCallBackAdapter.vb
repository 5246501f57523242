#If NET40 Then
Imports System.Web.Caching
Imports Microsoft.ApplicationServer.Caching

Namespace Client.Velocity

    ''' <summary>
    ''' Hands AppFabric's RemoveItem notifications to the engine's callback as removals of the key.
    ''' </summary>
    Public Class AppFabricCallBackAdapter
        Inherits CacheCallBackAdapter

        Public Sub New(ByVal itemRemovedCallBack As CacheItemRemovedCallback)
            MyBase.New(itemRemovedCallBack)
        End Sub

        ''' <summary>
        ''' Matches DataCacheNotificationCallback. Only the key is passed on; the value is not known.
        ''' </summary>
        Public Overloads Sub OnCacheNotificationCallBack(ByVal cacheName As String, ByVal regionName As String, ByVal key As String, _
                ByVal version As DataCacheItemVersion, ByVal cacheOperation As DataCacheOperations, ByVal nd As DataCacheNotificationDescriptor)
            MyBase.OnCacheNotificationCallBack(key, Nothing, CacheItemRemovedReason.Removed)
        End Sub

    End Class

End Namespace
#End If
