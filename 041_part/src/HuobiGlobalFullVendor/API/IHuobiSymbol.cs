/*
 * Defines read-only views of exchange symbols, quotes, rate limits, numeric lookups and spot
 * trades. Futures and USDT swap symbols are layered on the base symbol and add settable contract
 * and leverage fields. IHuobiUsdtSwapSymbol names IHuobiSymbol again although it already inherits
 * it through IHuobiFutureSymbol, which changes nothing.
 */
using System;

namespace HuobiGlobalFullVendor.API
{
    internal interface IHuobiSymbol
    {
        string HuobiSymbolId { get; }
        string UniqueSymbolId { get; }
        HuobiSymbolType SymbolType { get; }
        string SymbolName { get; }
        string BaseCurrency { get; }
        string QuoteCurrency { get; }
        bool IsOnline { get; }
    }

    internal interface IHuobiFutureSymbol : IHuobiSymbol
    {
        string Symbol { get; set; }
        string ContractCode { get; set; }
        double ContractSize { get; set; }
        double PriceTick { get; set; }
        /// <summary>
        /// Only the raw long? times are settable, and their UTC DateTime forms have only getters,
        /// so any conversion, and what a null time gives, is left to the implementing class.
        /// </summary>
        long? DeliveryTime { get; set; }
        DateTime DelivetyTimeUTC { get; }
        string CreateDate { get; set; }
        HuobiGlobalFullVendor.API.HuobiGlobalFutureContractStatus ContractStatus { get; set; }
        long? SettlementTime { get; set; }
        DateTime SettlementTimeUTC { get; }
        int[] AvailableLeverageRates { get; set; }
        int LeverageRate { get; set; }

        bool IsInverseContract { get; }
    }

    internal interface IHuobiUsdtSwapSymbol : IHuobiFutureSymbol, IHuobiSymbol
    {
        HuobiGlobalFullVendor.API.HuobiGlobalSymbolUsdtSwapMarginMode SupportedMardinMode { get; }
        int[] AvailableCrossLeverageRates { get; set; }
        int CrossLeverageRate { get; set; }
    }

    internal interface IHuobiQuote
    {
        DateTime Time { get; }
        double AskPrice { get; }
        double AskSize { get; }
        double BidPrice { get; }
        double BidSize { get; }
    }

    internal interface IHuobiRateLimit
    {
        int MaxLimit { get; }
        int Available { get; }
        DateTime TimeReset { get; }
    }

    internal interface IHuobiValueLookup
    {
        bool TryGetValue(string key, out double value);
    }

    internal interface IHuobiSpotTrade
    {
        HuobiGlobalFullVendor.API.HuobiSpotOrderType OriginalOrderType { get; }
        string Symbol { get; }
        long OrderId { get; }
        /// <summary>
        /// Price, Size, Side and TradeTime are nullable while TradeId and Fee are not, so only the
        /// former can come back missing.
        /// </summary>
        double? Price { get; }
        double? Size { get; }
        long TradeId { get; }
        double Fee { get; }
        string FeeCurrency { get; }
        string AccountId { get; }
        string ClientOrderId { get; }
        HuobiGlobalFullVendor.API.HoubiGlobalSide? Side { get; }
        DateTime? TradeTime { get; }
    }
}
