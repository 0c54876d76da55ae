/*
 * Turns decoder callbacks for aggregate chart data into record objects and hands each one to a
 * MarketDataCollection. Each On method builds one record from its arguments and calls AddRecord,
 * which files it in the list for its type, so records of one type keep callback order. The handler
 * keeps no state except the collection reference.
 */
using T4;
using static T4.ChartDataReaderAggr;
using AggBar = T4.ChartFormatAggr.Bar;

namespace T4ChartDecoder;

internal sealed class AggregateDataHandler : IChartDataHandler
{
    /// <summary>
    /// Supplied by the caller and never replaced; each callback adds one record to it.
    /// </summary>
    private readonly MarketDataCollection _collection;

    public AggregateDataHandler(MarketDataCollection collection)
    {
        _collection = collection;
    }

    public void OnBar(AggBar bar)
    {
        // IsLive and Tag are not set, so they stay false and null; Trades comes from the bar,
        // which overrides the -1 default in Bar.
        _collection.AddRecord(new Bar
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
        // The callback carries no dates, so both come from the local clock when it runs; because
        // Time is the sort key in GetAllChronological, definitions sort by decode time, not market
        // time.
        _collection.AddRecord(new MarketDefinition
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
        _collection.AddRecord(new ModeChange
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
        _collection.AddRecord(new OpenInterest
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
        // HeldSettlementPrice is not supplied here and stays null, even when isHeld is true.
        _collection.AddRecord(new Settlement
        {
            MarketId = marketID,
            TradeDate = tradeDate,
            Time = time,
            SettlementPrice = settlementPrice,
            IsHeld = isHeld
        });
    }
}
