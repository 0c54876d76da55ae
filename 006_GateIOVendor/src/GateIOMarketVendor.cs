/*
 * Turns exchange data into the trading platform's vendor messages: live market-data callbacks, the
 * symbol and asset catalogue, and candle and trade history. The constructor registers four
 * OnMarketData overloads with the client. Each overload converts one kind of exchange payload into
 * a platform message and passes it to PushMessage. Connect must succeed first, because it fills
 * the symbols map and assets set that every lookup, subscription, search and history request
 * reads. Disconnect removes the same four handlers and closes the client. Spot instruments become
 * GateIOSymbol entries and futures become GateIOContract entries, and each path casts according to
 * InstrumentType.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GateIOVendor.API;
using GateIOVendor.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace GateIOVendor
{
  internal class GateIOMarketVendor : Vendor
  {
    /// <summary>
    /// Shared by every member. It supplies the connection, the REST providers, the subscriptions
    /// and the history calls, and it delivers the streamed data.
    /// </summary>
    private readonly GateIOClient client;
    /// <summary>
    /// Keyed by GateIOInstrumentId and filled only in Connect. Before a successful connect it is
    /// empty, so subscriptions and history requests for any id quietly do nothing.
    /// </summary>
    protected readonly Dictionary<string, GateIOInstrument> symbols;
    /// <summary>
    /// Base and quote asset ids taken from both spot symbols and futures contracts, each held once.
    /// GetAssets reports it in set enumeration order.
    /// </summary>
    protected readonly HashSet<string> assets;
    /// <summary>
    /// Keyed by instrument id. In this class an entry is only removed, when a Level2 subscription
    /// ends.
    /// </summary>
    protected readonly ConcurrentDictionary<string, GateIOQuoteSnapshot> quoteSnapshots;
    public readonly object SyncRoot;

    public GateIOMarketVendor(GateIOClient client)
    {
      this.client = client;
      this.SyncRoot = new object();
      // Each handler wraps the overload of OnMarketData that matches its delegate type, so the
      // compiler picks the order-book, best-bid-ask, ticker or trade overload here. Disconnect
      // builds matching delegates to remove them.
      this.client.AddHandler(new GateIOOrderBookHandler(this.OnMarketData));
      this.client.AddHandler(new GateIOBestBidAskHandler(this.OnMarketData));
      this.client.AddHandler(new GateIOTickerHandler(this.OnMarketData));
      this.client.AddHandler(new GateIOTradeHandler(this.OnMarketData));
      this.symbols = new Dictionary<string, GateIOInstrument>();
      this.assets = new HashSet<string>();
      this.quoteSnapshots = new ConcurrentDictionary<string, GateIOQuoteSnapshot>();
    }

    private void OnMarketData(GateIOInstrument instrument, GateIOOrderBook orderBook)
    {
      // Builds one depth message that carries every ask and bid level of the received book, each
      // stamped with the book's time. The price's ToString text serves as each level's id, so two
      // levels at the same price get the same id.
      DOMQuote quote = new DOMQuote(instrument.GateIOInstrumentId, orderBook.Time);
      foreach (API.REST.Models.GateIOOrderBookLevelItem gateIoOrderBookLevelItem in orderBook.Asks)
        quote.Asks.Add(new Level2Quote(QuotePriceType.Ask, instrument.GateIOInstrumentId, gateIoOrderBookLevelItem.Price.ToString(), gateIoOrderBookLevelItem.Price, gateIoOrderBookLevelItem.Size, orderBook.Time));
      foreach (API.REST.Models.GateIOOrderBookLevelItem gateIoOrderBookLevelItem in orderBook.Bids)
        quote.Bids.Add(new Level2Quote(QuotePriceType.Bid, instrument.GateIOInstrumentId, gateIoOrderBookLevelItem.Price.ToString(), gateIoOrderBookLevelItem.Price, gateIoOrderBookLevelItem.Size, orderBook.Time));
      this.PushMessage(quote);
    }

    private void OnMarketData(GateIOInstrument instrument, GateIOBestBidAsk bestBidAsk)
    {
      // Sends top of book only: the best bid and ask prices with their amounts, as one Quote per
      // update.
      Quote message = new Quote(instrument.GateIOInstrumentId, bestBidAsk.Bid, bestBidAsk.BidAmount, bestBidAsk.Ask, bestBidAsk.AskAmount, bestBidAsk.Time);
      this.PushMessage(message);
    }

    private void OnMarketData(GateIOInstrument instrument, GateIOTicker ticker)
    {
      // Maps the exchange's rolling ticker to the platform's daily bar. Bid and ask are copied
      // only for spot instruments, so futures DayBars leave them unset.
      DayBar message = new DayBar(instrument.GateIOInstrumentId, ticker.Time);
      if (instrument.InstrumentType == GateIOInstrumentType.Spot)
      {
        message.Ask = ticker.LowestAsk;
        message.Bid = ticker.HighestBid;
      }
      message.Last = ticker.Last;
      message.Volume = ticker.BaseVolume;
      message.High = ticker.High24h;
      message.Low = ticker.Low_24h;
      message.ChangePercentage = ticker.ChangePercentage;
      message.QuoteAssetVolume = ticker.QuoteVolume;
      // Funding rate and funding time are nullable and are copied only when present, which
      // typically holds for futures. A spot ticker without them leaves these fields at their
      // defaults.
      if (ticker.FundingRate.HasValue)
        message.FundingRate = ticker.FundingRate.Value;
      if (ticker.FundingTime.HasValue)
        message.FundingTime = ticker.FundingTime.Value;
      this.PushMessage(message);
    }

    private void OnMarketData(GateIOInstrument instrument, GateIOTrade trade)
    {
      // The sign of trade.Size carries the aggressor side, and the magnitude carries the volume.
      // For example, size -0.5 gives volume 0.5 with Sell, and size 2 gives volume 2 with Buy. A
      // size of exactly 0 falls to Sell.
      Last message = new Last(instrument.GateIOInstrumentId, trade.Price, Math.Abs(trade.Size), trade.Time)
      {
        AggressorFlag = trade.Size > 0.0 ? AggressorFlag.Buy : AggressorFlag.Sell
      };
      this.PushMessage(message);
    }

    public override ConnectionResult Connect(
      ConnectRequestParameters connectRequestParameters)
    {
      // A request that is already cancelled returns before any network call, so the client is
      // never asked to connect.
      if (connectRequestParameters.CancellationToken.IsCancellationRequested)
        return ConnectionResult.CreateCancelled(GateIOStrings.ConnectionName());
      string error;
      // The client reports failure through its return value and an error text, not an exception.
      // On failure the catalogue stays as it was and the text becomes the failure result.
      if (this.client.Connect(connectRequestParameters.CancellationToken, out error))
      {
        // Both lists are fetched in full before processing. Spot symbols are handled first and
        // contracts second, so if a contract shares an id with a spot symbol, the contract
        // overwrites it in the map.
        List<GateIOSymbol> list1 = this.client.SymbolsProvider.GetSymbols().ToList<GateIOSymbol>();
        List<GateIOContract> list2 = this.client.ContractsProvider.GetContracts().ToList<GateIOContract>();
        foreach (GateIOSymbol gateIoSymbol in list1)
        {
          if (!this.assets.Contains(gateIoSymbol.Base))
            this.assets.Add(gateIoSymbol.Base);
          if (!this.assets.Contains(gateIoSymbol.Quote))
            this.assets.Add(gateIoSymbol.Quote);
          // Untradable spot pairs are left out of the symbol map but still add their assets.
          // Contracts get no such filter and are all stored.
          if (gateIoSymbol.TradeStatus != API.REST.Models.GateIOTradeStatus.untradable)
            this.symbols[gateIoSymbol.GateIOInstrumentId] = gateIoSymbol;
        }
        foreach (GateIOContract gateIoContract in list2)
        {
          if (!this.assets.Contains(gateIoContract.BaseCurrencyAssetID))
            this.assets.Add(gateIoContract.BaseCurrencyAssetID);
          if (!this.assets.Contains(gateIoContract.QuotingCurrencyAssetID))
            this.assets.Add(gateIoContract.QuotingCurrencyAssetID);
          // The indexer overwrites rather than throws on a repeated id, so a second connect
          // refreshes entries in place, and the last entry seen for an id wins.
          this.symbols[gateIoContract.GateIOInstrumentId] = gateIoContract;
        }
        return ConnectionResult.CreateSuccess(GateIOStrings.ConnectionName(), (IList<SettingItem>) null);
      }
      return ConnectionResult.CreateFail(error, (IList<SettingItem>) null);
    }

    public override void OnConnected(CancellationToken token)
    {
      base.OnConnected(token);
      // Runs after the base connected handling, so the connected message is logged once the
      // platform side has finished.
      Core.Instance.Loggers.Log(GateIOStrings.ConnectedMessage(), LoggingLevel.Trading);
    }

    public override void Disconnect()
    {
      // Handlers are removed before the client disconnects, so this vendor stops receiving pushes.
      // The base Disconnect runs in every case, even without a client.
      if (this.client != null)
      {
        this.client.RemoveHandler(new GateIOOrderBookHandler(this.OnMarketData));
        this.client.RemoveHandler(new GateIOBestBidAskHandler(this.OnMarketData));
        this.client.RemoveHandler(new GateIOTickerHandler(this.OnMarketData));
        this.client.RemoveHandler(new GateIOTradeHandler(this.OnMarketData));
        this.client.Disconnect();
      }
      base.Disconnect();
    }

    public override PingResult Ping()
    {
      // A client that reports it is not connected yields a Disconnected result and a log entry on
      // each ping. Otherwise the client's RTT value is reported as the round-trip time.
      if (this.client != null && !this.client.IsConnected)
      {
        Core.Instance.Loggers.Log(GateIOStrings.DisconnectedMessage(), LoggingLevel.Trading);
        return PingResult.Disconnected();
      }
      return new PingResult()
      {
        State = PingEnum.Connected,
        RoundTripTime = new TimeSpan?(this.client.RTT)
      };
    }

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
      GateIOInstrument instrument;
      // Ids missing from the catalogue are ignored without error. This covers the case where
      // Connect has not filled the map yet.
      if (!this.symbols.TryGetValue(parameters.SymbolId, out instrument))
        return;
      // Only Quote, Level2 and Last map to exchange streams. Any other subscribe type falls
      // through the switch and does nothing.
      switch (parameters.SubscribeType)
      {
        case SubscribeQuoteType.Quote:
          this.client.SubscribeQuotes(instrument);
          break;
        case SubscribeQuoteType.Level2:
          this.client.SubscribeOrderBook(instrument);
          break;
        case SubscribeQuoteType.Last:
          this.client.SubscribeTrades(instrument);
          break;
      }
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
      GateIOInstrument instrument;
      // Uses the same lookup as SubscribeSymbol, so an unknown id is likewise ignored.
      if (!this.symbols.TryGetValue(parameters.SymbolId, out instrument))
        return;
      switch (parameters.SubscribeType)
      {
        case SubscribeQuoteType.Quote:
          this.client.UnsubscribeQuotes(instrument);
          break;
        case SubscribeQuoteType.Level2:
          this.client.UnsubscribeOrderBook(instrument);
          GateIOQuoteSnapshot quoteSnapshot;
          // Ending the depth stream also drops any stored snapshot for that instrument. A later
          // Level2 subscription therefore starts without stale book state.
          this.quoteSnapshots.TryRemove(instrument.GateIOInstrumentId, out quoteSnapshot);
          break;
        case SubscribeQuoteType.Last:
          this.client.UnsubscribeTrades(instrument);
          break;
      }
    }

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
    {
      // Matches the two instrument kinds the catalogue can hold: spot pairs report Crypto and
      // contracts report Futures.
      return new MessageSymbolTypes()
      {
        SymbolTypes = new SymbolType[2]
        {
          SymbolType.Crypto,
          SymbolType.Futures
        }
      };
    }

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
      // Spot symbols come first and futures second. The casts inside the Create helpers rely on
      // Spot entries being GateIOSymbol and Futures entries being GateIOContract. An entry whose
      // InstrumentType disagrees with its runtime type throws InvalidCastException here. Entries
      // of any other instrument type are not returned.
      List<MessageSymbol> messageSymbolList = this.symbols.Values
        .Where(symbol => symbol.InstrumentType == GateIOInstrumentType.Spot)
        .Select(symbol => this.CreateSpotMessageSymbol(symbol))
        .ToList();
      messageSymbolList.AddRange(this.symbols.Values
        .Where(symbol => symbol.InstrumentType == GateIOInstrumentType.Futures)
        .Select(symbol => this.CreateFuturesMessageSymbol(symbol))
        .ToList());
      return messageSymbolList;
    }

    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
      List<MessageAsset> messageAssetList = new List<MessageAsset>();
      // Each asset id becomes a MessageAsset whose name equals its id. Assets come from untradable
      // spot pairs as well, so the list can hold assets with no listed symbol.
      foreach (string id in this.assets)
        messageAssetList.Add(this.CreateAsset(id));
      return messageAssetList;
    }

    public override IList<MessageExchange> GetExchanges(CancellationToken token)
    {
      // Always a single exchange, so every symbol built below refers to this one exchange id.
      return new List<MessageExchange>()
      {
        new MessageExchange() { ExchangeName = GateIOStrings.ExchangeName(), Id = GateIOStrings.ExchangeId() }
      };
    }

    public override IList<MessageSymbolInfo> SearchSymbols(
      SearchSymbolsRequestParameters requestParameters)
    {
      List<MessageSymbolInfo> messageSymbolInfoList = new List<MessageSymbolInfo>();
      // Matches the filter as a case-insensitive substring of Name. An empty filter matches every
      // entry, and a null filter makes string.Contains throw. Spot matches come before futures
      // matches, and the casts assume the same InstrumentType-to-type pairing as GetSymbols.
      messageSymbolInfoList.AddRange(this.symbols.Values
        .Where(symbol => symbol.InstrumentType == GateIOInstrumentType.Spot && symbol.Name.Contains(requestParameters.FilterName, StringComparison.InvariantCultureIgnoreCase))
        .Select(symbol => this.CreateMessageSymbol((GateIOSymbol) symbol))
        .Cast<MessageSymbolInfo>()
        .ToList());
      messageSymbolInfoList.AddRange(this.symbols.Values
        .Where(symbol => symbol.InstrumentType == GateIOInstrumentType.Futures && symbol.Name.Contains(requestParameters.FilterName, StringComparison.InvariantCultureIgnoreCase))
        .Select(symbol => this.CreateMessageSymbol((GateIOContract) symbol))
        .Cast<MessageSymbolInfo>()
        .ToList());
      return messageSymbolInfoList;
    }

    /// <summary>
    /// Tick history is requested in one-hour steps, minute bars in one-day steps and day bars in
    /// 1000-day steps. Tick aggregation allows Last only, while mark history is offered for time
    /// aggregation.
    /// </summary>
    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
    {
      // AllowedPeriods comes from GateIOPeriods. LoadHistory maps each period through
      // GateIOConverter.ToCandlePeriod, so the two must stay in step. Mark history maps through
      // ToHistoryType on the time path only.
      return new HistoryMetadata()
      {
        AllowedAggregations = new string[2]
        {
          GateIOStrings.TickAggregation(),
          GateIOStrings.TimeAggregation()
        },
        AllowedPeriodsHistoryAggregationTime = GateIOPeriods.AllowedPeriods,
        AllowedHistoryTypesHistoryAggregationTick = new HistoryType[1]
        {
          HistoryType.Last
        },
        AllowedHistoryTypesHistoryAggregationTime = new HistoryType[2]
        {
          HistoryType.Last,
          HistoryType.Mark
        },
        DownloadingStep_Tick = TimeSpan.FromHours(1.0),
        DownloadingStep_Minute = TimeSpan.FromDays(1.0),
        DownloadingStep_Day = TimeSpan.FromDays(1000.0),
        BuildUncompletedBars = false
      };
    }

    public override IList<IHistoryItem> LoadHistory(
      HistoryRequestParameters requestParameters)
    {
      GateIOInstrument instrument;
      // An unknown symbol, or an aggregation that is neither tick nor time, produces an empty list
      // rather than an error.
      if (!this.symbols.TryGetValue(requestParameters.SymbolId, out instrument))
        return new List<IHistoryItem>();
      HistoryAggregation aggregation = requestParameters.Aggregation;
      if (aggregation is HistoryAggregationTick)
      {
        List<IHistoryItem> historyItemList = new List<IHistoryItem>();
        string cursor;
        // The returned cursor is not read, so the result holds only what this one GetTrades call
        // returns for the requested range.
        GateIOTrade[] trades = this.client.GetTrades(instrument, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken, out cursor);
        // Walks the trades from last to first, so the output order is the reverse of the client's
        // order. Unlike the live trade handler, the side here comes from trade.Side through
        // ToAggressorFlag, and Size is copied as is.
        for (int index = trades.Length - 1; index >= 0; --index)
        {
          GateIOTrade trade = trades[index];
          historyItemList.Add(new HistoryItemLast()
          {
            Price = trade.Price,
            Volume = trade.Size,
            AggressorFlag = GateIOConverter.ToAggressorFlag(trade.Side),
            TicksLeft = trade.Time.Ticks
          });
        }
        return historyItemList;
      }
      if (aggregation is HistoryAggregationTime timeAggregation)
      {
        List<IHistoryItem> historyItemList = new List<IHistoryItem>();
        // Converts the platform period and history type into exchange terms. For example, a Mark
        // history request becomes an exchange mark-price candle type.
        GateIOCandlePeriod period = GateIOConverter.ToCandlePeriod(timeAggregation.Period);
        GateIOHistoryType type = GateIOConverter.ToHistoryType(timeAggregation.HistoryType);
        string cursor;
        GateIOCandle[] candles = this.client.GetCandles(instrument, new DateTime?(requestParameters.FromTime), new DateTime?(requestParameters.ToTime), period, type, requestParameters.CancellationToken, out cursor);
        // Spot candles keep the order the client returns them in, while futures candles below are
        // walked in reverse. Changing either loop flips the bar order for that market.
        if (instrument.InstrumentType == GateIOInstrumentType.Spot)
        {
          foreach (GateIOCandle candle in candles)
          {
            historyItemList.Add(new HistoryItemBar()
            {
              Close = candle.Close,
              Open = candle.Open,
              High = candle.High,
              Low = candle.Low,
              TicksLeft = candle.Time.Ticks,
              Volume = candle.CurrencyVolume.GetValueOrDefault(),
              QuoteAssetVolume = candle.QuoteCurrencyVolume.GetValueOrDefault()
            });
          }
        }
        else
        {
          for (int index = candles.Length - 1; index >= 0; --index)
          {
            GateIOCandle candle = candles[index];
            historyItemList.Add(new HistoryItemBar()
            {
              Close = candle.Close,
              Open = candle.Open,
              High = candle.High,
              Low = candle.Low,
              TicksLeft = candle.Time.Ticks,
              Volume = candle.CurrencyVolume.GetValueOrDefault(),
              QuoteAssetVolume = candle.QuoteCurrencyVolume.GetValueOrDefault()
            });
          }
        }
        return historyItemList;
      }
      return new List<IHistoryItem>();
    }

    protected virtual MessageSymbol CreateMessageSymbol(GateIOSymbol symbol)
    {
      // Builds the platform description of a spot pair from its exchange metadata. LotSize, MinLot
      // and LotStep all equal MinBaseAmount, so order sizes move in steps of the smallest base
      // amount.
      MessageSymbol messageSymbol = new MessageSymbol(symbol.GateIOInstrumentId);
      messageSymbol.Name = symbol.Name;
      // The description joins base and quote with the separator string, giving for example the
      // base id, the separator, then the quote id.
      messageSymbol.Description = $"{symbol.Base}{GateIOStrings.SymbolSeparator()}{symbol.Quote}";
      messageSymbol.QuotingCurrencyAssetID = symbol.Quote;
      messageSymbol.ProductAssetId = symbol.Base;
      messageSymbol.HistoryType = HistoryType.Last;
      messageSymbol.LotSize = symbol.MinBaseAmount;
      // One tick size covers every price. It is derived from the price precision as 10 to the
      // minus precision, so precision 4 gives a tick of 0.0001.
      messageSymbol.VariableTickList = new List<VariableTick>()
      {
        new VariableTick(1.0 * Math.Pow(10.0, (double) -symbol.Precision), 1.0)
      };
      messageSymbol.ExchangeId = GateIOStrings.ExchangeId();
      messageSymbol.SymbolType = SymbolType.Crypto;
      // Realtime change, tick and volume calculation are all turned off for this symbol.
      messageSymbol.AllowCalculateRealtimeChange = false;
      messageSymbol.AllowCalculateRealtimeTicks = false;
      messageSymbol.AllowCalculateRealtimeVolume = false;
      messageSymbol.AllowAbbreviatePriceByTickSize = true;
      messageSymbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();
      messageSymbol.MinLot = symbol.MinBaseAmount;
      messageSymbol.LotStep = symbol.MinBaseAmount;
      // The minimum and maximum quote amounts are formatted in the quote asset. Both use SortIndex
      // 100, so they share a sort position with the status and date items that follow.
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.MinQuoteAmountKey(),
        NameKey = loc.key(GateIOStrings.MinQuoteAmountKey()),
        ToolTipKey = loc.key(GateIOStrings.MinQuoteAmountKey()),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        FormattingDescription = new AssetFormattingDescription(symbol.Quote, symbol.MinQuoteAmount, true),
        Value = symbol.MinQuoteAmount,
        SortIndex = 100,
        Hidden = false
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.MaxQuoteAmountKey(),
        NameKey = loc.key(GateIOStrings.MaxQuoteAmountKey()),
        ToolTipKey = loc.key(GateIOStrings.MaxQuoteAmountKey()),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        FormattingDescription = new AssetFormattingDescription(symbol.Quote, symbol.MaxQuoteAmount, true),
        Value = symbol.MaxQuoteAmount,
        SortIndex = 100,
        Hidden = false
      });
      // Trade status is shown as text. Because untradable pairs never reach the map, it only holds
      // the statuses that were kept.
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.TradeStatusId(),
        NameKey = GateIOStrings.TradeStatusName(),
        ToolTipKey = GateIOStrings.TradeStatusName(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.String,
        Value = symbol.TradeStatus,
        SortIndex = 100
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.TradingStartId(),
        NameKey = GateIOStrings.TradingStartName(),
        ToolTipKey = GateIOStrings.TradingStartName(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.DateTime,
        FormatingType = AdditionalInfoItemFormatingType.LocalTime,
        CustomAssetID = messageSymbol.ProductAssetId,
        Value = symbol.SellStart,
        SortIndex = 100
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.SellStartId(),
        NameKey = GateIOStrings.SellStartName(),
        ToolTipKey = GateIOStrings.SellStartName(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.DateTime,
        FormatingType = AdditionalInfoItemFormatingType.LocalTime,
        CustomAssetID = messageSymbol.ProductAssetId,
        Value = symbol.SellStart,
        SortIndex = 100
      });
      return messageSymbol;
    }

    protected virtual MessageSymbol CreateMessageSymbol(GateIOContract contract)
    {
      MessageSymbol messageSymbol = new MessageSymbol(contract.GateIOInstrumentId);
      messageSymbol.Name = contract.GateIOInstrumentId;
      messageSymbol.Description = contract.GateIOInstrumentId;
      messageSymbol.QuotingCurrencyAssetID = contract.QuotingCurrencyAssetID;
      messageSymbol.ProductAssetId = contract.BaseCurrencyAssetID;
      messageSymbol.HistoryType = HistoryType.Last;
      messageSymbol.LotSize = contract.QuantoMultiplier;
      // With LotSize quoting, the quanto multiplier serves as lot size, minimum lot and lot step.
      // For example, a multiplier of 0.001 makes the smallest order 0.001 and every further step
      // 0.001.
      messageSymbol.QuotingType = SymbolQuotingType.LotSize;
      // The contract's order price rounding is the single tick size for every price level.
      messageSymbol.VariableTickList = new List<VariableTick>()
      {
        new VariableTick(contract.OrderPriceRound, 1.0)
      };
      messageSymbol.ExchangeId = GateIOStrings.ExchangeId();
      messageSymbol.SymbolType = SymbolType.Futures;
      // OrderSizeMax is converted to double to fit the platform's MaxLot.
      messageSymbol.MaxLot = (double) contract.OrderSizeMax;
      messageSymbol.MinLot = contract.QuantoMultiplier;
      messageSymbol.LotStep = contract.QuantoMultiplier;
      messageSymbol.AllowCalculateRealtimeChange = false;
      messageSymbol.AllowCalculateRealtimeTicks = false;
      messageSymbol.AllowCalculateRealtimeVolume = false;
      messageSymbol.AllowAbbreviatePriceByTickSize = true;
      messageSymbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();
      // The contract items use SortIndex values that rise from 100 to 117, so they appear in this
      // listed order. The first group of items uses the general group and the later ones use the
      // contract group.
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.ContractTypeKey(),
        NameKey = GateIOStrings.ContractTypeKey(),
        ToolTipKey = GateIOStrings.ContractTypeKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.String,
        Value = contract.ContractType,
        SortIndex = 100
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.QuantoMultiplierKey(),
        NameKey = GateIOStrings.QuantoMultiplierKey(),
        ToolTipKey = GateIOStrings.QuantoMultiplierKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.QuantoMultiplier,
        SortIndex = 100
      });
      // Leverage limits are typed Int, so they are compared as integers rather than as doubles.
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.LeverageMinKey(),
        NameKey = GateIOStrings.LeverageMinKey(),
        ToolTipKey = GateIOStrings.LeverageMinKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Int,
        Value = contract.LeverageMin,
        SortIndex = 101
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.LeverageMaxKey(),
        NameKey = GateIOStrings.LeverageMaxKey(),
        ToolTipKey = GateIOStrings.LeverageMaxKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Int,
        Value = contract.LeverageMax,
        SortIndex = 102
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.MaintenanceRateKey(),
        NameKey = GateIOStrings.MaintenanceRateKey(),
        ToolTipKey = GateIOStrings.MaintenanceRateKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.MaintenanceRate,
        SortIndex = 103
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.MarkTypeKey(),
        NameKey = GateIOStrings.MarkTypeKey(),
        ToolTipKey = GateIOStrings.MarkTypeKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.String,
        Value = contract.MarkType,
        SortIndex = 104
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.MakerFeeRateKey(),
        NameKey = GateIOStrings.MakerFeeRateKey(),
        ToolTipKey = GateIOStrings.MakerFeeRateKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.MakerFeeRate,
        SortIndex = 105
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.TakerFeeRateKey(),
        NameKey = GateIOStrings.TakerFeeRateKey(),
        ToolTipKey = GateIOStrings.TakerFeeRateKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.TakerFeeRate,
        SortIndex = 106
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.MarkPriceRoundKey(),
        NameKey = GateIOStrings.MarkPriceRoundKey(),
        ToolTipKey = GateIOStrings.MarkPriceRoundKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.MarkPriceRound,
        SortIndex = 107
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.RiskLimitBaseKey(),
        NameKey = GateIOStrings.RiskLimitBaseKey(),
        ToolTipKey = GateIOStrings.RiskLimitBaseKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.RiskLimitBase,
        SortIndex = 108
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.RiskLimitStepKey(),
        NameKey = GateIOStrings.RiskLimitStepKey(),
        ToolTipKey = GateIOStrings.RiskLimitStepKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.RiskLimitStep,
        SortIndex = 109
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.RiskLimitMaxKey(),
        NameKey = GateIOStrings.RiskLimitMaxKey(),
        ToolTipKey = GateIOStrings.RiskLimitMaxKey(),
        GroupInfo = GateIOStrings.GeneralGroup(),
        DataType = ComparingType.Double,
        Value = contract.RiskLimitMax,
        SortIndex = 110
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.RefDiscountRateKey(),
        NameKey = GateIOStrings.RefDiscountRateKey(),
        ToolTipKey = GateIOStrings.RefDiscountRateKey(),
        GroupInfo = GateIOStrings.ContractGroup(),
        DataType = ComparingType.Double,
        Value = contract.RefDiscountRate,
        SortIndex = 111
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.RefRebateRateKey(),
        NameKey = GateIOStrings.RefRebateRateKey(),
        ToolTipKey = GateIOStrings.RefRebateRateKey(),
        GroupInfo = GateIOStrings.ContractGroup(),
        DataType = ComparingType.Double,
        Value = contract.RefRebateRate,
        SortIndex = 112
      });
      // Delisting, bonus and credit flags are typed Bool, so they compare as true or false.
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.InDelistingKey(),
        NameKey = GateIOStrings.InDelistingKey(),
        ToolTipKey = GateIOStrings.InDelistingKey(),
        GroupInfo = GateIOStrings.ContractGroup(),
        DataType = ComparingType.Bool,
        Value = contract.InDelisting,
        SortIndex = 113
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.OrdersLimitKey(),
        NameKey = GateIOStrings.OrdersLimitKey(),
        ToolTipKey = GateIOStrings.OrdersLimitKey(),
        GroupInfo = GateIOStrings.ContractGroup(),
        DataType = ComparingType.Int,
        Value = contract.OrdersLimit,
        SortIndex = 114
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.EnableBonusKey(),
        NameKey = GateIOStrings.EnableBonusKey(),
        ToolTipKey = GateIOStrings.EnableBonusKey(),
        GroupInfo = GateIOStrings.ContractGroup(),
        DataType = ComparingType.Bool,
        Value = contract.EnableBonus,
        SortIndex = 115
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.EnableCreditKey(),
        NameKey = GateIOStrings.EnableCreditKey(),
        ToolTipKey = GateIOStrings.EnableCreditKey(),
        GroupInfo = GateIOStrings.ContractGroup(),
        DataType = ComparingType.Bool,
        Value = contract.EnableCredit,
        SortIndex = 116
      });
      messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
      {
        Id = GateIOStrings.FundingCapRatioKey(),
        NameKey = GateIOStrings.FundingCapRatioKey(),
        ToolTipKey = GateIOStrings.FundingCapRatioKey(),
        GroupInfo = GateIOStrings.ContractGroup(),
        DataType = ComparingType.Double,
        Value = contract.FundingCapRatio,
        SortIndex = 117
      });
      return messageSymbol;
    }

    /// <summary>
    /// Every asset gets the same fixed minimum change of 1E-08, eight decimal places, whatever
    /// asset it is.
    /// </summary>
    protected MessageAsset CreateAsset(string id) => new MessageAsset()
    {
      Id = id,
      Name = id,
      MinimumChange = 1E-08
    };

    /// <summary>
    /// Thin adapters used by the GetSymbols projections. The cast throws if the instrument is not
    /// the matching concrete type.
    /// </summary>
    private MessageSymbol CreateSpotMessageSymbol(GateIOInstrument instrument) => this.CreateMessageSymbol((GateIOSymbol) instrument);

    private MessageSymbol CreateFuturesMessageSymbol(GateIOInstrument instrument) => this.CreateMessageSymbol((GateIOContract) instrument);
  }
}
