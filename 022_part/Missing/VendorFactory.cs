namespace 낙;

using System.Globalization;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// Turns the exchange's models into the platform's messages and the platform's order requests into the exchange's
/// order queries. This is the spot form; the per-market factories (SpotMessageFactory spot, BinanceOrderFactory futures, MarginMessageFactory margin) override what
/// differs.
/// </summary>
internal partial class VendorFactory
{
    private protected readonly VendorContext vendorContext;

    public VendorFactory(VendorContext context)
    {
        this.vendorContext = context;
    }

    /// <summary>The exchange every symbol of the connection is listed on.</summary>
    public static string ExchangeId => a.co.냇();

    public virtual SymbolType 낿(BinanceSymbol symbol) => SymbolType.Crypto;

    /// <summary>Spot symbols have no group.</summary>
    public virtual MessageSymbolGroup 낒(BinanceSymbol symbol) => null;

    public virtual MessageSymbol 낭(BinanceSymbol symbol)
    {
        var price = symbol.Filters?.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForPrice);
        var lot = symbol.Filters?.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForLotSize);

        var message = new MessageSymbol(symbol.Name)
        {
            Name = symbol.Name,
            Description = symbol.BaseAsset + "/" + symbol.QuoteAsset,
            SymbolType = this.낿(symbol),
            ExchangeId = ExchangeId,
            HistoryType = HistoryType.Last,
            ProductAssetId = symbol.BaseAsset,
            QuotingCurrencyAssetID = symbol.QuoteAsset,
            LotSize = 1,
            // The futures factory (BinanceOrderFactory) adds the contract's items to the base's list.
            SymbolAdditionalInfo = new List<AdditionalInfoItem>(),
        };

        if (price?.TickSize is > 0)
            message.TickSize = price.TickSize.Value;
        if (lot?.StepSize is > 0)
            message.LotStep = lot.StepSize.Value;
        if (lot?.MinQuantity is > 0)
            message.MinLot = lot.MinQuantity.Value;
        if (lot?.MaxQuantity is > 0)
            message.MaxLot = lot.MaxQuantity.Value;

        return message;
    }

    public virtual MessageAsset 낿(BinanceAsset asset) => new()
    {
        Id = asset.Name,
        Name = asset.Name,
        MinimumChange = Math.Pow(10, -asset.Precision),
    };

    /// <summary>A trade of the market: the taker bought unless the buyer was the maker.</summary>
    public virtual Last 낿(BinanceTrade trade) => new(trade.Symbol, (double)trade.Price, (double)trade.Quantity, trade.Time.AsUnixMillisecondsToDateTime())
    {
        TradeId = trade.Id.ToString(CultureInfo.InvariantCulture),
        AggressorFlag = trade.IsBuyerMarketMaker ? AggressorFlag.Sell : AggressorFlag.Buy,
    };

    /// <summary>A tick of the exchange's trade history (the older factory's CreateHistoryItem); one not after the previous tick is put a tick after it.</summary>
    public virtual HistoryItemLast CreateHistoryItem(BinanceTrade trade, IHistoryItem previous)
    {
        var item = new HistoryItemLast(this.낿(trade));
        if (previous != null && previous.TicksLeft >= item.TicksLeft)
            item.TicksLeft = previous.TicksLeft + 1;
        return item;
    }

    /// <summary>The day's statistics of a 24-hour ticker (a snapshot when loaded by REST, an update from the stream).</summary>
    public virtual DayBar 낿(BinanceTicker ticker, bool isSnapshot = false)
    {
        var time = ticker.CloseTime > 0 ? ticker.CloseTime.AsUnixMillisecondsToDateTime() : Core.Instance.TimeUtils.DateTimeUtcNow;
        return new DayBar(ticker.Symbol, time)
        {
            Open = ToDouble(ticker.OpenPrice),
            High = ToDouble(ticker.HighPrice),
            Low = ToDouble(ticker.LowPrice),
            Last = ToDouble(ticker.LastPrice),
            LastSize = ToDouble(ticker.LastQuantity),
            Bid = ToDouble(ticker.BidPrice),
            BidSize = ToDouble(ticker.BidQuantity),
            Ask = ToDouble(ticker.AskPrice),
            AskSize = ToDouble(ticker.AskQuantity),
            Volume = ToDouble(ticker.BaseAssetVolume),
            Change = ToDouble(ticker.PriceChange),
            ChangePercentage = ToDouble(ticker.PriceChangePercent),
            Trades = ticker.TotalTradesCount,
        };
    }

    /// <summary>The best bid and ask a ticker carries.</summary>
    public virtual Quote 낿(BinanceTicker ticker)
    {
        var time = ticker.CloseTime > 0 ? ticker.CloseTime.AsUnixMillisecondsToDateTime() : Core.Instance.TimeUtils.DateTimeUtcNow;
        return new Quote(ticker.Symbol, ToDouble(ticker.BidPrice), ToDouble(ticker.BidQuantity), ToDouble(ticker.AskPrice), ToDouble(ticker.AskQuantity), time);
    }

    public virtual Quote 낿(BinanceOrderBookTicker ticker, DateTime time)
        => new(ticker.Symbol, (double)ticker.BidPrice, (double)ticker.BidQuantity, (double)ticker.AskPrice, (double)ticker.AskQuantity, time);

    /// <summary>An order book snapshot as the symbol's whole book (bids and asks best first), for the order book keeper.</summary>
    public virtual DOMQuote 낒(string symbol, BinanceOrderBook book)
    {
        var time = Core.Instance.TimeUtils.DateTimeUtcNow;
        var dom = new DOMQuote(symbol, time);
        dom.Bids.AddRange(book.Bids.OrderByDescending(l => l.Key).Select(l => this.낿(QuotePriceType.Bid, symbol, l.Key, l.Value, time)));
        dom.Asks.AddRange(book.Asks.OrderBy(l => l.Key).Select(l => this.낿(QuotePriceType.Ask, symbol, l.Key, l.Value, time)));
        return dom;
    }

    /// <summary>A level of the book, its id the price (size 0 takes the level away).</summary>
    public virtual Level2Quote 낿(QuotePriceType side, string symbol, decimal price, decimal quantity, DateTime time)
        => new(side, symbol, price.ToString(CultureInfo.InvariantCulture), (double)price, (double)quantity, time);

    /// <summary>A bar of the exchange's candles as a history bar (its left edge is the open time).</summary>
    public virtual HistoryItemBar 낿(BinanceBar bar) => new()
    {
        TicksLeft = bar.OpenTime.AsUnixMillisecondsToDateTime().Ticks,
        Open = (double)bar.Open,
        High = (double)bar.High,
        Low = (double)bar.Low,
        Close = (double)bar.Close,
        Volume = (double)bar.Volume,
        Ticks = bar.NumberOfTrades,
        QuoteAssetVolume = (double)bar.QuoteAssetVolume,
    };

    /// <summary>
    /// The order query of a new order: symbol, side, the exchange's name of the order type, quantity, and
    /// the prices the type uses. Limit-priced orders rest good-till-cancel unless the request names another time in
    /// force.
    /// </summary>
    public virtual BinanceNewOrderQueryParams 낿(OrderRequestParameters parameters)
    {
        var query = new BinanceNewOrderQueryParams
        {
            Symbol = parameters.Symbol?.Id,
            Side = parameters.Side == Side.Buy ? "BUY" : "SELL",
            OrderType = ToExchangeOrderType(parameters.OrderTypeId),
            Quantity = (decimal)parameters.Quantity,
        };

        if (!double.IsNaN(parameters.Price) && parameters.Price > 0)
        {
            query.Price = (decimal)parameters.Price;
            query.TimeInForce = parameters.TimeInForce switch
            {
                TimeInForce.IOC => "IOC",
                TimeInForce.FOK => "FOK",
                _ => "GTC",
            };
        }

        if (!double.IsNaN(parameters.TriggerPrice) && parameters.TriggerPrice > 0)
            query.StopPrice = (decimal)parameters.TriggerPrice;

        return query;
    }

    /// <summary>A fill of the account; its fee is the commission in the commission's asset.</summary>
    public virtual MessageTrade 낿(BinanceAccountTrade trade) => new()
    {
        TradeId = trade.Id.ToString(CultureInfo.InvariantCulture),
        SymbolId = trade.Symbol,
        OrderId = trade.OrderId.ToString(CultureInfo.InvariantCulture),
        Price = (double)trade.Price,
        Quantity = (double)trade.Quantity,
        DateTime = trade.Time.AsUnixMillisecondsToDateTime(),
        Side = trade.IsBuyer ? Side.Buy : Side.Sell,
    };

    private static double ToDouble(decimal? value) => value.HasValue ? (double)value.Value : double.NaN;
}
