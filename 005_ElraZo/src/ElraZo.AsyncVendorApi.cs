/*
 * Implements the ElraZo vendor's overrides for the trading platform: connection settings, history
 * bars, level 2 snapshots, portfolios, symbols, holidays, account records, subscriptions, orders
 * and external report rows. Each method calls BrokerApi or DataFeedApi, waits for the response and
 * maps the returned models onto platform messages, records or report rows. A missing response
 * usually becomes null or an empty result, so the platform gets no data rather than an exception.
 * Subscriptions only add or remove a symbol's entry in a per-symbol collection, and other code
 * fills and reads those collections. _PortfolioIdToTypeMap is filled while portfolios are read,
 * and each account's classification is stored under its account number.
 */
#nullable enable

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using ElraZo.RestApi;
using ElraZo.RestApi.Models.Account.History;
using ElraZo.RestApi.Models.Account.Orders;
using ElraZo.RestApi.Models.Fundamentals;
using ElraZo.RestApi.Models.MarketData;
using ElraZo.RestApi.Models.MarketData.Calendar;
using ElraZo.RestApi.Models.MarketData.History;
using ElraZo.RestApi.Models.MarketData.Quotes;
using ElraZo.RestApi.Models.MarketData.Timesales;
using ElraZo.RestApi.WebSocket;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Forecast;
using TradingPlatform.BusinessLayer.Histogram;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.OrderHandlingTypes;
using TradingPlatform.BusinessLayer.Products;
using GainLossClosedPosition = ElraZo.RestApi.Models.Account.GainLoss.ClosedPosition; 
using GainLossResponse = ElraZo.RestApi.Models.Account.GainLoss.Response;
using HistoryEvent = ElraZo.RestApi.Models.Account.History.Event;
using HistoryResponse = ElraZo.RestApi.Models.Account.History.Response; 
using StreamSession = ElraZo.RestApi.Models.MarketData.Streaming.StreamSession;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Net.WebSockets;

namespace ElraZo
{
	public sealed partial class ElraZo : Vendor
	{
#region Connections Settings and Description

		/// <summary>
		/// Returns exactly one connection entry. It allows connecting without a user and password,
		/// starts disconnected, and carries two help links.
		/// </summary>
		public override IList<ConnectionInfo> GetConnectionsInfo()
		{
			return new List<ConnectionInfo>
			{
				CreateDefaultConnectionInfo(
					vendorAssembly: GetType().Assembly,
					userText: Language.T_USER_TEXT,
					passwordText: Language.T_PASSWORD_TEXT,
					embeddedPasswordText: Language.T_EMBEDDED_PASSWORD_TEXT,
					connectionText: Language.T_FIRST_CONNECTION_USER_TEXT,
					connectWithoutUserAndPassword: true,
					defaultConnectionState: ConnectionState.Disconnected,
					settings: null,
					additionalConnectionInfo: new List<ConnectionInfoLink>
					{
						new()
						{
							// The first link points to the free token page and the second to the
							// environment description, both taken from Language constants.
							Text = Language.T_GET_FREE_TOKEN,
							URL = Language.TIRADIER_FREE_TOKEN_LINK
						},
						new()
						{
							Text = Language.T_READ_NORBEFEN_ENV,
							URL = Language.TIRADIER_ENV_LINK
						}
					})
			};
		}

		/// <summary>
		/// Builds two setting groups. The general group has a demo/real connection radio, which
		/// defaults to demo, and an API key password field. The logging group has a simple/detail
		/// mode radio, which defaults to simple.
		/// </summary>
		protected override IList<SettingItem> GetSettingsItems()
		{
			var settingsItems = new List<SettingItem>
			{
				new SettingItemGroup(Language.T_GENERAL,
				[
					// Radio
					new SettingItemRadioLocalized(
						name: CONNECTION,
						value: new SelectItem(
							name: CONNECTION_DEMO,
							value: CONNECTION_DEMO),
						items: new List<SelectItem>
						{
							new SelectItem(
								name: CONNECTION_DEMO,
								value: CONNECTION_DEMO),
							new SelectItem(
								name: CONNECTION_REAL,
								value: CONNECTION_REAL),
						}),
				
					(new SettingItemPassword(name: Language.T_API_KEY, 
					                         value: new PasswordHolder(value: Language.T_API_KEY, 
					                                                   isPasswordChanged: true, 
					                                                   defaultValue: Language.T_API_KEY)))
				]),
				
				new SettingItemGroup(name: Language.T_LOGGING,
				                     items:
				                     [
					                     new SettingItemRadioLocalized(
						                     name: Language.T_LOGGING_MODE,
						                     value: new SelectItem(
							                     name: Language.T_SIMPLE_LOGGING_MODE,
							                     value: Language.T_SIMPLE_LOGGING_MODE),
						                     items: 
						                     [
													 new SelectItem(
								                         name: Language.T_SIMPLE_LOGGING_MODE,
								                         value: Language.T_SIMPLE_LOGGING_MODE),
													 new SelectItem(
								                         name: Language.T_DETAIL_LOGGING_MODE,
								                         value: Language.T_DETAIL_LOGGING_MODE)],
						                     orderItem: 0)
								{
									// Text and Description are set on the logging radio item
									// itself, not on its group, so the label and tooltip belong to
									// the mode selector.
									Text = Language.T_MODE,
									Description = Language.T_MODE_DESCRIPTION
								}
				                     ])
			};
			// The list is new on each call, so callers can change it without touching shared
			// state.
			return settingsItems;
		}
		#endregion
		
#region Whole Downloading

		#region GetBars
		
		/// <summary>
		/// Routes a bar request by the interval name that GetHistoryInterval returns. Tick
		/// intervals go straight to GetIntradayBarsAsync. Minute intervals are stitched together
		/// from several intraday requests. Every other interval goes to the daily/weekly endpoint.
		/// The result is sorted ascending by TicksLeft.
		/// </summary>
		protected override async Task<List<HistoryItemBar>?> GetIntervalBarsAsync(
			string symbol,
			HistoryInterval interval,
			long fromTime,
			long toTime,
			CancellationToken cancellationToken)
		{
			// A reversed range returns null before any request is sent.
			if (fromTime > toTime)
			{
				return null;
			}

			// Every later branch checks this string: an exact match for tick and a substring match
			// for minute.
			var historyInterval = GetHistoryInterval(interval);
			// Starts as a completed task, so awaiting it costs nothing when no warning is logged.
			var barDuration = Task.CompletedTask;

			// if bar duration != MASTER LOGIC: second and minute need last incomplete bar, day and week don't take last incomplete bar
			if (interval.PeriodicitySeconds() / interval.Periodicity() != GetIntervalPeriodicity(interval))
			{
				// The warning is only started here. Each branch awaits it before requesting data,
				// so the log write finishes before bars are fetched.
				barDuration = LogAsync(TraceMessageLevel.Error, string.Format(Language.T_BARS_REQUEST_DURATION, symbol,
					historyInterval));
			}

			// Tick intervals skip the minute stitching and the end-time filter below and return
			// the intraday result unchanged.
			if (historyInterval == nameof(TimeSalesInterval.tick))
			{
				await barDuration;
				return await GetIntradayBarsAsync(symbol, interval, fromTime, toTime, cancellationToken);
			}

			List<HistoryItemBar>? items = [];
			if (historyInterval.Contains(nameof(TimeSalesInterval.minute)))
			{
				await barDuration;
				// The first fetch starts at the date GetAvailableDatesForMinute derives from
				// toTime. If it returns null or nothing, the whole request returns null and no
				// per-day fetches are made.
				items = await GetIntradayBarsAsync(symbol, interval, GetAvailableDatesForMinute(toTime), toTime, cancellationToken);
				if (items is not {Count: > 0})
				{
					return null;
				}

				var days = items.GroupBy(item => ServerTime.Date.GetStartTimeOfDay(fromTime)).Select(g => g.Key).ToList();

				if (days.Count == 0)
				{
					// This fallback keeps the loop below from being empty, so fromTime itself is
					// always requested at least once.
					days.Add(fromTime);
				}
				
				foreach (var day in days)
				{
					// A null from a per-day fetch counts as no bars, so one failed day does not
					// discard the bars already collected.
					items.AddRange(await GetIntradayBarsAsync(symbol, interval, day, toTime, cancellationToken) ?? []);
				}

				if (items.Count < 1)
				{
					return null;
				}

				// The first fetch and the per-day fetches can cover the same minutes, so
				// duplicates are removed by bar start. The first bar seen for each start is kept.
				items = items.DistinctBy(item => item.TicksLeft).ToList();
				// Keeps a bar only when its end time (start plus one period) lies in (fromTime,
				// toTime]. Example with one-minute bars, fromTime 10:00 and toTime 10:05: the 9:59
				// bar ends at 10:00 and is dropped, the 10:04 bar ends at 10:05 and is kept, and
				// the 10:05 bar ends at 10:06 and is dropped.
				items = items.Where(item => item.TicksLeft + interval.PeriodTicks() > fromTime && item.TicksLeft + interval.PeriodTicks() <= toTime).ToList();
			}
			else
			{
				await barDuration;
				// Day, week and any other non-minute interval names all take this path.
				items = await HandleDayOrWeakBarsAsync(symbol, historyInterval, fromTime, toTime, cancellationToken);
			}
			// The ?. only guards a null list. The day/week helper always returns a list, possibly
			// empty.
			return items?.OrderBy(x => x.TicksLeft).ToList();
		}
		
		/// <summary>
		/// Turns the tick range into date strings, requests OHLCV history for the interval, and
		/// maps each returned day to a bar. The bar starts at the parsed date, and decimal prices
		/// and volume are cast to double.
		/// </summary>
		private async Task<List<HistoryItemBar>?> HandleDayOrWeakBarsAsync(string symbol, string historyInterval, long fromTime, long toTime, CancellationToken cancellationToken)
		{
			var fTime = ServerTime.Date.DateTime.AddTicks(fromTime).ToString(Language.T_DATE_FORMAT);
			// The upper bound is shifted by one tick before it is formatted, so the end is derived
			// from toTime + 1 and not from toTime.
			var tTime = ServerTime.Date.DateTime.AddTicks(toTime + 1).ToString(Language.T_DATE_FORMAT);

			var getHistoryTask = DataFeedApi.GetHistoryOHLCVAsync(symbol, historyInterval, fTime, tTime, cancellationToken);
			var response = await getHistoryTask;
			// A null response, or null Series, gives an empty list instead of null.
			var items = response?
					.Data
					.Series?
					.Data
					.Select(day => new HistoryItemBar
					{
						TicksLeft = DateTime.ParseExact(day.Date, Language.T_DATE_FORMAT, CultureInfo.InvariantCulture).Ticks,
						Open = (double)day.Open,
						High = (double)day.High,
						Low = (double)day.Low,
						Close = (double)day.Close,
						Volume = (double)day.Volume
					})
					.ToList() ?? [];
			return items;
		}
		
		#endregion

		#region GetLevel2
		
		/// <summary>
		/// Builds one level 2 snapshot from the last quote. It starts empty with depth 0, and a
		/// null quote returns it in that empty state.
		/// </summary>
		protected override async Task<MessageFullQuotes> GetLevel2Async(
			CancellationToken cancellationToken,
			string symbol, 
			int levels)
		{
			var getQuoteTask = DataFeedApi.GetLastQuoteAsync(symbol, cancellationToken);
			
			var quote = await getQuoteTask;
			var messageLevel2 = new MessageFullQuotes
			{
				SymbolName = symbol,
				Entries = [],
				Depth = 0,
				IsSnapshot = true
			};

			if (quote is null)
			{
				return messageLevel2;
			}

			// The log call is not awaited, so a slow log write cannot delay the snapshot.
			_ = LogAsync(TraceMessageLevel.Verbose, string.Format(Language.T_GET_QUOTE, symbol, quote));
			GetLevel2Entries(messageLevel2, quote, levels);
			
			return messageLevel2;
		}

		/// <summary>
		/// Adds at most two entries, one ask and one bid. Each side is added only when both its
		/// size and its price are present. The levels argument is not read here.
		/// </summary>
		private void GetLevel2Entries(MessageFullQuotes messageLevel2, Quote quote, int? levels)
		{
			// The snapshot time always comes from the bid timestamp, read as Unix milliseconds,
			// even when only the ask side is present.
			messageLevel2.UtcTime = DateTimeOffset.FromUnixTimeMilliseconds(quote.BidDate).UtcDateTime;
			if (quote.AskSize.HasValue && quote.Ask.HasValue)
			{
				messageLevel2.Entries.Add(new MessageFullQuote()
				{
					Side = QuoteSide.Ask,
					Size = (double)quote.AskSize.Value,
					Price = (double)quote.Ask.Value,
					DateTime = GetDateTimeFromUnix(quote.AskDate)
				});
			}
			if (quote.BidSize.HasValue && quote.Bid.HasValue)
			{
				messageLevel2.Entries.Add(new MessageFullQuote()
				{
					Side = QuoteSide.Bid,
					Size = (double)quote.BidSize.Value,
					Price = (double)quote.Bid.Value,
					DateTime = GetDateTimeFromUnix(quote.BidDate)
				});
			}
			// LastPrice is left unset when the quote has no last trade.
			if (quote.Last.HasValue)
			{
				messageLevel2.LastPrice = (double)quote.Last.Value;
			}
		}

		#endregion
		
		#region GetAllPortfolios

		/// <summary>
		/// Flattens every profile's accounts into portfolios and records each account's
		/// classification in _PortfolioIdToTypeMap as a side effect. Blocking on .Result keeps this
		/// method synchronous, as its override requires.
		/// </summary>
		protected override List<MessagePortfolio> GetPortfolios(CancellationToken token)
		{
			var profile = BrokerApi.GetProfileAsync(token).Result.Profile;
			// A null profile is logged as an empty collection.
			_ = LogAsync(TraceMessageLevel.Verbose, profile ?? []);
			// A null or empty profile returns an empty list, and the map is left unchanged.
			if (profile is not {Count: > 0})
			{
				return [];
			}

			return profile
				.SelectMany(account => 
					account.Accounts
						   .Accounts
						   .Select(accountInfo =>
							{
								// These log and map writes run only when ToList below enumerates
								// the query. They run once per account.
								_ = LogAsync(TraceMessageLevel.Verbose, accountInfo);
								// The indexer overwrites, so an account number listed twice keeps
								// the classification seen last.
								_PortfolioIdToTypeMap[accountInfo.AccountNumber] = accountInfo.Classification;
								var message = new MessagePortfolio
									(accountInfo.AccountNumber, accountInfo.AccountNumber)
								{
									// Any classification that does not match Language.T_STOCKS
									// (case-insensitive) is treated as an option portfolio,
									// including null.
									PortfolioType = Language.T_STOCKS.Equals(accountInfo.Classification, StringComparison.OrdinalIgnoreCase) ? PortfolioUtils.STOCK : PortfolioUtils.OPTION, 
									Broker = GetType().Name,
									DynamicUnreal = false,
									Currency = "USD",
								};
								return message;
							}
						   ))
				.ToList();
		}
		#endregion
		
		#region GetSymbols
		
		/// <summary>
		/// Maps each security to a symbol with the same name and description, its exchange as
		/// ExchangeId, and derivatives marked present. A null securities result returns null.
		/// </summary>
		protected override async Task<List<MessageSymbolInfo>?> GetSymbolsAsync(
			CancellationToken cancellationToken)
		{
			var getSecuritiesTask = GetSecuritiesAsync(cancellationToken);
			
			var securities = await getSecuritiesTask;
			_ = LogAsync(TraceMessageLevel.Debug, Language.T_SYMBOLS);
			// The security type goes through ToSymbolType, so unknown or missing types become
			// stocks.
			return securities?.Select(symbol => new MessageSymbolInfo(symbol.Symbol)
			{
				Name = symbol.Symbol,
				Description = symbol.Description,
				ExchangeId = symbol.Exchange,
				SymbolType = ToSymbolType(symbol.Type),
				AvailableOptions = AvailableDerivatives.Present,
				HistoryType = HistoryType.Last
			}).ToList();
		}
		
		#endregion
		
		#region GetCalendar

		/// <summary>
		/// Requests the current and the next month's calendars at the same time and joins their
		/// holidays, current month first.
		/// </summary>
		protected override async Task<List<HolidayInfo>?> GetHolidaysAsync(CancellationToken cancellationToken)
		{
			var currentMonth = ServerTime.Month;
			await LogAsync(TraceMessageLevel.Debug, Language.T_HOLIDAY);
			
			// Calendar always requests the next month calendar, and reloads itself, so to create the full calendar we need the current month and next one
			if (currentMonth == 12)
			{
				// December must roll over. For month 12 of year Y, the requests are (12, Y) and
				// (1, Y + 1).
				var currentMonthYear = ServerTime.Year;
				var nextMonthYear = ServerTime.Year + 1;
				var nextMonth = 1;
				var currentMonthTask = DataFeedApi.GetMarketCalendarAsync(currentMonth, currentMonthYear, cancellationToken);
				var nextMonthTask = DataFeedApi.GetMarketCalendarAsync(nextMonth, nextMonthYear, cancellationToken);
				var responses = await Task.WhenAll(currentMonthTask, nextMonthTask);
				var currentMonthHolidays = ExtractHolidaysFromResponse(responses[0]);
				var nextMonthHolidays = ExtractHolidaysFromResponse(responses[1]);

				// When the current month yields null, the whole result is null, even if the next
				// month had holidays.
				return currentMonthHolidays?.Concat(nextMonthHolidays ?? []).ToList();
			}
			else
			{
				// For any other month M of year Y, the requests are (M, Y) and (M + 1, Y). Both
				// fall in the same year because M is at most 11 here.
				var currentMonthTask = DataFeedApi.GetMarketCalendarAsync(currentMonth, ServerTime.Year, cancellationToken);
				var nextMonthTask = DataFeedApi.GetMarketCalendarAsync(currentMonth + 1, ServerTime.Year, cancellationToken);
				var responses = await Task.WhenAll(currentMonthTask, nextMonthTask);
				var currentMonthHolidays = ExtractHolidaysFromResponse(responses[0]);
				var nextMonthHolidays = ExtractHolidaysFromResponse(responses[1]);

				return currentMonthHolidays?.Concat(nextMonthHolidays ?? []).ToList();
			}
		}
		/// <summary>
		/// Keeps days whose status is Language.T_CLOSE and whose description is not
		/// Language.T_NORMAL_DAY, and uses the description as the holiday name. A null response
		/// gives null.
		/// </summary>
		private List<HolidayInfo>? ExtractHolidaysFromResponse(Calendar? response)
		{
			return response?
				.Days
				.Day
				.Where(d => d.Status == Language.T_CLOSE)
				.Where(d => d.Description != Language.T_NORMAL_DAY)
				.Select(d => new HolidayInfo()
				{
					Date = DateTime.Parse(d.Date),
					Name = d.Description
				})
				.ToList();
		}
		#endregion
		
		#region GetAccount new
		/// <summary>
		/// Sends account records to _receiver in parent-first order: a USD currency under the
		/// account id, then balance and buying-power records under the currency. It finishes with
		/// AccountExportedAsync.
		/// </summary>
		protected override async Task GetAccountAsync(GetAccountRequest request, CancellationToken cancellationToken)
		{
			await LogAsync(TraceMessageLevel.Debug, Language.T_ACCOUNT);

			var getAccountsTask = BrokerApi.GetBalancesAsync(request.PortfolioId, cancellationToken);
			var account = await getAccountsTask;
			var accountResponse = account?.Balances;
			// A missing balance still signals AccountExportedAsync, so the request ends even when
			// no records were sent.
			if (accountResponse is null)
			{
				await _receiver.AccountExportedAsync(this, false, request);
				return;
			}
			// This id is the parent of every currency record sent below.
			var id = new RecordId(accountResponse.AccountNumber, VendorId);
			
			var marginBalance = accountResponse.MarginAccountSummary;
			if (marginBalance is not null)
			{
				_ = LogAsync(TraceMessageLevel.Verbose, marginBalance);

				var currency = new RecordModel(RecordType.Currency)
				{
					Id = "USD",
					Parent = id,
					Name = "USD",
					Symbol = "$",
					Code = "USD",
				};
				// The currency is sent before its children, so a child's Parent can point to a
				// record already received.
				await _receiver.RecordReadyAsync(currency, this, cancellationToken);

				var balance = new RecordModel(RecordType.Balance)
				{
					Id = marginBalance.ToString(),
					Parent = currency.Id,
					Name = Language.T_VALUE,
					Balance = marginBalance,
				};
				await _receiver.RecordReadyAsync(balance, this, cancellationToken);

				// A missing MarginBalance gives a buying power of 0, not a skipped record.
				var marginBalanceBuyingPower = accountResponse.MarginBalance?.BuyingPower ?? 0;
				var marginBalanceBuyingPowerRecord = new RecordModel(RecordType.BuyingPower)
				{
					Id = marginBalanceBuyingPower.ToString(),
					Parent = currency.Id,
					Name = Language.T_BUYING_POWER,
					BuyingPower = marginBalanceBuyingPower
				};
				await _receiver.RecordReadyAsync(marginBalanceBuyingPowerRecord, this, cancellationToken);
				
				var dayTradeBuyingPower = accountResponse.MarginBalance?.DayTradeBuyingPower ?? 0;
				var dayTradeBuyingPowerRecord = new RecordModel(RecordType.BuyingPower)
				{
					Id = dayTradeBuyingPower.ToString(),
					Parent = currency.Id,
					Name = Language.T_DAY_TRADE_BUYING_POWER,
					BuyingPower = dayTradeBuyingPower
				};
				await _receiver.RecordReadyAsync(dayTradeBuyingPowerRecord, this, cancellationToken);
			}
			
			// The same currency id "USD" is sent again here, so the receiver can get the same
			// currency more than once per call.
			var cashBalance = accountResponse.CashAccountSummary;
			if (cashBalance is not null)
			{
				_ = LogAsync(TraceMessageLevel.Verbose, cashBalance);

				var currency = new RecordModel(RecordType.Currency)
				{
					Id = "USD",
					Parent = id,
					Name = "USD",
					Symbol = "$",
					Code = "USD",
				};
				await _receiver.RecordReadyAsync(currency, this, cancellationToken);

				var balance = new RecordModel(RecordType.Balance)
				{
					Id = cashBalance.ToString(),
					Parent = currency.Id,
					Name = Language.T_VALUE,
					Balance = cashBalance,
				};
				await _receiver.RecordReadyAsync(balance, this, cancellationToken);

				var marginBalanceBuyingPower = accountResponse.MarginBalance?.BuyingPower ?? 0;
				var marginBalanceBuyingPowerRecord = new RecordModel(RecordType.BuyingPower)
				{
					Id = marginBalanceBuyingPower.ToString(),
					Parent = currency.Id,
					Name = Language.T_BUYING_POWER,
					BuyingPower = marginBalanceBuyingPower
				};
				await _receiver.RecordReadyAsync(marginBalanceBuyingPowerRecord, this, cancellationToken);

				var dayTradeBuyingPower = accountResponse.MarginBalance?.DayTradeBuyingPower ?? 0;
				var dayTradeBuyingPowerRecord = new RecordModel(RecordType.BuyingPower)
				{
					Id = dayTradeBuyingPower.ToString(),
					Parent = currency.Id,
					Name = Language.T_DAY_TRADE_BUYING_POWER,
					BuyingPower = dayTradeBuyingPower
				};
				await _receiver.RecordReadyAsync(dayTradeBuyingPowerRecord, this, cancellationToken);
			}
			
			// This record is typed BalanceCalculation.UnrealizedProfitAndLoss, which separates it
			// from the plain value balances above.
			var unRealized = accountResponse.MarginAccountSummary;
			if (unRealized is not null)
			{
				_ = LogAsync(TraceMessageLevel.Verbose, unRealized);

				var currency = new RecordModel(RecordType.Currency)
				{
					Id = "USD",
					Parent = id,
					Name = "USD",
					Symbol = "$",
					Code = "USD",
				};
				await _receiver.RecordReadyAsync(currency, this, cancellationToken);

				var balance = new RecordModel(RecordType.Balance)
				{
					Id = unRealized.ToString(),
					Parent = currency.Id,
					Name = Language.T_UNREALIZED,
					Balance = unRealized,
					BalanceType = BalanceCalculation.UnrealizedProfitAndLoss,
				};
				await _receiver.RecordReadyAsync(balance, this, cancellationToken);
			}

			// Reached after all three blocks, whether or not any of them ran.
			await _receiver.AccountExportedAsync(this, false, request);
		}
		#endregion
		
		#endregion
		
#region Streaming

		#region Fullquotes

		/// <summary>
		/// A subscription only adds the symbol with an empty collection. A repeat subscribe keeps
		/// the existing entry and logs the subscribe-error text instead.
		/// </summary>
		protected override async Task SubscribeLevel2Async(
			string symbol, 
			CancellationToken cancellationToken)
		{
			if (FullQuotesBySymbol.TryAdd(symbol, []))
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_SUBSCRIBE, symbol));
			}
			else
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_SUBSCRIBE_ERROR, symbol));
			}
		}

		/// <summary>
		/// Removing a symbol that was never added changes nothing and logs the unsubscribe-error
		/// text.
		/// </summary>
		protected override async Task UnsubscribeLevel2Async(
			string symbol, 
			CancellationToken cancellationToken)
		{
			if (FullQuotesBySymbol.TryRemove(symbol, out _))
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_UNSUBSCRIBE, symbol));
			}
			else
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_UNSUBSCRIBE_ERROR, symbol));
			}
		}
		
		#endregion
		
		#region Timesales
		
		/// <summary>
		/// Same add-or-log pattern as level 2, but applied to the times-and-sales collection.
		/// </summary>
		protected override async Task SubscribeTicksAsync(
			string symbol,
			CancellationToken cancellationToken)
		{
			if (TimesAndSalesBySymbol.TryAdd(symbol, []))
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_SUBSCRIBE, symbol));
			}
			else
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_SUBSCRIBE_ERROR, symbol));
			}
		}
		
		protected override async Task UnsubscribeTicksAsync(
			string symbol,
			CancellationToken cancellationToken)
		{
			// Only the symbol's entry in TimesAndSalesBySymbol is removed. Other stream
			// collections are left alone.
			if (TimesAndSalesBySymbol.TryRemove(symbol, out _))
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_UNSUBSCRIBE, symbol));
			}
			else
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_UNSUBSCRIBE_ERROR, symbol));
			}
		}
		#endregion
		
		#region Quotes
		
		/// <summary>
		/// Same add-or-log pattern, applied to the quotes collection.
		/// </summary>
		protected override async Task SubscribeQuotesAsync(string symbol, CancellationToken cancellationToken)
		{
			if (QuotesBySymbol.TryAdd(symbol, []))
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_SUBSCRIBE, symbol));
			}
			else
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_SUBSCRIBE_ERROR, symbol));
			}
		}
		
		protected override async Task UnsubscribeQuotesAsync(string symbol, CancellationToken cancellationToken)
		{
			// Unsubscribing quotes leaves any level 2 or tick entry for the same symbol in place.
			if (QuotesBySymbol.TryRemove(symbol, out _))
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_UNSUBSCRIBE, symbol));
			}
			else
			{
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_UNSUBSCRIBE_ERROR, symbol));
			}
		}
		
		#endregion
		
#endregion

#region Orders

		#region GetOpenOrdersAsync

		/// <summary>
		/// Queries each known account one after another and gathers orders that are still working.
		/// An order is kept unless it failed to convert or is refused, cancelled or filled.
		/// </summary>
		protected override async Task<List<MessageOpenOrder>?> GetOpenOrdersAsync(
			CancellationToken cancellationToken)
		{
			var accountIds = GetAccountIds();
			var openOrders = new List<MessageOpenOrder>();
			
			foreach (var accountId in accountIds)
			{
				var getOpenOrdersTask = BrokerApi.GetOrdersAsync(accountId, cancellationToken);
				
				var openOrdersResult = await getOpenOrdersTask;
				await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_OPEN_ORDERS_TO, accountId, openOrdersResult));
				// A null response for an account contributes nothing, and the loop moves on to the
				// next account.
				var openOrdersResponse = openOrdersResult?
					.Select(order => order.ToMessageOpenOrder(accountId))
					.Where(x => x is not null)
					.Where(x => x.Status != OrderStatus.Refused)
					.Where(x => x.Status != OrderStatus.Cancelled)
					.Where(x => x.Status != OrderStatus.Filled)
					.ToList();
				openOrders.AddRange(openOrdersResponse ?? []);
			}

			// When no account has a working order, the result is null rather than an empty list.
			if (!openOrders.Any())
			{
				return null;
			}
			
			return openOrders;
		}
		#endregion

		#region GetOrderHistory
		
		/// <summary>
		/// Unlike GetOpenOrdersAsync, this keeps orders in every status and drops only those that
		/// fail to convert. A null response returns null.
		/// </summary>
		protected override async Task<MessageOrderHistory[]?> GetOrderHistory(
			MessageGetOrderHistory request, 
			CancellationToken cancellationToken)
		{
			var getHistoryTask = BrokerApi.GetOrdersAsync(request.AccountId, cancellationToken);

			var response = await getHistoryTask;
			await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_ORDERS_HISTORY, request.AccountId, response?.Count));
			var orderHistory = response?
				.Select(order => order.ToMessageOpenOrder(request.AccountId))
				.Where(orderResponse => orderResponse is not null)
				.Select(orderResult => new MessageOrderHistory(orderResult))
				.ToArray();
			
			return orderHistory;
		}
		#endregion

		#region PlaceOrder
		
		/// <summary>
		/// Submits the order and reports success only when the response status is exactly "ok". Any
		/// other status, or a null response, gives a rejected result.
		/// </summary>
		protected override async Task<PlaceOrderResult?> PlaceOrderAsync(
			PlaceOrderRequestParameters request, 
			CancellationToken cancellationToken)
		{
			await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_PLACE_ORDER, request.RequestParameters.AccountId));
			var placeOrderTask = BrokerApi!.PlaceOrderAsync(request.RequestParameters.AccountId, request.NewOrderRequest!, cancellationToken);
			
			var result = await placeOrderTask;
			var responses = result?.Result;
			// Only an "ok" status counts as success.
			if (responses?.Status is "ok")
			{
				// The new order's id is not read from the placement response. The account's orders
				// are fetched again, and the largest id among them is written back into the
				// request parameters.
				var getOpenOrders = BrokerApi.GetOrdersAsync(request.RequestParameters.AccountId, cancellationToken);
				var orders = await getOpenOrders;
				request.RequestParameters.OrderId = orders!.Max(o => o.Id).ToString(CultureInfo.InvariantCulture);
				
				return new PlaceOrderResult
				{
					Success = true,
					Message = $"{responses?.Status}{Language.T_ORDER_SUBMITTED}",
					RequestParameters = request.RequestParameters
				};
			}
			return new PlaceOrderResult
			{
				Success = false,
				Message = Language.T_REJECTED,
				RequestParameters = request.RequestParameters
			};
		}

		#endregion

		#region EditOrder

		protected override async Task<PlaceOrderResult?> EditOrderAsync(
			PlaceOrderRequestParameters request, 
			CancellationToken cancellationToken)
		{
			await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_EDIT_ORDER, request.RequestParameters.AccountId));
			// The account id, order id and new order request are cast back out of this array. A
			// null order request ends as null after the cast, because the ! does not check it.
			var params1 = new object?[]
			{
				request.RequestParameters.AccountId, 
				request.RequestParameters.OrderId, 
				request.NewOrderRequest
			};
			var editOrderTask = BrokerApi!.EditOrderAsync(
				(string)params1[0]!, 
				(string)params1[1]!, 
				(NewOrderRequest)params1[2]!, 
				cancellationToken);
			var result = await editOrderTask;
			var parameters = request.RequestParameters;
			// Success depends only on whether the edit call returned a result. The request
			// parameters are returned unchanged.
			return new PlaceOrderResult()
			{
				Success = result is not null,
				Message = result is not null ? Language.T_ORDER_CHANGED : Language.T_PROBLEM_OCCURRED,
				RequestParameters = parameters,
			};
		}

		#endregion

		#region CancelOrder

		/// <summary>
		/// Cancels by order id. When only a transaction id is given, the order is looked up by it
		/// first. The return value is the order id that was used, or null when no id was available.
		/// </summary>
		protected override async Task<string?> CancelOrderAsync(
			CancelOrderRequest request, 
			CancellationToken ct)
		{
			if (string.IsNullOrEmpty(request.OrderId))
			{
				if (!string.IsNullOrEmpty(request.TransactionId))
				{
					var history =
						await BrokerApi!.GetOrderAsync(request.TransactionId, ct);
					// The transaction id becomes the order id. Order is rebuilt from the looked-up
					// order, or set to null when the lookup found none. TransactionId is cleared
					// so later code sees a single id.
					request.OrderId = request.TransactionId;
					request.Order = history?.Order is null ? null : ResponseToOpenOrder(history.Order, request.AccountId!, true);
					request.TransactionId = null;
				}
				else
				{
					await LogAsync(TraceMessageLevel.Error,
						string.Format(Language.T_CANCEL_ORDER_ERROR, request.AccountId, request.OrderId,
							request.TransactionId));
					// With neither id present, nothing is sent to the broker and null is returned
					// after the error log.
					return null;
				}
			}

			await LogAsync(TraceMessageLevel.Debug, string.Format(Language.T_CANCEL_ORDER, request.AccountId, request.OrderId));
			// The removal response is discarded, so the order id is returned whatever the broker
			// answered.
			var _ = await BrokerApi!.RemoveOrderAsync(request.AccountId!, request.OrderId!, ct);

			return request.OrderId;
		}

		#endregion

#endregion
		
#region ExternalData

		/// <summary>
		/// Builds one report row for each history event that has a trade, with cells in a fixed
		/// order: commission, description, price, quantity, symbol, trade type, date. Any change to
		/// the column layout must keep to that order.
		/// </summary>
		protected override async Task<ReportRow[]?> GetHistoryRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var response = await BrokerApi.GetHistoryAsync(request.PortfolioId!, cancellationToken);
			// A null response, null events, or no trade event at all returns null instead of an
			// empty array.
			if (response?.Events?.Any(x => x.Trade is not null) != true)
			{
				return null;
			}

			return response.Events
				.Where(x => x.Trade is not null)
				.Select(source =>
				{
					var row = new ReportRow();
					row.AddCell(source.Trade.Commission, null);
					row.AddCell(source.Trade.Description, null);
					row.AddCell(source.Trade.Price, null);
					row.AddCell(source.Trade.Quantity, null);
					row.AddCell(source.Trade.Symbol, null);
					row.AddCell(source.Trade.TradeType, null);
					row.AddCell(source.Date, null);
					return row;
				})
				.ToArray();
		}

		/// <summary>
		/// The request's From and To are formatted with Language.T_DATE_TO_YYYY_MM_DD before the
		/// closed-position query. Each closed position becomes one row.
		/// </summary>
		protected override async Task<ReportRow[]?> GetClosedPLRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var fromDate = request.From.ToString(Language.T_DATE_TO_YYYY_MM_DD);
			var toDate = request.To.ToString(Language.T_DATE_TO_YYYY_MM_DD);
			var response = await BrokerApi.GetClosedPositionsAsync(request.PortfolioId!, fromDate, toDate, cancellationToken);
			return response?.ClosedPosition?
				.Select(source => ClosedPositionToReportRow(source))
				.ToArray();
		}

		/// <summary>
		/// One row for each snapshot item. A null snapshot gives null.
		/// </summary>
		protected override async Task<ReportRow[]?> GetPriceStatRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetSnapshotAsync(request.SymbolName!, cancellationToken);
			return results?.Items
				.Select(source => PriceStatisticsItemToReportRow(source))
				.ToArray();
		}

		/// <summary>
		/// Same shape as the price statistics rows, but taken from the snapshot returns endpoint.
		/// </summary>
		protected override async Task<ReportRow[]?> GetTrailingReturnRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetSnapshotReturnsAsync(request.SymbolName!, cancellationToken);
			return results?.Items
				.Select(source => TrailingReturnsItemToReportRow(source))
				.ToArray();
		}

#region Fundamentals

		/// <summary>
		/// Results without TableData are skipped. Each remaining result can produce several rows
		/// through ToReportRows.
		/// </summary>
		protected override async Task<ReportRow[]?> GetDividendsRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyCorporateActionInformationAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Where(source => source.TableData is not null)
				.SelectMany(source => source.ToReportRows())
				.ToArray();
		}

		/// <summary>
		/// Same filter and flattening as the dividend rows, but fed from the corporate calendar
		/// endpoint.
		/// </summary>
		protected override async Task<ReportRow[]?> GetCorporateActionInformationRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyCorporateCalendarAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Where(source => source.TableData is not null)
				.SelectMany(source => source.ToReportRows())
				.ToArray();
		}

		protected override async Task<ReportRow[]?> GetCompanyProfileRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyProfileAsync(request.SymbolName!, cancellationToken);

			var reportTables = results?.Results;
			// A null result list returns null. An empty list gives an empty array.
			if (reportTables is null)
			{
				return null;
			}

			// The three queries below are lazy and run only when the Concat chain is turned into
			// an array.
			var financialProfile = reportTables
				.Select(source => source.TableData.CompanyProfile)
				.Where(x => x is not null)
				.Select(x => ToReportRow(x!));

			var classification = reportTables
				.Select(source => source.TableData.AssetClassification)
				.Where(x => x is not null)
				.Select(x => ToReportRow(x!));

			var historicalProfile = reportTables
				.Select(source => source.TableData.HistoricalAssetClassification)
				.Where(x => x is not null)
				.Select(x => ToReportRow(x!));

			// Row order is all company profile rows, then asset classification rows, then
			// historical classification rows.
			return financialProfile.Concat(classification).Concat(historicalProfile).ToArray();
		}

		/// <summary>
		/// Collects rows from several financial tables of one response. Each table that is null is
		/// skipped at every level before its values become rows.
		/// </summary>
		protected override async Task<ReportRow[]?> GetFinancialStatementsRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyFinancialStatementsAsync(request.SymbolName!, cancellationToken);
			var reportTables = results?.Results;
			if (reportTables is null)
			{
				return null;
			}

			var segmentations = reportTables
				.Select(source => source.TableData.Segmentations)
				.Where(x => x is not null)
				.SelectMany(x => x!.Values)
				.Select(x => ToReportRow(x));
			// The balance sheet, cash flow and income statement queries each filter out a null
			// FinancialStatement and then a null statement list, before flattening each entry's
			// Values.
			var balanceSheet = reportTables
				.Select(source => source.TableData.FinancialStatement)
				.Where(x => x is not null)
				.Select(x => x!.BalanceSheet)
				.Where(x => x is not null)
				.SelectMany(x => x!)
				.SelectMany(x => x.Values)
				.Select(x => ToReportRow(x));
			var cashFlowStatement = reportTables
				.Select(source => source.TableData.FinancialStatement)
				.Where(x => x is not null)
				.Select(x => x!.CashFlow)
				.Where(x => x is not null)
				.SelectMany(x => x!)
				.SelectMany(x => x.Values)
				.Select(x => ToReportRow(x));
			var incomeStatement = reportTables
				.Select(source => source.TableData.FinancialStatement)
				.Where(x => x is not null)
				.Select(x => x!.IncomeStatement)
				.Where(x => x is not null)
				.SelectMany(x => x!)
				.SelectMany(x => x.Values)
				.Select(x => ToReportRow(x));
			var historicalReturns = reportTables
				.Select(source => source.TableData.HistoricalReturns)
				.Where(x => x is not null)
				.SelectMany(x => x!.Values)
				.Select(x => ToReportRow(x));
			var registributtonEvolution = reportTables
				.Select(source => source.TableData.RegistributtonEvolution)
				.Where(x => x is not null)
				.SelectMany(x => x!)
				.SelectMany(x => x.Values)
				.Select(x => ToReportRow(x));
			var earningReport = reportTables
				.Select(source => source.TableData.EarningReport)
				.Where(x => x is not null)
				.SelectMany(x => x!)
				.SelectMany(x => x.Values)
				.Select(x => ToReportRow(x));

			// The concatenation order sets the row order: segmentations, balance sheet, cash flow,
			// income statement, historical returns, RegistributtonEvolution, then earning reports.
			var tables = segmentations
				.Concat(balanceSheet)
				.Concat(cashFlowStatement)
				.Concat(incomeStatement)
				.Concat(historicalReturns)
				.Concat(registributtonEvolution)
				.Concat(earningReport);

			return tables.ToArray();
		}


		/// <summary>
		/// This method and the two after it all call the operation ratios endpoint, and each picks
		/// a different table from the response.
		/// </summary>
		protected override async Task<ReportRow[]?> GetInvestorRatioRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyOperationRatiosAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Select(source => source.TableData.OperationRatios)
				.Where(x => x is not null)
				.SelectMany(x => x!.SelectMany(ratios => ratios.Values))
				.Select(x => ToReportRow(x))
				.ToArray();
		}

		/// <summary>
		/// Reads ValuationOperationRatios and flattens each entry's Values, the same way the
		/// operation ratio rows do.
		/// </summary>
		protected override async Task<ReportRow[]?> GetInvestorOperationRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyOperationRatiosAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Select(source => source.TableData.ValuationOperationRatios)
				.Where(x => x is not null)
				.SelectMany(x => x!.SelectMany(ratios => ratios.Values))
				.Select(x => ToReportRow(x))
				.ToArray();
		}

		/// <summary>
		/// Reads RestatedEarningsRatios, a single Values collection per result rather than a list
		/// of them.
		/// </summary>
		protected override async Task<ReportRow[]?> GetInvestorValuationRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyOperationRatiosAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Select(source => source.TableData.RestatedEarningsRatios)
				.Where(x => x is not null)
				.SelectMany(x => x!.Values)
				.Select(x => ToReportRow(x))
				.ToArray();
		}

		/// <summary>
		/// Each non-null ValuationRatios table becomes exactly one row.
		/// </summary>
		protected override async Task<ReportRow[]?> GetCompanyValuationRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyValuationAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Select(source => source.TableData.ValuationRatios)
				.Where(x => x is not null)
				.Select(x => ToReportRow(x!))
				.ToArray();
		}

		/// <summary>
		/// Rows come from the AlphaBetas values of the company risk response.
		/// </summary>
		protected override async Task<ReportRow[]?> GetCompanyRiskRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyRiskAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Select(source => source.TableData.AlphaBetas)
				.Where(x => x is not null)
				.SelectMany(x => x!.Values)
				.Select(x => ToReportRow(x))
				.ToArray();
		}

		/// <summary>
		/// Reads Period as Unix milliseconds and asks for merger and acquisition data for the whole
		/// calendar year of that instant.
		/// </summary>
		protected override async Task<ReportRow[]?> GetRestructuringTransactionsRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			long period;
			var result1 = !long.TryParse(request.Period, out period);
			// A Period that is not a whole number returns null, and no request is sent.
			if (result1)
			{
				return null;
			}

			// FromUnixTimeMilliseconds gives a UTC offset, so the year is the UTC year. An instant
			// in year Y becomes the range Y-01-01 to Y-12-31.
			var date = DateTimeOffset.FromUnixTimeMilliseconds(period);
			var fDate = $"{date.Year}-01-01";
			var tDate = $"{date.Year}-12-31";
			var results = await DataFeedApi.GetCompanyCorporateAccionTableAsync(request.SymbolName!, fDate, tDate, cancellationToken);
			return results?.Results
				.Select(source => source.TableData.MergersAndAcquisitions)
				.Where(x => x is not null)
				.Select(x => ToReportRow(x!))
				.ToArray();
		}

		/// <summary>
		/// Uses the same corporate action endpoint as the dividend rows, but reads only the
		/// StockSplits table.
		/// </summary>
		protected override async Task<ReportRow[]?> GetStockSplitsRowsAsync(ExternalDataRequest request, CancellationToken cancellationToken)
		{
			var results = await DataFeedApi.GetCompanyCorporateActionInformationAsync(request.SymbolName!, cancellationToken);
			return results?.Results
				.Select(source => source.TableData.StockSplits)
				.Where(x => x is not null)
				.SelectMany(x => x!.Values)
				.Select(x => ToReportRow(x))
				.ToArray();
		}
#endregion
#endregion
		
#region Enums

		#region ToSymbolType

		/// <summary>
		/// Maps a security type to a platform symbol type with case-insensitive matches for index
		/// and option. A null, empty or unknown type falls back to stocks.
		/// </summary>
		private static SymbolType ToSymbolType(string? type)
		{
			if (string.IsNullOrEmpty(type))
			{
				return SymbolType.Stocks;
			}

			if (type.Equals(Language.T_INDEX, StringComparison.OrdinalIgnoreCase))
			{
				return SymbolType.Indices;
			}

			if (type.Equals(Language.T_OPTION, StringComparison.OrdinalIgnoreCase))
			{
				return SymbolType.Options;
			}
			return SymbolType.Stocks;
		}
		#endregion

#endregion

	}
}
