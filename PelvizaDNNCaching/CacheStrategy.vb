' Describes how cached objects are keyed, distributed, batched and timed, as a serializable set of
' settings whose attributes drive the property editor's categories, conditional visibility and
' trial limits. FormatKey applies the chosen key processing and is what CacheJob.FormattedKey
' calls. The tag strings are split into lower-case lists each time they are read. The shared
' two-comma separator and its join helpers give CacheGroupInfo its text form for keys. The full
' constructor copies a fixed set of settings, which CacheGroupInfo uses to clone a strategy, while
' the parameterless constructor applies defaults of its own.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Pelviza.Collections
Imports DotNetNuke.UI.WebControls
Imports Pelviza.DNN.Caching.Client
Imports Pelviza.DNN.UI
Imports Pelviza.DNN.ComponentModel
Imports Pelviza.DNN.Services.Filtering
Imports Pelviza.DNN.UI.Attributes
Imports Pelviza.DNN.UI.WebControls.EditControls
Imports Pelviza.DNN.Settings
Imports System.Collections.Generic
Imports System.Web.Caching
Imports System.Linq
Imports Pelviza.DNN.Security.Trial


''' <summary>
''' Defines a caching strategy: key processing, distribution, cluster, batch, 
''' time-out and advanced settings applied to cached objects
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class CacheStrategy
    Implements IEnabled

    ''' <summary>
    ''' Exposed through IEnabled. It starts True unless the full constructor is given False.
    ''' </summary>
    <Category("")> _
    <Pelviza.ComponentModel.MainCategory()> _
    Public Property Enabled() As Boolean Implements IEnabled.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Is the strategy enabled?
    ''' </summary>
    ''' <remarks></remarks>
    Private _Enabled As Boolean = True

    ''' <summary>
    ''' Chooses the branch that FormatKey takes. The full constructor does not set it, so a strategy
    ''' built that way keeps None until this is assigned.
    ''' </summary>
    <ExtendedCategory("DistributionSettings")> _
    Public Property KeyProcessing() As CachingKeyProcessing
        Get
            Return _KeyProcessing
        End Get
        Set(ByVal value As CachingKeyProcessing)
            _KeyProcessing = value
        End Set
    End Property

    Private _KeyProcessing As CachingKeyProcessing = CachingKeyProcessing.None

    ''' <summary>
    ''' Composite format string with the source key as argument 0, applied only when KeyProcessing
    ''' is Format. Example: "site1_{0}" turns key "tabs" into "site1_tabs".
    ''' </summary>
    <TrialLimited()> _
    <ConditionalVisible("KeyProcessing", False, True, CachingKeyProcessing.Format)> _
   <ExtendedCategory("DistributionSettings")> _
    Public Property KeyFormat() As String
        Get
            Return _KeyFormat
        End Get
        Set(ByVal value As String)
            _KeyFormat = value
        End Set
    End Property

    Private _KeyFormat As String = "{0}"

    ''' <summary>
    ''' Used by FormatKey only when KeyProcessing is Filter. It starts as a new ExpressionFilterInfo
    ''' rather than Nothing.
    ''' </summary>
    <ExtendedCategory("DistributionSettings")> _
    <ConditionalVisible("KeyProcessing", False, True, CachingKeyProcessing.Filter)> _
    Public Property KeyFilter() As ExpressionFilterInfo
        Get
            Return _KeyFilter
        End Get
        Set(ByVal value As ExpressionFilterInfo)
            _KeyFilter = value
        End Set
    End Property

    Private _KeyFilter As New ExpressionFilterInfo()


    ''' <summary>
    ''' What kind of distribution applies
    ''' </summary>
    ''' <remarks></remarks>
    <ExtendedCategory("DistributionSettings")> _
    Public Property DistributionType() As CacheDistributionType
        Get
            Return _DistributionType
        End Get
        Set(ByVal value As CacheDistributionType)
            _DistributionType = value
        End Set
    End Property
    ''' <summary>
    ''' Undefined unless the full constructor supplies a value or the property is set.
    ''' </summary>
    Private _DistributionType As CacheDistributionType = CacheDistributionType.Undefined


    <ConditionalVisible("DistributionType", False, True, CacheDistributionType.NotDistributed)> _
    <ExtendedCategory("DistributionSettings")> _
    Public Property NotifyRemovals() As Boolean
        Get
            Return _NotifyRemovals
        End Get
        Set(ByVal value As Boolean)
            _NotifyRemovals = value
        End Set
    End Property
    ''' <summary>
    ''' Not a parameter of the full constructor, so a strategy built that way keeps False here.
    ''' </summary>
    Private _NotifyRemovals As Boolean


    ''' <summary>
    ''' May we bypass the key verification for the catalog of cached objects?
    ''' </summary>
    ''' <remarks></remarks>
    <ExtendedCategory("DistributionSettings")> _
    <TrialLimited()> _
    Public Property SkipCatalogCheck() As Boolean
        Get
            Return _SkipCatalogCheck
        End Get
        Set(ByVal value As Boolean)
            _SkipCatalogCheck = value
        End Set
    End Property
    Private _SkipCatalogCheck As Boolean

    <ExtendedCategory("DistributionSettings")> _
    <TrialLimited()> _
    Public Property ConcurrencyMode() As ConcurrencyMode
        Get
            Return _ConcurrencyMode
        End Get
        Set(ByVal value As ConcurrencyMode)
            _ConcurrencyMode = value
        End Set
    End Property
    Private _ConcurrencyMode As ConcurrencyMode


    ''' <summary>
    ''' Threshold after which caching will be optimized to cache in compressed
    ''' </summary>
    ''' <remarks></remarks>
    <ExtendedCategory("DistributionSettings")> _
     <Required(True)> _
     <TrialLimited()> _
    Public Property CompressionThresold() As Integer
        Get
            Return _CompressionThresold
        End Get
        Set(ByVal value As Integer)
            _CompressionThresold = value
        End Set
    End Property
    ''' <summary>
    ''' The parameterless constructor does not touch this field, so a default-built strategy keeps
    ''' 50.
    ''' </summary>
    Private _CompressionThresold As Integer = 50


    <ExtendedCategory("ClusterSettings")> _
    <Selector(GetType(ClusterSelectorControl), "ClusterName", "ClusterName", False, False, "Any", "", False, True)> _
    <Editor(GetType(SelectorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    Public Property ClusterName() As String
        Get
            Return _ClusterName
        End Get
        Set(ByVal value As String)
            _ClusterName = value
        End Set
    End Property
    Private _ClusterName As String = ""


    <ExtendedCategory("ClusterSettings")> _
    Public Property RegionName() As String
        Get
            Return _RegionName
        End Get
        Set(ByVal value As String)
            _RegionName = value
        End Set
    End Property
    ''' <summary>
    ''' Has no initializer; both constructors assign it, and the parameterless one sets an empty
    ''' string.
    ''' </summary>
    Private _RegionName As String

    <ExtendedCategory("ClusterSettings")> _
    <TrialLimited()> _
    Public Property EvictionsOn() As Boolean
        Get
            Return _EvictionsOn
        End Get
        Set(ByVal value As Boolean)
            _EvictionsOn = value
        End Set
    End Property
    Private _EvictionsOn As Boolean = True


    <ExtendedCategory("BatchSettings")> _
    <TrialLimited()> _
    Public Property BatchMode() As BatchMode
        Get
            Return _BatchMode
        End Get
        Set(ByVal value As BatchMode)
            _BatchMode = value
        End Set
    End Property
    Private _BatchMode As BatchMode

    ''' <summary>
    ''' Lower-cases the whole string before splitting on commas, so "Home,News" yields the entries
    ''' home and news. tags must not be Nothing, because ToLower is called on it.
    ''' </summary>
    Protected Function SplitTags(tags As String) As List(Of String)
        Return Common.ParseStringList(tags.ToLower(), ","c)
    End Function

    ''' <summary>
    ''' Returns the list of get tags
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False), XmlIgnore()> _
    Public ReadOnly Property GetTagsList() As List(Of String)
        Get
            Return SplitTags(_GetTags)
        End Get
    End Property

    ''' <summary>
    ''' Same as GetTagsList, but built from PutTags.
    ''' </summary>
    <Browsable(False), XmlIgnore()> _
    Public ReadOnly Property PutTagsList() As List(Of String)
        Get
            Return SplitTags(_PutTags)
        End Get
    End Property

    <ExtendedCategory("BatchSettings")> _
    <Width(100)> _
    Public Property PutTags() As String
        Get
            Return _PutTags
        End Get
        Set(ByVal value As String)
            _PutTags = value
        End Set
    End Property
    Private _PutTags As String = ""

    <Width(100)> _
    <ExtendedCategory("BatchSettings")> _
    Public Property GetTags() As String
        Get
            Return _GetTags
        End Get
        Set(ByVal value As String)
            _GetTags = value
        End Set
    End Property
    Private _GetTags As String = ""

    ''' <summary>
    ''' CacheJob.GetTimeOut reads this to reshape the timeout derived from each stored value's
    ''' expiration.
    ''' </summary>
    <ExtendedCategory("TimeOutSettings")> _
    <TrialLimited()> _
    Public Property TimeOutMode() As TimeOutMode
        Get
            Return _TimeOutMode
        End Get
        Set(ByVal value As TimeOutMode)
            _TimeOutMode = value
        End Set
    End Property

    Private _TimeOutMode As TimeOutMode = TimeOutMode.MultiplicativeConstant

    ''' <summary>
    ''' Counts seconds for Constant and AdditiveConstant, and is a plain multiplier for
    ''' MultiplicativeConstant.
    ''' </summary>
    <ExtendedCategory("TimeOutSettings")> _
    <TrialLimited()> _
    Public Property TimeOutConstant() As Integer
        Get
            Return _TimeOutConstant
        End Get
        Set(ByVal value As Integer)
            _TimeOutConstant = value
        End Set
    End Property

    Private _TimeOutConstant As Integer = 5


    <ExtendedCategory("TimeOutSettings")> _
    <TrialLimited()> _
    Public Property DisableSlidingEmulation() As Boolean
        Get
            Return _DisableSlidingEmulation
        End Get
        Set(ByVal value As Boolean)
            _DisableSlidingEmulation = value
        End Set
    End Property
    Private _DisableSlidingEmulation As Boolean

    ''' <summary>
    ''' When True, CacheJob sets ShouldSynchronize to False even if cloud synchronization is on
    ''' globally.
    ''' </summary>
    <ExtendedCategory("AdvancedSettings")> _
    Public Property DisableSynchronization() As Boolean
        Get
            Return _DisableSynchronization
        End Get
        Set(ByVal value As Boolean)
            _DisableSynchronization = value
        End Set
    End Property
    Private _DisableSynchronization As Boolean

    ''' <summary>
    ''' Feeds CacheJob.ShouldAddGlobalDep together with the local-cache EnableGlobalDependency
    ''' setting, and starts True.
    ''' </summary>
    <ExtendedCategory("AdvancedSettings")> _
    Public Property AddGlobalDependency() As Boolean
        Get
            Return _AddGlobalDependency
        End Get
        Set(ByVal value As Boolean)
            _AddGlobalDependency = value
        End Set
    End Property
    Private _AddGlobalDependency As Boolean = True

    <ExtendedCategory("AdvancedSettings")> _
    <TrialLimited()> _
    Public Property DisableClusterRemoval() As Boolean
        Get
            Return _DisableClusterRemoval
        End Get
        Set(ByVal value As Boolean)
            _DisableClusterRemoval = value
        End Set
    End Property

    Private _DisableClusterRemoval As Boolean

    <ExtendedCategory("AdvancedSettings")> _
    Public Property DisableReflectedCallBacks() As Boolean
        Get
            Return _DisableReflectedCallBacks
        End Get
        Set(ByVal value As Boolean)
            _DisableReflectedCallBacks = value
        End Set
    End Property

    Private _DisableReflectedCallBacks As Boolean

    <ExtendedCategory("AdvancedSettings")> _
    <TrialLimited()> _
    Public Property NoLocalInsertOnDistributedCachingGet() As Boolean
        Get
            Return _NoLocalInsertOnDistributedCachingGet
        End Get
        Set(ByVal value As Boolean)
            _NoLocalInsertOnDistributedCachingGet = value
        End Set
    End Property

    Private _NoLocalInsertOnDistributedCachingGet As Boolean


    ''' <summary>
    ''' Feeds CacheJob.ShouldLog together with the global stats-collector switch.
    ''' </summary>
    <ExtendedCategory("CollectedStatistics")> _
    Public Property LogOperations() As Boolean
        Get
            Return _LogOperations
        End Get
        Set(ByVal value As Boolean)
            _LogOperations = value
        End Set
    End Property

    Private _LogOperations As Boolean


    ''' <summary>
    ''' None and unrecognized values return the key unchanged. Format skips String.Format when the
    ''' format is exactly "{0}", since that would give back the same key, and falls through to the
    ''' final return. Filter hands the key to KeyFilter.Process. Example: with Format and "p1_{0}",
    ''' key "menu" becomes "p1_menu".
    ''' </summary>
    Public Function FormatKey(sourceKey As String) As String
        Select Case KeyProcessing
            Case CachingKeyProcessing.None
                Return sourceKey
            Case CachingKeyProcessing.Format
                If Me._KeyFormat <> "{0}" Then
                    Return String.Format(Me._KeyFormat, sourceKey)
                End If
            Case CachingKeyProcessing.Filter
                Return KeyFilter.Process(sourceKey)
        End Select
        Return sourceKey
    End Function

    ''' <summary>
    ''' Creates a new StrategyInfo
    ''' </summary>
    ''' <param name="keyFormat">Format applied to the key</param>
    ''' <param name="distributionType">What kind of distribution applies for this Key</param>
    ''' <param name="clusterName">Cluster used when the related source is distributed</param>
    ''' <param name="regionName">Region used.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal enabled As Boolean, ByVal keyformat As String, ByVal distributionType As CacheDistributionType, _
        ByVal skipCatalogCheck As Boolean, ByVal concurrencyMode As ConcurrencyMode, ByVal compressionThresold As Integer, ByVal clusterName As String, ByVal regionName As String, _
        ByVal evictionsOn As Boolean, ByVal batchMode As BatchMode, ByVal putTags As String, ByVal getTags As String, _
        ByVal timeOutMode As TimeOutMode, ByVal timeOutConstant As Integer, ByVal disableSlidingEmulation As Boolean, ByVal disableSynchronization As Boolean, ByVal addGlobalDependency As Boolean, ByVal disableClusterRemoval As Boolean, ByVal disableReflectedCallBacks As Boolean, ByVal noLocalInsertOnDistributedCachingGet As Boolean, _
        ByVal logOperations As Boolean)
        ' Only the values passed here are set, so KeyProcessing, KeyFilter and NotifyRemovals keep
        ' their initial values. As a result, a KeyFormat given here has no effect on FormatKey
        ' until KeyProcessing becomes Format.
        _Enabled = enabled
        Me.KeyFormat = keyformat
        Me._DistributionType = distributionType
        Me._SkipCatalogCheck = skipCatalogCheck
        Me._ConcurrencyMode = concurrencyMode
        Me._CompressionThresold = compressionThresold
        Me._ClusterName = clusterName
        Me._RegionName = regionName
        Me._EvictionsOn = evictionsOn
        Me._BatchMode = batchMode
        Me._PutTags = putTags
        Me._GetTags = getTags
        Me._TimeOutMode = timeOutMode
        Me._TimeOutConstant = timeOutConstant
        Me._DisableSlidingEmulation = disableSlidingEmulation
        Me._DisableSynchronization = disableSynchronization
        Me._AddGlobalDependency = addGlobalDependency
        Me._DisableClusterRemoval = disableClusterRemoval
        Me._DisableReflectedCallBacks = disableReflectedCallBacks
        Me._NoLocalInsertOnDistributedCachingGet = noLocalInsertOnDistributedCachingGet
        Me._LogOperations = logOperations
    End Sub

    ''' <summary>
    ''' Field initializers run first, then these assignments. With TimeOutMode set to Unchanged, a
    ''' default-built strategy passes each derived timeout through as is; the constant of 1 matters
    ''' only once the mode is changed.
    ''' </summary>
    Public Sub New()
        _DistributionType = CacheDistributionType.Undefined
        _RegionName = ""
        _EvictionsOn = True
        _PutTags = ""
        _GetTags = ""
        _TimeOutMode = TimeOutMode.Unchanged
        _TimeOutConstant = 1
    End Sub


    ''' <summary>
    ''' Two commas separate keys, so a single comma may appear inside a key. The split in
    ''' CacheGroupInfo.StringKeys and the join in FormatKeys both use it: keys a and b become "a,,b"
    ''' and parse back to a and b. A key that contains two commas, or an empty key, does not survive
    ''' that round trip.
    ''' </summary>
    Public Shared glbKeysSeparator As String() = {",,"}


    ''' <summary>
    ''' Puts one key per line, joined with CRLF and with no trailing line break; an empty array
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function FormatKeysInLines(ByVal keys As String()) As String
        Return String.Join(vbCrLf, keys)
    End Function

    Public Shared Function FormatKeys(ByVal keys As String()) As String
        Return String.Join(glbKeysSeparator(0), keys)
    End Function
End Class
