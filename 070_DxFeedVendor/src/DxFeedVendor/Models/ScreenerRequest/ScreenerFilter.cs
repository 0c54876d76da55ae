/*
 * Pairs a data point index with untyped alternatives and an optional negation.
 */
namespace DxFeedVendor.Models.ScreenerRequest;

public record ScreenerFilter
{
    public int Datapoint { get; init; }
    public object[]? Alternatives { get; init; }
    public bool? ObsoleteIsNot { get; init; }
}
