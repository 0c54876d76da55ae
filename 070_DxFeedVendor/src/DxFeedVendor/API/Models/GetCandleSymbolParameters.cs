/*
 * Holds the inputs for a candle history request: a symbol id plus optional candle-symbol
 * attributes for period, price type and price level, a close-price choice and an IsXNAS flag. The
 * one-argument constructor sets only the id; the four-argument one chains to it, then fills
 * period, symbol type and price type.
 */
using com.dxfeed.api.candle;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.API.Models
{
    /// <summary>
    /// Contain additional info for get candle history.
    /// </summary>
    class GetCandleSymbolParameters
    {
        public string SymbolId { get; private set; }
        /// <summary>
        /// Candle interval value.
        /// </summary>
        public ICandleSymbolAttribute Period { get; set; }
        public ICandleSymbolAttribute PriceType { get; set; }
        public ICandleSymbolAttribute PriceLevel { get; internal set; }
        public bool IsXNAS { get; set; }
        /// <summary>
        /// Get-only, so only the four-argument constructor sets it; after the one-argument
        /// constructor it stays null.
        /// </summary>
        public SymbolType? SymbolType { get; }
        public DxFeedCandleClosePriceType? CandleClosePriceType { get; internal set; }

        public GetCandleSymbolParameters(string symbolId, SymbolType symbolType, ICandleSymbolAttribute period, ICandleSymbolAttribute priceType)
            : this(symbolId)
        {
            Period = period;
            SymbolType = symbolType;
            PriceType = priceType;
        }

        public GetCandleSymbolParameters(string symbolId)
        {
            SymbolId = symbolId;
        }
    }
}
