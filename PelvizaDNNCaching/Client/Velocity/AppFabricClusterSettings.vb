#If NET40 Then
Imports System.ComponentModel
Imports DotNetNuke.UI.WebControls
Imports Pelviza.DNN.UI.WebControls.EditControls
Imports Microsoft.ApplicationServer.Caching

Namespace Client.Velocity

    ''' <summary>
    ''' Settings read by the AppFabric provider when it builds its factory configuration and cache; edits
    ''' apply once the provider is stopped and its cache rebuilt. The cache name, lock time-out and
    ''' region creation are those of Velocity, which AppFabric follows.
    ''' </summary>
    <Serializable()> _
    Public Class AppFabricClusterSettings
        Inherits VelocityClusterSettings

        ''' <summary>
        ''' Time allowed to open the channel to a cache host; 15 seconds by default.
        ''' </summary>
        Private _ChannelOpenTimeout As New STimeSpan(TimeSpan.FromSeconds(15))

        ''' <summary>
        ''' This is listed under AppFabricSettings, apart from the inherited VelocitySettings
        ''' entries. It is edited as a nested object through PropertyEditorEditControl with its
        ''' label above, the same way as the inherited lock time-out.
        ''' </summary>
        <Category("AppFabricSettings")> _
        <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
        <LabelMode(LabelMode.Top)> _
        Public Property ChannelOpenTimeout() As STimeSpan
            Get
                Return _ChannelOpenTimeout
            End Get
            Set(ByVal value As STimeSpan)
                _ChannelOpenTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' It starts as SystemAccount until another account type is chosen.
        ''' </summary>
        Private _DataCacheServiceAccountType As DataCacheServiceAccountType = DataCacheServiceAccountType.SystemAccount

        <Category("AppFabricSettings")> _
        Public Property DataCacheServiceAccountType() As DataCacheServiceAccountType
            Get
                Return _DataCacheServiceAccountType
            End Get
            Set(ByVal value As DataCacheServiceAccountType)
                _DataCacheServiceAccountType = value
            End Set
        End Property

        ''' <summary>
        ''' It stays False unless turned on, since a Boolean field starts False, so compression is
        ''' off by default.
        ''' </summary>
        Private _IsCompressionEnabled As Boolean

        <Category("AppFabricSettings")> _
        Public Property IsCompressionEnabled() As Boolean
            Get
                Return _IsCompressionEnabled
            End Get
            Set(ByVal value As Boolean)
                _IsCompressionEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' There is one connection per cache server unless raised. The setter keeps any value as
        ''' given, zero or negative included.
        ''' </summary>
        Private _MaxConnectionsToServer As Integer = 1

        <Category("AppFabricSettings")> _
        Public Property MaxConnectionsToServer() As Integer
            Get
                Return _MaxConnectionsToServer
            End Get
            Set(ByVal value As Integer)
                _MaxConnectionsToServer = value
            End Set
        End Property

        ''' <summary>
        ''' No security by default.
        ''' </summary>
        Private _SecurityProperties As New AppFabricSecuritySettings

        ''' <summary>
        ''' This is edited as a nested object like ChannelOpenTimeout, so both security values sit
        ''' under one label. The setter replaces the whole object instead of changing its two values
        ''' in place.
        ''' </summary>
        <Category("AppFabricSettings")> _
        <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
        <LabelMode(LabelMode.Top)> _
        Public Property SecurityProperties() As AppFabricSecuritySettings
            Get
                Return _SecurityProperties
            End Get
            Set(ByVal value As AppFabricSecuritySettings)
                _SecurityProperties = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The two values the provider passes to DataCacheSecurity.
    ''' </summary>
    <Serializable()> _
    Public Class AppFabricSecuritySettings

        ''' <summary>
        ''' This parameterless constructor is the one the SecurityProperties field initializer
        ''' calls.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' It starts at None, the same as ProtectionLevel below, so a new object asks for neither a
        ''' security mode nor a protection level.
        ''' </summary>
        Private _SecurityMode As DataCacheSecurityMode = DataCacheSecurityMode.None

        Public Property SecurityMode() As DataCacheSecurityMode
            Get
                Return _SecurityMode
            End Get
            Set(ByVal value As DataCacheSecurityMode)
                _SecurityMode = value
            End Set
        End Property

        ''' <summary>
        ''' This value is kept apart from SecurityMode. Setting one does not change the other, so
        ''' any pairing of the two is left as entered.
        ''' </summary>
        Private _ProtectionLevel As DataCacheProtectionLevel = DataCacheProtectionLevel.None

        Public Property ProtectionLevel() As DataCacheProtectionLevel
            Get
                Return _ProtectionLevel
            End Get
            Set(ByVal value As DataCacheProtectionLevel)
                _ProtectionLevel = value
            End Set
        End Property

    End Class

End Namespace
#End If
