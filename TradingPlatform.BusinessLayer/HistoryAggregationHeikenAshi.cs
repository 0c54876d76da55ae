namespace TradingPlatform.BusinessLayer;

/// <summary>Heiken-Ashi candles built over bars of Source (a time unit, ticks or volume) of Value each, optionally smoothed twice.</summary>
public partial class HistoryAggregationHeikenAshi : HistoryAggregation
{
    /// <summary>The kind as the time frame screen lists it.</summary>
    public override string Title => "Heikin Ashi";

    public HeikenAshiSource Source { get; }
    public int Value { get; }
    public bool SetCloseToCurrentPriceForLastBar { get; }
    public bool Smoothing { get; }
    public HeikenAshiSmoosedType SmoothingType1 { get; }
    public HeikenAshiSmoosedType SmoothingType2 { get; }
    public int SmoothingPeriod { get; }

    public HistoryAggregationHeikenAshi(HeikenAshiSource source, int value, HistoryType historyType, bool setCloseToCurrentPriceForLastBar,
        bool smoothing, HeikenAshiSmoosedType smoothingType1, HeikenAshiSmoosedType smoothingType2, int smoothingPeriod)
        : base(historyType)
    {
        this.Source = source;
        this.Value = value;
        this.SetCloseToCurrentPriceForLastBar = setCloseToCurrentPriceForLastBar;
        this.Smoothing = smoothing;
        this.SmoothingType1 = smoothingType1;
        this.SmoothingType2 = smoothingType2;
        this.SmoothingPeriod = smoothingPeriod;
    }
}
