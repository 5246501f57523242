// Stands in for the Enyim.Caching memcached client library's MemcachedClient, which no package registry serves
// here: it speaks memcached's text protocol over TCP (get/gets, set/add/cas, delete).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Enyim.Caching.Configuration;
using Enyim.Caching.Memcached;
using static System.FormattableString;

namespace Enyim.Caching
{
    /// <summary>
    /// A memcached client. A dead or unreachable server, an invalid key (empty, over 250 bytes, or with spaces or
    /// control characters once transformed) or an item that cannot be deserialized give a miss or False, never an
    /// exception; a value the transcoder cannot serialize throws.
    /// </summary>
    public class MemcachedClient
    {
        private const int MaxRelativeSeconds = 60 * 60 * 24 * 30;
        private const int KeysPerGet = 100;
        private static readonly DateTime UnixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        private readonly MemcachedNode[] _nodes;
        private readonly IMemcachedNodeLocator _locator;
        private readonly IMemcachedKeyTransformer _keyTransformer;
        private readonly ITranscoder _transcoder;

        public MemcachedClient(MemcachedClientConfiguration configuration)
        {
            var servers = configuration.Servers.ToList();
            _nodes = servers.Select(s => new MemcachedNode(s, configuration.SocketPool)).ToArray();
            _locator = (IMemcachedNodeLocator)Activator.CreateInstance(configuration.NodeLocator ?? typeof(DefaultNodeLocator));
            _locator.Initialize(servers);
            _keyTransformer = (IMemcachedKeyTransformer)Activator.CreateInstance(configuration.KeyTransformer ?? typeof(DefaultKeyTransformer));
            _transcoder = (ITranscoder)Activator.CreateInstance(configuration.Transcoder ?? typeof(DefaultTranscoder));
        }

        /// <summary>The item, or default(T) on a miss or when the item is not a T.</summary>
        public T Get<T>(string key)
        {
            return key != null && Fetch(new[] { key }, null).TryGetValue(key, out object value) && value is T typed
                ? typed : default(T);
        }

        /// <summary>The items found, under the keys as given.</summary>
        public IDictionary<string, object> Get(IEnumerable<string> keys)
        {
            return Fetch(keys, null);
        }

        /// <summary>The items found, and the CAS value of each, under the keys as given.</summary>
        public IDictionary<string, object> Get(IEnumerable<string> keys, out IDictionary<string, ulong> casValues)
        {
            var cas = new Dictionary<string, ulong>();
            casValues = cas;
            return Fetch(keys, cas);
        }

        public bool Store(StoreMode mode, string key, object value)
        {
            return Write(mode == StoreMode.Add ? "add" : "set", key, value, 0, null);
        }

        public bool Store(StoreMode mode, string key, object value, DateTime expiresAt)
        {
            return Write(mode == StoreMode.Add ? "add" : "set", key, value, Expiration(expiresAt), null);
        }

        public bool Store(StoreMode mode, string key, object value, TimeSpan validFor)
        {
            return Write(mode == StoreMode.Add ? "add" : "set", key, value, Expiration(validFor), null);
        }

        /// <summary>Stores only if the item's CAS value is still <paramref name="cas"/>.</summary>
        public bool CheckAndSet(string key, object value, ulong cas)
        {
            return Write("cas", key, value, 0, cas);
        }

        public bool CheckAndSet(string key, object value, ulong cas, DateTime expiresAt)
        {
            return Write("cas", key, value, Expiration(expiresAt), cas);
        }

        public bool CheckAndSet(string key, object value, ulong cas, TimeSpan validFor)
        {
            return Write("cas", key, value, Expiration(validFor), cas);
        }

        public bool Remove(string key)
        {
            string sent = Transform(key);
            if (sent == null) return false;
            byte[] command = Encoding.UTF8.GetBytes("delete " + sent + "\r\n");
            return Run(sent, c =>
            {
                c.Write(command);
                string answer = c.ReadLine();
                if (answer == "DELETED") return true;
                if (answer == "NOT_FOUND") return false;
                throw new ProtocolException(answer);
            });
        }

        /// <summary>Absolute unix time; 0 (no expiry) for DateTime.MaxValue or past 2038; -1 (expired) if past.</summary>
        private static long Expiration(DateTime expiresAt)
        {
            if (expiresAt == DateTime.MaxValue) return 0;
            double seconds = Math.Ceiling((expiresAt.ToUniversalTime() - UnixEpoch).TotalSeconds);
            if (seconds <= UnixNow()) return -1;
            return seconds > int.MaxValue ? 0 : (long)seconds;
        }

        /// <summary>Seconds (0 = no expiry); beyond 30 days memcached wants an absolute unix time instead.</summary>
        private static long Expiration(TimeSpan validFor)
        {
            if (validFor == TimeSpan.Zero) return 0;
            if (validFor < TimeSpan.Zero) return -1;
            double seconds = Math.Ceiling(validFor.TotalSeconds);
            if (seconds <= MaxRelativeSeconds) return (long)seconds;
            seconds += UnixNow();
            return seconds > int.MaxValue ? 0 : (long)seconds;
        }

        private static long UnixNow()
        {
            return (long)(DateTime.UtcNow - UnixEpoch).TotalSeconds;
        }

        /// <summary>The key to send, or null when memcached would refuse it.</summary>
        private string Transform(string key)
        {
            if (string.IsNullOrEmpty(key)) return null;
            string sent = _keyTransformer.Transform(key);
            if (string.IsNullOrEmpty(sent)) return null;
            byte[] bytes = Encoding.UTF8.GetBytes(sent);
            return bytes.Length <= 250 && bytes.All(b => b > 32 && b != 127) ? sent : null;
        }

        /// <summary>The first server the locator gives that is alive, or null.</summary>
        private MemcachedNode Locate(string sentKey)
        {
            if (sentKey == null) return null;
            foreach (int index in _locator.Locate(sentKey))
                if (index >= 0 && index < _nodes.Length && _nodes[index].IsAlive) return _nodes[index];
            return null;
        }

        /// <summary>
        /// Runs the exchange on the key's server; if that server is found dead meanwhile, on the next one the
        /// locator gives (none with SingleNodeLocator). False when no server could answer.
        /// </summary>
        private bool Run(string sentKey, Func<Connection, bool> exchange)
        {
            for (int round = 0; round < _nodes.Length; round++)
            {
                MemcachedNode node = Locate(sentKey);
                if (node == null) return false;
                if (node.TryExecute(exchange, out bool result)) return result;
            }
            return false;
        }

        private bool Write(string verb, string key, object value, long expiration, ulong? cas)
        {
            string sent = Transform(key);
            if (sent == null) return false;
            byte[] data = _transcoder.Serialize(value, out uint flags);
            string header = Invariant($"{verb} {sent} {flags} {expiration} {data.Length}")
                + (cas.HasValue ? Invariant($" {cas.Value}") : "") + "\r\n";
            byte[] headerBytes = Encoding.UTF8.GetBytes(header);
            var command = new byte[headerBytes.Length + data.Length + 2];
            Buffer.BlockCopy(headerBytes, 0, command, 0, headerBytes.Length);
            Buffer.BlockCopy(data, 0, command, headerBytes.Length, data.Length);
            command[command.Length - 2] = (byte)'\r';
            command[command.Length - 1] = (byte)'\n';
            return Run(sent, c =>
            {
                c.Write(command);
                string answer = c.ReadLine();
                if (answer == "STORED") return true;
                if (answer == "NOT_STORED" || answer == "EXISTS" || answer == "NOT_FOUND") return false;
                throw new ProtocolException(answer); // e.g. SERVER_ERROR object too large for cache
            });
        }

        private struct RawItem
        {
            public string Key;
            public uint Flags;
            public byte[] Data;
            public ulong Cas;
        }

        /// <summary>
        /// One get (or gets, with <paramref name="casValues"/>) per server and batch of keys; the keys of a server
        /// that died meanwhile are asked again of the next server the locator gives.
        /// </summary>
        private IDictionary<string, object> Fetch(IEnumerable<string> keys, IDictionary<string, ulong> casValues)
        {
            var result = new Dictionary<string, object>();
            var pending = new Dictionary<string, string>(); // sent key -> key as given
            foreach (string key in keys ?? Enumerable.Empty<string>())
            {
                string sent = Transform(key);
                if (sent != null) pending[sent] = key;
            }
            string verb = casValues == null ? "get" : "gets";
            for (int round = 0; round <= _nodes.Length && pending.Count > 0; round++)
            {
                var retry = new Dictionary<string, string>();
                foreach (var group in pending.Keys.GroupBy(Locate).Where(g => g.Key != null))
                {
                    MemcachedNode node = group.Key;
                    var sentKeys = group.ToList();
                    for (int start = 0; start < sentKeys.Count; start += KeysPerGet)
                    {
                        var batch = sentKeys.Skip(start).Take(KeysPerGet).ToList();
                        byte[] command = Encoding.UTF8.GetBytes(verb + " " + string.Join(" ", batch) + "\r\n");
                        if (!node.TryExecute(c => ReadItems(c, command), out List<RawItem> items))
                        {
                            foreach (string sent in batch) retry[sent] = pending[sent];
                            continue;
                        }
                        foreach (RawItem item in items ?? new List<RawItem>())
                        {
                            if (!pending.TryGetValue(item.Key, out string original)) continue;
                            object value;
                            try { value = _transcoder.Deserialize(item.Data, item.Flags); }
                            catch (Exception) { continue; } // unreadable here (unknown type, other writer): a miss
                            result[original] = value;
                            if (casValues != null) casValues[original] = item.Cas;
                        }
                    }
                }
                pending = retry;
            }
            return result;
        }

        private static List<RawItem> ReadItems(Connection connection, byte[] command)
        {
            connection.Write(command);
            var items = new List<RawItem>();
            while (true)
            {
                string line = connection.ReadLine();
                if (line == "END") return items;
                string[] parts = line.Split(' ');
                if (parts.Length < 4 || parts[0] != "VALUE"
                    || !uint.TryParse(parts[2], out uint flags) || !int.TryParse(parts[3], out int length) || length < 0)
                    throw new ProtocolException(line);
                ulong cas = 0;
                if (parts.Length > 4 && !ulong.TryParse(parts[4], out cas)) throw new ProtocolException(line);
                byte[] data = connection.ReadBytes(length);
                if (connection.ReadLine().Length != 0) throw new ProtocolException("Data block not ended by CR LF.");
                items.Add(new RawItem { Key = parts[1], Flags = flags, Data = data, Cas = cas });
            }
        }
    }
}
