/*
 * A single price with a raw timestamp, which Time converts through TimeHelper on every read.
 */
using System;
using System.Text.Json.Serialization;

namespace DeltaVendor.Common;

internal class PriceUpdate
{
    private double _price;
    [JsonPropertyName("price")]
    public double Price { get => _price; set => _price = value; }

    [JsonPropertyName("timestamp")]
    public long Timestamp;
    public DateTime Time => TimeHelper.FromTimestamp(Timestamp);
}
