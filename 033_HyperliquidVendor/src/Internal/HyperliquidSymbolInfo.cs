/*
 * Describes a tradable symbol, where name, szDecimals and maxLeverage are bound to JSON keys and
 * the other properties have no JsonProperty attribute.
 */
using HyperliquidVendor;
using Newtonsoft.Json;

// ReSharper disable once CheckNamespace
namespace HyperliquidVendor.Internal
{
    internal class HyperliquidSymbolInfo
    {
        public string Id { get; set; }
        public int Index { get; set; }
        public string TerminalName { get; set; }
        public string ProductAsset { get; set; }
        public string QuottingAsset { get; set; }
        public double TickSize { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("szDecimals")]
        public int SzDecimals { get; set; }

        /// <summary>
        /// Perpetual symbols allow 6 decimals and every other symbol type allows 8.
        /// </summary>
        public int MaxDecimals => SymbolType == HyperliquidSymbolType.Perpetual ? 6 : 8;

        [JsonProperty("maxLeverage")]
        public string FormattedMaxLeverage { get; set; }

        /// <summary>
        /// Null when maxLeverage is missing or not an integer string, so "50" gives 50 but "50.5"
        /// or null gives null.
        /// </summary>
        public int? MaxLeverage
        {
            get
            {
                if (!int.TryParse(FormattedMaxLeverage, out var v))
                {
                    return null;
                }

                return v;
            }
        }

        public HyperliquidLeverageInfo LeverageInfo { get; set; }

        public HyperliquidSymbolType SymbolType { get; set; }

        public HyperliquidSymbolInfo()
        {
        }
    }
}
