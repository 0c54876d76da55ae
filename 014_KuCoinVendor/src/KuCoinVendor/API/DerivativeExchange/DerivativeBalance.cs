/*
 * Keeps one derivative wallet balance and derives converted totals from it. Each instance is built
 * with an id, a currency and a CrossRateCache. It is then fed either full WSWalletBalance
 * snapshots or partial available-balance and order-margin changes. Each Update overload writes the
 * incoming fields and then calls the parameterless Update, which recomputes TotalInBTC,
 * EquityInBTC and TotalInUSD from cross rates.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using 냬;

namespace KuCoinVendor.API.DerivativeExchange
{
    internal class DerivativeBalance : WSWalletBalance
    {
        private readonly CrossRateCache crossRateCache;
        private readonly string id;
        public string Id { get { return id; } }
        /// <summary>
        /// Null unless both AccountEquity and FrozenFunds are known, otherwise their sum, so equity
        /// 100 with frozen funds 5 gives 105.
        /// </summary>
        public double? TotalBalance
        {
            get
            {
                var AccountEquity = base.AccountEquity;
                var FrozenFunds = base.FrozenFunds;
                if (!AccountEquity.HasValue || !FrozenFunds.HasValue)
                {
                    return null;
                }
                return AccountEquity.GetValueOrDefault() + FrozenFunds.GetValueOrDefault();
            }
        }
        private double totalInBTC;
        public double TotalInBTC
        {
            get
            {
                return totalInBTC;
            }
            private set
            {
                totalInBTC = value;
            }
        }
        private double equityInBTC;
        public double EquityInBTC
        {
            get
            {
                return equityInBTC;
            }
            private set
            {
                equityInBTC = value;
            }
        }
        private double totalInUSD;
        public double TotalInUSD
        {
            get
            {
                return totalInUSD;
            }
            private set
            {
                totalInUSD = value;
            }
        }

        public DerivativeBalance(string balanceId, string currency, CrossRateCache cache)
        {
            id = balanceId;
            crossRateCache = cache;
            Currency = currency;
        }
        internal void Update(WSWalletBalance balance)
        {
            // A full snapshot replaces all five fields, nulls included, so a field missing from
            // the message clears the stored value; Currency is not copied.
            FrozenFunds = balance.FrozenFunds;
            AvailableBalance = balance.AvailableBalance;
            AccountEquity = balance.AccountEquity;
            OrderMargin = balance.OrderMargin;
            MarginBalance = balance.MarginBalance;
            Update();
        }
        internal void Update(IAvailableBalanceChange wallet)
        {
            // Partial change: only fields that carry a value are written. HoldBalance lands in
            // FrozenFunds and so feeds TotalBalance.
            if (wallet.AvailableBalance.HasValue)
            {
                AvailableBalance = wallet.AvailableBalance.Value;
            }
            if (wallet.HoldBalance.HasValue)
            {
                FrozenFunds = wallet.HoldBalance.Value;
            }
            Update();
        }
        internal void Update(IOrderMarginChange margin)
        {
            if (margin.OrderMargin.HasValue)
            {
                OrderMargin = margin.OrderMargin.Value;
            }
            Update();
        }
        internal void Update()
        {
            // Without a TotalBalance nothing is recomputed, and the converted values keep what
            // they held before, which is 0 until a first successful pass.
            if (!TotalBalance.HasValue)
            {
                return;
            }
            double rate;
            if (crossRateCache.TryGetCrossRate(Currency, a.ai.낒냡(), out rate))
            {
                TotalInBTC = TotalBalance.Value * rate;
                // AccountEquity.Value cannot throw here, because TotalBalance having a value
                // implies AccountEquity has one.
                EquityInBTC = AccountEquity.Value * rate;
            }
            // The second rate is looked up only when the first lookup fails; if both fail,
            // TotalInUSD keeps its previous value. A total of 105 at rate 2 gives 210.
            if (crossRateCache.TryGetCrossRate(Currency, a.ai.냧(), out rate) || crossRateCache.TryGetCrossRate(Currency, a.ai.냫(), out rate))
            {
                TotalInUSD = TotalBalance.Value * rate;
            }
        }
    }
}
