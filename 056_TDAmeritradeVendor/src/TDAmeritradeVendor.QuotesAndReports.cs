/*
 * Turns streamed JSON records from subscribed market-data services into platform messages, and
 * builds the account transaction report. Each stream handler looks up the subscription set for its
 * service in _exchangeSymbols, drops records whose key is not in that set, and pushes Quote,
 * DayBar, Last or DOMQuote messages through PushMessage. UpdateQuote and OptionQuote also store
 * the latest Quote per symbol in _symbolProvider, so fields missing from a later record fall back
 * to the stored values. The static helpers map a service name to its price type, quote field
 * string and field-name arrays. The report side declares one report type with Id 0 and fills its
 * rows from the account transactions REST call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TDAmeritradeVendor
{
	public sealed partial class TDAmeritradeVendor : Vendor
	{
		/// <summary>
		/// Converts one streamed record of service r into a Quote and a DayBar. Records are ignored
		/// if the service has no subscription set in _exchangeSymbols or the key is not in that set. Any
		/// exception is logged and the message is dropped, which keeps the stream handler running.
		/// </summary>
		private void UpdateQuote(JToken q, string r)
		{
			try
			{
				if (!_exchangeSymbols.TryGetValue(r, out HashSet<string>? s))
				{
					return;
				}
				string? t = q[Fields.Key()]?.Value<string>();
				if (string.IsNullOrEmpty(t))
				{
					return;
				}
				if (!s.Contains(t))
				{
					return;
				}
				// TryGetValue leaves u null for a symbol seen for the first time, so each missing
				// field below then falls to NaN rather than to an earlier value.
				_symbolProvider.TryGetValue(t, out Quote? u);
				// Each value falls back first to the record's field, then to the cached quote,
				// then to NaN; e.g. a record with only a bid price reuses the cached ask, ask size
				// and bid size.
				double v = q[Fields.AskPrice()]?.Value<double>() ?? u?.Ask ?? double.NaN;
				double w = q[Fields.AskSize()]?.Value<long>() ?? u?.AskSize ?? double.NaN;
				double x = q[Fields.BidPrice()]?.Value<double>() ?? u?.Bid ?? double.NaN;
				double y = q[Fields.BidSize()]?.Value<long>() ?? u?.BidSize ?? double.NaN;
				Quote z = new Quote(t, x, y, v, w, Core.Instance.TimeUtils.DateTimeUtcNow);
				// A Quote whose four values are all NaN is not pushed, but it is still cached
				// below and replaces the earlier entry.
				if (!double.IsNaN(z.Bid) || !double.IsNaN(z.Ask) || !double.IsNaN(z.BidSize) || !double.IsNaN(z.AskSize))
				{
					base.PushMessage(z);
				}
				_symbolProvider[t] = z;
				DayBar aa = new DayBar(t, Core.Instance.TimeUtils.DateTimeUtcNow)
				{
					Open = q[Fields.OpenPrice()]?.Value<double>() ?? double.NaN,
					High = q[Fields.HighPrice()]?.Value<double>() ?? double.NaN,
					Low = q[Fields.LowPrice()]?.Value<double>() ?? double.NaN,
					PreviousClose = q[Fields.ClosePrice()]?.Value<double>() ?? double.NaN,
					OpenInterest = q[Fields.OpenInterest()]?.Value<double>() ?? double.NaN
				};
				// A zero price is treated as not sent: Open, High, Low and PreviousClose of 0.0
				// become NaN, while OpenInterest keeps a zero.
				if (aa.Open == 0.0)
				{
					aa.Open = double.NaN;
				}
				if (aa.High == 0.0)
				{
					aa.High = double.NaN;
				}
				if (aa.Low == 0.0)
				{
					aa.Low = double.NaN;
				}
				if (aa.PreviousClose == 0.0)
				{
					aa.PreviousClose = double.NaN;
				}
				// The bar goes out only if some field is present; with Open 0.0 and no other
				// fields, Open becomes NaN and nothing is pushed. Bars are not cached, unlike
				// quotes.
				if (!double.IsNaN(aa.Open) || !double.IsNaN(aa.High) || !double.IsNaN(aa.Low) || !double.IsNaN(aa.PreviousClose) || !double.IsNaN(aa.OpenInterest))
				{
					base.PushMessage(aa);
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
			}
		}

		/// <summary>
		/// Option-service counterpart of UpdateQuote, reading the names OptionQuoteFields and
		/// OptionChainFields list for the option service: the AskPrice field fills the bid position
		/// and LastPrice the ask position, with OptionBidSize and OptionAskSize as the sizes.
		/// </summary>
		private void OptionQuote(JToken q)
		{
			try
			{
				// Subscriptions are looked up under the option service name here, not under a
				// caller-supplied service.
				if (!_exchangeSymbols.TryGetValue(Fields.OptionService(), out HashSet<string>? s))
				{
					return;
				}
				string? t = q[Fields.Key()]?.Value<string>();
				if (string.IsNullOrEmpty(t))
				{
					return;
				}
				if (!s.Contains(t))
				{
					return;
				}
				_symbolProvider.TryGetValue(t, out Quote? u);
				double v = q[Fields.LastPrice()]?.Value<double>() ?? u?.Ask ?? double.NaN;
				double w = q[Fields.OptionAskSize()]?.Value<long>() ?? u?.AskSize ?? double.NaN;
				double x = q[Fields.AskPrice()]?.Value<double>() ?? u?.Bid ?? double.NaN;
				double y = q[Fields.OptionBidSize()]?.Value<long>() ?? u?.BidSize ?? double.NaN;
				Quote z;
				// Unlike UpdateQuote, the quote is pushed even when all four values are NaN.
				base.PushMessage(z = new Quote(t, x, y, v, w, Core.Instance.TimeUtils.DateTimeUtcNow));
				_symbolProvider[t] = z;
				// High is read from the AskSize field, matching the option entry of
				// OptionChainFields. Zero prices are kept here rather than turned into NaN.
				DayBar aa = new DayBar(t, Core.Instance.TimeUtils.DateTimeUtcNow)
				{
					Open = q[Fields.OptionOpenPrice()]?.Value<double>() ?? double.NaN,
					High = q[Fields.AskSize()]?.Value<double>() ?? double.NaN,
					Low = q[Fields.OptionLowPrice()]?.Value<double>() ?? double.NaN,
					PreviousClose = q[Fields.OptionClosePrice()]?.Value<double>() ?? double.NaN,
					OpenInterest = q[Fields.OptionOpenInterest()]?.Value<double>() ?? double.NaN
				};
				if (!double.IsNaN(aa.Open) || !double.IsNaN(aa.High) || !double.IsNaN(aa.Low) || !double.IsNaN(aa.PreviousClose) || !double.IsNaN(aa.OpenInterest))
				{
					base.PushMessage(aa);
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
			}
		}

		/// <summary>
		/// Pushes a Last only when the AskPrice, LastPrice and BidPrice fields are all present; if
		/// any is missing, the record is dropped without a log. Nothing is cached.
		/// </summary>
		private void UpdateLast(JToken q, string r)
		{
			try
			{
				if (!_exchangeSymbols.TryGetValue(r, out HashSet<string>? s))
				{
					return;
				}
				string? t = q[Fields.Key()]?.Value<string>();
				if (string.IsNullOrEmpty(t))
				{
					return;
				}
				if (!s.Contains(t))
				{
					return;
				}
				if (q[Fields.AskPrice()] == null)
				{
					return;
				}
				if (q[Fields.LastPrice()] == null)
				{
					return;
				}
				if (q[Fields.BidPrice()] == null)
				{
					return;
				}
				// For this record the BidPrice field carries Unix milliseconds, e.g. 1500 is 1.5 s
				// after the epoch, in UTC. The explicit casts throw on non-numeric tokens, and the
				// catch logs them.
				DateTime u = DateTimeOffset.FromUnixTimeMilliseconds((long)q[Fields.BidPrice()]!).UtcDateTime;
				base.PushMessage(new Last(t, (double)q[Fields.AskPrice()]!, (double)q[Fields.LastPrice()]!, u));
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
			}
		}

		/// <summary>
		/// Builds a DOMQuote from a book record where BidPrice holds the time in Unix milliseconds,
		/// the AskPrice array holds the bid levels and the LastPrice array holds the ask levels.
		/// </summary>
		private void UpdateDOM(JToken q, string r)
		{
			try
			{
				// symbol and time are captured by the SelectMany lambdas below, so both must be
				// set before those lambdas run.
				string? symbol = null;
				DateTime time = default(DateTime);
				if (!_exchangeSymbols.TryGetValue(r, out HashSet<string>? s))
				{
					return;
				}
				symbol = q[Fields.Key()]?.Value<string>();
				if (string.IsNullOrEmpty(symbol))
				{
					return;
				}
				if (!s.Contains(symbol))
				{
					return;
				}
				if (q[Fields.BidPrice()] == null)
				{
					return;
				}
				if (q[Fields.AskPrice()] == null)
				{
					return;
				}
				if (q[Fields.LastPrice()] == null)
				{
					return;
				}
				time = DateTimeOffset.FromUnixTimeMilliseconds((long)q[Fields.BidPrice()]!).UtcDateTime;
				DOMQuote q2 = new DOMQuote(symbol, time);
				if (q[Fields.AskPrice()] != null)
				{
					// Value<JArray> throws if the token is not an array; the catch then logs it
					// and no DOMQuote is pushed.
					JArray val = q[Fields.AskPrice()]!.Value<JArray>()!;
					// SelectDomQuotes returns a sequence per level token and SelectMany flattens
					// them into one list; ToList runs the lambdas now, while symbol and time hold
					// this record's values.
					q2.Bids = val.SelectMany((JToken w) => SelectDomQuotes(w, symbol, time, QuotePriceType.Bid)).ToList();
				}
				if (q[Fields.LastPrice()] != null)
				{
					JArray val2 = q[Fields.LastPrice()]!.Value<JArray>()!;
					q2.Asks = val2.SelectMany((JToken x) => SelectDomQuotes(x, symbol, time, QuotePriceType.Ask)).ToList();
				}
				base.PushMessage(q2);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
			}
		}

		/// <summary>
		/// Maps a service name to its price type; the option service maps to its own name and any
		/// unknown name to the default.
		/// </summary>
		private static string PriceType(string q)
		{
			string result;
			if (q == Fields.ServiceA())
			{
				result = Fields.PriceTypeA();
			}
			else if (q == Fields.ServiceB())
			{
				result = Fields.PriceTypeB();
			}
			else if (q == Fields.ServiceC())
			{
				result = Fields.PriceTypeC();
			}
			else if (q == Fields.OptionService())
			{
				result = Fields.OptionService();
			}
			else
			{
				result = Fields.PriceTypeDefault();
			}
			return result;
		}

		/// <summary>
		/// The option service and service C share one field string; unmatched names get the
		/// default.
		/// </summary>
		private static string QuoteFields(string q)
		{
			string result;
			if (q == Fields.ServiceA())
			{
				result = Fields.QuoteFieldsA();
			}
			else if (q == Fields.ServiceB())
			{
				result = Fields.QuoteFieldsB();
			}
			else if (q == Fields.OptionService() || q == Fields.ServiceC())
			{
				result = Fields.QuoteFieldsC();
			}
			else
			{
				result = Fields.QuoteFieldsDefault();
			}
			return result;
		}

		/// <summary>
		/// Returns the five field names read as symbol, bid, ask, bid size and ask size. Only the
		/// option service differs, naming AskPrice, LastPrice and the option size fields that
		/// OptionQuote reads.
		/// </summary>
		private static string[] OptionQuoteFields(string q)
		{
			string[] result;
			if (q == Fields.ServiceA())
			{
				result = new string[5] { Fields.Symbol(), Fields.BidPrice(), Fields.AskPrice(), Fields.BidSize(), Fields.AskSize() };
			}
			else if (q == Fields.ServiceB() || q == Fields.ServiceC())
			{
				result = new string[5] { Fields.Symbol(), Fields.BidPrice(), Fields.AskPrice(), Fields.BidSize(), Fields.AskSize() };
			}
			else if (q == Fields.OptionService())
			{
				result = new string[5] { Fields.Symbol(), Fields.AskPrice(), Fields.LastPrice(), Fields.OptionBidSize(), Fields.OptionAskSize() };
			}
			else
			{
				result = new string[5] { Fields.Symbol(), Fields.BidPrice(), Fields.AskPrice(), Fields.BidSize(), Fields.AskSize() };
			}
			return result;
		}

		/// <summary>
		/// Field names for the day-bar values; services B and C and the option service return six
		/// names, service A and the fallback return five.
		/// </summary>
		private static string[] OptionChainFields(string q)
		{
			string[] result;
			if (q == Fields.ServiceA())
			{
				result = new string[5] { Fields.Symbol(), Fields.FieldA(), Fields.FieldB(), Fields.FieldC(), Fields.HighPrice() };
			}
			else if (q == Fields.ServiceB() || q == Fields.ServiceC())
			{
				result = new string[6] { Fields.Symbol(), Fields.OpenPrice(), Fields.HighPrice(), Fields.LowPrice(), Fields.ClosePrice(), Fields.OpenInterest() };
			}
			else if (q == Fields.OptionService())
			{
				result = new string[6] { Fields.Symbol(), Fields.OptionOpenPrice(), Fields.AskSize(), Fields.OptionLowPrice(), Fields.OptionClosePrice(), Fields.OptionOpenInterest() };
			}
			else
			{
				result = new string[5] { Fields.Symbol(), Fields.FieldD(), Fields.HighPrice(), Fields.LowPrice(), Fields.FieldA() };
			}
			return result;
		}

		/// <summary>
		/// Picks the special destination only when the instrument's corrected exchange equals the
		/// special exchange; every other exchange gets the default.
		/// </summary>
		private static string QuoteDestination(RestApi.AmeritradeInstrument q)
		{
			string result;
			if (q.exchange.CorrectExchange() == Fields.SpecialExchange())
			{
				result = Fields.SpecialDestination();
			}
			else
			{
				result = Fields.DefaultDestination();
			}
			return result;
		}

		/// <summary>
		/// Declares the single report type. Its Id 0 is what GenerateReport checks, and its three
		/// parameter names are the keys GenerateReport reads back.
		/// </summary>
		public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
		{
			return new List<MessageReportType>
			{
				new MessageReportType
				{
					Id = 0,
					Name = Fields.ReportName(),
					Parameters = new List<SettingItem>
					{
						(SettingItem)new SettingItemAccount(Fields.AccountParameter(), null, 0),
						(SettingItem)new SettingItemDateTime(Fields.FromParameter(), default(DateTime), 0),
						(SettingItem)new SettingItemDateTime(Fields.ToParameter(), default(DateTime), 0)
					}
				}
			};
		}

		public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
		{
			// Without an account the result is an empty Report, not an error.
			Account? account = reportRequestParameters.ReportType.Settings.GetItemByName(Fields.AccountParameter()).Value as Account;
			if (account == null)
			{
				return new Report();
			}
			// The casts assume both date settings hold DateTime values; a null value throws here.
			DateTime time = (DateTime)reportRequestParameters.ReportType.Settings.GetItemByName(Fields.FromParameter()).Value;
			DateTime time2 = (DateTime)reportRequestParameters.ReportType.Settings.GetItemByName(Fields.ToParameter()).Value;
			if (reportRequestParameters.ReportType.Id == 0)
			{
				return GetPnLReportData(account.Id, time, time2, reportRequestParameters.CancellationToken);
			}
			return new Report();
		}

		/// <summary>
		/// Columns and cells are matched by position: the 25 AddColumn calls and the 25 AddCell
		/// calls per row must stay in the same order, or values land under the wrong header. An
		/// empty transaction array yields a report with headers and no rows.
		/// </summary>
		private Report GetPnLReportData(string accountId, DateTime startDate, DateTime endDate, CancellationToken token)
		{
			// Uses the stored _accessToken and passes the report's cancellation token through to
			// the REST call.
			RestApi.Transaction[] array = TDAmeritradeApi.GetAccountTransactions(accountId, startDate, endDate, _accessToken, token);
			Report report = new Report();
			report.AddColumn(Fields.type(), ComparingType.String);
			report.AddColumn(Fields.subAccount(), ComparingType.String);
			report.AddColumn(Fields.settlementDate(), ComparingType.String);
			report.AddColumn(Fields.orderId(), ComparingType.String);
			report.AddColumn(Fields.netAmount(), ComparingType.Double);
			report.AddColumn(Fields.transactionDate(), ComparingType.DateTime);
			report.AddColumn(Fields.orderDate(), ComparingType.DateTime);
			report.AddColumn(Fields.transactionSubType(), ComparingType.String);
			report.AddColumn(Fields.transactionId(), ComparingType.String);
			report.AddColumn(Fields.cashBalanceEffectFlag(), ComparingType.String);
			report.AddColumn(Fields.description(), ComparingType.String);
			report.AddColumn(Fields.rFee(), ComparingType.Double);
			report.AddColumn(Fields.additionalFee(), ComparingType.Double);
			report.AddColumn(Fields.cdscFee(), ComparingType.Double);
			report.AddColumn(Fields.regFee(), ComparingType.Double);
			report.AddColumn(Fields.otherCharges(), ComparingType.Double);
			report.AddColumn(Fields.commission(), ComparingType.Double);
			report.AddColumn(Fields.optRegFee(), ComparingType.Double);
			report.AddColumn(Fields.secFee(), ComparingType.Double);
			report.AddColumn(Fields.accountId(), ComparingType.String);
			report.AddColumn(Fields.amount(), ComparingType.Int);
			report.AddColumn(Fields.price(), ComparingType.Double);
			report.AddColumn(Fields.cost(), ComparingType.Double);
			report.AddColumn(Fields.instruction(), ComparingType.String);
			report.AddColumn(Fields.symbol(), ComparingType.String);
			RestApi.Transaction[] array2 = array;
			foreach (RestApi.Transaction transaction in array2)
			{
				ReportRow reportRow = new ReportRow();
				reportRow.AddCell(transaction.type);
				reportRow.AddCell(transaction.subAccount);
				reportRow.AddCell(transaction.settlementDate);
				reportRow.AddCell(transaction.orderId);
				reportRow.AddCell(transaction.netAmount);
				reportRow.AddCell(transaction.transactionDate);
				reportRow.AddCell(transaction.orderDate);
				reportRow.AddCell(transaction.transactionSubType);
				reportRow.AddCell(transaction.transactionId);
				reportRow.AddCell(transaction.cashBalanceEffectFlag);
				reportRow.AddCell(transaction.description);
				reportRow.AddCell(transaction.fees.rFee);
				reportRow.AddCell(transaction.fees.additionalFee);
				reportRow.AddCell(transaction.fees.cdscFee);
				reportRow.AddCell(transaction.fees.regFee);
				reportRow.AddCell(transaction.fees.otherCharges);
				reportRow.AddCell(transaction.fees.commission);
				reportRow.AddCell(transaction.fees.optRegFee);
				reportRow.AddCell(transaction.fees.secFee);
				reportRow.AddCell(transaction.transactionItem.accountId);
				reportRow.AddCell(transaction.transactionItem.amount);
				reportRow.AddCell(transaction.transactionItem.price);
				reportRow.AddCell(transaction.transactionItem.cost);
				reportRow.AddCell(transaction.transactionItem.instruction);
				// A transaction without an instrument gets an empty symbol cell.
				reportRow.AddCell(transaction.transactionItem.instrument?.symbol ?? string.Empty);
				report.Rows.Add(reportRow);
			}
			return report;
		}

		/// <summary>
		/// A socket close is only logged at Verbose level; this handler does not reconnect.
		/// </summary>
		private void OnClose(object? sender, EventArgs e)
		{
			Core.Instance.Loggers.Log(Fields.ConnectionClosedMessage(), LoggingLevel.Verbose, null);
		}

		/// <summary>
		/// Logs the socket error's exception at Error level.
		/// </summary>
		private void OnError(object? sender, global::SuperSocket.ClientEngine.ErrorEventArgs e)
		{
			Core.Instance.Loggers.Log(e.Exception, null, LoggingLevel.Error, null);
		}
	}
}
