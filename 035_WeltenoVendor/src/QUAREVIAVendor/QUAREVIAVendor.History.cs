/*
 * Loads trade, bid/ask and bar history and the current orders and positions using one request
 * pattern. Each method takes a new id from an interlocked counter, stores a typed ResponseWaiter
 * under that id in requestsCache, sends a ClientMsg and blocks in WaitForResponse with a timeout.
 * The two report handlers look up the waiter by the report's id, append each chunk to its Response
 * and set isFinish and remove the entry once a report is marked complete. The history loaders then
 * read the collected list from its end backward, turning baseTime-relative milliseconds into
 * DateTime ticks and scaled prices into real prices via CorrectPriceScale.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Threading;
using System.Web;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;
using Duende.IdentityModel;
using Duende.IdentityModel.OidcClient;
using Duende.IdentityModel.OidcClient.Results;
using MarketData2;
using Quote = MarketData2.Quote;
using OrderStatus = Order2.OrderStatus;
using Metadata2;
using Historical2;
using Order2;
using TradeRouting2;
using WebAPI2;
using static System.Runtime.CompilerServices.RuntimeHelpers;

namespace QUAREVIAVendor
{
	public sealed partial class QUAREVIAVendor : Vendor
	{
		/// <summary>
		/// Trades come from the server and are merged with ticks cached in lastStorages for the
		/// symbol. When TryGet gives back Interval Default, the cached ticks are returned at once
		/// and no request is sent.
		/// </summary>
		private List<IHistoryItem> LoadLastTicksHistory(HistoryRequestParameters requestParameters, ContractMetadata contractMetadata)
		{
			List<IHistoryItem> items = new List<IHistoryItem>();
			
			if (lastStorages.TryGetValue(requestParameters.SymbolId, out var storage) &&
			    storage.TryGet(requestParameters.Interval, out var copyTicks, out var updatedInterval))
			{
				if (updatedInterval == Interval<DateTime>.Default)
				{
					return copyTicks.Select(l => (IHistoryItem)new HistoryItemLast(l)).ToList();
				}
				// This changes the caller's parameters object, and the request below is built from
				// its FromTime and ToTime.
				requestParameters.Interval = updatedInterval;
			}
			else
			{
				// An empty array makes the merge step at the end a no-op.
				copyTicks = Array.Empty<Last>();
			}

			var quotesWaiter = new ResponseWaiter<List<Quote>>(Interlocked.Increment(ref requestId))
			{
				Response = new List<Quote>()
			};
			// The waiter is registered before the message is sent, so a report that arrives
			// quickly can already find it by id.
			requestsCache[quotesWaiter.RequestId] = quotesWaiter;

			var clientMsg = new ClientMsg();
			// Times are sent as whole milliseconds after baseTime, with the fraction cut off. For
			// example, a FromTime 1.5 seconds after baseTime is sent as 1500.
			clientMsg.TimeAndSalesRequests.Add(new TimeAndSalesRequest
			{
				RequestId = (uint)quotesWaiter.RequestId,
				request_type = 1,
				TimeAndSalesParameters = new TimeAndSalesParameters
				{
					ContractId = contractMetadata.ContractId,
					FromUtcTime = (long)(requestParameters.FromTime - this.baseTime).TotalMilliseconds,
					ToUtcTime = (long)(requestParameters.ToTime - this.baseTime).TotalMilliseconds,
					level = 1,
					IncludeTradeAttributes = true,
					IncludeOffMarketTrades = includeOffMarketTrades
			}
			});
			SendMessage(clientMsg);

			// This waits up to five minutes, or until the token is cancelled.
			bool responseWaitResult = quotesWaiter.WaitForResponse(TimeSpan.FromMinutes(5), requestParameters.CancellationToken);
			if (requestParameters.CancellationToken.IsCancellationRequested)
			{
				// On cancellation a request with request_type 3 is sent under the same RequestId
				// as the pending one, and an empty list is returned.
				var clientMsgCancel = new ClientMsg();
				clientMsgCancel.TimeAndSalesRequests.Add(new TimeAndSalesRequest
				{
					RequestId = (uint)quotesWaiter.RequestId,
					request_type = 3
				});
				SendMessage(clientMsgCancel);
				return items;
			}
			else if (!responseWaitResult)
			{
				// On timeout any quotes already appended by the handler are dropped and an empty
				// list is returned.
				return items;
			}
			
			HistoryItemLast prevHistoryItem = null;
			long lastUtcTicks = -1;
			// Quotes are read from the last index to the first, and items are added in that order.
			// The same-time bump below expects this order to give non-decreasing times.
			for (var i = quotesWaiter.Response.Count - 1; i >= 0; i--)
			{
				if (requestParameters.CancellationToken.IsCancellationRequested)
				{
					return items;
				}

				var quote = quotesWaiter.Response[i];

				// Only trade quotes become items. Other quote types in a level 1 response are
				// skipped.
				if (quote.type != (uint)Quote.Type.TypeTrade)
					continue;

				long utcTicks = 0;
				// A quote without QuoteUtcTime borrows the time of the nearest lower-indexed quote
				// that has one, and lastUtcTicks caches it for following untimed quotes. Example:
				// index 5 has time T5, 4 and 3 have none, 2 has T2. Then 5 gets T5, 4 scans down
				// to 2 and gets T2, and 3 reuses T2. If no such quote exists, the time stays 0.
				if (quote.ShouldSerializeQuoteUtcTime())
				{
					utcTicks = this.baseTime.AddMilliseconds(quote.QuoteUtcTime).Ticks;
					// A timed quote clears the cache, so a later untimed run searches again
					// instead of reusing an older time.
					lastUtcTicks = -1;
				}
				else
				{
					if (lastUtcTicks != -1)
						utcTicks = lastUtcTicks;
					else
					{
						for (var j = i - 1; j >= 0; j--)
						{
							if (requestParameters.CancellationToken.IsCancellationRequested)
							{
								return items;
							}
							if (quotesWaiter.Response[j].ShouldSerializeQuoteUtcTime())
							{
								utcTicks = this.baseTime.AddMilliseconds(quotesWaiter.Response[j].QuoteUtcTime).Ticks;
								lastUtcTicks = utcTicks;
								break;
							}
						}
					}
				}
				var item = new HistoryItemLast
				{
					TicksLeft = utcTicks,
					Price = quote.ScaledPrice * contractMetadata.CorrectPriceScale,
					Volume = quote.Volume.ToDouble(),
					AggressorFlag = GetAggressorFlag((Quote.SalesCondition)quote.sales_condition)
				};
				
				//Fix that if waiter return history with same time ticks
				if (prevHistoryItem != null && prevHistoryItem.TicksLeft >= item.TicksLeft)
				{
					// Equal or earlier times are pushed to one tick (100 ns) past the previous
					// item, so times strictly increase. Trades at 1000, 1000 and 1000 become 1000,
					// 1001 and 1002.
					item.TicksLeft = prevHistoryItem.TicksLeft + 1;
				}
				
				prevHistoryItem = item;
				if (quote.TradeAttributes != null)
				{
					// Buyer and seller ids are shown by their names from contributorMetadataCache,
					// and an id not in the cache is shown as its number.
					item.Buyer = this.contributorMetadataCache.TryGetValue(quote.TradeAttributes.Buyer, out var buyerContributoMetadata) ? buyerContributoMetadata.Name : quote.TradeAttributes.Buyer.ToString();
					item.Seller = this.contributorMetadataCache.TryGetValue(quote.TradeAttributes.Seller, out var sellerContributoMetadata) ? sellerContributoMetadata.Name : quote.TradeAttributes.Seller.ToString();
				}
				items.Add(item);
			}

			if (copyTicks.Any())
			{
				// The cutoff is the last server item's time, taken once before the loop. Cached
				// ticks at or before it are dropped as overlap. With a cutoff of 1001, ticks at
				// 1000 and 1001 are skipped and 1005 is added.
				var lastHistoryItemTicksLeft = items.LastOrDefault()?.TicksLeft;
				foreach (Last tick in copyTicks)
				{
					if (lastHistoryItemTicksLeft.HasValue && lastHistoryItemTicksLeft.Value >= tick.Time.Ticks)
						continue;

					var d = new HistoryItemLast(tick);

					//Fix that if waiter return history with same time ticks
					if (prevHistoryItem != null && prevHistoryItem.TicksLeft >= d.TicksLeft)
					{
						// prevHistoryItem carries over from the server loop, so strictly
						// increasing times hold across the join.
						d.TicksLeft = prevHistoryItem.TicksLeft + 1;
					}

					prevHistoryItem = d;
					items.Add(d);
				}
			}

			return items;
		}

		/// <summary>
		/// This sends a level 3 time-and-sales request and builds bid/ask snapshots from best bid
		/// and best ask quotes. Quotes of other types are ignored. The wait, cancel and timeout
		/// handling is the same as for trades.
		/// </summary>
		private List<IHistoryItem> LoadBidAskHistory(HistoryRequestParameters requestParameters, ContractMetadata contractMetadata)
		{
			var items = new List<IHistoryItem>();
			var bidAskWaiter = new ResponseWaiter<List<Quote>>(Interlocked.Increment(ref requestId))
			{
				Response = new List<Quote>()
			};
			requestsCache[bidAskWaiter.RequestId] = bidAskWaiter;

			var request = new TimeAndSalesRequest
			{
				RequestId = (uint)bidAskWaiter.RequestId,
				request_type = 1,
				TimeAndSalesParameters = new TimeAndSalesParameters
				{
					ContractId = contractMetadata.ContractId,
					FromUtcTime = (long)(requestParameters.FromTime - this.baseTime).TotalMilliseconds,
					ToUtcTime = (long)(requestParameters.ToTime - this.baseTime).TotalMilliseconds,
					level = 3
				}
			};
			var msg = new ClientMsg();
			msg.TimeAndSalesRequests.Add(request);
			SendMessage(msg);
			bool responseWaitResult = bidAskWaiter.WaitForResponse(TimeSpan.FromMinutes(5), requestParameters.CancellationToken);
			if (requestParameters.CancellationToken.IsCancellationRequested)
			{
				var clientMsg = new ClientMsg();
				clientMsg.TimeAndSalesRequests.Add(new TimeAndSalesRequest
				{
					RequestId = (uint)bidAskWaiter.RequestId,
					request_type = 3
				});
				SendMessage(clientMsg);
				return items;
			}
			else if (!responseWaitResult)
			{
				return items;
			}

			HistoryItemTick prevHistoryItem = null;
			for (var i = bidAskWaiter.Response.Count - 1; i >= 0; i--)
			{
				if (requestParameters.CancellationToken.IsCancellationRequested)
				{
					return items;
				}

				var quote = bidAskWaiter.Response[i];
				switch ((Quote.Type)quote.type)
				{
					case Quote.Type.TypeBestbid:
					{
						// Each snapshot clones the previous one, so the side not updated by this
						// quote keeps its last value. The first snapshot has only one side set.
						var currentItem = (HistoryItemTick)prevHistoryItem?.Clone() ?? new HistoryItemTick();
						currentItem.TicksLeft = this.baseTime.AddMilliseconds(quote.QuoteUtcTime).Ticks;
						currentItem.Bid = quote.ScaledPrice * contractMetadata.CorrectPriceScale;
						currentItem.BidSize = quote.Volume.ToDouble();

						//Fix that if waiter return history with same time ticks
						if (prevHistoryItem != null && prevHistoryItem.TicksLeft >= currentItem.TicksLeft)
						{
							currentItem.TicksLeft = prevHistoryItem.TicksLeft + 1;
						}

						prevHistoryItem = currentItem;
						items.Add(currentItem);
						break;
					}
					case Quote.Type.TypeBestask:
					{
						var currentItem = (HistoryItemTick)prevHistoryItem?.Clone() ?? new HistoryItemTick();
						currentItem.TicksLeft = this.baseTime.AddMilliseconds(quote.QuoteUtcTime).Ticks;
						currentItem.Ask = quote.ScaledPrice * contractMetadata.CorrectPriceScale;
						currentItem.AskSize = quote.Volume.ToDouble();

						//Fix that if waiter return history with same time ticks
						if (prevHistoryItem != null && prevHistoryItem.TicksLeft >= currentItem.TicksLeft)
						{
							currentItem.TicksLeft = prevHistoryItem.TicksLeft + 1;
						}
						prevHistoryItem = currentItem;
						items.Add(currentItem);
						break;
					}
				}
			}

			return items;
		}


		/// <summary>
		/// Only time aggregation is handled. Any other aggregation gets an empty list without a
		/// request.
		/// </summary>
		private List<IHistoryItem> LoadBarHistory(HistoryRequestParameters requestParameters,
			ContractMetadata contractMetadata)
		{
			var items = new List<IHistoryItem>();

			if (requestParameters.Aggregation is not HistoryAggregationTime historyAggregationTime)
				return items;

			var period = historyAggregationTime.Period;
			// For day bars whose ToTime is within one hour of now, ToTime is pushed five days
			// later on the caller's object. Example: now 12:00 and ToTime 11:30 gives a request
			// through five days later.
			bool isContinuesContract = period.BasePeriod == BasePeriod.Day && Math.Abs(Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - requestParameters.ToTime.Ticks) <= TimeSpan.TicksPerHour;
			if (isContinuesContract)
				requestParameters.ToTime = requestParameters.ToTime.AddDays(5);

			var barWaiter = new ResponseWaiter<List<TimeBar>>(Interlocked.Increment(ref requestId))
			{
				Response = new List<TimeBar>()
			};

			requestsCache[barWaiter.RequestId] = barWaiter;

			var timeBarParameters = new TimeBarParameters
			{
				FromUtcTime = (long)(requestParameters.FromTime - this.baseTime).TotalMilliseconds,
				ToUtcTime = (long)(requestParameters.ToTime - this.baseTime).TotalMilliseconds,
				ContractId = contractMetadata.ContractId,
				bar_unit = GetPeriod(historyAggregationTime.Period)
			};

			// UnitNumber is set only for multipliers other than 1.
			if (historyAggregationTime.Period.PeriodMultiplier != 1)
				timeBarParameters.UnitNumber = (uint)historyAggregationTime.Period.PeriodMultiplier;

			// Continuation parameters are added only for futures, and only when
			// requestContinueationHistory is on.
			if (requestContinueationHistory && requestParameters.Symbol?.SymbolType == SymbolType.Futures)
				timeBarParameters.ContinuationParameters = new ContinuationParameters { continuation_type = 1 };

			var request = new TimeBarRequest
			{
				RequestId = (uint)barWaiter.RequestId,
				TimeBarParameters = timeBarParameters,
				request_type = 1
			};
			var msg = new ClientMsg();
			msg.TimeBarRequests.Add(request);
			SendMessage(msg);
			// This wait takes no token, so it can last the full 30 seconds, and cancellation is
			// checked only after it returns.
			bool responseWaitResult = barWaiter.WaitForResponse(TimeSpan.FromSeconds(30));
			if (requestParameters.CancellationToken.IsCancellationRequested)
			{
				var clientMsg = new ClientMsg();
				clientMsg.TimeBarRequests.Add(new TimeBarRequest
				{
					RequestId = (uint)barWaiter.RequestId,
					request_type = 3
				});
				SendMessage(clientMsg);
				return items;
			}
			else if (!responseWaitResult)
			{
				return items;
			}

			// Bars are read backward, and a bar whose four prices are all zero is skipped.
			for (var i = barWaiter.Response.Count - 1; i >= 0; i--)
			{
				var bar = barWaiter.Response[i];
				if (bar.ScaledOpenPrice != 0 || bar.ScaledClosePrice != 0 || bar.ScaledHighPrice != 0 || bar.ScaledLowPrice != 0)
				{
					items.Add(new HistoryItemBar
					{
						TicksLeft = this.baseTime.AddMilliseconds(bar.BarUtcTime).Ticks,
						Open = bar.ScaledOpenPrice * contractMetadata.CorrectPriceScale,
						High = bar.ScaledHighPrice * contractMetadata.CorrectPriceScale,
						Low = bar.ScaledLowPrice * contractMetadata.CorrectPriceScale,
						Close = bar.ScaledClosePrice * contractMetadata.CorrectPriceScale,
						Volume = bar.Volume.ToDouble(),
						OpenInterest = bar.OpenInterest.ToDouble()
					});
				}
			}

			// Monthly bar times are moved forward five days and then set to the first of that
			// month at midnight UTC. Jan 28 becomes Feb 2 and then Feb 1, while Jan 3 becomes Jan
			// 8 and then Jan 1.
			if (historyAggregationTime.Period.BasePeriod == BasePeriod.Month)
			{
				foreach (var historyItem in items)
				{
					var newLock = historyItem.TimeLeft.AddDays(5);
					var date = new DateTime(newLock.Year, newLock.Month, 1, 0, 0, 0, DateTimeKind.Utc);
					historyItem.TicksLeft = date.Ticks;
				}
			}

			if (requestParameters.FromTime != default)
			{
				// Bars before FromTime are dropped, including months rounded back before it.
				// ToTime is not applied here, so bars from an extended daily request stay in the
				// list.
				items.RemoveAll(b => b.TicksLeft < requestParameters.FromTime.Ticks);
			}
			return items;
		}

		/// <summary>
		/// Turns the base period into the numeric bar_unit of the request, and any base period not
		/// listed gives 0.
		/// </summary>
		private static uint GetPeriod(Period period)
		{
			return period.BasePeriod switch
			{
				BasePeriod.Minute => 8u,
				BasePeriod.Hour => 7u,
				BasePeriod.Day => 6u,
				BasePeriod.Week => 5u,
				BasePeriod.Month => 4u,
				BasePeriod.Year => 1u,
				_ => 0u
			};
		}
		
		/// <summary>
		/// Accepts a report only if its id maps to a waiter holding a list of quotes, and ignores
		/// all others.
		/// </summary>
		private void ProcessTimeAndSalesReport(TimeAndSalesReport timeAndSalesReport)
		{
			var cacheRequestId = (int)timeAndSalesReport.RequestId;
			if (!this.requestsCache.TryGetValue(cacheRequestId, out var responseWaiterBase) ||
			    responseWaiterBase is not ResponseWaiter<List<Quote>> quotesResponseWaiter)
				return;

			// Quotes are appended before the result code is read, so quotes in a report with an
			// error code are kept too.
			quotesResponseWaiter.Response.AddRange(timeAndSalesReport.Quotes);

			switch ((TimeAndSalesReport.ResultCode)timeAndSalesReport.result_code)
			{
				case TimeAndSalesReport.ResultCode.ResultCodeFailure:
				case TimeAndSalesReport.ResultCode.ResultCodeDisconnected:
				case TimeAndSalesReport.ResultCode.ResultCodeOutsideAllowedRange:
				case TimeAndSalesReport.ResultCode.ResultCodeInvalidConnectionType:
				case TimeAndSalesReport.ResultCode.ResultCodeInvalidSymbology:
				case TimeAndSalesReport.ResultCode.ResultCodeSessionLimitViolation:
				case TimeAndSalesReport.ResultCode.ResultCodeAccessDenied:
					Core.Instance.Loggers.Log($"TimeAndSalesReport error: {timeAndSalesReport.Details.text}", LoggingLevel.Error);
					break;
				case TimeAndSalesReport.ResultCode.ResultCodeDropped:
					Core.Instance.Loggers.Log($"TimeAndSalesReport Dropped", LoggingLevel.Verbose);
					break;
			}

			// A request ends only on a complete report. Until then each chunk builds up in the
			// same list.
			if (timeAndSalesReport.IsReportComplete)
			{
				responseWaiterBase.isFinish = true;
				this.requestsCache.TryRemove((int)timeAndSalesReport.RequestId, out _);
			}
		}

		/// <summary>
		/// Works like the time-and-sales handler, but for bar reports and a list of TimeBar.
		/// </summary>
		private void ProcessTimeBarReport(TimeBarReport timeBarReport)
		{
			var cacheRequestId = (int)timeBarReport.RequestId;
			if (!this.requestsCache.TryGetValue(cacheRequestId, out var responseWaiterBase) ||
			    responseWaiterBase is not ResponseWaiter<List<TimeBar>> barResponseWaiter)
				return;

			barResponseWaiter.Response.AddRange(timeBarReport.TimeBars);

			switch ((BarReportStatusCode)timeBarReport.StatusCode)
			{
				case BarReportStatusCode.BarReportStatusCodeDisconnected:
				case BarReportStatusCode.BarReportStatusCodeFailure:
				case BarReportStatusCode.BarReportStatusCodeNotFound:
				case BarReportStatusCode.BarReportStatusCodeOutsideAllowedRange:
				case BarReportStatusCode.BarReportStatusCodeInvalidParams:
				case BarReportStatusCode.BarReportStatusCodeActiveRequestsLimitViolation:
				case BarReportStatusCode.BarReportStatusCodeSubscriptionLimitViolation:
				case BarReportStatusCode.BarReportStatusCodeRequestRateLimitViolation:
					Core.Instance.Loggers.Log($"TimeBarReport error: {timeBarReport.Details.text}", LoggingLevel.Error);
					break;
				case BarReportStatusCode.BarReportStatusCodeAccessDenied:
					Core.Instance.Loggers.Log($"TimeBarReport error: {timeBarReport.Details.text}", LoggingLevel.Error);
					// On access denied, the error is also shown as a refuse deal ticket, besides
					// being logged.
					this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(timeBarReport.Details.text));
					break;
				case BarReportStatusCode.BarReportStatusCodeDropped:
					Core.Instance.Loggers.Log($"TimeBarReport Dropped", LoggingLevel.Verbose);
					break;
			}

			if (timeBarReport.IsReportComplete)
			{
				responseWaiterBase.isFinish = true;
				this.requestsCache.TryRemove((int)timeBarReport.RequestId, out _);
			}
		}
		
		/// <summary>
		/// Takes the trade side from the sales condition, and any condition other than buy-side or
		/// sell-side aggressor gives NotSet.
		/// </summary>
		private static AggressorFlag GetAggressorFlag(Quote.SalesCondition salesCondition)
		{
			return salesCondition switch
			{
				Quote.SalesCondition.SalesConditionBuySideAggressor => AggressorFlag.Buy,
				Quote.SalesCondition.SalesConditionSellSideAggressor => AggressorFlag.Sell,
				_ => AggressorFlag.NotSet,
			};
		}
		
		/// <summary>
		/// Subscribes to active orders and waits up to two minutes. The waiter is removed whether
		/// or not a response came. Each collected OrderStatus goes to ProcessOrderStatus with
		/// false, and the result comes from the base class. On timeout the base result is returned
		/// without this step.
		/// </summary>
		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			var subscribeOrdersWaiter = new ResponseWaiter<List<OrderStatus>>(Interlocked.Increment(ref requestId))
			{
				Response = new List<OrderStatus>()
			};
			requestsCache[subscribeOrdersWaiter.RequestId] = subscribeOrdersWaiter;

			var clientMsgs = new ClientMsg();
			clientMsgs.TradeSubscriptions.Add(new TradeSubscription
			{
				Id = (uint)subscribeOrdersWaiter.RequestId,
				publication_type = 4,
				Subscribe = true,
				MatchIntradayFirst = false,
				SubscriptionScopes = new[] {1u} //TRADE_ROUTING_SUBSCRIPTION_SCOPE_ACTIVE_ORDERS
			});
			SendMessage(clientMsgs);
			var orderStatusResult = subscribeOrdersWaiter.WaitForResponse(TimeSpan.FromMinutes(2), token);
			requestsCache.TryRemove(subscribeOrdersWaiter.RequestId, out _);
			if (!orderStatusResult)
			{
				return base.GetPendingOrders(token);
			}

			foreach (var item in subscribeOrdersWaiter.Response)
			{
				ProcessOrderStatus(item, false);
			}

			return base.GetPendingOrders(token);
		}

		/// <summary>
		/// Uses the same subscribe-and-wait steps for positions, sending each collected
		/// PositionStatus to ProcessPositionStatus before the base class result is returned.
		/// </summary>
		public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
		{
			var subscribePositionsWaiter = new ResponseWaiter<List<PositionStatus>>(Interlocked.Increment(ref requestId))
			{
				Response = new List<PositionStatus>()
			};
			requestsCache[subscribePositionsWaiter.RequestId] = subscribePositionsWaiter;

			var clientMsgs = new ClientMsg();
			clientMsgs.TradeSubscriptions.Add(new TradeSubscription
			{
				Id = (uint)subscribePositionsWaiter.RequestId,
				publication_type = 4,
				Subscribe = true,
				MatchIntradayFirst = false,
				SubscriptionScopes = new[] {2u} //TRADE_ROUTING_SUBSCRIPTION_SCOPE_POSITIONS
			});
			SendMessage(clientMsgs);
			var responseResult = subscribePositionsWaiter.WaitForResponse(TimeSpan.FromMinutes(2), token);
			requestsCache.TryRemove(subscribePositionsWaiter.RequestId, out _);
			if (!responseResult)
			{
				return base.GetPositions(token);
			}

			foreach (var item in subscribePositionsWaiter.Response)
			{
				ProcessPositionStatus(item);
			}

			return base.GetPositions(token);
		}
	}
}
