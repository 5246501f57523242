' Holds the provider-wide configuration as a module config object that gathers client,
' local-cache, cloud, logging, statistics and auto-configuration sections, each created as a new
' instance. Two read-only properties work out whether distributed caching is actually in effect,
' from the master switch, the client's available clusters and the cloud setting. Saving and
' clearing the singleton both also call DistributedCachingProviderBase.ClearSettings. That is the
' object through which CacheJob reads its logging, synchronization and global-dependency switches.
Imports System.ComponentModel
Imports Pelviza.Caching
Imports Pelviza.Collections
Imports Pelviza.Core
Imports Pelviza.DNN.Caching.Analysis
Imports Pelviza.DNN.Caching.Client
Imports Pelviza.DNN.ComponentModel
Imports Pelviza.DNN.Security.Trial
Imports Pelviza.DNN.UI.Attributes
Imports Pelviza.DNN.UI.WebControls
Imports Pelviza.DNN.UI.WebControls.EditControls
Imports Pelviza.DNN.UI
Imports DotNetNuke.UI.WebControls

<Serializable()> _
Public Class DistributedCachingProviderSettings

    Inherits AutoModuleConfig(Of DistributedCachingProviderSettings)


    Private _Enabled As Boolean

    ''' <summary>
    ''' Master switch: while it is off, EffectiveDistributedCachingEnabled, and through it
    ''' EffectiveEnabledDistributedCache, are False.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' True only when Enabled is set and ClientSettings.AvailableClusters holds at least one
    ''' cluster. It is derived, so it is kept out of XML.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property EffectiveDistributedCachingEnabled() As Boolean
        Get
            If Not Enabled OrElse ClientSettings.AvailableClusters.Count <= 0 Then
                Return False
            End If
            Return True
        End Get
    End Property

    Private _EnableFastSettingsLoad As Boolean

    ''' <summary>
    ''' Also chooses the snapshot mode that Save passes to the base class.
    ''' </summary>
    <TrialLimited()> _
    Public Property EnableFastSettingsLoad() As Boolean
        Get
            Return _EnableFastSettingsLoad
        End Get
        Set(ByVal value As Boolean)
            _EnableFastSettingsLoad = value
        End Set
    End Property


    ''' <summary>
    ''' Each section field starts as a new instance, so the getters return a section even before any
    ''' setter runs.
    ''' </summary>
    Private _LocalCacheSettings As New LocalCacheSettings()


    ''' <summary>
    ''' The count of its AvailableClusters gates both effective flags.
    ''' </summary>
    <ExtendedCategory("ClientSettings")> _
    Public Property ClientSettings() As CachingClientSettings
        Get
            Return _DistributedCachingSettings
        End Get
        Set(ByVal value As CachingClientSettings)
            _DistributedCachingSettings = value
        End Set
    End Property

    <ExtendedCategory("LocalCacheSettings")> _
    Public Property LocalCacheSettings() As LocalCacheSettings
        Get
            Return _LocalCacheSettings
        End Get
        Set(ByVal value As LocalCacheSettings)
            _LocalCacheSettings = value
        End Set
    End Property

    Private _DistributedCachingSettings As New CachingClientSettings

    <ExtendedCategory("ClusterSettings")> _
    Public Property CloudSettings() As CloudSettings
        Get
            Return _CloudSettings
        End Get
        Set(ByVal value As CloudSettings)
            _CloudSettings = value
        End Set
    End Property

    Private _CloudSettings As New CloudSettings

    ''' <summary>
    ''' Narrows the previous check by CloudSettings.EnableDistributedCache. Example: Enabled with
    ''' two clusters but cloud caching off gives False, and all three on gives True.
    ''' </summary>
    <ExtendedCategory("ClusterSettings")> _
    <Browsable(False)> _
    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property EffectiveEnabledDistributedCache() As Boolean
        Get
            If Not EffectiveDistributedCachingEnabled OrElse Not CloudSettings.EnableDistributedCache Then
                Return False
            End If
            Return True
        End Get
    End Property

    Private _LoggingSettings As New LoggingSettings

    <ExtendedCategory("LoggingSettings")> _
     <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property LoggingSettings() As LoggingSettings
        Get
            Return _LoggingSettings
        End Get
        Set(ByVal value As LoggingSettings)
            _LoggingSettings = value
        End Set
    End Property

    Private _StatisticsSettings As New StatisticsSettings

    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    <ExtendedCategory("StatisticsSettings")> _
    Public Property StatisticsSettings() As StatisticsSettings
        Get
            Return _StatisticsSettings
        End Get
        Set(ByVal value As StatisticsSettings)
            _StatisticsSettings = value
        End Set
    End Property

    Private _AutoConfigSettings As New AutoConfigSettings()

    <ExtendedCategory("AutoConfigSettings")> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    Public Property AutoConfigSettings() As AutoConfigSettings
        Get
            Return _AutoConfigSettings
        End Get
        Set(ByVal value As AutoConfigSettings)
            _AutoConfigSettings = value
        End Set
    End Property

    ''' <summary>
    ''' The provider's settings are cleared before the base class clears its own singleton.
    ''' </summary>
    Public Overrides Sub ClearSingleton(ByVal pe As PelvizaPropertyEditorControl)
        DistributedCachingProviderBase.ClearSettings()
        MyBase.ClearSingleton(pe)
    End Sub

    ''' <summary>
    ''' The caller's useBinarySnapShot is not used; EnableFastSettingsLoad decides the snapshot mode
    ''' instead. ClearSettings runs only after the base save returns.
    ''' </summary>
    Public Overrides Sub Save(moduleName As String, locSettings As LocationSettings, useBinarySnapShot As Boolean)
        MyBase.Save(moduleName, locSettings, EnableFastSettingsLoad)
        DistributedCachingProviderBase.ClearSettings()
    End Sub

    ''' <summary>
    ''' A fixed identifier for this configuration module.
    ''' </summary>
    Public Overrides Function GetModuleName() As String
        Return "Pelviza.DistributedCachingProvider"
    End Function

End Class
