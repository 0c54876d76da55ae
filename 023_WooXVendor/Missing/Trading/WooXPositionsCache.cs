using System.Collections;
using System.Collections.Generic;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer.Integration;
using WooXVendor.API;
using WooXVendor.Core;

namespace WooXVendor
{
    /// <summary>What has an id (the positions PositionCache holds).</summary>
    internal interface IIdentifiable
    {
        string Id { get; }
    }

    /// <summary>A position model (WooXPosition, WooXPositionInfo): identified by its position id.</summary>
    internal interface IWooXPosition : IIdentifiable
    {
    }

    /// <summary>PositionCache's comparisons and its take-profit/stop-loss kinds (WooXHelper's).</summary>
    internal static class TradingHelper
    {
        /// <summary>Two items are equal when they carry the same values.</summary>
        internal static bool AreEqual<T>(T a, T b) => JsonConvert.SerializeObject(a) == JsonConvert.SerializeObject(b);

        internal static bool IsTakeProfit(MessageOpenOrder order) => WooXHelper.IsTakeProfit(order);

        internal static bool IsStopLoss(MessageOpenOrder order) => WooXHelper.IsStopLoss(order);
    }

    /// <summary>
    /// The trading vendor's positions with their take-profit/stop-loss legs: the part's PositionCache (Core/PositionCache.cs)
    /// under the names the vendor calls; a position's take-profit/stop-loss legs are its SlTpOrders.
    /// </summary>
    internal class WooXPositionsCache<T> : IEnumerable<T>, System.IDisposable where T : class, IIdentifiable
    {
        private readonly PositionCache<T> cache = new();

        public bool Add(T position) => this.cache.Add(position);

        public bool TryGetPosition(string id, out T position) => this.cache.TryGet(id, out position);

        public bool TryUpdate(T position) => this.cache.AddOrUpdate(position);

        public bool TryRemove(T position) => this.cache.Remove(position);

        public void AttachOrder(string rootAlgoOrderId, MessageOpenOrder order) => this.cache.AddSlTpOrder(rootAlgoOrderId, order);

        public void DetachOrder(MessageOpenOrder order) => this.cache.RemoveSlTpOrder(order);

        public bool TryGetEntry(string positionId, out SlTpOrders<T> entry) => this.cache.TryGetSlTp(positionId, out entry);

        public IEnumerator<T> GetEnumerator() => this.cache.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();

        public void Dispose() => this.cache.Dispose();
    }
}
