/*
 * Implements the distributed cache client on Redis through StackExchange.Redis. Cluster settings
 * are turned lazily into a ConfigurationOptions, which feeds one shared ConnectionMultiplexer.
 * Each cache operation takes the database chosen by DbNumber from it and stores items as strings
 * produced by NetDataContractSerializer. Removals are deleted and then announced on a pub/sub
 * channel. AddCallBack subscribes a single RedisCallBackAdapter that turns those announcements, or
 * server keyevent notifications, back into removal callbacks. Stop drops the cached configuration,
 * connection and adapter so later calls rebuild them. Most operations wrap failures and pass them
 * to ProcessException instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.Web.Caching;
using Pelviza.DNN.Caching.Analysis;
using Pelviza.DNN.Diagnostics;
using Redlock.CSharp;
using StackExchange.Redis;

namespace Pelviza.DNN.Caching.Client.RedisCachingProvider
{
    public class RedisClientProvider : CachingClientProvider<CachingPortBasedHostInfo, RedisClusterSettings>
    {
        private ConfigurationOptions _Configuration;
        private ConnectionMultiplexer _Redis;
        private Redlock.CSharp.Redlock _Redlock;
        private readonly object _RedisLock = new object();


        private RedisCallBackAdapter _CallbackAdapter;

        private NetDataContractSerializer _Serializer = new NetDataContractSerializer();

        private Lock _Lock = null;

        /// <summary>
        /// A static field, so there is one fingerprint per loaded type. NotifyRemoval appends it to
        /// the callback channel, and the adapter compares the channel suffix against it to
        /// recognise announcements from this process.
        /// </summary>
        public static Guid Guid = Guid.NewGuid();

        public ConfigurationOptions Configuration
        {
            get
            {
                // Built once and cached until Stop clears it, so settings changed after the first
                // access only apply after Stop. String settings that are null or empty are left at
                // the library defaults.
                if (_Configuration == null)
                {
                    var cfg = new ConfigurationOptions();
                    foreach (CachingPortBasedHostInfo cachingHostInfo in ClusterSettings.Hosts)
                    {
                        cfg.EndPoints.Add(cachingHostInfo.Name, cachingHostInfo.CachePort);
                    }
                    if (!SpecificClusterSettings.ClientName.IsNullOrEmpty())
                    {
                        cfg.ClientName = SpecificClusterSettings.ClientName;
                    }
                    if (!SpecificClusterSettings.Password.IsNullOrEmpty())
                    {
                        cfg.Password = SpecificClusterSettings.Password;
                    }
                    cfg.KeepAlive = SpecificClusterSettings.KeepAlive;
                    cfg.SyncTimeout = SpecificClusterSettings.SyncTimeout;
                    cfg.TieBreaker = SpecificClusterSettings.TieBreaker;
                    cfg.WriteBuffer = SpecificClusterSettings.WriteBuffer;
                    cfg.Ssl = SpecificClusterSettings.UseSsl;
                    if (!SpecificClusterSettings.SslHost.IsNullOrEmpty())
                    {
                        cfg.SslHost = SpecificClusterSettings.SslHost;
                    }
                    cfg.AllowAdmin = SpecificClusterSettings.AllowAdmin;
                    cfg.AbortOnConnectFail = SpecificClusterSettings.AbortOnConnectFail;
                    cfg.DefaultVersion = SpecificClusterSettings.RedisVersion;
                    cfg.CommandMap = CommandMap.Create(SpecificClusterSettings.CommandMap);
                    if (!SpecificClusterSettings.ConfigurationChannel.IsNullOrEmpty())
                    {
                        cfg.ConfigurationChannel = SpecificClusterSettings.ConfigurationChannel;
                    }
                    if (!SpecificClusterSettings.ChannelPrefix.IsNullOrEmpty())
                    {
                        cfg.ChannelPrefix = SpecificClusterSettings.ChannelPrefix;
                    }
                    cfg.ResolveDns = SpecificClusterSettings.ResolveDns;
                    if (!SpecificClusterSettings.ServiceName.IsNullOrEmpty())
                    {
                        cfg.ServiceName = SpecificClusterSettings.ServiceName;
                    }
                    cfg.Proxy = SpecificClusterSettings.Proxy;
                    _Configuration = cfg;

                    // Records the number of endpoints, e.g. "2" for two configured hosts.
                    if (DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector)
                    {
                        var stat = new KeyValuePair<string, string>(CacheStepProperty.NbEndPoints, cfg.EndPoints.Count.ToString(CultureInfo.InvariantCulture));
                        DistributedCachingBusinessController.LogCachingOperation(CacheTimings.EXTPROVIDERINIT, "Redis Config prepared", WorkingPhase.AfterCall, false, "", true, stat);
                    }

                }
                return _Configuration;
            }
        }


        public ConnectionMultiplexer Redis
        {
            get
            {
                // The lock makes concurrent first callers share one multiplexer instead of each
                // connecting. After Stop nulls the field, the next access connects again. With no
                // hosts it throws instead of connecting.
                lock (_RedisLock)
                if (_Redis == null)
                {
                    if (ClusterSettings.Hosts.Count > 0)
                    {
                        _Redis = ConnectionMultiplexer.Connect(this.Configuration);
                        if (DistributedCachingProviderBase.Settings.LoggingSettings.EnableStatsCollector)
                        {
                            DistributedCachingBusinessController.LogCachingOperation(CacheTimings.EXTPROVIDERINIT, "Redis Multiplexer created", WorkingPhase.InsideMethodTimed, false, "", true);
                        }
                    }
                    else
                    {
                        throw new ApplicationException("DistributedCaching Engine was enabled with no DistributedCaching Host Configured, please review configuration");
                    }
                }
                return _Redis;
            }
        }


        public Redlock.CSharp.Redlock Redlock
        {
            get
            {
                // Redlock gets its own multiplexers, one per endpoint. Each comes from a copy of
                // Configuration stripped down to that endpoint, so three hosts give three
                // independent connections separate from Redis.
                if (_Redlock == null)
                {
                    var innerConnections = new List<ConnectionMultiplexer>();
                    foreach (var endpoint in Configuration.EndPoints)
                    {
                        var config = Configuration.Clone();
                        config.EndPoints.Clear();
                        config.EndPoints.Add(endpoint);
                        innerConnections.Add(ConnectionMultiplexer.Connect(config));
                    }
                    _Redlock = new Redlock.CSharp.Redlock(innerConnections.ToArray());
                }
                return _Redlock;
            }
        }

        private IDatabase GetDatabase()
        {
            // DbNumber picks the logical database. The same number is used by ClearRegion and in
            // the keyevent channel names.
            return Redis.GetDatabase(SpecificClusterSettings.DbNumber);
        }

        private WrappedDistributedCacheObject Deserialize(string strResult)
        {
            using (var stream = strResult.ToStream())
            {
                return (WrappedDistributedCacheObject)_Serializer.Deserialize(stream);
            }
        }

        /// <summary>
        /// Produces the string that Put stores with StringSet. Deserialize is its inverse, used by
        /// Get and MultipleGet.
        /// </summary>
        private string Serialize(WrappedDistributedCacheObject value)
        {
            using (var stream = new MemoryStream())
            {
                _Serializer.Serialize(stream, value);
                return stream.FromUtf8();
            }
        }
        #region Implementation of  Client Provider

        /// <returns>authorized to return null</returns>
        public override WrappedCacheObject Get(CacheJob objCacheJob)
        {

            // Starting empty lets the catch tell whether the value was already read (so
            // deserializing failed) or the read itself failed. The value is included in the
            // message only in the first case.
            string strItem = "";
            try
            {
                var database = GetDatabase();
                strItem = (string)database.StringGet(objCacheJob.FormattedKey, CommandFlags.None);
                // A missing key converts to a null string and is treated like an empty value: both
                // fall through to return null as a miss.
                if (!strItem.IsNullOrEmpty())
                {
                    return Deserialize(strItem);
                }
            }
            catch (Exception ex)
            {
                string message;
                if (!strItem.IsNullOrEmpty())
                {
                    message = string.Format("Error attempting to retrieve key {0} with value {1}", objCacheJob.FormattedKey, strItem);
                }
                else
                {
                    message = string.Format("Error attempting to retrieve key {0}", objCacheJob.FormattedKey);
                }
                var exc = new ApplicationException(message, ex);
                try
                {
                    // Throwing the wrapper gives it a stack trace before ProcessException receives
                    // it. The method then falls through to return null.
                    throw exc;
                }
                catch (Exception thrown)
                {
                    ProcessException(thrown, "Redis Exception", true);
                }
            }
            return null;

        }


        public override IEnumerable<KeyValuePair<string, WrappedCacheObject>> MultipleGet(CacheJob objCacheJob)
        {
            try
            {

                var lstKeysFromTags = GetTagKeys(objCacheJob);

                var keys = lstKeysFromTags.Select<string, RedisKey>(strKey => strKey).ToList();

                var database = GetDatabase();
                // The array overload reads all keys in one call and returns values in key order,
                // which the loop relies on to pair values[i] with keys[i].
                RedisValue[] values = database.StringGet(keys.ToArray(), CommandFlags.None);

                var result = new Dictionary<string, WrappedCacheObject>(values.Length);
                for (int i = 0; i < keys.Count; i++)
                {
                    RedisValue val = values[i];
                    // Keys without a value are left out, so the result can hold fewer entries than
                    // keys. On any error an empty dictionary is returned instead.
                    if (!val.IsNullOrEmpty)
                    {
                        WrappedDistributedCacheObject wrObj = Deserialize(val.ToString());
                        result.Add(keys[i].ToString(), wrObj);
                    }
                }
                return result;

            }
            catch (Exception ex)
            {
                var exc = new ApplicationException(string.Format("Error attempting to retrieve multiple keys from tags with original key {0}", objCacheJob.FormattedKey), ex);
                try
                {
                    throw exc;
                }
                catch (Exception thrown)
                {
                    ProcessException(thrown, "Redis Exception", true);
                }
            }
            return new Dictionary<string, WrappedCacheObject>();

        }


        public override bool Put(CachePutJob objCacheJob)
        {
            try
            {
                // This throw lands in the catch below, which reports it and makes Put return
                // false.
                if (objCacheJob.Value == null)
                {
                    throw new ApplicationException("Impossible to distribute null object with key" + objCacheJob.Job.FormattedKey);
                }
                var database = GetDatabase();
                string strValue = Serialize((WrappedDistributedCacheObject)objCacheJob.Value);
                var timeout = objCacheJob.GetTimeOut();
                // A zero timeout stores the item with no expiry. Any other value becomes the key's
                // time to live. StringSet's result is returned as the success flag.
                return timeout == TimeSpan.Zero ? database.StringSet(objCacheJob.Job.FormattedKey, strValue) : database.StringSet(objCacheJob.Job.FormattedKey, strValue, timeout);
            }
            catch (Exception ex)
            {
                var valueType = (objCacheJob.Value != null && objCacheJob.Value.Value != null) ? objCacheJob.Value.Value.GetType() : null;
                var exc = new ApplicationException(string.Format("Error attempting to serialize object with key {0} and object of type {1}", objCacheJob.Job.FormattedKey, valueType), ex);
                try
                {
                    throw exc;
                }
                catch (Exception thrown)
                {
                    ProcessException(thrown, "Redis Exception", true);
                }
            }
            return false;
        }

        public override void Remove(CacheJob objJob)
        {
            try
            {
                // For every strategy except LOCALMASTER the key is deleted and the removal is
                // always announced. For LOCALMASTER nothing is deleted, and an announcement goes
                // out only when the strategy asks for removal notifications.
                if (objJob.Strategy.DistributionType != CacheDistributionType.LOCALMASTER)
                {
                    var database = GetDatabase();
                    database.KeyDelete(objJob.FormattedKey);
                    NotifyRemoval(objJob);
                }
                else if (objJob.Strategy.NotifyRemovals)
                {
                    NotifyRemoval(objJob);
                }
            }
            catch (Exception ex)
            {
                ProcessException(ex, "Redis Exception", true);
            }

        }

        public void NotifyRemoval(CacheJob objJob)
        {
            // Only CustomChannel mode publishes. In KeyspaceNotifications mode the adapter reacts
            // to server del events instead. The payload is the job's Key, not FormattedKey. With
            // fingerprinting the channel becomes e.g. "Pelviza:Remove:" followed by the Guid.
            switch (SpecificClusterSettings.CallbackMode)
            {
                case RedisCallbackMode.CustomChannel:
                    var database = GetDatabase();
                    var channel = SpecificClusterSettings.CallbackChannel;
                    if (SpecificClusterSettings.CallbackChannelIncludeFingerPrint)
                    {
                        channel = channel + ":" + Guid;
                    }
                    database.Publish(channel, objJob.Key);
                    break;
            }
        }

        public override bool AddCallBack(CacheJob objCacheJob, CacheItemRemovedCallback itemRemovedCallback)
        {
            // Only the first call subscribes. Later calls just swap the callback on the existing
            // adapter, so there is one subscription per provider until Stop clears the adapter.
            if (_CallbackAdapter == null)
            {
                _CallbackAdapter = new RedisCallBackAdapter(itemRemovedCallback, this);
                try
                {
                    var subscriber = Redis.GetSubscriber();
                    switch (SpecificClusterSettings.CallbackMode)
                    {
                        case RedisCallbackMode.CustomChannel:
                            if (SpecificClusterSettings.CallbackChannelIncludeFingerPrint)
                            {
                                // A channel name containing * is subscribed as a pattern, so it
                                // matches the fingerprinted channels of every process.
                                subscriber.Subscribe(SpecificClusterSettings.CallbackChannel + ":*", _CallbackAdapter.ProcessMessage);
                            }
                            else
                            {
                                subscriber.Subscribe(SpecificClusterSettings.CallbackChannel, _CallbackAdapter.ProcessMessage);
                            }
                            break;
                        case RedisCallbackMode.KeyspaceNotifications:
                            // Both keyevent and keyspace patterns for the configured database are
                            // subscribed. The adapter's regex only accepts keyevent channels.
                            subscriber.Subscribe(string.Format("__keyevent@{0}__:*", SpecificClusterSettings.DbNumber.ToString(CultureInfo.InvariantCulture)), _CallbackAdapter.ProcessMessage);
                            subscriber.Subscribe(string.Format("__keyspace@{0}__:*", SpecificClusterSettings.DbNumber.ToString(CultureInfo.InvariantCulture)), _CallbackAdapter.ProcessMessage);
                            break;
                        default:
                            throw new ArgumentOutOfRangeException();
                    }
                    return true;
                }
                catch (Exception)
                {
                    // On failure the adapter is discarded, so the next call retries the whole
                    // subscription. The exception is swallowed and reported only as false.
                    _CallbackAdapter = null;
                    return false;
                }
            }
            else
            {
                _CallbackAdapter.SetCallBack(itemRemovedCallback);
                return true;
            }

        }

        public override void ResetTimeOut(CachePutJob objCacheJob)
        {
            try
            {
                // The check compares exact runtime types, so instances of derived classes do not
                // satisfy it. When it passes, the key's expiry is reset to the job's timeout.
                if (objCacheJob.Value != null && objCacheJob.Value.GetType() == typeof(WrappedCacheObject))
                {
                    var database = GetDatabase();
                    database.KeyExpire(objCacheJob.Job.FormattedKey, objCacheJob.GetTimeOut());
                }
            }
            catch (Exception ex)
            {
                ProcessException(ex, "Redis Exception", true);
            }
        }


        public override void Stop()
        {
            // The lock is released first, through Redlock's own connections. Clearing the adapter,
            // multiplexer and configuration makes the next AddCallBack, Redis or Configuration
            // access rebuild them from current settings.
            base.Stop();
            this.ReleaseLock();
            this._CallbackAdapter = null;
            // Copying the field to a local means the null check and Dispose act on the same
            // instance.
            var connMpx = this._Redis;
            if (connMpx != null)
            {
                connMpx.Dispose();
                this._Redis = null;
            }
            this._Configuration = null;
        }

        /// <summary>
        /// Nothing is created: items are stored as plain keys in the configured database.
        /// </summary>
        public override void CreateRegion(CacheJob objCacheJob)
        {

        }


        /// <summary>
        /// Flushes the whole configured database on every configured endpoint, removing all keys in
        /// it, not only one region's. FlushDatabase is an admin command, so it needs AllowAdmin
        /// enabled. Errors here are not caught.
        /// </summary>
        public override void ClearRegion(CacheJob objCacheJob)
        {
            var endPoints = Redis.GetEndPoints(true);
            foreach (EndPoint endPoint in endPoints)
            {
                IServer server = Redis.GetServer(endPoint);
                server.FlushDatabase(SpecificClusterSettings.DbNumber, CommandFlags.None);
            }

        }

        public override void DeleteRegion(CacheJob objCacheJob)
        {
            // Same effect as ClearRegion: the database is flushed.
            ClearRegion(objCacheJob);
        }

        #endregion

        private bool GetLock(string lockKey, TimeSpan timeOut)
        {
            // The lock handle is kept in the single _Lock field, which ReleaseLock frees.
            return this.Redlock.Lock(lockKey, timeOut, out _Lock);
        }

        private void ReleaseLock()
        {
            // Does nothing when no lock is held. Otherwise it unlocks and clears the handle, so
            // repeated calls, such as from Stop, do no harm.
            if (_Lock != null)
            {
                this.Redlock.Unlock(_Lock);
                _Lock = null;
            }
        }
    }
}
