Imports System.IO
Imports System.Threading
Imports DotNetNuke.Services.Cache
Imports Pelviza.ComponentModel
Imports Pelviza.DNN.Services.Filtering

''' <summary>The DNN providers, local caching, settings and strategies.</summary>
Public Class CachingCoreTests

    ''' <summary>
    ''' Applies default settings, which the local-caching test shows keep every item in the local
    ''' cache. The flag turns on the global dependency. Deleting the PersistentCache folder beside
    ''' the binaries means the purge counts asserted later start from this test's own items.
    ''' </summary>
    Private Shared Sub LocalOnly(Optional globalDependency As Boolean = False)
        Dim s As New DistributedCachingProviderSettings
        s.LocalCacheSettings.EnableGlobalDependency = globalDependency
        Apply(s)
        Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PersistentCache")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Gathers every key the provider enumerates. Assert.Subset then requires each listed key to be
    ''' among the expected names.
    ''' </summary>
    Private Shared Function Listed(p As CachingProvider) As HashSet(Of String)
        Dim keys As New HashSet(Of String), items = p.GetEnumerator()
        While items.MoveNext()
            keys.Add(items.Key)
        End While
        Return keys
    End Function

    <Fact>
    Public Sub Dnn4Provider_InsertGetAddRemoveList()
        LocalOnly()
        ' The DNN 4 provider is used through DNN's CachingProvider type, so only that API is
        ' exercised. removed accumulates the callback's text.
        Dim p As CachingProvider = New DistributedCachingProvider4, removed As String = ""
        p.Insert("parent", 1, False)
        ' child depends on the cache key "parent". Its callback appends "key=value:reason", which
        ' is checked once parent is removed.
        p.Insert("child", "c", New CacheDependency(Nothing, {"parent"}), Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration,
                 CacheItemPriority.High, Sub(k, v, r) removed &= k & "=" & v & ":" & r.ToString(), False)
        ' Expires one second after insertion, before the 1.6 second sleep ends.
        p.Insert("abs", "a", Nothing, Date.Now.AddSeconds(1), Cache.NoSlidingExpiration, False)
        p.Insert("sliding", "s", Nothing, False)
        ' The second Insert replaces the first under the same key with a one-minute sliding
        ' window, so "sliding" outlives the sleep while "abs" does not.
        p.Insert("sliding", "s", Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(1), False)
        Assert.Equal("c", p.GetItem("child"))
        ' Add on an existing key returns the stored "c" and leaves it in place. On a new key it
        ' returns Nothing and stores the value.
        Assert.Equal("c", p.Add("child", "other", Nothing, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing))
        Assert.Null(p.Add("added", "n", Nothing, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing))
        Assert.Equal("n", p.GetItem("added"))
        Assert.Subset(Listed(p), New HashSet(Of String)({"parent", "child", "abs", "sliding", "added"}))
        ' Removing the parent evicts the child through its dependency, with reason
        ' DependencyChanged.
        p.Remove("parent")
        Assert.Null(p.GetItem("child"))
        Assert.Equal("child=c:DependencyChanged", removed)
        p.Remove("added")
        Assert.Null(p.GetItem("added"))
        Thread.Sleep(1600)
        Assert.Equal({Nothing, "s"}, {p.GetItem("abs"), p.GetItem("sliding")})
        ' Persisted with True. After ClearCache empties the memory cache, it is still read back
        ' through GetPersistentCacheItem.
        p.Insert("kept", "p", True)
        CacheHelper.ClearCache()
        Assert.Equal("p", p.GetPersistentCacheItem("kept", GetType(String)))
        p.RemovePersistentCacheItem("kept")
        ' Once "kept" is removed from persistent storage nothing is left, so the purge reports 0.
        Assert.Equal("0 persistent cache item(s) purged", p.PurgeCache())
        ' With the global dependency, removing its item drops the others.
        LocalOnly(True)
        ' The provider instance is kept while the settings are replaced. Removing the item under
        ' Cloud.GlobalDependencyKey then evicts an unrelated key.
        p.Insert("sliding", "s", False)
        p.Remove(Cloud.GlobalDependencyKey)
        Assert.Null(p.GetItem("sliding"))
    End Sub

    <Fact>
    Public Sub Dnn5Provider_DnnDependencyPersistentItemsAndPurge()
        LocalOnly()
        Dim p As CachingProvider = New DistributedCachingProvider5, removed As String = ""
        ' The full Insert overload without a persist flag. The DNN 5 provider takes a
        ' DNNCacheDependency wrapping an ASP.NET one.
        p.Insert("parent", 1, Nothing, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing)
        p.Insert("child", "c", New DNNCacheDependency(New CacheDependency(Nothing, {"parent"})), Cache.NoAbsoluteExpiration,
                 TimeSpan.FromMinutes(5), CacheItemPriority.Low, Sub(k, v, r) removed = k & ":" & r.ToString())
        Assert.Equal({1, "c"}, {p.GetItem("parent"), p.GetItem("child")})
        ' Add finds the existing 1 and returns it, leaving the value unchanged.
        Assert.Equal(1, p.Add("parent", 2, Nothing, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing))
        Assert.Subset(Listed(p), New HashSet(Of String)({"parent", "child"}))
        ' Overwriting the parent, not only removing it, invalidates the dependent child.
        p.Insert("parent", 2, False)
        Assert.Null(p.GetItem("child"))
        Assert.Equal("child:DependencyChanged", removed)
        p.Remove("parent")
        Assert.Null(p.GetItem("parent"))
        p.Insert("kept", New List(Of String) From {"a", "b"}, True)
        ' Both items are persisted. "dropped" uses the four-argument overload with a Nothing
        ' dependency.
        p.Insert("dropped", 5, Nothing, True)
        CacheHelper.ClearCache()
        ' After ClearCache the list comes back from persistent storage as its own type, and
        ' GetItem returns it as well.
        Assert.Equal({"a", "b"}, DirectCast(p.GetPersistentCacheItem("kept", GetType(List(Of String))), List(Of String)))
        Assert.Equal({"a", "b"}, DirectCast(p.GetItem("kept"), List(Of String)))
        ' The purge counts one item and removes "dropped", which was never read back. "kept"
        ' survives it and needs RemovePersistentCacheItem to go.
        Assert.Equal("1 persistent cache item(s) purged", p.PurgeCache())
        Assert.Null(p.GetPersistentCacheItem("dropped", GetType(Integer)))
        p.RemovePersistentCacheItem("kept")
        CacheHelper.ClearCache()
        Assert.Null(p.GetPersistentCacheItem("kept", GetType(List(Of String))))
        Assert.Equal("0 persistent cache item(s) purged", p.PurgeCache())
    End Sub

    <Fact>
    Public Sub LocalCaching_WhenDistributionIsNotEffective()
        ' reader is a Memcached cluster whose ClientProvider, created when its settings are
        ' applied, still lets the loop look into that cluster after other settings replace it. The
        ' six others each block distribution differently: no clusters, settings disabled, cloud
        ' distribution off, cluster disabled, cluster without hosts, default strategy disabled.
        Dim reader = Mem(), noClusters = Make(), off = Make(Mem()), cloudOff = Make(Mem()), clusterOff = Make(Mem()), hostless = Make(Mem()), defaultOff = Make(Mem())
        defaultOff.CloudSettings.DefaultKeyConfig.Enabled = False
        Apply(Make(reader))
        Assert.NotNull(reader.ClientProvider)
        off.Enabled = False
        cloudOff.CloudSettings.EnableDistributedCache = False
        clusterOff.ClientSettings.Clusters(0).Enabled = False
        hostless.ClientSettings.Clusters(0).Hosts.Clear()
        ' The first candidate is plain default settings. Every candidate must cache locally, leave
        ' the cluster empty, and lose the item on ClearCache.
        For Each s In {New DistributedCachingProviderSettings, noClusters, off, cloudOff, clusterOff, hostless, defaultOff}
            Apply(s)
            Dim k As String = Key(), settings = DistributedCachingProviderBase.Settings
            ' Only defaultOff reports EffectiveEnabledDistributedCache.
            ' EffectiveDistributedCachingEnabled is true for defaultOff and cloudOff alone, yet
            ' neither sends the key out.
            Assert.Equal(s Is defaultOff, settings.EffectiveEnabledDistributedCache)
            Assert.Equal(s Is cloudOff OrElse s Is defaultOff, settings.EffectiveDistributedCachingEnabled)
            Dnn.Insert(k, "v", False)
            Assert.Equal("v", Dnn.GetItem(k))
            Assert.Null(Seen(reader, Raw(k)))
            CacheHelper.ClearCache()
            ' With no cluster copy, clearing the local cache loses the item for good.
            Assert.Null(Dnn.GetItem(k))
        Next
    End Sub

    <Fact>
    Public Sub Settings_SaveThenLoad_KeepEachProvidersTypes()
        ' Runs once with XML configuration only, and once with EnableFastSettingsLoad, which also
        ' writes a .bin snapshot beside the module's .config.
        For Each fast In {False, True}
            ' Four clusters of four provider types plus a group strategy, so the load can be
            ' checked to rebuild each concrete settings and host type.
            Dim m = Mem(), v = Vel(), f = Fab(), s = Make(m, v, f, New RedisCachingProvider.RedisClusterSettings With {.ClusterName = "R"}), g As New CacheGroupInfo With {.Name = "g", .ClusterName = "V", .RegionName = "R"}
            m.NodeLocator = NodeLocator.SingleNode
            m.KeyTransformer = KeyTransformer.Sha1
            m.RecoverDuration = New STimeSpan(TimeSpan.FromSeconds(3))
            DirectCast(v.Hosts(0), VelocityHostInfo).CacheHostName = "DistributedCacheService"
            v.PessimisticLockTimeout = New STimeSpan(TimeSpan.FromSeconds(7))
            f.AutoCreateRegions = False
            f.SecurityProperties.SecurityMode = Microsoft.ApplicationServer.Caching.DataCacheSecurityMode.Transport
            ' ",," separates keys, so "a,,b" stands for two keys; the text must come back
            ' unchanged.
            g.StringKeys = "a,,b"
            g.VariableKeys.Add(New RegexMapping("^Tab_\d+"))
            s.EnableFastSettingsLoad = fast
            s.LocalCacheSettings.EnableGlobalDependency = True
            s.CloudSettings.GroupStrategies.Add(g)
            s.CloudSettings.IndividualStrategies("one") = New CacheStrategy With {.ConcurrencyMode = ConcurrencyMode.Optimistic, .TimeOutMode = TimeOutMode.Constant}
            ' Loads back as the two startup keys "x" and "y".
            s.CloudSettings.StringStartupKeys = "x,,y"
            Apply(s)
            ' The snapshot exists only when fast loading is on.
            Assert.Equal(fast, File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, s.GetModuleName() & ".bin")))
            ' Then the snapshot alone is read.
            If fast Then File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, s.GetModuleName() & ".config"))
            ' In the fast run the .config is deleted first, so these values come from the snapshot
            ' alone.
            Dim l = DistributedCachingProviderBase.Settings, clusters = l.ClientSettings.Clusters
            ' A new instance, so every assertion below checks what was stored and read back rather
            ' than the object that was applied.
            Assert.NotSame(s, l)
            Assert.True(l.EffectiveEnabledDistributedCache And l.LocalCacheSettings.EnableGlobalDependency)
            ' Four clusters are configured, but only these three provider entries are listed.
            Assert.Equal({"Memcached", "Velocity", "AppFabric"}, l.ClientSettings.ClientProviders.Select(Function(p) p.Name))
            Assert.True(l.ClientSettings.ClientProviders(2).SupportsNotifications)
            Dim lm = Assert.IsType(Of MemcachedClusterSettings)(clusters(0))
            ' The three-second RecoverDuration reads back as the text "00:00:03".
            Assert.Equal({"M", "Memcached", "SingleNode", "Sha1", "00:00:03"}, {lm.ClusterName, lm.ProviderName, lm.NodeLocator.ToString(), lm.KeyTransformer.ToString(), lm.RecoverDuration.Text})
            Assert.IsType(Of CachingPortBasedHostInfo)(lm.Hosts(0))
            Dim lv = Assert.IsType(Of VelocityClusterSettings)(clusters(1))
            Assert.Equal({v.CacheName, "00:00:07"}, {lv.CacheName, lv.PessimisticLockTimeout.Text})
            Dim lh = Assert.IsType(Of VelocityHostInfo)(lv.Hosts(0))
            Assert.Equal({"127.0.0.1", "11211", "DistributedCacheService"}, {lh.Name, lh.CachePort.ToString(), lh.CacheHostName})
            Dim lf = Assert.IsType(Of AppFabricClusterSettings)(clusters(2))
            Assert.False(lf.AutoCreateRegions)
            Assert.Equal(f.SecurityProperties.SecurityMode, lf.SecurityProperties.SecurityMode)
            Assert.IsType(Of RedisCachingProvider.RedisClusterSettings)(clusters(3))
            Dim lg = Assert.Single(l.CloudSettings.GroupStrategies)
            Assert.Equal({"g", "V", "R", "a,,b", "^Tab_\d+"}, {lg.Name, lg.ClusterName, lg.RegionName, lg.StringKeys, lg.VariableKeys(0).Pattern})
            Assert.Equal(TimeOutMode.Constant, l.CloudSettings.IndividualStrategies("one").TimeOutMode)
            Assert.Equal({"x", "y"}, l.CloudSettings.StartupKeys)
            ' The default strategy loads as Serialized although the test never set it.
            Assert.Equal(CacheDistributionType.Serialized, l.CloudSettings.DefaultKeyConfig.DistributionType)
        Next
    End Sub

    <Fact>
    Public Sub Settings_NewItemsSelectorsAndKeyLists()
        ' off is disabled, bare has no hosts, and a disabled provider entry is added, so the
        ' selectors below can be shown to leave out all three.
        Dim off = Mem("Off"), bare = Vel("Bare"), s = Make(Mem(), Vel(), Fab(), off, bare)
        off.Enabled = False
        bare.Hosts.Clear()
        s.ClientSettings.ClientProviders.Add(New CachingClientProviderInfo With {.Name = "Disabled", .Enabled = False})
        Apply(s)
        ' Only enabled providers are offered, and only enabled clusters that have hosts.
        Assert.Equal({"Memcached", "Velocity", "AppFabric"}, New CachingProviderSelectorControl().GetEntitiesG().Select(Function(p) p.Name))
        Assert.Equal({"M", "V", "F"}, New ClusterSelectorControl().GetEntitiesG().Select(Function(c) c.ClusterName))
        Dim client = DistributedCachingProviderBase.Settings.ClientSettings
        ' Each row holds a provider name, the cluster settings type a new cluster of that provider
        ' must have, and its host type. AppFabric shares the port-based host with Memcached, while
        ' Velocity has its own.
        For Each t In {({"Memcached", GetType(MemcachedClusterSettings), GetType(CachingPortBasedHostInfo)}),
                       ({"Velocity", GetType(VelocityClusterSettings), GetType(VelocityHostInfo)}),
                       ({"AppFabric", GetType(AppFabricClusterSettings), GetType(CachingPortBasedHostInfo)})}
            ' NewClusterProviderName chooses which concrete type GetNewItem("Clusters") builds.
            client.NewClusterProviderName = t(0)
            Dim c As CachingClusterSettings = client.GetNewItem("Clusters")
            Assert.Equal({t(1), t(0)}, {c.GetType(), c.ProviderName})
            Assert.Equal(t(2), c.GetNewItem("Hosts").GetType())
            ' A cluster has no Clusters list and the client settings have no Hosts list, so both
            ' requests return Nothing.
            Assert.Null(c.GetNewItem("Clusters"))
        Next
        Assert.Null(client.GetNewItem("Hosts"))
        ' Split on ",," into " b", "a,x" and " ", trimmed, the empty entry dropped, then sorted to
        ' "a,x" and "b". StringKeys rejoins them as "a,x,,b".
        Dim g As New CacheGroupInfo With {.StringKeys = " b,,a,x,, "}
        Assert.Equal({"a,x", "b"}, g.Keys)
        Assert.Equal("a,x,,b", g.StringKeys)
        ' Startup keys keep their given order, "b" then "a", unlike group keys, which come back
        ' sorted.
        Cloud.StringStartupKeys = ",,b,,a, "
        Assert.Equal({"b", "a"}, Cloud.StartupKeys)
        Assert.Equal("b,,a", Cloud.StringStartupKeys)
    End Sub

    ''' <summary>
    ''' A non-group strategy reads as "default", which makes the expected owners easy to write.
    ''' </summary>
    Private Shared Function Named(job As CacheJob) As String
        Dim g = TryCast(job.Strategy, CacheGroupInfo)
        Return If(g Is Nothing, "default", g.Name)
    End Function

    <Fact>
    Public Sub Strategies_GetKeyJob_IndividualThenGroupThenFirstPatternThenDefault()
        For Each variable In {True, False}
            ' The disabled group comes first and its "^Tab" pattern matches every Tab key, so it
            ' shows that disabled groups are passed over.
            Dim s = Make(), one As New CacheStrategy, g1 As New CacheGroupInfo With {.Name = "g1"}, g2 As New CacheGroupInfo With {.Name = "g2"},
                off As New CacheGroupInfo With {.Name = "off", .Enabled = False}
            g1.Keys.AddRange({"grp", "one"})
            g1.VariableKeys.Add(New RegexMapping("^Tab_\d+$"))
            g2.VariableKeys.AddRange({New RegexMapping("^Tab_"), New RegexMapping("^Mod")})
            off.VariableKeys.Add(New RegexMapping("^Tab"))
            ' With variable keys off, every key here that is not listed by name gets the default
            ' strategy.
            s.CloudSettings.EnableVariableKeys = variable
            s.CloudSettings.GroupStrategies.AddRange({off, g1, g2})
            s.CloudSettings.IndividualStrategies("one") = one
            Apply(s)
            ' "one" is both an individual key and a g1 key, and the individual strategy wins.
            Dim job = Cloud.GetKeyJob("one")
            Assert.Equal(StrategyType.Key, job.StrategyType)
            Assert.Equal(StrategyType.Group, Cloud.GetKeyJob("grp").StrategyType)
            Assert.Equal("g1", Named(Cloud.GetKeyJob("grp")))
            ' Tab_12 matches g1's "^Tab_\d+$" and g2's "^Tab_"; g1 is earlier in the list, so it
            ' wins. Tab_x matches only g2. Module matches "^Mod" in g2. "Tab" matches only the
            ' disabled group's pattern, so it falls to default.
            For Each k In {"Tab_12", "Tab_x", "Module", "Other", "Tab"}
                job = Cloud.GetKeyJob(k)
                ' The job keeps the key as given, whatever strategy it resolves to.
                Assert.Equal(k, job.Key)
                Assert.Equal(If(Not variable OrElse k.StartsWith("Other") OrElse k = "Tab", "default", If(k = "Tab_12", "g1", "g2")), Named(job))
            Next
            Assert.Same(Cloud.DefaultKeyConfig, Cloud.GetKeyJob("Other").Strategy)
            Assert.Same(Cloud.IndividualStrategies("one"), Cloud.GetKeyJob("one").Strategy)
        Next
    End Sub

    <Fact>
    Public Sub Strategies_FormatKey_NoneFormatFilter()
        Dim filter As New ExpressionFilterInfo With {.TrimType = TrimType.Trim}
        ' None ignores KeyFormat. Format with no KeyFormat returns the key as is, and Filter
        ' applies the trim filter.
        Assert.Equal(" k ", New CacheStrategy With {.KeyProcessing = CachingKeyProcessing.None, .KeyFormat = "p_{0}"}.FormatKey(" k "))
        Assert.Equal("p_ k ", New CacheStrategy With {.KeyProcessing = CachingKeyProcessing.Format, .KeyFormat = "p_{0}"}.FormatKey(" k "))
        Assert.Equal(" k ", New CacheStrategy With {.KeyProcessing = CachingKeyProcessing.Format}.FormatKey(" k "))
        Assert.Equal("k", New CacheStrategy With {.KeyProcessing = CachingKeyProcessing.Filter, .KeyFilter = filter}.FormatKey(" k "))
        ' A job built from another under a new key formats its own key.
        Dim formatted As New CacheJob(StrategyType.Key, New CacheStrategy With {.KeyProcessing = CachingKeyProcessing.Format, .KeyFormat = "p_{0}"}, "a")
        Assert.Equal({"p_a", "p_b"}, {formatted.FormattedKey, New CacheJob("b", formatted).FormattedKey})
        ' The formatted key is the one the cluster stores.
        Dim f = Fab(), s = Make(f), k As String = Key()
        s.CloudSettings.IndividualStrategies(k) = New CacheStrategy With {.KeyProcessing = CachingKeyProcessing.Format, .KeyFormat = "p_{0}"}
        Apply(s)
        Dnn.Insert(k, "v", False)
        Assert.Equal("v", Seen(f, Raw("p_" & k)))
        Assert.Null(Seen(f, Raw(k)))
        CacheHelper.ClearCache()
        Assert.Equal("v", Dnn.GetItem(k))
    End Sub

    <Theory>
    <InlineData(TimeOutMode.Unchanged, 120)>
    <InlineData(TimeOutMode.Constant, 5)>
    <InlineData(TimeOutMode.AdditiveConstant, 125)>
    <InlineData(TimeOutMode.MultiplicativeConstant, 600)>
    <InlineData(TimeOutMode.NoTimeOut, 0)>
    Public Sub Strategies_PutTimeOut_PerMode(mode As TimeOutMode, seconds As Integer)
        ' TimeOutConstant is 5. The value expires absolutely in one hour with a 2-minute sliding
        ' window. The sliding 120 seconds is the base: Constant gives 5, AdditiveConstant
        ' 120+5=125, MultiplicativeConstant 120×5=600, NoTimeOut 0.
        Dim job As New CacheJob(StrategyType.Key, New CacheStrategy With {.TimeOutMode = mode, .TimeOutConstant = 5}, "k")
        Dim put As New CachePutJob(job, New WrappedCacheObject(1, Date.Now.AddHours(1), TimeSpan.FromMinutes(2)))
        Assert.Equal(TimeSpan.FromSeconds(seconds), put.GetTimeOut())
        ' With sliding removed, a default strategy takes the time left until the absolute expiry,
        ' just under 60 minutes.
        put.Value.SlidingExpriration = Cache.NoSlidingExpiration
        Dim fromAbsolute As TimeSpan = New CachePutJob(New CacheJob(StrategyType.Key, New CacheStrategy, "k"), put.Value).GetTimeOut()
        Assert.InRange(fromAbsolute.TotalMinutes, 59.9, 60)
        ' put shares this Value, so the past absolute expiry applies to it too, giving a zero
        ' base. MultiplicativeConstant gives 0×5=0.
        put.Value.AbsoluteExpiration = Date.Now.AddMinutes(-1)
        ' Past: zero, to which Constant and AdditiveConstant still add their seconds.
        Assert.Equal(If(mode = TimeOutMode.Constant OrElse mode = TimeOutMode.AdditiveConstant, TimeSpan.FromSeconds(5), TimeSpan.Zero), put.GetTimeOut())
    End Sub

End Class
