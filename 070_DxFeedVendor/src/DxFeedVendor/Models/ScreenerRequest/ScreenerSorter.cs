/*
 * Sort entry for one data point index, with an optional direction and nullable fields prefixed
 * Obsolete.
 */
namespace DxFeedVendor.Models.ScreenerRequest;

public record ScreenerSorter
{
    public int Datapoint { get; init; }
    public int? Direction { get; init; }
    public int? ObsoleteBiasOld { get; init; }
    public int? ObsoleteExtremaLow { get; init; }
    public int? ObsoleteExtremaHigh { get; init; }
    public FilterOption[]? ObsoleteOptions { get; init; }
}
