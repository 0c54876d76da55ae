/*
 * Hands out one loader per client base endpoint. Each loader is built through the supplied
 * delegate with a FilesLocalCache in a folder named after the endpoint's host. The loader is
 * disposed when RemoveLoader brings the usage count back to zero. CreateLoader and RemoveLoader
 * both work under the same lock.
 */
using HistoryGateway.Client.Business.Http;
using System;
using System.Collections.Generic;
using System.IO;

namespace ZalteVik.Misc
{
    internal class FilesLoaderFactory<TLoader>
        where TLoader : class, IDisposable
    {
        private readonly Func<QCacheClient, IFilesLocalCache, TLoader> loaderCtorFunc;
        private readonly IDictionary<string, TLoader> loadersByUrlCache;
        private readonly object loadersLocker;

        /// <summary>
        /// A single counter shared across all endpoints. Each CreateLoader increments it, and each
        /// RemoveLoader for a known URL decrements it.
        /// </summary>
        private int usageCounter;

        internal FilesLoaderFactory(Func<QCacheClient, IFilesLocalCache, TLoader> loaderCtorFunc)
        {
            this.loaderCtorFunc = loaderCtorFunc;
            this.loadersByUrlCache = new Dictionary<string, TLoader>();
            this.loadersLocker = new object();
        }

        public TLoader CreateLoader(QCacheClient qCacheClient)
        {
            // Without a delegate, every call returns null and the counter is left unchanged.
            if (this.loaderCtorFunc == null)
                return default;

            TLoader result;

            lock (this.loadersLocker)
            {
                if (!this.loadersByUrlCache.TryGetValue(qCacheClient.BaseEndpoint, out result))
                {
                    // Example: an endpoint whose host is h gives the folder Quantower\h, which
                    // FilesLocalCache places under its temp root.
                    var folderName = Path.Combine("Quantower", new Uri(qCacheClient.BaseEndpoint).Host);
                    this.loadersByUrlCache.Add(
                        qCacheClient.BaseEndpoint, result = this.loaderCtorFunc(qCacheClient, new FilesLocalCache(folderName)));
                }

                ++this.usageCounter;
            }

            return result;
        }

        public void RemoveLoader(string url)
        {
            TLoader loaderToDispose = null;

            lock (this.loadersLocker)
            {
                // An unknown URL is ignored and the counter is left unchanged.
                if (!this.loadersByUrlCache.TryGetValue(url, out var loader))
                    return;

                --this.usageCounter;

                if (this.usageCounter == 0)
                {
                    this.loadersByUrlCache.Remove(url);
                    loaderToDispose = loader;
                }
            }

            // Dispose runs outside the lock, so a slow disposal does not block other callers.
            loaderToDispose?.Dispose();
        }
    }
}
