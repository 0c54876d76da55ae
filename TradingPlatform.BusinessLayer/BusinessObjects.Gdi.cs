using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class BusinessObjects
{
    private Dictionary<string, SymbolGroup> symbolGroups;

    /// <summary>The kinds of the connection's symbols.</summary>
    public SymbolType[] SymbolTypes => this.symbols.Values.Select(s => s.SymbolType).Distinct().ToArray();

    /// <summary>The vendor's symbol group of that id (the groups are asked of the vendor once, when first needed).</summary>
    internal SymbolGroup GetSymbolGroup(string id)
    {
        if (this.symbolGroups == null)
        {
            var vendor = this.connection?.Vendor;
            if (vendor == null)
                return null;
            var groups = new Dictionary<string, SymbolGroup>();
            foreach (var message in vendor.GetSymbolGroups(CancellationToken.None) ?? new List<MessageSymbolGroup>())
                if (message?.Id != null)
                    groups[message.Id] = new SymbolGroup(message);
            this.symbolGroups = groups;
        }
        return id != null && this.symbolGroups.TryGetValue(id, out var group) ? group : null;
    }
}
