/*
 * Reads the SYMBOLS key as a list of FuturesSymbol entries, the same key SymbolListResponse binds
 * to another element type.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using 낭;
using BellaVio.API.Symbols;

namespace BellaVio.Internal {
    internal class SymbolsResponse : ResponseMessage {

        [JsonProperty("SYMBOLS")]
        public IList<FuturesSymbol> Symbols { get; set; }
    }
}
