// A queued withdrawal (see BalanceRequest).
namespace TradingEmulator.PositionKeeping;

internal sealed class WithdrawalRequest : BalanceRequest
{
}
