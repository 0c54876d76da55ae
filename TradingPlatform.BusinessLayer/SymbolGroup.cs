using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A group a vendor sorts its symbols into (e.g. indices, metals): its id, shown name and order.</summary>
public class SymbolGroup
{
    public string Id { get; }
    public string GroupName { get; }
    public int SortIndex { get; }

    internal SymbolGroup(MessageSymbolGroup message)
    {
        this.Id = message.Id;
        this.GroupName = message.GroupName ?? message.Id;
        this.SortIndex = message.SortIndex;
    }

    public override string ToString() => this.GroupName;
}
