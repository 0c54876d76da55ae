/*
 * Holds the list read from the SECURITY_DEFINITIONS key of a definitions message.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class SecurityDefinitionsResponse : ResponseMessage {

        [JsonProperty("SECURITY_DEFINITIONS")]
        public IList<낭넃> Definitions { get; set; }
    }
}
