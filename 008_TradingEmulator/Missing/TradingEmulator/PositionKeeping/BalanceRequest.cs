// A deposit or withdrawal queued from the account operations form and applied on the next book (not in the repository;
// written from TradeServerEmulatorVendorBase.Deposit/Withdraw/ProcessBalanceRequests).
namespace TradingEmulator.PositionKeeping;

internal abstract class BalanceRequest
{
    public string AccountId { get; set; }
    public double Amount { get; set; }
    public string AssetId { get; set; }
}
