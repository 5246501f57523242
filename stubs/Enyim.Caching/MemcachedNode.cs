// Stands in for the server connections of the Enyim.Caching memcached client library (one pool of TCP
// connections per memcached server, with dead-server skipping), which no package registry serves here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Enyim.Caching.Configuration;

namespace Enyim.Caching.Memcached
{
    /// <summary>An answer from the server that the protocol does not allow here: the connection is dropped.</summary>
    internal sealed class ProtocolException : Exception
    {
        public ProtocolException(string message) : base(message) { }
    }

    /// <summary>One server: a pool of idle connections and the time until which it is considered dead.</summary>
    internal sealed class MemcachedNode
    {
        private readonly IPEndPoint _endPoint;
        private readonly SocketPoolConfiguration _pool;
        private readonly Stack<Connection> _idle = new Stack<Connection>();
        private DateTime _deadUntil = DateTime.MinValue;

        public MemcachedNode(IPEndPoint endPoint, SocketPoolConfiguration pool)
        {
            _endPoint = endPoint;
            _pool = pool;
        }

        public bool IsAlive { get { lock (_idle) return DateTime.UtcNow >= _deadUntil; } }

        /// <summary>
        /// Runs one exchange on a connection; False when the server is dead or a network failure made it so (dead
        /// for DeadTimeout). A pooled connection that fails is retried once on a new one (the server may have
        /// restarted). An unexpected answer drops the connection only and gives default(T).
        /// </summary>
        public bool TryExecute<T>(Func<Connection, T> exchange, out T result)
        {
            result = default(T);
            for (int attempt = 0; attempt < 2; attempt++)
            {
                if (!IsAlive) return false;
                Connection connection = TakeIdle();
                bool pooled = connection != null;
                try
                {
                    if (connection == null) connection = new Connection(_endPoint, _pool);
                    result = exchange(connection);
                    Release(connection);
                    return true;
                }
                catch (ProtocolException)
                {
                    connection?.Dispose();
                    return true;
                }
                catch (Exception ex) when (ex is IOException || ex is SocketException || ex is ObjectDisposedException)
                {
                    connection?.Dispose();
                    DropIdle();
                    if (pooled) continue;
                    lock (_idle) _deadUntil = DateTime.UtcNow + _pool.DeadTimeout;
                    return false;
                }
            }
            return false;
        }

        private Connection TakeIdle()
        {
            lock (_idle) return _idle.Count > 0 ? _idle.Pop() : null;
        }

        private void Release(Connection connection)
        {
            lock (_idle)
            {
                if (_idle.Count < _pool.MaxPoolSize)
                {
                    _idle.Push(connection);
                    return;
                }
            }
            connection.Dispose();
        }

        private void DropIdle()
        {
            lock (_idle)
            {
                while (_idle.Count > 0) _idle.Pop().Dispose();
            }
        }
    }

    /// <summary>A TCP connection to memcached with line and block reads for the text protocol.</summary>
    internal sealed class Connection : IDisposable
    {
        private const int MaxLine = 64 * 1024;
        private readonly Socket _socket;
        private readonly NetworkStream _stream;
        private readonly byte[] _buffer = new byte[16 * 1024];
        private int _pos, _len;

        public Connection(IPEndPoint endPoint, SocketPoolConfiguration pool)
        {
            _socket = new Socket(endPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            {
                NoDelay = true,
                ReceiveTimeout = Milliseconds(pool.ReceiveTimeout),
                SendTimeout = Milliseconds(pool.ConnectionTimeout)
            };
            try
            {
                IAsyncResult connecting = _socket.BeginConnect(endPoint, null, null);
                if (!connecting.AsyncWaitHandle.WaitOne(Milliseconds(pool.ConnectionTimeout)))
                    throw new SocketException((int)SocketError.TimedOut);
                _socket.EndConnect(connecting);
            }
            catch
            {
                _socket.Close();
                throw;
            }
            _stream = new NetworkStream(_socket, true);
        }

        /// <summary>A time-out in milliseconds, -1 (none) for zero or less.</summary>
        private static int Milliseconds(TimeSpan value)
        {
            return value <= TimeSpan.Zero ? -1 : (int)Math.Min(int.MaxValue, Math.Ceiling(value.TotalMilliseconds));
        }

        public void Write(byte[] data)
        {
            _stream.Write(data, 0, data.Length);
        }

        /// <summary>The next line, without its CR LF, decoded as UTF-8.</summary>
        public string ReadLine()
        {
            var line = new MemoryStream();
            while (true)
            {
                if (_pos == _len) Fill();
                int end = Array.IndexOf(_buffer, (byte)'\n', _pos, _len - _pos);
                int stop = end < 0 ? _len : end;
                line.Write(_buffer, _pos, stop - _pos);
                _pos = end < 0 ? _len : end + 1;
                if (line.Length > MaxLine) throw new ProtocolException("Line too long.");
                if (end >= 0) break;
            }
            byte[] bytes = line.ToArray();
            int count = bytes.Length > 0 && bytes[bytes.Length - 1] == '\r' ? bytes.Length - 1 : bytes.Length;
            return Encoding.UTF8.GetString(bytes, 0, count);
        }

        public byte[] ReadBytes(int count)
        {
            var result = new byte[count];
            for (int done = 0; done < count;)
            {
                if (_pos == _len) Fill();
                int chunk = Math.Min(count - done, _len - _pos);
                Buffer.BlockCopy(_buffer, _pos, result, done, chunk);
                _pos += chunk;
                done += chunk;
            }
            return result;
        }

        private void Fill()
        {
            _pos = 0;
            _len = _stream.Read(_buffer, 0, _buffer.Length);
            if (_len <= 0)
            {
                _len = 0;
                throw new IOException("The server closed the connection.");
            }
        }

        public void Dispose()
        {
            _stream.Dispose();
        }
    }
}
