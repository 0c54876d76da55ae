/*
 * Holds a bias and two extrema integers; BiasOld defaults to 1.
 */
namespace DxFeedVendor.Models.ScreenerRequest;

public record FilterOption
{
    public int BiasOld { get; set; } = 1;
    public int ExtremaLow { get; set; }
    public int ExtremaHigh { get; set; }
}
