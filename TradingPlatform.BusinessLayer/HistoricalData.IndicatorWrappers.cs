namespace TradingPlatform.BusinessLayer;

public partial class HistoricalData
{
    /// <summary>The wrapper of an indicator this history runs; false when the indicator is not on it.</summary>
    public bool TryGetIndicatorWrapper(Indicator indicator, out IndicatorWrapper wrapper)
    {
        wrapper = null;
        if (indicator == null)
            return false;
        lock (this.indicators)
        {
            if (!this.indicators.Contains(indicator))
                return false;
        }
        wrapper = new IndicatorWrapper(indicator, this);
        return true;
    }
}
