/*
 * Declares response payloads mapped from JSON keys. Each class extends ResponseMessage and adds
 * one list or array property under its key.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using BellaVio.API.Contracts;
using BellaVio.Data;
using BellaVio.API.Symbols;

namespace 낭
{
    internal class SymbolSpreadsResponse : ResponseMessage
    {
        [JsonProperty("SYMBOL_SPREADS")]
        public IList<FutureSpreadSymbol> Symbols { get; set; }
    }

    internal class ParamUpdatesResponse : ResponseMessage
    {
        [JsonProperty("PARAM_UPDATES")]
        public StrategyEvent[] ParamUpdates { get; set; }
    }

    internal class TimeAndSalesResponse : ResponseMessage
    {
        [JsonProperty("TIME_AND_SALES")]
        public IList<SymbolTrades> Result { get; set; }
    }

    /// <summary>
    /// Groups trade records by symbol, so TIME_AND_SALES can hold trades for several symbols in one
    /// response.
    /// </summary>
    internal class SymbolTrades
    {
        [JsonProperty("EXCH_SYM")]
        public string SymbolId { get; set; }

        [JsonProperty("TRADES")]
        public TradeRecord[] Trades { get; set; }
    }
}
