/*
 * Loosely typed screener request whose category, data points, selectors, filters, sorters and
 * options are all nullable.
 */
namespace DxFeedVendor.Models.ScreenerRequest;

public record ScreenerRequest
{
    public string? InstrumentCategory { get; init; }
    public object[]? DataPoints { get; init; }
    public Selector[]? Selectors { get; init; }
    public ScreenerFilter[]? Filters { get; init; }
    public object[]? Sorters { get; init; }
    public ScreenOption[]? Options { get; init; }
}
