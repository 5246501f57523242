Imports System.ComponentModel
Imports DotNetNuke.UI.WebControls
Imports Pelviza.DNN.UI.WebControls.EditControls

Namespace Client.Velocity

    ''' <summary>
    ''' Settings read by the Velocity provider when it builds its factory and cache; edits apply once the
    ''' provider is stopped and its cache rebuilt.
    ''' </summary>
    <Serializable()> _
    Public Class VelocityClusterSettings
        Inherits CachingClusterSettings

        ''' <summary>
        ''' The named cache; empty selects the default cache.
        ''' </summary>
        Private _CacheName As String = ""

        <Category("VelocitySettings")> _
        Public Property CacheName() As String
            Get
                Return _CacheName
            End Get
            Set(ByVal value As String)
                _CacheName = value
            End Set
        End Property

        ''' <summary>
        ''' How long GetAndLock holds an item in the pessimistic modes; 30 seconds by default.
        ''' </summary>
        Private _PessimisticLockTimeout As New STimeSpan(TimeSpan.FromSeconds(30))

        <Category("VelocitySettings")> _
        <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
        <LabelMode(LabelMode.Top)> _
        Public Property PessimisticLockTimeout() As STimeSpan
            Get
                Return _PessimisticLockTimeout
            End Get
            Set(ByVal value As STimeSpan)
                _PessimisticLockTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' When a call fails because its region does not exist, the provider creates the region for the
        ''' calls that follow.
        ''' </summary>
        Private _AutoCreateRegions As Boolean = True

        <Category("VelocitySettings")> _
        Public Property AutoCreateRegions() As Boolean
            Get
                Return _AutoCreateRegions
            End Get
            Set(ByVal value As Boolean)
                _AutoCreateRegions = value
            End Set
        End Property

    End Class

End Namespace
