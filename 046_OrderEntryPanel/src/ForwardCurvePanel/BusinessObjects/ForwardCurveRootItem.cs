/*
 * Holds the expiration-date items of one futures root on one exchange and connection, and rebuilds
 * them on a background task. Tick starts a reload only while needReload is set and the connection
 * is connected or data was loaded before. It cancels any earlier run, starts ReinitializeAsync and
 * clears the flag, which OnConnectionStateChanged sets again. The reload fetches active contracts
 * and keeps the earliest ones up to the limit as real items. Under expDatesLock it then swaps in a
 * new sorted list that also holds the existing custom items, disposes the replaced real items and
 * raises OnReinitialize. IsReloading and ReloadingPercent report progress for polling.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace ForwardCurvePanel.BusinessObjects
{

    internal sealed class ForwardCurveRootItem : IDisposable
    {
        /// <summary>
        /// Set once a reload has started, after which reloads may start even while the connection
        /// is down.
        /// </summary>
        private bool containsValidData = false;

        public string Root { get; private set; }

        public string ExchangeID { get; private set; }

        public string ConnectionID { get; private set; }

        public bool ShowFairPrice { get; set; }

        private Symbol customSpotSymbol;
        /// <summary>
        /// Root custom spot symbol setting
        /// </summary>
        public Symbol CustomSpotSymbol
        {
            get
            {
                return customSpotSymbol;
            }
            // The new spot is passed to every current item, and each one resubscribes to it.
            set
            {
                customSpotSymbol = value;

                foreach(var item in ExpDates)
                {
                    item.SetSpotSymbol(value);
                }
            }
        }

        public List<ForwardCurveExpDateItem> ExpDates { get; private set; }

        /// <summary>
        /// Starts true so the first Tick loads data.
        /// </summary>
        bool needReload = true;
        public event Action OnReinitialize;

        CancellationTokenSource tokenSource;

        /// <summary>
        /// Guards adding, removing and swapping the ExpDates list between UI calls and the reload
        /// task.
        /// </summary>
        private readonly object expDatesLock = new object();

        public ForwardCurveRootItem(string root, string exchangeID, string connectionID)
        {
            this.Root = root;
            this.ExchangeID = exchangeID;
            this.ConnectionID = connectionID;

            ExpDates = new List<ForwardCurveExpDateItem>();

            needReload = true;
            ShowFairPrice = true;
            // FullName is built once; if the connection id is not found, only the root is used.
            var connection = Core.Instance.Connections[connectionID];
            if (connection != null)
                FullName = this.Root + " (" + connection.Name + ")";
            else
                FullName = this.Root;
        }

        public void Dispose()
        {
            // Cancelling stops a running reload at its next token check, before the list is
            // swapped.
            if (tokenSource != null)
                tokenSource.Cancel();

            foreach (var item in ExpDates)
            {
                item.Dispose();
            }
        }

        public string FullName { get; private set; }

        public ForwardCurveExpDateItem AddCustomExpDateItem(ForwardCurveExpDateItem sourceItem)
        {
            ForwardCurveExpDateItem item;
            if (sourceItem != null)
            {
                // Copies the source item's symbol and price one day after its expiry, so a source
                // at 100 on day D yields a custom point at 100 on day D+1.
                item = new ForwardCurveExpDateItem(ForwardCurveExpDateItemType.Custom, sourceItem.Symbol, sourceItem.ExpDate.AddDays(1), sourceItem.Price);
            }
            else
                item = new ForwardCurveExpDateItem(ForwardCurveExpDateItemType.Custom, null, Core.Instance.TimeUtils.DateTimeUtcNow, 0);

            if (CustomSpotSymbol != null)
            {
                item.SetSpotSymbol(CustomSpotSymbol);
            }

            lock (expDatesLock)
            {
                ExpDates.Add(item);
                // SortExpDates assigns a new list, so code holding the old ExpDates reference
                // keeps the old order.
                SortExpDates();
            }
            return item;
        }

        public void RemoveCustomExpDateItem(ForwardCurveExpDateItem item)
        {
            if (item == null)
                return;

            lock (expDatesLock)
            {
                // The removed item is not disposed here.
                ExpDates.Remove(item);
            }
        }

        public void SortExpDates()
        {
            // OrderBy is stable, so items with equal dates keep their relative order.
            ExpDates = ExpDates.OrderBy(d => d.ExpDate).ToList();
        }

        public void Tick(int limitExpDatesAmount)
        {
            if (needReload)
            {
                var connection = Core.Instance.Connections[ConnectionID];
                if ((connection != null && connection.State == ConnectionState.Connected) || containsValidData)
                {
                    if (tokenSource != null)
                        tokenSource.Cancel();

                    tokenSource = new CancellationTokenSource();
                    CancellationToken token = tokenSource.Token;
                    // The limit is captured now; changing it later takes effect only on another
                    // reload.
                    Task.Factory.StartNew(() => ReinitializeAsync(token, limitExpDatesAmount), token);

                    // The flag is cleared as soon as the task starts, so IsValidState turns true
                    // before the data has arrived.
                    needReload = false;
                    containsValidData = true;
                }
            }
        }

        public void OnConnectionStateChanged()
        {
            needReload = true;
        }

        public bool IsValidState
        {
            get
            {
                return !needReload;
            }
        }

        public bool IsReloading { get; private set; }

        public int ReloadingPercent { get; private set; }

        private void ReinitializeAsync(CancellationToken token, int limitExpDatesAmount)
        {
            try
            {
                IsReloading = true;
                ReloadingPercent = 0;

                var customExpDates = ExpDates.Where(x => x.ItemType == ForwardCurveExpDateItemType.Custom).ToList();

                // A null result is treated as no contracts.
                var contracts = Core.Instance.GetFutureContracts(Root, ExchangeID, ConnectionID) ?? new List<Symbol>();

                if (token.IsCancellationRequested)
                    return;

                contracts = contracts.Where(s => s.FutureContractType == FutureContractType.Active)
                    .Where(s => s.ExpirationDate != DateTime.MinValue)
                    .OrderBy(s => s.ExpirationDate)
                    .Take(limitExpDatesAmount)
                    .ToList();

                for (int i = 0; i < contracts.Count; i++)
                {
                    // Each contract is fetched again from its CreateInfo. Progress is i over the
                    // count, so four contracts report 0, 25, 50 and 75.
                    contracts[i] = Core.Instance.GetSymbol(contracts[i].CreateInfo());

                    if (token.IsCancellationRequested)
                        return;

                    IsReloading = true;
                    ReloadingPercent = (int)(((double)i / (double)contracts.Count) * 100.0);
                }

                if (CustomSpotSymbol != null)
                {
                    // Assigning through the property also passes the refreshed spot to the current
                    // items.
                    CustomSpotSymbol = Core.Instance.GetSymbol(CustomSpotSymbol.CreateInfo());
                }


                var newExpDates = new List<ForwardCurveExpDateItem>();

                foreach (var contract in contracts)
                {
                    var ed = new ForwardCurveExpDateItem(ForwardCurveExpDateItemType.Real, contract);
                    if (CustomSpotSymbol != null)
                    {
                        ed.SetSpotSymbol(CustomSpotSymbol);
                    }
                    newExpDates.Add(ed);
                }

                Symbol spot = null;
                // The first contract's symbol, not a spot, becomes the Symbol of every custom
                // item, so their Name and FairPrice follow that contract; with no contracts it is
                // null.
                var customExpDateSample = newExpDates.FirstOrDefault(f => f.Symbol != null);
                if (customExpDateSample != null)
                {
                    spot = customExpDateSample.Symbol;
                }
                lock (expDatesLock)
                {
                    var oldExpDates = ExpDates;
                    // Custom items are read again inside the lock, so ones added or removed during
                    // the fetch are kept as they now are.
                    customExpDates = oldExpDates.Where(x => x.ItemType == ForwardCurveExpDateItemType.Custom).ToList();

                    foreach (var customDate in customExpDates)
                    {
                        customDate.SetSymbol(spot);
                    }

                    customExpDates.AddRange(newExpDates);

                    // Returning here leaves the old list in place, although its custom items have
                    // already been given the new symbol.
                    if (token.IsCancellationRequested)
                        return;

                    ExpDates = customExpDates;

                    SortExpDates();

                    // Only the replaced real items are disposed; the custom items live on in the
                    // new list.
                    foreach (var oldItem in oldExpDates.Where(x => x.ItemType == ForwardCurveExpDateItemType.Real))
                    {
                        oldItem.Dispose();
                    }
                }
                // Raised outside the lock and on the background task, so handlers must marshal to
                // the UI themselves.
                OnReinitialize?.Invoke();
            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown, and the finally block always clears the
                // progress state.
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                IsReloading = false;
                ReloadingPercent = 0;
            }
        }
    }
}
