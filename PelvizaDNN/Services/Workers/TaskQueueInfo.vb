Namespace Services.Workers

    ''' <summary>
    ''' Settings of a queue of background tasks: how many workers, whether they run in the
    ''' background, and its time-outs. Only holds the values.
    ''' </summary>
    <Serializable()> _
    Public Class TaskQueueInfo

        ''' <summary>
        ''' Defaults apply when the parameterless constructor is used: one worker, background
        ''' threads, and zero for all three time spans.
        ''' </summary>
        Private _NbThreads As Integer = 1
        Private _IsBackground As Boolean = True
        ''' <summary>
        ''' Each time value is kept as an STimeSpan; the five-argument constructor wraps its
        ''' TimeSpan arguments the same way, while the setters below take an STimeSpan directly.
        ''' </summary>
        Private _InitTimeOut As New STimeSpan(TimeSpan.Zero)
        Private _WaitTimeOut As New STimeSpan(TimeSpan.Zero)
        Private _SleepTime As New STimeSpan(TimeSpan.Zero)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Arguments are stored as given with no range check, so a thread count of zero or less, or
        ''' a negative time span, is kept unchanged.
        ''' </summary>
        Public Sub New(ByVal nbThreads As Integer, ByVal isBackground As Boolean, ByVal initTimeOut As TimeSpan, ByVal waitTimeOut As TimeSpan, ByVal sleepTime As TimeSpan)
            _NbThreads = nbThreads
            _IsBackground = isBackground
            _InitTimeOut = New STimeSpan(initTimeOut)
            _WaitTimeOut = New STimeSpan(waitTimeOut)
            _SleepTime = New STimeSpan(sleepTime)
        End Sub

        Public Property NbThreads() As Integer
            Get
                Return _NbThreads
            End Get
            Set(ByVal value As Integer)
                ' No check here either: any integer, including zero or a negative count, is
                ' stored.
                _NbThreads = value
            End Set
        End Property

        Public Property IsBackground() As Boolean
            Get
                Return _IsBackground
            End Get
            Set(ByVal value As Boolean)
                _IsBackground = value
            End Set
        End Property

        Public Property InitTimeOut() As STimeSpan
            Get
                Return _InitTimeOut
            End Get
            Set(ByVal value As STimeSpan)
                ' The value is stored without any check, unlike the constructor, which builds the
                ' STimeSpan itself from a TimeSpan.
                _InitTimeOut = value
            End Set
        End Property

        Public Property WaitTimeOut() As STimeSpan
            Get
                Return _WaitTimeOut
            End Get
            Set(ByVal value As STimeSpan)
                _WaitTimeOut = value
            End Set
        End Property

        Public Property SleepTime() As STimeSpan
            Get
                Return _SleepTime
            End Get
            Set(ByVal value As STimeSpan)
                _SleepTime = value
            End Set
        End Property

    End Class

End Namespace
