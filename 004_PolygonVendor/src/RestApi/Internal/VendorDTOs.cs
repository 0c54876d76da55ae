/*
 * Data contracts for a single-ticker snapshot reply. SnapshotResponse adds the snapshot object and
 * request id to the inherited status, and SnapshotTicker nests the day, min and prevDay bars plus
 * the last trade and quote.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.RestApi.Internal;

[DataContract]
internal class SnapshotTicker
{
    [DataMember(Name = "ticker")]
    public string Ticker { get; set; }

    [DataMember(Name = "day")]
    public SnapshotBar Day { get; set; }

    [DataMember(Name = "lastTrade")]
    public PolygonTradeTick LastTrade { get; set; }

    [DataMember(Name = "lastQuote")]
    public SnapshotQuote LastQuote { get; set; }

    [DataMember(Name = "min")]
    public SnapshotBar Min { get; set; }

    [DataMember(Name = "prevDay")]
    public SnapshotBar PrevDay { get; set; }

    [DataMember(Name = "todaysChange")]
    public double TodaysChange { get; set; }

    [DataMember(Name = "todaysChangePerc")]
    public double TodaysChangePerc { get; set; }

    [DataMember(Name = "updated")]
    public double Updated { get; set; }
}

[DataContract]
internal class SnapshotResponse : PolygonResponse
{
    /// <summary>
    /// The JSON key "ticker" here holds the whole snapshot object, while SnapshotTicker's own
    /// "ticker" key is the symbol string.
    /// </summary>
    [DataMember(Name = "ticker")]
    public SnapshotTicker SnapshotData { get; set; }

    [DataMember(Name = "request_id")]
    public string RequestId { get; set; }
}

[DataContract]
internal class SnapshotQuote
{
    /// <summary>
    /// Contract names differ only by case: lowercase p and s fill the bid side, and uppercase P and
    /// S fill the ask side, so the exact key case picks the member.
    /// </summary>
    [DataMember(Name = "p")]
    public double BidPrice { get; set; }

    [DataMember(Name = "s")]
    public double BidSize { get; set; }

    [DataMember(Name = "P")]
    public double AskPrice { get; set; }

    [DataMember(Name = "S")]
    public double AskSize { get; set; }

    [DataMember(Name = "t")]
    public long Timestamp { get; set; }
}
