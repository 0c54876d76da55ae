using System.Collections.Concurrent;
using SoldeZa.API;
using SoldeZa.API.Models;
using SoldeZa.API.Models.MarketData;
using PrinoZo.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.TaskSchedulers;

namespace PrinoZo;

/// <inheritdoc />
internal class SoldeZaHistory : SoldeZaIntegration
{
    /// <summary>
    /// Amount of candles requested in one page of history
    /// </summary>
    private const int MinimumDataPeriodInMinutes = 1000;

    /// <summary>
    /// This binding obtain real time market data for all of instruments through a single socket connection
    /// </summary>
    private SoldeZaStream? soldeZaStream;
    
    /// <summary>
    /// A task that updates available information about markets
    /// </summary>
    private Task updateMarketDataTask;

    /// <summary>
    /// A task that loads latest trades for subscribed instruments
    /// </summary>
    private Task updateSentimentTask;

    /// <summary>
    /// A dictionary that stores latest loaded market data and 24h info.
    /// Dictionary Key = Instrument pair, e.g. BTCEUR; Value = Latest tick and 24h info
    /// </summary>
    protected IDictionary<string, (SoldeZaTick LatestTick, SoldeZa24HInfo Info)> LatestMarketData;

    /// <summary>
    /// Symbol that is placed first in the symbols list
    /// </summary>
    private const string GlobalSymbol = "BTCEUR";

    private readonly SubscriptionsCache subscriptionsCache = new();

    /// <summary>
    /// The last date time when trades were requested for this symbol
    /// </summary>
    private readonly ConcurrentDictionary<string, DateTime> lastFundingRateRequestTimes = new();

    /// <summary>
    /// TaskScheduler that limits count of external tasks, that runs on schedule
    /// </summary>
    private readonly DegreeOfParallelismTaskScheduler lastFundingRateRequestTimesScheduler = new(Math.Max(1, Environment.ProcessorCount / 2));
    
    /// <summary>
    /// Calculates aggressor flags
    /// </summary>
    private readonly AggressorFlagCalculator AggressorFlagCalculator = new();
    
    /// <summary>
    /// Book processors for the available instruments
    /// </summary>
    private readonly ConcurrentDictionary<string, SoldeZaBookProcessor> bookProcessors = new();
    
    /// <summary>
    /// A dictionary that stores SoldeZaAssets. This is required to publish details about CrossPairTable
    /// </summary>
    protected readonly IDictionary<string, SoldeZaAsset> assetMap = new Dictionary<string, SoldeZaAsset>();
    
    /// <summary>
    /// A BidiDictionary that maps product and quote currency to instrument named. This is required to publish details about CrossPairTable
    /// </summary>
    protected readonly Map<CrossCurrencyPair, string> symbolMap = new();
    
    /// <summary>
    /// A Hashset of currently available instruments
    /// </summary>
    protected readonly HashSet<string> tradingPairsForUsers = new();

    public SoldeZaHistory(SoldeZaConfig config) 
        : base(config)
    {
    }

    /// <inheritdoc />
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var result = base.Connect(connectRequestParameters);

        // if the base method con't establish connection - return base method result because it contains error
        if (result.State != ConnectionState.Connected)
            return result;

        var cancellation = connectRequestParameters.CancellationToken;

        // The first price snapshot must load before connecting succeeds, because GetSymbols and
        // CreateDayBar read LatestMarketData, which is only filled here or on a timer refresh.
        var marketData = GetResultWithoutExceptionHandle(HttpClient.MarketDataApi.GetLatestPricesAsync(cancellation), out var error);

        if (error != null)
            return ConnectionResult.CreateFail(error.Message, null);
        if (marketData?.LatestPrices == null || marketData.DailyInfo == null)
            return ConnectionResult.CreateFail(NoQuotesFound, null);

        ProcessMarketData(marketData);
        return ConnectionResult.CreateSuccess(VendorConnectedSuccessfully, null);
    }

    /// <inheritdoc />
    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        return new List<MessageRule>
        {
            new MessageRule
            {
                Name = HandleZeroVolumeCandles,
                Value = false
            }
        };
    }

    /// <inheritdoc />
    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
    {
        var metadata = new HistoryMetadata
        {
            AllowedAggregations = new[] { Candles, Ticks },
            AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN30, Period.HOUR4, Period.DAY1 },
            AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
            AllowedHistoryTypesHistoryAggregationTick =  new[] { HistoryType.Last }
        };
        return metadata;
    }

    /// <inheritdoc />
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        var symbolId = requestParameters.SymbolId;
        // FromTime is converted once and used both as the trades start and as the lower bound for
        // candle paging.
        var fromTime = requestParameters.FromTime.ToUnixMilliseconds();
        switch (requestParameters.Aggregation)
        {
            case HistoryAggregationTick _:
                var tradesResponse = GetResultWithoutExceptionHandle(HttpClient.MarketDataApi.GetLatestTradesAsync(symbolId, fromTime, requestParameters.CancellationToken), out var tradesError);

                if (tradesError != null)
                    Core.Instance.Loggers.Log(tradesError.Message, LoggingLevel.System);

                return tradesResponse?.TickHistory == null
                    ? new List<IHistoryItem>()
                    : tradesResponse.TickHistory.Select(ToHistoryItem).ToList();

            case HistoryAggregationTime aggregationTime:
                var historyItems = new List<IHistoryItem>();
                var candles = new Stack<SoldeZaCandle>();

                var lastCandleToTimestamp = requestParameters.ToTime.ToUnixMilliseconds();
                // The period length in milliseconds is both the frame argument for the candle
                // request and the step used to move the window.
                var frameSize = aggregationTime.Period.Ticks / TimeSpan.TicksPerMillisecond;
                // The first page ends at ToTime and reaches back MinimumDataPeriodInMinutes
                // frames, so each request covers up to 1000 candles of the chosen period. For MIN5
                // the frame is 300000 ms and the first window spans 300000000 ms, about 3.5 days.
                var currentCandleFromTimestamp = lastCandleToTimestamp - frameSize * MinimumDataPeriodInMinutes;
                var currentCandleToTimestamp = lastCandleToTimestamp;
                do
                {
                    // On cancellation this returns the list, which is still empty here because
                    // candles are moved into it only after the loop ends.
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                        return historyItems;

                    var candlesResponse = GetResultWithoutExceptionHandle(HttpClient.MarketDataApi.GetHistoricalPricesAsync(symbolId, frameSize, currentCandleFromTimestamp, currentCandleToTimestamp, requestParameters.CancellationToken), out var candlesError);

                    if (candlesError != null)
                        Core.Instance.Loggers.Log(candlesError.Message, LoggingLevel.System);

                    // An error is only logged, and the response is then treated as empty, which
                    // ends paging. Pages already collected are still returned.
                    if (candlesResponse?.CandleHistory == null || candlesResponse.CandleHistory.Length == 0)
                        break;

                    // Candles are pushed in reverse so that the last element of a page sits lowest
                    // on the stack. Because later pages hold older data and are pushed on top,
                    // popping afterwards yields all candles from oldest to newest, assuming each
                    // page arrives in ascending time order.
                    for (var i = candlesResponse.CandleHistory.Length - 1; i >= 0; i--)
                        candles.Push(candlesResponse.CandleHistory[i]);

                    // The window moves back by the full requested span, so a short page does not
                    // make the next window overlap it, and the from edge is clamped so it never
                    // goes before FromTime.
                    var footprintForOnePage = MinimumDataPeriodInMinutes * frameSize;
                    currentCandleFromTimestamp = Math.Max(fromTime, currentCandleFromTimestamp - footprintForOnePage);
                    currentCandleToTimestamp -= footprintForOnePage;
                    // This stops once the window's upper edge reaches FromTime. The loop condition
                    // also stops when less than one frame is left between the edges, so a
                    // remainder shorter than one candle is never requested.
                    if (currentCandleToTimestamp <= fromTime)
                        break;
                } while (currentCandleToTimestamp - currentCandleFromTimestamp > frameSize);

                while(candles.Count > 0)
                {
                    var historyItem = ToHistoryItem(candles.Pop());
                    historyItems.Add(historyItem);
                }

                return historyItems;

            default:
                return new List<IHistoryItem>();
        }
    }

    /// <summary>
    /// Converts <see cref="SoldeZaCandle"/> to <see cref="IHistoryItem"/>.
    /// </summary>
    /// <param name="candle">Candle to convert</param>
    /// <returns>History Item</returns>
    private static IHistoryItem ToHistoryItem(SoldeZaCandle candle)
    {
        return new HistoryItemBar
        {
            TicksLeft = candle.Timestamp.AsUnixMillisecondsToDateTime().Ticks, 
            Open = candle.Open,
            High = candle.High,
            Low = candle.Low,
            Close = candle.Close,
            Volume = candle.Volume,
        };
    }

    /// <summary>
    /// Converts <see cref="SoldeZaTrade"/> to <see cref="IHistoryItem"/>
    /// </summary>
    /// <param name="trade">Trade to convert</param>
    /// <returns>History item</returns>
    private static IHistoryItem ToHistoryItem(SoldeZaTrade trade)
    {
        return new HistoryItemLast
        {
            TicksLeft = trade.Timestamp.AsUnixMillisecondsToDateTime().Ticks,
            Price = trade.Price,
            Volume = trade.Quantity
        };
    }

    /// <inheritdoc />
    public override void Disconnect()
    {
        soldeZaStream?.Disconnect();
        AggressorFlagCalculator.Dispose();
        base.Disconnect();
    }

    /// <inheritdoc />
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (parameters.SubscribeType == SubscribeQuoteType.Last)
        {
            // Seeding the time here means the periodic trade poll only asks for trades made after
            // the subscription. Without this entry UpdateFundingRates skips the symbol.
            lastFundingRateRequestTimes[parameters.SymbolId] = Core.Instance.TimeUtils.DateTimeUtcNow;
        }
        
        // A day bar is sent only on a symbol's first subscription of any type, so that later
        // subscriptions of other types don't send it again.
        if (!subscriptionsCache.HasAnySubscription(parameters.SymbolId))
        {
            var dayBar = CreateDayBar(parameters.SymbolId);
            if (dayBar != null)
                SendMessage(dayBar);
        }

        subscriptionsCache.AddSubscription(parameters.SubscribeType, parameters.SymbolId);
        
        if (parameters.SubscribeType == SubscribeQuoteType.Level2)
        {
            // The stream is rebuilt with the new Level2 symbol list, and the book processor starts
            // only after the new stream has connected.
            var bookProcessor = new SoldeZaBookProcessor(HttpClient.MarketDataApi, parameters.SymbolId, SendMessage, GlobalCancellation.Token);
            // TryAdd keeps an existing processor for the symbol, yet Start is still called on the
            // newly created one.
            bookProcessors.TryAdd(parameters.SymbolId, bookProcessor);
            RestartStream(bookProcessor.Start);
        }
        else if (soldeZaStream == null)
            RestartStream();
    }

    /// <inheritdoc />
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (parameters.SubscribeType == SubscribeQuoteType.Last)
        {
            lastFundingRateRequestTimes.TryRemove(parameters.SymbolId, out _);
        }
        
        subscriptionsCache.RemoveSubscription(parameters.SubscribeType, parameters.SymbolId);
        
        if (parameters.SubscribeType == SubscribeQuoteType.Level2)
        {
            bookProcessors.TryRemove(parameters.SymbolId, out _);
            // The stream is rebuilt without the removed symbol, and any book updates still
            // arriving for it are ignored because its processor has been dropped.
            RestartStream();
        }
    }

    /// <summary>
    /// Processes <see cref="SoldeZaData"/> that includes timestamp and instrument data
    /// </summary>
    /// <param name="response"></param>
    protected virtual void ProcessLatestPrices(SoldeZaData response)
    {
        //Processing Tick Data
        if (response.Tick != null)
            ProcessMarketData(response.Tick);

        //Processing Book Data for depth of market
        if (response.BookUpdate != null)
            ProcessMarketData(response.BookUpdate);
    }

    /// <summary>
    /// Processes <see cref="SoldeZaTick"/> that describes update for single instrument
    /// </summary>
    /// <param name="tick"></param>
    protected virtual void ProcessMarketData(SoldeZaTick tick)
    {
        // A tick for a pair that was already seen only produces messages when the bid/ask or the
        // price/quantity changed. A pair seen for the first time, or one whose stored tick is
        // null, publishes a symbol message instead.
        if (LatestMarketData.TryGetValue(tick.Pair, out var result) && result.LatestTick != null) //Not the first time data loaded for current instrument
        {
            var oldTick = result.LatestTick;
            if (subscriptionsCache.IsSubscribed(SubscribeQuoteType.Quote, tick.Pair) && 
                (tick.Bid != oldTick.Bid || tick.Ask != oldTick.Ask))
            {
                var quote = ConvertToQuote(tick);
                // Each published bid/ask is also handed to the aggressor calculator, which later
                // classifies trades in UpdateFundingRates. Unchanged quotes are never recorded.
                AggressorFlagCalculator.CollectBidAsk(quote);
                SendMessage(quote);
            }

            if (subscriptionsCache.IsSubscribed(SubscribeQuoteType.Mark, tick.Pair) &&
                (tick.Price != oldTick.Price || tick.Quantity != oldTick.Quantity))
            {
                // ConvertToMark takes a SoldeZaTrade, so the tick passed here has to be usable
                // as a trade.
                var mark = ConvertToMark(tick);
                SendMessage(mark);
            }

            // The 24h info stored for the pair is kept and only the tick is replaced.
            LatestMarketData[tick.Pair] = (tick, result.Info);
        }
        else
        {
            var symbol = CreateSymbol(tick);

            if (symbol != null) 
                SendMessage(symbol);

            // A pair first seen through the stream has no 24h info until the next full refresh
            // rebuilds the dictionary.
            LatestMarketData[tick.Pair] = (tick, null);
        }
    }

    /// <summary>
    /// Processes <see cref="SoldeZaBook"/> that describes partial update of the order book
    /// </summary>
    /// <param name="book"></param>
    private void ProcessMarketData(SoldeZaBook book)
    {
        if (bookProcessors.TryGetValue(book.Pair, out var bookProcessor))
            bookProcessor.ProcessUpdate(book);
    }

    /// <summary>
    /// Subscribes for all updates that was subscribed in terminal
    /// </summary>
    protected void RestartStream(Action? callAfterStreamCreatedSuccessfully = null)
    {
        // Only Level2 symbols are passed to the stream; quotes and marks come from ticks handled
        // for every pair.
        var subscribedSymbols = subscriptionsCache.FindSubscribedSymbols(SubscribeQuoteType.Level2);

        var stream = HttpClient.CreateStream(subscribedSymbols);
        if (stream == null)
        {
            // When the stream can't be created or connected, the previous stream stays active and
            // only the connection flag is cleared.
            IsConnected = false;
            return;
        }
        
        stream.Message += OnStreamMessage;
        stream.Error += SoldeZaError;
        stream.Closed += SoldeZaClosed;
        
        stream.Connect(GlobalCancellation.Token);

        if (!stream.Connected)
        {
            IsConnected = false;
            return;
        }

        // The new stream is published before the callback runs and before the old stream is
        // detached. From that point OnStreamMessage ignores the old stream's messages because of
        // its sender check.
        var previousSoldeZaStream = soldeZaStream;
        soldeZaStream = stream;

        try
        {
            callAfterStreamCreatedSuccessfully?.Invoke();
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e, null, LoggingLevel.System);
        }

        if (previousSoldeZaStream == null) 
            return;

        previousSoldeZaStream.Message -= OnStreamMessage;
        previousSoldeZaStream.Error -= SoldeZaError;
        previousSoldeZaStream.Closed -= SoldeZaClosed;
        previousSoldeZaStream.Disconnect();
    }

    /// <summary>
    /// Converts tick data into quote data
    /// </summary>
    /// <param name="tick">Market Data to convert</param>
    /// <returns>Created quote</returns>
    private static Quote ConvertToQuote(SoldeZaTick tick)
    {
        var dateTime = tick.Timestamp.AsUnixMillisecondsToDateTime();

        var bid = tick.Bid;
        var ask = tick.Ask;
        
        var quote = new Quote(tick.Pair, bid, 0, ask, 0, dateTime);
        
        return quote;
    }

    private static Mark ConvertToMark(SoldeZaTrade trade)
    {
        var dateTime = trade.Timestamp.AsUnixMillisecondsToDateTime();
        
        double price = trade.Price;
        double volume = trade.Quantity;
        
        var mark = new Mark(trade.Pair, dateTime, price, volume);
        
        return mark;
    }

    /// <summary>
    /// Converts soldeza information about instrument market data to created history last
    /// </summary>
    /// <param name="trade">Tick to convert</param>
    /// <returns>Created history last</returns>
    private static Last ConvertToHistoryLast(SoldeZaTrade trade)
    {
        var dateTime = trade.Timestamp.AsUnixMillisecondsToDateTime();

        double price = trade.Price;
        double volume = trade.Quantity;

        var last = new Last(trade.Pair, price, volume, dateTime)
        {
            TradeId = trade.SequenceNumber.ToString()
        };

        return last;
    }

    /// <summary>
    /// Converts soldeza metadata about instrument to dayBar
    /// </summary>
    /// <param name="symbolId">Id of the instrument</param>
    /// <returns>Created day bar</returns>
    private DayBar? CreateDayBar(string symbolId)
    {
        if (!LatestMarketData.TryGetValue(symbolId, out var info))
            return null;

        if (info.LatestTick == null && info.Info == null)
            return null;

        // Without a tick, the day bar is stamped with the current UTC time.
        var time = info.LatestTick?.Timestamp.AsUnixMillisecondsToDateTime() ?? Core.Instance.TimeUtils.DateTimeUtcNow;
        var dayBar = new DayBar(symbolId, time);

        if (info.LatestTick != null)
        {
            dayBar.Mark = info.LatestTick.Price;
            dayBar.Bid = info.LatestTick.Bid;
            dayBar.Ask = info.LatestTick.Ask;
        }

        if (info.Info != null)
        {
            dayBar.High = info.Info.High;
            dayBar.Low = info.Info.Low;
            dayBar.Volume = info.Info.Volume;
            dayBar.ChangePercentage = info.Info.Delta * 100;
            if (info.LatestTick != null)
            {
                // Delta is the 24h change as a fraction, so the previous close is the price
                // divided by one plus Delta. For a price of 110 and Delta 0.1, previousClose is
                // 100 and change is 10. A Delta of -1 would mean dividing by zero.
                var previousClose = info.LatestTick.Price / (1 + info.Info.Delta);
                var change = previousClose * info.Info.Delta;
                dayBar.PreviousClose = previousClose;
                dayBar.Open = previousClose; //{ Value open is required to calculate % change }
                dayBar.Change = change;
            }
            if (info.Info.SentimentData != null)
            {
                dayBar.OpenInterest = info.Info.SentimentData.Interest;
            }
        }

        return dayBar;
    }

    /// <summary>
    /// Processes soldeza message in OnMessage event to process market data
    /// </summary>
    /// <param name="sender">Sender</param>
    /// <param name="e">Event Arguments</param>
    private void OnStreamMessage(object? sender, SoldeZaEventArgs e)
    {
        // This drops messages from a replaced stream that is still in the middle of delivering
        // them during RestartStream.
        if (soldeZaStream != sender)
            return;

        if (e.Data == null)
            return;

        ProcessLatestPrices(e.Data);
    }

    /// <summary>
    /// Subscribes in OnError event of soldeza stream to force deal tickets on errors
    /// </summary>
    /// <param name="sender">Sender</param>
    /// <param name="e">Event arguments</param>
    private void SoldeZaError(object? sender, SoldeZaEventArgs e)
    {
        SendMessage(MessageDealTicket.CreateRefuseDealTicket(e.Exception?.GetMessageRecursive()));
    }

    /// <summary>
    /// Subscribes in OnClosed event of soldeza stream to reset the connection indicator
    /// </summary>
    /// <param name="sender">Sender</param>
    /// <param name="e">Event arguments</param>
    private void SoldeZaClosed(object? sender, EventArgs e)
    {
        IsConnected = false;
    }

    /// <inheritdoc />
    protected override void OnTimer(object? state)
    {
        // Each timer pass starts at most one run of each update. The continuation clears the
        // field, so a new run can only start after the previous one has finished.
        if (updateSentimentTask == null)
        {
            updateSentimentTask = Task
                .Run(UpdateFundingRates, GlobalCancellation.Token)
                .ContinueWith(FundingInfoCompleted);
        }
        
        if (updateMarketDataTask == null)
        {
            updateMarketDataTask = Task
                .Run(UpdateMarketData, GlobalCancellation.Token)
                .ContinueWith(MarketDataUpdateCompleted);
        }

        base.OnTimer(state);
    }

    /// <summary>
    /// Requests latest trades for instruments subscribed to last quotes
    /// </summary>
    private void UpdateFundingRates(CancellationToken cancellationToken)
    {
        var scheduler = lastFundingRateRequestTimesScheduler;

        try
        {
            var subscribedSymbols = subscriptionsCache.FindSubscribedSymbols(SubscribeQuoteType.Last);
            var requests = new List<Task>();

            for (int i = 0; i < subscribedSymbols.Length; i++)
            {
                var symbol = subscribedSymbols[i];
                if (cancellationToken.IsCancellationRequested)
                    return;

                // One request per symbol runs on the limited scheduler, so at most half the
                // processor count, and at least one, run at the same time. All of them are
                // awaited after the loop.
                requests.Add(Task.Factory.StartNew(
                    () =>
                    {
                        if (cancellationToken.IsCancellationRequested)
                            return;
                        
                        // The symbol may have been unsubscribed after the list was taken. In that
                        // case its entry is gone and no request is sent.
                        if (!lastFundingRateRequestTimes.TryGetValue(symbol, out var lastFundingRateTimeRequestForSymbol))
                            return;

                        var response = GetResultWithoutExceptionHandle(
                            HttpClient.MarketDataApi.GetLatestTradesAsync(symbol,
                                lastFundingRateTimeRequestForSymbol.ToUnixMilliseconds(), cancellationToken),
                            out var _);

                        if (response?.TickHistory == null || response.TickHistory.Length == 0)
                            return;

                        if (cancellationToken.IsCancellationRequested)
                            return;

                        var lastItemDateTime = response.TickHistory.Last().Timestamp.AsUnixMillisecondsToDateTime();
                        // The next poll starts 1 ms after the newest trade received, so that trade
                        // isn't fetched twice. This assumes TickHistory is in ascending time
                        // order.
                        var updatedLastFundingRateTimeRequestForSymbol = lastItemDateTime.AddMilliseconds(1);
                        lastFundingRateRequestTimes[symbol] = updatedLastFundingRateTimeRequestForSymbol;
                        
                        foreach (var trade in response.TickHistory)
                        {
                            var last = ConvertToHistoryLast(trade);
                            last.AggressorFlag = AggressorFlagCalculator.CalculateAggressorFlag(last);
                            SendMessage(last);
                        }
                
                    }, 
                    GlobalCancellation.Token, 
                    TaskCreationOptions.None, 
                    scheduler));
            }

            Task.WaitAll(requests.ToArray());
            
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e, null, LoggingLevel.System);
        }

    }
    
    /// <summary>
    /// Requests market data for all subscribed instruments
    /// </summary>
    private void UpdateMarketData(CancellationToken cancellationToken)
    {
        try
        {
            var sw = System.Diagnostics.Stopwatch.StartNew();
            var response =
                GetResultWithoutExceptionHandle(
                    HttpClient.MarketDataApi.GetLatestPricesAsync(cancellationToken), out var _);
            sw.Stop();
            // The time of the price request, including its parse, is reported as the incoming
            // latency even when the request fails.
            IncomingPingLatency = sw.Elapsed;
            
            // If either list is missing, the existing LatestMarketData is kept as it was.
            if (response?.LatestPrices == null || response.DailyInfo == null)
                return;

            ProcessMarketData(response);

            var subscribedPairs = subscriptionsCache.FindAllSubscribedSymbols();

            foreach (var pair in subscribedPairs)
            {
                var message = CreateDayBar(pair);
                if (message != null)
                    SendMessage(message);
            }

        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e, null, LoggingLevel.System);
        }

    }

    /// <summary>
    /// Processes latest prices data
    /// </summary>
    /// <param name="response">Response to process</param>
    protected virtual void ProcessMarketData(SoldeZaData response)
    {
        // The whole dictionary is replaced instead of merged. The inner join keeps only pairs
        // present in both LatestPrices and DailyInfo, so a pair missing from either list
        // disappears until a later refresh. If a pair appears twice, ToDictionary throws.
        LatestMarketData = new ConcurrentDictionary<string, (SoldeZaTick LatestTick, SoldeZa24HInfo Info)>(response.LatestPrices
            .Join(response.DailyInfo, tick => tick.Pair, info => info.Pair, (tick, info) => (tick, info))
            .ToDictionary(tuple => tuple.tick.Pair, tuple => tuple));
    }

    /// <summary>
    /// Requests available exchanges - currently there is only soldeza exchange that is available via the API
    /// </summary>
    /// <param name="token">Cancelation token</param>
    /// <returns>Exchanges list</returns>
    public override IList<MessageExchange> GetExchanges(CancellationToken token)
    {
        var exchanges = new List<MessageExchange>
        {
            new()
            {
                Id = PrinoZoName,
                ExchangeName = PrinoZoName
            }
        };

        return exchanges;
    }

    /// <summary>
    /// Requests and converts assets from Soldeza API
    /// </summary>
    /// <param name="token">Cancellation token</param>
    /// <returns>Assets list</returns>
    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
        var soldeZaResponse = HttpClient.SymbolsApi.GetAssetsAsync(token).GetResultWithoutContextCapturing();

        if (soldeZaResponse == null)
            throw new InvalidOperationException("Can't Load Metadata");
        
        var assets = new List<MessageAsset>();
        foreach (var soldeZaAsset in soldeZaResponse)
        {
            assetMap[soldeZaAsset.Symbol] = soldeZaAsset;
            var asset = CreateAsset(soldeZaAsset);
            assets.Add(asset);
        }

        return assets;
    }

    /// <inheritdoc />
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
    {
        return new MessageSymbolTypes { SymbolTypes = new List<SymbolType> { SymbolType.Crypto } };
    }

    /// <summary>
    /// Creates symbol data from tick data
    /// </summary>
    /// <param name="token">Cancellation Token</param>
    /// <returns>Symbols list</returns>
    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        var messageSymbols = new List<MessageSymbol>();

        foreach (var tickInfo in LatestMarketData.Values.ToArray())
        {
            var symbol = CreateSymbol(tickInfo.LatestTick);
            if (symbol != null) 
                messageSymbols.Add(symbol);
        }
        
        // BTCEUR is moved to the front when it is present.
        var globalSymbol = messageSymbols.FirstOrDefault(s => s.Id == GlobalSymbol);
        if (globalSymbol != null)
        {
            messageSymbols.Remove(globalSymbol);
            messageSymbols.Insert(0, globalSymbol);
        }

        return messageSymbols;
    }
    
    /// <summary>
    /// Converts asset info about currency to message asset
    /// </summary>
    /// <param name="asset">Currency</param>
    /// <returns>Message Asset</returns>
    private MessageAsset CreateAsset(SoldeZaAsset asset)
    {
        return new MessageAsset
        {
            Id = asset.Symbol, 
            Name = asset.Symbol,
            Description = asset.Name,
            MinimumChange = Math.Pow(10, -asset.Digits),
        };
    }

    /// <summary>
    /// Converts information about instrument data into Message Symbol
    /// </summary>
    /// <param name="tick">Tick to convert</param>
    /// <returns>Message Symbol</returns>
    private MessageSymbol? CreateSymbol(SoldeZaTick tick)
    {
        // A symbol is only created when both parsed currencies are found in assetMap, so GetAssets
        // has to run before the first tick is processed.
        if (!TryParseProductAndQuoteCurrency(tick.Pair, out var productCurrency, out var quoteCurrency) ||
            !assetMap.TryGetValue(productCurrency, out var productAsset) ||
            !assetMap.TryGetValue(quoteCurrency, out var quoteAsset))
        {
            return null;
        }

        var crossCurrencyPair = new CrossCurrencyPair(productCurrency, quoteCurrency);
        
        if (!symbolMap.ContainsDirect(crossCurrencyPair))
            symbolMap.Add(crossCurrencyPair, tick.Pair);

        // Lot step and minimum lot follow the product asset's digits. With 8 digits this gives
        // 1e-8.
        var priceStep = Math.Pow(10, -productAsset.Digits);

        int pricePrecision = 8;
        // Price precision comes from the bid, or the ask when the bid is NaN. If both are NaN it
        // falls back to 8 digits. For example, a bid of 0.0123 gives a tick size of 0.0001.
        double? price = !double.IsNaN(tick.Bid) ? tick.Bid : !double.IsNaN(tick.Ask) ? tick.Ask : null;
        if (price != null)
        {
            pricePrecision = CoreMath.GetValuePrecision((decimal)price);
        }
        
        if (productAsset.CanMarket && quoteAsset.CanMarket)
        {
            tradingPairsForUsers.Add(tick.Pair);
        }
        
        var symbol = new MessageSymbol(tick.Pair)
        {
            Name = tick.Pair,
            Description = productAsset.Name + " / " + quoteAsset.Name,
            ExchangeId = PrinoZoName,
            HistoryType = HistoryType.Last,
            LotSize = 1,
            LotStep = priceStep,
            MaxLot = int.MaxValue,
            MinLot = priceStep,
            NotionalValueStep = priceStep,
            SymbolType = SymbolType.Crypto,
            ProductAssetId = productCurrency,
            QuotingCurrencyAssetID = quoteCurrency,
            VariableTickList = new List<VariableTick>
            {
                new (Math.Pow(10, -pricePrecision), 1)
            },
            AllowCalculateRealtimeChange = false,
            AllowCalculateRealtimeTicks = false,
            AllowCalculateRealtimeTrades = false,
        };

        return symbol;
    }

    /// <summary>
    /// Parses the pair of product/quote currency assuming that quoting currency has 3 symbol ticker - e.g. BTCEUR - BTC is product symbol; EUR is quote symbol
    /// </summary>
    /// <param name="symbol">Symbol ticker</param>
    /// <param name="product">Product asset</param>
    /// <param name="quote">Quote asset</param>
    /// <returns>If successfully parsed pair of product/quote currency</returns>
    protected static bool TryParseProductAndQuoteCurrency(string symbol, out string? product, out string? quote)
    {
        product = null;
        quote = null;

        // The last three characters are always taken as the quote currency. For example, BTCEUR
        // splits into BTC and EUR. Any string of four or more characters parses, even when the
        // quote is not three letters long.
        if (symbol.Length < 4)
        {
            return false;
        }

        product = symbol[..^3];
        quote = symbol[^3..];

        return true;
    }
    
    /// <summary>
    /// Requests latest trades using the global cancellation token
    /// </summary>
    private void UpdateFundingRates()
    {
        UpdateFundingRates(GlobalCancellation.Token);
    }
    
    /// <summary>
    /// Processes Tasks that goes into <see cref="SoldeZaHistory.updateSentimentTask"/>
    /// </summary>
    /// <param name="t">Task that was finished</param>
    private Task FundingInfoCompleted(Task t)
    {
        updateSentimentTask = null;
        return null;
    }
    
    /// <summary>
    /// Requests market data using the global cancellation token
    /// </summary>
    private void UpdateMarketData()
    {
        UpdateMarketData(GlobalCancellation.Token);
    }

    /// <summary>
    /// Processes Tasks that goes into <see cref="SoldeZaHistory.updateMarketDataTask"/>
    /// </summary>
    /// <param name="t">Task that was finished</param>
    private Task MarketDataUpdateCompleted(Task t)
    {
        updateMarketDataTask = null;
        return null;
    }
}
