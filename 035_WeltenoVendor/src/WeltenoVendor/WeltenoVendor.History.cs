/*
 * Serves historical market data for the platform from the replay-bar API and fills platform symbol
 * records from API reference data. LoadHistory looks the symbol up in rSymbolsCache and hands the
 * request to a loader chosen by the aggregation type. The tick and tick-bar loaders page through
 * oEngine.replayBars. Each page is registered in responcesCache under a fresh requestId, and the
 * loader blocks on its ResponseWaiter until the response arrives or a timeout passes. LoadTicks
 * also merges trades for the current session and quotes already held in lastStorages. It keeps
 * every timestamp strictly increasing, so trades that share an instant stay distinct and in order.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;

using com.prideren.rapi;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;

namespace WeltenoVendor
{
	
	public sealed partial class WeltenoVendor : Vendor
	{
		
		/// <summary>
		/// Copies API reference data onto a platform symbol record. Futures and options also get an
		/// expiration built from two API fields: the calendar date comes from Expiration, parsed
		/// with R_DATE_FORMAT. Only the time-of-day part of ExpirationTime, read as Unix
		/// milliseconds, is added to that date. For example, an ExpirationTime of 3600000 adds
		/// 01:00. A field that does not parse is skipped, and ExpirationDate is then left unset.
		/// </summary>
		private static void FillSymbolInfo(TradingPlatform.BusinessLayer.Integration.MessageSymbolInfo messageSymbol, com.prideren.rapi.RefDataInfo rSymbol)
		{
			messageSymbol.Name = rSymbol.Symbol;
			messageSymbol.Description = rSymbol.Description;
			messageSymbol.ExchangeId = rSymbol.Exchange;
			messageSymbol.SymbolType = WeltenoVendor.GetSymbolType(rSymbol.InstrumentType);
			messageSymbol.HistoryType = TradingPlatform.BusinessLayer.HistoryType.Last;
			// The underlier id is built from the underlying symbol and this symbol's exchange, so
			// the underlier is assumed to trade on the same exchange.
			if (!string.IsNullOrEmpty(rSymbol.Underlying))
			{
				messageSymbol.UnderlierId = WeltenoVendor.GenerateSymbolId(rSymbol.Underlying, rSymbol.Exchange);
			}
			if (messageSymbol.SymbolType == TradingPlatform.BusinessLayer.SymbolType.Futures)
			{
				messageSymbol.Root = rSymbol.ProductCode;
				DateTime expiration;
				if (DateTime.TryParseExact(rSymbol.Expiration, R_DATE_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.None, out expiration))
				{
					long expirationTime;
					if (long.TryParse(rSymbol.ExpirationTime, out expirationTime))
					{
						expiration += DateTimeOffset.FromUnixTimeMilliseconds(expirationTime).DateTime.TimeOfDay;
					}
					// Only the futures expiration is marked as UTC. The options branch below
					// leaves the parsed value's Kind unchanged.
					expiration = DateTime.SpecifyKind(expiration, DateTimeKind.Utc);
					messageSymbol.ExpirationDate = expiration;
				}
				// The checks run in order. A spread instrument type wins over everything else. A
				// non-empty TradingSymbol then marks a commodity contract, and anything else is a
				// simple future.
				if (IsFutureSpread(rSymbol.InstrumentType))
				{
					messageSymbol.FutureContractType = TradingPlatform.BusinessLayer.FutureContractType.Spread;
				}
				else if (!string.IsNullOrEmpty(rSymbol.TradingSymbol))
				{
					messageSymbol.FutureContractType = TradingPlatform.BusinessLayer.FutureContractType.Commodity;
				}
				else
				{
					messageSymbol.FutureContractType = TradingPlatform.BusinessLayer.FutureContractType.Simple;
				}
				messageSymbol.AvailableFutures = TradingPlatform.BusinessLayer.AvailableDerivatives.Standard;
				messageSymbol.AvailableOptions = TradingPlatform.BusinessLayer.AvailableDerivatives.Extended;
			}
			else if (messageSymbol.SymbolType == TradingPlatform.BusinessLayer.SymbolType.Options)
			{
				DateTime expiration;
				long expirationTime;
				if (DateTime.TryParseExact(rSymbol.Expiration, R_DATE_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.None, out expiration))
				{
					if (long.TryParse(rSymbol.ExpirationTime, out expirationTime))
					{
						expiration += DateTimeOffset.FromUnixTimeMilliseconds(expirationTime).DateTime.TimeOfDay;
					}
					messageSymbol.ExpirationDate = expiration;
				}
				messageSymbol.StrikePrice = rSymbol.StrikePrice;
				// Any PutCallIndicator other than the exact strings "Call" and "Put" leaves
				// OptionType unset. The match is case-sensitive.
				switch (rSymbol.PutCallIndicator)
				{
					case "Call":
					{
						messageSymbol.OptionType = TradingPlatform.BusinessLayer.OptionType.Call;
						break;
					}
						
					case "Put":
					{
						messageSymbol.OptionType = TradingPlatform.BusinessLayer.OptionType.Put;
						break;
					}
						
				}
			}
			else
			{
				// Plain instruments, meaning neither futures nor options, offer extended futures
				// and options lists.
				messageSymbol.AvailableFutures = TradingPlatform.BusinessLayer.AvailableDerivatives.Extended;
				messageSymbol.AvailableOptions = TradingPlatform.BusinessLayer.AvailableDerivatives.Extended;
			}
		}
		
		/// <summary>
		/// Declares what history this vendor can serve. Time bars are built from minute and day
		/// bases, and both time and tick history provide only Last prices.
		/// </summary>
		public override TradingPlatform.BusinessLayer.HistoryMetadata GetHistoryMetadata(System.Threading.CancellationToken cancelationToken)
		{
			TradingPlatform.BusinessLayer.HistoryMetadata metadata = new TradingPlatform.BusinessLayer.HistoryMetadata();
			metadata.AllowedAggregations = new string[]
			{
				"Tick",
				"Tick bars",
				"Time",
				"Time statistics",
				"Volume profile"
			};
			metadata.AllowedBasePeriodsHistoryAggregationTime = new TradingPlatform.BusinessLayer.BasePeriod[]
			{
				TradingPlatform.BusinessLayer.BasePeriod.Minute,
				TradingPlatform.BusinessLayer.BasePeriod.Day
			};
			metadata.AllowedPeriodsHistoryAggregationTime = new TradingPlatform.BusinessLayer.Period[]
			{
				TradingPlatform.BusinessLayer.Period.HOUR1,
				TradingPlatform.BusinessLayer.Period.DAY1
			};
			metadata.AllowedHistoryTypesHistoryAggregationTime = new TradingPlatform.BusinessLayer.HistoryType[]
			{
				TradingPlatform.BusinessLayer.HistoryType.Last
			};
			metadata.AllowedHistoryTypesHistoryAggregationTick = new TradingPlatform.BusinessLayer.HistoryType[]
			{
				TradingPlatform.BusinessLayer.HistoryType.Last
			};
			metadata.AllowedPeriodsHistoryAggregationTimeStatistics = new TradingPlatform.BusinessLayer.Period[]
			{
				TradingPlatform.BusinessLayer.Period.MIN1
			};
			// Tick history is downloaded in one-hour windows. The bar steps are MAX_BARSCOUNT
			// units of their own period, so one window fits one full API page. For example, the
			// minute step covers MAX_BARSCOUNT minutes.
			metadata.DownloadingStep_Tick = TimeSpan.FromHours(1);
			metadata.DownloadingStep_Second = TimeSpan.FromSeconds((double)MAX_BARSCOUNT);
			metadata.DownloadingStep_Minute = TimeSpan.FromMinutes(MAX_BARSCOUNT);
			metadata.DownloadingStep_Day = TimeSpan.FromDays(MAX_BARSCOUNT);
			metadata.BuildUncompletedBars = true;
			return metadata;
		}
		
		/// <summary>
		/// An unknown symbol id returns an empty list. So does an aggregation type not tested
		/// below, so the caller never gets null from this dispatch itself. The loaders it calls can
		/// still return null when a request fails.
		/// </summary>
		public override IList<TradingPlatform.BusinessLayer.IHistoryItem> LoadHistory(TradingPlatform.BusinessLayer.HistoryRequestParameters requestParameters)
		{
			com.prideren.rapi.RefDataInfo rsymbol;
			if (!this.rSymbolsCache.TryGetValue(requestParameters.SymbolId, out rsymbol))
			{
				return new List<TradingPlatform.BusinessLayer.IHistoryItem>();
			}
			var aggregation = requestParameters.Aggregation;
			if (aggregation is TradingPlatform.BusinessLayer.HistoryAggregationTick)
			{
				return this.LoadTicks(requestParameters, rsymbol);
			}
			if (aggregation is TradingPlatform.BusinessLayer.HistoryAggregationTickBars)
			{
				return this.LoadTickBars(requestParameters, rsymbol);
			}
			if (aggregation is TradingPlatform.BusinessLayer.HistoryAggregationTime)
			{
				return this.LoadTimeBars(requestParameters, rsymbol);
			}
			if (aggregation is TradingPlatform.BusinessLayer.HistoryAggregationTimeStatistics)
			{
				return this.LoadTimeStatistics(requestParameters, rsymbol);
			}
			if (aggregation is TradingPlatform.BusinessLayer.HistoryAggregationVolumeProfile)
			{
				return this.LoadVolumeProfile(requestParameters, rsymbol);
			}
			return new List<TradingPlatform.BusinessLayer.IHistoryItem>();
		}
		
		/// <summary>
		/// Builds tick history from three sources in time order. Ticks already cached in
		/// lastStorages are used first, and the request is narrowed to the part the cache lacks.
		/// Replayed API pages cover the older part of the window, and current-session trades cover
		/// the newest part. Returns null if a replay page times out or is reported as failed.
		/// </summary>
		private IList<TradingPlatform.BusinessLayer.IHistoryItem> LoadTicks(TradingPlatform.BusinessLayer.HistoryRequestParameters requestParameters, com.prideren.rapi.RefDataInfo rsymbol)
		{
			List<TradingPlatform.BusinessLayer.IHistoryItem> resultTicks = new List<TradingPlatform.BusinessLayer.IHistoryItem>();
			TradingPlatform.BusinessLayer.Last[] quotes = null;
			Interval<DateTime> newInterval = default;
			if (this.lastStorages.TryGetValue(requestParameters.SymbolId, out var quoteStorage) && quoteStorage.TryGet(requestParameters.Interval, ref quotes, ref newInterval))
			{
				// A default interval from the cache means the whole request is covered, so the
				// cached ticks are returned at once without any API call.
				if (newInterval == TradingPlatform.BusinessLayer.Utils.Interval<DateTime>.Default)
				{
					return quotes.Select(l => new TradingPlatform.BusinessLayer.HistoryItemLast(l)).ToList<TradingPlatform.BusinessLayer.IHistoryItem>();
				}
				// This overwrites the caller's request interval with the uncovered part. Every
				// later use of requestParameters, including the final current-session filter, sees
				// the narrowed window.
				requestParameters.Interval = newInterval;
			}
			else
			{
				quotes = Array.Empty<TradingPlatform.BusinessLayer.Last>();
			}
			var correctedRequest = requestParameters.Copy;
			// Rounds FromTime down to a whole minute for the current-session query only. For
			// example, 10:15:42.3 becomes 10:15:00. Trades before the real FromTime are filtered
			// out again when the results are merged.
			correctedRequest.FromTime = DateTime.SpecifyKind(DateTime.MinValue.AddMinutes(Math.Truncate((correctedRequest.FromTime - DateTime.MinValue).TotalMinutes)), DateTimeKind.Utc);
			IList<TradingPlatform.BusinessLayer.IHistoryItem> currentTicks = new List<TradingPlatform.BusinessLayer.IHistoryItem>();
			// Current-session trades are fetched only when the window ends less than 25 hours
			// before now.
			if ((TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow - correctedRequest.ToTime).TotalHours < 25)
			{
				currentTicks = this.GetCurrentSessionTradesHistory(correctedRequest, rsymbol);
			}
			TradingPlatform.BusinessLayer.HistoryRequestParameters replayRequest = requestParameters.Copy;
			TradingPlatform.BusinessLayer.IHistoryItem firstTick = currentTicks.FirstOrDefault();
			if (firstTick != null)
			{
				// The replay stops 10 ticks (one microsecond) before the first current-session
				// trade, so the two sources do not overlap.
				replayRequest.ToTime = firstTick.TimeLeft.AddTicks(-10);
			}
			TradingPlatform.BusinessLayer.Integration.ResponseWaiter<List<com.prideren.rapi.BarInfo>> responseWaiter;
            do
            {
                var cancelationToken = requestParameters.CancellationToken;
                if (cancelationToken.IsCancellationRequested)
                {
                    break;
                }
                // A window shorter than one microsecond is treated as empty and ends paging.
                if (replayRequest.ToTime.Ticks - replayRequest.FromTime.Ticks < 10)
                {
                    break;
                }
                com.prideren.rapi.ReplayBarParams replayParams = CreateHistoryBarsRequestParams(replayRequest, rsymbol);
                if (replayParams == null)
                {
                    break;
                }
                // Each page gets a unique id from an atomic increment. The id is stored in
                // responcesCache and sent as Context, so the response can be matched to this
                // waiter.
                responseWaiter = new TradingPlatform.BusinessLayer.Integration.ResponseWaiter<List<BarInfo>>(System.Threading.Interlocked.Increment(ref this.requestId))
                {
                    Response = new List<BarInfo>()
                };
                this.responcesCache[responseWaiter.RequestId] = responseWaiter;
                replayParams.Context = responseWaiter.RequestId;
                bool responceResult = false;
                bool noDataFromApi = false;
                this.AdditionalLog($"Welteno ticks request From: {replayRequest.FromTime} To: {replayRequest.ToTime}", "LoadTicks");
                try
                {
                    this.oEngine.replayBars(replayParams);
                    // Waits at most 30 seconds per page. Cancellation also ends the wait.
                    responceResult = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30), requestParameters.CancellationToken);
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log($"Welteno: Loading ticks (history): {responseWaiter.Elapsed}, {responceResult}, {responseWaiter.Response.Count} ticks, {replayRequest.FromTime.ToString(LOGS_TIME_FORMAT)}-{replayRequest.ToTime.ToString(LOGS_TIME_FORMAT)}", TradingPlatform.BusinessLayer.LoggingLevel.Debug);
                }
                catch (Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                    // An exception whose message is exactly "no data" ends paging and keeps the
                    // ticks gathered so far. Any other exception leaves responceResult false, so
                    // the method returns null below.
                    if (ex.Message == "no data")
                    {
                        noDataFromApi = true;
                    }
                }
                // The waiter is removed whether the wait succeeded, timed out or threw, so
                // responcesCache does not grow with finished requests.
                this.responcesCache.TryRemove(responseWaiter.RequestId, out _);
                this.AdditionalLog($"Welteno ticks request finished {(responceResult ? "success" : "fail")} Bars: {responseWaiter.Response?.Count ?? 0} Duration: {responseWaiter.Elapsed.TotalSeconds:N2} sec From: {replayRequest.FromTime} To: {replayRequest.ToTime}", "LoadTicks");
                if (noDataFromApi)
                {
                    break;
                }
                if (!responceResult || responseWaiter.isFailed)
                {
                    return null;
                }
                if (responseWaiter.Response == null || responseWaiter.Response.Count == 0)
                {
                    break;
                }
                // lastTick tracks the newest timestamp kept so far. lastRawTick and groupStart
                // track the run of trades that share one timestamp from the API, before any
                // shifting.
                long lastTick = replayRequest.FromTime.Ticks;
                long lastRawTick = 0;
                int groupStart = 0;
                List<TradingPlatform.BusinessLayer.IHistoryItem> bars = new List<TradingPlatform.BusinessLayer.IHistoryItem>();
                foreach (com.prideren.rapi.BarInfo bar in responseWaiter.Response)
                {
                    cancelationToken = requestParameters.CancellationToken;
                    if (cancelationToken.IsCancellationRequested)
                    {
                        break;
                    }
                    TradingPlatform.BusinessLayer.HistoryItemLast historyLast = new TradingPlatform.BusinessLayer.HistoryItemLast();
                    // The timestamp is built from whole Unix seconds plus a microsecond offset,
                    // both taken from the bar's start.
                    historyLast.TicksLeft = DateTimeOffset.FromUnixTimeSeconds(bar.StartSsboe).UtcDateTime.AddMicroseconds(bar.StartUsecs).Ticks;
                    historyLast.Price = (double)(decimal)bar.OpenPrice;
                    historyLast.Volume = (double)bar.Volume;
                    // The aggressor side is whichever side has more aggressor volume. Equal
                    // volumes give Unknown.
                    historyLast.AggressorFlag = (bar.BuyerAsAggressorVolume > bar.SellerAsAggressorVolume ? TradingPlatform.BusinessLayer.AggressorFlag.Buy : bar.BuyerAsAggressorVolume < bar.SellerAsAggressorVolume ? TradingPlatform.BusinessLayer.AggressorFlag.Sell : TradingPlatform.BusinessLayer.AggressorFlag.Unknown);
                    // Trades outside the inclusive replay window are dropped and do not affect the
                    // grouping state.
                    if (historyLast.TicksLeft >= replayRequest.FromTime.Ticks && historyLast.TicksLeft <= replayRequest.ToTime.Ticks)
                    {
                        if (historyLast.TicksLeft != lastRawTick)
                        {
                            groupStart = bars.Count;
                            lastRawTick = historyLast.TicksLeft;
                        }
                        // A trade that is not later than the previous one is moved to one tick
                        // after it. For example, three trades at T after an earlier trade become
                        // T, T+1 and T+2.
                        if (lastTick >= historyLast.TicksLeft)
                        {
                            historyLast.TicksLeft = lastTick + 1;
                        }
                        lastTick = historyLast.TicksLeft;
                        bars.Add(historyLast);
                    }
                }
                if (!bars.Any())
                {
                    break;
                }
                // The next page starts 10 ticks after the last kept item. On a full page the
                // trailing trades sharing the last original timestamp are dropped and the next
                // page starts at that timestamp instead. If that start equals the
                // current FromTime, no progress was made and the loop stops, so the same page is
                // never requested forever.
                var next = bars.Last().TimeLeft.AddTicks(10);
                if (responseWaiter.Response.Count >= MAX_BARSCOUNT && groupStart > 0)
                {
                    bars.RemoveRange(groupStart, bars.Count - groupStart);
                    next = new DateTime(lastRawTick, DateTimeKind.Utc);
                }
                if (next == replayRequest.FromTime)
                {
                    break;
                }
                resultTicks.AddRange(bars);
                replayRequest.FromTime = next;
            }
			while (responseWaiter.Response.Count >= MAX_BARSCOUNT) ;
			// Current-session trades are filtered to the half-open window [FromTime, ToTime) of
			// the request, which may have been narrowed, and appended after the replayed ticks.
			resultTicks.AddRange(currentTicks.Where(k => k.TicksLeft >= requestParameters.FromTime.Ticks && k.TicksLeft < requestParameters.ToTime.Ticks).ToList());
			var prevTick = resultTicks.LastOrDefault();
			// Cached ticks are appended last. Each one is pushed to one tick after the previous
			// item if needed, so the list stays strictly increasing across the joined sources.
			foreach (var tick in quotes)
			{
				var historyLast = new TradingPlatform.BusinessLayer.HistoryItemLast(tick);
				if (prevTick != null && prevTick.TicksLeft >= historyLast.TicksLeft)
				{
					historyLast.TicksLeft = prevTick.TicksLeft + 1;
				}
				prevTick = historyLast;
				resultTicks.Add(historyLast);
			}
			return resultTicks;
		}
		
		/// <summary>
		/// Loads tick bars by paging replayBars with a 180-second wait per page. Bars that do not
		/// lie wholly inside the window are skipped. An empty page, a "no data" error, a null
		/// response or a missing request object ends paging with the bars gathered so far. A
		/// timeout or a failure returns null.
		/// </summary>
		private IList<TradingPlatform.BusinessLayer.IHistoryItem> LoadTickBars(TradingPlatform.BusinessLayer.HistoryRequestParameters requestParameters, com.prideren.rapi.RefDataInfo rsymbol)
		{
			List<TradingPlatform.BusinessLayer.IHistoryItem> historyItems = new List<TradingPlatform.BusinessLayer.IHistoryItem>();
			var replayRequest = requestParameters.Copy;
			TradingPlatform.BusinessLayer.Integration.ResponseWaiter<List<com.prideren.rapi.BarInfo>> responseWaiter;
            do
            {
                var cancelationToken = replayRequest.CancellationToken;
                if (cancelationToken.IsCancellationRequested)
                {
                    break;
                }
                com.prideren.rapi.ReplayBarParams replayParams = CreateHistoryBarsRequestParams(replayRequest, rsymbol);
                if (replayParams == null)
                {
                    return historyItems;
                }
                responseWaiter = new TradingPlatform.BusinessLayer.Integration.ResponseWaiter<List<BarInfo>>(System.Threading.Interlocked.Increment(ref this.requestId))
                {
                    Response = new List<BarInfo>()
                };
                this.responcesCache[responseWaiter.RequestId] = responseWaiter;
                replayParams.Context = responseWaiter.RequestId;
                bool responceResult = false;
                bool noHistoryDataFromApi = false;
                this.AdditionalLog($"Welteno tick bars request From: {requestParameters.FromTime} To: {requestParameters.ToTime}", "LoadTickBars");
                try
                {
                    this.oEngine.replayBars(replayParams);
                    responceResult = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(180), replayRequest.CancellationToken);
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log($"Welteno: Loading bars: {responseWaiter.Elapsed}, {responceResult}, {responseWaiter.Response.Count} bars, Aggregation: {replayRequest.Aggregation}, {replayRequest.FromTime.ToString(LOGS_TIME_FORMAT)}-{replayRequest.ToTime.ToString(LOGS_TIME_FORMAT)}", TradingPlatform.BusinessLayer.LoggingLevel.Debug);
                }
                catch (Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                    if (ex.Message == "no data")
                    {
                        noHistoryDataFromApi = true;
                    }
                }
                this.responcesCache.TryRemove(responseWaiter.RequestId, out _);
                this.AdditionalLog($"Welteno ticks bars request finished {(responceResult ? "success" : "fail")} Bars: {responseWaiter.Response?.Count ?? 0} Duration: {responseWaiter.Elapsed.TotalSeconds:N2} sec From: {requestParameters.FromTime} To: {requestParameters.ToTime}", "LoadTickBars");
                if (noHistoryDataFromApi)
                {
                    return historyItems;
                }
                if (!responceResult || responseWaiter.isFailed)
                {
                    return null;
                }
                if (responseWaiter.Response == null)
                {
                    return historyItems;
                }
                // pageStart marks where this page's bars begin, so later trimming can tell the
                // bars of this page apart from those of earlier pages.
                int pageStart = historyItems.Count;
                foreach (com.prideren.rapi.BarInfo bar in responseWaiter.Response)
                {
                    cancelationToken = replayRequest.CancellationToken;
                    if (cancelationToken.IsCancellationRequested)
                    {
                        break;
                    }
                    var open = DateTimeOffset.FromUnixTimeSeconds(bar.StartSsboe).UtcDateTime.AddMicroseconds(bar.StartUsecs);
                    var close = DateTimeOffset.FromUnixTimeSeconds(bar.EndSsboe).UtcDateTime.AddMicroseconds(bar.EndUsecs);
                    // A bar is kept only if it opens at or after FromTime and ends, less one tick,
                    // at or before ToTime. Partial bars at either edge are skipped.
                    if (open < replayRequest.FromTime || close.AddTicks(-1) > replayRequest.ToTime)
                    {
                        continue;
                    }
                    // Close takes the settlement price when the API supplies one, meaning it is
                    // not NaN, and the close price otherwise.
                    historyItems.Add(new TradingPlatform.BusinessLayer.HistoryItemBar()
                    {
                        TicksLeft = open.Ticks,
                        Open = bar.OpenPrice,
                        Close = double.IsNaN(bar.SettlementPrice) ? bar.ClosePrice : bar.SettlementPrice,
                        High = bar.HighPrice,
                        Low = bar.LowPrice,
                        Volume = (double)bar.Volume,
                        Ticks = bar.NumTrades,
                    });
                }
                if (!historyItems.Any())
                {
                    break;
                }
                // historyItems holds every page gathered so far, so Last() is the newest bar
                // overall and the next page starts just after it. On a full page the trailing
                // bars sharing the last start time are dropped and the next page starts there.
                var next = historyItems.Last().TimeLeft.AddTicks(10);
                long lastLeft = historyItems.Last().TicksLeft;
                // groupStart is the index of the first bar in the trailing run that shares the
                // newest start time. If every bar shares that start time, it is 0.
                int groupStart = historyItems.FindLastIndex(i => i.TicksLeft != lastLeft) + 1;
                // Trimming happens only when the run begins after this page's first bar, so at
                // least one bar from the page survives. For example, if a page adds bars 50–99 and
                // bars 97–99 share a start time, bars 97–99 are dropped and refetched from that
                // start time.
                if (responseWaiter.Response.Count >= MAX_BARSCOUNT && groupStart > pageStart)
                {
                    historyItems.RemoveRange(groupStart, historyItems.Count - groupStart);
                    next = new DateTime(lastLeft, DateTimeKind.Utc);
                }
                if (next == replayRequest.FromTime)
                {
                    break;
                }
                replayRequest.FromTime = next;
            }
			while (responseWaiter.Response.Count >= MAX_BARSCOUNT) ;
			return historyItems;
		}
	}
	
}
