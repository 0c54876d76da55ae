namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>Orders symbols by connection, then id; 0 where both name the same symbol.</summary>
    public int CompareTo(Symbol other)
    {
        if (other == null)
            return 1;
        int byConnection = string.CompareOrdinal(this.ConnectionId, other.ConnectionId);
        return byConnection != 0 ? byConnection : string.CompareOrdinal(this.Id, other.Id);
    }

    /// <summary>The price rounded to the nearest multiple of the given tick size (not the symbol's own).</summary>
    public double RoundPriceToTickSize(double price, double tickSize)
    {
        if (double.IsNaN(tickSize))
            return this.RoundPriceToTickSize(price); // no custom tick size (the DOM ladder's order columns pass NaN): the symbol's own
        if (double.IsNaN(price) || double.IsInfinity(price) || tickSize <= 0)
            return price;
        return Math.Round(Math.Round(price / tickSize) * tickSize, GetDecimals(tickSize));
    }

    /// <summary>Bars of one period built from that kind of price, from a time (UTC) up to now.</summary>
    public HistoricalData GetHistory(Period period, HistoryType historyType, DateTime fromTime)
        => this.GetHistory(new HistoryRequestParameters
        {
            Symbol = this,
            Aggregation = new HistoryAggregationTime(period, historyType),
            FromTime = fromTime,
        });
}
