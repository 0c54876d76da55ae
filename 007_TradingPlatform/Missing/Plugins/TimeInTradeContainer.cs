namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>The user's time-in-trade alerts, as the application settings keep them ("timeInTrade").</summary>
public partial class TimeInTradeContainer
{
    public List<TimeInTradeItem> TimeInTradeItems { get; set; } = new();
}
