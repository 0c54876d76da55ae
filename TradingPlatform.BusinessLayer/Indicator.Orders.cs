namespace TradingPlatform.BusinessLayer;

/// <summary>What a watchlist asks of an indicator: its labels (text values it shows beside its lines), its price format,
/// clearing its values.</summary>
public abstract partial class Indicator
{
    private readonly List<AdditionalInfoItemBasic> labels = new();

    /// <summary>The indicator's labels; each label's Value is its current value.</summary>
    public AdditionalInfoItemBasic[] Labels
    {
        get
        {
            lock (this.labels)
                return this.labels.ToArray();
        }
    }

    protected void AddLabel(AdditionalInfoItemBasic label)
    {
        lock (this.labels)
            this.labels.Add(label);
    }

    /// <summary>The label's value and text (null and empty for a label the indicator doesn't have).</summary>
    public ValueProvider GetLabelValue(string labelId)
    {
        var label = this.Labels.FirstOrDefault(l => l.Id == labelId);
        return new ValueProvider(label?.Value, label?.Value?.ToString() ?? string.Empty);
    }

    /// <summary>A price in the precision of the indicator's symbol.</summary>
    public string FormatPrice(double price) => this.Symbol?.FormatPrice(price) ?? price.ToString(System.Globalization.CultureInfo.InvariantCulture);

    /// <summary>Drops the calculated values (the indicator is calculated again when it is next attached to a history).</summary>
    public void Clear()
    {
        lock (this.calculationLocker)
        {
            this.OnClear();
            this.count = 0;
            foreach (var line in this.LinesSeries)
                line.Resize(0);
        }
    }
}

/// <summary>A watchlist indicator that needs a span of time of history (not only a number of bars).</summary>
public interface IRangeWatchlistIndicator : IWatchlistIndicator
{
    TimeSpan MinHistoryRange { get; }
}

public partial class IndicatorInfo
{
    /// <summary>Whether a watchlist can show the indicator (it is a watchlist indicator).</summary>
    public bool IsAvailableInWatchlist => this.Type != null && typeof(IWatchlistIndicator).IsAssignableFrom(this.Type);
}
