namespace TradingPlatform.BusinessLayer;

public sealed partial class HistoryAggregationsManager
{
    private readonly Lazy<bool> builtKinds;

    public HistoryAggregationsManager()
    {
        this.builtKinds = new Lazy<bool>(this.RegisterBuiltKinds);
    }

    /// <summary>
    /// The chart's bar kinds with the default parameters their processors' GetInfo gives (read here: a processor's
    /// static members run its guards, and the list is read without building anything).
    /// </summary>
    private static IEnumerable<HistoryAggregation> BarKinds() => new HistoryAggregation[]
    {
        new HistoryAggregationTickBars(1, HistoryType.Last) { AllowMinVolumeFilter = true },
        new HistoryAggregationTickLastAggregated(),
        new HistoryAggregationRenko(Period.MIN1, HistoryType.Last, 10, RenkoStyle.LowToHigh, 100, 100, false, true),
        new HistoryAggregationRangeBars(10, HistoryType.Last),
        new HistoryAggregationKagi(Period.MIN15, HistoryType.Last, 10),
        new HistoryAggregationLineBreak(Period.MIN15, HistoryType.Last, 3),
        new HistoryAggregationPointsAndFigures(Period.MIN1, HistoryType.Last, 5, 3, PointsAndFiguresStyle.Close),
        new HistoryAggregationHeikenAshi(HeikenAshiSource.Min, 1, HistoryType.Last, false, false, HeikenAshiSmoosedType.HChLSmoother, HeikenAshiSmoosedType.LWMA, 10),
        new HistoryAggregationReversal(13, 5, HistoryProcessorReversalCalculationType.PriceRange),
        new HistoryAggregationDeltaBars(1000),
        new HistoryAggregationPriceChangesCountBars(100, HistoryType.Last),
        new HistoryAggregationZalviVanBars(20),
    };

    /// <summary>Registers each bar kind whose processor is in the program's parts (031), once.</summary>
    private bool RegisterBuiltKinds()
    {
        foreach (var kind in BarKinds())
            if (FindPartProcessorType(kind) != null)
                this.Register(kind);
        return true;
    }
}
