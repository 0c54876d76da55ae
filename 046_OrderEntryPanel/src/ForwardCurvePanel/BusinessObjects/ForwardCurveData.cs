/*
 * Keeps the list of forward-curve root items, each identified by root, exchange and connection,
 * and passes periodic ticks and connection-state changes on to every item. AddRoot returns an
 * existing match instead of adding a second item for the same triple. It also subscribes to the
 * new item's reinitialize event, which is raised again here as OnRootReinitialize. RemoveRoot
 * unsubscribes before it disposes the item, and Dispose disposes all items and empties the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace ForwardCurvePanel.BusinessObjects
{
    internal sealed class ForwardCurveData : IDisposable
    {
        public List<ForwardCurveRootItem> Roots { get; private set; }

        public event Action OnRootReinitialize;

        public ForwardCurveData()
        {
            Roots = new List<ForwardCurveRootItem>();
        }

        public ForwardCurveRootItem AddRoot(string root, string exchangeID, string connectionID)
        {
            // Looking the triple up first means repeated adds of the same root, exchange and
            // connection return the one shared item.
            var existRoot = GetRoot(root, exchangeID, connectionID);
            if (existRoot != null)
                return existRoot;

            var rootItem = new ForwardCurveRootItem(root, exchangeID, connectionID);
            Roots.Add(rootItem);
            rootItem.OnReinitialize += Result_OnReinitialize;
            return rootItem;
        }

        public void RemoveRoot(ForwardCurveRootItem rootItem)
        {
            // Items that are not in this list are left alone, so they are neither unsubscribed nor
            // disposed here.
            if (Roots.Contains(rootItem))
            {
                rootItem.OnReinitialize -= Result_OnReinitialize;
                Roots.Remove(rootItem);
                rootItem.Dispose();
            }
        }

        /// <summary>
        /// The limit is passed through unchanged; each root decides on its own whether a reload is
        /// due.
        /// </summary>
        public void Tick(int limitExpDatesAmount)
        {
            foreach (var item in Roots)
            {
                item.Tick(limitExpDatesAmount);
            }
        }

        public ForwardCurveRootItem GetRoot(string root, string exchaneID, string connectionID)
        {
            // Plain string equality on all three keys, so null matches only null.
            return Roots.FirstOrDefault(i => i.Root == root && i.ExchangeID == exchaneID && i.ConnectionID == connectionID);
        }

        public void Dispose()
        {
            foreach (var root in Roots)
            {
                root.Dispose();
            }

            Roots.Clear();
        }

        /// <summary>
        /// Called when the current connection changes
        /// </summary>
		public void OnConnectionStateChanged()
        {
            foreach (var item in Roots)
            {
                item.OnConnectionStateChanged();
            }
        }

        #region Event handlers

        private void Result_OnReinitialize()
        {
            // Carries no information about which root reloaded; listeners must rescan all roots.
            OnRootReinitialize?.Invoke();
        }

        #endregion
    }
}
