/*
 * Selects how removals reach RedisCallBackAdapter: a published custom channel, or server keyevent
 * notifications.
 */
namespace Pelviza.DNN.Caching.Client.RedisCachingProvider
{
    public enum RedisCallbackMode
    {
        CustomChannel,
        KeyspaceNotifications
    }
}
