' Defines the client side of a distributed cache: an abstract provider base plus the serializable
' settings that describe providers, clusters and hosts for an attribute-driven property editor.
' The base provider keeps a lazily loaded tag catalogue stored in the distributed cache, a locked
' map of per-key version objects, and a queue of errors that is emptied each time it is read.
' CachingClientSettings builds name-keyed dictionaries of enabled providers and usable clusters. A
' cluster finds its provider info by name in that dictionary, creates the provider through the
' info's TypeName, and binds itself to the new instance. Failures reach ProcessException, which
' can call DisableTemporary: it stops the provider, marks it InternalError, and after the
' cluster's RecoverDuration a one-shot timer clears the disabled flag and sets the status to
' Stopped.
Imports System.Web.Caching
Imports Pelviza.Services
Imports Pelviza.DNN.Caching.Client
Imports Pelviza.DNN.ComponentModel
Imports Pelviza.ComponentModel
Imports System.Threading
Imports Pelviza.DNN.UI.Attributes
Imports System.ComponentModel
Imports System.Text
Imports Pelviza.DNN.Services
Imports Pelviza.DNN.Diagnostics
Imports Pelviza.DNN.UI.WebControls
Imports Pelviza.DNN.Security.Trial
Imports System.Xml.Serialization
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.UI.WebControls
Imports System.Globalization
Imports Pelviza.DNN.UI.WebControls.EditControls
Imports DotNetNuke.Services.Localization
Imports Pelviza.Collections

Namespace Client


    ''' <summary>
    ''' Base for concrete cache clients. Subclasses supply the data and region operations; this
    ''' class supplies tag lookup, item versions, error collection and the temporary-disable cycle,
    ''' and Dispose(True) calls Stop.
    ''' </summary>
    Public MustInherit Class CachingClientProvider

        Implements IDisposable

        ''' <summary>
        ''' Pairs of status text and exception text. AddError appends to this list, and reading
        ''' LastErrors empties it; both lock the list itself.
        ''' </summary>
        Private _LastErrors As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' Starts as Stopped and changes only through SetCurrentStatus.
        ''' </summary>
        Private _CurrentStatus As DistributedCachingStatus = DistributedCachingStatus.Stopped
        ''' <summary>
        ''' Set by Stop. Within this class, only the re-enable timer callback sets it back to False.
        ''' </summary>
        Private _Disabled As Boolean
        ''' <summary>
        ''' One-shot timer created by DisableTemporary. Stop disposes it, and so does the callback
        ''' it fires.
        ''' </summary>
        Private _EnableTimer As Timer
        Private _ProviderSettings As CachingClientProviderInfo
        Private _ClusterSettings As CachingClusterSettings

        ''' <summary>
        ''' Version object per cache key. Reads, writes and removals lock the dictionary itself.
        ''' </summary>
        Private _ItemVersions As New Dictionary(Of String, Object)

#Region "Tags manipulation"

        ''' <summary>
        ''' One instance shared by every provider, returned only to a nested read on the thread
        ''' that is fetching the catalogue.
        ''' </summary>
        Private Shared _EmptyTagsCatalog As New SerializableDictionary(Of String, List(Of String))

        ''' <summary>
        ''' Local reference to the catalogue that maps each tag to its cache keys. Nothing means the
        ''' next TagsCatalog read fetches it again from the distributed cache.
        ''' </summary>
        Private _TagsCatalog As SerializableDictionary(Of String, List(Of String))

        ''' <summary>
        ''' Registered as the removal callback when the catalogue is first inserted. When the
        ''' distributed cache drops that entry, clearing the field forces a reload on the next read.
        ''' </summary>
        Private Sub CatalogRemovedHandler(ByVal key As String, ByVal value As Object, ByVal reason As CacheItemRemovedReason)
            Me._TagsCatalog = Nothing
        End Sub

        ''' <summary>
        ''' Set to True by AddTag whenever it adds a new key to a tag's list.
        ''' </summary>
        Friend UpdateTagsCatalog As Boolean

        Private _RetrievingTagsCatalog As Boolean
        Private ReadOnly _TagsCatalogLock As New Object

        ''' <summary>
        ''' Loads the catalogue lazily with a double-checked lock. It first reads the entry under
        ''' TagsCatalogKey; if there is none, it inserts an empty catalogue with no absolute or
        ''' sliding expiration, High priority and CatalogRemovedHandler. Once the field is set,
        ''' reads skip the lock entirely.
        ''' </summary>
        Friend ReadOnly Property TagsCatalog As SerializableDictionary(Of String, List(Of String))
            Get
                If Me._TagsCatalog Is Nothing Then
                    ' Another thread waits here while one thread fetches the catalogue.
                    SyncLock Me._TagsCatalogLock
                        ' While the catalogue is being fetched or first inserted, a nested read of
                        ' TagsCatalog on that thread gets the shared empty catalogue instead of
                        ' starting a second fetch and recursing.
                        If Me._RetrievingTagsCatalog Then
                            Return _EmptyTagsCatalog
                        End If

                        ' Checked again inside the lock, because a thread that waited here may
                        ' find the catalogue already loaded by the thread that held the lock.
                        If Me._TagsCatalog Is Nothing Then
                            Me._RetrievingTagsCatalog = True
                            Try
                                ' CType throws if the stored entry is not a SerializableDictionary
                                ' of this shape. An exception from here still reaches the Finally
                                ' that clears the guard flag.
                                Me._TagsCatalog = CType(DistributedCachingProviderBase.Instance().GetItem(DistributedCachingProviderBase.Settings.CloudSettings.TagsCatalogKey), SerializableDictionary(Of String, List(Of String)))
                                ' When no catalogue exists yet, this provider creates an empty one
                                ' and publishes it so that later reads find it.
                                If Me._TagsCatalog Is Nothing Then
                                    Me._TagsCatalog = New SerializableDictionary(Of String, List(Of String))
                                    DistributedCachingProviderBase.Instance().Insert(DistributedCachingProviderBase.Settings.CloudSettings.TagsCatalogKey, _
                                                                                     Me._TagsCatalog, Nothing, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.High, AddressOf CatalogRemovedHandler, False)
                                End If
                            Finally
                                ' Cleared even when the fetch or the insert throws.
                                Me._RetrievingTagsCatalog = False
                            End Try
                        End If
                    End SyncLock
                End If

                Return Me._TagsCatalog
            End Get

        End Property

        ''' <summary>
        ''' Records that a cache key belongs to a tag. For example, with "news" mapped to ["a"],
        ''' AddTag("b", "news") makes the list ["a","b"] and raises UpdateTagsCatalog, while
        ''' AddTag("a", "news") changes nothing.
        ''' </summary>
        Friend Sub AddTag(ByVal key As String, ByVal tag As String)
            Dim listKeys As List(Of String) = Nothing
            ' An unseen tag gets a new empty list. Since that list cannot already hold the key, it
            ' is always stored below.
            If Not Me.TagsCatalog.TryGetValue(tag, listKeys) Then
                listKeys = New List(Of String)
            End If
            If Not listKeys.Contains(key) Then
                listKeys.Add(key)
                Me.TagsCatalog(tag) = listKeys
                Me.UpdateTagsCatalog = True
            End If
        End Sub

        ''' <summary>
        ''' Overwrites any earlier version for the key. Version objects are opaque here and only
        ''' stored and returned.
        ''' </summary>
        Protected Sub SetItemVersion(ByVal key As String, ByVal version As Object)
            SyncLock Me._ItemVersions
                Me._ItemVersions(key) = version
            End SyncLock

        End Sub

        ''' <summary>
        ''' Returns Nothing for a key with no recorded version, because TryGetValue leaves aVersion
        ''' unset.
        ''' </summary>
        Protected Function GetItemVersion(ByVal key As String) As Object
            Dim aVersion As Object = Nothing
            SyncLock Me._ItemVersions
                Me._ItemVersions.TryGetValue(key, aVersion)
            End SyncLock
            Return aVersion
        End Function

        ''' <summary>
        ''' Removing a key that has no version is a no-op.
        ''' </summary>
        Friend Sub RemoveItemVersion(ByVal key As String)
            SyncLock Me._ItemVersions
                If _ItemVersions.ContainsKey(key) Then
                    Me._ItemVersions.Remove(key)
                End If
            End SyncLock

        End Sub

#End Region

        Public ReadOnly Property CurrentStatus As DistributedCachingStatus
            Get
                Return Me._CurrentStatus
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy of the pending errors and clears the list under the same lock, so each
        ''' error is handed out once. After two AddError calls, the first read returns two pairs and
        ''' the next returns an empty list.
        ''' </summary>
        Public ReadOnly Property LastErrors As List(Of KeyValuePair(Of String, String))
            Get
                SyncLock Me._LastErrors
                    Dim newLastErrors As New List(Of KeyValuePair(Of String, String))(Me._LastErrors)
                    Me._LastErrors.Clear()
                    Return newLastErrors
                End SyncLock
            End Get
        End Property

        Public Property ProviderSettings As CachingClientProviderInfo
            Get
                Return Me._ProviderSettings
            End Get
            Set(value As CachingClientProviderInfo)
                Me._ProviderSettings = value
            End Set
        End Property


        Public Property ClusterSettings As CachingClusterSettings
            Get
                Return Me._ClusterSettings
            End Get
            Set(value As CachingClusterSettings)
                Me._ClusterSettings = value
            End Set
        End Property

        Public ReadOnly Property Disabled As Boolean
            Get
                Return Me._Disabled
            End Get
        End Property

        ''' <summary>
        ''' Locks the same list that LastErrors copies and clears.
        ''' </summary>
        Public Sub AddError(ByVal statusAndMessage As KeyValuePair(Of String, String))
            SyncLock Me._LastErrors
                Me._LastErrors.Add(statusAndMessage)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Marks the provider disabled, disposes any pending re-enable timer and clears the cache
        ''' through CacheHelper. It does not change CurrentStatus.
        ''' </summary>
        Public Overridable Sub [Stop]()
            Me._Disabled = True
            If Me._EnableTimer IsNot Nothing Then
                Me._EnableTimer.Dispose()
            End If
            CacheHelper.ClearCache()
        End Sub

        Friend Sub SetCurrentStatus(ByVal status As DistributedCachingStatus)
            Me._CurrentStatus = status
        End Sub

        ''' <summary>
        ''' Does nothing if the provider is already disabled, so repeated failures during recovery
        ''' do not restart the timer. ClusterSettings must be set first, because the delay comes
        ''' from its RecoverDuration. With the default 10 seconds, a failure at time t is re-enabled
        ''' at t+10 s. A period of -1 ms means the timer fires only once.
        ''' </summary>
        Public Sub DisableTemporary()
            If Not Me._Disabled Then
                Me.[Stop]()
                Me.SetCurrentStatus(DistributedCachingStatus.InternalError)
                ' Stop has already disposed the previous timer, so replacing the field leaves no
                ' live timer behind.
                Me._EnableTimer = New Timer(AddressOf TryReEnableCallBack, Nothing, Me.ClusterSettings.RecoverDuration.Value, TimeSpan.FromMilliseconds(-1))
            End If
        End Sub

        ''' <summary>
        ''' Optionally disables the provider first, then always queues the pair (status,
        ''' ex.ToString()). The exception also goes to AsyncLogger when debug logging is on in the
        ''' global settings. ex must not be Nothing.
        ''' </summary>
        Public Sub ProcessException(ByVal ex As Exception, status As String, ByVal disable As Boolean)
            If disable Then
                Me.DisableTemporary()
            End If

            Me.AddError(New KeyValuePair(Of String, String)(status, ex.ToString()))
            If DistributedCachingProviderBase.Settings.LoggingSettings.EnableDebugLogging Then

                AsyncLogger.Instance.AddException(ex)

            End If


        End Sub

        ''' <summary>
        ''' 0 or 1 flag. Interlocked.Exchange returns the previous value, so a second callback that
        ''' finds 1 leaves at once, and the Finally resets it to 0.
        ''' </summary>
        Private _InTimerCallback As Integer
        Private Sub TryReEnableCallBack(ByVal state As Object)
            If 0 <> Interlocked.Exchange(_InTimerCallback, 1) Then Return
            Try
                ' Acts only if the provider is still disabled. It disposes the timer and reports
                ' Stopped rather than the status held before the failure.
                If Me.Disabled Then
                    Me._Disabled = False
                    If Me._EnableTimer IsNot Nothing Then
                        Me._EnableTimer.Dispose()
                    End If
                    Me.SetCurrentStatus(DistributedCachingStatus.Stopped)
                End If
            Finally
                Interlocked.Exchange(_InTimerCallback, 0)
            End Try


        End Sub

        ''' <summary>
        ''' CachingClientSettings.GetNewItem uses GetNewCluster to get a template cluster, and
        ''' CachingClusterSettings.GetNewItem uses GetNewHostItem to get a new host entry.
        ''' </summary>
        Public MustOverride Function GetNewCluster() As CachingClusterSettings
        Public MustOverride Function GetNewHostItem() As CachingClientHostInfo


#Region "Wrapper Methods"

        ''' <summary>
        ''' Keeps the key and casts the value. A value of Nothing stays Nothing, and a value of any
        ''' other type throws InvalidCastException.
        ''' </summary>
        Protected Function ConvertObjectToWrappedPair(ByVal source As KeyValuePair(Of String, Object)) As KeyValuePair(Of String, WrappedCacheObject)
            Return New KeyValuePair(Of String, WrappedCacheObject)(source.Key, CType(source.Value, WrappedCacheObject))
        End Function

        ''' <summary>
        ''' Collects the union of keys over all tags in the job's strategy, using dictionary keys to
        ''' drop duplicates. With tags "a" and "b", where a maps to [k1,k2] and b to [k2,k3], the
        ''' result is k1, k2, k3. Tags missing from the catalogue add nothing.
        ''' </summary>
        Protected Function GetTagKeys(ByVal objCacheJob As CacheJob) As IEnumerable(Of String)
            Dim returnDic As New Dictionary(Of String, Boolean)
            Dim listKeys As List(Of String) = Nothing
            For Each tag As String In objCacheJob.Strategy.GetTagsList
                If Me.TagsCatalog.TryGetValue(tag, listKeys) Then
                    For Each key As String In listKeys
                        returnDic(key) = True
                    Next
                End If
            Next
            Return returnDic.Keys

        End Function

#End Region

#Region "Abstract Data Access Methods"

        ''' <summary>
        ''' Data operations that each concrete provider implements. GetTagKeys and
        ''' ConvertObjectToWrappedPair are available to help with tag-based and multi-item jobs.
        ''' </summary>
        Public MustOverride Function [Get](ByVal objCacheJob As CacheJob) As WrappedCacheObject

        Public MustOverride Function [Put](ByVal objCacheJob As CachePutJob) As Boolean

        Public MustOverride Sub Remove(ByVal objJob As CacheJob)

        Public MustOverride Function MultipleGet(ByVal objCacheJob As CacheJob) As IEnumerable(Of KeyValuePair(Of String, Pelviza.Services.WrappedCacheObject))

#Region "Infrastructure Jobs"

        ''' <summary>
        ''' Registers a removal callback for the job's item. The Boolean result is defined by each
        ''' provider.
        ''' </summary>
        Public MustOverride Function [AddCallBack](ByVal objCacheJob As CacheJob, ByVal itemRemovedCallback As CacheItemRemovedCallback) As Boolean

        Public MustOverride Sub ResetTimeOut(ByVal objCacheJob As CachePutJob)

        'Advanced Features not supported by all providers

        Public MustOverride Sub CreateRegion(ByVal objCacheJob As CacheJob)

        Public MustOverride Sub ClearRegion(ByVal objCacheJob As CacheJob)

        Public MustOverride Sub DeleteRegion(ByVal objCacheJob As CacheJob)


#End Region

#End Region

#Region "DisposeSignature"

        ''' <summary>
        ''' Records that Dispose has run, so Stop is not repeated on later calls.
        ''' </summary>
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Stop runs only on the first call, and only when disposing is True. The flag is set
            ' either way, so Dispose(True) after Dispose(False) does not stop the provider.
            If Not Me.disposedValue Then
                If disposing Then
                    Me.Stop()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Serializable description of one provider type, edited through the attribute-driven property
    ''' editor. Its TypeName is used to create the provider instance, and its Name is the provider's
    ''' key in AvailableProviders.
    ''' </summary>
    <Serializable()> _
    <System.ComponentModel.DefaultProperty("Name")> _
    Public Class CachingClientProviderInfo
        Implements IEnabled

        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Key in CachingClientSettings.AvailableProviders. If two enabled providers share a name,
        ''' the later one in ClientProviders replaces the earlier.
        ''' </summary>
        Private _Name As String = ""
        <Category("")> _
        <MainCategory()> _
        <Required(True)> _
        Public Property Name As String
            Get
                Return Me._Name
            End Get
            Set(value As String)
                Me._Name = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True. Providers with False are left out of AvailableProviders and therefore
        ''' cannot be bound to a cluster.
        ''' </summary>
        Private _Enabled As Boolean = True
        Public Property Enabled As Boolean Implements IEnabled.Enabled
            Get
                Return Me._Enabled
            End Get
            Set(value As Boolean)
                Me._Enabled = value
            End Set
        End Property


        Private _Decription As String = ""
        <Category("")> _
        <Editor(GetType(CustomTextEditControl), GetType(EditControl))> _
            <LineCount(2)> _
            <Width(500)> _
            <Required(True)> _
        Public Property Decription As String
            Get
                Return Me._Decription
            End Get
            Set(value As String)
                Me._Decription = value
            End Set
        End Property

        ''' <summary>
        ''' Type name passed to ReflectionHelper by GetClientProvider. It has no default.
        ''' </summary>
        Private _TypeName As String
        <Category("")> _
        <Editor(GetType(CustomTextEditControl), GetType(EditControl))> _
            <Required(True)> _
            <LineCount(2)> _
            <Width(500)> _
        Public Property TypeName As String
            Get
                Return Me._TypeName
            End Get
            Set(value As String)
                Me._TypeName = value
            End Set
        End Property

        ''' <summary>
        ''' Feature flags describing the provider type. Each is a plain stored Boolean that defaults
        ''' to False.
        ''' </summary>
        Private _SupportsNotifications As Boolean

        <Category("Features")> _
            Public Property SupportsNotifications As Boolean
            Get
                Return Me._SupportsNotifications
            End Get
            Set(value As Boolean)
                Me._SupportsNotifications = value
            End Set
        End Property

        Private _SupportsRegions As Boolean

        <Category("Features")> _
        Public Property SupportsRegions As Boolean
            Get
                Return Me._SupportsRegions
            End Get
            Set(value As Boolean)
                Me._SupportsRegions = value
            End Set
        End Property

        Private _SupportsSlidingExpiration As Boolean

        <Category("Features")> _
        Public Property SupportsSlidingExpiration As Boolean
            Get
                Return Me._SupportsSlidingExpiration
            End Get
            Set(value As Boolean)
                Me._SupportsSlidingExpiration = value
            End Set
        End Property

        Private _SupportsTimeOutResets As Boolean

        <Category("Features")> _
        Public Property SupportsTimeOutResets As Boolean
            Get
                Return Me._SupportsTimeOutResets
            End Get
            Set(value As Boolean)
                Me._SupportsTimeOutResets = value
            End Set
        End Property

        Private _SupportsOptimisticConcurrency As Boolean

        <Category("Features")> _
        Public Property SupportsOptimisticConcurrency As Boolean
            Get
                Return Me._SupportsOptimisticConcurrency
            End Get
            Set(value As Boolean)
                Me._SupportsOptimisticConcurrency = value
            End Set
        End Property

        Private _SupportsPessimisticConcurrency As Boolean

        <Category("Features")> _
        Public Property SupportsPessimisticConcurrency As Boolean
            Get
                Return Me._SupportsPessimisticConcurrency
            End Get
            Set(value As Boolean)
                Me._SupportsPessimisticConcurrency = value
            End Set
        End Property

        Private _SupportsTags As Boolean
        <Category("Features")> _
        Public Property SupportsTags As Boolean
            Get
                Return Me._SupportsTags
            End Get
            Set(value As Boolean)
                Me._SupportsTags = value
            End Set
        End Property


        ''' <summary>
        ''' Instantiates the provider named by TypeName and attaches this info as its
        ''' ProviderSettings. ClusterSettings is left unset; CachingClusterSettings.ClientProvider
        ''' assigns it.
        ''' </summary>
        Public Function GetClientProvider() As CachingClientProvider
            Dim returnValue As CachingClientProvider = ReflectionHelper.CreateObject(Of CachingClientProvider)(Me._TypeName)
            returnValue.ProviderSettings = Me
            Return returnValue
        End Function

    End Class

    ''' <summary>
    ''' Root of the client configuration: the serialized provider and cluster lists, plus derived
    ''' dictionaries that are not serialized. Each dictionary is built on first read and never
    ''' rebuilt, so later edits to ClientProviders or Clusters do not reach an instance that has
    ''' already built them.
    ''' </summary>
    <Serializable()> _
    Public Class CachingClientSettings
        Implements ITypedContainer

        Public Sub New()


        End Sub

        Private _ClientProviders As New List(Of CachingClientProviderInfo)

        <Editor(GetType(ListEditControl), GetType(EditControl))> _
        <TrialLimited(TrialPropertyMode.NoAdd Or TrialPropertyMode.NoDelete)> _
        <ExtendedCategory("Providers")> _
        Public Property ClientProviders As List(Of CachingClientProviderInfo)
            Get
                Return Me._ClientProviders
            End Get
            Set(value As List(Of CachingClientProviderInfo))
                Me._ClientProviders = value
            End Set
        End Property

        Private _Clusters As New SerializableList(Of CachingClusterSettings)
        <ExtendedCategory("Clusters")> _
        Public Property Clusters As SerializableList(Of CachingClusterSettings)
            Get
                Return Me._Clusters
            End Get
            Set(value As SerializableList(Of CachingClusterSettings))
                Me._Clusters = value
            End Set
        End Property

        ''' <summary>
        ''' Provider chosen in the editor before a cluster is added. GetNewItem reads it, and
        ''' XmlIgnore keeps it out of the stored settings.
        ''' </summary>
        Private _NewClusterProviderName As String = ""

        <Selector(GetType(CachingProviderSelectorControl), "Name", "Name", False, False, "", "", False, False)> _
        <Editor(GetType(SelectorEditControl), GetType(EditControl))> _
        <XmlIgnore()> _
        <ExtendedCategory("Clusters")> _
        Public Property NewClusterProviderName As String
            Get
                Return Me._NewClusterProviderName
            End Get
            Set(value As String)
                Me._NewClusterProviderName = value
            End Set
        End Property

        Private _AvailableProviders As SerializableDictionary(Of String, CachingClientProviderInfo)

        <XmlIgnore()> _
        <Browsable(False)> _
        Public ReadOnly Property AvailableProviders As SerializableDictionary(Of String, CachingClientProviderInfo)
            Get
                ' Builds into a temporary dictionary and publishes it only when complete. Readers
                ' outside the lock therefore see either Nothing or a full dictionary. For example,
                ' providers A (enabled) and B (disabled) produce a dictionary holding only A.
                If Me._AvailableProviders Is Nothing Then
                    SyncLock Me.avProvidersLock
                        If Me._AvailableProviders Is Nothing Then
                            Dim tmpresult As New SerializableDictionary(Of String, CachingClientProviderInfo)
                            For Each objProvider As CachingClientProviderInfo In Me.ClientProviders
                                If objProvider.Enabled Then
                                    tmpresult(objProvider.Name) = objProvider
                                End If
                            Next
                            Me._AvailableProviders = tmpresult
                        End If
                    End SyncLock
                End If
                Return Me._AvailableProviders
            End Get
        End Property


        Private _AvailableClusters As SerializableDictionary(Of String, CachingClusterSettings)

        <XmlIgnore()> _
        <Browsable(False)> _
        Public ReadOnly Property AvailableClusters As SerializableDictionary(Of String, CachingClusterSettings)
            Get
                ' Keeps clusters that are enabled and have at least one host, keyed by
                ' ClusterName. An enabled cluster with an empty Hosts list is excluded.
                If Me._AvailableClusters Is Nothing Then
                    SyncLock Me.avClustersLock
                        If Me._AvailableClusters Is Nothing Then
                            Dim tmpresult As New SerializableDictionary(Of String, CachingClusterSettings)
                            For Each objCluster As CachingClusterSettings In Me._Clusters
                                If objCluster.Enabled Then
                                    If objCluster.Hosts.Count > 0 Then
                                        tmpresult(objCluster.ClusterName) = objCluster
                                    End If
                                End If
                            Next
                            Me._AvailableClusters = tmpresult
                        End If
                    End SyncLock
                End If
                Return Me._AvailableClusters
            End Get
        End Property

        Private ReadOnly avProvidersLock As New Object
        Private ReadOnly avClustersLock As New Object

        ''' <summary>
        ''' Supports only the "Clusters" collection; any other name returns Nothing. The lookup
        ''' throws KeyNotFoundException when NewClusterProviderName is not an enabled provider. A
        ''' provider instance is created just to produce the template cluster, which is then stamped
        ''' with that provider's name.
        ''' </summary>
        Public Function GetNewItem(ByVal collectionPropertyName As String) As Object Implements ITypedContainer.GetNewItem
            Select Case collectionPropertyName
                Case "Clusters"
                    Dim objCluster As CachingClusterSettings = Me.AvailableProviders(Me._NewClusterProviderName).GetClientProvider.GetNewCluster
                    objCluster.ProviderName = Me._NewClusterProviderName
                    Return objCluster
            End Select
            Return Nothing
        End Function


    End Class

    ''' <summary>
    ''' One cluster: its name, connection timings, host list and a lazily created provider instance.
    ''' The provider instance is neither XML- nor binary-serialized.
    ''' </summary>
    <Serializable()>
   <System.ComponentModel.DefaultProperty("ClusterName")> _
    Public Class CachingClusterSettings
        Implements IEnabled, ITypedContainer


        Public Sub New()

        End Sub

        Private _ClusterName As String = ""

        <MainCategory()> _
        <Required(True)> _
        Public Property ClusterName As String
            Get
                Return Me._ClusterName
            End Get
            Set(value As String)
                Me._ClusterName = value
            End Set
        End Property

        ''' <summary>
        ''' Uses the provider's status name as a resource key in the module's shared resource file.
        ''' Reading this property creates the provider if it does not exist yet.
        ''' </summary>
        <XmlIgnore()> _
        <MainCategory()> _
        Public ReadOnly Property CurrentStatus As String
            Get

                Dim status As String = Me.ClientProvider.CurrentStatus.ToString()
                Return Localization.GetString(status, NukeHelper.GetModuleSharedResourceFile(DistributedCachingBusinessController.ModuleDefId))
            End Get
            
        End Property

        Private _Enabled As Boolean = True
        Public Property Enabled As Boolean Implements IEnabled.Enabled
            Get
                Return Me._Enabled
            End Get
            Set(value As Boolean)
                Me._Enabled = value
            End Set
        End Property


        ''' <summary>
        ''' Reading this empties the provider's error list, so a second read with no new failures
        ''' returns the fixed message. Each pending pair becomes one FormatError line.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property LastErrors As String
            Get
                Dim errors As List(Of KeyValuePair(Of String, String)) = Me.ClientProvider.LastErrors
                If errors.Count > 0 Then
                    Dim sb As New StringBuilder()
                    For Each objError As KeyValuePair(Of String, String) In errors
                        sb.Append(Me.FormatError(objError))
                    Next
                    Return sb.ToString
                End If
                Return "No DistributedCaching Error to report"
            End Get
            
        End Property

        ''' <summary>
        ''' Read-only in the editor. CachingClientSettings.GetNewItem sets it, and ClientProvider
        ''' uses it to find the provider info.
        ''' </summary>
        Private _ProviderName As String
        <IsReadOnly(True)> _
        Public Property ProviderName As String
            Get
                Return Me._ProviderName
            End Get
            Set(value As String)
                Me._ProviderName = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults: 20 s polling interval, 5 s client timeout and 10 s recover duration.
        ''' DisableTemporary uses RecoverDuration.Value as the timer delay.
        ''' </summary>
        <ExtendedCategory("Connection")> _
        <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
            <LabelMode(LabelMode.Top)> _
        Public Property PollingInterval As STimeSpan = New STimeSpan(TimeSpan.FromSeconds(20))

        <ExtendedCategory("Connection")> _
            <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
            <LabelMode(LabelMode.Top)> _
        Public Property ClientTimeout As STimeSpan = New STimeSpan(TimeSpan.FromSeconds(5))

        <ExtendedCategory("Connection")> _
       <Editor(GetType(PropertyEditorEditControl), GetType(EditControl))> _
           <LabelMode(LabelMode.Top)> _
       Public Property RecoverDuration As STimeSpan = New STimeSpan(TimeSpan.FromSeconds(10))

        ''' <summary>
        ''' A cluster whose list is empty is left out of AvailableClusters.
        ''' </summary>
        Private _Hosts As New SerializableList(Of CachingClientHostInfo)

       <ExtendedCategory("Hosts")> _
       <CollectionEditor(False, False, True, True, 10)> _
            <Editor(GetType(ListEditControl), GetType(EditControl))> _
            <LabelMode(LabelMode.Top)> _
            <InnerEditor(GetType(PropertyEditorEditControl))> _
        Public Property Hosts As SerializableList(Of CachingClientHostInfo)
            Get
                Return Me._Hosts
            End Get
            Set(value As SerializableList(Of CachingClientHostInfo))
                Me._Hosts = value
            End Set

        End Property

        ''' <summary>
        ''' Supports only "Hosts" and delegates creation of the new host to the bound provider; any
        ''' other name returns Nothing.
        ''' </summary>
        Public Function GetNewItem(ByVal collectionPropertyName As String) As Object Implements ITypedContainer.GetNewItem
            Select Case collectionPropertyName
                Case "Hosts"
                    Return Me.ClientProvider.GetNewHostItem
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Created on first read from the enabled provider named by ProviderName in the global
        ''' client settings, then bound to that provider info and to this cluster. If the name is
        ''' missing or the provider is disabled, it throws ApplicationException.
        ''' </summary>
        <XmlIgnore()> _
        <Browsable(False)>
        Public Overridable ReadOnly Property ClientProvider As CachingClientProvider
            Get
                If Me._ClientProvider Is Nothing Then
                    Dim providerInfo As CachingClientProviderInfo = Nothing
                    If (DistributedCachingProviderBase.Settings.ClientSettings.AvailableProviders.TryGetValue(Me._ProviderName, providerInfo)) Then
                        Me._ClientProvider = providerInfo.GetClientProvider
                        Me._ClientProvider.ProviderSettings = providerInfo
                        ' The provider needs this link because DisableTemporary reads
                        ' RecoverDuration from its ClusterSettings.
                        Me._ClientProvider.ClusterSettings = Me
                    Else
                        Throw New ApplicationException(String.Format("Provider {0} not available for cluster {1}", Me._ProviderName, Me._ClusterName))
                    End If

                End If
                Return Me._ClientProvider
            End Get

        End Property

        ''' <summary>
        ''' Formats one error. For example, ("Get", "Timeout") becomes Error Status: "Get", Message:
        ''' "Timeout", followed by CRLF so that entries stack line by line.
        ''' </summary>
        Private Function FormatError(ByVal errorPair As KeyValuePair(Of String, String)) As String
            Return String.Format("Error Status: ""{0}"", Message: ""{1}""", errorPair.Key, errorPair.Value) & vbCrLf
        End Function

        ''' <summary>
        ''' NonSerialized keeps the live provider out of binary serialization; after
        ''' deserialization, ClientProvider creates it again on demand.
        ''' </summary>
        <NonSerialized()> _
        Private _ClientProvider As CachingClientProvider

      
    End Class

    ''' <summary>
    ''' Host entry that adds a port to the inherited host fields. FriendlyName joins Name and the
    ''' port formatted in the invariant culture; for example, Name "srv" with port 8080 gives "srv
    ''' || 8080".
    ''' </summary>
    <Serializable()>
<System.ComponentModel.DefaultProperty("FriendlyName")> _
    Public Class CachingPortBasedHostInfo
        Inherits CachingClientHostInfo

        Public Sub New()
            MyBase.New()
        End Sub


        <Browsable(False)> _
        Public ReadOnly Property FriendlyName As String
            Get
                Return Me.Name & " || " & Me.CachePort.ToString(CultureInfo.InvariantCulture)
            End Get
        End Property

        Private _CachePort As Integer

        ''' <summary>
        ''' Serialized as the XML element "cachePort" and must be supplied in the editor.
        ''' </summary>
        <SortOrder(1)> _
        <XmlElement("cachePort")> _
         <Required(True)> _
        Public Property CachePort As Integer
            Get
                Return Me._CachePort
            End Get
            Set(value As Integer)
                Me._CachePort = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Lists enabled providers for the selector on NewClusterProviderName. The list is a copy of
    ''' the values of the global AvailableProviders dictionary.
    ''' </summary>
    Public Class CachingProviderSelectorControl
        Inherits SelectorControl(Of CachingClientProviderInfo)

        Public Overrides Function GetEntitiesG() As System.Collections.Generic.IList(Of CachingClientProviderInfo)
            Return New List(Of CachingClientProviderInfo)(DistributedCachingProviderBase.Settings.ClientSettings.AvailableProviders.Values)
        End Function
    End Class

    ''' <summary>
    ''' Lists only clusters that are enabled and have hosts, copied from the global
    ''' AvailableClusters dictionary.
    ''' </summary>
    Public Class ClusterSelectorControl
        Inherits SelectorControl(Of CachingClusterSettings)

        Public Overrides Function GetEntitiesG() As System.Collections.Generic.IList(Of CachingClusterSettings)
            Return New List(Of CachingClusterSettings)(DistributedCachingProviderBase.Settings.ClientSettings.AvailableClusters.Values)
        End Function
    End Class
End Namespace
