namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A group a vendor sorts its symbols into (e.g. currencies, indices), by id, with its shown name and order.</summary>
public class MessageSymbolGroup : Message
{
    public string Id { get; set; }

    public string GroupName { get; set; }

    public int SortIndex { get; set; }
}
