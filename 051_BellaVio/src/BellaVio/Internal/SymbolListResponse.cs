/*
 * Holds the SYMBOLS list of a symbol list message.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class SymbolListResponse : ResponseMessage {

        [JsonProperty("SYMBOLS")]
        public IList<넌.넌냀> Symbols { get; set; }
    }
}
