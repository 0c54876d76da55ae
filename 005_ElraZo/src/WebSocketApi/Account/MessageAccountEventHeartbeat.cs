/*
 * Holds the heartbeat message of the account stream, chosen by MessageAccountConverter from its
 * event name; status and timestamp stay as the strings sent.
 */
namespace ElraZo.WebSocketApi.Account
{
    public sealed class MessageAccountEventHeartbeat : MessageAccountEventBase
    {
        #region Properties
        [System.Text.Json.Serialization.JsonPropertyName("status")]
        public string Status { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("timestamp")]
        public string Timestamp { get; set; }
        #endregion
    }
}
