namespace TradingPlatform.BusinessLayer;

/// <summary>Why a crypto account raised BalanceUpdated.</summary>
public enum AccountBalanceEventReason
{
    /// <summary>A balance of an asset the account did not hold before was added.</summary>
    BalanceUpdate,
    /// <summary>The values of a balance the account already holds changed.</summary>
    ValuesUpdate
}
