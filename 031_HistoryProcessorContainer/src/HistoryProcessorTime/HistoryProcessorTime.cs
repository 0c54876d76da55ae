/*
 * Builds time-based bars of the configured period from stored history items and from live quotes.
 * Initialize must run first; it sets the history type, period, bar creator and symbol. Each input
 * becomes a BarUpdate through one of the GetBarUpdate overloads. ProcessBarUpdate then either
 * opens a new bar or merges the update into currentBar, guided by the period and
 * SessionTransitionMonitor. currentBar and lastQuoteTicks are shared by the history and live
 * paths, so each affects the other.
 */
#nullable enable
using System;
using System.Collections.Generic;
using System.Threading;
using HistoryProcessorContainer.Integrity;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Misc;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace HistoryProcessorTime;

public class HistoryProcessorTime : HistoryProcessor
{
	private Symbol symbol;

	private Period period;

	private HistoryType historyType;

	private HistoryItemBarCreator barCreator;

	/// <summary>
	/// The bar being built. Updates merge into it until one reaches its right border or a session
	/// event forces a new bar.
	/// </summary>
	private HistoryItemBar currentBar;

	/// <summary>
	/// Time in ticks of the newest accepted live quote, or 0 before any. ProcessQuote drops older
	/// quotes, and tick-history aggregation moves it forward.
	/// </summary>
	private long lastQuoteTicks;

	/// <summary>
	/// Runs once before the type is first used. It checks the signatures of the platform core
	/// assembly file and of this assembly's file, then that both share product and version; any
	/// failure ends the process.
	/// </summary>
	static HistoryProcessorTime()
	{
	    SignatureVerifier.Verify(System.Reflection.Assembly.GetAssembly(typeof(TradingPlatform.BusinessLayer.Core))!.Location);
	    SignatureVerifier.Verify(System.Reflection.Assembly.GetExecutingAssembly()!.Location);
	    AssemblyIdentityVerifier.Verify(typeof(TradingPlatform.BusinessLayer.Core).Assembly, System.Reflection.Assembly.GetExecutingAssembly()!);
	}

	public static HistoryAggregation GetInfo()
	{
		return new HistoryAggregationTime(Period.MIN1, HistoryType.Last);
	}

	/// <summary>
	/// Last and MarkPrice history follow AllowCalculateRealtimeTrades, other types follow
	/// AllowCalculateRealtimeTicks, and with no symbol yet the result is true. For example, Bid
	/// history with AllowCalculateRealtimeTicks false leaves every bar's Ticks unchanged.
	/// </summary>
	private bool CalculateTicks
	{
		get
		{
			if (symbol != null)
			{
				bool isTradeHistory = symbol.HistoryType == HistoryType.Last || symbol.HistoryType == HistoryType.MarkPrice;
				if (!isTradeHistory || !symbol.AllowCalculateRealtimeTrades)
				{
					return !isTradeHistory && symbol.AllowCalculateRealtimeTicks;
				}
			}
			return true;
		}
	}

	public override SubscribeQuoteType? GetSubscribeQuoteType
	{
		get
		{
			switch (historyType)
			{
			case HistoryType.Last:
				return SubscribeQuoteType.Last;
			case HistoryType.Ask:
			case HistoryType.Bid:
			case HistoryType.MidPoint:
			case HistoryType.IndexPrice:
				return SubscribeQuoteType.Quote;
			case HistoryType.MarkPrice:
				return SubscribeQuoteType.Mark;
			default:
				return null;
			}
		}
	}

	public HistoryProcessorTime()
	{
		// Holds until Initialize replaces it with the requested period.
		period = Period.MIN1;
	}

	public override void Initialize(HistoryRequestParameters historyRequestParameters)
	{
		base.Initialize(historyRequestParameters);
		// Only time aggregation with a non-tick period is accepted; anything else throws.
		if (!(historyRequestParameters.Aggregation is HistoryAggregationTime historyAggregationTime))
		{
			throw new InvalidOperationException(a.ah.냎() + historyRequestParameters.Aggregation.Name);
		}
		historyType = historyAggregationTime.HistoryType;
		if (historyAggregationTime.Period.BasePeriod == BasePeriod.Tick)
		{
			throw new ArgumentException(a.ah.냁());
		}
		period = historyAggregationTime.Period;
		// The creator is bound to this period and the session monitor; AggregateHistory later sets
		// its HistoryPeriod to the source data's period.
		barCreator = HistoryItemBarCreator.CreateHistoryAggregator(period, SessionTransitionMonitor);
		symbol = historyRequestParameters.Symbol;
	}

	public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
	{
		if (historyHolder == null)
		{
			throw new ArgumentNullException(a.ah.낰());
		}
		if (historyHolder.History == null)
		{
			throw new ArgumentNullException(a.ah.낣());
		}
		switch (historyHolder.RequestParameters.Aggregation)
		{
		// Tick sources go through the variant that also advances lastQuoteTicks, so later live
		// quotes older than the last opened bar are dropped.
		case HistoryAggregationTick _:
		{
			barCreator.HistoryPeriod = Period.TICK1;
			return ProcessCompleteHistorySinceLastProcessingTime(historyHolder.History, historyHolder.RequestParameters.CancellationToken);
		}
		case HistoryAggregationTime historyAggregationTime:
			// The source period must not exceed the target: MIN1 history can build MIN5 bars,
			// HOUR1 history cannot build MIN1 bars.
			if (historyAggregationTime.Period > period)
			{
				throw new ArgumentNullException(a.ah.냱() + period.ToString() + a.ah.냠() + historyAggregationTime.Period.ToString());
			}
			barCreator.HistoryPeriod = historyAggregationTime.Period;
			return ProcessCompleteHistory(historyHolder.History, historyHolder.RequestParameters.CancellationToken);
		default:
		{
		        throw new ArgumentNullException(a.ah.낔() + historyHolder.RequestParameters.Aggregation.Name);
		}
		}
	}

	public override void ProcessQuote(MessageQuote messageQuote)
	{
		ArgumentNullException.ThrowIfNull(messageQuote, a.ah.냧());
		// DayBar quotes bypass the ordering check and leave lastQuoteTicks alone. Any other quote
		// older than the last accepted one is dropped, while an equal time passes.
		if (!(messageQuote is DayBar))
		{
			if (lastQuoteTicks != 0L && lastQuoteTicks > messageQuote.Time.Ticks)
			{
				return;
			}
			lastQuoteTicks = messageQuote.Time.Ticks;
		}
		BarUpdate barUpdate;
		if (!GetBarUpdate(messageQuote, out barUpdate))
		{
			return;
		}
		if (!ProcessBarUpdate(in barUpdate, out var updateBar))
		{
			return;
		}
		// A non-null updateBar means a bar was opened, so listeners get a new item; otherwise
		// currentBar itself changed.
		if (updateBar != null)
		{
			OnNewHistoryItem(new HistoryEventArgs
			{
				HistoryItem = currentBar
			});
		}
		else
		{
			OnHistoryItemUpdated(new HistoryEventArgs
			{
				HistoryItem = currentBar
			});
		}
	}

	/// <summary>
	/// Widens a time request to whole bars: FromTime moves back to its bar's left border and ToTime
	/// forward to its right border. MinValue and MaxValue mark an open end and are left alone.
	/// </summary>
	public override void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters)
	{
		if (!(historyRequestParameters.Aggregation is HistoryAggregationTime historyAggregationTime))
		{
			return;
		}
		// A separate creator built from the request's own period, so barCreator's state is not
		// touched.
		HistoryItemBarCreator historyItemBarCreator = HistoryItemBarCreator.CreateHistoryAggregator(historyAggregationTime.Period, SessionTransitionMonitor);
		DateTime fromTime = historyRequestParameters.FromTime;
		if (fromTime != DateTime.MaxValue && fromTime != DateTime.MinValue)
		{
			historyItemBarCreator.FindBarBorders(fromTime, out var barLeftBorder, out var _);
			historyRequestParameters.FromTime = new DateTime(barLeftBorder, DateTimeKind.Utc);
		}
		DateTime toTime = historyRequestParameters.ToTime;
		if (toTime == DateTime.MaxValue || toTime == DateTime.MinValue)
		{
			return;
		}
		historyItemBarCreator.FindBarBorders(toTime, out var barLeftBorder2, out var barRightBorder);
		long ticks = toTime.Ticks;
		// ToTime moves only when it lies strictly after its bar's left border and before, or
		// within one tick of, the right border. With one-minute bars, 10:00:30 becomes the right
		// border of the 10:00 bar, while exactly 10:00 stays.
		if (ticks > barLeftBorder2 && (ticks < barRightBorder || Math.Abs(ticks - barRightBorder) == 1L))
		{
			historyRequestParameters.ToTime = new DateTime(barRightBorder, DateTimeKind.Utc);
		}
	}

	public override void Dispose()
	{
		// Cleared so GetTimeToNextBar returns null after disposal.
		currentBar = null;
		base.Dispose();
	}

	private IList<IHistoryItem> ProcessCompleteHistory(IList<IHistoryItem> completeHistoryItems, CancellationToken cancellationToken)
	{
		List<IHistoryItem> list = new List<IHistoryItem>();
		foreach (IHistoryItem completeHistoryItem in completeHistoryItems)
		{
			if (cancellationToken.IsCancellationRequested)
			{
				return list;
			}
			// Only newly opened bars are added. Later items merge into that same object, so the
			// last bar in the list keeps growing until the next opens. On cancellation the bars
			// built so far are returned.
			if (GetBarUpdate(completeHistoryItem, out var barUpdate) && ProcessBarUpdate(in barUpdate, out var updateBar) && updateBar != null)
			{
				list.Add(updateBar);
			}
		}
		return list;
	}

	private IList<IHistoryItem> ProcessCompleteHistorySinceLastProcessingTime(IList<IHistoryItem> completeHistoryItems, CancellationToken cancellationToken)
	{
		List<IHistoryItem> list = new List<IHistoryItem>();
		foreach (IHistoryItem completeHistoryItem in completeHistoryItems)
		{
			if (cancellationToken.IsCancellationRequested)
			{
				return list;
			}
			if (GetBarUpdate(completeHistoryItem, out var barUpdate) && ProcessBarUpdate(in barUpdate, out var updateBar) && updateBar != null)
			{
				list.Add(updateBar);
				// The left edge of the item that opened the bar becomes the floor ProcessQuote
				// uses for ordering.
				lastQuoteTicks = completeHistoryItem.TicksLeft;
			}
		}
		return list;
	}

	public override string? GetTimeToNextBar()
	{
		if (currentBar == null || symbol == null || symbol.Connection == null)
		{
			return null;
		}
		// Time from the connection's server time to the current bar's right border, as readable
		// text.
		return (currentBar.TimeRight - symbol.Connection.ServerTime).ToReadable();
	}

	/// <summary>
	/// A stored bar passes its own OHLC and totals. Any other item gives one price used as open,
	/// high, low and close. History types without a case here, such as IndexPrice, return false
	/// with NaN prices.
	/// </summary>
	private bool GetBarUpdate(IHistoryItem historyItem, out BarUpdate barUpdate)
	{
		double num;
		double num2;
		double num3;
		double num4;
		double num5 = double.NaN;
		double num6 = double.NaN;
		double volume = 0.0;
		double quoteAssetVolume = 0.0;
		long ticks = 0L;
		bool result = false;
		if (historyItem is HistoryItemBar historyItemBar)
		{
			num = historyItemBar.Open;
			num2 = historyItemBar.High;
			num3 = historyItemBar.Low;
			num4 = historyItemBar.Close;
			volume = historyItemBar.Volume;
			quoteAssetVolume = historyItemBar.QuoteAssetVolume;
			if (CalculateTicks)
			{
				ticks = historyItemBar.Ticks;
			}
			num5 = historyItemBar.OpenInterest;
			num6 = historyItemBar.FundingRate;
			result = true;
		}
		else
		{
			double num7 = double.NaN;
			switch (historyType)
			{
			case HistoryType.Bid:
				num7 = historyItem[PriceType.Bid];
				result = true;
				break;
			case HistoryType.Ask:
				num7 = historyItem[PriceType.Ask];
				result = true;
				break;
			case HistoryType.MidPoint:
				// Example: bid 100.0 and ask 100.2 give 100.1.
				num7 = (historyItem[PriceType.Bid] + historyItem[PriceType.Ask]) / 2.0;
				result = true;
				break;
			case HistoryType.Last:
				// Only Last items carry volume, open interest, funding rate and quote asset
				// volume, and each counts as one tick when counting is on.
				num7 = historyItem[PriceType.Last];
				volume = historyItem[PriceType.Volume];
				if (CalculateTicks)
				{
					ticks = 1L;
				}
				num5 = historyItem[PriceType.OpenInterest];
				num6 = historyItem[PriceType.FundingRate];
				quoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];
				result = true;
				break;
			case HistoryType.MarkPrice:
				num7 = historyItem[PriceType.MarkPrice];
				result = true;
				break;
			}
			num = num7;
			num2 = num7;
			num3 = num7;
			num4 = num7;
		}
		barUpdate = new BarUpdate
		{
			TimeLeft = historyItem.TimeLeft,
			Open = num,
			High = num2,
			Low = num3,
			Close = num4,
			Volume = volume,
			QuoteAssetVolume = quoteAssetVolume,
			Ticks = ticks,
			OpenInterest = num5,
			FundingRate = num6
		};
		return result;
	}

	/// <summary>
	/// A Quote yields a price only for Bid, Ask or MidPoint, a Last only for Last, and a Mark only
	/// for MarkPrice; other pairings return false.
	/// </summary>
	private bool GetBarUpdate(MessageQuote messageQuote, out BarUpdate barUpdate)
	{
		DateTime timeLeft = messageQuote.Time;
		double num = double.NaN;
		double num2 = 0.0;
		double num3 = double.NaN;
		double fundingRate = double.NaN;
		double quoteAssetVolume = 0.0;
		long ticks = 0L;
		bool result = false;
		switch (messageQuote)
		{
		case Quote quote:
			if (historyType == HistoryType.Last || historyType == HistoryType.MarkPrice)
			{
				break;
			}
			switch (historyType)
			{
			case HistoryType.Bid:
				num = quote.Bid;
				result = true;
				break;
			case HistoryType.Ask:
				num = quote.Ask;
				result = true;
				break;
			case HistoryType.MidPoint:
				num = (quote.Bid + quote.Ask) / 2.0;
				result = true;
				break;
			}
			ticks = 1L;
			break;
		case Last last:
			if (historyType == HistoryType.Last)
			{
				num = last.Price;
				ticks = 1L;
				num2 = last.Size;
				num3 = last.OpenInterest;
				quoteAssetVolume = last.QuoteAssetVolume;
				result = true;
			}
			break;
		case Mark mark:
			if (historyType == HistoryType.MarkPrice)
			{
				num = mark.Price;
				// A NaN size leaves volume at 0.
				if (!double.IsNaN(mark.Size))
				{
					num2 = mark.Size;
				}
				ticks = 1L;
				result = true;
			}
			break;
		case DayBar dayBar:
			// The default TimeLeft tells ProcessBarUpdate to fold only open interest and funding
			// rate into currentBar. Prices stay NaN and volume 0, so OHLC and volume are
			// unchanged.
			timeLeft = default(DateTime);
			num3 = dayBar.OpenInterest;
			fundingRate = dayBar.FundingRate;
			result = true;
			break;
		}
		barUpdate = new BarUpdate
		{
			TimeLeft = timeLeft,
			Open = num,
			High = num,
			Low = num,
			Close = num,
			Volume = num2,
			QuoteAssetVolume = quoteAssetVolume,
			Ticks = ticks,
			OpenInterest = num3,
			FundingRate = fundingRate
		};
		return result;
	}

	private bool ProcessBarUpdate(in BarUpdate barUpdate, out IHistoryItem? updateBar)
	{
		updateBar = null;
		// Updates without a time never open a bar or move the session; with no current bar they
		// are dropped yet still reported as handled.
		if (barUpdate.TimeLeft == default(DateTime))
		{
			if (currentBar != null)
			{
				UpdateBar(currentBar, in barUpdate);
			}
			return true;
		}
		// The monitor moves to the update's time first, so the status read next belongs to that
		// time.
		SessionTransitionMonitor.TryTransitSession(barUpdate.TimeLeft);
		SessionStatus sessionStatus = SessionTransitionMonitor.SessionStatus;
	    // Day and longer bars reject updates that arrive at a session end.
	    if (period.BasePeriod >= BasePeriod.Day)
		{
			if (sessionStatus == SessionStatus.EarlySessionEnd || sessionStatus == SessionStatus.RegularSessionEnd)
			{
				return false;
			}
			return GetNewOrUpdatedBarForDayOrCloserPeriod(in barUpdate, sessionStatus, out updateBar);
		}
		return GetNewOrUpdatedBarForLessThanDayPeriod(in barUpdate, sessionStatus, out updateBar);
	}

	private HistoryItemBar CreateBarByUpdate(in BarUpdate barUpdate)
	{
		// Borders come from barCreator, whose StartDateTime the caller sets just before this call.
		barCreator.FindBarBorders(barUpdate.TimeLeft, out var barLeftBorder, out var barRightBorder);
		HistoryItemBar historyItemBar = new HistoryItemBar
		{
			TicksLeft = barLeftBorder,
			TicksRight = barRightBorder,
			Open = barUpdate.Open
		};
		// Open interest and funding rate carry over from the previous bar, so a new bar shows them
		// even when its first update lacks them.
		if (currentBar != null)
		{
			if (!double.IsNaN(currentBar.OpenInterest))
			{
				historyItemBar.OpenInterest = currentBar.OpenInterest;
			}
			if (!double.IsNaN(currentBar.FundingRate))
			{
				historyItemBar.FundingRate = currentBar.FundingRate;
			}
		}
		UpdateBar(historyItemBar, in barUpdate);
		return historyItemBar;
	}

	private void UpdateBar(HistoryItemBar barToUpdate, in BarUpdate barUpdate)
	{
		// A NaN field means no value and is skipped, and a NaN bar field is replaced rather than
		// compared. Example: a bar with high 10 and low 9 fed 10.5 ends with high 10.5, low 9,
		// close 10.5.
		if (!double.IsNaN(barUpdate.High))
		{
			barToUpdate.High = (double.IsNaN(barToUpdate.High) ? barUpdate.High : Math.Max(barToUpdate.High, barUpdate.High));
		}
		if (!double.IsNaN(barUpdate.Low))
		{
			barToUpdate.Low = (double.IsNaN(barToUpdate.Low) ? barUpdate.Low : Math.Min(barToUpdate.Low, barUpdate.Low));
		}
		if (!double.IsNaN(barUpdate.Close))
		{
			barToUpdate.Close = barUpdate.Close;
		}
		// Volumes accumulate, while close, open interest and funding rate take the latest value.
		if (!double.IsNaN(barUpdate.Volume))
		{
			barToUpdate.Volume += barUpdate.Volume;
		}
		if (!double.IsNaN(barUpdate.QuoteAssetVolume))
		{
			barToUpdate.QuoteAssetVolume += barUpdate.QuoteAssetVolume;
		}
		if (CalculateTicks)
		{
			barToUpdate.Ticks += barUpdate.Ticks;
		}
		if (!double.IsNaN(barUpdate.OpenInterest))
		{
			barToUpdate.OpenInterest = barUpdate.OpenInterest;
		}
		if (!double.IsNaN(barUpdate.FundingRate))
		{
			barToUpdate.FundingRate = barUpdate.FundingRate;
		}
	}

	private bool GetNewOrUpdatedBarForDayOrCloserPeriod(in BarUpdate barUpdate, SessionStatus sessionStatus, out IHistoryItem? updatedBar)
	{
		updatedBar = null;
		// A new bar starts when there is none or the update lies at or past the current right
		// border. Its start point comes from the session at the update's time.
		bool flag = currentBar == null || barUpdate.TimeLeft >= currentBar.TimeRight;
		if (flag)
		{
			barCreator.StartDateTime = SessionTransitionMonitor.GetCurrentStartingPoint(barUpdate.TimeLeft);
			currentBar = CreateBarByUpdate(in barUpdate);
			updatedBar = currentBar;
			return true;
		}
		// Within a bar, updates merge only when the status is the enum's zero value,
		// PreSessionStart or RegularSessionStart; any other status drops them.
		if (sessionStatus != 0 && sessionStatus != SessionStatus.PreSessionStart && sessionStatus != SessionStatus.RegularSessionStart)
		{
			return false;
		}
		UpdateBar(currentBar, in barUpdate);
		return true;
	}

	private bool GetNewOrUpdatedBarForLessThanDayPeriod(in BarUpdate barUpdate, SessionStatus sessionStatus, out IHistoryItem? updatedBar)
	{
		updatedBar = null;
	    bool result = currentBar == null || barUpdate.TimeLeft >= currentBar.TimeRight;
		if (!result)
		{
			// Besides crossing the right border, a PreSessionStart or EarlySessionEnd status
			// forces a new bar, so intraday bars split at those session events.
			result = sessionStatus == SessionStatus.PreSessionStart || sessionStatus == SessionStatus.EarlySessionEnd;
		}
		if (result)
		{
			barCreator.StartDateTime = SessionTransitionMonitor.GetCurrentStartingPoint(default(DateTime));
			currentBar = CreateBarByUpdate(in barUpdate);
			updatedBar = currentBar;
			return true;
		}
		UpdateBar(currentBar, in barUpdate);
		return true;
	}

	/// <summary>
	/// One normalized update, whose NaN fields are skipped by UpdateBar. Being readonly and passed
	/// with in, it avoids defensive copies.
	/// </summary>
	private readonly struct BarUpdate
	{
		public DateTime TimeLeft { get; init; }

		public double Open { get; init; }

		public double High { get; init; }

		public double Low { get; init; }

		public double Close { get; init; }

		public double Volume { get; init; }

		public long Ticks { get; init; }

		public double QuoteAssetVolume { get; init; }

		public double OpenInterest { get; init; }

		public double FundingRate { get; init; }
	}
}
