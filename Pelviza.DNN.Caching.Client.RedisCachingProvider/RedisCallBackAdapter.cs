/*
 * Turns Redis pub/sub messages into cache-removal callbacks. RedisClientProvider.AddCallBack
 * subscribes ProcessMessage to channels chosen by the cluster's CallbackMode. Each message is
 * checked against that mode. When it denotes a removal, its payload is passed as the key to the
 * base adapter's OnCacheNotificationCallBack with reason Removed. Any exception, including an
 * unknown mode, goes to the provider's ProcessException instead of escaping into the subscriber.
 */
using System;
using System.Text.RegularExpressions;
using System.Web.Caching;
using Pelviza.DNN.Caching;
using StackExchange.Redis;

namespace Pelviza.DNN.Caching.Client.RedisCachingProvider
{
    public class RedisCallBackAdapter : CacheCallBackAdapter
    {

        /// <summary>
        /// Matches keyevent channels and captures the event name, e.g. "__keyevent@0__:del" yields
        /// command "del". Keyspace channels such as "__keyspace@0__:somekey" do not match and are
        /// ignored.
        /// </summary>
        private static Regex _KeySpaceRegex = new Regex(@"__keyevent\@\d+__\:(?<command>.+)", RegexOptions.Compiled | RegexOptions.CultureInvariant);


        private RedisClientProvider _RedisProvider;


        public RedisCallBackAdapter(CacheItemRemovedCallback itemRemovedCallBack, RedisClientProvider provider)
            : base(itemRemovedCallBack)
        {
            _RedisProvider = provider;
        }

        public void ProcessMessage(RedisChannel redisChannel, RedisValue redisValue)
        {
            try
            {
                var channel = redisChannel.ToString();
                var message = redisValue.ToString();
                switch (_RedisProvider.SpecificClusterSettings.CallbackMode)
                {
                    case RedisCallbackMode.CustomChannel:
                        if (channel.StartsWith(_RedisProvider.SpecificClusterSettings.CallbackChannel))
                        {

                            // With fingerprinting on, the channel suffix after "CallbackChannel:"
                            // is compared with this process's Guid, so the removals this process
                            // published itself are skipped. With it off, every message on the
                            // channel is handled.
                            if ((!_RedisProvider.SpecificClusterSettings.CallbackChannelIncludeFingerPrint) || RedisClientProvider.Guid.ToString() != channel.Replace(_RedisProvider.SpecificClusterSettings.CallbackChannel + ":", ""))
                            {
                                base.OnCacheNotificationCallBack(message, null, CacheItemRemovedReason.Removed);
                            }
                        }
                        break;
                    case RedisCallbackMode.KeyspaceNotifications:
                        var match = _KeySpaceRegex.Match(channel);
                        if (match.Success)
                        {
                            // Of all keyevent commands, only del raises a callback. For keyevent
                            // notifications the message is the deleted key's name.
                            var command = match.Groups["command"].Value.ToLowerInvariant();
                            switch (command)
                            {
                                case "del":
                                    base.OnCacheNotificationCallBack(message, null, CacheItemRemovedReason.Removed);
                                    break;
                            }
                        }
                        break;
                    default:
                        // Thrown only for an unknown mode, and caught below like any other error.
                        throw new ArgumentOutOfRangeException();
                }
            }
            catch (Exception ex)
            {
                _RedisProvider.ProcessException(ex, "Redis Exception", true);
            }
        }
    }

}
