using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>What the symbol lookup shows of a symbol (its exchange: Symbol.Sim.cs): its vendor group, whether it has options or futures.</summary>
public partial class Symbol
{
    private string groupId;

    /// <summary>Whether the vendor lists options of this symbol (None where it doesn't tell).</summary>
    public AvailableDerivatives AvailableOptions { get; internal set; }

    /// <summary>Whether the vendor lists futures of this symbol (None where it doesn't tell).</summary>
    public AvailableDerivatives AvailableFutures { get; internal set; }

    /// <summary>Other exchanges the symbol's options trade on (none told by the vendors' messages: empty).</summary>
    public IList<Exchange> AvailableOptionsExchanges { get; internal set; } = new List<Exchange>();

    /// <summary>The vendor's group of the symbol (from the connection's symbol groups); null where it has none.</summary>
    public SymbolGroup Group => this.groupId == null ? null : this.Connection?.BusinessObjects.GetSymbolGroup(this.groupId);

    private void UpdateLookupDetails(MessageSymbol message)
    {
        this.AvailableOptions = message.AvailableOptions;
        this.AvailableFutures = message.AvailableFutures;
        this.groupId = message.GroupId;
    }
}
