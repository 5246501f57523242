// Stands in for Velocity's cache client (Microsoft.Data.Caching): its own members, beside the shared DataCache.cs.
// The factory ignores the endpoints and settings: every cache is an in-process store named by GetCache.
namespace Microsoft.Data.Caching
{
    // The ErrorCode values the Velocity provider (VelocityClientProvider.ProcessDataCacheException) classifies.
    internal static class Err
    {
        internal const int VersionMismatch = 1, NoRegion = 7, KeyNotFound = 8, RegionExists = 9, KeyExists = 10,
            Locked = 13, NotLocked = 14, InvalidLock = 15;
    }

    public enum DataCacheOperation { RemoveItem = 1 }

    public enum DataCacheLocalCacheSyncPolicy { TimeoutBased }

    public class DataCacheServerEndpoint
    {
        public DataCacheServerEndpoint(string hostName, int cachePort, string serviceName)
        {
            HostName = hostName; CachePort = cachePort; ServiceName = serviceName;
        }
        public string HostName { get; }
        public int CachePort { get; }
        public string ServiceName { get; }
    }

    public class DataCacheFactory
    {
        public DataCacheFactory(DataCacheServerEndpoint[] servers, bool routingClient, bool localCache,
            DataCacheLocalCacheSyncPolicy syncPolicy, int timeoutMilliseconds, int pollingIntervalSeconds) { }
        public DataCache GetDefaultCache() => GetCache("default");
        public DataCache GetCache(string cacheName) => new DataCache(cacheName);
    }

    public partial class DataCache
    {
        /// <summary>
        /// The evictionsOn argument is ignored in this stub, whose regions never evict anything,
        /// while the real client uses it to turn eviction of the region's items on or off.
        /// </summary>
        public void CreateRegion(string region, bool evictionsOn)
        {
            if (!NewRegion(region)) throw new DataCacheException(Err.RegionExists, "Region '" + region + "' already exists.");
        }

        public DataCacheNotificationDescriptor AddItemLevelCallback(string key, DataCacheOperation filter, DataCacheNotificationCallback clientCallback) =>
            AddItemLevelCallback(key, filter, clientCallback, null);
        public DataCacheNotificationDescriptor AddItemLevelCallback(string key, DataCacheOperation filter, DataCacheNotificationCallback clientCallback, string region) =>
            Listen(region ?? "", key, filter, clientCallback);
    }
}
