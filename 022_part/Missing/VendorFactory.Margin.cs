namespace 낙;

using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// Margin: the messages the margin trading vendor (BinanceMarginVendor) asks the factory for under one name, Build:
/// an open order, the account, a symbol's info.
/// </summary>
internal partial class VendorFactory
{
    public Message Build(BinanceOrder order) => this.낒(order);

    public Message Build() => this.낿();

    public Message Build(BinanceSymbol symbol) => this.낭(symbol);
}
