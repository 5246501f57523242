Imports System.Runtime.Serialization

Namespace Global.Pelviza.Services

    ''' <summary>
    ''' A cached value with the expirations it was cached with, as it travels to and from a
    ''' distributed cache.
    ''' </summary>
    <Serializable()> _
    Public Class WrappedCacheObject

        Private _Value As ValueHolder
        Private _AbsoluteExpiration As Date = Date.MaxValue
        Private _SlidingExpriration As TimeSpan = TimeSpan.Zero

        ''' <summary>
        ''' The expirations default to none: Date.MaxValue and TimeSpan.Zero, as
        ''' Cache.NoAbsoluteExpiration and Cache.NoSlidingExpiration.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal value As Object, ByVal absoluteExpiration As Date, ByVal slidingExpiration As TimeSpan)
            Me.Value = value
            _AbsoluteExpiration = absoluteExpiration
            _SlidingExpriration = slidingExpiration
        End Sub

        Public Property Value() As Object
            Get
                If _Value Is Nothing Then Return Nothing
                Return _Value.Value
            End Get
            Set(ByVal value As Object)
                _Value = New ValueHolder(value)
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

        ''' <summary>
        ''' Carries the value through its own serialization data: Mono's NetDataContractSerializer
        ''' cannot read back a [Serializable] class's field declared As Object.
        ''' </summary>
        <Serializable()> _
        Private NotInheritable Class ValueHolder
            Implements ISerializable

            Public ReadOnly Value As Object

            Public Sub New(ByVal value As Object)
                Me.Value = value
            End Sub

            Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                Me.Value = info.GetValue("Value", GetType(Object))
            End Sub

            Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
                info.AddValue("Value", Me.Value, GetType(Object))
            End Sub

        End Class

    End Class

End Namespace
