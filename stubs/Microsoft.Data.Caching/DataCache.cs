// Stands in for what the Velocity (Microsoft.Data.Caching) and AppFabric (Microsoft.ApplicationServer.Caching) cache
// clients have in common; compiled into both assemblies, APPFABRIC picking the namespace. The cache servers can't be
// had, so the cache lives in the process: one store per cache name, shared by every DataCache of every factory.
// Items have versions, time-outs, lock handles and tags, sit in regions ("" or null: the default region, which always
// exists), and a Remove notifies the RemoveItem callbacks, synchronously once the store is released.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
#if APPFABRIC
using Op = Microsoft.ApplicationServer.Caching.DataCacheOperations;
namespace Microsoft.ApplicationServer.Caching
#else
using Op = Microsoft.Data.Caching.DataCacheOperation;
namespace Microsoft.Data.Caching
#endif
{
    public delegate void DataCacheNotificationCallback(string cacheName, string regionName, string key,
        DataCacheItemVersion version, Op cacheOperation, DataCacheNotificationDescriptor nd);

    public class DataCacheItemVersion { internal readonly long V; internal DataCacheItemVersion(long v) { V = v; } }

    public class DataCacheLockHandle { internal readonly long Id; internal DataCacheLockHandle(long id) { Id = id; } }

    public class DataCacheNotificationDescriptor { internal DataCacheNotificationDescriptor() { } }

    public class DataCacheTag
    {
        private readonly string _name;
        public DataCacheTag(string tag) { _name = tag; }
        public override string ToString() => _name;
    }

    public class DataCacheException : Exception
    {
        internal DataCacheException(int errorCode, string message) : base(message) { ErrorCode = errorCode; }
        public int ErrorCode { get; }
    }

    public partial class DataCache
    {
        private class Item { public object Value; public long Version, LockId; public DateTime Expires, LockExpires; public string[] Tags; }
        private class Listener { public string Region, Key; public Action<string, string, DataCacheItemVersion> Fire; }
        private class Store
        {
            public readonly Dictionary<string, Dictionary<string, Item>> Regions = new() { [""] = new() };
            public readonly List<Listener> Listeners = new();
        }

        private static readonly Dictionary<string, Store> Stores = new();
        private static long _counter;
        private static readonly TimeSpan Zero = TimeSpan.Zero;

        private readonly string _name;
        private readonly Store _store;

        internal DataCache(string cacheName)
        {
            _name = cacheName;
            lock (Stores) if (!Stores.TryGetValue(cacheName, out _store)) Stores[cacheName] = _store = new Store();
        }

        // The helpers below run with _store locked.
        private Dictionary<string, Item> R(string region) =>
            _store.Regions.TryGetValue(region ?? "", out var r) ? r
                : throw new DataCacheException(Err.NoRegion, "Region '" + region + "' does not exist.");

        private Item Find(string key, string region)
        {
            var r = R(region);
            if (r.TryGetValue(key, out var it) && it.Expires <= DateTime.UtcNow) { r.Remove(key); it = null; }
            return it;
        }

        private Item Need(string key, string region) =>
            Find(key, region) ?? throw new DataCacheException(Err.KeyNotFound, "Key '" + key + "' does not exist.");

        private static bool Locked(Item it) => it.LockId != 0 && it.LockExpires > DateTime.UtcNow;

        private static DateTime Expiry(TimeSpan timeout) => timeout > Zero ? DateTime.UtcNow + timeout : DateTime.MaxValue;

        private static void Release(Item it, DataCacheLockHandle lockHandle)
        {
            if (!Locked(it)) throw new DataCacheException(Err.NotLocked, "The item is not locked.");
            if (lockHandle?.Id != it.LockId) throw new DataCacheException(Err.InvalidLock, "The item is locked by another handle.");
            it.LockId = 0;
        }

        private DataCacheItemVersion Write(string key, object value, TimeSpan timeout, IEnumerable<DataCacheTag> tags, string region, Action<Item> check)
        {
            lock (_store)
            {
                var r = R(region);
                check?.Invoke(Find(key, region));
                var v = Interlocked.Increment(ref _counter);
                r[key] = new Item { Value = value, Version = v, Expires = Expiry(timeout), Tags = tags?.Select(t => t.ToString()).ToArray() ?? new string[0] };
                return new DataCacheItemVersion(v);
            }
        }

        internal bool NewRegion(string region)
        {
            lock (_store)
            {
                if (_store.Regions.ContainsKey(region ?? "")) return false;
                _store.Regions[region] = new();
                return true;
            }
        }

        // region null: every region; key null: every key.
        internal DataCacheNotificationDescriptor Listen(string region, string key, Op operations, DataCacheNotificationCallback callback)
        {
            var nd = new DataCacheNotificationDescriptor();
            lock (_store)
            {
                if (region != null) R(region);
                if ((operations & Op.RemoveItem) != 0)
                    _store.Listeners.Add(new Listener { Region = region, Key = key, Fire = (r, k, v) => callback(_name, r, k, v, Op.RemoveItem, nd) });
            }
            return nd;
        }

        public object Get(string key) => Get(key, (string)null);
        public object Get(string key, string region) { lock (_store) return Find(key, region)?.Value; }
        public object Get(string key, out DataCacheItemVersion version) => Get(key, out version, null);
        public object Get(string key, out DataCacheItemVersion version, string region)
        {
            lock (_store)
            {
                var it = Find(key, region);
                version = it == null ? null : new DataCacheItemVersion(it.Version);
                return it?.Value;
            }
        }

        // The value and its version when the item is newer than version, else null.
        public object GetIfNewer(string key, ref DataCacheItemVersion version) => GetIfNewer(key, ref version, null);
        public object GetIfNewer(string key, ref DataCacheItemVersion version, string region)
        {
            lock (_store)
            {
                var it = Find(key, region);
                if (it == null || (version != null && it.Version <= version.V)) return null;
                version = new DataCacheItemVersion(it.Version);
                return it.Value;
            }
        }

        // null (and no handle) for a missing item; a locked item refuses the lock.
        public object GetAndLock(string key, TimeSpan timeout, out DataCacheLockHandle lockHandle) => GetAndLock(key, timeout, out lockHandle, null);
        public object GetAndLock(string key, TimeSpan timeout, out DataCacheLockHandle lockHandle, string region)
        {
            lock (_store)
            {
                lockHandle = null;
                var it = Find(key, region);
                if (it == null) return null;
                if (Locked(it)) throw new DataCacheException(Err.Locked, "The item is locked.");
                it.LockId = Interlocked.Increment(ref _counter);
                it.LockExpires = DateTime.UtcNow + timeout;
                lockHandle = new DataCacheLockHandle(it.LockId);
                return it.Value;
            }
        }

        public void Unlock(string key, DataCacheLockHandle lockHandle) => Unlock(key, lockHandle, null);
        public void Unlock(string key, DataCacheLockHandle lockHandle, string region) { lock (_store) Release(Need(key, region), lockHandle); }

        public void ResetObjectTimeout(string key, TimeSpan newTimeout) => ResetObjectTimeout(key, newTimeout, null);
        public void ResetObjectTimeout(string key, TimeSpan newTimeout, string region) { lock (_store) Need(key, region).Expires = Expiry(newTimeout); }

        public IEnumerable<KeyValuePair<string, object>> GetObjectsByAnyTag(IEnumerable<DataCacheTag> tags, string region)
        {
            var wanted = new HashSet<string>(tags.Select(t => t.ToString()));
            lock (_store)
                return R(region).Keys.ToList().Select(k => new KeyValuePair<string, Item>(k, Find(k, region)))
                    .Where(p => p.Value != null && p.Value.Tags.Any(wanted.Contains))
                    .Select(p => new KeyValuePair<string, object>(p.Key, p.Value.Value)).ToList();
        }

        // Locks don't hold a Remove back. The RemoveItem callbacks run after it even when no item was there (version
        // null), so that a removal of an item kept only locally (LOCALMASTER) still reaches the other servers.
        public bool Remove(string key) => Remove(key, null);
        public bool Remove(string key, string region)
        {
            Item it;
            List<Listener> listeners;
            lock (_store)
            {
                it = Find(key, region);
                if (it != null) R(region).Remove(key);
                listeners = _store.Listeners.Where(l => (l.Region == null || l.Region == (region ?? "")) && (l.Key == null || l.Key == key)).ToList();
            }
            var version = it == null ? null : new DataCacheItemVersion(it.Version);
            foreach (var l in listeners)
                try { l.Fire(region, key, version); } catch { }
            return it != null;
        }

        public void ClearRegion(string region) { lock (_store) R(region).Clear(); }

        public bool RemoveRegion(string region)
        {
            lock (_store)
            {
                if (string.IsNullOrEmpty(region)) { R(region).Clear(); return true; }
                return _store.Regions.Remove(region);
            }
        }

        // Writes. No TimeSpan (or a zero one): no expiry. A write replaces the item, its tags and any lock.
        public DataCacheItemVersion Add(string key, object value) => Add(key, value, Zero, null, null);
        public DataCacheItemVersion Add(string key, object value, string region) => Add(key, value, Zero, null, region);
        public DataCacheItemVersion Add(string key, object value, IEnumerable<DataCacheTag> tags) => Add(key, value, Zero, tags, null);
        public DataCacheItemVersion Add(string key, object value, IEnumerable<DataCacheTag> tags, string region) => Add(key, value, Zero, tags, region);
        public DataCacheItemVersion Add(string key, object value, TimeSpan timeout) => Add(key, value, timeout, null, null);
        public DataCacheItemVersion Add(string key, object value, TimeSpan timeout, string region) => Add(key, value, timeout, null, region);
        public DataCacheItemVersion Add(string key, object value, TimeSpan timeout, IEnumerable<DataCacheTag> tags) => Add(key, value, timeout, tags, null);
        public DataCacheItemVersion Add(string key, object value, TimeSpan timeout, IEnumerable<DataCacheTag> tags, string region) =>
            Write(key, value, timeout, tags, region, it => { if (it != null) throw new DataCacheException(Err.KeyExists, "Key '" + key + "' already exists."); });

        public DataCacheItemVersion Put(string key, object value) => Put(key, value, Zero, null, null);
        public DataCacheItemVersion Put(string key, object value, string region) => Put(key, value, Zero, null, region);
        public DataCacheItemVersion Put(string key, object value, IEnumerable<DataCacheTag> tags) => Put(key, value, Zero, tags, null);
        public DataCacheItemVersion Put(string key, object value, IEnumerable<DataCacheTag> tags, string region) => Put(key, value, Zero, tags, region);
        public DataCacheItemVersion Put(string key, object value, TimeSpan timeout) => Put(key, value, timeout, null, null);
        public DataCacheItemVersion Put(string key, object value, TimeSpan timeout, string region) => Put(key, value, timeout, null, region);
        public DataCacheItemVersion Put(string key, object value, TimeSpan timeout, IEnumerable<DataCacheTag> tags) => Put(key, value, timeout, tags, null);
        public DataCacheItemVersion Put(string key, object value, TimeSpan timeout, IEnumerable<DataCacheTag> tags, string region) =>
            Write(key, value, timeout, tags, region, null);

        // Only over the item's current version.
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion) => Put(key, value, oldVersion, Zero, null, null);
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion, string region) => Put(key, value, oldVersion, Zero, null, region);
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion, IEnumerable<DataCacheTag> tags) => Put(key, value, oldVersion, Zero, tags, null);
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion, IEnumerable<DataCacheTag> tags, string region) => Put(key, value, oldVersion, Zero, tags, region);
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion, TimeSpan timeout) => Put(key, value, oldVersion, timeout, null, null);
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion, TimeSpan timeout, string region) => Put(key, value, oldVersion, timeout, null, region);
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion, TimeSpan timeout, IEnumerable<DataCacheTag> tags) => Put(key, value, oldVersion, timeout, tags, null);
        public DataCacheItemVersion Put(string key, object value, DataCacheItemVersion oldVersion, TimeSpan timeout, IEnumerable<DataCacheTag> tags, string region) =>
            Write(key, value, timeout, tags, region, it =>
            {
                if (it == null) throw new DataCacheException(Err.KeyNotFound, "Key '" + key + "' does not exist.");
                if (oldVersion?.V != it.Version) throw new DataCacheException(Err.VersionMismatch, "The item has another version.");
            });

        // Only with the handle of the item's current lock.
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle) => PutAndUnlock(key, value, lockHandle, Zero, null, null);
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle, string region) => PutAndUnlock(key, value, lockHandle, Zero, null, region);
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle, IEnumerable<DataCacheTag> tags) => PutAndUnlock(key, value, lockHandle, Zero, tags, null);
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle, IEnumerable<DataCacheTag> tags, string region) => PutAndUnlock(key, value, lockHandle, Zero, tags, region);
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle, TimeSpan timeout) => PutAndUnlock(key, value, lockHandle, timeout, null, null);
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle, TimeSpan timeout, string region) => PutAndUnlock(key, value, lockHandle, timeout, null, region);
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle, TimeSpan timeout, IEnumerable<DataCacheTag> tags) => PutAndUnlock(key, value, lockHandle, timeout, tags, null);
        public DataCacheItemVersion PutAndUnlock(string key, object value, DataCacheLockHandle lockHandle, TimeSpan timeout, IEnumerable<DataCacheTag> tags, string region) =>
            Write(key, value, timeout, tags, region, it => Release(it ?? throw new DataCacheException(Err.KeyNotFound, "Key '" + key + "' does not exist."), lockHandle));
    }
}
