namespace TradingPlatform.BusinessLayer;

/// <summary>A calculator that links an order form's quantity to the account's balance (a vendor may give one per symbol).</summary>
public partial interface IBalanceCalculator : IDisposable
{
}
