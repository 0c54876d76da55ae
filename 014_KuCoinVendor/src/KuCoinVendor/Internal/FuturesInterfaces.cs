/*
 * Declares read-only views of futures data (order margin, index and mark prices with timestamps,
 * funding, leverage) and contracts for building balance calculators and loading account snapshots.
 * Most numbers are nullable, so consumers must handle absent values.
 */
using System;
namespace KuCoinVendor.Internal
{
    interface IBalanceCalculatorFactory
    {
        TradingPlatform.BusinessLayer.IBalanceCalculator CreateBalanceCalculator(TradingPlatform.BusinessLayer.Symbol symbol, TradingPlatform.BusinessLayer.Account account);
    }
    internal interface IOrderMargin
    {
        System.Nullable<double> OrderMargin { get; }
        string Currency { get; }
    }
    internal interface IIndexPrice
    {
        System.Nullable<double> IndexPrice { get; }
        System.DateTime Time { get; }
    }
    internal interface IMarkPrice
    {
        System.Nullable<double> MarkPrice { get; }
        System.DateTime Time { get; }
    }
    /// <summary>
    /// IsValid sits apart from the nullable rate and next funding time, so callers can test it
    /// instead of inferring validity from nulls.
    /// </summary>
    internal interface IFundingInfo
    {
        System.Nullable<double> FundingRate { get; }
        System.Nullable<System.DateTime> NextFundingTime { get; }
        bool IsValid { get; }
    }
    /// <summary>
    /// MaxLeverage is nullable but CurrentLeverage is a plain int, so a current value is always
    /// present.
    /// </summary>
    internal interface ILeverageInfo
    {
        System.Nullable<int> MaxLeverage { get; }
        int CurrentLeverage { get; }
    }
    internal interface IAccountSnapshotLoader
    {
        /// <summary>
        /// The reload flag is passed with the token, and error text is returned through the out
        /// string.
        /// </summary>
        global::KuCoinVendor.AccountSnapshot LoadSnapshot(System.Threading.CancellationToken ct, bool reload, out string error);
    }
}
