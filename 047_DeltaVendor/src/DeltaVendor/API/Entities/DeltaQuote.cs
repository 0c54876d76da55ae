/*
 * Quote sizes come from ask_size and bid_size and hide the base quantities, so reads through a
 * QuoteUpdate reference get the base values.
 */
using System.Text.Json.Serialization;

namespace DeltaVendor.API.Entities;

internal class DeltaQuote : global::DeltaVendor.Common.QuoteUpdate
{
    private double _askSize;
    [JsonPropertyName("ask_size")]
    public new double AskQty { get => _askSize; set => _askSize = value; }

    private double _bidSize;
    [JsonPropertyName("bid_size")]
    public new double BidQty { get => _bidSize; set => _bidSize = value; }
}
