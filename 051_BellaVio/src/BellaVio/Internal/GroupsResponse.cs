/*
 * Holds the GROUPS list of plain strings from a groups message.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class GroupsResponse : ResponseMessage {

        [JsonProperty("GROUPS")]
        public IList<string> Groups { get; set; }
    }
}
