/*
 * Keeps balances for one account type keyed by currency and keeps their BTC and USD valuations
 * current. Wallet creates an AccountBalance the first time a currency appears, from either a full
 * Account snapshot or an AccountBalanceChange, then forwards the data to that balance. The balance
 * copies the values and recomputes its totals from the CrossRateCache that the Wallet hands to
 * every balance it creates.
 */
using KuCoinVendor.API.SpotExchange;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer.Utils;

namespace KuCoinVendor.API.SpotExchange.Models
{
    using KuCoinVendor.API.SpotExchange.Data;
    using System.Collections.Generic;

    class Wallet
    {
        private readonly CrossRateCache crossRates;

        AccountType type;

        public AccountType Type
        {
            get { return type; }
            private set { type = value; }
        }

        IDictionary<string, AccountBalance> balances;

        public IDictionary<string, AccountBalance> Balances
        {
            get { return balances; }
            private set { balances = value; }
        }

        public Wallet(AccountType accountType, CrossRateCache crossRateCache)
        {
            Type = accountType;
            crossRates = crossRateCache;

            Balances = new Dictionary<string, AccountBalance>();
        }

        /// <summary>
        /// Lookup is by currency only, so a later Account with the same currency but another id
        /// updates the existing entry and keeps the first id and type.
        /// </summary>
        internal AccountBalance Update(Account account)
        {
            var balance = default(AccountBalance);

            if (!Balances.TryGetValue(account.Currency, out balance))
            {
                Balances[account.Currency] = balance = Create(account.Id, account.Currency, account.Type);
            }

            balance.Update(account);

            return balance;
        }

        internal AccountBalance Update(AccountBalanceChange change)
        {
            var balance = default(AccountBalance);

            if (!Balances.TryGetValue(change.Currency, out balance))
            {
                // A currency first seen through a change needs AccountType set, because reading
                // Value on a null nullable throws InvalidOperationException.
                Balances[change.Currency] = balance = Create(change.Id, change.Currency, change.AccountType.Value);
            }

            balance.Update(change);

            return balance;
        }

        private AccountBalance Create(string id, string currency, AccountType accountType)
        {
            return new AccountBalance(id, currency, accountType, crossRates);
        }
    }
}

namespace KuCoinVendor.API.SpotExchange.Data
{
    using KuCoinVendor.API.SpotExchange.Models;
    using TradingPlatform.BusinessLayer.Utils;

    class AccountBalance : Account
    {
        readonly CrossRateCache crossRates;

        double totalInBTC;

        public double TotalInBTC
        {
            get => totalInBTC;
            private set => totalInBTC = value;
        }

        double totalInUSD;

        public double TotalInUSD
        {
            get => totalInUSD;
            private set => totalInUSD = value;
        }

        public AccountBalance(string id, string currency, AccountType accountType, CrossRateCache crossRateCache)
        {
            Id = id;
            Currency = currency;
            Type = accountType;

            crossRates = crossRateCache;
        }

        internal void Update(Account account)
        {
            Balance = account.Balance;
            Available = account.Available;
            Holds = account.Holds;

            RecalculateTotals();
        }        

        /// <summary>
        /// Partial update: only fields present in the change are copied, so a change carrying only
        /// Available keeps the previous Balance and Holds.
        /// </summary>
        internal void Update(AccountBalanceChange change)
        {
            if (change.Total.HasValue)
                Balance = change.Total.Value;

            if (change.Available.HasValue)
                Available = change.Available.Value;

            if (change.Hold.HasValue)
                Holds = change.Hold.Value;

            RecalculateTotals();
        }

        /// <summary>
        /// Each total is Balance times the cross rate; for Balance 2 and a BTC rate of 0.05,
        /// TotalInBTC is 0.1. When no rate is found, a total keeps its previous value, which is 0
        /// for a new balance.
        /// </summary>
        internal void RecalculateTotals()
        {
            var rate = 0.0;

            if (crossRates.TryGetCrossRate(Currency, "BTC", out rate))
            {
                TotalInBTC = Balance * rate;
            }

            // USDT is tried first and USD only when no USDT rate exists; the short-circuit keeps a
            // found USDT rate from being replaced.
            if (crossRates.TryGetCrossRate(Currency, "USDT", out rate) || crossRates.TryGetCrossRate(Currency, "USD", out rate))
            {
                TotalInUSD = Balance * rate;
            }
        }
    }
}
