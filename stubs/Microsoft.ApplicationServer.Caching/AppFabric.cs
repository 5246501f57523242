// Stands in for AppFabric's cache client (Microsoft.ApplicationServer.Caching): its own members, beside the DataCache.cs
// it shares with the Velocity stand-in. The factory ignores its configuration: every cache is an in-process store.
using System;
using System.Collections.Generic;

namespace Microsoft.ApplicationServer.Caching
{
    // The ErrorCode values the AppFabric provider (AppFabricClientProvider.ProcessDataCacheException) classifies;
    // all but NoRegion are among its non-blocking codes.
    internal static class Err
    {
        internal const int NoRegion = 5, KeyExists = 6, VersionMismatch = 8, Locked = 10, InvalidLock = 10,
            KeyNotFound = 14, NotLocked = 20;
    }

    [Flags] public enum DataCacheOperations { RemoveItem = 1 }

    public enum DataCacheServiceAccountType { SystemAccount, DomainAccount }

    public enum DataCacheSecurityMode { None, Transport }

    public enum DataCacheProtectionLevel { None, Sign, EncryptAndSign }

    public class DataCacheServerEndpoint
    {
        public DataCacheServerEndpoint(string hostName, int cachePort) { HostName = hostName; CachePort = cachePort; }
        public string HostName { get; }
        public int CachePort { get; }
    }

    public class DataCacheNotificationProperties
    {
        public DataCacheNotificationProperties(long maxQueueLength, TimeSpan pollInterval) { MaxQueueLength = maxQueueLength; PollInterval = pollInterval; }
        public long MaxQueueLength { get; }
        public TimeSpan PollInterval { get; }
    }

    public class DataCacheSecurity
    {
        public DataCacheSecurity(DataCacheSecurityMode securityMode, DataCacheProtectionLevel protectionLevel) { SecurityMode = securityMode; ProtectionLevel = protectionLevel; }
        public DataCacheSecurityMode SecurityMode { get; }
        public DataCacheProtectionLevel ProtectionLevel { get; }
    }

    public class DataCacheFactoryConfiguration
    {
        public IEnumerable<DataCacheServerEndpoint> Servers { get; set; }
        public TimeSpan ChannelOpenTimeout { get; set; }
        public TimeSpan RequestTimeout { get; set; }
        public DataCacheServiceAccountType DataCacheServiceAccountType { get; set; }
        public bool IsCompressionEnabled { get; set; }
        public int MaxConnectionsToServer { get; set; }
        public DataCacheNotificationProperties NotificationProperties { get; set; }
        public DataCacheSecurity SecurityProperties { get; set; }
    }

    public class DataCacheFactory
    {
        public DataCacheFactory(DataCacheFactoryConfiguration configuration) { }
        public DataCache GetDefaultCache() => GetCache("default");
        public DataCache GetCache(string cacheName) => new DataCache(cacheName);
    }

    public partial class DataCache
    {
        // False when the region exists already.
        public bool CreateRegion(string region) => NewRegion(region);

        // A cache-level callback hears every region, the default one included.
        public DataCacheNotificationDescriptor AddCacheLevelCallback(DataCacheOperations filter, DataCacheNotificationCallback clientCallback) =>
            Listen(null, null, filter, clientCallback);
        public DataCacheNotificationDescriptor AddRegionLevelCallback(string region, DataCacheOperations filter, DataCacheNotificationCallback clientCallback) =>
            Listen(region ?? "", null, filter, clientCallback);
    }
}
