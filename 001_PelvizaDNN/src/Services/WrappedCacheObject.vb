Namespace Global.Pelviza.Services

    ''' <summary>
    ''' A cached value with the expirations it was cached with, as it travels to and from a
    ''' distributed cache.
    ''' </summary>
    <Serializable()> _
    Public Class WrappedCacheObject

        Private _Value As Object
        Private _AbsoluteExpiration As Date = Date.MaxValue
        Private _SlidingExpriration As TimeSpan = TimeSpan.Zero

        ''' <summary>
        ''' The expirations default to none: Date.MaxValue and TimeSpan.Zero, as
        ''' Cache.NoAbsoluteExpiration and Cache.NoSlidingExpiration.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Object, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan)
            _Value = value
            _AbsoluteExpiration = absoluteExpiration
            _SlidingExpriration = slidingExpiration
        End Sub

        Public Property Value() As Object
            Get
                Return _Value
            End Get
            Set(ByVal value As Object)
                _Value = value
            End Set
        End Property

        Public Property AbsoluteExpiration() As Date
            Get
                Return _AbsoluteExpiration
            End Get
            Set(ByVal value As Date)
                _AbsoluteExpiration = value
            End Set
        End Property

        Public Property SlidingExpriration() As TimeSpan
            Get
                Return _SlidingExpriration
            End Get
            Set(ByVal value As TimeSpan)
                _SlidingExpriration = value
            End Set
        End Property

    End Class

End Namespace
