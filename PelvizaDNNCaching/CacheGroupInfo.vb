' Holds a named group of cache keys that share one caching strategy, plus job structures that
' carry a strategy into a single cache operation. CacheGroupInfo extends CacheStrategy with a
' name, a sorted list of literal keys that is edited as one block of text, and regex mappings for
' variable keys. CacheJob pairs a strategy with a key and memoizes the key as formatted by
' CacheStrategy.FormatKey. When it is built, it also records logging, synchronization and
' global-dependency flags from the provider settings. CachePutJob adds a wrapped value and turns
' that value's expiration into a relative timeout, which CacheJob.GetTimeOut then reshapes
' according to the strategy's time-out mode.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Web.Caching
Imports Pelviza.ComponentModel
Imports Pelviza.DNN.UI.Attributes
Imports Pelviza.DNN.UI.WebControls.EditControls
Imports DotNetNuke.UI.WebControls

<Serializable(), DefaultProperty("Name")> _
Public Class CacheGroupInfo
    Inherits CacheStrategy

    Private _Name As String = ""

    <Category("")> _
    <MainCategory()> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(name As String, objStrategy As CacheStrategy)
        ' Copies each setting that the full CacheStrategy constructor accepts from objStrategy,
        ' which must not be Nothing. KeyProcessing, KeyFilter and NotifyRemovals are not among
        ' these settings, so the group starts with None, a new filter and False for them.
        MyBase.New(objStrategy.Enabled, objStrategy.KeyFormat, objStrategy.DistributionType, objStrategy.SkipCatalogCheck, objStrategy.ConcurrencyMode, objStrategy.CompressionThresold, objStrategy.ClusterName, objStrategy.RegionName, objStrategy.EvictionsOn, _
            objStrategy.BatchMode, objStrategy.PutTags, objStrategy.GetTags, objStrategy.TimeOutMode, objStrategy.TimeOutConstant, objStrategy.DisableSlidingEmulation, objStrategy.DisableSynchronization, objStrategy.AddGlobalDependency, objStrategy.DisableClusterRemoval, _
            objStrategy.DisableReflectedCallBacks, objStrategy.NoLocalInsertOnDistributedCachingGet, objStrategy.LogOperations)

        _Name = name

    End Sub

    Private _Keys As New List(Of String)

    Private _VariableKeys As New List(Of RegexMapping)

    <Category("GroupSettings")> _
    <Editor(GetType(ListEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    <CollectionEditor(False, False, True, True, 15)> _
    Public Property VariableKeys() As List(Of RegexMapping)
        Get
            Return _VariableKeys
        End Get
        Set(ByVal value As List(Of RegexMapping))
            _VariableKeys = value
        End Set
    End Property

    <Category("GroupSettings")> _
    <Editor(GetType(CustomTextEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <System.Xml.Serialization.XmlIgnore()> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    <Width(800)> _
    <LineCount(15)> _
    Public Property StringKeys() As String
        Get
            ' Joins the keys with the same separator that the setter splits on, so text read here
            ' and assigned back yields the same keys, sorted.
            Return FormatKeys(_Keys.ToArray())
        End Get
        Set(ByVal value As String)
            ' Outer spaces and commas are trimmed, then the text is split on the shared two-comma
            ' separator and empty pieces are dropped. Example: " b,,a,,,,c, " becomes "b,,a,,,,c",
            ' splits into b, a and c, and is sorted to a, b, c. A single comma stays inside a key,
            ' and pieces are not trimmed one by one.
            _Keys = New List(Of String)(value.Trim().Trim(","c).Split(glbKeysSeparator, StringSplitOptions.RemoveEmptyEntries))
            _Keys.Sort()
        End Set
    End Property

    ''' <summary>
    ''' Carries the keys through XML serialization, since StringKeys is XmlIgnore; assigning a list
    ''' here does not sort it.
    ''' </summary>
    <Browsable(False)> _
    Public Property Keys() As List(Of String)
        Get
            Return _Keys
        End Get
        Set(ByVal value As List(Of String))
            _Keys = value
        End Set
    End Property

    ''' <summary>
    ''' Groups compare by Name alone, using an ordinal, case-sensitive string comparison; the
    ''' argument is cast with DirectCast to CacheGroupInfo.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim objOtherInfo As CacheGroupInfo = DirectCast(obj, CacheGroupInfo)
        Return Me.Name.Equals(objOtherInfo.Name)
    End Function

End Class

<Serializable()> _
Public Structure CachePutJob
    Public Job As CacheJob
    Public Value As WrappedCacheObject

    ''' <summary>
    ''' Sliding expiration wins if it is set. Otherwise a future absolute expiration becomes its
    ''' distance from now, a past one becomes zero, and with neither the value stays
    ''' Cache.NoSlidingExpiration, which is zero. Example: an absolute expiration 10 minutes ahead
    ''' under MultiplicativeConstant with constant 5 gives 50 minutes.
    ''' </summary>
    Public Function GetTimeOut() As TimeSpan
        Dim relativeExpiration As TimeSpan = Cache.NoSlidingExpiration
        If Value.SlidingExpriration <> Cache.NoSlidingExpiration Then
            relativeExpiration = Value.SlidingExpriration
        ElseIf Value.AbsoluteExpiration <> Cache.NoAbsoluteExpiration Then
            If Value.AbsoluteExpiration > Now Then
                relativeExpiration = Value.AbsoluteExpiration.Subtract(Now)
            Else
                relativeExpiration = TimeSpan.Zero
            End If

        End If
        Return Job.GetTimeOut(relativeExpiration)
    End Function

End Structure

<Serializable()> _
Public Structure CacheJob

    Public StrategyType As StrategyType

    Public Strategy As CacheStrategy

    Public Key As String

    ''' <summary>
    ''' Memo for FormattedKey. Because CacheJob is a structure, the memo lives only in the copy
    ''' whose getter ran, and an empty formatted key is computed again on each read.
    ''' </summary>
    Private _FormattedKey As String
    Public ReadOnly Property FormattedKey() As String
        Get
            If String.IsNullOrEmpty(_FormattedKey) Then
                _FormattedKey = Strategy.FormatKey(Key)
            End If
            Return _FormattedKey
        End Get
    End Property

    Public ShouldLog As Boolean
    Public ShouldSynchronize As Boolean
    Public ShouldAddGlobalDep As Boolean


    Public Sub New(ByVal strategyType As StrategyType, ByVal strategy As CacheStrategy, ByVal key As String)
        Me.StrategyType = strategyType
        Me.Strategy = strategy
        Me.Key = key
        ' Each flag needs both the global setting and the strategy's own option. They are read
        ' once, here, so later changes to the settings do not reach an existing job; strategy must
        ' not be Nothing.
        ShouldLog = (DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector AndAlso strategy.LogOperations)
        ShouldSynchronize = (DistributedCachingProviderBase.Settings.CloudSettings.EnableSynchronization AndAlso Not strategy.DisableSynchronization)
        ShouldAddGlobalDep = (DistributedCachingProviderBase.Settings.LocalCacheSettings.EnableGlobalDependency AndAlso strategy.AddGlobalDependency)
    End Sub

    Public Sub New(ByVal strategyType As StrategyType, ByVal strategy As CacheStrategy)
        Me.New(strategyType, strategy, String.Empty)
    End Sub

    Public Sub New(ByVal key As String, ByVal job As CacheJob)
        ' Strategy type and strategy come from the given job, and the flags are read again
        ' from the current settings. Its formatted key is kept only for the same key.
        Me.New(job.StrategyType, job.Strategy, key)
        If key = job.Key Then _FormattedKey = job._FormattedKey
    End Sub

    ''' <summary>
    ''' Example with initialTimeOut of 2 minutes and TimeOutConstant of 5: Unchanged gives 2 min,
    ''' Constant gives 5 s, AdditiveConstant gives 2 min 5 s, and MultiplicativeConstant gives 10
    ''' min. An unrecognized mode yields Cache.NoSlidingExpiration.
    ''' </summary>
    Public Function GetTimeOut(ByVal initialTimeOut As TimeSpan) As TimeSpan
        Select Case Strategy.TimeOutMode
            Case TimeOutMode.Unchanged
                Return initialTimeOut
            Case TimeOutMode.Constant
                Return TimeSpan.FromSeconds(Strategy.TimeOutConstant)
            Case TimeOutMode.AdditiveConstant
                Return initialTimeOut + TimeSpan.FromSeconds(Strategy.TimeOutConstant)
            Case TimeOutMode.MultiplicativeConstant
                Return TimeSpan.FromTicks(initialTimeOut.Ticks * Strategy.TimeOutConstant)
            Case Else
                Return Cache.NoSlidingExpiration
        End Select
    End Function
End Structure
