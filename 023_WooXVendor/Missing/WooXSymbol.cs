using Newtonsoft.Json;

namespace WooXVendor
{
    /// <summary>
    /// An instrument of the exchange's symbols list (WooXConnector.GetSymbols). The exchange names its instruments
    /// TYPE_BASE_QUOTE (e.g. SPOT_BTC_USDT, PERP_BTC_USDT): the type and the assets are read from the name.
    /// </summary>
    internal class WooXSymbol
    {
        [JsonProperty("symbol")]
        public string SymbolId { get; set; }

        [JsonProperty("quote_min")]
        public double? QuoteMin { get; set; }

        [JsonProperty("quote_max")]
        public double? QuoteMax { get; set; }

        [JsonProperty("quote_tick")]
        public double? QuoteTick { get; set; }

        [JsonProperty("base_min")]
        public double? BaseMin { get; set; }

        [JsonProperty("base_max")]
        public double? BaseMax { get; set; }

        [JsonProperty("base_tick")]
        public double? BaseTick { get; set; }

        [JsonProperty("min_notional")]
        public double? MinNotional { get; set; }

        private string[] Parts => SymbolId?.Split('_') ?? new string[0];

        public WooXSymbolType SymbolType => Parts.Length > 0 && Parts[0] == "PERP" ? WooXSymbolType.Perpetual : WooXSymbolType.Spot;

        public string BaseAsset => Parts.Length > 1 ? Parts[1] : null;

        public string QuoteAsset => Parts.Length > 2 ? Parts[2] : null;

        public override string ToString() => SymbolId;
    }

    internal enum WooXSymbolType
    {
        Spot,
        Perpetual
    }
}
