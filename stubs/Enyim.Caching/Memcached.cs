// Stands in for the Enyim.Caching memcached client library's Enyim.Caching.Memcached types (store modes, node
// locators, key transformers, transcoder), which no package registry serves here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Crypto.Digests;

namespace Enyim.Caching.Memcached
{
    public enum StoreMode
    {
        /// <summary>Store whether or not the key exists.</summary>
        Set,
        /// <summary>Store only when the key does not exist yet.</summary>
        Add
    }

    /// <summary>Picks the server(s) for a key, in the order to try them.</summary>
    public interface IMemcachedNodeLocator
    {
        void Initialize(IList<IPEndPoint> servers);

        /// <summary>Indexes into the server list, best first; the client takes the first server that is alive.</summary>
        IEnumerable<int> Locate(string key);
    }

    /// <summary>Always the first server (no failover).</summary>
    public class SingleNodeLocator : IMemcachedNodeLocator
    {
        private int _count;

        public void Initialize(IList<IPEndPoint> servers) { _count = servers.Count; }

        public IEnumerable<int> Locate(string key) { return _count > 0 ? new[] { 0 } : new int[0]; }
    }

    /// <summary>
    /// Consistent hashing: each server has points on a ring, a key goes to the server of the first point at or
    /// after the key's hash; while that server is dead, the next distinct servers along the ring are used.
    /// </summary>
    public class DefaultNodeLocator : IMemcachedNodeLocator
    {
        private const int PointsPerServer = 100;
        private uint[] _points = new uint[0];
        private int[] _owners = new int[0];
        private int _count;

        public void Initialize(IList<IPEndPoint> servers)
        {
            _count = servers.Count;
            var ring = new List<KeyValuePair<uint, int>>();
            for (int i = 0; i < servers.Count; i++)
                for (int p = 0; p < PointsPerServer; p++)
                    ring.Add(new KeyValuePair<uint, int>(Hash(servers[i] + "-" + p), i));
            ring.Sort((a, b) => a.Key.CompareTo(b.Key));
            _points = ring.ConvertAll(r => r.Key).ToArray();
            _owners = ring.ConvertAll(r => r.Value).ToArray();
        }

        public IEnumerable<int> Locate(string key)
        {
            if (_count == 0) yield break;
            int start = Array.BinarySearch(_points, Hash(key));
            if (start < 0) start = ~start;
            var seen = new bool[_count];
            int found = 0;
            for (int i = 0; i < _points.Length && found < _count; i++)
            {
                int owner = _owners[(start + i) % _points.Length];
                if (seen[owner]) continue;
                seen[owner] = true;
                found++;
                yield return owner;
            }
        }

        /// <summary>FNV-1a over the UTF-8 bytes, then a final mix to spread nearby strings over the ring.</summary>
        private static uint Hash(string text)
        {
            uint h = 2166136261;
            foreach (byte b in Encoding.UTF8.GetBytes(text)) h = (h ^ b) * 16777619;
            h ^= h >> 16; h *= 0x85ebca6b; h ^= h >> 13; h *= 0xc2b2ae35; h ^= h >> 16;
            return h;
        }
    }

    /// <summary>Turns the caller's key into the key sent to memcached.</summary>
    public interface IMemcachedKeyTransformer
    {
        string Transform(string key);
    }

    /// <summary>The key unchanged (memcached refuses keys with spaces or control characters, or over 250 bytes).</summary>
    public class DefaultKeyTransformer : IMemcachedKeyTransformer
    {
        public string Transform(string key) { return key; }
    }

    /// <summary>Base64 of the key's UTF-8 bytes: any characters allowed, 4/3 longer.</summary>
    public class Base64KeyTransformer : IMemcachedKeyTransformer
    {
        public string Transform(string key) { return Convert.ToBase64String(Encoding.UTF8.GetBytes(key)); }
    }

    /// <summary>Lower-case hex SHA-1 of the key's UTF-8 bytes (40 characters, any key length).</summary>
    public class SHA1KeyTransformer : IMemcachedKeyTransformer
    {
        public string Transform(string key)
        {
            using (var sha = SHA1.Create()) return Hex(sha.ComputeHash(Encoding.UTF8.GetBytes(key)));
        }

        internal static string Hex(byte[] bytes)
        {
            var sb = new StringBuilder(bytes.Length * 2);
            foreach (byte b in bytes) sb.Append(b.ToString("x2"));
            return sb.ToString();
        }
    }

    /// <summary>Lower-case hex Tiger digest (BouncyCastle) of the key's UTF-8 bytes (48 characters).</summary>
    public class TigerHashKeyTransformer : IMemcachedKeyTransformer
    {
        public string Transform(string key)
        {
            byte[] input = Encoding.UTF8.GetBytes(key);
            var tiger = new TigerDigest();
            tiger.BlockUpdate(input, 0, input.Length);
            var output = new byte[tiger.GetDigestSize()];
            tiger.DoFinal(output, 0);
            return SHA1KeyTransformer.Hex(output);
        }
    }

    /// <summary>Turns values into the bytes and flags memcached stores, and back.</summary>
    public interface ITranscoder
    {
        byte[] Serialize(object value, out uint flags);
        object Deserialize(byte[] data, uint flags);
    }

    /// <summary>
    /// Flags: 0 = BinaryFormatter, 1 = byte[] as is, 2 = string as UTF-8, 3 = null.
    /// Serializing a value that is not serializable throws SerializationException.
    /// </summary>
    public class DefaultTranscoder : ITranscoder
    {
        private const uint Binary = 0, Bytes = 1, Text = 2, Null = 3;

        public byte[] Serialize(object value, out uint flags)
        {
            switch (value)
            {
                case null: flags = Null; return new byte[0];
                case byte[] bytes: flags = Bytes; return bytes;
                case string text: flags = Text; return Encoding.UTF8.GetBytes(text);
            }
            flags = Binary;
            using (var ms = new MemoryStream())
            {
                new BinaryFormatter().Serialize(ms, value);
                return ms.ToArray();
            }
        }

        public object Deserialize(byte[] data, uint flags)
        {
            switch (flags)
            {
                case Null: return null;
                case Bytes: return data;
                case Text: return Encoding.UTF8.GetString(data);
            }
            using (var ms = new MemoryStream(data)) return new BinaryFormatter().Deserialize(ms);
        }
    }
}
