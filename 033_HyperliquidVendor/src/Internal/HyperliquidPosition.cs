/*
 * Holds one coin's entry read from JSON, with Token as an integer, while hold, total and entryNtl
 * arrive as strings and their double properties parse them on every read through
 * NumberParser.ParseOrDefault with 0 as the default.
 */
using Newtonsoft.Json;

// ReSharper disable once CheckNamespace
namespace HyperliquidVendor.Internal
{
    internal class HyperliquidPosition
    {
        [JsonProperty("coin")]
        public string SymbolName { get; set; }
        [JsonProperty("token")]
        public int Token { get; set; }
        [JsonProperty("hold")]
        public string FormattedHold { get; set; }
        public double Hold => NumberParser.ParseOrDefault(FormattedHold, 0d);
        [JsonProperty("total")]
        public string FormattedTotal { get; set; }
        public double Total => NumberParser.ParseOrDefault(FormattedTotal, 0d);
        [JsonProperty("entryNtl")]
        public string FormattedEntryNtl { get; set; }
        public double EntryNtl => NumberParser.ParseOrDefault(FormattedEntryNtl, 0d);
    }
}
