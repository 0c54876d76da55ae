using System.Collections.Generic;
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// Symbol records list.
    /// </summary>
    internal class SymbolsResponse : ResponseMessage {

        [JsonProperty("SYMBOLS")]
        public IList<넌.넌냤> Symbols { get; set; }
    }
}
