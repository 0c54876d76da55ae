/*
 * Tracks positions by Id together with their stop-loss and take-profit orders. Positions live in
 * one concurrent map and per-position SlTpOrders in another, both keyed by position id. An SlTp
 * entry is created by whichever arrives first: the position through Add, or an order through
 * AddSlTpOrder keyed by its PositionId. Protective orders can therefore be recorded before their
 * position is known.
 */
namespace WooXVendor.Core
{
   using System;
using System.Collections.Generic;
using System.Collections.Concurrent;

internal class PositionCache<T> : IDisposable, IEnumerable<T> where T : class,
IIdentifiable
    {
        readonly IDictionary<string, T> items;

        public IDictionary<string, SlTpOrders<T>> slTpCache
        {
            get;
            private set;
        }

        public PositionCache()
        {
            items = new ConcurrentDictionary<string, T>();
            slTpCache = new ConcurrentDictionary<string, SlTpOrders<T>>();
        }

        internal bool Add(T ai)
        {
            if (!slTpCache.TryGetValue(ai.Id, out var aj))
            {
                slTpCache[ai.Id] = aj = new();
            }
            aj.SetItem(ai);
            // TryAdd keeps an existing position and returns false, although the SlTp entry above
            // has already been pointed at the new instance.
            return items.TryAdd(ai.Id, ai);
        }

        internal bool TryGet(string ai, out T aj)
        {
            aj = null;

            // A null key would make the concurrent dictionary throw, so null and empty ids are
            // answered with false instead.
            if (string.IsNullOrEmpty(ai))
            {
                return false;
            }

            return items.TryGetValue(ai, out aj);
        }

        internal bool AddOrUpdate(T ai)
        {
            // Nothing changes when an equal position is already stored; TradingHelper.AreEqual
            // decides what counts as equal.
            if (!items.TryGetValue(ai.Id, out var aj) || !TradingHelper.AreEqual(aj, ai))
            {
                Add(ai);
                // Add leaves an existing entry untouched, so this assignment is what replaces a
                // changed position.
                items[ai.Id] = ai;
                return true;
            }

            return false;
        }

        internal bool Remove(T ai)
        {
            // The SlTp entry is emptied but stays in slTpCache, so TryGetSlTp still finds it under
            // the same id.
            if(slTpCache.TryGetValue(ai.Id, out var aj))
            {
                aj.Dispose();
            }

            return items.Remove(ai.Id);
        }

        internal void AddSlTpOrder(
            string ai,
            TradingPlatform.BusinessLayer.Integration.MessageOpenOrder aj)
        {
            if (!slTpCache.TryGetValue(aj.PositionId, out var ak))
            {
                slTpCache[aj.PositionId] = ak = new();
            }

            // The first argument becomes ParentOrderId only when the order is classified as
            // take-profit or stop-loss.
            ak.Set(ai, aj);
        }

        internal void RemoveSlTpOrder(TradingPlatform.BusinessLayer.Integration.MessageOpenOrder ai)
        {
            if (!slTpCache.TryGetValue(ai.PositionId, out var aj))
            {
                return;
            }

            aj.Remove(ai);
        }

        internal bool TryGetSlTp(string ai, out SlTpOrders<T> aj)
        {
            aj = null;

            if (string.IsNullOrEmpty(ai))
            {
                return false;
            }

            return slTpCache.TryGetValue(ai, out aj);
        }

        public void Dispose()
        {
            items.Clear();
            slTpCache.Clear();
        }

        public IEnumerator<T> GetEnumerator()
        {
            return items.Values.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

/// <summary>
/// Holds one take-profit slot and one stop-loss slot per position; a new order of the same kind
/// replaces the previous one.
/// </summary>
internal class SlTpOrders<T> : IDisposable where T : class,
IIdentifiable
    {
        T item;
        TradingPlatform.BusinessLayer.Integration.MessageOpenOrder stopLoss;
        TradingPlatform.BusinessLayer.Integration.MessageOpenOrder takeProfit;
        string parentOrderId;

        public TradingPlatform.BusinessLayer.Integration.MessageOpenOrder StopLoss
        {
            get => stopLoss;
            internal set => stopLoss = value;
        }

        public bool HasStopLoss => StopLoss != null;

        public TradingPlatform.BusinessLayer.Integration.MessageOpenOrder TakeProfit
        {
            get => takeProfit;
            internal set => takeProfit = value;
        }

        public bool HasTakeProfit => TakeProfit != null;

        public string ParentOrderId
        {
            get => parentOrderId;
            private set => parentOrderId = value;
        }

        internal void SetItem(T ai)
        {
            item = ai;
        }

        internal void Set(string ai, TradingPlatform.BusinessLayer.Integration.MessageOpenOrder aj)
        {
            // Take-profit is checked first, so an order that both helpers accept fills only
            // TakeProfit; an order neither accepts changes nothing, including ParentOrderId.
            if (TradingHelper.IsTakeProfit(aj))
            {
                TakeProfit = aj;
            }
            else if (TradingHelper.IsStopLoss(aj))
            {
                StopLoss = aj;
            }
            else
            {
                return;
            }

            ParentOrderId = ai;
        }

        internal void Remove(
            TradingPlatform.BusinessLayer.Integration.MessageOpenOrder ai)
        {
            // Clears the slot of the order's kind, whichever order currently occupies it.
            if (TradingHelper.IsTakeProfit(ai))
            {
                TakeProfit = null;
            }
            else if (TradingHelper.IsStopLoss(ai))
            {
                StopLoss = null;
            }
        }

        internal void Clear()
        {
            TakeProfit = null;
            StopLoss = null;
        }

        /// <summary>
        /// Dispose empties the entry but leaves the object usable, so Set can fill it again.
        /// </summary>
        public void Dispose()
        {
            Clear();
            item = null;
            ParentOrderId = null;
        }
    }
}
