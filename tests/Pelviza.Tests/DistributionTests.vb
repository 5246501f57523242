Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports Pelviza.Collections
Imports Pelviza.DNN.UI.WebControls

''' <summary>Distribution and synchronization through Memcached, Velocity and AppFabric.</summary>
Public Class DistributionTests

    ''' <summary>
    ''' Registers st as the individual strategy for k and returns k, so a key and its strategy can
    ''' be declared in one expression.
    ''' </summary>
    Private Shared Function Strategy(s As DistributedCachingProviderSettings, k As String, st As CacheStrategy) As String
        s.CloudSettings.IndividualStrategies(k) = st
        Return k
    End Function

    <Fact>
    Public Sub Serialized_ToTheStrategysCluster_AndBackWithoutLocalCopy()
        ' kM uses the default strategy; kF goes to cluster F. kN also skips the local copy when
        ' read from the cluster, and kD also keeps its cluster copy when removed.
        Dim m = Mem(), f = Fab(), s = Make(m, f), kM = Key(), kF = Strategy(s, Key(), New CacheStrategy With {.ClusterName = "F"}),
            kN = Strategy(s, Key(), New CacheStrategy With {.ClusterName = "F", .NoLocalInsertOnDistributedCachingGet = True}),
            kD = Strategy(s, Key(), New CacheStrategy With {.ClusterName = "F", .DisableClusterRemoval = True})
        Apply(s)
        For Each k In {kM, kF, kN, kD}
            Dnn.Insert(k, k & "v", False)
        Next
        ' The default strategy stored kM in the Memcached cluster and not in F.
        Assert.Equal({kM & "v", Nothing}, {Seen(m, Raw(kM)), Seen(f, Raw(kM))})
        Assert.Equal({Nothing, kF & "v"}, {Seen(m, Raw(kF)), Seen(f, Raw(kF))})
        ' With the local cache empty, each GetItem below must be answered by the cluster.
        CacheHelper.ClearCache()
        For Each k In {kM, kF, kN, kD}
            Assert.Equal(k & "v", Dnn.GetItem(k))
            ' A cluster read re-creates the local copy for every key except kN.
            Assert.Equal(k IsNot kN, HttpRuntime.Cache(k) IsNot Nothing)
        Next
        Dnn.Remove(kF)
        Dnn.Remove(kD)
        Dnn.Remove(kM)
        Assert.Null(HttpRuntime.Cache(kD))
        ' Removal deletes the cluster copy except for kD. Its local copy is gone, so the next
        ' GetItem reloads it from F.
        Assert.Equal({Nothing, Nothing, kD & "v"}, {Seen(f, Raw(kF)), Seen(m, Raw(kM)), Seen(f, Raw(kD))})
        Assert.Equal(kD & "v", Dnn.GetItem(kD))
    End Sub

    <Fact>
    Public Sub LocalMaster_KeptLocal_RemovalsNotified()
        ' LOCALMASTER in region R: the value stays local and is never written to Velocity.
        Dim v = Vel(), s = Make(v), k = Strategy(s, Key(), New CacheStrategy With {.DistributionType = CacheDistributionType.LOCALMASTER, .RegionName = "R"})
        Apply(s)
        Dnn.Insert(k, "v", False)
        Assert.Equal({"v", Nothing}, {Dnn.GetItem(k), Seen(v, Raw(k, "R"))})
        ' Removing the key's cluster entry still drops the local copy.
        v.ClientProvider.Remove(Raw(k, "R"))
        Assert.Null(HttpRuntime.Cache(k))
        Dim heard As String = Nothing
        ' A callback registered on the cluster entry shows that removing the key through DNN is
        ' announced to the cluster.
        Assert.True(v.ClientProvider.AddCallBack(Raw(k, "R"), Sub(x, value, r) heard = x))
        Dnn.Insert(k, "v", False)
        Dnn.Remove(k)
        Assert.Equal(k, heard)
    End Sub

    <Fact>
    Public Sub Catalog_KeyNotListedIsNotAskedUnlessSkipCatalogCheck()
        ' NoCatalog False turns the catalog on. Only keys written through DNN enter
        ' ClusterCatalog, while Put writes the other two straight into the cluster.
        Dim v = Vel(), s = Make(v), listed = Key(), unlisted = Key(), skip = Strategy(s, Key(), New CacheStrategy With {.SkipCatalogCheck = True})
        s.CloudSettings.NoCatalog = False
        Apply(s)
        Dnn.Insert(listed, "a", False)
        Assert.True(DistributedCachingProviderBase.ClusterCatalog.ContainsKey(listed))
        Put(v, Raw(unlisted), "b")
        Put(v, Raw(skip), "c")
        CacheHelper.ClearCache()
        ' unlisted is in the cluster but not catalogued, so it is not asked for. skip is read
        ' anyway because of SkipCatalogCheck.
        Assert.Equal({"a", Nothing, "c"}, {Dnn.GetItem(listed), Dnn.GetItem(unlisted), Dnn.GetItem(skip)})
        ' Reading skip does not add it to the catalog.
        Assert.Equal({listed}, DistributedCachingProviderBase.ClusterCatalog.Keys)
    End Sub

    <Fact>
    Public Sub Synchronization_RemovalOnAnotherServer_DropsLocalCopy()
        For Each c As CachingClusterSettings In {Vel(), Fab()}
            ' Keys with the default strategy, a region, NotDistributed, synchronization disabled,
            ' and a formatted key.
            Dim s = Make(c), k = Key(), kR = Strategy(s, Key(), New CacheStrategy With {.RegionName = "R"}),
                kN = Strategy(s, Key(), New CacheStrategy With {.DistributionType = CacheDistributionType.NotDistributed}),
                kU = Strategy(s, Key(), New CacheStrategy With {.DisableSynchronization = True}),
                kF = Strategy(s, Key(), New CacheStrategy With {.KeyProcessing = CachingKeyProcessing.Format, .KeyFormat = "site7_{0}"})
            Apply(s)
            For Each x In {k, kR, kN, kU, kF}
                Dnn.Insert(x, "v", False)
            Next
            ' A NotDistributed value is absent from the cluster, but its dependency entry is
            ' present. Removing that entry is what drops copies elsewhere.
            Dim depJob = Cloud.GetDependencyJob(Cloud.GetKeyJob(kN))
            Assert.Equal({Nothing, True}, {Seen(c, Raw(kN)), Seen(c, depJob)})
            ' The formatted key's own strategy: AppFabric notifies with "site7_" & kF.
            For Each job In {Raw(k), Raw(kR, "R"), depJob, Raw(kU), Cloud.GetKeyJob(kF)}
                c.ClientProvider.Remove(job)
            Next
            ' Every local copy goes except kU's, whose strategy disables synchronization.
            Assert.Equal({Nothing, Nothing, Nothing, "v", Nothing}, {HttpRuntime.Cache(k), HttpRuntime.Cache(kR), HttpRuntime.Cache(kN), HttpRuntime.Cache(kU), HttpRuntime.Cache(kF)})
            Dnn.Insert(kN, "w", False)
            ' Removing kN through DNN also deletes its dependency entry.
            Dnn.Remove(kN)
            Assert.Null(Seen(c, depJob))
            Assert.Equal("No DistributedCaching Error to report", DistributedCachingProviderBase.Settings.ClientSettings.Clusters(0).LastErrors)
        Next
    End Sub

    <Fact>
    Public Sub Tags_RecordedAndFetchedTogether()
        For Each c As CachingClusterSettings In {Mem(), Vel(), Fab()}
            ' PutTags "T1,T2" and GetTags "t1" are set on a group whose keys are formatted as
            ' "{0}-F". A fresh TagsCatalogKey per cluster keeps iterations apart.
            Dim s = Make(c), g As New CacheGroupInfo With {.Name = "g", .PutTags = "T1,T2", .GetTags = "t1", .KeyProcessing = CachingKeyProcessing.Format, .KeyFormat = "{0}-F"}, k1 = Key(), k2 = Key()
            g.Keys.AddRange({k1, k2})
            s.CloudSettings.GroupStrategies.Add(g)
            s.CloudSettings.TagsCatalogKey = Key()
            Apply(s)
            Dnn.Insert(k1, "a", False)
            Dnn.Insert(k2, "b", False)
            CacheHelper.ClearCache()
            Dim catalog = TryCast(Dnn.GetItem(Cloud.TagsCatalogKey), SerializableDictionary(Of String, List(Of String)))
            ' Only Memcached keeps the tags catalog as a cache item. Its entry for "t1" lists both
            ' formatted keys.
            If TypeOf c Is MemcachedClusterSettings Then
                Assert.Equal({k1 & "-F", k2 & "-F"}, catalog("t1"))
            Else
                Assert.Null(catalog)
            End If
            CacheHelper.ClearCache()
            Assert.Equal("a", Dnn.GetItem(k1))
            ' Fetching k1 by tag also brought k2 into the local cache without a read of k2.
            Assert.Equal("b", HttpRuntime.Cache(k2))
        Next
    End Sub

    <Fact>
    Public Sub Bundle_AMissReadsTheWholeBundle()
        For Each c As CachingClusterSettings In {Mem(), Vel()}
            ' A Bundle group stores its keys together in one cluster item. kX expires after one
            ' second.
            Dim s = Make(c), g As New CacheGroupInfo With {.Name = "g", .BatchMode = BatchMode.Bundle, .GetTags = Key()}, k1 = Key(), k2 = Key(), kX = Key()
            g.Keys.AddRange({k1, k2, kX})
            s.CloudSettings.GroupStrategies.Add(g)
            Apply(s)
            Dnn.Insert(k1, "a", False)
            Dnn.Insert(k2, "b", False)
            Dnn.Insert(kX, "x", Nothing, Date.Now.AddSeconds(1), Cache.NoSlidingExpiration, False)
            Dim bundleJob = Cloud.GetBundleJob(Cloud.GetKeyJob(k1))
            ' The bundle job's cluster item is one dictionary holding all three keys.
            Assert.Equal({k1, k2, kX}, DirectCast(Seen(c, bundleJob), Dictionary(Of String, WrappedCacheObject)).Keys)
            Thread.Sleep(1100)
            CacheHelper.ClearCache()
            ' A miss on k1 reads the whole bundle. That restores k2 locally, but not kX, which
            ' expired during the sleep.
            Assert.Equal("a", Dnn.GetItem(k1))
            Assert.Equal({"b", Nothing}, {HttpRuntime.Cache(k2), HttpRuntime.Cache(kX)})
            Assert.Null(Dnn.GetItem(kX))
            Dnn.Remove(k1)
            ' After k1 is removed the bundle holds only k2, with the expired kX not kept.
            Assert.Equal({k2}, DirectCast(Seen(c, bundleJob), Dictionary(Of String, WrappedCacheObject)).Keys)
        Next
    End Sub

    <Fact>
    Public Sub Regions_CreatedOnFirstUse_ClearedAndDeletedFromCloudSettings()
        For Each c As CachingClusterSettings In {Vel(), Fab()}
            ' Memcached is a second cluster type alongside the one tested. A clone with
            ' AutoCreateRegions off reads without re-creating regions, so Seen reports only what
            ' exists. The property is set late-bound because it belongs to provider-specific
            ' types.
            Dim s = Make(c, Mem()), kA = Strategy(s, Key(), New CacheStrategy With {.RegionName = "RA"}),
                kB = Strategy(s, Key(), New CacheStrategy With {.RegionName = "RB"}), pe As New PelvizaPropertyEditorControl
            Dim other As CachingClusterSettings = ReflectionHelper.CloneObject(c)
            DirectCast(other, Object).AutoCreateRegions = False
            Apply(s)
            Dim insert = Sub()
                             Dnn.Insert(kA, "a", False)
                             Dnn.Insert(kB, "b", False)
                         End Sub
            Dim seenAB = Function() {Seen(other, Raw(kA, "RA")), Seen(other, Raw(kB, "RB"))}
            insert()
            Assert.Equal({"a", "b"}, seenAB())
            ' "RA" acts on that region only, while the empty name acts on both regions the
            ' strategies use.
            For Each name In {"RA", ""}
                Cloud.ClearRegionName = name
                Cloud.ClearRegion(pe)
                Assert.Equal({Nothing, If(name = "", Nothing, "b")}, seenAB())
                Assert.Equal({"True", "The regions were cleared."}, {pe.ItemChanged.ToString(), pe.LastMessage})
                Assert.Equal("No DistributedCaching Error to report", other.LastErrors)
                insert()
                ' Reset so the next check proves DeleteRegion itself set ItemChanged.
                pe.ItemChanged = False
                Cloud.DeleteRegion(pe)
                Assert.Equal({Nothing, If(name = "", Nothing, "b")}, seenAB())
                Assert.Equal({"True", "The regions were deleted."}, {pe.ItemChanged.ToString(), pe.LastMessage})
                ' Reading a deleted region through the clone leaves an error naming Region.
                Assert.Contains("Region", other.LastErrors)
                ' The cluster under test re-creates the deleted regions on insert.
                insert()
                Assert.Equal({"a", "b"}, seenAB())
            Next
        Next
    End Sub

    <Fact>
    Public Sub MissingRegion_AutoCreatedForTheNextCall()
        For Each auto In {True, False}
            For Each c As CachingClusterSettings In {Vel(), Fab()}
            Dim s = Make(c), k = Strategy(s, Key(), New CacheStrategy With {.RegionName = "R"})
            DirectCast(s.ClientSettings.Clusters(0), Object).AutoCreateRegions = auto
            Apply(s)
            Dnn.Insert(k, 1, False)
            c.ClientProvider.DeleteRegion(Raw(k, "R"))
            ' The region is gone, so the value 2 fails and records a Region error. With
            ' auto-creation the region is rebuilt, so 3 lands; without it, neither value reaches
            ' the recreated region.
            Dnn.Insert(k, 2, False)
            Dnn.Insert(k, 3, False)
            c.ClientProvider.CreateRegion(Raw(k, "R"))
            Assert.Equal(If(auto, CObj(3), Nothing), Seen(c, Raw(k, "R")))
            Assert.Contains("Region", DistributedCachingProviderBase.Settings.ClientSettings.Clusters(0).LastErrors)
        Next
        Next
    End Sub

    <Fact>
    Public Sub Sliding_ClusterCopyKeptAliveByLocalHits()
        For Each c As CachingClusterSettings In {Vel(), Fab(), Mem()}
            ' Both keys slide for 2 seconds. kOff turns off the emulation that pushes local hits
            ' through to the cluster copy.
            Dim s = Make(c), k = Key(), kOff = Strategy(s, Key(), New CacheStrategy With {.DisableSlidingEmulation = True})
            Apply(s)
            For Each x In {k, kOff}
                Dnn.Insert(x, "v", Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromSeconds(2), False)
            Next
            ' Three one-second reads outlast the 2-second window. Local hits keep both local
            ' copies.
            For i = 1 To 3
                Thread.Sleep(1000)
                Assert.Equal({"v", "v"}, {Dnn.GetItem(k), Dnn.GetItem(kOff)})
            Next
            ' Memcached is not asked to reset (it would refuse and be disabled).
            Assert.Equal("No DistributedCaching Error to report", DistributedCachingProviderBase.Settings.ClientSettings.Clusters(0).LastErrors)
            ' Only k's cluster copy was kept alive; kOff's expired in the cluster.
            If TypeOf c IsNot MemcachedClusterSettings Then Assert.Equal({"v", Nothing}, {Seen(c, Raw(k)), Seen(c, Raw(kOff))})
        Next
    End Sub

    ''' <summary>
    ''' Not marked serializable, so writing it to the cluster fails.
    ''' </summary>
    Private Class NotSerializable
    End Class

    <Fact>
    Public Sub Failure_DisablesForRecoverDuration_ThenComesBack()
        Dim m = Mem(), s = Make(m), k = Key()
        ' A one-second recovery delay keeps the wait below short.
        s.ClientSettings.Clusters(0).RecoverDuration = New STimeSpan(TimeSpan.FromSeconds(1))
        Apply(s)
        Dim c = DistributedCachingProviderBase.Settings.ClientSettings.Clusters(0)
        Assert.Equal("Stopped: not connected to the cluster", c.CurrentStatus)
        Dim wait = Stopwatch.StartNew()
        ' The serialization failure disables the client provider.
        Dnn.Insert(k, New NotSerializable, False)
        Assert.True(c.ClientProvider.Disabled)
        Assert.Equal("Internal error: disabled until the recovery delay has passed", c.CurrentStatus)
        Dim errors As String = c.LastErrors
        ' Exactly one error entry is recorded. Reading LastErrors clears it, as the next assertion
        ' shows.
        Assert.Single(errors.Split({"Error Status:"}, StringSplitOptions.RemoveEmptyEntries))
        Assert.Contains("""InternalError"", Message: ""System.Runtime.Serialization.SerializationException", errors)
        Assert.Equal("No DistributedCaching Error to report", c.LastErrors)
        ' While the provider is disabled, inserts stay local only.
        Dnn.Insert(k, "local", False)
        Assert.Equal({"local", Nothing}, {Dnn.GetItem(k), Seen(m, Raw(k))})
        ' Polls up to 10 seconds. Re-enabling must take at least the one-second delay.
        While c.ClientProvider.Disabled AndAlso wait.Elapsed.TotalSeconds < 10
            Thread.Sleep(50)
        End While
        Assert.InRange(wait.Elapsed.TotalSeconds, 0.95, 9)
        Assert.Equal("Stopped: not connected to the cluster", c.CurrentStatus)
        Dnn.Insert(k, "back", False)
        Assert.Equal("back", Seen(m, Raw(k)))
        Assert.Equal("Started: connected to the cluster", c.CurrentStatus)
    End Sub

    <Fact>
    Public Sub Memcached_EachNodeLocatorAndKeyTransformer()
        ' Every locator and transformer pair must round-trip a value through Memcached after the
        ' local cache is cleared.
        For Each locator As NodeLocator In [Enum].GetValues(GetType(NodeLocator))
            For Each transformer As KeyTransformer In [Enum].GetValues(GetType(KeyTransformer))
                Dim m = Mem(), k = Key()
                m.NodeLocator = locator
                m.KeyTransformer = transformer
                Apply(Make(m))
                Dnn.Insert(k, transformer, False)
                CacheHelper.ClearCache()
                Assert.Equal(transformer, Dnn.GetItem(k))
            Next
        Next
    End Sub

    <Fact>
    Public Sub Memcached_Optimistic_WritesOnlyOverTheVersionRead()
        ' Optimistic writes succeed over the version last read. An outside Put changes the
        ' version, so the write of v3 is refused and "other" stays.
        Dim m = Mem(), s = Make(m), k = Strategy(s, Key(), New CacheStrategy With {.ConcurrencyMode = ConcurrencyMode.Optimistic})
        Apply(s)
        Dnn.Insert(k, "v1", False)
        CacheHelper.ClearCache()
        Assert.Equal("v1", Dnn.GetItem(k))
        Dnn.Insert(k, "v2", False)
        Assert.Equal("v2", Seen(m, Raw(k)))
        CacheHelper.ClearCache()
        Assert.Equal("v2", Dnn.GetItem(k))
        Put(m, Raw(k), "other")
        Dnn.Insert(k, "v3", False)
        Assert.Equal("other", Seen(m, Raw(k)))
    End Sub

    <Fact>
    Public Sub VelocityAndAppFabric_EachConcurrencyMode()
        ' Each concurrency mode is tried on both clusters.
        For Each mode As ConcurrencyMode In [Enum].GetValues(GetType(ConcurrencyMode))
            For Each c As CachingClusterSettings In {Vel(), Fab()}
                Dim s = Make(c), k = Strategy(s, Key(), New CacheStrategy With {.ConcurrencyMode = mode})
                Apply(s)
                Dnn.Insert(k, "v1", False)
                ' Again with no Get first: the item is left unlocked.
                Dnn.Insert(k, "v1", False)
                Assert.Equal("v1", Seen(c, Raw(k)))
                CacheHelper.ClearCache()
                Assert.Equal("v1", Dnn.GetItem(k))
                Dnn.Insert(k, "v2", False)
                Assert.Equal("v2", Seen(c, Raw(k)))
                CacheHelper.ClearCache()
                Assert.Equal("v2", Dnn.GetItem(k))
                Put(c, Raw(k), "other")
                Dnn.Insert(k, "v3", False)
                ' Only NoConcurrency overwrites a value changed outside. The other modes keep
                ' "other".
                Assert.Equal(If(mode = ConcurrencyMode.NoConcurrency, "v3", "other"), Seen(c, Raw(k)))
            Next
        Next
    End Sub

    <Fact>
    Public Sub Example_PutThenGetInTheNextRun()
        ' The example project's build output, found five levels above the test binaries.
        Dim source As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../example"))
        Dim folder As String = Path.Combine(Path.GetTempPath(), Key())
        Directory.CreateDirectory(folder)
        For Each file In Directory.GetFiles(Path.Combine(source, "bin/Debug/net48"))
            ' Files named like Pelviza.DistributedCachingProvider are left out. Memcached.config
            ' is then copied in under that name, so those settings are the ones read.
            If Not Path.GetFileName(file).StartsWith("Pelviza.DistributedCachingProvider") Then IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        IO.File.Copy(Path.Combine(source, "Memcached.config"), Path.Combine(folder, "Pelviza.DistributedCachingProvider.config"))
        Dim run = Function(args As String)
                      ' Each command runs under mono in its own process. A value put in one run
                      ' and read in the next must therefore have been held by the cluster.
                      Using p = Process.Start(New ProcessStartInfo("mono", "Example.exe " & args) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True})
                          Dim output As String = p.StandardOutput.ReadToEnd()
                          p.WaitForExit()
                          Assert.Equal(0, p.ExitCode)
                          Return output.Trim()
                      End Using
                  End Function
        Dim k As String = Key()
        Try
            ' put prints nothing.
            Assert.Equal("", run("put " & k & " v"))
            Assert.Equal("v", run("get " & k))
            run("remove " & k)
            Assert.Equal("(nothing)", run("get " & k))
        Finally
            ' The copied folder is deleted even when an assertion fails.
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
