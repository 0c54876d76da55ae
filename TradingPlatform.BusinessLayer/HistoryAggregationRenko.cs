namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Renko bricks of BrickSize ticks from bars of Period (ticks for TICK1); Extension and Inversion are the percentages of a
/// brick a move must cover to continue or to reverse the trend; the style is offered as the "Style" setting.
/// </summary>
public partial class HistoryAggregationRenko : HistoryAggregation
{
    public Period Period { get; }
    public int BrickSize { get; }
    public RenkoStyle RenkoStyle { get; }
    public int Extension { get; }
    public int Inversion { get; }
    public bool ShowWicks { get; }
    public bool BuildCurrentBar { get; }

    public HistoryAggregationRenko(Period period, HistoryType historyType, int brickSize, RenkoStyle renkoStyle, int extension,
        int inversion, bool showWicks, bool buildCurrentBar)
        : base(historyType)
    {
        this.Period = period;
        this.BrickSize = brickSize;
        this.RenkoStyle = renkoStyle;
        this.Extension = extension;
        this.Inversion = inversion;
        this.ShowWicks = showWicks;
        this.BuildCurrentBar = buildCurrentBar;
    }

    public override Period GetPeriod => this.Period;

    public override IList<SettingItem> Settings => new List<SettingItem>
    {
        new SettingItemSelectorLocalized("Style", new SelectItem(this.RenkoStyle.ToString(), (int)this.RenkoStyle),
            Enum.GetValues<RenkoStyle>().Select(s => new SelectItem(s.ToString(), (int)s)).ToList())
    };

    /// <summary>The aggregation of the bars the bricks are built from: ticks, tick bars or time bars of Period.</summary>
    public HistoryAggregation GetBaseAggregation() => this.Period.BasePeriod != BasePeriod.Tick
        ? new HistoryAggregationTime(this.Period, this.HistoryType)
        : this.Period.PeriodMultiplier == 1
            ? new HistoryAggregationTick(this.HistoryType)
            : new HistoryAggregationTickBars(this.Period.PeriodMultiplier, this.HistoryType);
}
