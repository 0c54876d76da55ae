using System.Globalization;

namespace TradingPlatform.BusinessLayer;

/// <summary>The symbol's price step and the price, tick and quantity arithmetic and formatting built on it.</summary>
public partial class Symbol
{
    public double TickSize { get; internal set; } = 0.01;

    /// <summary>Digits after the decimal point of the tick size (0.25 gives 2, 0.001 gives 3).</summary>
    public int Precision => GetDecimals(this.TickSize);

    /// <summary>The price rounded to the nearest multiple of the tick size.</summary>
    public double RoundPriceToTickSize(double price)
    {
        if (double.IsNaN(price) || double.IsInfinity(price) || this.TickSize <= 0)
            return price;
        return Math.Round(Math.Round(price / this.TickSize) * this.TickSize, this.Precision);
    }

    /// <summary>The price that lies that many ticks (negative: down) from the given one.</summary>
    public double CalculatePrice(double price, double ticks)
    {
        if (double.IsNaN(price))
            return price;
        return Math.Round(price + ticks * this.TickSize, this.Precision + 2);
    }

    /// <summary>The number of ticks from the first price to the second (negative when the second is lower).</summary>
    public double CalculateTicks(double fromPrice, double toPrice)
        => this.TickSize <= 0 ? double.NaN : Math.Round((toPrice - fromPrice) / this.TickSize, 6);

    public string FormatPrice(double price)
        => double.IsNaN(price) ? "NaN" : price.ToString("F" + this.Precision, CultureInfo.InvariantCulture);

    /// <summary>A quantity as text: in lots, or (inLots false) in units of the lot size; abbreviated as 4.2K / 1.5M.</summary>
    public string FormatQuantity(double quantity, bool inLots = true, bool abbreviate = false)
    {
        double value = inLots ? quantity : quantity * this.LotSize;
        if (!abbreviate)
            return value.ToString("0.########", CultureInfo.InvariantCulture);

        double abs = Math.Abs(value);
        return abs switch
        {
            >= 1e9 => (value / 1e9).ToString("0.#", CultureInfo.InvariantCulture) + "B",
            >= 1e6 => (value / 1e6).ToString("0.#", CultureInfo.InvariantCulture) + "M",
            >= 1e3 => (value / 1e3).ToString("0.#", CultureInfo.InvariantCulture) + "K",
            _ => value.ToString("0.##", CultureInfo.InvariantCulture),
        };
    }

    /// <summary>An offset with its unit, e.g. "10 ticks".</summary>
    public string FormatOffset(double offset, string unit) => $"{offset.ToString("0.########", CultureInfo.InvariantCulture)} {unit}".TrimEnd();

    /// <summary>Bars of one period from a time (UTC) up to now, or up to toTime where given.</summary>
    public HistoricalData GetHistory(Period period, DateTime fromTime, DateTime toTime = default)
        => this.GetHistory(new HistoryRequestParameters
        {
            Symbol = this,
            Aggregation = new HistoryAggregationTime(period, this.HistoryType),
            FromTime = fromTime,
            ToTime = toTime
        });

    /// <summary>How long a span of history is asked for at once: a day of ticks, or a year of bars.</summary>
    public TimeSpan GetHistoryDownloadingStep(HistoryAggregation aggregation)
        => aggregation is HistoryAggregationTick ? TimeSpan.FromDays(1) : TimeSpan.FromDays(365);

    private static int GetDecimals(double step)
    {
        if (step <= 0 || double.IsNaN(step) || double.IsInfinity(step))
            return 2;
        int decimals = 0;
        while (Math.Abs(step - Math.Round(step)) > 1e-9 && decimals < 10)
        {
            step *= 10;
            decimals++;
        }
        return decimals;
    }
}
