namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>
    /// History of a kind the vendor doesn't serve (its metadata lists others, not this one): the kind's processor builds it
    /// from the vendor's time bars of the kind's period (ticks for kinds built tick by tick). Null where the vendor serves it
    /// or no part builds it (the request goes to the vendor as it is).
    /// </summary>
    private IList<IHistoryItem> LoadBuiltHistory(HistoryRequestParameters parameters)
    {
        var aggregation = parameters.Aggregation;
        var allowed = this.HistoryMetadata?.AllowedAggregations;
        if (aggregation == null || this.Connection == null || aggregation.GetType() == typeof(HistoryAggregationTime) || aggregation.GetType() == typeof(HistoryAggregationTick)
            || allowed == null || allowed.Length == 0 || allowed.Contains(aggregation.Name) || HistoryAggregationsManager.FindPartProcessorType(aggregation) == null)
            return null;

        using var processor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(parameters);
        var period = aggregation.GetPeriod;
        var source = parameters.Copy;
        source.Aggregation = period.BasePeriod == BasePeriod.Tick
            ? new HistoryAggregationTick(aggregation.HistoryType)
            : new HistoryAggregationTime(period, aggregation.HistoryType);
        processor.CorrectHistoryRequestBorders(source);
        return processor.AggregateHistory(new HistoryHolder(this.Connection.LoadHistory(source) ?? new List<IHistoryItem>(), source, 100));
    }
}
