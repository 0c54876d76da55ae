using BellaVio.API;
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// A position-set update batch. MessageType stays null when absent.
    /// </summary>
    internal class PositionSetUpdatesResponse : 낭냿 {

        [JsonProperty("MSG_TYPE")]
        public ValratecPositionSetUpdateType? MessageType { get; set; }

        [JsonProperty("POSITION_SET_UPDATES")]
        public 낭넑[] PositionSetUpdates { get; set; }
    }
}
