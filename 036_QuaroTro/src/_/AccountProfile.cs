/*
 * Holds an account snapshot deserialized from snake_case JSON and merges later partial updates
 * into it field by field. Each Update method copies only the fields the update carries, so a null
 * in the update is skipped and never clears a stored value. Each method reports whether anything
 * changed. The balance, leverage and margin groups merge independently of one another, and no
 * update method touches Id or ProfileType.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace 냂

{
    internal class AccountProfile
    {
        [JsonPropertyName("account_equity")]
        public double? AccountEquity { get => field; set => field = value; }

        [JsonPropertyName("account_leverage")]
        public double? AccountLeverage { get => field; set => field = value; }

        [JsonPropertyName("account_margin")]
        public double? AccountMargin { get => field; set => field = value; }

        [JsonPropertyName("balance")]
        public double? Balance { get => field; set => field = value; }

        [JsonPropertyName("cum_unrealized_pnl")]
        public double? CumUnrealizedPnl { get => field; set => field = value; }

        [JsonPropertyName("cum_trading_volume")]
        public double? CumTradingVolume { get => field; set => field = value; }

        [JsonPropertyName("health")]
        public double? Health { get => field; set => field = value; }

        /// <summary>
        /// Id is a non-nullable long, so a payload without "id" leaves it at 0 rather than null.
        /// </summary>
        [JsonPropertyName("id")]
        public long Id { get => field; set => field = value; }

        [JsonPropertyName("profile_type")]
        public string ProfileType { get => field; set => field = value; }

        [JsonPropertyName("status")]
        public string Status { get => field; set => field = value; }

        [JsonPropertyName("total_notional")]
        public double? TotalNotional { get => field; set => field = value; }

        [JsonPropertyName("total_order_margin")]
        public double? TotalOrderMargin { get => field; set => field = value; }

        [JsonPropertyName("total_position_margin")]
        public double? TotalPositionMargin { get => field; set => field = value; }

        /// <summary>
        /// Per-key leverage values taken from a JSON object. UpdateLeverage creates the dictionary
        /// on its first call if deserialization left it null.
        /// </summary>
        [JsonPropertyName("leverage")]
        public IDictionary<string, double> Leverage { get => field; set => field = value; }

        [JsonPropertyName("withdrawable_balance")]
        public double? WithdrawableBalance { get => field; set => field = value; }
        /// <summary>
        /// Merges withdrawable balance, balance and equity. Nullable equality decides a change: a
        /// stored null replaced by 5.0 counts as a change, and an identical value does not.
        /// </summary>
        internal bool UpdateBalance(AccountProfile update)
        {
            bool changed = false;
            if (update.WithdrawableBalance != null)
            {
                if (WithdrawableBalance != update.WithdrawableBalance)
                {
                    WithdrawableBalance = update.WithdrawableBalance;
                    changed = true;
                }
            }
            if (update.Balance != null)
            {
                if (Balance != update.Balance)
                {
                    Balance = update.Balance;
                    changed = true;
                }
            }
            if (update.AccountEquity != null)
            {
                if (AccountEquity != update.AccountEquity)
                {
                    AccountEquity = update.AccountEquity;
                    changed = true;
                }
            }
            return changed;
        }
        /// <summary>
        /// Keys present in the update are added or overwritten, and keys absent from it are kept,
        /// never removed. changedLeverage collects only new or different keys and stays null when
        /// nothing differs, so the result equals changedLeverage != null. Example: stored {A:5},
        /// update {A:5, B:10} gives changedLeverage {B:10} and true.
        /// </summary>
        internal bool UpdateLeverage(AccountProfile update, out IDictionary<string, double> changedLeverage)
        {
            changedLeverage = null;
            // This runs before the update is checked, so Leverage is non-null after any call, even
            // one that returns false.
            if (Leverage == null)
            {
                Leverage = new Dictionary<string, double>();
            }
            if (update.Leverage == null)
            {
                return false;
            }
            foreach (var el in update.Leverage)
            {

                // Comparison is exact, so 10.0 against 10.000001 counts as a change.
                if (!Leverage.TryGetValue(el.Key, out double value) || value != el.Value)
                {
                    Leverage[el.Key] = el.Value;
                    // Allocated on the first difference only, so an unchanged update allocates
                    // nothing and leaves the out value null.
                    changedLeverage ??= new Dictionary<string, double>();
                    changedLeverage[el.Key] = el.Value;
                }
            }
            return changedLeverage != null;
        }
        /// <summary>
        /// Merges health, margins, notional, account leverage, cumulative PnL and volume. Like
        /// UpdateBalance, it skips any field that is null in the update.
        /// </summary>
        internal bool UpdateMargin(AccountProfile update)
        {
            bool changed = false;
            if (update.Health != null)
            {
                if (Health != update.Health)
                {
                    Health = update.Health;
                    changed = true;
                }
            }
            if (update.AccountMargin != null)
            {
                if (AccountMargin != update.AccountMargin)
                {
                    AccountMargin = update.AccountMargin;
                    changed = true;
                }
            }
            if (update.TotalNotional != null)
            {
                if (TotalNotional != update.TotalNotional)
                {
                    TotalNotional = update.TotalNotional;
                    changed = true;
                }
            }
            if (update.TotalOrderMargin != null)
            {
                if (TotalOrderMargin != update.TotalOrderMargin)
                {
                    TotalOrderMargin = update.TotalOrderMargin;
                    changed = true;
                }
            }
            if (update.TotalPositionMargin != null)
            {
                if (TotalPositionMargin != update.TotalPositionMargin)
                {
                    TotalPositionMargin = update.TotalPositionMargin;
                    changed = true;
                }
            }
            if (update.AccountLeverage != null)
            {
                if (AccountLeverage != update.AccountLeverage)
                {
                    AccountLeverage = update.AccountLeverage;
                    changed = true;
                }
            }
            if (update.CumUnrealizedPnl != null)
            {
                if (CumUnrealizedPnl != update.CumUnrealizedPnl)
                {
                    CumUnrealizedPnl = update.CumUnrealizedPnl;
                    changed = true;
                }
            }
            if (update.CumTradingVolume != null)
            {
                if (CumTradingVolume != update.CumTradingVolume)
                {
                    CumTradingVolume = update.CumTradingVolume;
                    changed = true;
                }
            }
            // Status follows its own rule: a null or empty incoming Status is ignored, and any
            // other differing value replaces the stored one.
            if (Status != update.Status)
            {
                if (!string.IsNullOrEmpty(update.Status))
                {
                    Status = update.Status;
                    changed = true;
                }
            }
            return changed;
        }
    }
}
