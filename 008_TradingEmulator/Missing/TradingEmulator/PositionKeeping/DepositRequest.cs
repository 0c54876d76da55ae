// A queued deposit (see BalanceRequest).
namespace TradingEmulator.PositionKeeping;

internal sealed class DepositRequest : BalanceRequest
{
}
