using Newtonsoft.Json;
using System.Collections.Generic;

namespace 낭
{
    /// <summary>
    /// Response types only map JSON keys; a key that is absent leaves its property null, so callers
    /// must check before use.
    /// </summary>
    internal class SymbolSpreadsResponse : 낭냿
    {
        [JsonProperty("SYMBOL_SPREADS")]
        public IList<넌.넌냕> Symbols { get; set; }
    }

    internal class ParamUpdatesResponse : 낭냿
    {
        [JsonProperty("PARAM_UPDATES")]
        public 낭낾[] ParamUpdates { get; set; }
    }

    internal class TimeAndSalesResponse : 낭냿
    {
        [JsonProperty("TIME_AND_SALES")]
        public IList<SymbolTrades> Result { get; set; }
    }

    internal class SymbolTrades
    {
        [JsonProperty("EXCH_SYM")]
        public string SymbolId { get; set; }

        /// <summary>
        /// Trades are grouped under their symbol, so one response can carry trades for several
        /// symbols.
        /// </summary>
        [JsonProperty("TRADES")]
        public 낭냐[] Trades { get; set; }
    }
}
