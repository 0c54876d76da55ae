/*
 * Best bid and ask with their quantities and a raw timestamp, which Time converts through
 * TimeHelper on each read. DeltaQuote hides the two quantities and maps them from its own JSON
 * names.
 */
using System;
using System.Text.Json.Serialization;

namespace DeltaVendor.Common;

internal class QuoteUpdate
{
    private double _askQty;
    [JsonPropertyName("ask_qty")]
    public double AskQty { get => _askQty; set => _askQty = value; }

    private double _ask;
    [JsonPropertyName("best_ask")]
    public double Ask { get => _ask; set => _ask = value; }

    private double _bidQty;
    [JsonPropertyName("bid_qty")]
    public double BidQty { get => _bidQty; set => _bidQty = value; }

    private double _bid;
    [JsonPropertyName("best_bid")]
    public double Bid { get => _bid; set => _bid = value; }

    [JsonPropertyName("timestamp")]
    public long Timestamp;
    public DateTime Time => TimeHelper.FromTimestamp(Timestamp);
}
