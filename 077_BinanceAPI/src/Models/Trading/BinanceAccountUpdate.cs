using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Account event of the user-data stream: spot outboundAccountPosition (balances in "B") or futures
/// ACCOUNT_UPDATE (balances and positions inside "a").
/// </summary>
[DataContract]
public class BinanceAccountUpdate
{
    /// <summary>
    /// Kept apart from "E": Json.NET falls back to a case-insensitive match for a key it has no member for.
    /// </summary>
    [DataMember(Name = "e")]
    public string EventType { get; set; }

    [DataMember(Name = "E")]
    public long EventTime { get; set; }

    [DataMember(Name = "T")]
    public long? TransactionTime { get; set; }

    [DataMember(Name = "fs")]
    public string EventsRoute { get; set; }

    [DataMember(Name = "B")]
    public BinanceAccountBalance[] Balances { get; set; }

    [DataMember(Name = "a")]
    public BinanceFuturesAccountUpdateData FuturesAccountUpdateData { get; set; }

    public override string ToString() => $"{EventsRoute} | {Balances?.Length ?? FuturesAccountUpdateData?.Balances?.Length} balances";
}
