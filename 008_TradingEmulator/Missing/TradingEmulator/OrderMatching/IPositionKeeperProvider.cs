// The emulator bridge the order matching engine asks for a symbol and account's position keeper (not in the repository;
// written from OrderMatchingEngine and TradeServerEmulatorVendorBase, which implements it).
namespace TradingEmulator.OrderMatching;

internal interface IPositionKeeperProvider
{
    bool 낿(string symbolId, string accountId, out PositionKeeping.PositionKeeper holder);
}
