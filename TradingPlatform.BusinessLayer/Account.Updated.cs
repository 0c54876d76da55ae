namespace TradingPlatform.BusinessLayer;

/// <summary>The account tells when its vendor updated it (balance, details).</summary>
public partial class Account : IUpdatableNotifierEntity<Account>
{
    /// <summary>Raised when the account's vendor sends it again with new details.</summary>
    public event Action<Account> Updated;

    internal void OnUpdated() => this.Updated?.Invoke(this);
}
