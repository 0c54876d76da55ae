using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;

namespace WooXVendor.API
{
    /// <summary>
    /// The account's token balances, read on Initialize and then by the part's periodic worker (at once on Start, then
    /// every interval, and on Refresh: the private stream's balance message); the subscribers get each balance that
    /// came new or changed.
    /// </summary>
    internal class WooXBalancesManager : WooXPeriodicWorker
    {
        private readonly WooXApiClient apiClient;
        private readonly ConcurrentDictionary<string, WooXBalance> balances = new();
        private readonly object refreshLock = new();
        private Action<WooXBalance> changed;

        public WooXBalancesManager(WooXApiClient apiClient) => this.apiClient = apiClient;

        public IDictionary<string, WooXBalance> Balances => this.balances;

        public void Initialize(CancellationToken token, out string error) => this.Load(token, out error);

        /// <summary>Reads the balances again (in the background).</summary>
        public void Refresh() => this.RequestRun();

        public void Subscribe(Action<WooXBalance> handler) => this.changed += handler;

        public void Unsubscribe(Action<WooXBalance> handler) => this.changed -= handler;

        protected override void Execute()
        {
            using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30));
            this.Load(cts.Token, out _);
        }

        private void Load(CancellationToken token, out string error)
        {
            lock (this.refreshLock)
            {
                var loaded = this.apiClient.GetBalances(token, out error);
                if (!string.IsNullOrEmpty(error))
                    return;
                foreach (var balance in loaded)
                {
                    if (this.balances.TryGetValue(balance.Token, out var known) && known.Holding == balance.Holding && known.Frozen == balance.Frozen)
                        continue;
                    if (known != null)
                        balance.TotalInUSD = known.TotalInUSD;
                    this.balances[balance.Token] = balance;
                    this.changed?.Invoke(balance);
                }
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            this.changed = null;
        }
    }

    /// <summary>
    /// The account's settings (modes, leverages, fee rates), read by the part's periodic worker (at once on Start, then
    /// every interval, and on Refresh: after the user changed a setting); the subscribers get the account read.
    /// </summary>
    internal class WooXAccountManager : WooXPeriodicWorker
    {
        private readonly WooXApiClient apiClient;
        private Action<WooXAccount> updated;

        public WooXAccountManager(WooXApiClient apiClient) => this.apiClient = apiClient;

        public void Refresh() => this.RequestRun();

        public void Subscribe(Action<WooXAccount> handler) => this.updated += handler;

        public void Unsubscribe(Action<WooXAccount> handler) => this.updated -= handler;

        protected override void Execute()
        {
            using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30));
            var account = this.apiClient.GetAccountInfo(cts.Token, out string error);
            if (string.IsNullOrEmpty(error) && account != null)
                this.updated?.Invoke(account);
        }

        public override void Dispose()
        {
            base.Dispose();
            this.updated = null;
        }
    }
}
