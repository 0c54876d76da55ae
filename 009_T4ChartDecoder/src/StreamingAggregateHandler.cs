/*
 * Turns the same aggregate chart callbacks as AggregateDataHandler into record objects, but
 * appends them all to one flat Records list instead of sorting them by type. The list therefore
 * keeps the exact callback order across all record types. The field mapping in each method matches
 * AggregateDataHandler, so a change to one usually needs the same change in the other.
 */
using T4;
using static T4.ChartDataReaderAggr;

namespace T4ChartDecoder;

internal sealed class StreamingAggregateHandler :
    IChartDataHandler
{

    /// <summary>
    /// Created once with the handler and never replaced; it is a mutable List, so callers can read,
    /// remove or clear entries, and nothing here limits its growth.
    /// </summary>
    public List<IMarketDataRecord> Records { get; } = new List<IMarketDataRecord>();

    public void OnBar(T4.ChartFormatAggr.Bar bar)
    {
        // IsLive and Tag stay at their defaults of false and null.
        Records.Add(new Bar
        {
            MarketId = bar.MarketID,
            TradeDate = bar.TradeDate,
            Time = bar.Time,
            CloseTime = bar.CloseTime,
            Open = bar.OpenPrice,
            High = bar.HighPrice,
            Low = bar.LowPrice,
            Close = bar.ClosePrice,
            Volume = bar.Volume,
            VolumeAtBid = bar.VolumeAtBid,
            VolumeAtOffer = bar.VolumeAtOffer,
            Trades = bar.Trades,
            TradesAtBid = bar.TradesAtBid,
            TradesAtOffer = bar.TradesAtOffer
        });
    }

    public void OnMarketDefinition(
        string marketID,
        Price minPriceIncrement,
        int decimals,
        string priceCode,
        decimal tickValue,
        string vpt,
        Price? minCabPrice)
    {
        // Dates come from the local clock at callback time because the callback supplies none.
        Records.Add(new MarketDefinition
        {
            MarketId = marketID,
            TradeDate = DateTime.Today,
            Time = DateTime.Now,
            MinPriceIncrement = minPriceIncrement,
            Decimals = decimals,
            PriceCode = priceCode,
            TickValue = tickValue,
            VPT = vpt,
            MinCabPrice = minCabPrice
        });
    }

    public void OnModeChange(
        string marketID,
        DateTime tradeDate,
        DateTime time,
        MarketMode marketMode)
    {
        Records.Add(new ModeChange
        {
            MarketId = marketID,
            TradeDate = tradeDate,
            Time = time,
            MarketMode = marketMode
        });
    }

    public void OnOpenInterest(
        string marketID,
        DateTime tradeDate,
        DateTime time,
        int openInterest)
    {
        Records.Add(new OpenInterest
        {
            MarketId = marketID,
            TradeDate = tradeDate,
            Time = time,
            OpenInterestValue = openInterest
        });
    }

    public void OnSettlement(
        string marketID,
        DateTime tradeDate,
        DateTime time,
        Price settlementPrice,
        bool isHeld)
    {
        // HeldSettlementPrice is left null here.
        Records.Add(new Settlement
        {
            MarketId = marketID,
            TradeDate = tradeDate,
            Time = time,
            SettlementPrice = settlementPrice,
            IsHeld = isHeld
        });
    }
}
