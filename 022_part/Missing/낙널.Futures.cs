namespace 낙;

using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using BinanceVendor.Business.Factories.Workers;
using BinanceVendor.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// 022 futures: what the futures message factory 낗낤 (and the builders that set its workers) call of the base: the
/// account and close-order workers, close orders, the futures part of an open order, and the mark price and funding
/// of a premium index. Written from those callers.
/// </summary>
internal partial class 낙널
{
    /// <summary>Builds the account message where a market's account differs (futures, portfolio margin).</summary>
    public IBinanceFactoryWorker<낙낱, MessageAccount> AccountWorker { get; init; }

    /// <summary>Turns a close order into the exchange's order.</summary>
    public IBinanceFactoryWorker<BinanceCloseOrderParameters, BinanceNewOrderQueryParams> CloseOrderWorker { get; init; }

    /// <summary>The exchange's order that closes a position at a price (through the close-order worker).</summary>
    public virtual BinanceNewOrderQueryParams 낿(BinanceCloseOrderParameters parameters)
        => (this.CloseOrderWorker ?? new 낙냢(this.낒넆냗)).Create(parameters);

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
}
