Imports System.Xml.Serialization
Imports DotNetNuke.UI.WebControls

Namespace Client.Velocity

    ''' <summary>
    ''' A Velocity cache host: Name and CachePort, plus the name of the cache service on that host, the three
    ''' parts of its server endpoint.
    ''' </summary>
    <Serializable()> _
    Public Class VelocityHostInfo
        Inherits CachingPortBasedHostInfo

        Public Sub New()
            MyBase.New()
        End Sub

        Private _CacheHostName As String = ""

        <SortOrder(2)> _
        <XmlElement("cacheHostName")> _
        Public Property CacheHostName As String
            Get
                Return _CacheHostName
            End Get
            Set(ByVal value As String)
                _CacheHostName = value
            End Set
        End Property

    End Class

End Namespace
