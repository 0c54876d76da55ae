namespace TradingPlatform.BusinessLayer;

/// <summary>One item of a history: its time span (in DateTime ticks, UTC) and its values by PriceType.</summary>
public interface IHistoryItem
{
    long TicksLeft { get; set; }
    long TicksRight { get; set; }
    DateTime TimeLeft { get; }
    DateTime TimeRight => new(this.TicksRight, DateTimeKind.Utc);
    double this[PriceType priceType] { get; }

    /// <summary>The item's volume analysis, where one was calculated for it.</summary>
    VolumeAnalysisData VolumeAnalysisData { get => null; set { } }

    /// <summary>Stores a named value on the item (e.g. a processor's marks); items that keep no data ignore it.</summary>
    void SetData(string key, object value) { }

    /// <summary>Reads a named value stored by SetData, where it is of type T.</summary>
    bool TryGetData<T>(string key, out T value)
    {
        value = default;
        return false;
    }
}
