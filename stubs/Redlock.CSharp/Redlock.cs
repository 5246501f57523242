// Stands in for the Redlock.CSharp library (a distributed lock by the Redlock algorithm over StackExchange.Redis),
// which no package registry serves here.
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using StackExchange.Redis;

namespace Redlock.CSharp
{
    /// <summary>A lock held: the key, the random value that marks it as ours, and how long it is sure to hold.</summary>
    public class Lock
    {
        public Lock(RedisKey resource, RedisValue value, TimeSpan validity)
        {
            Resource = resource;
            Value = value;
            Validity = validity;
        }

        public RedisKey Resource { get; }
        public RedisValue Value { get; }
        public TimeSpan Validity { get; }
    }

    /// <summary>
    /// The Redlock algorithm over independent Redis servers, one connection each: a lock is held when a majority
    /// stored the resource key (NX, with the time-to-live) within the time-to-live, less the time taken and a
    /// clock-drift allowance. A server
    /// that is not connected counts as a refusal at once, and one that fails or times out as a refusal too.
    /// </summary>
    public class Redlock
    {
        private const int RetryCount = 3;
        private const int MaxRetryDelayMs = 200;
        private const double ClockDriftFactor = 0.01;
        private const string UnlockScript =
            "if redis.call('get', KEYS[1]) == ARGV[1] then return redis.call('del', KEYS[1]) else return 0 end";

        private readonly ConnectionMultiplexer[] _connections;
        private readonly Random _random = new Random();

        public Redlock(params ConnectionMultiplexer[] connections)
        {
            _connections = connections ?? new ConnectionMultiplexer[0];
        }

        private int Quorum { get { return _connections.Length / 2 + 1; } }

        /// <summary>True with <paramref name="lockObject"/> set when the lock was taken; False and null otherwise.</summary>
        public bool Lock(string resource, TimeSpan ttl, out Lock lockObject)
        {
            lockObject = null;
            if (ttl <= TimeSpan.Zero) throw new ArgumentOutOfRangeException(nameof(ttl), "The time-to-live must be positive.");
            RedisValue value = Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            TimeSpan drift = TimeSpan.FromMilliseconds(ttl.TotalMilliseconds * ClockDriftFactor + 2);
            for (int attempt = 0; attempt < RetryCount; attempt++)
            {
                var watch = Stopwatch.StartNew();
                int locked = _connections.Count(c => LockInstance(c, resource, value, ttl));
                TimeSpan validity = ttl - watch.Elapsed - drift;
                if (locked >= Quorum && validity > TimeSpan.Zero)
                {
                    lockObject = new Lock(resource, value, validity);
                    return true;
                }
                foreach (var connection in _connections) UnlockInstance(connection, resource, value);
                if (attempt < RetryCount - 1)
                {
                    int delay;
                    lock (_random) delay = _random.Next(MaxRetryDelayMs);
                    Thread.Sleep(delay);
                }
            }
            return false;
        }

        /// <summary>Deletes the key on each server where it still holds this lock's value.</summary>
        public void Unlock(Lock lockObject)
        {
            if (lockObject == null) return;
            foreach (var connection in _connections) UnlockInstance(connection, lockObject.Resource, lockObject.Value);
        }

        private static bool LockInstance(ConnectionMultiplexer connection, RedisKey resource, RedisValue value, TimeSpan ttl)
        {
            if (!connection.IsConnected) return false; // not waiting for a server that is down
            try
            {
                return connection.GetDatabase().StringSet(resource, value, ttl, When.NotExists);
            }
            catch (Exception ex) when (ex is RedisException || ex is TimeoutException || ex is ObjectDisposedException)
            {
                return false;
            }
        }

        private static void UnlockInstance(ConnectionMultiplexer connection, RedisKey resource, RedisValue value)
        {
            if (!connection.IsConnected) return;
            try
            {
                connection.GetDatabase().ScriptEvaluate(UnlockScript, new[] { resource }, new[] { value });
            }
            catch (Exception ex) when (ex is RedisException || ex is TimeoutException || ex is ObjectDisposedException)
            {
                // An unreachable server's key expires by its time-to-live.
            }
        }
    }
}
