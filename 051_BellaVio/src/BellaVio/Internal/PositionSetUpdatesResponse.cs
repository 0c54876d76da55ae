/*
 * Carries the update type from MSG_TYPE, nullable so a message without that key deserializes as
 * null, along with the POSITION_SET_UPDATES array.
 */
using BellaVio.API;
using Newtonsoft.Json;
using 낭;
using BellaVio.API.Contracts;

namespace BellaVio.Internal {
    internal class PositionSetUpdatesResponse : ResponseMessage {

        [JsonProperty("MSG_TYPE")]
        public ValratecPositionSetUpdateType? MessageType { get; set; }

        [JsonProperty("POSITION_SET_UPDATES")]
        public PositionSet[] PositionSetUpdates { get; set; }
    }
}
