// The emulator bridge the order matching engine asks for a symbol and account's position keeper (not in the repository;
// written from OrderMatchingEngine and TradeServerEmulatorVendorBase, which implements it).
namespace 낿;

internal interface 냅
{
    bool 낿(string symbolId, string accountId, out 낒.낒낒 holder);
}
