/*
 * Plain pair of an optional order ID and symbol, with no JSON mapping.
 */
#nullable enable

namespace 낭;

internal class OrderSymbol
{
    public string? OrderId { get; set; }
    public string? Symbol { get; set; }
}
