namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>The time-in-trade editor's side of an alert (written from TimeInTradeItemViewController and its list editor).</summary>
public partial class TimeInTradeItem
{
    /// <summary>The alert's identity: a copy (the list editor stores copies of its rows' alerts) is the same alert.</summary>
    public string Id { get; private set; } = System.Guid.NewGuid().ToString();

    /// <summary>Set by the editor when the symbol, seconds or direction changed: the alert's time counts from now.</summary>
    public bool NeedTimeResetToNow { get; set; }

    public TimeInTradeItem()
    {
    }

    public TimeInTradeItem(TimeInTradeItem other)
    {
        Id = other.Id;
        Symbol = other.Symbol;
        TimeInSeconds = other.TimeInSeconds;
        PLDirection = other.PLDirection;
        isChecked = other.IsChecked;
        ActivatedTime = other.ActivatedTime;
        NeedTimeResetToNow = other.NeedTimeResetToNow;
    }

    public override bool Equals(object obj) => obj is TimeInTradeItem other && other.Id == Id;

    public override int GetHashCode() => Id.GetHashCode();
}
