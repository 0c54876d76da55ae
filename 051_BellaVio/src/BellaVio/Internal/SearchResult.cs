/*
 * Groups, symbol infos and most liquid symbols all deserialize to ExchangeSymbol lists; the GROUPS
 * key binds to the property named Group.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using 넌;
using BellaVio.API.Symbols;

namespace BellaVio.Internal {
    internal class SearchResult {

        [JsonProperty("GROUPS")]
        public IList<ExchangeSymbol> Group { get; set; }

        [JsonProperty("SYMBOL_INFOS")]
        public IList<ExchangeSymbol> SymbolInfos { get; set; }

        [JsonProperty("MOST_LIQUID_SYMBOLS")]
        public IList<ExchangeSymbol> LiquidSymbolInfos { get; set; }
    }
}
