Imports System.Web.Caching

Namespace Client

    ''' <summary>
    ''' Hands a cluster's removal notifications on to the engine's callback. The callback can be
    ''' replaced, so one subscription serves every later AddCallBack.
    ''' </summary>
    Public Class CacheCallBackAdapter

        Private _ItemRemovedCallBack As CacheItemRemovedCallback

        Public Sub New(ByVal itemRemovedCallBack As CacheItemRemovedCallback)
            Me._ItemRemovedCallBack = itemRemovedCallBack
        End Sub

        Public Sub SetCallBack(ByVal itemRemovedCallBack As CacheItemRemovedCallback)
            Me._ItemRemovedCallBack = itemRemovedCallBack
        End Sub

        Protected Sub OnCacheNotificationCallBack(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
            Dim callBack As CacheItemRemovedCallback = Me._ItemRemovedCallBack
            If callBack IsNot Nothing Then
                callBack(key, value, reason)
            End If
        End Sub

    End Class

End Namespace
