using System.Collections.Generic;
using Newtonsoft.Json;
using 넌;

namespace BellaVio.Internal {
    /// <summary>
    /// Search hits split into groups, symbols and most liquid symbols. Each list may be null.
    /// </summary>
    internal class SearchResult {

        [JsonProperty("GROUPS")]
        public IList<넌냶> Group { get; set; }

        [JsonProperty("SYMBOL_INFOS")]
        public IList<넌냶> SymbolInfos { get; set; }

        [JsonProperty("MOST_LIQUID_SYMBOLS")]
        public IList<넌냶> LiquidSymbolInfos { get; set; }
    }
}
