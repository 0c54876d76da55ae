using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace WooXVendor.API
{
    /// <summary>
    /// The account's token balances, read on Initialize and again on Refresh (the private stream's balance message) and
    /// every RefreshPeriod once started; the subscribers get each balance that came new or changed.
    /// </summary>
    internal class WooXBalancesManager : IDisposable
    {
        internal static TimeSpan RefreshPeriod = TimeSpan.FromSeconds(30);

        private readonly WooXApiClient apiClient;
        private readonly ConcurrentDictionary<string, WooXBalance> balances = new();
        private readonly object refreshLock = new();
        private Action<WooXBalance> changed;
        private Timer timer;

        public WooXBalancesManager(WooXApiClient apiClient) => this.apiClient = apiClient;

        public IDictionary<string, WooXBalance> Balances => this.balances;

        public void Initialize(CancellationToken token, out string error) => this.Load(token, out error);

        public void Start() => this.timer ??= new Timer(_ => this.Refresh(), null, RefreshPeriod, RefreshPeriod);

        /// <summary>Reads the balances again (in the background).</summary>
        public void Refresh() => Task.Run(() =>
        {
            using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30));
            this.Load(cts.Token, out _);
        });

        public void Subscribe(Action<WooXBalance> handler) => this.changed += handler;

        public void Unsubscribe(Action<WooXBalance> handler) => this.changed -= handler;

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

        public void Dispose()
        {
            this.timer?.Dispose();
            this.timer = null;
            this.changed = null;
        }
    }

    /// <summary>
    /// The account's settings (modes, leverages, fee rates), read again on Refresh (after the user changed a setting)
    /// and every RefreshPeriod once started; the subscribers get the account read.
    /// </summary>
    internal class WooXAccountManager : IDisposable
    {
        internal static TimeSpan RefreshPeriod = TimeSpan.FromSeconds(60);

        private readonly WooXApiClient apiClient;
        private Action<WooXAccount> updated;
        private Timer timer;

        public WooXAccountManager(WooXApiClient apiClient) => this.apiClient = apiClient;

        public void Start() => this.timer ??= new Timer(_ => this.Refresh(), null, RefreshPeriod, RefreshPeriod);

        public void Refresh() => Task.Run(() =>
        {
            using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30));
            var account = this.apiClient.GetAccountInfo(cts.Token, out string error);
            if (string.IsNullOrEmpty(error) && account != null)
                this.updated?.Invoke(account);
        });

        public void Subscribe(Action<WooXAccount> handler) => this.updated += handler;

        public void Unsubscribe(Action<WooXAccount> handler) => this.updated -= handler;

        public void Dispose()
        {
            this.timer?.Dispose();
            this.timer = null;
            this.updated = null;
        }
    }
}
