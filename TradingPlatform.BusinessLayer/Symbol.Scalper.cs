using System.Globalization;

namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>A value in points (price units) with the symbol's precision and a unit after it (the ladder's position info).</summary>
    public string GetFormattedPoints(double points, string unit)
        => $"{Math.Round(points, this.Precision).ToString("0.########", CultureInfo.InvariantCulture)} {unit}".TrimEnd();

    /// <summary>The whole book's buy/sell size as a feed reports it (NaN: not reported; the ladder sums its levels).</summary>
    public double TotalBuyQuantity { get; internal set; } = double.NaN;

    public double TotalSellQuantity { get; internal set; } = double.NaN;
}

public partial class Symbol
{
    private double LadderStep(double customTickSize) => !double.IsNaN(customTickSize) && customTickSize > 0 ? customTickSize : this.TickSize;

    /// <summary>
    /// The price moved by a signed number of ticks (of the custom tick size when one is given), from the price rounded
    /// to the tick (the DOM ladder's rows: its top, the price above the ask, below the bid).
    /// </summary>
    public decimal Ceil(double price, decimal ticks, bool roundFirst, double customTickSize)
    {
        double step = LadderStep(customTickSize);
        double start = roundFirst ? this.RoundPriceToTickSize(price, step) : price;
        return (decimal)start + ticks * (decimal)step;
    }

    /// <summary>The number of ticks (of the custom tick size when one is given) in a price distance.</summary>
    public decimal GetTicksCount(double price, decimal distance, bool roundToTicks, double customTickSize)
    {
        decimal ticks = distance / (decimal)LadderStep(customTickSize);
        return roundToTicks ? Math.Round(ticks) : ticks;
    }

    /// <summary>The variable tick band right above a band (null at the top).</summary>
    public VariableTick NextVariableTickSizeRight(VariableTick tick)
        => this.VariableTickList?.FirstOrDefault(t => t.LowPrice == tick.HighPrice);

    /// <summary>The variable tick band right below a band (null at the bottom).</summary>
    public VariableTick NextVariableTickSizeLeft(VariableTick tick)
        => this.VariableTickList?.FirstOrDefault(t => t.HighPrice == tick.LowPrice);
}
