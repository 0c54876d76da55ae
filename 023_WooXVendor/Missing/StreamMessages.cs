using Newtonsoft.Json;
using WooXVendor.Common;

namespace WooXVendor.Streaming
{
    /// <summary>An event message of the stream (ping, pong).</summary>
    internal class SubscriptionRequestMessage
    {
        [JsonProperty("event")]
        public string Event { get; set; }
    }

    /// <summary>A subscribe or unsubscribe of one topic: the request id, the event and the topic.</summary>
    internal class SubscriptionRequestMessage<TId, TEvent, TTopic> : SubscriptionRequestMessage
    {
        public SubscriptionRequestMessage(TId id, TEvent eventName, TTopic topic)
        {
            this.Id = id;
            this.Event = eventName?.ToString();
            this.Topic = topic;
        }

        [JsonProperty(Constants.S30)]
        public TId Id { get; set; }

        [JsonProperty("topic")]
        public TTopic Topic { get; set; }
    }

    // The private topics' messages the adapter parses (nothing of this build reads them): only the times it sets.
    internal class ExecutionResponseMessage { public long? EventTime { get; set; } }

    internal class EquityResponseMessage { public long? UpdatedTime { get; set; } }

    internal class PositionResponseMessage { public long? EquityUpdatedTime { get; set; } }

    internal class AccountResponseMessage { public long? Timestamp { get; set; } }

    internal class OrderResponseMessage { }

    internal class KlineResponseMessage { }

    internal class BalancesStreamMessage { }

    internal class EventResponseMessage { }

    internal class InstrumentResponseMessage { }
}
