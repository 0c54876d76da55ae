namespace 냭;

using HistoryProcessorRenko.Extensions;
using TradingPlatform.BusinessLayer;
using Period = TradingPlatform.BusinessLayer.Period;
using Trend = HistoryProcessorRenko.Trend;

/// <summary>
/// Holds the shared brick-building state. Create picks the subclass by style, and the subclass
/// supplies the price rules.
/// </summary>
abstract class RenkoBuilder : IDisposable
{
	private Period _period;
	private Func<long, long, bool> _isSessionStartedFunc;
	protected bool 낞냽;
	protected int 낞낝;
	private double _extension;
	private double _inversion;
	private bool _buildCurrentBar;
	protected bool 낞낪;
	protected Symbol 낞낱;
	protected HistoryType 낞냓;
	protected HistoryItemBar 낞냷;
	protected IHistoryItem 낞냊;
	private Trend _lastTrend;
	private readonly bool _useBothWicks;
	protected bool 낞냲;
	private double _inversionOffset;
	private double _extensionOffset;
	protected double 낞널;
	protected double 낞냢;
	protected double 낞냙;
	protected double 낞넅;
	private bool _currentBarAppended;

	public Period Period
	{
		get => _period;
		private set
		{
			_period = value;
			// The tick-period flag is set in the setter, so it always matches Period.
			낞냽 = Period == Period.TICK1;
		}
	}

	public Func<long, long, bool> IsSessionStartedFunc
	{
		get => _isSessionStartedFunc;
		set => _isSessionStartedFunc = value;
	}

	public bool BuildCurrentBar
	{
		get => _buildCurrentBar;
		private set => _buildCurrentBar = value;
	}

	public HistoryItemBar CurrentRenkoBar { get; private protected set; }

	protected RenkoBuilder(bool useBothWicks)
	{
		_useBothWicks = useBothWicks;
		// The extremes start at opposite limits so the first Math.Max or Math.Min takes a real
		// price.
		낞널 = double.MinValue;
		낞냢 = double.MaxValue;

		낒();
	}
	
	public abstract IList<IHistoryItem> 낿(IList<IHistoryItem> history, int progressPercent);

	public static RenkoBuilder Create(HistoryRequestParameters parameters)
	{
		var renkoStyle = RenkoStyle.LowToHigh;

		// When the Style setting is missing, the style stays LowToHigh.
		var styleItem = parameters.Aggregation.Settings.GetItemByName("Style");
		if (styleItem != null)
		{
			renkoStyle = (RenkoStyle)(int)((SelectItem)styleItem.Value).Value;
		}

		RenkoBuilder builder = renkoStyle switch
		{
			RenkoStyle.HighToLowCloseBased => new HistoryProcessorRenko.HistoryProcessorRenkoHL(true),
			RenkoStyle.InvertLowHigh => new HistoryProcessorRenko.HistoryProcessorRenkoHeikinAshi(false),
			RenkoStyle.InvertCloseBased => new HistoryProcessorRenko.HistoryProcessorRenkoHeikinAshi(true),
			_ => new HistoryProcessorRenko.HistoryProcessorRenkoHL(false)
		};

		builder.ApplySettings(parameters);
		return builder;
	}
	
	protected abstract IList<IHistoryItem> 낿();
	
	protected abstract void 낿(out double open, out double high, out double low, out double close, Trend trend);
	
	public virtual IList<IHistoryItem> 낿(HistoryEventArgs args)
	{
		var list = new List<IHistoryItem>();

		// If an earlier item exists and no new session has started, the subclass processes the
		// item. On the first item or at a session start, the current bar restarts from this item's
		// price.
		if (낞냊 != null && !IsSessionStartedFunc(CurrentRenkoBar.TicksLeft, 낞냊.TicksLeft))
		{
			list.AddRange(this.낿());
		}
		else
		{
			this.낿(args.HistoryItem, out double price, out double volume, out double quoteAssetVolume, out double openInterest, out double fundingRate);
			this.낿(price, volume, quoteAssetVolume, args.HistoryItem.TicksLeft, openInterest, fundingRate);
		}

		if (BuildCurrentBar)
		{
			// With live building, the current bar is returned when bricks closed or on the first
			// item, and the tracked extremes are reset.
			if (list.Count > 0 || 낞냊 == null)
			{
				list.Add(CurrentRenkoBar);

				낒();
			}
		}

		// Stored last so the next session check compares against the previous item.
		낞냊 = args.HistoryItem;

		return list;
	}
	
	public abstract IHistoryItem 낿(IHistoryItem historyItem);
	
	protected void 낿(IList<IHistoryItem> items, Trend trend)
	{
		this.낿(out double open, out double high, out double low, out double close, trend);
		
		CurrentRenkoBar.Open = open;
		CurrentRenkoBar.Close = close;
		CurrentRenkoBar.High = high;
		CurrentRenkoBar.Low = low;
		
		// A brick never ends before the base item that closed it.
		CurrentRenkoBar.TicksRight = Math.Max(CurrentRenkoBar.TicksRight, 낞냊.TicksRight);
		CurrentRenkoBar.SetIsTemporaryBar(false);

		// On a trend change with wicks shown, the brick's wick is extended to the body extreme
		// recorded at the previous reversal.
		if (낞낪 && _lastTrend != trend)
		{
			if (trend == Trend.Down)
			{
				CurrentRenkoBar.High = Math.Max(CurrentRenkoBar.High, 낞널);
			}
			else if (trend == Trend.Up)
			{
				CurrentRenkoBar.Low = Math.Min(CurrentRenkoBar.Low, 낞냢);
			}

			낞널 = Math.Max(낞냷.Open, 낞냷.Close);
			낞냢 = Math.Min(낞냷.Open, 낞냷.Close);
		}

		items.Add(CurrentRenkoBar);

		낞냷 = CurrentRenkoBar;
		// The next brick starts one tick after the last one and opens at its close. High and Low
		// start inverted, from the body edges, so that later updates widen them.
		CurrentRenkoBar = new HistoryItemBar
		{
			TicksLeft = 낞냷.TicksRight + 1L,
			TicksRight = 낞냷.TicksRight + 2L,
			Open = 낞냷.Close,
			Close = 낞냷.Close,
			High = Math.Min(낞냷.Open, 낞냷.Close),
			Low = Math.Max(낞냷.Open, 낞냷.Close),
			OpenInterest = 낞냷.OpenInterest,
			FundingRate = 낞냷.FundingRate
		};
		CurrentRenkoBar.SetIsTemporaryBar(true);

		_lastTrend = trend;
	}
	
	protected void 낿(IList<IHistoryItem> items, bool replaceFirst)
	{
		if (CurrentRenkoBar == null)
		{
			return;
		}

		// Once the current bar has been appended, an empty result does not add it again.
		if (items.Count == 0 && _currentBarAppended)
		{
			return;
		}

		items.Add(CurrentRenkoBar);

		// With replaceFirst, an earlier appended copy at index 0 is dropped, so only one current
		// bar is returned.
		if (replaceFirst && items.Count > 1 && _currentBarAppended)
		{
			items.RemoveAt(0);
		}

		_currentBarAppended = true;
	}
	
	protected double 낿(Trend trend)
	{
		
		// Offsets apply only when both wicks are used. Otherwise the offset is 0.
		if (!_useBothWicks)
		{
			return 0.0;
		}

		// A change away from an established trend uses the inversion offset. The same trend, or no
		// trend yet, uses the extension offset.
		if (_lastTrend != Trend.Unknown && _lastTrend != trend)
		{
			return _inversionOffset;
		}

		return _extensionOffset;
	}
	
	private void ApplySettings(HistoryRequestParameters parameters)
	{
		if (parameters.Aggregation is HistoryAggregationRenko renkoAggregation)
		{
			낞낱 = parameters.Symbol;
			낞냓 = renkoAggregation.HistoryType;
			Period = renkoAggregation.Period;
			낞낝 = renkoAggregation.BrickSize;
			// Extension and inversion are given in percent, so 100 becomes 1.0.
			_extension = renkoAggregation.Extension / 100.0;
			_inversion = renkoAggregation.Inversion / 100.0;
			BuildCurrentBar = renkoAggregation.BuildCurrentBar;
			낞낪 = renkoAggregation.ShowWicks;

			// Offset = floor((1 - fraction) * size), capped at size - 1. For size 10: 100% gives
			// 0, 50% gives 5, and 0% gives 10, which is capped to 9.
			int maxOffset = 낞낝 - 1;
			_extensionOffset = Math.Min(maxOffset, Math.Floor((1 - _extension) * (double)낞낝));
			_inversionOffset = Math.Min(maxOffset, Math.Floor((1 - _inversion) * (double)낞낝));
		}
		else
		{
			throw new InvalidOperationException("Wrong history aggregation provided to HistoryProcessorRenko: " +
			                                    parameters.Aggregation.Name);
		}
	}

	protected void 낿(double open, double volume, double quoteAssetVolume, long newTicksLeft, double openInterest, double fundingRate)
	{
		CurrentRenkoBar = new HistoryItemBar
		{
			TicksLeft = newTicksLeft,
			TicksRight = newTicksLeft + 1L,
			Open = open,
			High = open,
			Low = open,
			Close = open,
			OpenInterest = openInterest,
			FundingRate = fundingRate
		};

		if (낞냽)
		{
			CurrentRenkoBar.Volume += volume;
			CurrentRenkoBar.QuoteAssetVolume += quoteAssetVolume;
			CurrentRenkoBar.Ticks++;
		}

		// The clone keeps the previous-brick state separate from the current bar that is mutated
		// later.
		낞냷 = ((HistoryItem) CurrentRenkoBar).Clone() as HistoryItemBar;
		낞냲 = true;
	}

	protected void 낿(IHistoryItem historyItem, out double price, out double volume, out double quoteAssetVolume, out double openInterest, out double fundingRate)
	{
		// An unsupported history type hits the default case and returns with price left as NaN.
		price = double.NaN;
		volume = 0.0;
		quoteAssetVolume = 0.0;
		openInterest = double.NaN;
		fundingRate = double.NaN;

		if (낞냽)
		{
			switch (낞냓)
			{
				case HistoryType.Bid:
					price = historyItem[PriceType.Bid];
					break;
				case HistoryType.Ask:
					price = historyItem[PriceType.Ask];
					break;
				case HistoryType.BidAsk:
				case HistoryType.Midpoint:
					// BidAsk and Midpoint both use the average of bid and ask.
					price = (historyItem[PriceType.Bid] + historyItem[PriceType.Ask]) / 2.0;
					break;
				case HistoryType.Last:
					price = historyItem[PriceType.Last];
					volume = historyItem[PriceType.Volume];
					openInterest = historyItem[PriceType.OpenInterest];
					fundingRate = historyItem[PriceType.FundingRate];
					quoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];
					break;
				case HistoryType.Mark:
					price = historyItem[PriceType.Mark];
					break;
				default:
					return;
			}

			return;
		}

		// Non-tick periods use the bar close.
		price = historyItem[PriceType.Close];
		volume = historyItem[PriceType.Volume];
		openInterest = historyItem[PriceType.OpenInterest];
		fundingRate = historyItem[PriceType.FundingRate];
		quoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];
	}

	protected void 낿(IList<IHistoryItem> items, double volume, double quoteAssetVolume)
	{
		// Volume goes to the last brick closed by this update, or to the current bar if none
		// closed. Each call counts one tick.
		if (items.Count > 0)
		{
			var lastBar = (HistoryItemBar)items.Last();
			lastBar.Volume += volume;
			lastBar.QuoteAssetVolume += quoteAssetVolume;
			lastBar.Ticks++;
		}
		else
		{
			CurrentRenkoBar.Volume += volume;
			CurrentRenkoBar.QuoteAssetVolume += quoteAssetVolume;
			CurrentRenkoBar.Ticks++;
		}
	}

	protected void 낿(IList<IHistoryItem> items)
	{
		// Applies only to non-tick periods, when there are bricks and the previous item is a bar.
		if (낞냊 is not HistoryItemBar historyItemBar || items.Count == 0 || 낞냽)
		{
			return;
		}

		var lastTicksRight = historyItemBar.TicksRight;
		if (items.Count == 1)
		{
			items[0].TicksRight = Math.Max(items[0].TicksRight, lastTicksRight);
			return;
		}

		// Bricks from one base bar split its time span evenly, with a step of at least 2. Example:
		// a span of 1000 to 1900 with 3 bricks gives step 300, so the bricks cover 1000–1300,
		// 1301–1601 and 1602–1902.
		var step = Math.Max((lastTicksRight - items.First().TicksLeft) / items.Count, 2L);
		var ticksLeft = items[0].TicksLeft;
		foreach (var item in items)
		{
			item.TicksLeft = ticksLeft;
			item.TicksRight = ticksLeft + step;
			ticksLeft += step + 1;
		}
	}

	protected void 낒()
	{
		낞냙 = double.MinValue;
		낞넅 = double.MaxValue;
	}
	
	protected bool 낒(IHistoryItem historyItem)
	{
		if (Period.BasePeriod == BasePeriod.Tick)
		{
			if (Period.PeriodMultiplier == 1)
			{
				return true;
			}

			var historyItemBar = historyItem as HistoryItemBar;
			// A tick bar is complete when it holds exactly PeriodMultiplier ticks.
			return historyItemBar?.Ticks == Period.PeriodMultiplier;
		}

		// A time bar is complete once its end lies before the platform's current UTC time.
		return historyItem.TicksRight < Core.Instance.TimeUtils.DateTimeUtcNow.Ticks;
	}
	
	public void Dispose()
	{
		낞낱 = null;
		낞냷 = null;
		CurrentRenkoBar = null;
	}
}
