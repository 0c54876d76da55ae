namespace 낗;

using BinanceAPI.Models.MarketData;
using TradingPlatform.BusinessLayer;

/// <summary>
/// The COIN-M (inverse) form of the futures trading vendor's PnL and margin arithmetic, as the part's
/// CoinMarginedMarginCalculator reckons it: a quantity of contracts of a size in the quote currency, settled in the
/// base coin; PnL = side x qty x size x (1/open - 1/close), margin = |qty x size / leverage / price|.
/// </summary>
internal class 낗낙(낙.낙낱 context) : BinanceVendor.BinanceAccountCalculator(context)
{
    public override double CalculatePnL(Side side, double quantity, double contractSize, double openPrice, double closePrice)
        => (side == Side.Buy ? 1 : -1) * quantity * contractSize * (1 / openPrice - 1 / closePrice);

    public override double CalculateMargin(double quantity, double contractSize, double price, double leverage)
        => leverage > 0 && price > 0 ? Math.Abs(quantity * contractSize / leverage / price) : 0.0;

    public override string GetSettlementAssetId(BinanceSymbol symbol) => symbol.BaseAsset;

    /// <summary>The order's initial margin at its price, plus the loss (in coin) it opens with against the mark price.</summary>
    public override double CalculateMargin(BinanceVendor.BinanceOrderPreview order)
    {
        var size = this.Context.Cache.Symbols.TryGetValue(order.SymbolId, out var symbol) ? symbol.ContractSize : 0.0;
        var side = order.Side == Side.Buy ? -1 : 1;
        var openLoss = Math.Abs(Math.Min(0, side * (order.Quantity * size / order.MarkPrice - order.Quantity * size / order.Price)));
        return this.CalculateMargin(order.Quantity, size, order.Price, order.Leverage) + openLoss;
    }
}
