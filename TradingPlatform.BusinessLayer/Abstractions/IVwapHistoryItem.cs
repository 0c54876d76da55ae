namespace TradingPlatform.BusinessLayer.Abstractions;

/// <summary>One VWAP point: the VWAP value at a time with its deviation coefficients and the range it belongs to.</summary>
public interface IVwapHistoryItem : IHistoryItem
{
    int RangeIndex { get; }
    double Value { get; }
    double STDCoefficient { get; }
    double CumulativeVolume { get; }
    double CumulativePriceMVolume { get; }
    double MPDCoefficient { get; }
    VwapDirection Direction { get; }
}
