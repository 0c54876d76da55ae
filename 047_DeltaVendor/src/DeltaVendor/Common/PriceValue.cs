/*
 * One price, read from the short JSON key p.
 */
using System.Text.Json.Serialization;

namespace DeltaVendor.Common;

internal class PriceValue
{
    private double _price;
    [JsonPropertyName("p")]
    public double Price { get => _price; set => _price = value; }
}
