<Serializable()> _
Public Class LocalCacheSettings

    Private _EnableGlobalDependency As Boolean

    ''' <summary>
    ''' Together with a strategy's AddGlobalDependency, makes its local items depend on the
    ''' GlobalDependencyKey item, so removing that item drops them all.
    ''' </summary>
    Public Property EnableGlobalDependency() As Boolean
        Get
            Return _EnableGlobalDependency
        End Get
        Set(ByVal value As Boolean)
            _EnableGlobalDependency = value
        End Set
    End Property

End Class

<Serializable()> _
Public Class LoggingSettings

    Private _EnableStatsCollector As Boolean

    Public Property EnableStatsCollector() As Boolean
        Get
            Return _EnableStatsCollector
        End Get
        Set(ByVal value As Boolean)
            _EnableStatsCollector = value
        End Set
    End Property

    Private _EnableDebugLogging As Boolean

    Public Property EnableDebugLogging() As Boolean
        Get
            Return _EnableDebugLogging
        End Get
        Set(ByVal value As Boolean)
            _EnableDebugLogging = value
        End Set
    End Property

End Class

<Serializable()> _
Public Class StatisticsSettings
End Class

<Serializable()> _
Public Class AutoConfigSettings
End Class

''' <summary>
''' The item stored in a cluster: the cached value with the expirations it was inserted with.
''' </summary>
<Serializable()> _
Public Class WrappedDistributedCacheObject
    Inherits WrappedCacheObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal value As Object, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan)
        MyBase.New(value, absoluteExpiration, slidingExpiration)
    End Sub

End Class
