/*
 * Holds one order-book snapshot: a sequence number and the ask and bid levels. The JsonConverter
 * attribute routes deserialization through OrderBookSnapshotConverter, so the JsonProperty names
 * here do not drive how the arrays are read.
 */
using Newtonsoft.Json;

namespace 납;

[JsonConverter(typeof(OrderBookSnapshotConverter))]
internal class OrderBookSnapshot
{
    private long? sequence;

    private OrderBookLevel[] asks;

    private OrderBookLevel[] bids;

    [JsonProperty("sequence")]
    public long? Sequence
    {
        get
        {
            return sequence;
        }
        set
        {
            sequence = value;
        }
    }

    [JsonProperty("asks")]
    public OrderBookLevel[] Asks
    {
        get
        {
            return asks;
        }
        set
        {
            asks = value;
        }
    }

    [JsonProperty("bids")]
    public OrderBookLevel[] Bids
    {
        get
        {
            return bids;
        }
        set
        {
            bids = value;
        }
    }
}
