/*
 * Serves a trading platform as a market-data and account vendor by turning its requests into REST
 * calls and mapping the replies into platform messages. Symbol lookup, option series, strikes,
 * history, rules, assets and accounts are answered synchronously on the caller's thread. Three
 * long-running loops share state with those methods. One sends streaming subscription requests
 * when woken through subscriptionsChanged, one polls quotes every three seconds for the subscribed
 * symbols, and one pushes account snapshots every five seconds. The three subscription sets are
 * written under a lock on quoteSubscriptions, and every subscribe or unsubscribe call signals
 * subscriptionsChanged afterwards.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using ElraZo.RestApi;
using ElraZo.WebSocketApi;

namespace ElraZo;

/// <summary>
/// Represents a Elrazo providing market data, symbol information, available accounts, and history across stocks and options.
/// </summary>
/// <remarks>
/// This vendor integrates with the Norbefen Brokerage API to fetch market data, quotes, symbols information,
/// available accounts, and available history for stocks and options.
/// </remarks>
public sealed partial class ElraZo : Vendor
{
    /// <summary>
    /// Get information about symbol
    /// </summary>
    /// <param name="requestParameters">Parameters containing symbol identifier</param>
    /// <returns>Full symbol information</returns>
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
    {
        // Searches twice with the same symbol, changing only the fourth argument, and runs the
        // second search only when the first finds no exact match. Null-conditional access lets a
        // missing Securities or Security list fall through to the second search, or to null,
        // without throwing.
        var security =
            RestClient.SearchSymbols(
                 restClient,
                requestParameters.SymbolId,
                a.r.냤(),
                a.r.낝(),
                CancellationToken.None)?.Securities?.Security?.FirstOrDefault(x => x.Symbol == requestParameters.SymbolId)
            ?? RestClient.SearchSymbols(
                 restClient,
                requestParameters.SymbolId,
                a.r.냤(),
                a.r.낹(),
                CancellationToken.None)?.Securities?.Security?.FirstOrDefault(x => x.Symbol == requestParameters.SymbolId);

        // Null tells the caller that the symbol is unknown to both searches.
        if (security == null)
        {
            return null;
        }

        // The same value from a.r.내() is the Id of the one asset returned by GetAssets, so quoted
        // symbols and accounts refer to that asset.
        var messageSymbol = new MessageSymbol(security.Symbol)
        {
            Name = security.Symbol,
            Description = security.Description,
            ExchangeId = security.Exchange,
            SymbolType = GetSymbolType(security.Type),
            QuotingCurrencyAssetID = a.r.내()
        };
        messageSymbol.VariableTickList = [new VariableTick(0.01, 1)];
        messageSymbol.AvailableOptions = AvailableDerivatives.Options;
        messageSymbol.HistoryType = HistoryType.Last;
        messageSymbol.DeltaCalculationType = DeltaCalculationType.TickDirection;
        // Quotes are treated as real time only when realTimeQuotes is set; otherwise a 15-minute delay is
        // reported.
        messageSymbol.QuoteDelay = realTimeQuotes ? TimeSpan.Zero : TimeSpan.FromMinutes(15);

        // Option fields come from parsing the symbol id itself with optionSymbolPattern, not from
        // the search result.
        if (messageSymbol.SymbolType == SymbolType.Options)
        {
            // The id is recorded before the pattern is tried, so it is added even when parsing
            // then returns null.
            describedOptionIds.Add(messageSymbol.Id);

            var match = optionSymbolPattern.Match(messageSymbol.Id);
            if (!match.Success)
            {
                return null;
            }

            messageSymbol.UnderlierId = match.Groups[a.r.낯()].Value;
            messageSymbol.ExpirationDate =
                DateTime.ParseExact(
                    match.Groups[a.r.낪()].Value,
                    a.r.낱(),
                    CultureInfo.InvariantCulture);
            // The captured strike digits are read as an integer in thousandths. For example, a
            // captured value of 150000 gives a strike of 150.
            messageSymbol.StrikePrice =
                double.Parse(
                    match.Groups[a.r.냓()].Value,
                    CultureInfo.InvariantCulture) / 1000;
            messageSymbol.OptionType =
                match.Groups[a.r.냷()].Value ==
                    a.r.냄() ? OptionType.Call : OptionType.Put;
            // The series id is the underlier followed by the interpolated expiration, which is the
            // same shape as the ids built in GetOptionSeries and GetStrikes, so a symbol, its
            // series and its strikes can be matched by id.
            messageSymbol.OptionSerieId = $"{messageSymbol.UnderlierId}" +
                                          $"{messageSymbol.ExpirationDate}";
        }

        return messageSymbol;
    }

    /// <summary>
    /// Get available option series for underlay
    /// </summary>
    /// <param name="requestParameters">Request parameters of request option series</param>
    /// <returns>Option series where symbol is underlay</returns>
    public override IList<MessageOptionSerie> GetOptionSeries(
        GetOptionSeriesRequestParameters requestParameters)
    {
        // One expirations request per underlier. Each returned date becomes one series, so the
        // list has one entry per date in the reply.
        var response =
            RestClient.GetExpirations(
                 restClient,
                requestParameters.UnderlierId);

        return
            response.Expirations.Date.Select(x =>
                new MessageOptionSerie($"{requestParameters.UnderlierId}{x}")
                {
                    UnderlierId = requestParameters.UnderlierId,
                    ExpirationDate = x
                }).ToList();
    }

    /// <summary>
    /// Get available strikes for option series.
    /// </summary>
    /// <param name="requestParameters">Request parameters of request strikes</param>
    /// <returns>Strike list (option symbols) of underlying for expiration date.</returns>
    public override IList<MessageSymbolInfo> GetStrikes(
        GetStrikesRequestParameters requestParameters)
    {
        var response =
            RestClient.GetOptionChains(
                 restClient,
                requestParameters.UnderlierId,
                requestParameters.ExpirationDate);

        // Entries with a strike of zero or less are dropped. Call or put is decided by comparing
        // against the same a.r.냄() value used when parsing a symbol id, and anything else counts
        // as a put.
        return
            response.Options.Option.Where(x => x.Strike > 0).Select(x =>
                new MessageSymbolInfo(x.Symbol)
                {
                    Name = x.Symbol,
                    SymbolType = SymbolType.Options,
                    UnderlierId = x.Underlying,
                    ExpirationDate = x.ExpirationDate,
                    StrikePrice = x.Strike,
                    OptionType = x.OptionType == a.r.냄() ? OptionType.Call : OptionType.Put,
                    OptionSerieId = $"{x.Underlying}{x.ExpirationDate}"
                }).ToList();
    }

    /// <summary>
    /// Maps the vendor's type text to a platform type. The values are method calls rather than
    /// constants, so each case needs a when guard instead of a constant pattern. Text that matches
    /// nothing becomes Unknown, as does the value from a.r.낧().
    /// </summary>
    private static SymbolType GetSymbolType(string type) => type switch
    {
        _ when type == a.r.냌() => SymbolType.Equities,
        _ when type == a.r.낹() => SymbolType.Options,
        _ when type == a.r.냊() => SymbolType.ETF,
        _ when type == a.r.냛() => SymbolType.Indexes,
        _ when type == a.r.낧() => SymbolType.Unknown,

        _ => SymbolType.Unknown
    };

    /// <summary>
    /// Reverse of the mapping above for the five supported types. Any other enum value throws
    /// instead of falling back.
    /// </summary>
    private static string GetSymbolType(SymbolType type) => type switch
    {
        SymbolType.Equities =>
            a.r.냌(),
        SymbolType.Options =>
            a.r.낹(),
        SymbolType.ETF =>
            a.r.냊(),
        SymbolType.Indexes =>
            a.r.냛(),
        SymbolType.Unknown =>
            a.r.낧(),
        _ =>
            throw new Exception(a.r.냲())
    };

    /// <summary>
    /// Get metadata about available history
    /// </summary>
    /// <param name="cancellationToken">History loading cancellation token</param>
    /// <returns>Available history</returns>
    public override HistoryMetadata GetHistoryMetadata(
        CancellationToken cancellationToken)
    {
        // Tick aggregation is offered only with real-time quotes and the a.r.넂() filter mode. That
        // is also the only mode in which GetPeriod(TICK1, mode) returns a limit, so a tick request
        // in any other mode would throw there.
        return
            new HistoryMetadata()
            {
                AllowedAggregations =
                    realTimeQuotes && timeSalesSessionFilter == a.r.넂() ?
                        [a.r.널(), a.r.냏()] :
                        [a.r.냏()],
                AllowedPeriodsHistoryAggregationTime =
                    [
                        Period.MIN1,
                        Period.MIN5,
                        Period.MIN15,
                        Period.DAY1,
                        Period.WEEK1,
                        Period.MONTH1
                    ],
                AllowedHistoryTypesHistoryAggregationTime = [HistoryType.Last],
                AllowedHistoryTypesHistoryAggregationTick = [HistoryType.Last]
            };
    }

    /// <summary>
    /// Load history
    /// </summary>
    /// <param name="requestParameters">Parameters of request history</param>
    /// <returns>History items</returns>
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        // Tick and intraday requests go to the time-sales endpoint with a look-back limit. Daily
        // and longer periods go to the history endpoint. Any other aggregation yields an empty
        // list.
        switch (requestParameters.Aggregation)
        {
            case HistoryAggregationTick:
            {
                // This limit depends on the filter mode and throws unless the mode is a.r.넂(),
                // which matches the tick condition in GetHistoryMetadata.
                var maxPeriod = GetPeriod(Period.TICK1, timeSalesSessionFilter);

                var fromTimeDt = requestParameters.FromTime;
                // Clamps the start to now minus the limit. For example, with a 5-day limit and a
                // request from 8 to 6 days ago, the start moves to 5 days ago, the end is then not
                // after it, and an empty list is returned without a request.
                if (Core.Instance.TimeUtils.DateTimeUtcNow - fromTimeDt > maxPeriod)
                {
                    fromTimeDt = Core.Instance.TimeUtils.DateTimeUtcNow - maxPeriod;
                    if (requestParameters.ToTime <= fromTimeDt)
                    {
                        return [];
                    }
                }

                // The stored times are UTC, and both ends are converted to exchangeTimeZone before
                // they are sent.
                var response =
                    RestClient.GetTimeSales(
                         restClient,
                        requestParameters.SymbolId,
                        GetPeriod(Period.TICK1),
                        TimeZoneInfo.ConvertTimeFromUtc(fromTimeDt, exchangeTimeZone),
                        TimeZoneInfo.ConvertTimeFromUtc(requestParameters.ToTime, exchangeTimeZone),
                        timeSalesSessionFilter,
                        requestParameters.CancellationToken);

                var rez = new List<IHistoryItem>();
                var lastTicks = 0L;
                foreach (var data in response.Series.Data)
                {
                    var ticks = DateTimeOffset.FromUnixTimeMilliseconds(data.TimeStamp).UtcDateTime.Ticks;
                    // Keeps tick times strictly increasing. Two trades in the same millisecond at
                    // T get T and T+1, in 100-nanosecond ticks, so no two items share a time.
                    if (ticks <= lastTicks)
                    {
                        ticks = lastTicks + 1;
                    }

                    rez.Add(new HistoryItemLast
                    {
                        TicksLeft = ticks,
                        Price = (double)data.Price,
                        Volume = (double)data.Volume
                    });

                    lastTicks = ticks;
                }
                return rez;
            }

            case HistoryAggregationTime timeAggregation:
            {
                // Periods below one day are clamped and fetched like ticks, but the bar's own
                // period is passed to GetPeriod, and the data are read as OHLC bars keyed by their
                // UTC timestamp.
                if (timeAggregation.Period < Period.DAY1)
                {
                    var maxPeriod = GetPeriod(timeAggregation.Period, timeSalesSessionFilter);

                    var fromTimeDt = requestParameters.FromTime;
                    if (Core.Instance.TimeUtils.DateTimeUtcNow - fromTimeDt > maxPeriod)
                    {
                        fromTimeDt = Core.Instance.TimeUtils.DateTimeUtcNow - maxPeriod;
                        if (requestParameters.ToTime <= fromTimeDt)
                        {
                            return [];
                        }
                    }

                    var response =
                        RestClient.GetTimeSales(
                             restClient,
                            requestParameters.SymbolId,
                            GetPeriod(timeAggregation.Period),
                            TimeZoneInfo.ConvertTimeFromUtc(fromTimeDt, exchangeTimeZone),
                            TimeZoneInfo.ConvertTimeFromUtc(requestParameters.ToTime, exchangeTimeZone),
                            timeSalesSessionFilter,
                            requestParameters.CancellationToken);

                    return response.Series.Data.Select(
                        x =>
                        new HistoryItemBar()
                        {
                            TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(x.TimeStamp).UtcDateTime.Ticks,
                            Open = (double)x.Open,
                            High = (double)x.High,
                            Low = (double)x.Low,
                            Close = (double)x.Close,
                            Volume = (double)x.Volume
                        }).ToList<IHistoryItem>();
                }

                // Daily, weekly and monthly bars take the requested times without clamping or
                // time-zone conversion.
                var responses =
                    RestClient.GetHistory(
                         restClient,
                        requestParameters.SymbolId,
                        GetPeriod(timeAggregation.Period),
                        requestParameters.FromTime,
                        requestParameters.ToTime,
                        requestParameters.CancellationToken);

                // These bars set Day from the reply's date instead of TicksLeft.
                return responses.History.Day.Select(
                    response =>
                        new HistoryItemBar()
                        {
                            Day = response.Date,
                            Open = (double)response.Open,
                            High = (double)response.High,
                            Low = (double)response.Low,
                            Close = (double)response.Close,
                            Volume = (double)response.Volume
                        }).ToList<IHistoryItem>();
            }
            // Aggregations other than tick and time produce no data.
            default:
                return [];
        }
    }

    /// <summary>
    /// Converts a platform period into the interval text for the REST calls. Periods outside the
    /// seven listed throw, so it also guards against unsupported requests.
    /// </summary>
    private static string GetPeriod(Period period) => period switch
    {
        _ when period == Period.TICK1 => a.r.냢(),
        _ when period == Period.MIN1 => a.r.냙(),
        _ when period == Period.MIN5 => a.r.넅(),
        _ when period == Period.MIN15 => a.r.냑(),
        _ when period == Period.DAY1 => a.r.나(),
        _ when period == Period.WEEK1 => a.r.넍(),
        _ when period == Period.MONTH1 => a.r.냅(),
        _ => throw new Exception(a.r.낞())
    };

    /// <summary>
    /// Returns how far back intraday data may be requested, chosen by the mode in timeSalesSessionFilter and the bar
    /// period. Example: in the second mode a 1-minute request reaching back 30 days is cut to the
    /// last 20 days. Any other period or mode throws, so callers must only pass TICK1 or periods
    /// below DAY1.
    /// </summary>
    private static TimeSpan GetPeriod(Period period, string mode) => mode switch
    {
        _ when mode == a.r.낷() => period switch
        {
            _ when period == Period.TICK1 => throw new Exception(a.r.낞()),
            _ when period == Period.MIN1 => TimeSpan.FromDays(10),
            _ when period == Period.MIN5 => TimeSpan.FromDays(18),
            _ when period == Period.MIN15 => TimeSpan.FromDays(18),
            _ => throw new Exception(a.r.낞()),
        },
        _ when mode == a.r.넂() => period switch
        {
            _ when period == Period.TICK1 => TimeSpan.FromDays(5),
            _ when period == Period.MIN1 => TimeSpan.FromDays(20),
            _ when period == Period.MIN5 => TimeSpan.FromDays(40),
            _ when period == Period.MIN15 => TimeSpan.FromDays(40),
            _ => throw new Exception(a.r.낞()),
        },
        _ => throw new Exception(a.r.낮())
    };

    /// <summary>
    /// Subscribe for updates
    /// </summary>
    /// <param name="parameters">Subscription parameters</param>
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        // All three sets are changed under the lock on quoteSubscriptions, which is the same lock
        // the streaming updater uses to read them.
        lock (quoteSubscriptions)
        {
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    quoteSubscriptions.Add(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Level2:
                    depthSubscriptions.Add(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Last:
                    tradeSubscriptions.Add(parameters.SymbolId);
                    break;
            }
        }
        // Signalled after the lock is released, so the updater wakes up and resends the full
        // subscription list. A subscribe type not handled above still triggers a resend.
        subscriptionsChanged.Set();
    }

    /// <summary>
    /// Unsubscribe for updates
    /// </summary>
    /// <param name="parameters">Subscription parameters</param>
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        lock (quoteSubscriptions)
        {
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    quoteSubscriptions.Remove(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Level2:
                    depthSubscriptions.Remove(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Last:
                    tradeSubscriptions.Remove(parameters.SymbolId);
                    break;
            }
        }
        subscriptionsChanged.Set();
    }

    /// <summary>
    /// Sends the complete current subscription set over marketSocket each time subscriptionsChanged
    /// is signalled. Cancellation while waiting or sleeping throws OperationCanceledException out
    /// of the method, because those calls sit outside the try block.
    /// </summary>
    private void UpdateStreamingSubscriptions(CancellationToken cancellationToken)
    {
        const int SLEEP_IN_ERROR_SECONDS = 1;
        var sleepInError = TimeSpan.FromSeconds(SLEEP_IN_ERROR_SECONDS);

        while (!cancellationToken.IsCancellationRequested)
        {
            // Resetting right after the wait means any change made from here on sets the event
            // again and causes one more round. Changes arriving during the one-second sleep below
            // collapse into a single send.
            subscriptionsChanged.Wait(cancellationToken);
            subscriptionsChanged.Reset();

            try
            {
                var filter = new List<string> { a.r.낒낿() };
                string[] symbols = null;

                // The snapshot is taken under the lock. With no symbols at all nothing is sent,
                // and continue skips the sleep and goes straight back to waiting.
                lock (quoteSubscriptions)
                {
                    symbols
                        = quoteSubscriptions.Union(depthSubscriptions).Union(tradeSubscriptions).Distinct().ToArray();

                    if (!symbols.Any())
                    {
                        continue;
                    }

                    // The base filter entry is always present. One more is added when quote or
                    // depth symbols exist, and another when trade symbols exist.
                    if (quoteSubscriptions.Any() || depthSubscriptions.Any())
                    {
                        filter.Add(a.r.낒낒());
                    }


                    if (tradeSubscriptions.Any())
                    {
                        filter.Add(a.r.낒낭());
                    }
                }

                // A new streaming session is created when more than five minutes separate now from
                // the value held in the current session's 냛냒 member. Its SessionId is sent with
                // the request below.
                if (Core.Instance.TimeUtils.DateTimeUtcNow - streamingSession.냛냒 >
                    TimeSpan.FromMinutes(5))
                {
                    streamingSession = RestClient.CreateStreamingSession(restClient, cancellationToken);
                }

                var request =
                    JsonSerializer.Serialize(
                        new WebSocketRequestMarketUpdates
                        {
                            SessionId = streamingSession.Stream.SessionId,
                            Symbols = symbols,
                            Filter = filter.ToArray()
                        });

                marketSocket.Send(request);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }

            // Throttles rounds to at most one per second, and also paces retries after an error
            // has been logged.
            Task.Delay(sleepInError, cancellationToken).Wait(cancellationToken);
        }
    }

    /// <summary>
    /// Every three seconds, fetches quotes for the union of all subscribed symbols in one request
    /// and fans each reply out to the message kinds that symbol is subscribed to. Errors are
    /// logged, and the loop continues.
    /// </summary>
    private void PollQuotes(CancellationToken cancellationToken)
    {
        const int SLEEP_BETWEEN_GET_QUOTES_SECONDS = 3;
        var sleepBetweenGetQuotes =
            TimeSpan.FromSeconds(SLEEP_BETWEEN_GET_QUOTES_SECONDS);

        while (!cancellationToken.IsCancellationRequested)
        {
            try
            {
                // The sets are read here without the lock that the subscribe methods take.
                var symbols = quoteSubscriptions.Union(depthSubscriptions).Union(tradeSubscriptions).ToArray();
                if (!symbols.Any())
                {
                    Task.Delay(sleepBetweenGetQuotes, cancellationToken).Wait(cancellationToken);
                    continue;
                }

                var response = RestClient.GetQuotes(restClient, symbols, false, cancellationToken);
                if (response.Quotes == null)
                {
                    Task.Delay(sleepBetweenGetQuotes, cancellationToken).Wait(cancellationToken);
                    continue;
                }

                foreach (var item in response.Quotes.Quote)
                {
                    // A missing bid or ask becomes NaN. The quote time is the later of the ask and
                    // bid dates, which are in Unix milliseconds.
                    var message = new Quote(
                            item.Symbol,
                            item.Bid ?? double.NaN,
                            item.BidSize,
                            item.Ask ?? double.NaN,
                            item.AskSize,
                            DateTimeOffset.FromUnixTimeMilliseconds(
                                Math.Max(item.AskDate, item.BidDate)).UtcDateTime);

                    // Every returned quote is cached, whatever its subscription type.
                    latestQuotes[message.SymbolId] = message;

                    if (quoteSubscriptions.Contains(item.Symbol))
                    {
                        PushMessage(message);
                    }

                    if (depthSubscriptions.Contains(item.Symbol))
                    {
                        // The depth message is built from only the best ask and the best bid of
                        // the same reply, one level per side, each stamped with its own side's
                        // date.
                        PushMessage(new DOMQuote(
                            message.SymbolId,
                            message.Time)
                        {
                            Asks = new List<Level2Quote>
                            {
                                new Level2Quote(
                                QuotePriceType.Ask,
                                message.SymbolId,
                                a.r.냮(),
                                message.Ask,
                                message.AskSize,
                                DateTimeOffset.FromUnixTimeMilliseconds(item.AskDate)
                                    .UtcDateTime)
                            },
                            Bids = new List<Level2Quote>
                            {
                                new Level2Quote(
                                QuotePriceType.Bid,
                                message.SymbolId,
                                a.r.냮(),
                                message.Bid,
                                message.BidSize,
                                DateTimeOffset.FromUnixTimeMilliseconds(item.BidDate)
                                    .UtcDateTime)
                            }
                        });
                    }

                    if (tradeSubscriptions.Contains(item.Symbol))
                    {
                        PushMessage(new Last(
                            item.Symbol,
                            item.Last ?? double.NaN,
                            item.LastVolume,
                            DateTimeOffset.FromUnixTimeMilliseconds(item.TradeDate).UtcDateTime));
                    }

                    // A day bar is pushed once per symbol per poll when any subscription exists
                    // for it, with NaN for any missing price.
                    if (quoteSubscriptions.Contains(item.Symbol) ||
                        depthSubscriptions.Contains(item.Symbol) ||
                        tradeSubscriptions.Contains(item.Symbol))
                    {
                        PushMessage(new DayBar(item.Symbol, Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            Open = item.Open ?? double.NaN,
                            High = item.High ?? double.NaN,
                            Low = item.Low ?? double.NaN,
                            PreviousClose = item.PrevClose ?? double.NaN,
                            OpenInterest = item.OpenInterest,
                            Volume = item.Volume
                        });
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }

            // Cancellation during this sleep throws out of the loop. Cancellation during the
            // sleeps inside the try block is first caught and logged, and then ends the loop here.
            Task.Delay(sleepBetweenGetQuotes, cancellationToken).Wait(cancellationToken);
        }
    }

    /// <summary>
    /// Get externally configurable vendor rules
    /// </summary>
    /// <param name="token">Cancellation token</param>
    /// <returns>List of rules</returns>
    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        // Six rules with fixed values, of which the first and last are true and the rest false.
        return
            new List<MessageRule>
            {
                new MessageRule
                {
                    Name = a.r.낒넌(),
                    Value = true
                },
                new MessageRule
                {
                    Name = a.r.낒냶(),
                    Value = false
                },
                new MessageRule
                {
                    Name = a.r.낒냎(),
                    Value = false
                },
                new MessageRule
                {
                    Name = a.r.낒낰(),
                    Value = false
                },
                new MessageRule
                {
                    Name = a.r.낒낣(),
                    Value = false
                },
                new MessageRule
                {
                    Name = a.r.낒냯(),
                    Value = true
                }
            };
    }

    /// <summary>
    /// Return available assets
    /// </summary>
    /// <param name="token">Cancellation token</param>
    /// <returns>List of assets</returns>
    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
        // One asset whose id, name and ISO code share one value, with a minimum change of 0.01.
        return
            new List<MessageAsset>
            {
                new MessageAsset
                {
                    Id = a.r.내(),
                    Name = a.r.내(),
                    IsoCode = a.r.내(),
                    MinimumChange = 0.01
                }
            };
    }

    /// <summary>
    /// Request available accounts for the authenticated user
    /// </summary>
    /// <param name="token">Cancellation token</param>
    /// <returns>All available for authenticated user accounts</returns>
    public override IList<MessageAccount> GetAccounts(CancellationToken token)
    {
        // Makes one profile request, then one balances request per account, so the number of calls
        // grows with the number of accounts.
        var rez = new List<MessageAccount>();
        var profile = RestClient.GetProfile(restClient, token).Profile;
        foreach (var account in profile.Account)
        {
            // Checked before each account, so cancellation returns the accounts built so far
            // instead of throwing.
            if (token.IsCancellationRequested)
            {
                return rez;
            }
            // Each account number is recorded as it is seen. Repeated polling adds it again, so
            // how duplicates behave depends on the collection type of accountNumbers. The poll and the core's
            // connect read the accounts at once, so the set is written under its lock.
            lock (accountNumbers)
                accountNumbers.Add(account.AccountNumber);

            // Balance is the TotalCash from this reply. The whole profile, account and balances
            // objects go to CreateAccountAdditionalInfo for the extra fields.
            var response =
                RestClient.GetBalances(
                    restClient,
                    account.AccountNumber,
                    token);

            var balances = response.Balances;

            rez.Add(
                new MessageAccount
                {
                    AccountId = account.AccountNumber,
                    AccountName = account.AccountNumber,
                    AssetId = a.r.내(),
                    Balance = (double)balances.TotalCash,
                    NettingType = NettingType.OneWayMode,
                    AccountAdditionalInfo =
                        CreateAccountAdditionalInfo(
                            profile,
                            account,
                            balances)
                });
        }
        return rez;
    }

    /// <summary>
    /// Re-reads all accounts through GetAccounts every five seconds and pushes each one as a
    /// message. A failure is logged and retried on the next cycle, and cancellation during the
    /// sleep ends the loop by throwing.
    /// </summary>
    private void PollAccounts(CancellationToken cancellationToken)
    {
        const int SLEEP_BETWEEN_GET_ACCOUNT_SECONDS = 5;
        var sleepBetweenGetAccount =
            TimeSpan.FromSeconds(SLEEP_BETWEEN_GET_ACCOUNT_SECONDS);

        while (!cancellationToken.IsCancellationRequested)
        {
            try
            {
                var rez = GetAccounts(cancellationToken);
                foreach (var item in rez)
                {
                    PushMessage(item);
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }

            Task.Delay(sleepBetweenGetAccount, cancellationToken).Wait(cancellationToken);
        }
    }
}
