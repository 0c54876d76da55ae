using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Base of the indicators. Added to a HistoricalData, an indicator is initialized (OnInit) and then updated for every
/// bar of the history (OnUpdate with HistoricalBar), and afterwards for every new bar and every tick of the current
/// bar. Its lines hold one value per bar; SetValue/GetValue and the price accessors count offsets back from the bar
/// being calculated.
/// </summary>
public abstract partial class Indicator : ExecutionEntity
{
    private readonly List<LineSeries> lines = new();
    private readonly object calculationLocker = new();
    private int count;

    public ScriptKey Key { get; internal set; }

    public virtual string ShortName => this.Name;

    public string Description { get; protected set; }

    public bool SeparateWindow { get; set; }

    /// <summary>Painted behind the chart's bars.</summary>
    public bool OnBackGround { get; set; }

    /// <summary>Whether the indicator tells new ticks from new bars (else every update counts as a new bar).</summary>
    public bool IsUpdateTypesSupported { get; set; } = true;

    public HistoricalData HistoricalData { get; private set; }

    public Symbol Symbol => this.HistoricalData?.Symbol;

    /// <summary>The chart that shows the indicator, where there is one.</summary>
    public IChart CurrentChart { get; set; }

    /// <summary>The number of bars calculated so far.</summary>
    public int Count => this.count;

    public LineSeries[] LinesSeries
    {
        get
        {
            lock (this.lines)
                return this.lines.ToArray();
        }
    }

    protected Indicator()
    {
        this.Key = ScriptKey.Create(this.GetType());
    }

    public LineSeries AddLineSeries(string lineName = "", Color lineColor = default, int lineWidth = 1, LineStyle lineStyle = LineStyle.Solid)
    {
        var line = new LineSeries(lineName, lineColor, lineWidth, lineStyle);
        line.Resize(this.count);
        lock (this.lines)
            this.lines.Add(line);
        return line;
    }

    #region Values

    /// <summary>Sets a line's value at the bar that lies offset bars back from the current one.</summary>
    public void SetValue(double value, int lineIndex = 0, int offset = 0)
    {
        var line = this.GetLine(lineIndex);
        line[this.count - 1 - offset] = value;
    }

    /// <summary>A line's value offset bars back from the current one (or from the oldest bar with Begin).</summary>
    /// <remarks>A line the indicator doesn't have holds no values: NaN.</remarks>
    public double GetValue(int offset = 0, int lineIndex = 0, SeekOriginHistory origin = SeekOriginHistory.End)
    {
        var lines = this.LinesSeries;
        if (lineIndex < 0 || lineIndex >= lines.Length)
            return double.NaN;
        var line = lines[lineIndex];
        return origin == SeekOriginHistory.Begin ? line[offset] : line[this.count - 1 - offset];
    }

    public double GetPrice(PriceType priceType, int offset = 0)
    {
        var item = this.GetItem(offset);
        return item == null ? double.NaN : item[priceType];
    }

    public double Open(int offset = 0) => this.GetPrice(PriceType.Open, offset);
    public double High(int offset = 0) => this.GetPrice(PriceType.High, offset);
    public double Low(int offset = 0) => this.GetPrice(PriceType.Low, offset);
    public double Close(int offset = 0) => this.GetPrice(PriceType.Close, offset);
    public double Volume(int offset = 0) => this.GetPrice(PriceType.Volume, offset);

    public DateTime Time(int offset = 0) => this.GetItem(offset)?.TimeLeft ?? default;

    private IHistoryItem GetItem(int offset)
    {
        int index = this.count - 1 - offset;
        var history = this.HistoricalData;
        if (history == null || index < 0 || index >= history.Count)
            return null;
        return history[index, SeekOriginHistory.Begin];
    }

    private LineSeries GetLine(int lineIndex)
    {
        lock (this.lines)
        {
            if (lineIndex < 0 || lineIndex >= this.lines.Count)
                throw new ArgumentOutOfRangeException(nameof(lineIndex), $"{this.Name} has no line {lineIndex}");
            return this.lines[lineIndex];
        }
    }

    #endregion

    #region Overridables

    protected virtual void OnInit()
    { }

    protected virtual void OnUpdate(UpdateArgs args)
    { }

    /// <summary>Called when the indicator leaves its history or is recalculated.</summary>
    protected virtual void OnClear()
    { }

    /// <summary>Paints on the chart that shows the indicator.</summary>
    public virtual void OnPaintChart(PaintChartEventArgs args)
    { }

    /// <summary>Applies changed settings: an indicator on a history is calculated again.</summary>
    protected virtual void OnSettingsUpdated()
    {
        if (this.HistoricalData != null)
            this.Refresh();
    }

    #endregion

    /// <summary>Clears the indicator and calculates it again over its history.</summary>
    public void Refresh()
    {
        var history = this.HistoricalData;
        if (history == null)
            return;

        lock (this.calculationLocker)
        {
            this.OnClear();
            this.Initialize(history);
        }
    }

    #region Calculation (driven by HistoricalData)

    internal void Attach(HistoricalData historicalData)
    {
        lock (this.calculationLocker)
            this.Initialize(historicalData);
    }

    internal void Detach()
    {
        lock (this.calculationLocker)
            this.OnClear();
    }

    private void Initialize(HistoricalData historicalData)
    {
        this.HistoricalData = historicalData;
        this.count = 0;
        foreach (var line in this.LinesSeries)
            line.Resize(0);

        this.OnInit();
        this.Calculate(historicalData.Count, UpdateReason.HistoricalBar);
    }

    /// <summary>
    /// Brings the indicator up to the history's bar count: each missing bar is calculated in turn (the last with the
    /// given reason); with no new bar the current one is updated as a new tick.
    /// </summary>
    internal void Calculate(int barsCount, UpdateReason reason)
    {
        lock (this.calculationLocker)
        {
            if (barsCount <= this.count)
            {
                if (reason != UpdateReason.HistoricalBar && this.count > 0)
                    this.OnUpdate(new UpdateArgs(this.IsUpdateTypesSupported ? UpdateReason.NewTick : UpdateReason.NewBar));
                return;
            }

            while (this.count < barsCount)
            {
                this.count++;
                foreach (var line in this.LinesSeries)
                    line.Resize(this.count);

                var barReason = this.count < barsCount || reason == UpdateReason.HistoricalBar ? UpdateReason.HistoricalBar : UpdateReason.NewBar;
                this.OnUpdate(new UpdateArgs(barReason));
            }
        }
    }

    #endregion
}
