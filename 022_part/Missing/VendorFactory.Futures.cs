namespace 낙;

using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using BinanceVendor.Business.Factories.Workers;
using BinanceVendor.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// Futures: what the futures message factory BinanceOrderFactory (and the builders that set its workers) call of the base: the
/// account and close-order workers, close orders, the futures part of an open order, and the mark price and funding
/// of a premium index. Written from those callers.
/// </summary>
internal partial class VendorFactory
{
    /// <summary>Builds the account message where a market's account differs (futures, portfolio margin): the factory's account (낿).</summary>
    public IBinanceFactoryWorker<VendorContext, MessageAccount> AccountWorker { get; init; }

    /// <summary>Turns a close order into the exchange's order.</summary>
    public IBinanceFactoryWorker<BinanceCloseOrderParameters, BinanceNewOrderQueryParams> CloseOrderWorker { get; init; }

    /// <summary>The exchange's order that closes a position at a price (through the close-order worker).</summary>
    public virtual BinanceNewOrderQueryParams 낿(BinanceCloseOrderParameters parameters)
        => (this.CloseOrderWorker ?? new BinanceCloseOrderWorker(this.vendorContext)).Create(parameters);

    /// <summary>
    /// The futures part of an open order, after its type-specific items: futures orders carry their average fill price
    /// (the futures order has no cumulative quote quantity to compute it from).
    /// </summary>
    private protected virtual void 낒(MessageOpenOrder message, BinanceOrder order)
    {
        if (order.AveragePrice > 0)
            message.AverageFillPrice = (double)order.AveragePrice;
    }

    /// <summary>The symbol's mark price.</summary>
    public virtual Mark 낒(BinancePremiumIndex premiumIndex)
        => new(premiumIndex.Symbol, this.PremiumIndexTime(premiumIndex), (double)premiumIndex.MarkPrice);

    /// <summary>The symbol's funding: the current rate and the next funding time.</summary>
    public virtual DayBar 낿(BinancePremiumIndex premiumIndex) => new(premiumIndex.Symbol, this.PremiumIndexTime(premiumIndex))
    {
        FundingRate = (double)premiumIndex.FundingRate,
        FundingTime = premiumIndex.NextFundingTime.AsUnixMillisecondsToDateTime(),
    };

    private DateTime PremiumIndexTime(BinancePremiumIndex premiumIndex)
        => premiumIndex.Time > 0 ? premiumIndex.Time.AsUnixMillisecondsToDateTime() : Core.Instance.TimeUtils.DateTimeUtcNow;

    // ---- the futures trading vendor's names (BinanceOrderVendor) ----

    /// <summary>A symbol's message anew (its leverage, margin type and brackets changed).</summary>
    public MessageSymbol CreateSymbolInfoMessage(BinanceSymbol symbol) => this.낭(symbol);

    /// <summary>The account's message: the account worker's where the market has one, else the plain account.</summary>
    public MessageAccount CreateAccountMessage() => this.낿();

    /// <summary>
    /// The account worker's account under the connection's account id: the id its orders, positions and balances
    /// carry (the worker's own id is a hidden string, and two ids would make the platform list two accounts).
    /// </summary>
    private protected MessageAccount OwnAccount(MessageAccount account)
    {
        account.AccountId = this.AccountId;
        return account;
    }

    /// <summary>The exchange's order for an order the platform places.</summary>
    public BinanceNewOrderQueryParams CreateQueryParams(OrderRequestParameters parameters) => this.낿(parameters);

    /// <summary>
    /// A protective (stop loss or take profit) order of an entry: a close order of the entry's quantity whose stop price
    /// is the holder's price, or the reference price moved by the holder's offset (below it for a sell-side stop loss
    /// and a buy-side take profit, above otherwise).
    /// </summary>
    public BinanceNewOrderQueryParams CreateQueryParams(string symbol, Side side, string orderType, decimal price, SlTpHolder holder)
    {
        var stopPrice = (decimal)holder.Price;
        if (holder.PriceMeasurement == PriceMeasurement.Offset)
        {
            var below = (side == Side.Sell) == (holder.Type == CloseOrderType.SL);
            stopPrice = below ? price - stopPrice : price + stopPrice;
        }

        return this.낿(new BinanceCloseOrderParameters(symbol, side, orderType, stopPrice, (decimal)holder.Quantity));
    }

    /// <summary>An open position: its side from the amount's sign, keyed by symbol and position side.</summary>
    public MessageOpenPosition CreateOpenPositionMessage(BinancePosition position) => new(position.Symbol)
    {
        PositionId = 낗.BinanceOrderFactory.낿(position.Symbol, position.PositionSide),
        AccountId = this.AccountId,
        Side = position.Amount < 0 ? Side.Sell : Side.Buy,
        Quantity = Math.Abs(position.Amount ?? 0),
        OpenPrice = position.EntryPrice ?? double.NaN,
        OpenTime = position.UpdateTime is > 0 ? position.UpdateTime.Value.AsUnixMillisecondsToDateTime() : Core.Instance.TimeUtils.DateTimeUtcNow,
        LiquidationPrice = position.LiquidationPrice is > 0 ? position.LiquidationPrice.Value : double.NaN,
    };

    /// <summary>A position that closed (its amount went to zero).</summary>
    public MessageClosePosition CreateClosedPositionMessage(BinancePosition position) => new()
    {
        PositionId = 낗.BinanceOrderFactory.낿(position.Symbol, position.PositionSide),
    };
}
