Imports System.ComponentModel

Namespace Client

    ''' <summary>
    ''' A provider whose clusters and hosts are of its own settings types.
    ''' </summary>
    Public MustInherit Class CachingClientProvider(Of THost As {CachingClientHostInfo, New}, TCluster As {CachingClusterSettings, New})
        Inherits CachingClientProvider

        Public ReadOnly Property SpecificClusterSettings As TCluster
            Get
                ' Casts the base class's ClusterSettings to this provider's own settings type; if
                ' that object is not a TCluster, the cast throws InvalidCastException.
                Return DirectCast(Me.ClusterSettings, TCluster)
            End Get
        End Property

        Public Overrides Function GetNewCluster() As CachingClusterSettings
            ' The New constraint on TCluster lets the base class ask for a blank settings object
            ' of the concrete type; each call returns a fresh instance.
            Return New TCluster()
        End Function

        Public Overrides Function GetNewHostItem() As CachingClientHostInfo
            Return New THost()
        End Function

    End Class

    <Serializable()> _
    <DefaultProperty("Name")> _
    Public Class CachingClientHostInfo

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Starts as an empty string, so Name reads as "" rather than Nothing until it is set.
        ''' </summary>
        Private _Name As String = ""

        <DotNetNuke.UI.WebControls.Required(True)> _
        Public Property Name As String
            Get
                Return Me._Name
            End Get
            Set(value As String)
                Me._Name = value
            End Set
        End Property

    End Class

End Namespace
