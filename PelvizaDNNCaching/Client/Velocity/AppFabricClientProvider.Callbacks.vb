#If NET40 Then
Imports System.Web.Caching

Namespace Client.Velocity
    Partial Public Class AppFabricClientProvider

        ''' <summary>
        ''' The regions whose RemoveItem notifications already reach _CallbackAdapter; "" stands for the
        ''' cache-level subscription, which hears every region.
        ''' </summary>
        Private ReadOnly _CallbackRegions As New HashSet(Of String)

        ''' <summary>
        ''' One adapter serves the provider: the first call creates it, later calls only give it the new
        ''' callback. Each job's region is subscribed once through InternalAddCallBack (a region-less job
        ''' subscribes the whole cache); a subscription that failed is tried again on the next call. Stop
        ''' drops the adapter, and the next call starts over.
        ''' </summary>
        Public Overrides Function AddCallBack(objCacheJob As CacheJob, itemRemovedCallback As CacheItemRemovedCallback) As Boolean
            SyncLock _CallbackRegions
                If _CallbackAdapter Is Nothing Then
                    _CallbackAdapter = New AppFabricCallBackAdapter(itemRemovedCallback)
                    _CallbackRegions.Clear()
                Else
                    _CallbackAdapter.SetCallBack(itemRemovedCallback)
                End If
                Dim regionName As String = If(objCacheJob.Strategy.RegionName, "")
                If _CallbackRegions.Contains("") OrElse _CallbackRegions.Contains(regionName) Then
                    Return True
                End If
                If InternalAddCallBack(objCacheJob, AddressOf _CallbackAdapter.OnCacheNotificationCallBack) Then
                    _CallbackRegions.Add(regionName)
                    Return True
                End If
                Return False
            End SyncLock
        End Function

    End Class
End Namespace
#End If
