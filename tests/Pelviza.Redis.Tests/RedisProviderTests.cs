/*
 * Drives a single static DistributedCachingProvider5 engine against a local Redis and checks the
 * results in two places: in Redis, through the separate multiplexer Mux, and in HttpRuntime.Cache,
 * which holds the engine's local copies. Each test first calls Configure, which saves the settings
 * for one cluster and takes back the cluster the engine loads. Removals and notifications reach
 * this process on other threads, so those checks poll through Until. Two tests also start
 * processes: a second redis-server on a free port, and the example program under mono. Engine, Mux
 * and the saved settings are all process-wide, which is why the assembly attribute turns off
 * parallel tests.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Web;
using System.Web.Caching;
using Pelviza.DNN;
using Pelviza.DNN.Caching;
using Pelviza.DNN.Caching.Client;
using Pelviza.DNN.Caching.Client.RedisCachingProvider;
using Pelviza.DNN.ComponentModel;
using Pelviza.DNN.UI.WebControls;
using StackExchange.Redis;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Pelviza.Redis.Tests;

/// <summary>The Redis provider through the engine, against the redis-server on 127.0.0.1:6379.</summary>
public class RedisProviderTests
{
    /// <summary>
    /// allowAdmin lets the tests call admin commands, such as CLIENT LIST in PutAndGet.
    /// </summary>
    static readonly ConnectionMultiplexer Mux = ConnectionMultiplexer.Connect("127.0.0.1:6379,allowAdmin=true");
    static IDatabase Db => Mux.GetDatabase();
    /// <summary>
    /// The same engine serves every test, so each test's settings come from its own Configure call.
    /// </summary>
    static readonly DistributedCachingProvider5 Engine = new DistributedCachingProvider5();

    /// <summary>Saves settings for one Redis cluster, as the product does, and returns the cluster as reloaded.</summary>
    static RedisClusterSettings Configure(Action<CachingClientProviderInfo> info = null, Action<RedisClusterSettings> cluster = null, Action<CloudSettings> cloud = null, int port = 6379)
    {
        // The default key configuration is Serialized, so plain inserts reach Redis; tests that
        // need another behaviour add a group or an individual strategy through cloud.
        var s = new DistributedCachingProviderSettings { Enabled = true };
        s.CloudSettings.EnableDistributedCache = true;
        s.CloudSettings.DefaultKeyConfig.DistributionType = CacheDistributionType.Serialized;
        // The provider is found through ProviderName "Redis" on the cluster below.
        var p = new CachingClientProviderInfo { Name = "Redis", TypeName = "Pelviza.DNN.Caching.Client.RedisCachingProvider.RedisClientProvider, Pelviza.DNN.Caching.Client.RedisCachingProvider" };
        // The info hook runs before the provider is added, so flags such as SupportsNotifications
        // are part of what gets saved.
        info?.Invoke(p);
        s.ClientSettings.ClientProviders.Add(p);
        var c = new RedisClusterSettings { ClusterName = "Local", ProviderName = "Redis" };
        c.Hosts.Add(new CachingPortBasedHostInfo { Name = "127.0.0.1", CachePort = port });
        cluster?.Invoke(c);
        s.ClientSettings.Clusters.Add(c);
        cloud?.Invoke(s.CloudSettings);
        s.Save(s.GetModuleName(), LocationSettings.Application, false);
        // AvailableClusters is keyed by ClusterName, so this lookup depends on the "Local" set
        // above.
        return (RedisClusterSettings)DistributedCachingProviderBase.Settings.ClientSettings.AvailableClusters["Local"];
    }

    /// <summary>Notifications arrive on another thread.</summary>
    static bool Until(Func<bool> done)
    {
        // Makes up to 40 checks 50 ms apart, about 2 s in all, then one last check so that a
        // condition met during the final sleep still counts.
        for (int i = 0; i < 40 && !done(); i++) Thread.Sleep(50);
        return done();
    }

    /// <summary>
    /// A non-null entry means the engine still holds its local copy of the key.
    /// </summary>
    static bool Local(string key) => HttpRuntime.Cache[key] != null;

    [Fact]
    public void ClusterSettings_MapIntoTheConfiguration()
    {
        var c = Configure(cluster: c =>
        {
            c.Hosts.Add(new CachingPortBasedHostInfo { Name = "localhost", CachePort = 6380 });
            c.Password = "pw"; c.RedisVersion = new Version(6, 0, 0); c.CommandMap.Add("FLUSHALL", "");
            c.ChannelPrefix = "pz"; c.ConfigurationChannel = "cfg"; c.ServiceName = "svc"; c.SyncTimeout = 1234;
        });
        // The assertions test substrings of the StackExchange.Redis configuration string. FLUSHALL
        // mapped to "" shows up as "$FLUSHALL=", which disables that command. The name is expected
        // without ClientName being set, so the provider must supply it.
        var cfg = ((RedisClientProvider)c.ClientProvider).Configuration.ToString();
        foreach (var part in new[] { "127.0.0.1:6379", "localhost:6380", "name=DNN Redis Client", "password=pw", "version=6.0.0",
            "$FLUSHALL=", "channelPrefix=pz", "configChannel=cfg", "serviceName=svc", "syncTimeout=1234" })
            Assert.Contains(part, cfg);
    }

    [Fact]
    public void PutAndGet_FromTheCluster_WithAndWithoutTimeOut()
    {
        Configure(cluster: c => c.ClientName = "pz-test");
        Engine.Insert("pg1", "v1", null, Cache.NoAbsoluteExpiration, Cache.NoSlidingExpiration, false);
        Engine.Insert("pg2", "v2", null, DateTime.Now.AddSeconds(60), Cache.NoSlidingExpiration, false);
        // Dropping the local copies forces both GetItem calls to fetch from Redis.
        HttpRuntime.Cache.Remove("pg1");
        HttpRuntime.Cache.Remove("pg2");
        Assert.Equal("v1", Engine.GetItem("pg1"));
        Assert.Equal("v2", Engine.GetItem("pg2"));
        // A null time-to-live means the key has no expiry.
        Assert.Null(Db.KeyTimeToLive("pg1"));
        // The range leaves room for the seconds that pass between the insert and this check.
        Assert.InRange(Db.KeyTimeToLive("pg2").Value.TotalSeconds, 50, 60);
        Assert.Contains(Mux.GetServer("127.0.0.1:6379").ClientList(), x => x.Name == "pz-test");
    }

    [Fact]
    public void Get_FetchesTheItemsOfTheGetTags()
    {
        // The doubled comma leaves an empty entry in the key list, yet t1 and t2 must both still
        // belong to group g.
        Configure(cloud: s => s.GroupStrategies.Add(new CacheGroupInfo { Name = "g", DistributionType = CacheDistributionType.Serialized, PutTags = "T", GetTags = "T", StringKeys = "t1,,t2" }));
        Engine.Insert("t1", "v1", false);
        Engine.Insert("t2", "v2", false);
        HttpRuntime.Cache.Remove("t1");
        HttpRuntime.Cache.Remove("t2");
        Assert.Equal("v1", Engine.GetItem("t1"));
        // t2 was never asked for, so it is local again only because fetching t1 by the group's
        // GetTags brought it back as well.
        Assert.Equal("v2", HttpRuntime.Cache["t2"]);
    }

    [Fact]
    public void Remove_DeletesAndNotifies_LocalMasterOnlyNotifies()
    {
        Configure(cloud: s => s.IndividualStrategies.Add("lm", new CacheStrategy { DistributionType = CacheDistributionType.LOCALMASTER, NotifyRemovals = true }));
        var heard = new ConcurrentQueue<string>();
        var sub = Mux.GetSubscriber();
        // This pattern matches removal channels carrying a suffix, and each message is the removed
        // key.
        sub.Subscribe("Pelviza:Remove:*", (ch, msg) => heard.Enqueue(msg));
        Engine.Insert("rm", "v", false);
        Engine.Insert("lm", "v", false);
        // The key is written straight to Redis so the test can show that removing a LOCALMASTER
        // key leaves the Redis copy in place.
        Db.StringSet("lm", "kept");
        Engine.Remove("rm");
        Engine.Remove("lm");
        Assert.False(Db.KeyExists("rm"));
        Assert.True(Db.KeyExists("lm"));
        Assert.True(Until(() => heard.Contains("rm") && heard.Contains("lm")));
        // Unsubscribing keeps handlers from piling up on the shared Mux.
        sub.UnsubscribeAll();
    }

    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void CustomChannel_RemovesTheLocalCopy(bool fingerPrint)
    {
        // The arguments are positional: first the provider info, then the cluster.
        Configure(p => p.SupportsNotifications = true, c => c.CallbackChannelIncludeFingerPrint = fingerPrint);
        foreach (var key in new[] { "c1", "c2", "c3" }) Engine.Insert(key, "v", false);
        // With the fingerprint on, the channel ends with the publishing provider's Guid.
        string Channel(Guid guid) => fingerPrint ? "Pelviza:Remove:" + guid : "Pelviza:Remove";
        // A foreign Guid stands for another server, so the local copy must go.
        Db.Publish(Channel(Guid.NewGuid()), "c1");
        Assert.True(Until(() => !Local("c1")));
        if (fingerPrint)
        {
            // A message carrying this provider's own Guid counts as its own, so c2 must stay
            // local.
            Db.Publish(Channel(RedisClientProvider.Guid), "c2");
            Db.Publish(Channel(Guid.NewGuid()), "c3");
            // Waiting for c3, published after c2, gives the c2 message time to be handled before
            // the check below.
            Assert.True(Until(() => !Local("c3")));
            Assert.True(Local("c2"));
        }
    }

    [Fact]
    public void KeyspaceNotifications_RemoveTheLocalCopy()
    {
        // The event carries the formatted key.
        Configure(p => p.SupportsNotifications = true, c => c.CallbackMode = RedisCallbackMode.KeyspaceNotifications,
            s => s.IndividualStrategies.Add("ks", new CacheStrategy { KeyProcessing = CachingKeyProcessing.Format, KeyFormat = "site7_{0}" }));
        Engine.Insert("ks", "v", false);
        // The key is deleted straight in Redis, not through the engine, so only the keyspace event
        // can remove the local copy.
        Db.KeyDelete("site7_ks");
        Assert.True(Until(() => !Local("ks")));
    }

    [Fact]
    public void LocalHit_ResetsTheClusterTimeOut_OfASlidingItem()
    {
        Configure(p => p.SupportsTimeOutResets = true);
        Engine.Insert("sl", "v", null, Cache.NoAbsoluteExpiration, TimeSpan.FromSeconds(100), false);
        // The test cuts the cluster time-to-live to 10 s; a time-to-live back between 90 and 100 s
        // proves that the local hit reset it to the 100 s sliding duration.
        Db.KeyExpire("sl", TimeSpan.FromSeconds(10));
        Assert.Equal("v", Engine.GetItem("sl"));
        Assert.InRange(Db.KeyTimeToLive("sl").Value.TotalSeconds, 90, 100);
    }

    [Fact]
    public void ClearAndDeleteRegion_FlushTheClustersDatabase()
    {
        // Flushing a database is an admin command, so AllowAdmin is turned on for the cluster.
        Configure(p => p.SupportsRegions = true, c => c.AllowAdmin = true);
        Engine.Insert("x1", "v", false);
        Mux.GetDatabase(1).StringSet("x-db1", "kept");
        // The key x1 has no tie to the name "x", so its removal shows that the whole database was
        // flushed.
        DistributedCachingProviderBase.ClearRegion("x");
        Assert.False(Db.KeyExists("x1"));
        // Only the configured database is flushed.
        Assert.True(Mux.GetDatabase(1).KeyExists("x-db1"));
        Engine.Insert("x2", "v", false);
        var pe = new PelvizaPropertyEditorControl();
        var cloud = DistributedCachingProviderBase.Settings.CloudSettings;
        // DeleteRegion reads the region name from the cloud settings, so it is set before the
        // call.
        cloud.ClearRegionName = "x";
        cloud.DeleteRegion(pe);
        Assert.False(Db.KeyExists("x2"));
        Assert.Equal("The regions were deleted.", pe.LastMessage);
    }

    [Fact]
    public void Stop_ReleasesTheLockAndTheConnection()
    {
        var p = (RedisClientProvider)Configure().ClientProvider;
        // The multiplexer is kept before Stop so the later check sees the one that was in use.
        var redis = p.Redis;
        // Nothing takes the lock but the private GetLock.
        Assert.True((bool)typeof(RedisClientProvider).GetMethod("GetLock", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(p, new object[] { "pz-lock", TimeSpan.FromMinutes(1) }));
        Assert.True(Db.KeyExists("pz-lock"));
        p.Stop();
        Assert.False(Db.KeyExists("pz-lock"));
        Assert.False(redis.IsConnected);
        Assert.True(p.Disabled);
    }

    [Fact]
    public void ConnectionFailure_DisablesTheProvider_UntilRecoverDuration()
    {
        // Binding port 0 lets the system pick a free port, which is freed again for redis-server.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int freePort = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        // A server that stops after the first insert; the next insert's call ends, still disabled, in about the SyncTimeout.
        var server = Process.Start("redis-server", $"--bind 127.0.0.1 --port {freePort} --save \"\"");
        // Polls until the new server accepts connections; a faulted connect means it is not
        // listening yet.
        Assert.True(Until(() => new TcpClient().ConnectAsync("127.0.0.1", freePort).ContinueWith(t => !t.IsFaulted).Result));
        var c = Configure(p => p.SupportsNotifications = true, c => { c.SyncTimeout = 500; c.RecoverDuration = new STimeSpan(TimeSpan.FromSeconds(1)); }, port: freePort);
        // This first insert runs while the server is up, so a connection exists before the kill.
        Engine.Insert("f0", "v0", false);
        server.Kill();
        server.WaitForExit();
        var watch = Stopwatch.StartNew();
        Engine.Insert("f1", "v1", false);
        // The limit of 0.9 s sits above the 500 ms SyncTimeout and below the 1 s RecoverDuration.
        Assert.InRange(watch.Elapsed.TotalSeconds, 0, 0.9);
        Assert.True(c.ClientProvider.Disabled);
        Engine.Insert("f2", "v2", false);
        // While the provider is disabled, items are still served locally.
        Assert.Equal("v2", Engine.GetItem("f2"));
        Assert.Contains("Redis Exception", c.LastErrors);
        // Reading LastErrors clears it: the first read reports the exception, and the second finds
        // nothing to report.
        Assert.Equal("No DistributedCaching Error to report", c.LastErrors);
        Assert.Equal("Internal error: disabled until the recovery delay has passed", c.CurrentStatus);
        // Re-enabling comes after the 1 s RecoverDuration, within the 2 s that Until waits; the
        // status then reports no connection because the server stays dead.
        Assert.True(Until(() => !c.ClientProvider.Disabled));
        Assert.Equal("Stopped: not connected to the cluster", c.CurrentStatus);
    }

    static string Run(string dir, string args)
    {
        var psi = new ProcessStartInfo("mono", "Example.exe " + args) { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true };
        using var process = Process.Start(psi);
        var output = process.StandardOutput.ReadToEnd();
        process.WaitForExit();
        // A failing run of the example fails the test; the output is returned trimmed so it can be
        // compared with the value directly.
        Assert.Equal(0, process.ExitCode);
        return output.Trim();
    }

    [Fact]
    public void Example_SharesItemsAndRemovalsAcrossProcesses()
    {
        // Climbing five levels from the test's output folder reaches the folder that holds
        // example.
        var main = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));
        var bin = Path.Combine(main, "example/bin/Debug/net48");
        var dir = Path.Combine(Path.GetTempPath(), "pz-example-" + Guid.NewGuid().ToString("N"));
        foreach (var file in Directory.GetFiles(bin, "*", SearchOption.AllDirectories))
        {
            // The substring keeps each file's path relative to bin, with its leading separator.
            var target = dir + file.Substring(bin.Length);
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            File.Copy(file, target);
        }
        // Settings in the copy come from Redis.config, placed under the provider's config name
        // next; the .bin is removed from the copy only.
        File.Delete(Path.Combine(dir, "Pelviza.DistributedCachingProvider.bin"));
        File.Copy(Path.Combine(main, "example/Redis.config"), Path.Combine(dir, "Pelviza.DistributedCachingProvider.config"), true);
        try
        {
            // Deleting ek first stops a value left by an earlier run from making the get pass.
            Db.KeyDelete("ek");
            Run(dir, "put ek ev");
            // The value set by one process is read by a separate one, so it must have come through
            // Redis.
            Assert.Equal("ev", Run(dir, "get ek"));
            Configure(p => p.SupportsNotifications = true);
            Engine.Insert("xk", "v", false);
            // The removal happens in the example process, and only its notification can drop the
            // local copy held here.
            Run(dir, "remove xk");
            Assert.True(Until(() => !Local("xk")));
        }
        finally
        {
            // The temporary copy is deleted even when an assertion fails.
            Directory.Delete(dir, true);
        }
    }
}
