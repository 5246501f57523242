// Stands in for the DotNetNuke platform's DotNetNuke.Services.Cache.CachingProvider and DNNCacheDependency:
// the base class a caching provider overrides, and the platform's wrapper of a cache dependency.
using System;
using System.Collections;
using System.Web.Caching;

namespace DotNetNuke.Services.Cache
{
    public abstract class CachingProvider
    {
        public abstract object Add(string key, object value, CacheDependency dependencies, DateTime absoluteExpiration, TimeSpan slidingExpiration, CacheItemPriority priority, CacheItemRemovedCallback onRemoveCallback);

        public abstract IDictionaryEnumerator GetEnumerator();

        public abstract object GetItem(string cacheKey);

        public abstract object GetPersistentCacheItem(string cacheKey, Type objType);

        public abstract void Insert(string cacheKey, object objObject, bool persistAppRestart);

        public abstract void Insert(string cacheKey, object objObject, CacheDependency objDependency, bool persistAppRestart);

        public abstract void Insert(string cacheKey, object objObject, CacheDependency objDependency, DateTime absoluteExpiration, TimeSpan slidingExpiration, bool persistAppRestart);

        public abstract void Insert(string cacheKey, object objObject, CacheDependency objDependency, DateTime absoluteExpiration, TimeSpan slidingExpiration, CacheItemPriority priority, CacheItemRemovedCallback onRemoveCallback, bool persistAppRestart);

        /// <summary>The DNN 5+ overload; by default unwraps the dependency and inserts without persisting.</summary>
        public virtual void Insert(string cacheKey, object objObject, DNNCacheDependency objDependency, DateTime absoluteExpiration, TimeSpan slidingExpiration, CacheItemPriority priority, CacheItemRemovedCallback onRemoveCallback)
        {
            Insert(cacheKey, objObject, objDependency == null ? null : objDependency.SystemCacheDependency, absoluteExpiration, slidingExpiration, priority, onRemoveCallback, false);
        }

        public abstract string PurgeCache();

        public abstract void Remove(string cacheKey);

        public abstract void RemovePersistentCacheItem(string cacheKey);
    }

    public class DNNCacheDependency
    {
        public DNNCacheDependency(CacheDependency systemCacheDependency)
        {
            SystemCacheDependency = systemCacheDependency;
        }

        public CacheDependency SystemCacheDependency { get; }
    }
}
