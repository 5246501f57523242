' Holds the memcached-specific cluster settings that the memcached client provider reads once,
' when it builds its client: node locator and key transformer choices, receive and dead timeouts,
' and socket pool sizes. The class is serializable and extends the shared cluster settings, and
' its attributes group the properties under one category and choose how the property editor shows
' them.
Imports Pelviza.DNN.Caching.Config
Imports Pelviza.DNN.Caching.Client

Imports System.ComponentModel
Imports DotNetNuke.UI.WebControls
Imports Pelviza.DNN.UI.WebControls.EditControls


Namespace Client.Memcached
    <Serializable()> _
    Public Class MemcachedClusterSettings
        Inherits CachingClusterSettings


        ''' <summary>
        ''' An unset field holds the enum's zero value, which the provider maps only if it matches
        ''' one of its cases.
        ''' </summary>
        Private _NodeLocator As NodeLocator

        <Category("MemcachedSettings")> _
        Public Property NodeLocator() As NodeLocator
            Get
                Return _NodeLocator
            End Get
            Set(ByVal value As NodeLocator)
                _NodeLocator = value
            End Set
        End Property

        Private _KeyTransformer As KeyTransformer

        <Category("MemcachedSettings")> _
        Public Property KeyTransformer() As KeyTransformer
            Get
                Return _KeyTransformer
            End Get
            Set(ByVal value As KeyTransformer)
                _KeyTransformer = value
            End Set
        End Property


        ''' <summary>
        ''' Defaults to ten seconds and becomes the socket pool's receive timeout through its Value.
        ''' </summary>
        Private _ReceiveTimeOut As New STimeSpan(TimeSpan.FromSeconds(10))

        ''' <summary>
        ''' The custom editor control with a top label is used because STimeSpan is not a plain
        ''' editable type.
        ''' </summary>
        <Category("MemcachedSettings")> _
        <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
        <LabelMode(LabelMode.Top)> _
        Public Property ReceiveTimeOut() As STimeSpan
            Get
                Return _ReceiveTimeOut
            End Get
            Set(ByVal value As STimeSpan)
                _ReceiveTimeOut = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to thirty seconds and becomes the socket pool's dead timeout.
        ''' </summary>
        Private _DeadTimeOut As New STimeSpan(TimeSpan.FromSeconds(30))

        <Category("MemcachedSettings")> _
        <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
        <LabelMode(LabelMode.Top)> _
        Public Property DeadTimeOut() As STimeSpan
            Get
                Return _DeadTimeOut
            End Get
            Set(ByVal value As STimeSpan)
                _DeadTimeOut = value
            End Set
        End Property



        ''' <summary>
        ''' Defaults to ten pooled sockets and is marked required so the editor demands a value.
        ''' </summary>
        Private _MinPoolSize As Integer = 10

        <Required(True)> _
        <Category("MemcachedSettings")> _
        Public Property MinPoolSize() As Integer
            Get
                Return _MinPoolSize
            End Get
            Set(ByVal value As Integer)
                _MinPoolSize = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to one hundred; the provider copies both pool sizes into the socket pool
        ''' without checking that the minimum is not larger than the maximum.
        ''' </summary>
        Private _MaxPoolSize As Integer = 100

        <Required(True)> _
        <Category("MemcachedSettings")> _
        Public Property MaxPoolSize() As Integer
            Get
                Return _MaxPoolSize
            End Get
            Set(ByVal value As Integer)
                _MaxPoolSize = value
            End Set
        End Property

    End Class

End Namespace
