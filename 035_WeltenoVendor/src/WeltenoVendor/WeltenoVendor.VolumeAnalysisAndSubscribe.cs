/*
 * Turns the platform's history and volume-analysis requests into replay-bar requests for the
 * engine, waits for the bars to come back, and converts each bar into volume analysis data with
 * optional per-price levels. It also merges quote, last and level2 subscriptions per symbol into
 * one set of engine flags and re-sends the engine subscription when those flags change, routing
 * options through a subscription on their underlying and expiration. LoadVolumeAnalysis stores
 * each waiter in responcesCache under the same id that travels as the request Context, and removes
 * it once the wait ends. Subscription state is kept in currentSubscribtionFlags, level2AliasMap,
 * lastStorages and the two underlying-keyed maps.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using com.prideren.rapi;
using com.prideren.rapi.Logging;
using WeltenoVendor.RulesProviders;
using TradingPlatform.AdditionalSesionsFiltering.Static;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Integration.Welteno;
using TradingPlatform.BusinessLayer.Integration.Security;
using TradingPlatform.BusinessLayer.Integration.Security.Exceptions;
using TradingPlatform.BusinessLayer.Integration.SessionsHandling;
using TradingPlatform.BusinessLayer.Modifiers;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;
using ServerStreamModule.Security;
using ServerStreamModule.Security.Serializable;

namespace WeltenoVendor
{
    /// <summary>
    /// Welteno vendor
    /// </summary>
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Picks the engine bar type and time fields from the aggregation kind. Hour periods become
        /// minute bars, and any aggregation or base period not listed returns null, which callers
        /// treat as a failed request. Tick and time aggregations move the start back slightly
        /// before converting it. Statistics and profile aggregations send FromTime unchanged.
        /// </summary>
        private static ReplayBarParams CreateHistoryBarsRequestParams(HistoryRequestParameters requestParameters, RefDataInfo rsymbol)
        {
            // Only Symbol and Exchange are common to every branch; each case below fills the type,
            // the size and either the Unix-second window or the date-string window.
            var requestParams = new ReplayBarParams
            {
                Symbol = rsymbol.Symbol,
                Exchange = rsymbol.Exchange
            };

            // Type patterns are tested top to bottom, so the first matching aggregation class
            // decides the branch.
            switch (requestParameters.Aggregation)
            {
                // A plain tick aggregation asks for one-tick bars.
                case HistoryAggregationTick _:
                    {
                        requestParams.Type = BarType.Tick;
                        requestParams.SpecifiedTicks = 1;
                        // The start is moved back by one microsecond before both the seconds field
                        // and the usecs field are taken from it, so the window opens just before
                        // FromTime. The DateTimeOffset constructor takes its offset from the
                        // DateTime's Kind, so a UTC Kind gives UTC seconds.
                        requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime.AddMicroseconds(-1)).ToUnixTimeSeconds();
                        requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                        requestParams.StartUsecs = (int)requestParameters.FromTime.AddMicroseconds(-1).Microseconds();
                        requestParams.EndUsecs = (int)requestParameters.ToTime.Microseconds();
                        break;
                    }
                case HistoryAggregationTickBars tickHistoryAggregation:
                    {
                        requestParams.Type = BarType.Tick;
                        // Tick bars use the aggregation's tick count as the bar size, with the
                        // same one-microsecond backward shift of the start as the plain tick case.
                        requestParams.SpecifiedTicks = tickHistoryAggregation.TicksCount;
                        requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime.AddMicroseconds(-1)).ToUnixTimeSeconds();
                        requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                        requestParams.StartUsecs = (int)requestParameters.FromTime.AddMicroseconds(-1).Microseconds();
                        requestParams.EndUsecs = (int)requestParameters.ToTime.Microseconds();
                        break;
                    }
                case HistoryAggregationTime timeHistoryAggregation:
                    {
                        // Time aggregation maps each base period to an engine bar type, using
                        // PeriodMultiplier as the bar size.
                        switch (timeHistoryAggregation.Period.BasePeriod)
                        {
                            case BasePeriod.Tick:
                                {
                                    requestParams.Type = BarType.Tick;
                                    requestParams.SpecifiedTicks = timeHistoryAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime.AddMicroseconds(-1)).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    requestParams.StartUsecs = (int)requestParameters.FromTime.AddMicroseconds(-1).Microseconds();
                                    requestParams.EndUsecs = (int)requestParameters.ToTime.Microseconds();
                                    break;
                                }
                            case BasePeriod.Second:
                                {
                                    requestParams.Type = BarType.Second;
                                    requestParams.SpecifiedSeconds = timeHistoryAggregation.Period.PeriodMultiplier;
                                    // Second, minute and hour bars shift the start back by a whole
                                    // second and send no usecs fields.
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime.AddSeconds(-1)).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Minute:
                                {
                                    requestParams.Type = BarType.Minute;
                                    requestParams.SpecifiedMinutes = timeHistoryAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime.AddSeconds(-1)).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Hour:
                                {
                                    requestParams.Type = BarType.Minute;
                                    // The engine gets hours as minute bars, so a 4-hour period is
                                    // sent as SpecifiedMinutes = 240.
                                    requestParams.SpecifiedMinutes = timeHistoryAggregation.Period.PeriodMultiplier * 60;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime.AddSeconds(-1)).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Day:
                                {
                                    requestParams.Type = BarType.Daily;
                                    // Daily and weekly bars use date strings rather than Unix
                                    // seconds. Because of the one-second shift, a FromTime at
                                    // exactly midnight is formatted as the previous day's date.
                                    requestParams.StartCcyymmdd = requestParameters.FromTime.AddSeconds(-1).ToString(R_DATE_FORMAT);
                                    requestParams.EndCcyymmdd = requestParameters.ToTime.ToString(R_DATE_FORMAT);
                                    break;
                                }
                            case BasePeriod.Week:
                                {
                                    requestParams.Type = BarType.Weekly;
                                    requestParams.StartCcyymmdd = requestParameters.FromTime.AddSeconds(-1).ToString(R_DATE_FORMAT);
                                    requestParams.EndCcyymmdd = requestParameters.ToTime.ToString(R_DATE_FORMAT);
                                    break;
                                }
                            default:
                                // Any other base period (for example month or year) makes the
                                // whole request unbuildable.
                                return null;
                        }
                        break;
                    }
                // Statistics aggregation uses the same type mapping as time aggregation, but with
                // no backward shift of FromTime and no usecs fields, even for ticks.
                case HistoryAggregationTimeStatistics timeStatisticsAggregation:
                    {
                        switch (timeStatisticsAggregation.Period.BasePeriod)
                        {
                            case BasePeriod.Tick:
                                {
                                    requestParams.Type = BarType.Tick;
                                    requestParams.SpecifiedTicks = timeStatisticsAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Second:
                                {
                                    requestParams.Type = BarType.Second;
                                    requestParams.SpecifiedSeconds = timeStatisticsAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Minute:
                                {
                                    requestParams.Type = BarType.Minute;
                                    requestParams.SpecifiedMinutes = timeStatisticsAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Hour:
                                {
                                    requestParams.Type = BarType.Minute;
                                    requestParams.SpecifiedMinutes = timeStatisticsAggregation.Period.PeriodMultiplier * 60;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Day:
                                {
                                    requestParams.Type = BarType.Daily;
                                    requestParams.StartCcyymmdd = requestParameters.FromTime.ToString(R_DATE_FORMAT);
                                    requestParams.EndCcyymmdd = requestParameters.ToTime.ToString(R_DATE_FORMAT);
                                    break;
                                }
                            case BasePeriod.Week:
                                {
                                    requestParams.Type = BarType.Weekly;
                                    requestParams.StartCcyymmdd = requestParameters.FromTime.ToString(R_DATE_FORMAT);
                                    requestParams.EndCcyymmdd = requestParameters.ToTime.ToString(R_DATE_FORMAT);
                                    break;
                                }
                            default:
                                return null;
                        }
                        break;
                    }
                case HistoryAggregationVolumeProfile volumeProfileAggregation:
                    {
                        // Profile is set here, so only volume-profile requests come out of this
                        // method with price-level data turned on.
                        requestParams.Profile = true;
                        // The copy carries only the symbol, the window and the token. Only its
                        // FromTime and ToTime are read below, so the unshifted original times are
                        // what get sent.
                        var profileHistoryRequestParameters = new HistoryRequestParameters
                        {
                            SymbolId = requestParameters.SymbolId,
                            FromTime = requestParameters.FromTime,
                            ToTime = requestParameters.ToTime,
                            CancellationToken = requestParameters.CancellationToken,
                        };
                        switch (volumeProfileAggregation.Period.BasePeriod)
                        {
                            case BasePeriod.Tick:
                                {
                                    requestParams.Type = BarType.Tick;
                                    requestParams.SpecifiedTicks = volumeProfileAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Second:
                                {
                                    requestParams.Type = BarType.Second;
                                    requestParams.SpecifiedSeconds = volumeProfileAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Minute:
                                {
                                    requestParams.Type = BarType.Minute;
                                    requestParams.SpecifiedMinutes = volumeProfileAggregation.Period.PeriodMultiplier;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Hour:
                                {
                                    requestParams.Type = BarType.Minute;
                                    requestParams.SpecifiedMinutes = volumeProfileAggregation.Period.PeriodMultiplier * 60;
                                    requestParams.StartSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.FromTime).ToUnixTimeSeconds();
                                    requestParams.EndSsboe = (int)new DateTimeOffset(profileHistoryRequestParameters.ToTime).ToUnixTimeSeconds();
                                    break;
                                }
                            case BasePeriod.Day:
                                {
                                    requestParams.Type = BarType.Daily;
                                    requestParams.StartCcyymmdd = profileHistoryRequestParameters.FromTime.ToString(R_DATE_FORMAT);
                                    requestParams.EndCcyymmdd = profileHistoryRequestParameters.ToTime.ToString(R_DATE_FORMAT);
                                    break;
                                }
                            case BasePeriod.Week:
                                {
                                    requestParams.Type = BarType.Weekly;
                                    requestParams.StartCcyymmdd = profileHistoryRequestParameters.FromTime.ToString(R_DATE_FORMAT);
                                    requestParams.EndCcyymmdd = profileHistoryRequestParameters.ToTime.ToString(R_DATE_FORMAT);
                                    break;
                                }
                            default:
                                return null;
                        }
                        break;
                    }
                default:
                    return null;
            }

            return requestParams;
        }

        /// <summary>
        /// Maps the engine's buy/sell side string to an aggressor flag. Any other value, including
        /// null or empty, gives Undefined.
        /// </summary>
        private static AggressorFlag GetAggressotFlag(string aggressorSide)
        {
            return aggressorSide == Constants.BUY_SELL_TYPE_BUY
                ? AggressorFlag.Buy
                : aggressorSide == Constants.BUY_SELL_TYPE_SELL
                    ? AggressorFlag.Sell
                    : AggressorFlag.Undefined;
        }

        /// <summary>
        /// Tells the platform that volume analysis is provided by this vendor and that unfinished
        /// bars are built too. One-minute data is downloaded in steps of 10000 minutes, which is
        /// about 6 days 22 hours 40 minutes per request.
        /// </summary>
        public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
        {
            return new()
            {
                VolumeAnalysisAvailability = VolumeAnalysisAvailability.Custom,
                BuildUncompletedBars = true,
                DownloadingStepByPeriod = new Dictionary<Period, TimeSpan>()
                {
                    [Period.MIN1] = TimeSpan.FromMinutes(10000),
                }
            };
        }

        /// <summary>
        /// Runs one blocking replay request for the period's bars, then maps them to volume
        /// analysis items. Every failure path returns an error response rather than throwing:
        /// unknown symbol, unbuildable parameters, a send exception, cancellation, timeout or a
        /// failed response.
        /// </summary>
        public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        {
            if (!rSymbolsCache.TryGetValue(requestParameters.SymbolId, out var rsymbol))
                return VendorVolumeAnalysisByPeriodResponse.CreateError("Unknown symbol");
            // A HistoryRequestParameters is built so the same request builder used for history can
            // be reused here.
            var rParams = new HistoryRequestParameters
            {
                SymbolId = requestParameters.SymbolId,
                FromTime = requestParameters.FromTime,
                ToTime = requestParameters.ToTime,
                CancellationToken = requestParameters.CancellationToken
            };

            var utcServerNow = Core.Instance.TimeUtils.DateTimeUtcNow;

            // Requests reaching into the future are cut at the server's current UTC time.
            if (rParams.ToTime > utcServerNow)
                rParams.ToTime = utcServerNow;

            // Tick periods go through the tick-bar branch and all other periods through the time
            // branch. Both of these shift the start slightly earlier, and the result filter below
            // corrects for that.
            if (requestParameters.Period.BasePeriod == BasePeriod.Tick)
                rParams.Aggregation = new HistoryAggregationTickBars(requestParameters.Period.PeriodMultiplier, HistoryType.Last);
            else
                rParams.Aggregation = new HistoryAggregationTime(requestParameters.Period, HistoryType.Last);

            var requestParams = CreateHistoryBarsRequestParams(rParams, rsymbol);
            if (requestParams == null)
                return VendorVolumeAnalysisByPeriodResponse.CreateError("Create history request fail");

            // Each request gets a fresh id from the shared counter. The response list starts empty
            // so the count logged later is 0 rather than null when no bars arrived.
            var responseWaiter = new ResponseWaiter<List<BarInfo>>(Interlocked.Increment(ref requestId))
            {
                Response = [],
            };
            responcesCache[responseWaiter.RequestId] = responseWaiter;
            // The id is sent as the engine request Context, and it is also the key under which the
            // waiter sits in responcesCache.
            requestParams.Context = responseWaiter.RequestId;

            // This overrides the Profile value from the builder. Price-level data is requested
            // only when the caller asks for price levels.
            requestParams.Profile = requestParameters.CalculatePriceLevels;

            AdditionalLog($"Welteno VA request From: {rParams.FromTime} To: {rParams.ToTime}");
            try
            {
                oEngine.replayBars(requestParams);
            }
            catch (Exception e)
            {
                return VendorVolumeAnalysisByPeriodResponse.CreateError(e.Message);
            }

            // Blocks for up to 60 seconds or until the token is cancelled. A false result means
            // the response did not complete in time.
            var success = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(60), rParams.CancellationToken);
            // The waiter is removed whether the wait succeeded or not, so late replies for this id
            // find no entry.
            responcesCache.TryRemove(responseWaiter.RequestId, out _);
            AdditionalLog(
                $"Welteno VA request finished {(success ? "success" : "fail")} Bars: {responseWaiter.Response?.Count ?? 0} Duration: {responseWaiter.Elapsed.TotalSeconds:N2} sec From: {rParams.FromTime} " +
                $"To: {rParams.ToTime}");
            // Cancellation wins over a successful wait and is reported as "No data" without a deal
            // ticket.
            if (requestParameters.CancellationToken.IsCancellationRequested)
                return VendorVolumeAnalysisByPeriodResponse.CreateError("No data");
            if (!success)
            {
                // Only a timeout shows the user a refusal ticket; a response marked as failed
                // returns the same error silently.
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(loc._(timeoutDealticketText)));
                return VendorVolumeAnalysisByPeriodResponse.CreateError("No data");
            }
            if (responseWaiter.isFailed)
                return VendorVolumeAnalysisByPeriodResponse.CreateError("No data");

            // Bars that open before the requested FromTime are dropped. For example, a 1-minute
            // request from 10:00 is sent with a start of 09:59:59, and a returned bar opening at
            // 09:59 is removed here.
            var result = responseWaiter.Response
                .Select(CreateVolumeAnalysisData)
                .Where(i => i.TimeLeft >= requestParameters.FromTime)
                .ToList();
            return VendorVolumeAnalysisByPeriodResponse.CreateSuccess(result, rParams.Interval);
        }

        /// <summary>
        /// Builds one VolumeAnalysisData from a bar. The bar's open time is its SpecifiedDate when
        /// that parses in R_DATE_FORMAT, as date-based bars carry, and otherwise its StartSsboe
        /// read as UTC seconds.
        /// </summary>
        private VolumeAnalysisData CreateVolumeAnalysisData(BarInfo volumeAnalysisData)
        {

            // An empty or unparseable SpecifiedDate falls back to StartSsboe, so second, minute
            // and tick bars take their time from the Unix seconds.
            if (string.IsNullOrEmpty(volumeAnalysisData.SpecifiedDate) ||
                !DateTime.TryParseExact(volumeAnalysisData.SpecifiedDate, R_DATE_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.None, out var ChartBarOpenTime))
                ChartBarOpenTime = DateTimeOffset.FromUnixTimeSeconds(volumeAnalysisData.StartSsboe).UtcDateTime;

            var result = new VolumeAnalysisData
            {
                TimeLeft = ChartBarOpenTime,

                Total = new VolumeAnalysisItem
                {
                    Volume = volumeAnalysisData.Volume,
                    BuyVolume = volumeAnalysisData.BuyerAsAggressorVolume,
                    SellVolume = volumeAnalysisData.SellerAsAggressorVolume,

                    Trades = volumeAnalysisData.NumTrades,
                    BuyTrades = volumeAnalysisData.ProfileBuyerAsAggressorNumTrades.Sum(),
                    SellTrades = volumeAnalysisData.ProfileSellerAsAggressorNumTrades.Sum()
                }
            };

            // The profile lists are read as parallel arrays indexed together, so each list is
            // expected to have at least ProfilePrices.Count entries.
            if (volumeAnalysisData.ProfilePrices != null)
            {
                for (int i = 0; i < volumeAnalysisData.ProfilePrices.Count; i++)
                {
                    // Each level's Volume and Trades add the no-aggressor, buyer and seller parts.
                    // For example, 2 + 5 + 3 volumes at one price give Volume 10, with BuyVolume 5
                    // and SellVolume 3. The price is converted through decimal before becoming the
                    // double key.
                    result.PriceLevels.Add((double)(decimal)volumeAnalysisData.ProfilePrices[i], new VolumeAnalysisItem
                    {
                        Volume = volumeAnalysisData.ProfileNoAggressorVolumes[i] + volumeAnalysisData.ProfileBuyerAsAggressorVolumes[i] + volumeAnalysisData.ProfileSellerAsAggressorVolumes[i],
                        BuyVolume = volumeAnalysisData.ProfileBuyerAsAggressorVolumes[i],
                        SellVolume = volumeAnalysisData.ProfileSellerAsAggressorVolumes[i],

                        Trades = volumeAnalysisData.ProfileNoAggressorNumTrades[i] + volumeAnalysisData.ProfileBuyerAsAggressorNumTrades[i] + volumeAnalysisData.ProfileSellerAsAggressorNumTrades[i],
                        BuyTrades = volumeAnalysisData.ProfileBuyerAsAggressorNumTrades[i],
                        SellTrades = volumeAnalysisData.ProfileSellerAsAggressorNumTrades[i],
                    });
                }
            }
            return result;
        }

        /// <summary>
        /// Adds one quote type to a symbol's subscription. The engine is only called again when the
        /// merged flags actually change, or when level2 needs a book rebuild or a DBO subscription.
        /// Unknown symbols are ignored.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!rSymbolsCache.TryGetValue(parameters.SymbolId, out var rsymbol))
                return;

            // May replace rsymbol through the ref argument. The returned id is the key for all
            // per-subscription state below, so several platform symbols can share one entry.
            var finalId = GetSymbolIdToSubscribeLevel2(parameters, ref rsymbol);

            // One SubscribtionInfo exists per key, and its Context is taken from the same counter
            // as history requests, so Context values do not collide with request ids.
            if (!currentSubscribtionFlags.TryGetValue(finalId, out var subscribtionInfo))
                currentSubscribtionFlags[finalId] = subscribtionInfo = new SubscribtionInfo()
                {
                    Context = Interlocked.Increment(ref requestId)
                };

            // The earlier flags are kept so the engine calls below happen only when this call
            // changes something.
            var prevFlags = subscribtionInfo.SubscriptionFlags;
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    subscribtionInfo.SubscriptionFlags |= SubscriptionFlags.Best;
                    break;
                case SubscribeQuoteType.Last:
                    subscribtionInfo.SubscriptionFlags |= SubscriptionFlags.Prints;
                    // Last subscriptions also create an in-memory Last storage for the key, once,
                    // with a one-minute span argument.
                    if (!lastStorages.ContainsKey(finalId))
                        lastStorages.TryAdd(finalId, new QuotesInMemoryStorage<Last>(TimeSpan.FromMinutes(1)));
                    break;
                case SubscribeQuoteType.Level2:
                    // level2AliasMap collects every platform symbol id that joined this key's
                    // level2 stream.
                    if (!level2AliasMap.TryGetValue(finalId, out var joinedSymbols))
                        level2AliasMap[finalId] = joinedSymbols = [];

                    // The count before Add is compared after it. An unchanged count means the id
                    // was already present, so repeating a subscription skips the rebuild and DBO
                    // calls.
                    var joinedCount = joinedSymbols.Count;
                    joinedSymbols.Add(parameters.SymbolId);

                    // With aggregated level2, a newly joined symbol triggers a book rebuild on the
                    // existing context, and the Quotes flag joins the main subscription.
                    if (rulesProvider.AggregatedLevel2)
                    {
                        if (joinedSymbols.Count != joinedCount)
                            oEngine.rebuildBook(rsymbol.Exchange, rsymbol.Symbol, subscribtionInfo.Context);
                        subscribtionInfo.SubscriptionFlags |= SubscriptionFlags.Quotes;
                    }
                    else
                    {
                        // Without aggregated level2, the main flags are left unchanged, so the
                        // method returns at the flag check below after these DBO calls.
                        if (joinedSymbols.Count != joinedCount)
                        {
                            // The first symbol to join opens the DBO subscription and asks for its
                            // book, both with a NaN price argument and the shared context.
                            if (joinedCount == 0)
                            {
                                oEngine.subscribeDbo(rsymbol.Exchange, rsymbol.Symbol, double.NaN, subscribtionInfo.Context);
                                oEngine.rebuildDboBook(rsymbol.Exchange, rsymbol.Symbol, double.NaN, subscribtionInfo.Context);
                            }
                            else if (mboRebuildStateBySymbol.TryGetValue(finalId, out var dboRebuildState))
                            {
                                // Later symbols only get a book message if the earlier rebuild has
                                // finished. The new symbol id is recorded as the one to receive
                                // it, and nothing is sent while the rebuild is still running.
                                if (dboRebuildState.DBORebuildCompleted)
                                {
                                    dboRebuildState.RequestDOMMessageForSymbol = parameters.SymbolId;
                                }
                            }
                        }
                    }
                    break;
            }

            // Unchanged flags, for example a second Quote subscribe for the same key, cause no
            // engine traffic.
            if (prevFlags == subscribtionInfo.SubscriptionFlags)
                return;

            var symbolType = GetSymbolType(rsymbol.InstrumentType);
            // Flags are only ever OR-ed in this method, so a change always means new bits were
            // added.
            if (subscribtionInfo.SubscriptionFlags != 0)
            {
                // An existing engine subscription is dropped first and then re-created with the
                // larger set. For example, Best followed by Last leads to an unsubscribe, then a
                // subscribe with Best, Prints and the day-bar flags.
                if (prevFlags != 0)
                    if (symbolType == SymbolType.Option)
                        UnSubscribeForUnderlier(rsymbol);
                    else
                        oEngine.unsubscribe(rsymbol.Exchange, rsymbol.Symbol);
                // The day-bar flags are added to every engine subscription but are not stored in
                // SubscriptionFlags, so they never affect the change check.
                var flags = subscribtionInfo.SubscriptionFlags | daybarFlags;
                if (symbolType == SymbolType.Option)
                    SubscribeForUnderlier(rsymbol, flags, subscribtionInfo);
                else
                    oEngine.subscribe(rsymbol.Exchange, rsymbol.Symbol, flags, subscribtionInfo.Context);
            }
            else
            {
                if (symbolType == SymbolType.Option)
                    UnSubscribeForUnderlier(rsymbol);
                else
                    oEngine.unsubscribe(rsymbol.Exchange, rsymbol.Symbol);
            }
        }

        /// <summary>
        /// Options are subscribed through their underlying and expiration. Only the first option
        /// for a key sends subscribeByUnderlying, with that option's flags and context. Later
        /// options join the set and take over the stored context, so every option under one key
        /// shares one context.
        /// </summary>
        public void SubscribeForUnderlier(RefDataInfo info, SubscriptionFlags flags,SubscribtionInfo subscribtionInfo)
        {
            var underlyingId = GenerateOptionsUnderlyingId(info.Underlying, info.Expiration);
            if (!subscribedOptionsByUnderlyings.TryGetValue(underlyingId, out var optionIds))
            {
                // The set is created before the engine call, so later options for this key take
                // the else branch even though the engine subscription uses only the first option's
                // flags.
                subscribedOptionsByUnderlyings[underlyingId] = optionIds = [];
                 oEngine.subscribeByUnderlying(info.Underlying,info.Exchange,info.Expiration,flags, subscribtionInfo.Context);
                 subscribedContextsByUnderlyings.TryAdd(underlyingId, subscribtionInfo.Context);
            }
            else
            {
                // The caller's SubscribtionInfo is changed in place here, so its own Context is
                // replaced by the one the underlying subscription was opened with.
                if (subscribedContextsByUnderlyings.TryGetValue(underlyingId, out var context))
                    subscribtionInfo.Context = context;
            }

            // Options are tracked by their symbol name under the underlying key, whichever branch
            // ran.
            optionIds.Add(info.Symbol);
        }
    }
}
