using Newtonsoft.Json;

namespace 납;

/// <summary>
/// Deserialization goes through the custom converter, so the JsonProperty names below do not
/// control how a snapshot is read.
/// </summary>
[JsonConverter(typeof(납냬))]
internal class 납냯
{
    private long? sequence;

    /// <summary>
    /// Asks and bids stay null when the key is absent, which is different from an empty side.
    /// </summary>
    private 납냶[] asks;

    private 납냶[] bids;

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
    public 납냶[] Asks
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
    public 납냶[] Bids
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
