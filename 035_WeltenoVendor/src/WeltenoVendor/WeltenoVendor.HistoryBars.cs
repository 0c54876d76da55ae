/*
 * Loads history from the replay engine for this vendor. Three loaders send a replayBars request
 * and turn the returned BarInfo records into time bars, time statistics or volume profiles, and a
 * fourth replays trades and keeps each result in tradesCache. Each request registers a
 * ResponseWaiter in responcesCache under a new id taken from requestId, sends that id with the
 * request, blocks for up to 60 seconds and then unregisters the waiter. The bar loaders return
 * null after a timeout or a failed response, and an empty list for invalid parameters,
 * cancellation or a "no data" error.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using com.prideren.rapi;

namespace WeltenoVendor;

/// <summary>
/// Represents vendor instance for Welteno data provider.
/// </summary>
public sealed partial class WeltenoVendor : Vendor
{
    /// <summary>
    /// Builds OHLC bars for the requested range, using the settlement price as the close when the
    /// bar has one.
    /// </summary>
    private IList<IHistoryItem> LoadTimeBars(HistoryRequestParameters requestParameters, RefDataInfo rsymbol)
    {
        var result = new List<IHistoryItem>();

        // When no request parameters can be built, nothing is sent and the caller gets an empty
        // list rather than null.
        var replayBarsParams = CreateHistoryBarsRequestParams(requestParameters, rsymbol);
        if (replayBarsParams == null)
        {
            return result;
        }

        var responseWaiter = new ResponseWaiter<List<BarInfo>>(Interlocked.Increment(ref this.requestId))
        {
            Response = new()
        };

        // The waiter is registered before replayBars is called, so a reply that comes back at once
        // still finds it under its id.
        this.responcesCache[responseWaiter.RequestId] = responseWaiter;
        // The id goes out as the request context, which is how a reply is matched to this waiter.
        replayBarsParams.Context = responseWaiter.RequestId;

        var requestSuccess = false;

        this.AdditionalLog($"Welteno bars request From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.LoadTimeBars));
        
        var noData = false;
        try
        {
            this.oEngine.replayBars(replayBarsParams);

            // Waits at most 60 seconds and also stops early on cancellation; the result decides
            // which of the exits below is taken.
            requestSuccess = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(60), requestParameters.CancellationToken);
            Core.Instance.Loggers.Log($"Welteno: Loading bars: {responseWaiter.Elapsed}, {requestSuccess}, {responseWaiter.Response.Count} bars, Aggregation: {requestParameters.Aggregation}, {requestParameters.FromTime.ToString(LOGS_TIME_FORMAT)}-{requestParameters.ToTime.ToString(LOGS_TIME_FORMAT)}");
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);

            // Only an exception whose message is exactly "no data" counts as an empty history; any
            // other exception leaves noData false and is reported as a timeout below.
            if (ex.Message == "no data")
            {
                noData = true;
            }
        }

        // Reached on every path, including after an exception, so a waiter never stays in the
        // cache after its request is done.
        this.responcesCache.TryRemove(responseWaiter.RequestId, out _);

        this.AdditionalLog($"Welteno bars request finished {(requestSuccess ? "success" : "fail")} Bars: {responseWaiter.Response?.Count ?? 0} Duration: {responseWaiter.Elapsed.TotalSeconds:N2} sec From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.LoadTimeBars));

        // Cancellation is checked first, so a cancelled request returns an empty list without a
        // timeout message.
        if (requestParameters.CancellationToken.IsCancellationRequested)
            return result;

        // A failed wait returns an empty list quietly when the engine said "no data"; otherwise
        // the user sees a refuse ticket and the caller gets null.
        if (!requestSuccess)
        {
            if (noData)
            {
                return result;
            }
            this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(loc._(timeoutDealticketText)));
            return null;
        }
        // A response marked as failed also returns null, but without a message to the user.
        if (responseWaiter.isFailed)
        {
            return null;
        }

        if (responseWaiter.Response == null)
            return result;

        // Central time is only used to find the daylight saving state of date-only bars.
        var timeZone = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time");

        foreach (var bar in responseWaiter.Response)
        {
            if (requestParameters.CancellationToken.IsCancellationRequested)
                break;

            DateTime barTime;
            // Date-only bars carry their date as a string; all other bars carry seconds since the
            // Unix epoch plus microseconds.
            if (!string.IsNullOrEmpty(bar.SpecifiedDate))
            {
                // A date that does not match R_DATE_FORMAT skips the bar instead of failing the
                // whole load.
                if (!DateTime.TryParseExact(bar.SpecifiedDate, R_DATE_FORMAT, CultureInfo.InvariantCulture,
                        DateTimeStyles.None, out barTime))
                    continue;

                // Moves a weekly bar back to its Monday: for Sunday (0), -(0+6)%7 is -6 days; for
                // Wednesday (3), -(9)%7 is -2; Monday gives 0.
                if (replayBarsParams.Type == BarType.Weekly)
                    barTime = barTime.AddDays(-((int)barTime.DayOfWeek + 6) % 7);
                
                // Date-only bars are shifted back by one hour, or two while Central time observes
                // daylight saving. The statistics and profile loaders shift by the same amount
                // for the same kind of bar.
                barTime = barTime.AddHours(timeZone.IsDaylightSavingTime(barTime) ?  -2 : -1);
            }
            else
            {
                // For example, StartSsboe 1700000000 and StartUsecs 250000 give 22:13:20.25 UTC on
                // that day.
                barTime = DateTimeOffset.FromUnixTimeSeconds(bar.StartSsboe).UtcDateTime.AddMicroseconds((double)bar.StartUsecs);
            }

            // The range is inclusive at both ends, and bars outside it are dropped rather than
            // clamped.
            if (barTime < requestParameters.FromTime || barTime > requestParameters.ToTime)
                continue;

            // TicksLeft is the bar start, and Ticks holds the bar's trade count.
            result.Add(new HistoryItemBar
            {
                TicksLeft = barTime.Ticks,
                Open = bar.OpenPrice,
                Close = double.IsNaN(bar.SettlementPrice) ? bar.ClosePrice : bar.SettlementPrice,
                High = bar.HighPrice,
                Low = bar.LowPrice,
                Volume = (double)bar.Volume,
                Ticks = bar.NumTrades
            });
        }

        return result;
    }

    /// <summary>
    /// Builds per-bar volume and trade statistics, split by aggressor side, for the requested
    /// range.
    /// </summary>
    private IList<IHistoryItem> LoadTimeStatistics(HistoryRequestParameters requestParameters, RefDataInfo rsymbol)
    {
        var result = new List<IHistoryItem>();

        // The request path down to the bar loop works the same way as in LoadTimeBars, including
        // the null, empty-list and refuse-ticket exits.
        var replayBarsParams = CreateHistoryBarsRequestParams(requestParameters, rsymbol);
        if (replayBarsParams == null)
        {
            return result;
        }

        var responseWaiter = new ResponseWaiter<List<BarInfo>>(Interlocked.Increment(ref this.requestId))
        {
            Response = new()
        };

        this.responcesCache[responseWaiter.RequestId] = responseWaiter;
        replayBarsParams.Context = responseWaiter.RequestId;

        var requestSuccess = false;

        this.AdditionalLog($"Welteno bars request From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.LoadTimeStatistics));

        var noData = false;
        try
        {
            this.oEngine.replayBars(replayBarsParams);

            requestSuccess = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(60), requestParameters.CancellationToken);
            Core.Instance.Loggers.Log($"Welteno: Loading bars: {responseWaiter.Elapsed}, {requestSuccess}, {responseWaiter.Response.Count} bars, Aggregation: {requestParameters.Aggregation}, {requestParameters.FromTime.ToString(LOGS_TIME_FORMAT)}-{requestParameters.ToTime.ToString(LOGS_TIME_FORMAT)}");
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);

            // Only the exact "no data" message turns a failure into an empty result.
            if (ex.Message == "no data")
            {
                noData = true;
            }
        }

        this.responcesCache.TryRemove(responseWaiter.RequestId, out _);

        this.AdditionalLog($"Welteno bars request finished {(requestSuccess ? "success" : "fail")} Bars: {responseWaiter.Response?.Count ?? 0} Duration: {responseWaiter.Elapsed.TotalSeconds:N2} sec From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.LoadTimeStatistics));

        if (requestParameters.CancellationToken.IsCancellationRequested)
            return result;

        // A timeout without "no data" shows the refuse ticket and returns null.
        if (!requestSuccess)
        {
            if (noData)
            {
                return result;
            }
            this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(loc._(timeoutDealticketText)));
            return null;
        }
        // isFailed returns null with no message.
        if (responseWaiter.isFailed)
        {
            return null;
        }

        if (responseWaiter.Response == null)
            return result;

        // The time zone is needed only for the date-only branch.
        var timeZone = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time");

        foreach (var bar in responseWaiter.Response)
        {
            if (requestParameters.CancellationToken.IsCancellationRequested)
                break;

            DateTime barTime;
            if (!string.IsNullOrEmpty(bar.SpecifiedDate))
            {
                if (!DateTime.TryParseExact(bar.SpecifiedDate, R_DATE_FORMAT, CultureInfo.InvariantCulture,
                        DateTimeStyles.None, out barTime))
                    continue;

                if (replayBarsParams.Type == BarType.Weekly)
                    barTime = barTime.AddDays(-((int)barTime.DayOfWeek + 6) % 7);

                // This shift matches the one in LoadTimeBars, so the same daily
                // bar gets the same TicksLeft here as in time bars.
                barTime = barTime.AddHours(timeZone.IsDaylightSavingTime(barTime) ? -2 : -1);
            }
            else
            {
                // Intraday bars are timed in UTC from seconds plus microseconds.
                barTime = DateTimeOffset.FromUnixTimeSeconds(bar.StartSsboe).UtcDateTime.AddMicroseconds((double)bar.StartUsecs);
            }

            // Filters on the same inclusive range as the time bars.
            if (barTime < requestParameters.FromTime || barTime > requestParameters.ToTime)
                continue;

            // Trades comes from the bar's own count, while BuyTrades and SellTrades are sums over
            // its per-price profile counts.
            result.Add(new HistoryItemTimeStatistics()
            {
                TicksLeft = barTime.Ticks,
                Volume = (double)bar.Volume,
                BuyVolume = (double)bar.BuyerAsAggressorVolume,
                SellVolume = (double)bar.SellerAsAggressorVolume,
                Trades = bar.NumTrades,

                BuyTrades = bar.ProfileBuyerAsAggressorNumTrades.Sum(),
                SellTrades = bar.ProfileSellerAsAggressorNumTrades.Sum(),
            });
        }

        return result;
    }

    /// <summary>
    /// Builds a price-level volume profile for each bar, keyed by price, using the same request
    /// path and time rules as the other bar loaders.
    /// </summary>
    private IList<IHistoryItem> LoadVolumeProfile(HistoryRequestParameters requestParameters, RefDataInfo rsymbol)
    {
        var result = new List<IHistoryItem>();

        var replayBarsParams = CreateHistoryBarsRequestParams(requestParameters, rsymbol);
        if (replayBarsParams == null)
        {
            return result;
        }

        var responseWaiter = new ResponseWaiter<List<BarInfo>>(Interlocked.Increment(ref this.requestId))
        {
            Response = new()
        };

        this.responcesCache[responseWaiter.RequestId] = responseWaiter;
        replayBarsParams.Context = responseWaiter.RequestId;

        var requestSuccess = false;

        this.AdditionalLog($"Welteno bars request From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.LoadVolumeProfile));

        var noData = false;
        try
        {
            // The id placed in Context links the reply to this waiter.
            this.oEngine.replayBars(replayBarsParams);

            requestSuccess = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(60), requestParameters.CancellationToken);
            Core.Instance.Loggers.Log($"Welteno: Loading bars: {responseWaiter.Elapsed}, {requestSuccess}, {responseWaiter.Response.Count} bars, Aggregation: {requestParameters.Aggregation}, {requestParameters.FromTime.ToString(LOGS_TIME_FORMAT)}-{requestParameters.ToTime.ToString(LOGS_TIME_FORMAT)}");
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);

            if (ex.Message == "no data")
            {
                noData = true;
            }
        }

        this.responcesCache.TryRemove(responseWaiter.RequestId, out _);

        this.AdditionalLog($"Welteno bars request finished {(requestSuccess ? "success" : "fail")} Bars: {responseWaiter.Response?.Count ?? 0} Duration: {responseWaiter.Elapsed.TotalSeconds:N2} sec From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.LoadVolumeProfile));

        if (requestParameters.CancellationToken.IsCancellationRequested)
            return result;

        // A timeout returns null after the refuse ticket, and a "no data" error returns an empty
        // list.
        if (!requestSuccess)
        {
            if (noData)
            {
                return result;
            }
            this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(loc._(timeoutDealticketText)));
            return null;
        }
        // A failed response returns null.
        if (responseWaiter.isFailed)
        {
            return null;
        }

        if (responseWaiter.Response == null)
            return result;

        var timeZone = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time");

        foreach (var bar in responseWaiter.Response)
        {
            if (requestParameters.CancellationToken.IsCancellationRequested)
                break;

            DateTime barTime;
            if (!string.IsNullOrEmpty(bar.SpecifiedDate))
            {
                if (!DateTime.TryParseExact(bar.SpecifiedDate, R_DATE_FORMAT, CultureInfo.InvariantCulture,
                        DateTimeStyles.None, out barTime))
                    continue;

                if (replayBarsParams.Type == BarType.Weekly)
                    barTime = barTime.AddDays(-((int)barTime.DayOfWeek + 6) % 7);

                // Same shift as LoadTimeStatistics and LoadTimeBars.
                barTime = barTime.AddHours(timeZone.IsDaylightSavingTime(barTime) ? -2 : -1);
            }
            else
            {
                barTime = DateTimeOffset.FromUnixTimeSeconds(bar.StartSsboe).UtcDateTime.AddMicroseconds((double)bar.StartUsecs);
            }

            if (barTime < requestParameters.FromTime || barTime > requestParameters.ToTime)
                continue;

            // A bar without profile prices gives no item at all; this check runs after the range
            // filter.
            if (bar.ProfilePrices == null)
                continue;

            // The profile lists are read in parallel by index, so each one must have at least as
            // many entries as ProfilePrices; Dictionary.Add throws if one price appears twice in a
            // bar.
            var profile = new Dictionary<double, VolumeDataItem>();
            for (int i = 0; i < bar.ProfilePrices.Count; i++)
            {
                // Total volume is the sum of the three aggressor buckets; for example, 3 with no
                // aggressor, 5 from buyers and 2 from sellers give 10.
                profile.Add((double)bar.ProfilePrices[i], new VolumeDataItem
                {
                    Volume = bar.ProfileNoAggressorVolumes[i] + bar.ProfileBuyerAsAggressorVolumes[i] + bar.ProfileSellerAsAggressorVolumes[i],
                    BuyVolume = bar.ProfileBuyerAsAggressorVolumes[i],
                    SellVolume = bar.ProfileSellerAsAggressorVolumes[i],

                    Trades = bar.ProfileNoAggressorNumTrades[i] + bar.ProfileBuyerAsAggressorNumTrades[i] + bar.ProfileSellerAsAggressorNumTrades[i],
                    BuyTrades = bar.ProfileBuyerAsAggressorNumTrades[i],
                    SellTrades = bar.ProfileSellerAsAggressorNumTrades[i]
                });
            }

            result.Add(new HistoryItemVolumeProfile()
            {
                TicksLeft = barTime.Ticks,
                PriceLevels = profile
            });
        }

        return result;
    }

    /// <summary>
    /// Replays trades between the requested times and returns them oldest first as last-price
    /// items, keeping each successful result for later calls with the same range and symbol.
    /// </summary>
    private IList<IHistoryItem> GetCurrentSessionTradesHistory(HistoryRequestParameters requestParameters, RefDataInfo rsymbol)
    {
        var result = new List<IHistoryItem>();

        // An empty or reversed range returns an empty list at once.
        if (requestParameters.FromTime >= requestParameters.ToTime)
            return result;

        // The DateTimeOffset constructor reads the DateTime Kind, so UTC values keep offset zero
        // and local or unspecified values take the local offset; any fraction of a second is
        // dropped.
        var start = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
        var end = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();

        // Times within the same second, such as 10:00:00.2 and 10:00:00.9, truncate to equal
        // values and return nothing.
        if (start == end)
            return result;
        
        // The key is start, end, symbol and exchange joined with no separator.
        var key = string.Concat(start.ToString(), end.ToString(), rsymbol.Symbol, rsymbol.Exchange);

        // Calls to this method run one at a time, so two callers with the same key can't both send
        // a request; the bar loaders in this file don't take this lock.
        lock (this.responcesCache)
        {
            // A cached hit returns the same list instance that was stored, so all callers share
            // it.
            if (this.tradesCache.TryGetValue(key, out var cachedResult))
                return cachedResult;

            var responseWaiter = new ResponseWaiter<List<TradeInfo>>(Interlocked.Increment(ref this.requestId))
            {
                Response = new()
            };

            this.responcesCache[responseWaiter.RequestId] = responseWaiter;

            var requestSuccess = false;

            this.AdditionalLog($"Welteno tick (current session) request From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.GetCurrentSessionTradesHistory));

            try
            {
                // The waiter id goes in as the last argument, which is how the reply finds its
                // waiter.
                this.oEngine.replayTrades(rsymbol.Exchange, rsymbol.Symbol, start, end, responseWaiter.RequestId);

                requestSuccess = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(60), requestParameters.CancellationToken);
                Core.Instance.Loggers.Log($"Welteno: Loading ticks (current session): {responseWaiter.Elapsed}, {requestSuccess}, {responseWaiter.Response.Count} ticks, {requestParameters.FromTime.ToString(LOGS_TIME_FORMAT)}-{requestParameters.ToTime.ToString(LOGS_TIME_FORMAT)}");
            }
            catch (Exception ex)
            {
                // Errors are only logged here; without a "no data" case, any exception ends in the
                // refuse ticket below.
                Core.Instance.Loggers.Log(ex);
            }

            this.responcesCache.TryRemove(responseWaiter.RequestId, out _);

            this.AdditionalLog($"Welteno tick (current session) request finished {(requestSuccess ? "success" : "fail")} Bars: {responseWaiter.Response?.Count ?? 0} Duration: {responseWaiter.Elapsed.TotalSeconds:N2} sec From: {requestParameters.FromTime} To: {requestParameters.ToTime}", nameof(this.GetCurrentSessionTradesHistory));

            if (requestParameters.CancellationToken.IsCancellationRequested)
                return result;

            // Unlike the bar loaders, a failure returns an empty list, and returning here keeps it
            // out of tradesCache.
            if (!requestSuccess)
            {
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(loc._(timeoutDealticketText)));
                return result;
            }

            if (responseWaiter.Response == null)
                return result;

            // From newest to oldest so we reverse
            var trades = responseWaiter.Response;
            // List.Reverse works in place on the waiter's response list.
            trades.Reverse();

            // Holds the previous item's TicksLeft so that timestamps can be made strictly
            // increasing.
            var lastTick = 0L;
            foreach (var tick in trades)
            {
                var item = new HistoryItemLast
                {
                    TicksLeft = DateTimeOffset.FromUnixTimeSeconds(tick.Ssboe).UtcDateTime.AddMicroseconds((double)tick.Usecs).Ticks,

                    Price = (double)tick.Price,
                    Volume = (double)tick.Size,
                    AggressorFlag = GetAggressotFlag(tick.AggressorSide)
                };

                // Equal or earlier times are moved one tick (100 ns) past the previous one; three
                // trades in the same microsecond T become T, T+1 and T+2.
                if (lastTick != 0 && lastTick >= item.TicksLeft)
                    item.TicksLeft = lastTick + 1;

                // Updated before the range filter, so trades outside the range still push later
                // timestamps forward.
                lastTick = item.TicksLeft;

                // Uses the same inclusive bounds as the request, compared in ticks.
                if (item.TicksLeft >= requestParameters.FromTime.Ticks && item.TicksLeft <= requestParameters.ToTime.Ticks)
                    result.Add(item);
            }
            
            // Stored only after a successful, uncancelled replay, and empty lists are stored too.
            this.tradesCache[key] = result;
            
            return result;
        }
    }
}
