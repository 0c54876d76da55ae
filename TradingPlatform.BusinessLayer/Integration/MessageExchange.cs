namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An exchange (market) of a vendor's instruments.</summary>
public partial class MessageExchange : Message
{
    public string Id { get; set; }
    public string ExchangeName { get; set; }
    public int SortIndex { get; set; }
}
