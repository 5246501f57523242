// Stands in for the configuration types of the Enyim.Caching memcached client library
// (MemcachedClientConfiguration and its socket pool settings), which no package registry serves here.
using System;
using System.Collections.Generic;
using System.Net;

namespace Enyim.Caching.Configuration
{
    /// <summary>What a MemcachedClient is built from: servers, strategies (as types) and socket pool.</summary>
    public class MemcachedClientConfiguration
    {
        /// <summary>An Enyim.Caching.Memcached.IMemcachedNodeLocator type; DefaultNodeLocator when null.</summary>
        public Type NodeLocator { get; set; } = typeof(Memcached.DefaultNodeLocator);

        /// <summary>An Enyim.Caching.Memcached.IMemcachedKeyTransformer type; DefaultKeyTransformer when null.</summary>
        public Type KeyTransformer { get; set; } = typeof(Memcached.DefaultKeyTransformer);

        /// <summary>An Enyim.Caching.Memcached.ITranscoder type; DefaultTranscoder when null.</summary>
        public Type Transcoder { get; set; } = typeof(Memcached.DefaultTranscoder);

        public SocketPoolConfiguration SocketPool { get; } = new SocketPoolConfiguration();

        public IList<IPEndPoint> Servers { get; } = new List<IPEndPoint>();
    }

    /// <summary>Connection settings applied to every server's pool.</summary>
    public class SocketPoolConfiguration
    {
        /// <summary>Stored only: connections are opened on demand.</summary>
        public int MinPoolSize { get; set; } = 10;

        /// <summary>Most idle connections kept per server; more may be open at once under load.</summary>
        public int MaxPoolSize { get; set; } = 20;

        /// <summary>Limit for opening a connection (and for sending on it).</summary>
        public TimeSpan ConnectionTimeout { get; set; } = TimeSpan.FromSeconds(10);

        /// <summary>Limit for each wait on a server's answer.</summary>
        public TimeSpan ReceiveTimeout { get; set; } = TimeSpan.FromSeconds(10);

        /// <summary>How long a server that failed is skipped before it is tried again.</summary>
        public TimeSpan DeadTimeout { get; set; } = TimeSpan.FromSeconds(10);
    }
}
