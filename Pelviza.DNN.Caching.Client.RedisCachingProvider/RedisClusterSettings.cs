/*
 * Holds the Redis-specific cluster options that RedisClientProvider reads. Most are copied into
 * its ConfigurationOptions, and the callback fields select how removal notifications are published
 * and received. The class is marked Serializable, and its version and dictionary properties use
 * serializable wrapper types.
 */
using Pelviza.ComponentModel;
using Pelviza.Collections;
using System;
using Pelviza.DNN.UI.Attributes;
using DotNetNuke.UI.WebControls;
using StackExchange.Redis;

namespace Pelviza.DNN.Caching.Client.RedisCachingProvider
{
    [Serializable]
    public class RedisClusterSettings : CachingClusterSettings
    {
        /// <summary>
        /// Defaults give database 0, CustomChannel callbacks on "Pelviza:Remove" with
        /// fingerprinting, a 1000 ms sync timeout, a 4096 write buffer, an empty command map, no
        /// proxy, and 2.8.0 as the assumed server version.
        /// </summary>
        public RedisClusterSettings()
        {
            ClientName = "DNN Redis Client";
            DbNumber = 0;
            KeepAlive = -1;
            CallbackMode = RedisCallbackMode.CustomChannel;
            CallbackChannel = "Pelviza:Remove";
            CallbackChannelIncludeFingerPrint = true;
            SyncTimeout = 1000;

            CommandMap = new SerializableDictionary<string, string>();

            TieBreaker = "__Booksleeve_TieBreak";
            WriteBuffer = 4096;
            RedisVersion = new Version(2, 8, 0);
            Proxy = Proxy.None;
        }


        [SortOrder(0)]
        [ExtendedCategory("RedisSettings")]
        public string ClientName { get; set; }

        /// <summary>
        /// Chooses the database for reads, writes and flushes, and the number placed in the
        /// keyevent channel names.
        /// </summary>
        [ExtendedCategory("RedisSettings")]
        public int DbNumber { get; set; }

        [ExtendedCategory("RedisSettings")]
        public string Password { get; set; }

        [ExtendedCategory("RedisSettings")]
        public RedisCallbackMode CallbackMode { get; set; }

        [ConditionalVisible("CallbackMode", false, true, RedisCallbackMode.CustomChannel)]
        [ExtendedCategory("RedisSettings")]
        public string CallbackChannel { get; set; }

        /// <summary>
        /// When true, publishers append their process Guid to the channel and subscribers use a
        /// pattern, so a process ignores its own removals.
        /// </summary>
        [ConditionalVisible("CallbackMode", false, true, RedisCallbackMode.CustomChannel)]
        [ExtendedCategory("RedisSettings")]
        public bool CallbackChannelIncludeFingerPrint { get; set; }

        [ExtendedCategory("RedisSettings")]
        public int KeepAlive { get; set; }

        [ExtendedCategory("RedisSettings")]
        public int SyncTimeout { get; set; }

        [ExtendedCategory("RedisSettings")]
        public string TieBreaker { get; set; }

        [ExtendedCategory("RedisSettings")]
        public int WriteBuffer { get; set; }

        [ExtendedCategory("RedisSettings")]
        public bool UseSsl { get; set; }

        /// <summary>
        /// Applied only when non-empty. Ssl itself follows UseSsl.
        /// </summary>
        [ConditionalVisible("UseSsl")]
        [ExtendedCategory("RedisSettings")]
        public string SslHost { get; set; }

        [ExtendedCategory("RedisSettings")]
        public bool AllowAdmin { get; set; }

        [ExtendedCategory("RedisSettings")]
        public bool AbortOnConnectFail { get; set; }

        [ExtendedCategory("RedisSettings")]
        public Proxy Proxy { get; set; }

        /// <summary>
        /// Passed to the client as DefaultVersion.
        /// </summary>
        [ExtendedCategory("RedisSettings")]
        public SerializableVersion RedisVersion { get; set; }

        /// <summary>
        /// Passed whole to CommandMap.Create when the configuration is built.
        /// </summary>
        [ExtendedCategory("RedisSettings")]
        public SerializableDictionary<string, string> CommandMap { get; set; }

        [ExtendedCategory("RedisSettings")]
        public string ChannelPrefix { get; set; }

        [ExtendedCategory("RedisSettings")]
        public string ConfigurationChannel { get; set; }

        [ExtendedCategory("RedisSettings")]
        public bool ResolveDns { get; set; }

        [ExtendedCategory("RedisSettings")]
        public string ServiceName { get; set; }
    }
}
