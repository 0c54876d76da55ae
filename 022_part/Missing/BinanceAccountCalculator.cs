namespace BinanceVendor;

using BinanceAPI.Models.MarketData;
using TradingPlatform.BusinessLayer;

/// <summary>
/// The futures trading vendor's PnL and margin arithmetic (BinanceOrderVendor.CalculatePnL, GetMarginInfo), written from
/// its callers for USDT-margined (linear) contracts: a quantity of the base asset, settled in the quote asset. The
/// contract size of a linear contract is 1 (the exchange gives none: 0 counts as 1).
/// </summary>
internal class BinanceAccountCalculator
{
    public BinanceAccountCalculator(낙.낙낱 context)
    {
        this.Context = context;
    }

    private protected 낙.낙낱 Context { get; }

    /// <summary>
    /// The profit of a trade from open to close: quantity x price move, positive when the move favours the side
    /// (a buy of 2 from 100 to 110 gains 20; a negative quantity is a short position's amount).
    /// </summary>
    public virtual double CalculatePnL(Side side, double quantity, double contractSize, double openPrice, double closePrice)
        => (side == Side.Buy ? 1 : -1) * quantity * Size(contractSize) * (closePrice - openPrice);

    /// <summary>The initial margin of a position: its notional value over the leverage (absolute).</summary>
    public virtual double CalculateMargin(double quantity, double contractSize, double price, double leverage)
        => leverage > 0 ? Math.Abs(quantity * Size(contractSize) * price / leverage) : 0.0;

    /// <summary>The asset profit and margin are settled in: the contract's quote (margin) asset.</summary>
    public virtual string GetSettlementAssetId(BinanceSymbol symbol) => symbol.QuoteAsset;

    private static double Size(double contractSize) => contractSize > 0 ? contractSize : 1.0;

    /// <summary>
    /// The initial margin of an order about to be placed: its notional value at the order price over the leverage,
    /// plus the loss it opens with when that price is worse than the mark price (a buy above the mark, a sell below).
    /// </summary>
    public virtual double CalculateMargin(BinanceOrderPreview order)
    {
        var margin = this.CalculateMargin(order.Quantity, 1.0, order.Price, order.Leverage);
        var openLoss = order.Side == Side.Buy ? order.Price - order.MarkPrice : order.MarkPrice - order.Price;
        return openLoss > 0 ? margin + Math.Abs(order.Quantity) * openLoss : margin;
    }
}
