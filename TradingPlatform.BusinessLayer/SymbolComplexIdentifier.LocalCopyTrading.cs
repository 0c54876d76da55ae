namespace TradingPlatform.BusinessLayer;

/// <summary>Two identifiers are equal when they name the same symbol of the same connection (the copy-trading panel
/// keys its symbol maps and compares requests' symbols by them).</summary>
public partial class SymbolComplexIdentifier : IEquatable<SymbolComplexIdentifier>
{
    public bool Equals(SymbolComplexIdentifier other)
        => other is not null && this.SymbolId == other.SymbolId && this.ConnectionId == other.ConnectionId;

    public override bool Equals(object obj) => this.Equals(obj as SymbolComplexIdentifier);

    public override int GetHashCode() => HashCode.Combine(this.SymbolId, this.ConnectionId);

    public static bool operator ==(SymbolComplexIdentifier left, SymbolComplexIdentifier right)
        => left is null ? right is null : left.Equals(right);

    public static bool operator !=(SymbolComplexIdentifier left, SymbolComplexIdentifier right) => !(left == right);

    public override string ToString() => $"{this.SymbolId}@{this.ConnectionId}";
}
