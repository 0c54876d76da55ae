/*
 * Keeps one table row per asset exposed by the open positions, and keeps those rows in step as
 * positions appear and disappear. Rows live in a dictionary keyed by asset Id. AddPosition creates
 * or updates the quoting currency's row and, for options, option series and futures, also the
 * product's row, so one position can sit in two rows. RemovePosition takes a position out of every
 * row holding it and drops rows that become empty, and Repopulate rebuilds everything for one
 * account.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace CurrencyExposurePanel
{
    internal sealed class CurrencyExposureManager : IDisposable
    {
        /// <summary>
        /// Maps asset Id to row; product and quoting-currency rows share this map, so the same Id
        /// arriving through either role lands in one row.
        /// </summary>
        public readonly ConcurrentDictionary<string, CurrencyExposureItem> CurrencyExpositions;
        private readonly object currencyExpositionsSynchronizer;

        private readonly Table table;

        public CurrencyExposureManager(Table table)
        {
            this.CurrencyExpositions = new ConcurrentDictionary<string, CurrencyExposureItem>();
            this.currencyExpositionsSynchronizer = new object();

            this.table = table;
        }

        public void Repopulate(Account account)
        {
            try
            {

                // Data objects are cleared before the map is emptied, so no old row keeps its
                // positions.
                foreach (var exposure in CurrencyExpositions.Values)
                {
                    ((CurrencyExposureDataObject)exposure.DataObject).Dispose();
                }

                CurrencyExpositions.Clear();

                // Drawing stays suspended while rows are cleared and re-added one by one; groups
                // are rebuilt before drawing resumes, and the rows are resorted afterwards.
                this.table.SaveGroupsState();
                this.table.SuspendDrawing = true;

                this.table.ClearAll();

                var positions = Core.Instance.Positions;

                foreach (var position in positions)
                {
                    // A null account means no filter, so every position in Core is included.
                    if (account != null && position.Account != account)
                        continue;

                    AddPosition(position);
                }

                this.table.Regroup();
                this.table.SuspendDrawing = false;
                this.table.Resort();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public void AddPosition(Position position)
        {
            var symbol = position.Symbol;

            // fake object for opened position on non-native symbol types:
            if (position.Symbol.SymbolType == SymbolType.Options || position.Symbol.SymbolType == SymbolType.OptionsSeries || position.Symbol.SymbolType == SymbolType.Futures)
            {
                // For options, option series and futures the product asset also gets a row,
                // alongside the quoting currency row added below.
                if (symbol.Product != null)
                {
                    if (CurrencyExpositions.TryGetValue(symbol.Product.Id, out var fakeExposureItem))
                    {
                        ((CurrencyExposureDataObject)fakeExposureItem.DataObject).AddPosition(position);
                        fakeExposureItem.OnUpdate();
                    }
                    else
                    {
                        var fakeDataObject = new CurrencyExposureDataObject(symbol.Product);
                        fakeDataObject.AddPosition(position);

                        fakeExposureItem = new CurrencyExposureItem(fakeDataObject);

                        lock (this.currencyExpositionsSynchronizer) { this.CurrencyExpositions[symbol.Product.Id] = fakeExposureItem; }
                        this.table.AddItem(fakeExposureItem);
                    }
                }
            }


            // Every position, derivative or not, is counted under its symbol's quoting currency.
            if (CurrencyExpositions.TryGetValue(symbol.QuotingCurrency.Id, out var exposureItem))
            {
                ((CurrencyExposureDataObject)exposureItem.DataObject).AddPosition(position);
                exposureItem.OnUpdate();
            }
            else
            {
                var dataObject = new CurrencyExposureDataObject(symbol.QuotingCurrency);
                dataObject.AddPosition(position);

                exposureItem = new CurrencyExposureItem(dataObject);

                lock (this.currencyExpositionsSynchronizer) { this.CurrencyExpositions[symbol.QuotingCurrency.Id] = exposureItem; }
                this.table.AddItem(exposureItem);

            }

        }

        public void RemovePosition(Position position)
        {
            // Empty rows are collected first and taken out of the map in a second pass after the
            // enumeration finishes.
            var discardedExposureItemKeys = new List<string>();
            lock (this.currencyExpositionsSynchronizer)
            {
                foreach (var exposureItemKvp in CurrencyExpositions)
                {
                    string exposureItemKey = exposureItemKvp.Key;
                    CurrencyExposureItem exposureItem = exposureItemKvp.Value;

                    // A position may sit in two rows (product and quoting currency), so the loop
                    // does not stop at the first match.
                    if (((CurrencyExposureDataObject)exposureItem.DataObject).positions.ContainsKey(position.UniqueId))
                    {
                        // if true - user doesn't have any open positions for particular Currency
                        if (((CurrencyExposureDataObject)exposureItem.DataObject).RemovePosition(position))
                        {
                            // The row leaves the table as soon as its last position is gone; its
                            // map entry is removed in the pass below.
                            this.table.RemoveItem(exposureItem.ItemId);
                            discardedExposureItemKeys.Add(exposureItemKey);
                        }

                        exposureItem.OnUpdate();
                    }
                }
            }

            lock (this.currencyExpositionsSynchronizer)
            {
                for (int i = 0; i < discardedExposureItemKeys.Count; ++i)
                {
                    CurrencyExposureItem i2;
                    this.CurrencyExpositions.TryRemove(discardedExposureItemKeys[i], out i2);
                }
            }
        }

        public void Dispose()
        {
            foreach (var exposure in this.CurrencyExpositions.Values)
            {
                ((CurrencyExposureDataObject)exposure.DataObject).Dispose();
            }
            this.CurrencyExpositions.Clear();
        }
    }
}
