namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The built-in "Price Action Zones" (group Trend), which 046's price action screen finds by name: over the last
/// History Depth bars it marks the pivots (a bar whose high, or low, is the highest, or lowest, of the two bars on each
/// side) and groups pivot prices that lie within one average bar range of each other; a group of at least Control points
/// pivots is a zone: its price the mean of the group, its bottom and top the group's extremes (at least half an average
/// range apart around the price), from its first pivot's time to its last. The zones of the last calculated bar are read
/// from the setting "Zones" (a group per zone holding Top, Bottom, Price, From, To); the line is the nearest zone's
/// price at each bar.
/// </summary>
public class PriceActionZonesIndicator : Indicator
{
    private const int PIVOT_SIDE_BARS = 2;

    [InputParameter("History Depth", 0, 5, 100000, 1, 0)]
    public int HistoryDepth = 100;

    [InputParameter("Control points", 1, 2, 100, 1, 0)]
    public int ControlPoints = 3;

    private List<(double Top, double Bottom, double Price, DateTime From, DateTime To)> zones = new();

    public PriceActionZonesIndicator()
    {
        this.Name = "Price Action Zones";
        this.AddLineSeries("Zone", System.Drawing.Color.Goldenrod, 1, LineStyle.Solid);
    }

    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            var zoneItems = this.zones.Select((z, i) => (SettingItem)new SettingItemGroup("Zone " + i, new List<SettingItem>
            {
                new SettingItemDouble("Top", z.Top),
                new SettingItemDouble("Bottom", z.Bottom),
                new SettingItemDouble("Price", z.Price),
                new SettingItemDateTime("From", z.From),
                new SettingItemDateTime("To", z.To),
            })).ToList();
            settings.Add(new SettingItemGroup("Zones", zoneItems, 100) { Visible = false });
            return settings;
        }
        set => base.Settings = value;
    }

    protected override void OnInit() => this.zones = new();

    protected override void OnUpdate(UpdateArgs args)
    {
        var history = this.HistoricalData;
        // the zones are worked out once the history's last bar is reached (and again on each new bar or tick)
        if (history == null || this.Count < history.Count)
            return;

        int depth = Math.Min(this.HistoryDepth, this.Count);
        var bars = new List<HistoryItemBar>(depth);
        for (int offset = depth - 1; offset >= 0; offset--)
            if (history[this.Count - 1 - offset, SeekOriginHistory.Begin] is HistoryItemBar bar)
                bars.Add(bar);
        if (bars.Count == 0)
            return;

        double averageRange = bars.Average(b => b.High - b.Low);
        var pivots = new List<(double Price, DateTime Time)>();
        for (int i = PIVOT_SIDE_BARS; i < bars.Count - PIVOT_SIDE_BARS; i++)
        {
            bool isHigh = true, isLow = true;
            for (int j = i - PIVOT_SIDE_BARS; j <= i + PIVOT_SIDE_BARS; j++)
            {
                if (j == i)
                    continue;
                isHigh &= bars[i].High >= bars[j].High;
                isLow &= bars[i].Low <= bars[j].Low;
            }
            if (isHigh)
                pivots.Add((bars[i].High, bars[i].TimeLeft));
            if (isLow)
                pivots.Add((bars[i].Low, bars[i].TimeLeft));
        }

        var found = new List<(double Top, double Bottom, double Price, DateTime From, DateTime To)>();
        pivots.Sort((a, b) => a.Price.CompareTo(b.Price));
        for (int start = 0; start < pivots.Count;)
        {
            int end = start;
            while (end + 1 < pivots.Count && pivots[end + 1].Price - pivots[start].Price <= averageRange)
                end++;

            var group = pivots.GetRange(start, end - start + 1);
            if (group.Count >= this.ControlPoints)
            {
                double price = group.Average(p => p.Price);
                found.Add((Math.Max(group[^1].Price, price + averageRange / 4), Math.Min(group[0].Price, price - averageRange / 4), price,
                    group.Min(p => p.Time), group.Max(p => p.Time)));
            }
            start = end + 1;
        }
        this.zones = found;

        if (found.Count > 0)
        {
            double close = this.Close();
            this.SetValue(found.OrderBy(z => Math.Abs(z.Price - close)).First().Price);
        }
    }
}
