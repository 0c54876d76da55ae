namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>History of any aggregation from a time (UTC) up to now, or up to toTime where given.</summary>
    public HistoricalData GetHistory(HistoryAggregation aggregation, DateTime fromTime, DateTime toTime = default)
        => this.GetHistory(new HistoryRequestParameters
        {
            Symbol = this,
            Aggregation = aggregation,
            FromTime = fromTime,
            ToTime = toTime
        });
}
