/*
 * Holds one asset's balance figures and merges a newer snapshot into an existing instance in
 * place. Most figures are nullable decimals, so a snapshot that omits a field can be told apart
 * from one reporting zero. Update copies those only when present and always overwrites the double
 * and bool fields. Debt is computed on each read, and ToString falls back to AvailableBalance when
 * Free is missing.
 */
namespace BinanceAPI.Models.Trading
{
    public class BinanceAccountBalance : IBinanceMarginBalance
    {
        public string Asset { get; internal set; }
        public decimal? Free { get; internal set; }
        public decimal? Locked { get; internal set; }
        public decimal? Borrowed { get; internal set; }
        public decimal? Interest { get; internal set; }
        public decimal? NetAsset { get; internal set; }
        /// <summary>
        /// Sum of Borrowed and Interest, or null if either is missing. For example, Borrowed 2.5
        /// and Interest 0.1 give 2.6, while Borrowed 2.5 with Interest null gives null rather than
        /// 2.5.
        /// </summary>
        public decimal? Debt => Borrowed is null || Interest is null ? null : Borrowed.Value + Interest.Value;
        public double WalletBalance { get; set; }
        public double UnrealizedProfit { get; set; }
        public double MarginBalance { get; set; }
        public double MaintMargin { get; set; }
        public double InitialMargin { get; set; }
        public double PositionInitialMargin { get; set; }
        public double OpenOrderInitialMargin { get; set; }
        public double CrossWalletBalance { get; set; }
        public double CrossPnl { get; set; }
        public double AvailableBalance { get; set; }
        public double MaxWithdrawAmount { get; set; }
        public bool MarginAvailable { get; set; }
        public decimal? TotalWalletBalance { get; set; }
        public decimal? CrossMarginAsset { get; set; }
        public decimal? CrossMarginBorrowed { get; set; }
        public decimal? CrossMarginFree { get; set; }
        public decimal? CrossMarginInterest { get; set; }
        public decimal? CrossMarginLocked { get; set; }
        public decimal? UmWalletBalance { get; set; }
        public decimal? UmUnrealizedPnl { get; set; }
        public decimal? CmWalletBalance { get; set; }
        public decimal? CmUnrealizedPnl { get; set; }
        public decimal? NegativeBalance { get; set; }
        public long? UpdateTime { get; set; }
        
        /// <summary>
        /// Merges a newer snapshot into this instance in place. Asset is not copied, and nothing
        /// here checks that both objects refer to the same asset.
        /// </summary>
        internal void Update(BinanceAccountBalance balance)
        {
            // Free is copied unconditionally, unlike the other nullable figures, so an incoming
            // Free of null clears the stored value.
            Free = balance.Free;
            // Copied only when present, so a partial update keeps the last known Locked, Borrowed,
            // Interest and NetAsset.
            if (balance.Locked != null)
            {
                Locked = balance.Locked;
            }
            if (balance.Borrowed != null)
            {
                Borrowed = balance.Borrowed;
            }
            if (balance.Interest != null)
            {
                Interest = balance.Interest;
            }
            if (balance.NetAsset != null)
            {
                NetAsset = balance.NetAsset;
            }

            // The doubles and MarginAvailable have no absent state, so they are always
            // overwritten; a snapshot that leaves them at default resets them to 0 and false.
            WalletBalance = balance.WalletBalance;
            UnrealizedProfit = balance.UnrealizedProfit;
            MarginBalance = balance.MarginBalance;
            MaintMargin = balance.MaintMargin;
            InitialMargin = balance.InitialMargin;
            PositionInitialMargin = balance.PositionInitialMargin;
            OpenOrderInitialMargin = balance.OpenOrderInitialMargin;
            CrossWalletBalance = balance.CrossWalletBalance;
            CrossPnl = balance.CrossPnl;
            AvailableBalance = balance.AvailableBalance;
            MaxWithdrawAmount = balance.MaxWithdrawAmount;
            MarginAvailable = balance.MarginAvailable;
            // Every remaining nullable field, UpdateTime included, keeps its last known value when
            // the incoming one is null.
            if (balance.TotalWalletBalance is not null)
            {
                TotalWalletBalance = balance.TotalWalletBalance;
            }
            if (balance.CrossMarginAsset is not null)
            {
                CrossMarginAsset = balance.CrossMarginAsset;
            }
            if (balance.CrossMarginBorrowed is not null)
            {
                CrossMarginBorrowed = balance.CrossMarginBorrowed;
            }
            if (balance.CrossMarginFree is not null)
            {
                CrossMarginFree = balance.CrossMarginFree;
            }
            if (balance.CrossMarginInterest is not null)
            {
                CrossMarginInterest = balance.CrossMarginInterest;
            }
            if (balance.CrossMarginLocked is not null)
            {
                CrossMarginLocked = balance.CrossMarginLocked;
            }
            if (balance.UmWalletBalance is not null)
            {
                UmWalletBalance = balance.UmWalletBalance;
            }
            if (balance.UmUnrealizedPnl is not null)
            {
                UmUnrealizedPnl = balance.UmUnrealizedPnl;
            }
            if (balance.CmWalletBalance is not null)
            {
                CmWalletBalance = balance.CmWalletBalance;
            }
            if (balance.CmUnrealizedPnl is not null)
            {
                CmUnrealizedPnl = balance.CmUnrealizedPnl;
            }
            if (balance.NegativeBalance is not null)
            {
                NegativeBalance = balance.NegativeBalance;
            }
            if (balance.UpdateTime is not null)
            {
                UpdateTime = balance.UpdateTime;
            }
        }

        public override string ToString()
        {
            // Free wins when present; otherwise AvailableBalance is cast to decimal, which throws
            // OverflowException for NaN, infinity or out-of-range values. Asset BTC, Free null,
            // AvailableBalance 12.5 and Locked null give "BTC | 12.5 free |  locked".
            return $"{Asset} | {Free ?? (decimal)AvailableBalance} free | {Locked} locked";
        }
    }
}
