using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// listenKeyExpired event: the stream's key is no longer valid.
/// </summary>
[DataContract]
public class BinanceListenKeyExpired
{
    /// <summary>
    /// Kept apart from "E": Json.NET falls back to a case-insensitive match for a key it has no member for.
    /// </summary>
    [DataMember(Name = "e")]
    public string EventType { get; set; }

    [DataMember(Name = "E")]
    public long EventTime { get; set; }

    [DataMember(Name = "listenKey")]
    public string ListenKey { get; set; }

    public override string ToString() => $"listen key expired | {ListenKey}";
}
