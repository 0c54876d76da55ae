namespace TradingPlatform.BusinessLayer;

public sealed partial class HistoryAggregationsManager
{
    /// <summary>A processor that builds the request's aggregation (time bars) from finer history; initialized with the request.</summary>
    public HistoryProcessor CreateHistoryProcessor(HistoryRequestParameters parameters)
    {
        HistoryProcessor processor = parameters?.Aggregation switch
        {
            HistoryAggregationTime and not (HistoryAggregationKagi or HistoryAggregationLineBreak or HistoryAggregationPointsAndFigures) => new TimeBarsHistoryProcessor(),
            null => throw new NotSupportedException("No history processor without an aggregation"),
            _ => CreatePartProcessor(parameters.Aggregation) ?? throw new NotSupportedException($"No history processor for {parameters.Aggregation.Name}")
        };
        processor.Initialize(parameters);
        return processor;
    }

    /// <summary>
    /// The part processor for an aggregation, found in the program's part assemblies by name (HistoryAggregationX is built
    /// by HistoryProcessorX; reading the types runs none of them) and created by its parameterless constructor.
    /// </summary>
    private static HistoryProcessor CreatePartProcessor(HistoryAggregation aggregation)
    {
        var type = FindPartProcessorType(aggregation);
        return type == null ? null : (HistoryProcessor)Activator.CreateInstance(type, nonPublic: true);
    }

    /// <summary>The part processor type that builds the aggregation (found by name, none of its code run), or null.</summary>
    internal static Type FindPartProcessorType(HistoryAggregation aggregation)
    {
        const string aggregationPrefix = nameof(HistoryAggregation);
        var name = aggregation.GetType().Name;
        if (!name.StartsWith(aggregationPrefix, StringComparison.Ordinal))
            return null;
        var processorName = nameof(HistoryProcessor) + name.Substring(aggregationPrefix.Length);
        PartsLoader.LoadParts();
        return PartsLoader.FindTypes<HistoryProcessor>().FirstOrDefault(t => t.Name == processorName && !t.IsAbstract);
    }
}

/// <summary>
/// Time bars of the request's period from finer bars or ticks: each source item falls into the bar whose left border
/// is its time rounded down to the period (calendar months and years for those periods); open, high, low, close and
/// volume are combined in time order.
/// </summary>
internal sealed class TimeBarsHistoryProcessor : HistoryProcessor
{
    private Period period;

    public override void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        base.Initialize(historyRequestParameters);
        this.period = ((HistoryAggregationTime)historyRequestParameters.Aggregation).Period;
    }

    public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
    {
        ArgumentNullException.ThrowIfNull(historyHolder);
        var result = new List<IHistoryItem>();
        HistoryItemBar bar = null;
        foreach (var item in (historyHolder.History ?? new List<IHistoryItem>()).OrderBy(i => i.TicksLeft))
        {
            historyHolder.RequestParameters?.CancellationToken.ThrowIfCancellationRequested();
            var left = this.LeftBorder(item.TicksLeft);
            double open, high, low, close, volume;
            switch (item)
            {
                case HistoryItemBar source:
                    (open, high, low, close, volume) = (source.Open, source.High, source.Low, source.Close, source.Volume);
                    break;
                case HistoryItemLast last:
                    (open, high, low, close, volume) = (last.Price, last.Price, last.Price, last.Price, last.Volume);
                    break;
                default:
                    continue;
            }

            if (bar == null || bar.TicksLeft != left)
            {
                bar = new HistoryItemBar { TicksLeft = left, Open = open, High = high, Low = low, Close = close, Volume = volume, Ticks = 1 };
                result.Add(bar);
            }
            else
            {
                bar.High = Math.Max(bar.High, high);
                bar.Low = Math.Min(bar.Low, low);
                bar.Close = close;
                bar.Volume += volume;
                bar.Ticks++;
            }
        }
        return result;
    }

    private long LeftBorder(long ticks)
    {
        var time = new DateTime(ticks, DateTimeKind.Utc);
        switch (this.period.BasePeriod)
        {
            case BasePeriod.Month:
                var months = (time.Year * 12 + time.Month - 1) / this.period.PeriodMultiplier * this.period.PeriodMultiplier;
                return new DateTime(months / 12, months % 12 + 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks;
            case BasePeriod.Year:
                return new DateTime(Math.Max(1, time.Year / this.period.PeriodMultiplier * this.period.PeriodMultiplier), 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks;
            default:
                var length = this.period.Ticks;
                return length <= 0 ? ticks : ticks / length * length;
        }
    }
}
