namespace TradingPlatform.BusinessLayer;

/// <summary>Two identifiers are equal when they name the same account of the same connection (the copy-trading panel
/// compares requests' and orders' accounts by them).</summary>
public partial class AccountComplexIdentifier : IEquatable<AccountComplexIdentifier>
{
    public bool Equals(AccountComplexIdentifier other)
        => other is not null && this.AccountId == other.AccountId && this.ConnectionId == other.ConnectionId;

    public override bool Equals(object obj) => this.Equals(obj as AccountComplexIdentifier);

    public override int GetHashCode() => HashCode.Combine(this.AccountId, this.ConnectionId);

    public static bool operator ==(AccountComplexIdentifier left, AccountComplexIdentifier right)
        => left is null ? right is null : left.Equals(right);

    public static bool operator !=(AccountComplexIdentifier left, AccountComplexIdentifier right) => !(left == right);
}
