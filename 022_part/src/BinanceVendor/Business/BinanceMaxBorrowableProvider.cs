/*
 * Serves maximum-borrowable margin figures keyed by asset, or by asset within a pair, fetched
 * through the margin trading client. Each distinct key gets its own updatable data source. That
 * source is created on first request and kept in a dictionary. Its loader is a small request
 * object holding the provider and the key, which calls the client's max-borrowable query. Reads go
 * through that source with the connection cancellation token, so caching and refresh are left to
 * it; each source is built with a five-second interval.
 */
using System;
using System.Collections.Generic;
using System.Threading;

using 낙;

using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using BinanceAPI.Models.Trading;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BinanceVendor.Business
{
    public class BinanceMaxBorrowableProvider
    {
        private readonly IBinanceMarginTradingClient apiClient;
        private readonly CancellationToken connectionCancellation;

        /// <summary>
        /// One data source per key; entries are only ever added, so every asset or pair queried
        /// keeps its source for as long as the provider lives.
        /// </summary>
        private readonly IDictionary<BorrowableKey, UpdatableDataSource<BinanceMaxBorrowable>> dataSources;
        private readonly TimeSpan updateInterval;

        public BinanceMaxBorrowableProvider(
            IBinanceMarginTradingClient apiClient,
            CancellationToken connectionCancellation)
        {
            this.apiClient = apiClient;
            this.connectionCancellation = connectionCancellation;

            dataSources = new Dictionary<BorrowableKey, UpdatableDataSource<BinanceMaxBorrowable>>();
            // Passed to every data source created in GetOrCreateDataSource as its update interval.
            updateInterval = TimeSpan.FromSeconds(5);
        }

        #region BinanceMaxBorrowableProvider.cc

        /// <summary>
        /// Asset-only lookups build a key with a null pair, so all such calls for one asset share a
        /// single source, separate from any pair-specific source for that asset.
        /// </summary>
        public bool TryGet(string asset, out BinanceMaxBorrowable maxBorrowable)
            => TryGetCore(new BorrowableKey(null, asset), out maxBorrowable);

        public bool TryGet(string symbol, string asset, out BinanceMaxBorrowable maxBorrowable)
            => TryGetCore(new BorrowableKey(symbol, asset), out maxBorrowable);

        /// <summary>
        /// Returns false with a null result when no source is available or when TryGetData yields
        /// nothing under the connection token; true only when TryGetData succeeds.
        /// </summary>
        private bool TryGetCore(BorrowableKey key, out BinanceMaxBorrowable maxBorrowable)
        {
            maxBorrowable = null;

            var dataSource = GetOrCreateDataSource(key);

            if (dataSource is null)
                return false;

            if (dataSource.TryGetData(out var data, connectionCancellation))
            {
                maxBorrowable = data;
                return true;
            }

            return false;
        }

        #endregion

        #region BinanceMaxBorrowableProvider.c

        private UpdatableDataSource<BinanceMaxBorrowable> GetOrCreateDataSource(BorrowableKey key)
        {
            // The request is built before the lookup so that a newly created source's loader
            // already carries this provider and key; on a cache hit the object is simply dropped.
            var request = new MaxBorrowableRequest
            {
                Provider = this,
                Key = key
            };

            if (dataSources is null)
                return default;

            // Data source already exists, so returning it
            if (dataSources.TryGetValue(request.Key, out var dataSource))
                return dataSource;

            // Creating a new data source for max borrowable,
            // and assigning it to the relevant asset
            dataSource = new UpdatableDataSource<BinanceMaxBorrowable>(request.Load, updateInterval);
            dataSources.Add(request.Key, dataSource);

            return dataSource;
        }

        #endregion

        #region type BinanceMaxBorrowableProvider .BorrowableKey

        private readonly struct BorrowableKey
            : IEquatable<BorrowableKey>
        {
            #region property BinanceMaxBorrowableProvider .BorrowableKey.Pair

            private readonly string pair;
            public string Pair => pair;

            #endregion

            #region property BinanceMaxBorrowableProvider .BorrowableKey.Asset

            private readonly string asset;
            public string Asset => asset;

            #endregion

            public BorrowableKey(string pair, string asset)
            {
                this.pair = pair;
                this.asset = asset;
            }

            /// <summary>
            /// Strings compare by value with ==, and two null pairs are equal, so (null, "USDT")
            /// matches only other asset-only keys for USDT and never a pair-specific key.
            /// </summary>
            public bool Equals(BorrowableKey other)
                => Pair == other.Pair && Asset == other.Asset;

            public override bool Equals(object obj)
                => obj is BorrowableKey key && Equals(key);

            /// <summary>
            /// HashCode.Combine accepts null members, so asset-only keys hash without special
            /// handling, and it stays consistent with Equals because both use the same two fields.
            /// </summary>
            public override int GetHashCode()
                => HashCode.Combine(Pair, Asset);
        }
        
        #endregion

        #region BinanceMaxBorrowableProvider .MaxBorrowableRequest

        private sealed class MaxBorrowableRequest
        {
            public BinanceMaxBorrowableProvider Provider;
            public BorrowableKey Key;

            /// <summary>
            /// Used as the data source's loader: passes the asset first and the pair second,
            /// forwards the token the source supplies, and returns whatever GetResult extracts from
            /// the task, discarding its second output.
            /// </summary>
            public BinanceMaxBorrowable Load(CancellationToken cancellation)
            {
                // Requesting max borrowable
                var task = Provider.apiClient
                    .GetMaxBorrowableAsync(Key.Asset, Key.Pair,
                    BinanceRequestPriority.UaC, cancellation);

                var maxBorrowable = BinanceResponseExtensions.GetResult(task, out _);

                return maxBorrowable;
            }
        }

        #endregion
    }
}
