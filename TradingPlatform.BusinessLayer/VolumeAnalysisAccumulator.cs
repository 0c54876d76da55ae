namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Applies a calculation's settings to the trades it adds up: the volume filter and the sessions, the price level a
/// trade falls in (the tick size times the custom step, where one is set) and the trade's side (its aggressor flag, or by the tick rule:
/// a higher price than the previous trade buys, a lower one sells, the same price keeps the previous side).
/// </summary>
internal sealed class VolumeAnalysisAccumulator
{
    private readonly VolumeAnalysisCalculationParameters parameters;
    private readonly double step;
    private double lastPrice = double.NaN;
    private AggressorFlag lastSide = AggressorFlag.NotSet;

    public VolumeAnalysisAccumulator(VolumeAnalysisCalculationParameters parameters, Symbol symbol)
    {
        this.parameters = parameters;
        // Levels are merged only when asked (a custom tick size or a step of several ticks); else each price is its own level.
        bool custom = parameters != null && (parameters.CustomTickSize > 0 || parameters.CustomStep > 1);
        double tick = parameters != null && parameters.CustomTickSize > 0 ? parameters.CustomTickSize : symbol?.TickSize ?? 0;
        this.step = custom ? tick * Math.Max(1, parameters.CustomStep) : 0;
    }

    public bool Accepts(HistoryItemLast trade)
    {
        if (this.parameters == null)
            return true;
        if (this.parameters.FilteredVolume > 0 && trade.Volume < this.parameters.FilteredVolume)
            return false;
        return this.parameters.SessionsContainer == null || this.parameters.SessionsContainer.ContainsDate(trade.TimeLeft);
    }

    public double LevelPrice(double price)
    {
        if (!(this.step > 0) || double.IsNaN(price))
            return price;
        return Math.Round(Math.Floor(price / this.step + 1e-9) * this.step, 10);
    }

    public AggressorFlag Side(HistoryItemLast trade)
    {
        var type = this.parameters?.DeltaCalculationType ?? DeltaCalculationType.AggressorFlag;
        if (type != DeltaCalculationType.TickDirection)
            return trade.AggressorFlag;

        if (!double.IsNaN(this.lastPrice) && trade.Price != this.lastPrice)
            this.lastSide = trade.Price > this.lastPrice ? AggressorFlag.Buy : AggressorFlag.Sell;
        this.lastPrice = trade.Price;
        return this.lastSide;
    }
}
