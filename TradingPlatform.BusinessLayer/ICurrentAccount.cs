namespace TradingPlatform.BusinessLayer;

/// <summary>An object that works with one account at a time.</summary>
public interface ICurrentAccount
{
    Account CurrentAccount { get; set; }
}
