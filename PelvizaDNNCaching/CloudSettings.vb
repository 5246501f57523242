' Holds the serializable configuration of a distributed caching engine and turns it into cache
' jobs that decide how each key is handled. The configuration covers switches, a default strategy,
' user group and individual strategies, system strategies for dependency keys, the global
' dependency, the catalogs, bundles and broadcast, and task queue timings. GetDefaultJobs lists
' seven system jobs followed by the enabled group and individual jobs, and GetAllJobs flattens
' that list into a key map. GetKeyJob resolves a key from that map first, then from variable regex
' patterns, then from the default strategy, and stores each answer. The key map (_TempKeyJobs) and
' the pattern tree (_VariablePatterns) are built on first use, and this file never clears or
' rebuilds either of them.
Imports Pelviza.ComponentModel
Imports System.Xml.Serialization
Imports Pelviza.DNN.Services.Workers
Imports System.Web.Caching
Imports System.ComponentModel
Imports Pelviza.DNN.UI.Attributes
Imports Pelviza.Collections
Imports Pelviza.DNN.UI.WebControls
Imports DotNetNuke.UI.WebControls
Imports Pelviza.DNN.UI.WebControls.EditControls
Imports System.Timers
Imports System.Web.Hosting
Imports Microsoft.ApplicationServer.Caching
Imports Pelviza.DNN.Diagnostics

<Serializable()> _
Partial Public Class CloudSettings

#Region "Public Settings"

    ''' <summary>
    ''' Starts True, while the other Boolean switches start False; _NoCatalog, _EnableVariableKeys
    ''' and _EnableCompression below also start True.
    ''' </summary>
    Private _EnableSynchronization As Boolean = True

    Public Property EnableSynchronization As Boolean
        Get
            Return _EnableSynchronization
        End Get
        Set(value As Boolean)
            _EnableSynchronization = value
        End Set
    End Property

    Private _EnableDistributedCache As Boolean

    Public Property EnableDistributedCache As Boolean
        Get
            Return _EnableDistributedCache
        End Get
        Set(value As Boolean)
            _EnableDistributedCache = value
        End Set
    End Property

    ''' <summary>
    ''' Counts every individual strategy, including disabled ones, plus the keys of enabled groups
    ''' only. Neither Disable flag affects the count. Example: 3 individual entries and groups of 2
    ''' enabled keys and 5 disabled keys give 3 + 2 = 5. GetAllJobs uses the result only to size its
    ''' dictionary.
    ''' </summary>
    Public ReadOnly Property NbKeysConfigured As Integer
        Get
            Dim result As Integer = Me._IndividualStrategies.Count
            For Each objGroup As CacheGroupInfo In Me._GroupStrategies.Where(Function(objStrat) objStrat.Enabled)
                result += objGroup.Keys.Count
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Builds the full job list on every read and counts it. That count is 7 system jobs, plus
    ''' enabled groups unless DisableGroupStrategies is set, plus enabled individual strategies
    ''' unless DisableIndividualStrategies is set.
    ''' </summary>
    Public ReadOnly Property NbStrategiesInUse As Integer
        Get
            Return Me.GetDefaultJobs().Count
        End Get
    End Property

    ''' <summary>
    ''' In this file, only GetDefaultJobs reads this flag. Group jobs built by GetGroupJobs for
    ''' variable patterns are not affected by it.
    ''' </summary>
    Private _DisableGroupStrategies As Boolean

    Public Property DisableGroupStrategies As Boolean
        Get
            Return _DisableGroupStrategies
        End Get
        Set(value As Boolean)
            _DisableGroupStrategies = value
        End Set
    End Property

    ''' <summary>
    ''' In this file, only GetDefaultJobs reads this flag, where it skips every entry of
    ''' IndividualStrategies.
    ''' </summary>
    Private _DisableIndividualStrategies As Boolean

    Public Property DisableIndividualStrategies As Boolean
        Get
            Return _DisableIndividualStrategies
        End Get
        Set(value As Boolean)
            _DisableIndividualStrategies = value
        End Set
    End Property

    Private _NoCatalog As Boolean = True

    Private _DefaultSerializationMode As CacheDistributionType = CacheDistributionType.Serialized

    ''' <summary>
    ''' GetKeyJob reads this flag directly. When it is False, a key with no exact entry falls
    ''' straight through to the default strategy without any regex matching.
    ''' </summary>
    Private _EnableVariableKeys As Boolean = True

    Private _EnableCompression As Boolean = True

    Private _SkipIConvertible As Boolean

    Private _EnforceXmlSerialization As Boolean

    ''' <summary>
    ''' Serialized through StartupKeys. The editor edits it through StringStartupKeys, which
    ''' replaces the whole list on each set.
    ''' </summary>
    Private _StartupKeys As New List(Of String)

    ''' <summary>
    ''' The fallback strategy for keys that match nothing else. It uses pattern "{0}",
    ''' NotDistributed, BatchMode.NoBatch and TimeOutMode.Unchanged. GetKeyJob reaches it through
    ''' DefaultJob.Strategy.
    ''' </summary>
    Private _DefaultKeyConfig As New CacheStrategy(True, "{0}", CacheDistributionType.NotDistributed, _
                                                      False, ConcurrencyMode.NoConcurrency, 50, "", "", True, BatchMode.NoBatch, "", "", TimeOutMode.Unchanged, _
                                                      1, False, False, True, False, False, False, True)

    ''' <summary>
    ''' Each TaskQueueInfo is built from a count, a flag and three TimeSpans. The defaults differ
    ''' only in the TimeSpans: the insert queues use 200 ms, 50 ms and 10 ms, and the distributed
    ''' and push queues use 3 s with shorter second and third values.
    ''' </summary>
    Private _ResetTimeOutTaskQueueInfo As New TaskQueueInfo(1, True, TimeSpan.FromSeconds(3), TimeSpan.FromSeconds(1), TimeSpan.FromMilliseconds(100))

    Private _DistributedCachingInsertTaskQueueInfo As New TaskQueueInfo(1, True, TimeSpan.FromSeconds(3), TimeSpan.FromMilliseconds(400), TimeSpan.FromMilliseconds(50))

    Private _SynchronizerPushTaskQueueInfo As New TaskQueueInfo(1, True, TimeSpan.FromSeconds(3), TimeSpan.FromMilliseconds(400), TimeSpan.FromMilliseconds(30))

    Private _LocalInsertTaskQueueInfo As New TaskQueueInfo(1, True, TimeSpan.FromMilliseconds(200), TimeSpan.FromMilliseconds(50), TimeSpan.FromMilliseconds(10))

    Private _GlobalInsertTaskQueueInfo As New TaskQueueInfo(1, True, TimeSpan.FromMilliseconds(200), TimeSpan.FromMilliseconds(50), TimeSpan.FromMilliseconds(10))

    ''' <summary>
    ''' The two get queues use TimeSpan.Zero for all three timings, unlike every insert, push and
    ''' reset queue.
    ''' </summary>
    Private _BatchGetTaskQueueInfo As New TaskQueueInfo(1, True, TimeSpan.Zero, TimeSpan.Zero, TimeSpan.Zero)

    Private _GetTaskQueueInfo As New TaskQueueInfo(1, True, TimeSpan.Zero, TimeSpan.Zero, TimeSpan.Zero)

    ''' <summary>
    ''' Required key name for the broadcast job. The editor requires it to be non-empty.
    ''' </summary>
    Private _BroadCastKey As String = "DNNBroadCast"

    ''' <summary>
    ''' Broadcast entries are Serialized and use TimeOutMode.NoTimeOut.
    ''' </summary>
    Private _BroadCastStrategy As New CacheStrategy(True, "{0}", CacheDistributionType.Serialized, _
                                                      False, ConcurrencyMode.NoConcurrency, 50, "", "DNNSynchro", _
                                                      False, BatchMode.NoBatch, "DNNSynchro", "", _
                                                      TimeOutMode.NoTimeOut, 1, True, True, False, False, False, True, False)

    ''' <summary>
    ''' GetDepKeyFromKey prepends this prefix and GetKeyFromDepKey strips it by length, so "Dep-" +
    ''' "Tab12" gives "Dep-Tab12", and Substring(4) gives "Tab12" back. Changing the prefix while
    ''' dependency keys built with the old value are still in use breaks that round trip.
    ''' </summary>
    Private _DependencyKeysPrefix As String = "Dep-"

    ''' <summary>
    ''' Template for every dependency job. GetDependencyJob and GetDependencyPutJob copy it under
    ''' the prefixed key.
    ''' </summary>
    Private _DependencyKeysConfig As New CacheStrategy(True, "{0}", CacheDistributionType.Serialized, _
                                                      False, ConcurrencyMode.NoConcurrency, 50, "", "DNNSynchro", _
                                                      False, BatchMode.NoBatch, "DNNSynchro", "", _
                                                      TimeOutMode.NoTimeOut, 1, True, True, False, True, True, True, False)

    Private _GlobalDependencyKey As String = "GlobalDistributedCaching"

    ''' <summary>
    ''' Unlike the other system strategies, this one is NotDistributed.
    ''' </summary>
    Private _GlobalDependencyConfig As New CacheStrategy(True, "{0}", CacheDistributionType.NotDistributed, _
                                                      False, ConcurrencyMode.NoConcurrency, 50, "", "DNNSynchro", _
                                                      False, BatchMode.NoBatch, "DNNSynchro", "", _
                                                      TimeOutMode.NoTimeOut, 1, True, False, False, False, True, False, True)


    Private _CatalogKey As String = "ClusterCatalog"

    ''' <summary>
    ''' The only system strategy here that uses BatchMode.Bundle, with "Startup" in its arguments.
    ''' </summary>
    Private _CatalogKeyConfig As New CacheStrategy(True, "{0}", CacheDistributionType.Serialized, _
                                                      True, ConcurrencyMode.NoConcurrency, 50, "", "DNNSynchro", _
                                                      False, BatchMode.Bundle, "DNNSynchro", "Startup", _
                                                      TimeOutMode.NoTimeOut, 1, True, False, True, False, False, False, True)

    ''' <summary>
    ''' GetBundleJob builds bundle keys as this prefix followed by the job strategy's tags.
    ''' </summary>
    Private _BundlePrefix As String = "VBundle-"

    Private _BundleStrategy As New CacheStrategy(True, "{0}", CacheDistributionType.Serialized, _
                                                     False, ConcurrencyMode.NoConcurrency, 50, "", "", _
                                                     False, BatchMode.NoBatch, "", "", _
                                                     TimeOutMode.NoTimeOut, 1, True, False, True, False, False, False, True)

    Private _TagsCatalogKey As String = "TagsCatalog"

    Private _TagsCatalogKeyConfig As New CacheStrategy(True, "{0}", CacheDistributionType.Serialized, _
                                                      False, ConcurrencyMode.NoConcurrency, 50, "", "DNNSynchro", _
                                                      False, BatchMode.NoBatch, "DNNSynchro", "", _
                                                      TimeOutMode.NoTimeOut, 1, True, False, True, False, False, False, False)

    ''' <summary>
    ''' Order matters: GetDefaultJobs adds groups in this order, so in GetAllJobs a later group wins
    ''' when two groups share a key.
    ''' </summary>
    Private _GroupStrategies As New List(Of CacheGroupInfo)

    ''' <summary>
    ''' Keyed by the exact cache key. GetAllJobs lets these entries overwrite group and system
    ''' entries with the same key.
    ''' </summary>
    Private _IndividualStrategies As New SerializableDictionary(Of String, CacheStrategy)

    ''' <summary>
    ''' An empty string means all regions for both ClearRegion and DeleteRegion, rather than a
    ''' region with an empty name.
    ''' </summary>
    Private _ClearRegionName As String = ""


    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <ExtendedCategory("DefaultStrategy")> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property DefaultKeyConfig As CacheStrategy
        Get
            Return _DefaultKeyConfig
        End Get
        Set(value As CacheStrategy)
            _DefaultKeyConfig = value
        End Set
    End Property

    <ExtendedCategory("UserStrategies", "GroupStrategies")> _
    Public Property GroupStrategies As List(Of CacheGroupInfo)
        Get
            Return _GroupStrategies
        End Get
        Set(value As List(Of CacheGroupInfo))
            _GroupStrategies = value
        End Set
    End Property

    <ValueEditor(GetType(PropertyEditorEditControl))> _
    <ExtendedCategory("UserStrategies", "IndividualStrategies")> _
    <KeyEditor(GetType(CustomTextEditControl), GetType(IndividualStrategiesKeyAttributes))> _
    Public Property IndividualStrategies As SerializableDictionary(Of String, CacheStrategy)
        Get
            Return _IndividualStrategies
        End Get
        Set(value As SerializableDictionary(Of String, CacheStrategy))
            _IndividualStrategies = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    Public Property NoCatalog As Boolean
        Get
            Return _NoCatalog
        End Get
        Set(ByVal value As Boolean)
            _NoCatalog = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    Public Property DefaultSerializationMode As CacheDistributionType
        Get
            Return _DefaultSerializationMode
        End Get
        Set(ByVal value As CacheDistributionType)
            _DefaultSerializationMode = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    Public Property EnableVariableKeys As Boolean
        Get
            Return _EnableVariableKeys
        End Get
        Set(ByVal value As Boolean)
            _EnableVariableKeys = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    Public Property EnableCompression As Boolean
        Get
            Return _EnableCompression
        End Get
        Set(ByVal value As Boolean)
            _EnableCompression = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    Public Property SkipIConvertible As Boolean
        Get
            Return _SkipIConvertible
        End Get
        Set(ByVal value As Boolean)
            _SkipIConvertible = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    Public Property EnforceXmlSerialization As Boolean
        Get
            Return _EnforceXmlSerialization
        End Get
        Set(ByVal value As Boolean)
            _EnforceXmlSerialization = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    <XmlIgnore()> _
    <LineCount(10)> _
    <Editor(GetType(CustomTextEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <Width(500)> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property StringStartupKeys() As String
        Get
            Return CacheStrategy.FormatKeys(_StartupKeys.ToArray)
        End Get
        Set(ByVal value As String)
            ' Trims whitespace, then leading and trailing commas, then splits on
            ' CacheStrategy.glbKeysSeparator and drops empty pieces. A Nothing value throws on
            ' Trim. Each set replaces the list, so references to the old list no longer see
            ' changes.
            _StartupKeys = New List(Of String)(value.Trim().Trim(","c).Split(CacheStrategy.glbKeysSeparator, StringSplitOptions.RemoveEmptyEntries))
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property editor but still serialized. This is the form that survives a save,
    ''' while StringStartupKeys is only the editable text.
    ''' </summary>
    <Browsable(False)> _
    Public Property StartupKeys() As List(Of String)
        Get
            Return _StartupKeys
        End Get
        Set(ByVal value As List(Of String))
            _StartupKeys = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    Public Property ClearRegionName As String
        Get
            Return _ClearRegionName
        End Get
        Set(ByVal value As String)
            _ClearRegionName = value
        End Set
    End Property

    <ExtendedCategory("AdvancedSettings")> _
    <ActionButton(IconName.Eraser, IconOptions.Normal, "Reset.Warning")> _
    Public Overridable Sub ClearRegion(ByVal pe As PelvizaPropertyEditorControl)
        If Me.ClearRegionName = "" Then
            DistributedCachingProviderBase.ClearRegions()
        Else
            DistributedCachingProviderBase.ClearRegion(Me.ClearRegionName)
        End If
        pe.ItemChanged = True
        pe.DisplayLocalizedMessage("RegionsReset.Message", DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.GreenSuccess, "")

    End Sub

    <ExtendedCategory("AdvancedSettings")> _
<ActionButton(IconName.Eraser, IconOptions.Normal, "Reset.Warning")> _
    Public Overridable Sub DeleteRegion(ByVal pe As PelvizaPropertyEditorControl)
        If Me.ClearRegionName = "" Then
            DistributedCachingProviderBase.DeleteRegions()
        Else
            DistributedCachingProviderBase.DeleteRegion(Me.ClearRegionName)
        End If
        pe.ItemChanged = True
        pe.DisplayLocalizedMessage("RegionsDeleted.Message", DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.GreenSuccess, "")

    End Sub

    <ExtendedCategory("EngineSettings")> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property GetTaskQueueInfo As TaskQueueInfo
        Get
            Return _GetTaskQueueInfo
        End Get
        Set(value As TaskQueueInfo)
            _GetTaskQueueInfo = value
        End Set
    End Property

    <ExtendedCategory("EngineSettings")> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property BatchGetTaskQueueInfo As TaskQueueInfo
        Get
            Return _BatchGetTaskQueueInfo
        End Get
        Set(value As TaskQueueInfo)
            _BatchGetTaskQueueInfo = value
        End Set
    End Property

    <ExtendedCategory("EngineSettings")> _
<Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
<LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
Public Property GlobalInsertTaskQueueInfo As TaskQueueInfo
        Get
            Return _GlobalInsertTaskQueueInfo
        End Get
        Set(value As TaskQueueInfo)
            _GlobalInsertTaskQueueInfo = value
        End Set
    End Property

    <ExtendedCategory("EngineSettings")> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property LocalInsertTaskQueueInfo As TaskQueueInfo
        Get
            Return _LocalInsertTaskQueueInfo
        End Get
        Set(value As TaskQueueInfo)
            _LocalInsertTaskQueueInfo = value
        End Set
    End Property

    <ExtendedCategory("EngineSettings")> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property SynchronizerPushTaskQueueInfo As TaskQueueInfo
        Get
            Return _SynchronizerPushTaskQueueInfo
        End Get
        Set(value As TaskQueueInfo)
            _SynchronizerPushTaskQueueInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented, unlike its siblings. It carries no Editor or LabelMode attribute, so the
    ''' editor shows it with default settings. Its default uses 3 s for both of the first two
    ''' timings.
    ''' </summary>
    <ExtendedCategory("EngineSettings")> _
    Public Property SynchronizerFailoverTaskQueueInfo As TaskQueueInfo = New TaskQueueInfo(1, True, TimeSpan.FromSeconds(3), TimeSpan.FromSeconds(3), TimeSpan.FromMilliseconds(300))


    <ExtendedCategory("EngineSettings")> _
<LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
<Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    Public Property DistributedCachingInsertTaskQueueInfo As TaskQueueInfo
        Get
            Return _DistributedCachingInsertTaskQueueInfo
        End Get
        Set(value As TaskQueueInfo)
            _DistributedCachingInsertTaskQueueInfo = value
        End Set
    End Property

    <ExtendedCategory("EngineSettings")> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
     <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property ResetTimeOutTaskQueueInfo As TaskQueueInfo
        Get
            Return _ResetTimeOutTaskQueueInfo
        End Get
        Set(value As TaskQueueInfo)
            _ResetTimeOutTaskQueueInfo = value
        End Set
    End Property


    ''' <summary>
    ''' Marked Required because an empty prefix would make dependency keys equal to the keys they
    ''' depend on.
    ''' </summary>
    <Required(True)> _
    <ExtendedCategory("SystemStrategies", "Synchronization")> _
    Public Property DependencyKeysPrefix As String
        Get
            Return _DependencyKeysPrefix
        End Get
        Set(value As String)
            _DependencyKeysPrefix = value
        End Set
    End Property

    <ExtendedCategory("SystemStrategies", "Synchronization")> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
    Public Property DependencyKeysConfig As CacheStrategy
        Get
            Return _DependencyKeysConfig
        End Get
        Set(value As CacheStrategy)
            _DependencyKeysConfig = value
        End Set
    End Property


    <Required(True)> _
    <ExtendedCategory("SystemStrategies", "GlobalDependency")> _
    Public Property GlobalDependencyKey As String
        Get
            Return _GlobalDependencyKey
        End Get
        Set(value As String)
            _GlobalDependencyKey = value
        End Set
    End Property


    <ExtendedCategory("SystemStrategies", "GlobalDependency")> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
        <LabelMode(DotNetNuke.UI.WebControls.LabelMode.None)> _
    Public Property GlobalDependencyConfig As CacheStrategy
        Get
            Return _GlobalDependencyConfig
        End Get
        Set(value As CacheStrategy)
            _GlobalDependencyConfig = value
        End Set
    End Property

    <Required(True)> _
     <ExtendedCategory("SystemStrategies", "Catalog")> _
   Public Property CatalogKey As String
        Get
            Return _CatalogKey
        End Get
        Set(value As String)
            _CatalogKey = value
        End Set
    End Property


    <ExtendedCategory("SystemStrategies", "Catalog")> _
            <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
                <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property CatalogKeyConfig As CacheStrategy
        Get
            Return _CatalogKeyConfig
        End Get
        Set(value As CacheStrategy)
            _CatalogKeyConfig = value
        End Set
    End Property

    <XmlIgnore()> _
     <ExtendedCategory("SystemStrategies", "Catalog")> _
     <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public ReadOnly Property CatalogKeys As String
        Get
            ' Reads the live keys from DistributedCachingProviderBase.ClusterCatalog, not from
            ' this instance. It copies them before sorting, so the catalog itself is not
            ' reordered. The result is display only: it is XmlIgnore and has no setter.
            Dim keysList As List(Of String) = New List(Of String)(DistributedCachingProviderBase.ClusterCatalog.Keys)
            keysList.Sort()
            Return CacheStrategy.FormatKeys(keysList.ToArray())
        End Get
    End Property


    <ExtendedCategory("SystemStrategies", "Broadcast")> _
     <Required(True)> _
    Public Property BroadcastKey As String
        Get
            Return _BroadCastKey
        End Get
        Set(value As String)
            _BroadCastKey = value
        End Set
    End Property

    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
     <ExtendedCategory("SystemStrategies", "Broadcast")> _
       <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property BroadCastStrategy As CacheStrategy
        Get
            Return _BroadCastStrategy
        End Get
        Set(value As CacheStrategy)
            _BroadCastStrategy = value
        End Set
    End Property

    <ExtendedCategory("SystemStrategies", "BundleSettings")> _
    Public Property BundlePrefix As String
        Get
            Return _BundlePrefix
        End Get
        Set(value As String)
            _BundlePrefix = value
        End Set
    End Property

    <ExtendedCategory("SystemStrategies", "BundleSettings")> _
    <Editor(GetType(PropertyEditorEditControl), GetType(DotNetNuke.UI.WebControls.EditControl))> _
        <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property BundleStrategy As CacheStrategy
        Get
            Return _BundleStrategy
        End Get
        Set(value As CacheStrategy)
            _BundleStrategy = value
        End Set
    End Property

    <ExtendedCategory("SystemStrategies", "BundleSettings")> _
    <Required(True)> _
    Public Property TagsCatalogKey As String
        Get
            Return _TagsCatalogKey
        End Get
        Set(value As String)
            _TagsCatalogKey = value
        End Set
    End Property


    <ExtendedCategory("SystemStrategies", "BundleSettings")> _
    <LabelMode(DotNetNuke.UI.WebControls.LabelMode.Top)> _
    Public Property TagsCatalogKeyConfig As CacheStrategy
        Get
            Return _TagsCatalogKeyConfig
        End Get
        Set(value As CacheStrategy)
            _TagsCatalogKeyConfig = value
        End Set
    End Property

    Private _DefaultJob As CacheJob

    Private _DependencyKeysJob As CacheJob

    Private _GlobalDependencyJob As CacheJob

    Private _CatalogJob As CacheJob

    Private _TagsCatalogJob As CacheJob

    Private _BundleJob As CacheJob

    Private _BroadcastJob As CacheJob

    Private _DependencyKeysPutJob As CachePutJob

    <XmlIgnore()> _
            <Browsable(False)> _
    Public ReadOnly Property XmlSerializableTests As SerializableDictionary(Of String, Boolean)
        Get
            ' Created on first read, so callers never get Nothing. The dictionary is XmlIgnore and
            ' is not saved with the settings.
            If _XmlSerializableTests Is Nothing Then
                _XmlSerializableTests = New SerializableDictionary(Of String, Boolean)
            End If
            Return _XmlSerializableTests
        End Get
    End Property
    Private _XmlSerializableTests As SerializableDictionary(Of String, Boolean)


    ''' <summary>
    ''' Memo of key to job. It is seeded from GetAllJobs(False) and grows with every key that
    ''' GetKeyJob resolves, including keys that fell back to the default strategy.
    ''' </summary>
    Private _TempKeyJobs As Dictionary(Of String, CacheJob)

    ''' <summary>
    ''' GetKeyJob never runs regex matching for this exact key, so it always resolves through the
    ''' exact map or the default strategy.
    ''' </summary>
    Private Const glbVarRegexCacheKey As String = "VCPRegexs"

    ''' <summary>
    ''' Maps a literal key prefix to the variable strategies sharing that prefix. It is filled by
    ''' the VariablePatterns property.
    ''' </summary>
    Private _VariablePatterns As RadixTree(Of Char, String, IList(Of VariableStrategy(Of CacheJob)))

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Returns a new job on each call, with an empty key, because a group job covers many keys.
    ''' </summary>
    Public Function GetGroupJob(ByVal objGroup As CacheGroupInfo) As CacheJob
        Return New CacheJob(StrategyType.Group, objGroup, "")
    End Function

    Public Function GetGroupJobs() As List(Of CacheJob)
        Dim result As New List(Of CacheJob)
        For Each objGroup As CacheGroupInfo In Me.GroupStrategies
            If objGroup.Enabled Then
                result.Add(Me.GetGroupJob(objGroup))
            End If
        Next
        Return result

    End Function

    ''' <summary>
    ''' The fixed order (system jobs, then groups, then individual keys) is what gives GetAllJobs
    ''' its overwrite rule. Disabled individual strategies are skipped, and each kept one is keyed
    ''' by its dictionary key.
    ''' </summary>
    Public Function GetDefaultJobs() As List(Of CacheJob)
        Dim result As New List(Of CacheJob)(4 + Me._IndividualStrategies.Count + Me._GroupStrategies.Where(Function(objStrat) objStrat.Enabled).Count)
        result.Add(Me.DefaultJob)
        result.Add(Me.GlobalDependencyJob)
        result.Add(Me.CatalogJob)
        result.Add(Me.TagsCatalogJob)
        result.Add(Me.DependencyKeysJob)
        result.Add(Me.BundleJob)
        result.Add(Me.BroadcastJob)
        If Not _DisableGroupStrategies Then
            result.AddRange(Me.GetGroupJobs)
        End If
        If Not _DisableIndividualStrategies Then
            For Each keyPair As KeyValuePair(Of String, CacheStrategy) In Me.IndividualStrategies
                If keyPair.Value.Enabled Then
                    result.Add(New CacheJob(StrategyType.Key, keyPair.Value, keyPair.Key))
                End If
            Next
        End If
        Return result
    End Function


    ''' <summary>
    ''' Flattens the jobs into a key-to-job map. Every job goes in through the indexer, so a
    ''' later job with the same key wins: groups overwrite system entries and earlier groups, and
    ''' individual strategies, which come after groups, overwrite group keys. Jobs of any other
    ''' StrategyType are left out.
    ''' </summary>
    Public Function GetAllJobs(ByVal keyLessGroupJobs As Boolean) As Dictionary(Of String, CacheJob)
        Dim colResults As List(Of CacheJob) = Me.GetDefaultJobs

        ' The capacity is only an initial size taken from two counts; the dictionary grows as
        ' needed.
        Dim result As Dictionary(Of String, CacheJob) = New Dictionary(Of String, CacheJob)(colResults.Count + Me.NbKeysConfigured)

        For Each objJob As CacheJob In colResults
            Select Case objJob.StrategyType
                Case StrategyType.Default, StrategyType.Key
                    result(objJob.Key) = objJob
                Case StrategyType.Group
                    For Each groupKey As String In DirectCast(objJob.Strategy, CacheGroupInfo).Keys
                        ' With True, every key of a group maps to the same group job instance.
                        ' With False, each key gets its own CacheJob built from the group job and
                        ' that key. TempKeyJobs uses False.
                        If keyLessGroupJobs Then
                            result(groupKey) = objJob
                        Else
                            result(groupKey) = New CacheJob(groupKey, objJob)
                        End If
                    Next
            End Select
        Next

        Return result
    End Function


    <XmlIgnore()> _
    <Browsable(False)> _
    Private ReadOnly Property TempKeyJobs As Dictionary(Of String, CacheJob)
        Get
            ' Built once from a fresh GetAllJobs(False) result. Edits made later to strategies or
            ' Disable flags do not reach GetKeyJob, because nothing here resets the field.
            If _TempKeyJobs Is Nothing Then
                _TempKeyJobs = New Dictionary(Of String, CacheJob)(Me.GetAllJobs(False))
            End If
            Return _TempKeyJobs
        End Get
    End Property


    ''' <summary>
    ''' Resolution order is exact map entry, then the first variable pattern whose regex matches,
    ''' then the default strategy. Example: "Tab12" is not in the map, the tree returns the list for
    ''' prefix "Tab", and the first regex in that list that matches wins. Lookup and store take the
    ''' lock separately, so two threads missing the same key both resolve it and the last write is
    ''' kept.
    ''' </summary>
    Public Function GetKeyJob(ByVal key As String) As CacheJob
        Dim result As CacheJob = Nothing
        Dim found As Boolean
        SyncLock TempKeyJobs
            found = _TempKeyJobs.TryGetValue(key, result)
        End SyncLock
        If Not found Then
            Dim match As Boolean
            If _EnableVariableKeys AndAlso key <> glbVarRegexCacheKey Then
                Dim refinedKey As Boolean
                ' Search looks up candidate lists by key prefix. Candidates are tried in the order
                ' VariablePatterns added them, and Nothing means no prefix fits.
                Dim keyRegexs As IList(Of VariableStrategy(Of CacheJob)) = Me.VariablePatterns.Search(key, refinedKey)
                If keyRegexs IsNot Nothing Then
                    For Each objRegexP As VariableStrategy(Of CacheJob) In keyRegexs
                        If objRegexP.Regex.IsMatch(key) Then
                            ' The new job carries the concrete key together with the matched
                            ' group's strategy, so the key gets a job of its own.
                            result = New CacheJob(key, objRegexP.Strategy)
                            match = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not match Then
                ' With an Undefined distribution type, the key gets its own cloned strategy
                ' instead of the shared default instance. Otherwise every defaulted key shares
                ' DefaultJob.Strategy.
                If Me.DefaultJob.Strategy.DistributionType = CacheDistributionType.Undefined Then
                    result = New CacheJob(StrategyType.Default, Pelviza.Services.ReflectionHelper.CloneObject(Me.DefaultJob.Strategy), key)
                Else
                    result = New CacheJob(StrategyType.Default, Me.DefaultJob.Strategy, key)
                End If

            End If
            ' The field is already non-null here because reading TempKeyJobs at the start of
            ' this method created it. The write takes the same lock as the TryGetValue above.
            SyncLock _TempKeyJobs
                _TempKeyJobs(key) = result
            End SyncLock
        End If
        Return result
    End Function


    ''' <summary>
    ''' Builds a job for the prefixed dependency key from the DependencyKeysJob template. Only
    ''' objJob.Key is used.
    ''' </summary>
    Public Function GetDependencyJob(ByVal objJob As CacheJob) As CacheJob
        Dim depKey As String = GetDepKeyFromKey(objJob.Key)
        Return New CacheJob(depKey, Me.DependencyKeysJob)
    End Function

    ''' <summary>
    ''' The put counterpart of GetDependencyJob: the same prefixed key, built from
    ''' DependencyKeysPutJob.
    ''' </summary>
    Public Function GetDependencyPutJob(ByVal objJob As CacheJob) As CachePutJob
        Dim depKey As String = GetDepKeyFromKey(objJob.Key)
        Return New CachePutJob(depKey, Me.DependencyKeysPutJob)
    End Function

    ''' <summary>
    ''' Strips the prefix by length without checking that it is present, then resolves through
    ''' GetKeyJob, so the result is memoized. A depKey shorter than the prefix makes Substring throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function GetJobFromDependency(ByVal depKey As String) As CacheJob
        Dim key As String = GetKeyFromDepKey(depKey)
        Return Me.GetKeyJob(key)
    End Function

    ''' <summary>
    ''' Pairs an already resolved key job with the wrapped value to store. No strategy lookup
    ''' happens here.
    ''' </summary>
    Public Function GetPutJob(ByVal keyJob As CacheJob, ByVal value As WrappedCacheObject) As CachePutJob
        Return New CachePutJob(keyJob, value)
    End Function

    ''' <summary>
    ''' Jobs whose strategies return the same tags share one bundle key. Example: tags "A" give
    ''' "VBundle-A".
    ''' </summary>
    Public Function GetBundleJob(ByVal objJob As CacheJob) As CacheJob
        Return New CacheJob(Me._BundlePrefix & objJob.Strategy.GetTags, Me.BundleJob)
    End Function


    Private Function GetDepKeyFromKey(ByVal key As String) As String
        Return Me._DependencyKeysPrefix & key
    End Function

    Private Function GetKeyFromDepKey(ByVal depKey As String) As String
        Return depKey.Substring(Me._DependencyKeysPrefix.Length)
    End Function

    Private ReadOnly Property VariablePatterns As RadixTree(Of Char, String, IList(Of VariableStrategy(Of CacheJob)))
        Get
            If _VariablePatterns Is Nothing Then
                ' Reads the saved settings held by DistributedCachingProviderBase, so patterns
                ' from this instance's own GroupStrategies take effect only if it is that
                ' instance.
                Dim patterns As New RadixTree(Of Char, String, IList(Of VariableStrategy(Of CacheJob)))(7)
                ' The patterns come from the settings held by DistributedCachingProviderBase,
                ' not from Me. GetGroupJobs ignores DisableGroupStrategies, so variable
                ' patterns still apply when group strategies are disabled. The tree is built
                ' only while the field is Nothing, and this property never rebuilds it. It is
                ' filled before it is set, so no thread searches a partial tree.
                For Each objJob As CacheJob In DistributedCachingProviderBase.Settings.CloudSettings.GetGroupJobs()
                    For Each objMapping As RegexMapping In DirectCast(objJob.Strategy, CacheGroupInfo).VariableKeys
                        Try
                            ' A mapping that fails to build is logged and skipped, and the
                            ' remaining mappings and groups are still added.
                            Dim objVarStrategy As New VariableStrategy(Of CacheJob)(objMapping, objJob)
                            Dim prefix As String = objVarStrategy.Prefix
                            ' Mappings that share a prefix share one list, in insertion order, and
                            ' that order decides which regex GetKeyJob tries first.
                            Dim prefixStrategies As IList(Of VariableStrategy(Of CacheJob)) = patterns.Find(prefix)
                            If prefixStrategies Is Nothing Then
                                prefixStrategies = New List(Of VariableStrategy(Of CacheJob))
                                patterns.[Set](prefix, prefixStrategies)
                            End If
                            prefixStrategies.Add(objVarStrategy)
                        Catch ex As Exception
                            AsyncLogger.Instance().AddException(ex)
                        End Try
                    Next
                Next
                _VariablePatterns = patterns
            End If
            Return _VariablePatterns
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Referenced by the KeyEditor attribute on IndividualStrategies. It gives the key text box a
    ''' width of 400 and returns a new list on each call.
    ''' </summary>
    Public Class IndividualStrategiesKeyAttributes
        Implements IAttributesProvider
        Public Function GetAttributes() As IEnumerable(Of System.Attribute) Implements IAttributesProvider.GetAttributes
            Dim result As New List(Of System.Attribute)
            result.Add(New WidthAttribute(400))
            Return result
        End Function
    End Class

End Class
