/*
 * Generic wrapper whose INDICATORS list is deserialized into whatever element type the caller
 * supplies as TIndicator.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class IndicatorsResponse<TIndicator> : ResponseMessage {

        [JsonProperty("INDICATORS")]
        public IList<TIndicator> Indicators { get; set; }
    }
}
